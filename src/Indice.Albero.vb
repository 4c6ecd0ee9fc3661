' Builds an index tree of buildings, subsystems, components and schede from an OleDb database, and
' shows the editing panel for whichever node is double-clicked. ApriDatabase fills one DataTable
' and BindingSource per table. VisualizzaIndiceProgetto walks the subsystems and calls
' GetCompoProgetto for each, which calls GetSchedaProgetto for each component; each step filters a
' shared BindingSource by the parent ID and adds child nodes whose Tag names their level. A single
' click stores the node in GbNodePro, and the double-click handler then picks a Modifica routine
' from that node's Tag. Because the BindingSource filters are shared and persist, each routine
' sets its own filter before reading rows.
Imports System.Data.OleDb

Partial Public Class Indice
    Inherits System.Windows.Forms.Form

#Region "Dichiarazioni"

#End Region

#Region "FUNZIONI AD USO PERSONALE"

    ''' <summary>
    ''' Funzione che permette di associare un TreeNode per nodo
    ''' da cui lo stesso utilizzerà le figure nella lista immaggini
    ''' per l'inserimento in albero
    ''' </summary>
    ''' <param name="n_fab">nodo principale a cui assocciare
    ''' subsistemi</param>
    Private Sub VisualizzaIndiceProgetto(ByVal n_fab As Integer)
        ' The loop below sees only the rows that pass SubsisBS's current Filter, which
        ' ModificaSubsistema and ModificaSchede also set.
        SubsisBS.MoveFirst()
        Dim NodoSub As TreeNode
        Dim ProBar As ToolStripProgressBar
        Dim imag As Integer

        ' The bar lives on the MDI parent form and uses marquee style, because no total count is
        ' computed to show progress against.
        ProBar = MDIMaint.TSProgressBar
        ProBar.Style = ProgressBarStyle.Marquee
        ProBar.MarqueeAnimationSpeed = 30
        ProBar.Visible = True
        'fine barra

        For Each y In SubsisBS
            ' The Vuoto value picks the icon: 0 gives 3, 1 gives 15, 2 gives 13 and 3 gives 14.
            ' Any other value keeps the previous subsystem's icon, or 0 for the first one.
            Select Case y("Vuoto")
                Case 0
                    imag = 3
                Case 1
                    imag = 15
                Case 2
                    imag = 13
                Case 3
                    imag = 14
            End Select
            ' The key becomes the node's Name, such as "7 IDSub" for ID 7. The Modifica routines
            ' later get the ID back with Val, which reads only the leading digits, so "7 IDSub"
            ' yields 7.
            NodoSub = TVIndice.Nodes(n_fab).Nodes.Add(y("IDSubsistema") & " " & "IDSub", _
                y("nomesubsistema").ToString, imag, imag)
            NodoSub.Tag = "Subsistemi"
            NodoSub.Expand()

            ' Adds this subsystem's components, and their schede, before moving on to the next
            ' subsystem.
            GetCompoProgetto(NodoSub, y("IDSubsistema"))
            ' Checked after each subsystem. When ControlloChiave returns True, the user is warned,
            ' the bar is hidden and the remaining subsystems are skipped.
            If ControlloChiave(TVIndice) Then
                MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Attenzione")
                MDIMaint.TSProgressBar.Visible = False
                Exit Sub
            End If
        Next

        MDIMaint.TSProgressBar.Visible = False

    End Sub

    ''' <summary>
    ''' Funzione che permette di associare un TreeNode per nodo
    ''' da cui lo stesso utilizzerà le figure nella lista immaggini
    ''' per l'inserimento in albero
    ''' </summary>
    ''' <param name="subnode"></param>
    ''' <param name="idSS"></param>
    ''' <remarks></remarks>
    Private Function GetCompoProgetto(ByRef subnode As Object, ByVal idSS As Object) As Boolean
        ' Stays False when there are no components, when ControlloChiave stops the build, or when
        ' the Catch swallows an exception.
        Dim bb As Boolean = False

        Try
            ' The ID is quoted inside the filter expression. The same filter is copied onto the
            ' table's DefaultView on the next lines.
            CompoBS.Filter = "idsubsistema = '" & idSS & "'"
            CompoBS.Sort = "idinserimento"
            CompoTable.DefaultView.RowFilter = CompoBS.Filter

            ' An early return leaves CompoBS.Filter set to this subsystem; the next call replaces
            ' it.
            If CompoBS.Count = 0 Then Return bb

            CompoBS.MoveFirst()

            For Each z In CompoBS
                ' subnode is late-bound Object, so Nodes.Add resolves at run time. Component nodes
                ' use icon 4 and a key such as "12 IDComp".
                Dim compo As Object = subnode.Nodes.Add(z("IDComponente") & " " & "IDComp", z("nomecomponente").ToString, 4, 4)
                compo.Tag = "Componenti"
                ' The returned Boolean is ignored; the limit is checked again on the next line
                ' instead.
                GetSchedaProgetto(compo, z("IDComponente"))
                If ControlloChiave(TVIndice) Then
                    bb = False
                    Return bb
                End If
            Next

            bb = True
            ' The filter is cleared only after a complete pass; the paths that return early keep
            ' it.
            CompoBS.Filter = ""
        Catch ex As Exception

        End Try

        Return bb

    End Function

    ''' <summary>
    ''' Funzione che permette di associare un TreeNode per nodo
    ''' da cui lo stesso utilizzerà le figure nella lista immaggini
    ''' per l'inserimento in albero
    ''' </summary>
    ''' <param name="componode"></param>
    ''' <param name="idCMP"></param>
    ''' <remarks></remarks>
    Private Function GetSchedaProgetto(ByRef componode As Object, ByVal idCMP As Object) As Boolean
        ' Returns False when there are no schede, when the limit is hit, or when an exception is
        ' swallowed.
        Dim bb As Boolean = False

        Try
            SchedeBS.Filter = "IDComponente = '" & idCMP & "'"
            SchedeBS.Sort = "idinserimento"
            SchedeTable.DefaultView.RowFilter = SchedeBS.Filter

            If SchedeBS.Count = 0 Then Return bb

            SchedeBS.MoveFirst()

            For Each y In SchedeBS
                ' Checked before each add, so once ControlloChiave returns True no further scheda
                ' node is created.
                If ControlloChiave(TVIndice) Then
                    bb = False
                    Return bb
                Else
                    ' Scheda nodes use icon 5, Tag "Schede" and a key such as "40 IDSche".
                    componode.Nodes.Add(y("idschede") & " " & "IDSche", y("nomeschede").ToString, 5, 5).Tag = "Schede"
                End If
            Next ' y

            bb = True
            SchedeBS.Filter = ""

        Catch ex As Exception

        End Try

        Return bb

    End Function

    ''' <summary>
    ''' Funzione che permette di aprire il database e 
    ''' di copiare il contenuto delle tabelle nelle opportune tabelle
    ''' tramite l'oggetto: DataTable
    ''' </summary>
    Private Sub ApriDatabase()
        'BIND CON IL DATABASE-----------------------------------------
        ''Bind per CATTOPERA
        Dim filrOP As String = "select * from Fabbricati order by IDFabbricato"

        ' Each query orders by primary key, which is the order VerificaIDInserimento copies into
        ' IDInserimento.
        Dim filrSub As String = "select * from Subsistemi order by IDSubsistema"

        Dim filrCMP As String = "select * from Componenti order by IDComponente"

        Dim filrSCH As String = "select * from Schede order by IDSchede"

        ' Each table gets its own adapter, an OleDbCommandBuilder so the adapter's Update can
        ' write edits back, a DataTable and a BindingSource.
        OperaDA = New OleDbDataAdapter(filrOP, MyConn)
        OperaCB = New OleDbCommandBuilder(OperaDA)
        OperaTable = New DataTable

        ' Fill opens MyConn if it is closed and restores the connection's previous state
        ' afterwards.
        OperaDA.Fill(OperaTable)
        OperaBS = New BindingSource
        OperaBS.DataSource = OperaTable

        'Bind per SUB
        SubsisDA = New OleDbDataAdapter(filrSub, MyConn)
        SubsisCB = New OleDbCommandBuilder(SubsisDA)
        SubsisTable = New DataTable
        SubsisBS = New BindingSource
        SubsisDA.Fill(SubsisTable)
        SubsisBS.DataSource = SubsisTable

        'BIND COMPO
        CompoDA = New OleDbDataAdapter(filrCMP, MyConn)
        CompoCB = New OleDbCommandBuilder(CompoDA)
        CompoTable = New DataTable
        CompoBS = New BindingSource
        CompoDA.Fill(CompoTable)
        CompoBS.DataSource = CompoTable

        'BIND Schede
        SchedeDA = New OleDbDataAdapter(filrSCH, MyConn)
        SchedeCB = New OleDbCommandBuilder(SchedeDA)
        SchedeTable = New DataTable
        SchedeBS = New BindingSource
        SchedeDA.Fill(SchedeTable)
        SchedeBS.DataSource = SchedeTable

    End Sub

    ''' <summary>
    ''' Seeds the IDInserimento ordering column, which the tree building sorts by, in all three
    ''' child tables and then saves.
    ''' </summary>
    Private Sub VerificaIDInserimento()
        Try
            ' Sorting by ID makes the only row inspected below the subsystem with the lowest ID.
            SubsisBS.Sort = "IDSubsistema"
            'SCORRO TUTTO IL SUBSISTEMA
            For Each y In SubsisBS
                ' Only that first row decides. If it already has IDInserimento the whole method
                ' exits; if it is DBNull every row of every table is renumbered.
                If y("IDInserimento") IsNot DBNull.Value Then
                    Exit Sub
                Else
                    Exit For
                End If
            Next

            SubsisBS.MoveFirst()
            'AGGIORNO IL SUBSISTEMA
            Dim x
            For Each x In SubsisBS
                ' Each ordering value is set equal to the row's own ID. For example, subsystem 5
                ' gets IDInserimento 5, so the initial order matches ID order.
                x("IDInserimento") = x("IDSubsistema")
            Next

            'AGGIORNO I COMPONENTI
            CompoBS.MoveFirst()
            Dim z
            ' Iterates CompoBS, so only rows visible through its current Filter are renumbered.
            For Each z In CompoBS
                z("IDInserimento") = z("IDComponente")
            Next

            SchedeBS.MoveFirst()
            'AGGIORNO IL SCHEDE
            For Each w In SchedeBS
                ' Same rule for schede: IDInserimento takes the IDSchede value, limited to rows
                ' visible through SchedeBS's filter.
                w("IDInserimento") = w("IDSchede")
            Next

            ' Runs only after all three tables have been renumbered in memory, so the save covers
            ' subsystems, components and schede together. Any exception in this method is
            ' reported to the user.
            AggiornaDataBase()

        Catch ex As Exception
            ' Any error from the renumbering or the save is shown to the user here instead of
            ' propagating.
            MsgBox("Errore durante l'aggiornamento di IDInserimento: " & ex.Message, MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Attenzione")
        End Try

    End Sub

#End Region

    ''' <summary>
    ''' Stores the clicked node in GbNodePro for the double-click handler, and stores its top-level
    ''' ancestor in NodX_OP.
    ''' </summary>
    Private Sub TVIndice_NodeMouseClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles TVIndice.NodeMouseClick
        'RESET DEL PANNELLO SCHEDA
        TSPCompoEsci_Click(TSPCompoEsci, New System.EventArgs())

        GbNodePro = e.Node
        ' The Tag gives the node's depth, so a Schede node climbs three Parent steps to reach its
        ' Opera node. An unknown Tag leaves NodX_OP unchanged.
        Select Case GbNodePro.Tag
            Case "Opera"
                NodX_OP = GbNodePro
            Case "Subsistemi"
                NodX_OP = GbNodePro.Parent
            Case "Componenti"
                NodX_OP = GbNodePro.Parent.Parent
            Case "Schede"
                NodX_OP = GbNodePro.Parent.Parent.Parent
        End Select
    End Sub

    ''' <summary>
    ''' Relies on GbNodePro having been set by NodeMouseClick before this handler runs.
    ''' </summary>
    Private Sub TVIndice_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As TreeNodeMouseClickEventArgs) Handles TVIndice.NodeMouseDoubleClick
        'SBLOCCO MODIFICHE
        DissociaBindigs()
        TSPCompoImm.Visible = False
        TSPCompoCheck.Visible = True

        'RESET DEL PANNELLO OPERA
        With SplitContOpera
            ' Clearing the panels first removes the previous node's controls before a Modifica
            ' routine adds new ones.
            .Panel2.Controls.Clear()
            .Panel2Collapsed = True
        End With
        'RESET DEL PANNELLO SCHEDA

        With SplitContCompo
            .Panel1.Controls.Clear()
            .Panel2.Controls.Clear()
            .Visible = False
        End With
        ' Existing bindings must be removed because adding a second binding to the same Text
        ' property throws.
        TBTitolo.DataBindings.Clear()
        RTBOperaDes.DataBindings.Clear()

        'Reset del TreeView
        With TVCompoI
            .ImageList = CurrentImmageList
            .Nodes.Clear()
            .CheckBoxes = False
        End With

        ' The Tag chooses the editor. Subsystems and Opera show the caption label, components hide
        ' it, and schede show the image button.
        Select Case GbNodePro.Tag
            Case "Opera"
                ModificaOpera(GbNodePro)
                TSLCar.Visible = True
            Case "Subsistemi"
                ModificaSubsistema(GbNodePro)
                TSLCar.Visible = True
            Case "Componenti"
                ModificaCompo(GbNodePro)
                TSLCar.Visible = False
            Case "Schede"
                ModificaSchede(GbNodePro)
                TSPCompoImm.Visible = True
        End Select

        GbNodePro.Expand()
    End Sub

    Private Sub ModificaOpera(ByVal OperaNode As TreeNode)

        ToolStripOperaDown.Visible = True

        With SplitContOpera

            .Panel2.Controls.Add(TLPOpera)
            .Panel2Collapsed = False

            ' Width is the form's width. The Double result of the division is converted to Integer
            ' when assigned.
            .SplitterDistance = Width / 2

            RTBOperaDes.Dock = DockStyle.Fill

            TLPOpera.Visible = True
            TLPOpera.Dock = DockStyle.Fill

            TSLCar.Text = "CARATTERISTICHE OPERA"
            Dim ff As Double
            ' Val reads the leading number of the node's Name and ignores the text suffix.
            ff = Val(OperaNode.Name)

            ' Filtering OperaBS down to one building makes the bindings below show that row.
            OperaBS.Filter = "idfabbricato = '" & ff & "'"

            TBTitolo.DataBindings.Add("Text", OperaBS, "IDOpera", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBOperaDes.DataBindings.Add("Text", OperaBS, "descrizione", True, DataSourceUpdateMode.OnPropertyChanged)

            ' Read after binding so the label shows the bound IDOpera value; it replaces the
            ' caption set a few lines above.
            TSLCar.Text = "CORPO D'OPERA: " & TBTitolo.Text.ToString

        End With

    End Sub

    Private Sub ModificaSubsistema(ByVal SubNode As TreeNode)

        ToolStripOperaDown.Visible = True

        With SplitContOpera
            .Panel2.Controls.Add(TLPOpera)
            .Panel2Collapsed = False

            .SplitterDistance = Width / 2

            RTBOperaDes.Dock = DockStyle.Fill

            TLPOpera.Visible = True
            TLPOpera.Dock = DockStyle.Fill

            ' The bindings are added before the filter here. They then follow SubsisBS to the
            ' single row the filter leaves.
            TBTitolo.DataBindings.Add("Text", SubsisBS, "NomeSubsistema", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBOperaDes.DataBindings.Add("Text", SubsisBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)

            Dim fSub As Double
            fSub = Val(SubNode.Name)

            ' This filter stays on SubsisBS and limits what VisualizzaIndiceProgetto later
            ' enumerates.
            SubsisBS.Filter = "IDSubsistema = '" & fSub & "'"

            TSLCar.Text = "SUBSISTEMA: " & TBTitolo.Text.ToString

        End With

    End Sub

    Private Sub ModificaCompo(ByVal CompoNode As TreeNode)

        'SPLITTER PRINCIPALE
        ToolStripOperaDown.Visible = False

        With SplitContOpera
            .Dock = DockStyle.Fill
            .Panel2.Controls.Add(SplitContCompo)
            .Panel2Collapsed = False

            ' Gives the outer split a third of the form width so the component panel gets the
            ' larger share.
            .SplitterDistance = Width / 3

            With SplitContCompo
                .Visible = True
                .Dock = DockStyle.Fill
                .Panel1.Controls.Add(TLPCompo)

                TLPCompo.Dock = DockStyle.Fill
                .Panel2.Controls.Add(TLPOpera)
                .Panel2Collapsed = False
                .Panel2.Visible = True

                .SplitterDistance = Width / 3
                With TLPOpera

                    .Dock = DockStyle.Fill
                    .Visible = True
                End With

                With TLPCompo
                    .Visible = True
                    .Dock = DockStyle.Fill
                End With
            End With

            RTBOperaDes.Dock = DockStyle.Fill


        End With

        'RICAVO L'ID DEL NODO
        Dim ff As Double
        ' Recovers the component ID from a Name such as "12 IDComp".
        ff = Val(CompoNode.Name)

        'ASSOCIO IL FILTRO PER IL RECUPERO DELL'INFORMAZIONI SUL COMPONENTE SPECIFICO
        With CompoBS
            ' Filtering to one component makes the title and description bindings show its row.
            .Filter = "IDComponente = '" & ff & "'"

            'ASSOCIO I DATA BINDING
            TBTitolo.DataBindings.Add("Text", CompoBS, "NomeComponente", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBOperaDes.DataBindings.Add("Text", CompoBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)

            'FILTER AL DATATABLE
            CompoTable.DefaultView.RowFilter = .Filter

            'SCRIVO NEL LABELCAR
            TSCompoLabel.Text = "COMPONENTE: " & TBTitolo.Text.ToString

        End With


        ' Adding and deleting are turned off when a component is opened.
        TSPCompoAdd.Enabled = False
        TSPCompoDel.Enabled = False

        'Chiamo la procedura per Popolare il TreeView del Componente
        Riempi_TVCompo_Compo(ff)

    End Sub

    ''' <summary>
    ''' Opens a scheda for editing and, from its subsystem's Vuoto value, sets the fl_Verde flag.
    ''' </summary>
    Private Sub ModificaSchede(ByVal SchedaNode As TreeNode)
        ' Reset first so the flag is True only for schede under a subsystem whose vuoto is 2.
        fl_Verde = False

        ToolStripOperaDown.Visible = False

        'SPLITTER PRINCIPALE
        With SplitContOpera
            .Dock = DockStyle.Fill
            .Panel2.Controls.Add(SplitContCompo)
            .Panel2Collapsed = False
            .SplitterDistance = Width / 3

            'SPLITTER PER COMPONENTE E MANUALE SCHEDA
            With SplitContCompo
                .Visible = True
                .Dock = DockStyle.Fill
                .Panel1.Controls.Add(TLPCompo)

                TLPCompo.Dock = DockStyle.Fill

                TLPSchede.Dock = DockStyle.Fill
                .Panel2.Controls.Add(TLPSchede)
                .Panel2Collapsed = False
                .Panel2.Visible = True

                .SplitterDistance = Width / 3

                TLPCompo.Visible = True
                TLPSchede.Visible = True
            End With
        End With


        'RICAVO L'ID DEL NODO
        Dim ff As Double
        ff = Val(SchedaNode.Name)

        'ASSOCIO IL FILTRO PER IL RECUPERO DELL'INFORMAZIONI SUL COMPONENTE SPECIFICO
        With SchedeBS
            ' Filtering to one scheda makes the three bindings below show its fields.
            .Filter = "IDSchede = '" & ff & "'"

            'ASSOCIO I DATA BINDING
            TBTitoloS.DataBindings.Add("Text", SchedeBS, "NomeSchede", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBSchedeDes.DataBindings.Add("Text", SchedeBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBSchedeUso.DataBindings.Add("Text", SchedeBS, "UsoCorretto", True, DataSourceUpdateMode.OnPropertyChanged)

            'FILTRO LA TABELLA
            SchedeTable.DefaultView.RowFilter = SchedeBS.Filter

            'INSERISCO NEL LABELCAR IL TITOLO DELLA SCHEDA
            TSCompoLabel.Text = "SCHEDA: " & TBTitoloS.Text.ToString

        End With

        ' Two levels up from a scheda is its subsystem node, so a Name such as "7 IDSub" yields 7.
        Dim fSub As Double = Val(SchedaNode.Parent.Parent.Name)

        SubsisBS.Filter = "IDSubsistema = '" & fSub & "'"

        Dim x As DataTable = SubsisTable

        x.DefaultView.RowFilter = SubsisBS.Filter

        ' Reads the first row left by the subsystem filter. A vuoto of 2 is the same value that
        ' gives icon 13 in the index.
        If x.DefaultView(0).Item("vuoto") = 2 Then
            fl_Verde = True
        End If

        'reset della toolstrip
        LabelCompoNome.Text = ""
        TSPCompoAdd.Enabled = False
        TSPCompoDel.Enabled = False

        'Chiamo la procedura per Popolare il TreeView del Componente
        Riempi_TVCompo_Schede(ff)

    End Sub

#Region "Popola TreeView per MaintCompo All"

    ''' <summary>
    ''' Queries Des_componenti for one component and builds a tree with a root for the component,
    ''' three section nodes, and a title node per detail row.
    ''' </summary>
    Private Sub Riempi_TVCompo_Compo(ByVal My_IdCompo As Integer)

        ' The Integer ID is turned into text and quoted inside the SQL, as in the other filters.
        Dim MyFiltr1 As String = "select * from Des_componenti where IDComponente = '" & My_IdCompo.ToString & "'"

        CompoDesDA = New OleDbDataAdapter(MyFiltr1, MyConn)
        CompoDesCB = New OleDbCommandBuilder(CompoDesDA)
        CompoDesTable = New DataTable
        CompoDesDA.Fill(CompoDesTable)
        CompoDesBS = New BindingSource
        CompoDesBS.DataSource = CompoDesTable

        'Reset del TreeView
        With TVCompoI
            .ImageList = CurrentImmageList
            .Nodes.Clear()
        End With

        Dim NodePadreComp As TreeNode
        ' The root reuses the text of the node that was double-clicked.
        NodePadreComp = TVCompoI.Nodes.Add(My_IdCompo.ToString, GbNodePro.Text.ToString, 4, 4)

        NodePadreComp.Tag = "Componente"
        NodePadreComp.Expand()

        Dim mybot As String = "bot"
        Dim cBottone As String = ""

        ' n runs from 2 to 4, so the names built are bot2 to bot4. They map to Ubicazione,
        ' Documentazione and Requisiti e Prestazioni, and the bot1 branch is not taken.
        For n As Integer = 2 To 4

            mybot = "bot" & n

            Select Case mybot
                Case "bot1"

                Case "bot2"
                    cBottone = "Ubicazione"
                Case "bot3"
                    cBottone = "Documentazione"
                Case "bot4"
                    cBottone = "Requisiti e Prestazioni"
            End Select

            'Add Nodo Bottone
            Dim NodePadreBot As TreeNode = NodePadreComp.Nodes.Add(n & " " & "IDBot", cBottone.ToString, 8, 8)
            NodePadreBot.Tag = "CBottoni"
            NodePadreBot.Expand()

            With CompoDesBS
                ' Restricts the detail rows to those whose bottone matches the current section
                ' name.
                .Filter = "bottone = '" & mybot & "'"
                .Sort = "Titolo"
            End With

            CompoDesTable.DefaultView.RowFilter = CompoDesBS.Filter

            'Scorro la Tabella Figlio DES_COMPONENTI filtrata sul Bottone (mybot) per costruire i nodi
            For Each z In CompoDesTable.DefaultView
                ' Each title node is keyed by the row's PrimaryKey value and uses icon 9.
                NodePadreBot.Nodes.Add(z("PrimaryKey"), z("titolo").ToString, 9, 9).Tag = "CTitoli"
            Next
        Next

        With TVCompoI
            ' Sort orders every level alphabetically by node text, replacing the insertion order.
            ' The root is then expanded.
            .Sort()
            'Epando il primo Nodo dell'Albero
            .Nodes.Item(0).Expand()
        End With

    End Sub

#End Region
End Class
