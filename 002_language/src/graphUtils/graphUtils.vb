' Saves an image to a path in a chosen format by passing both directly to Image.Save.
Imports System.Drawing

Namespace graphUtils
Public Module graphUtils
    Sub saveas(ByRef img As Image, ByRef fileName As String, ByRef format As System.Drawing.Imaging.ImageFormat)
        img.Save(fileName, format)
    End Sub
End Module
End Namespace
