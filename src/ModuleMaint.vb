Imports System.Data.OleDb

Module ModuleMaint

    ' ----- Percorsi e nomi
    Public AppPath As String            ' cartella del programma, con "\" finale
    Public MyPath As String             ' cartella del progetto aperto, con il separatore finale ("\" su Windows)
    Public WindowsPath As String        ' cartella di Windows
    Public ConnIndice As String         ' inizio della stringa di connessione, a cui segue il file
    Public NomeDataBase As String       ' file del progetto aperto
    Public Opera_Stampa As String       ' nome di base dei file delle stampe
    Public NomefilePDF As String        ' PDF aperto da frmPDFLancia

    ' ----- Database: progetto, archivio, quello in uso e quello da cui si copia
    Public pconn As OleDbConnection
    Public aconn As OleDbConnection
    Public MyConn As OleDbConnection
    Public CopyConn As OleDbConnection
    Public Opera As Integer             ' IDFabbricato dell'opera

    ' ----- Nodi e alberi scelti
    Public GbNodePro As TreeNode        ' nodo scelto nell'Indice
    Public GbNodeArc As TreeNode        ' nodo scelto nell'Archivio
    Public GbCopyNode As TreeNode       ' nodo da copiare
    Public GbImmNode As TreeNode        ' scheda di cui frmImmagine mostra l'immagine
    Public TVCerca_A As TreeView        ' albero in cui cerca frmCercaTesto
    Public TVCerca_I As TreeView

    ' ----- Indicatori
    Public flcopyMul As Boolean         ' copia multipla
    Public flstampa_CDS As Boolean      ' stampa della parte strutturale
    Public fl_scelta_stampa As Boolean
    Public fl_Cds As Boolean            ' inserimento da file CDS
    Public TipoFileCDS As String
    Public MatCDS_C(,) As Object        ' (n,1) IDComponente dell'archivio, (n,2) 1 se scelto
    Public MatCDS_S(,) As Object        ' (n,1) IDSchede dell'archivio, (n,2) 1 se scelto
    Public MaxNumCompo As Integer
    Public MaxNumSchede As Integer

    ' ----- Chiave di protezione, letta una volta all'avvio
    Public Key_Bit As Boolean
    Public Key_Stampe As Boolean
    Public Key_Trial As Boolean

    ''' <summary>
    ''' Imposta i percorsi e legge la chiave di protezione. Chiamata all'avvio dalla finestra principale.
    ''' </summary>
    Public Sub Inizializza()
        Dim versione As String = ""
        Dim supervisore As Boolean
        AppPath = My.Application.Info.DirectoryPath & "\"
        WindowsPath = Environment.GetFolderPath(Environment.SpecialFolder.Windows)
        ConnIndice = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        Leggi_Chiave(versione, Key_Bit, supervisore, Key_Stampe, Key_Trial)
        ' ----- L'archivio resta aperto per tutta la sessione
        aconn = New OleDbConnection(ConnIndice & AppPath & "Template/archivio.arc")
        aconn.Open()
    End Sub

    ''' <summary>
    ''' Legge la chiave di protezione collegata; senza chiave tutti i valori restano False.
    ''' </summary>
    Public Sub Leggi_Chiave(ByRef CHIAVE As String, ByRef Buser As Boolean, ByRef Bsupervisor As Boolean,
                            ByRef Badvanced As Boolean, Optional ByRef Btrial As Boolean = False)
        If Not ChiaveProtezione.Leggi(CHIAVE, Buser, Bsupervisor, Badvanced, Btrial) Then
            Buser = False
            Bsupervisor = False
            Badvanced = False
            Btrial = False
        End If
    End Sub

    ''' <summary>
    ''' True quando, senza chiave né prova, l'albero contiene già 20 elementi tra subsistemi,
    ''' componenti e schede (versione dimostrativa).
    ''' </summary>
    Public Function ControlloChiave(ByVal tv As TreeView) As Boolean
        If Key_Bit Or Key_Stampe Or Key_Trial Then Return False
        Return ContaElementi(tv.Nodes) >= 20
    End Function

    Private Function ContaElementi(ByVal nodi As TreeNodeCollection) As Integer
        Dim n As Integer = 0
        For Each nodo As TreeNode In nodi
            Select Case nodo.Tag
                Case "Subsistemi", "Componenti", "Schede"
                    n += 1
            End Select
            n += ContaElementi(nodo.Nodes)
        Next
        Return n
    End Function

    ''' <summary>Il figlio di parent che ha per Name la chiave (es. id &amp; " IDSub").</summary>
    Public Function getNodeByVal(ByVal parent As TreeNode, ByVal key As String) As TreeNode
        Dim trovati() As TreeNode = parent.Nodes.Find(key, False)
        If trovati.Length = 0 Then Return Nothing
        Return trovati(0)
    End Function

    ''' <summary>Mette nella lista tutti i nodi spuntati dell'albero.</summary>
    Public Sub CountCheckNodes(ByVal tv As TreeView, ByVal lista As List(Of TreeNode))
        AggiungiSpuntati(tv.Nodes, lista)
    End Sub

    Private Sub AggiungiSpuntati(ByVal nodi As TreeNodeCollection, ByVal lista As List(Of TreeNode))
        For Each nodo As TreeNode In nodi
            If nodo.Checked Then lista.Add(nodo)
            AggiungiSpuntati(nodo.Nodes, lista)
        Next
    End Sub

    ''' <summary>Porta la spunta del nodo su tutti i suoi discendenti.</summary>
    Public Sub CheckNodes(ByVal nodo As TreeNode, ByVal spunta As Boolean)
        For Each figlio As TreeNode In nodo.Nodes
            If figlio.Checked <> spunta Then figlio.Checked = spunta
            CheckNodes(figlio, spunta)
        Next
    End Sub

    ''' <summary>
    ''' Aggiunge in Tab_Con_RP o Tab_Con_AN, sul database CopyConn, il legame tra un controllo
    ''' (IDTabBot) e un requisito o un'anomalia (KeyID). Solo i requisiti hanno fl_stampa.
    ''' </summary>
    Public Sub AddInTargetTabANRP(ByVal idTabBot As Double, ByVal tabella As String, ByVal keyId As Double, ByVal flStampa As Boolean)
        ' solo i legami ai requisiti (Tab_Con_RP) hanno fl_stampa
        Dim conStampa As Boolean = (tabella = "Tab_Con_RP")
        Dim cmd As New OleDbCommand("INSERT INTO " & tabella & " ([IDTabBot], [KeyID]" _
            & If(conStampa, ", [fl_stampa]) VALUES (?, ?, ?)", ") VALUES (?, ?)"), CopyConn)
        cmd.Parameters.AddWithValue("@idtabbot", idTabBot)
        cmd.Parameters.AddWithValue("@keyid", keyId)
        If conStampa Then cmd.Parameters.AddWithValue("@fl_stampa", flStampa)
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Scala dello schermo rispetto ai 96 dpi; oltre 2 le form usano le icone grandi.
    ''' </summary>
    Public Function ScaleForm(ByVal f As Form) As Double
        Using g As Graphics = f.CreateGraphics()
            Return g.DpiX / 96
        End Using
    End Function

    ' Left e Right di VB, che dentro le form sono nascoste da Form.Left e Form.Right.
    Public Function MyLeft(ByVal s As Object, ByVal n As Integer) As String
        Return Left(s & "", n)
    End Function

    Public Function MyRight(ByVal s As Object, ByVal n As Integer) As String
        Return Right(s & "", n)
    End Function

    ' ----- Archivio

    ''' <summary>Versione dell'archivio aperto su aconn, letta dalla tabella Versione.</summary>
    Public Function ControllaVersioneArchivio() As String
        ControllaVersioneArchivio = ""
        Dim cmd As New OleDbCommand("select * from Versione", aconn)
        Dim dr As OleDbDataReader = cmd.ExecuteReader
        While dr.Read
            ControllaVersioneArchivio = dr("Versione").ToString
        End While
        dr.Close()
    End Function

    ' ----- Scelta di un file (ClassCerca, frmCerca)
    Public MyExten As String            ' estensione dei file offerti, senza punto (es. "mnp")
    Public MiaCaption As String         ' titolo della finestra di scelta
    Public MyFile As String             ' file scelto, "" se la scelta è annullata

    ''' <summary>
    ''' Svuota le tabelle di lavoro delle stampe sul progetto aperto. Le tabelle generali
    ''' (STAMPA_GEN, STAMPA_SOG, STAMPA_ELENCO, STAMPA_TESTATA) restano: Crea_Tabella_GEN le
    ''' riempie prima di ogni stampa.
    ''' </summary>
    Public Sub PulisciTabelle()
        For Each tabella As String In {"Stampa_Temp", "Stampa_Sub", "Stampa_RP_Schede", "Stampa_Costi"}
            Dim cmd As New OleDbCommand("DELETE FROM " & tabella, pconn)
            cmd.ExecuteNonQuery()
        Next
    End Sub

    ' ----- Stampe (frmStampe)

    ''' <summary>
    ''' Il testo di Stringa che segue Dopo (dall'inizio se Dopo è "") fino a Prima (alla fine se
    ''' Prima è "" o non c'è); "" se Dopo non c'è.
    ''' </summary>
    Public Function Estrae_Stringa(ByVal Stringa As String, ByVal Dopo As String, ByVal Prima As String) As String
        Dim inizio As Integer = 1
        If Dopo <> "" Then
            inizio = InStr(Stringa, Dopo)
            If inizio = 0 Then Return ""
            inizio += Len(Dopo)
        End If
        Dim fine As Integer = 0
        If Prima <> "" Then fine = InStr(inizio, Stringa, Prima)
        If fine = 0 Then fine = Len(Stringa) + 1
        Return Mid(Stringa, inizio, fine - inizio)
    End Function

    Public Function EsisteFile(ByVal NomeFile As String) As Boolean
        Return System.IO.File.Exists(NomeFile)
    End Function

    ''' <summary>
    ''' Il file temporaneo in cui le stampe scrivono l'immagine di una scheda: sempre lo stesso,
    ''' cancellato a ogni chiamata perché FilePut non accorcia un file più lungo.
    ''' </summary>
    Public Function TempFileImmagine() As String
        Dim NomeFile As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "MaintPro_immagine.tmp")
        If System.IO.File.Exists(NomeFile) Then System.IO.File.Delete(NomeFile)
        Return NomeFile
    End Function

    ''' <summary>
    ''' Adatta allo schermo le misure fisse delle righe e colonne delle tabelle (TableLayoutPanel)
    ''' dentro ctrl. .NET lo fa da sé quando adatta la form (AutoScale); Mono riduce le caselle ma
    ''' non queste misure, e le righe in percentuale restano senza spazio.
    ''' </summary>
    Public Sub ScalaTabelle(ByVal ctrl As Control, ByVal fattore As SizeF)
        For Each figlio As Control In ctrl.Controls
            If TypeOf figlio Is TableLayoutPanel Then
                For Each stile As ColumnStyle In CType(figlio, TableLayoutPanel).ColumnStyles
                    If stile.SizeType = SizeType.Absolute Then stile.Width *= fattore.Width
                Next
                For Each stile As RowStyle In CType(figlio, TableLayoutPanel).RowStyles
                    If stile.SizeType = SizeType.Absolute Then stile.Height *= fattore.Height
                Next
            End If
            ScalaTabelle(figlio, fattore)
        Next
    End Sub

    ''' <summary>
    ''' Mono toglie un legame (DataBindings.Clear o Remove) dalla lista del controllo ma lo lascia
    ''' attaccato: il legame tolto continua a scrivere nella sua riga quello che il controllo mostra
    ''' dopo (il titolo o la cadenza di un'altra voce). Qui, per i controlli dentro ctrl, ogni legame
    ''' viene spento un attimo prima di essere tolto.
    ''' </summary>
    Public Sub SpegniLegamiTolti(ByVal ctrl As Control)
        For Each figlio As Control In ctrl.Controls
            AddHandler figlio.DataBindings.CollectionChanging, AddressOf SpegniLegami
            SpegniLegamiTolti(figlio)
        Next
    End Sub

    ''' <summary>
    ''' La riga nuova della griglia di Mono perde quello che vi si scrive (e la griglia si rompe):
    ''' in fondo c'è invece una riga vuota della tabella, e un'altra si aggiunge appena l'ultima
    ''' riceve un valore.
    ''' </summary>
    Public Sub RigaVuotaInFondo(ByVal griglia As DataGridView, ByVal tabella As DataTable)
        griglia.AllowUserToAddRows = False
        tabella.Rows.Add()
        AddHandler griglia.CellValueChanged, Sub(sender, e) If e.RowIndex = griglia.RowCount - 1 Then tabella.Rows.Add()
    End Sub

    Private Sub SpegniLegami(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        If e.Action = System.ComponentModel.CollectionChangeAction.Add Then Exit Sub
        Dim legami As IEnumerable = If(e.Action = System.ComponentModel.CollectionChangeAction.Remove, {e.Element}, sender)
        For Each legame As Binding In legami
            legame.DataSourceUpdateMode = DataSourceUpdateMode.Never
            legame.ControlUpdateMode = ControlUpdateMode.Never
        Next
    End Sub

End Module
