Option Strict On
Option Explicit On 

Imports IFELib

Public Module ___pron2norm___

    Friend ife As IFEClass = Nothing
    Public Function pron2norm(ByRef str As String) As String
        Dim res As String = Nothing

        ' The engine is created on the first call and reused afterwards.
        If ife Is Nothing Then
            ife = New IFEClass()
            ' The result stays Nothing if initialization fails, and the next call tries again.
            If ife.Initialize() Then
                res = ife.pronToNormal(str)
            Else
                ife = Nothing
            End If
        Else
            res = ife.pronToNormal(str)
        End If

        Return res
    End Function

End Module
