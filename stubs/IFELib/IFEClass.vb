' Stand-in for the IFELib COM library (the Windows IME engine, IFEClass), which can't be had off
' Windows. A whole engine is not rebuilt: this plain stand-in only lets pron2norm run. It has no
' conversion dictionary, so pronToNormal gives the reading back as it is.
Public Class IFEClass
    Public Function Initialize() As Boolean
        Return True
    End Function

    Public Function pronToNormal(ByVal s As String) As String
        Return s
    End Function
End Class
