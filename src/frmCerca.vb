Public Class frmCerca

    ''' <summary>
    ''' Offre i file con estensione MyExten sotto il titolo MiaCaption e lascia in MyFile il file
    ''' scelto, "" se la scelta è annullata; poi si chiude.
    ''' </summary>
    Private Sub frmCerca_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        OFDCerca.Title = MiaCaption
        OFDCerca.Filter = "File " & MyExten & " (*." & MyExten & ")|*." & MyExten
        OFDCerca.FileName = ""
        ' la cartella corrente: quella che Mono ricorda può non esistere più
        OFDCerca.InitialDirectory = CurDir()
        If OFDCerca.ShowDialog() = DialogResult.OK Then
            MyFile = OFDCerca.FileName
        Else
            MyFile = ""
        End If
        Me.Close()
    End Sub

End Class
