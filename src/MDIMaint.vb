Imports System.Data.OleDb

Public Class MDIMaint

    ' Callers (Archivio, Indice) count the child windows they open.
    Public m_ChildFormNumber As Integer

    Private Sub MDIMaint_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' ----- Percorsi e chiave di protezione, letti una volta all'avvio
        Inizializza()
        AbilitaProgetto(False)
    End Sub

    ''' <summary>Accende i comandi che lavorano sul progetto aperto.</summary>
    Private Sub AbilitaProgetto(ByVal aperto As Boolean)
        MenuGenerale.Enabled = aperto
        MenuStampe.Enabled = aperto
    End Sub

    Private Sub MenuNuovo_Click(sender As Object, e As EventArgs) Handles MenuNuovo.Click
        Using dialogo As New SaveFileDialog
            dialogo.Title = "Nuovo progetto"
            dialogo.Filter = "Progetti (*.mnp)|*.mnp"
            dialogo.DefaultExt = "mnp"
            If dialogo.ShowDialog(Me) = DialogResult.OK Then NuovoProgetto(dialogo.FileName)
        End Using
    End Sub

    Private Sub MenuApri_Click(sender As Object, e As EventArgs) Handles MenuApri.Click
        Dim file As String = CercaFile("mnp", "Apri progetto")
        If file <> "" Then ApriProgetto(file)
    End Sub

    Private Sub MenuImporta_Click(sender As Object, e As EventArgs) Handles MenuImporta.Click
        Dim file As String = CercaFile("mdb", "Importa progetto precedente")
        If file <> "" Then ImportaProgetto(file)
    End Sub

    ''' <summary>Fa scegliere un file con ClassCerca; "" se la scelta è annullata.</summary>
    Private Function CercaFile(ByVal estensione As String, ByVal titolo As String) As String
        Dim cerca As New ClassCerca
        cerca.DefaultExt = estensione
        cerca.DefaultCaption = titolo
        cerca.Main()
        Return cerca.MioFile
    End Function

    ''' <summary>Crea il progetto copiando il modello vuoto, poi lo apre.</summary>
    Public Sub NuovoProgetto(ByVal file As String)
        ChiudiProgetto()
        FileCopy(AppPath & "template\default.set", file)
        ApriProgetto(file)
    End Sub

    ''' <summary>
    ''' Apre il progetto: pconn (e MyConn) sul file, la sua cartella e il nome per le stampe.
    ''' Un file che non è un progetto viene rifiutato e nessun progetto resta aperto.
    ''' </summary>
    Public Function ApriProgetto(ByVal file As String) As Boolean
        ChiudiProgetto()
        Dim conn As New OleDbConnection(ConnIndice & file)
        Try
            conn.Open()
            ' l'opera scelta è il primo fabbricato; in un progetto nuovo sarà il numero 1
            Dim dr As OleDbDataReader = New OleDbCommand("select * from Fabbricati order by IDFabbricato", conn).ExecuteReader()
            Opera = If(dr.Read(), dr("IDFabbricato"), 1)
            dr.Close()
        Catch ex As Exception
            conn.Close()
            MsgBox("Impossibile aprire il progetto " & file & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
        pconn = conn
        MyConn = pconn
        NomeDataBase = file
        MyPath = IO.Path.GetDirectoryName(IO.Path.GetFullPath(file)) & IO.Path.DirectorySeparatorChar
        Opera_Stampa = IO.Path.GetFileNameWithoutExtension(file)
        Me.Text = "MaintPro - " & file
        AbilitaProgetto(True)
        ' l'indice del progetto (Archivio lavora sulla sua istanza predefinita)
        Indice.MdiParent = Me
        Indice.Show()
        Return True
    End Function

    ''' <summary>
    ''' Importa un progetto precedente: ImportaAltroProgetto scrive accanto al file il progetto
    ''' nuovo (stesso nome, .mnp) e lo chiude; qui lo si apre come fa Apri.
    ''' </summary>
    Public Function ImportaProgetto(ByVal file As String) As Boolean
        ' Importa usa pconn per il progetto nuovo: quello aperto va chiuso prima
        ChiudiProgetto()
        NomeDataBase = file
        Try
            ImportaAltroProgetto()
        Catch ex As Exception
            ChiudiProgetto()
            MsgBox("Impossibile importare il progetto " & file & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try
        Return ApriProgetto(NomeDataBase)
    End Function

    ''' <summary>Chiude le finestre del progetto (che salvano alla chiusura) e il database.</summary>
    Public Sub ChiudiProgetto()
        For Each figlia As Form In Me.MdiChildren
            figlia.Close()
        Next
        If pconn IsNot Nothing Then pconn.Close()
        pconn = Nothing
        MyConn = Nothing
        NomeDataBase = ""
        Me.Text = "MaintPro - Piano di Manutenzione"
        AbilitaProgetto(False)
    End Sub

    Private Sub MenuGenerale_Click(sender As Object, e As EventArgs) Handles MenuGenerale.Click
        Dim generale As New frmGenerale
        generale.MdiParent = Me
        generale.Show()
    End Sub

    Private Sub MenuStampe_Click(sender As Object, e As EventArgs) Handles MenuStampe.Click
        Dim stampe As New frmStampe
        stampe.MdiParent = Me
        stampe.Show()
    End Sub

    Private Sub MenuArchivio_Click(sender As Object, e As EventArgs) Handles MenuArchivio.Click
        Dim archivio As New Archivio
        archivio.MdiParent = Me
        m_ChildFormNumber += 1
        archivio.Show()
    End Sub

    Private Sub MenuInformazioni_Click(sender As Object, e As EventArgs) Handles MenuInformazioni.Click
        Using dialogo As New frmAbout
            dialogo.ShowDialog(Me)
        End Using
    End Sub

    Private Sub MenuEsci_Click(sender As Object, e As EventArgs) Handles MenuEsci.Click
        Me.Close()
    End Sub

    Private Sub MDIMaint_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ChiudiProgetto()
    End Sub

End Class
