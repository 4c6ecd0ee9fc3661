' Stand-in for the pictures of the Windows Clipboard (System.Windows.Forms.Clipboard), through
' which the program hands a card's picture to DLLRTF1 (frmStampePDA, Immagine). On Mono under X11
' Clipboard.SetImage keeps a picture but GetImage never gives it back, so the picture is kept here,
' in the process, where both the program and the library find it under the same name.
Imports System.Drawing

Public NotInheritable Class Clipboard

    Private Shared Immagine As Image

    Public Shared Sub Clear()
        Immagine = Nothing
    End Sub

    Public Shared Sub SetImage(ByVal Img As Image)
        Immagine = Img
    End Sub

    Public Shared Function GetImage() As Image
        Return Immagine
    End Function

End Class
