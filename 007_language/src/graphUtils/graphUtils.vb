' Thin wrapper that saves an image to a file in the given image format.
Imports System.Drawing
Imports System.Drawing.Imaging

Namespace graphUtils
    Public Module graphUtils
        Public Sub saveas(ByRef img As Image, ByRef fileName As String, ByRef format As ImageFormat)
            img.Save(fileName, format)
        End Sub
    End Module
End Namespace
