Public Class MDIMaint

    ' Callers (Archivio, Indice) count the child windows they open.
    Public m_ChildFormNumber As Integer

    Private Sub MDIMaint_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ----- Percorsi e chiave di protezione, letti una volta all'avvio
        Inizializza()
        ' ----- I comandi dei pezzi non ancora nel programma restano spenti
        MenuNuovo.Enabled = False
        MenuApri.Enabled = False
        MenuImporta.Enabled = False
        MenuArchivio.Enabled = False
        MenuStampe.Enabled = False
        MenuGenerale.Enabled = False
    End Sub

    Private Sub MenuInformazioni_Click(sender As Object, e As EventArgs) Handles MenuInformazioni.Click
        Using dialogo As New frmAbout
            dialogo.ShowDialog(Me)
        End Using
    End Sub

    Private Sub MenuEsci_Click(sender As Object, e As EventArgs) Handles MenuEsci.Click
        Me.Close()
    End Sub

End Class
