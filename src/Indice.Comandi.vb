' Handles the toolbar commands of the Indice form: adding, deleting and reordering nodes of the
' TVIndice tree, switching its filter and structure-only views, and adding or deleting title rows
' under the button nodes of the TVCompoI tree. Most edits first change rows in in-memory
' DataTables and then reach the database through AggiornaDataBase, which is also run on close, on
' exit and when the detail panel is closed. The handlers share form-level state: GbNodePro holds
' the node being worked on, NodeBotClick the button node acted on, and flags such as fl_addsub,
' fl_addcompo and fl_addscheda are set around calls to InserisciNuovoElementoTVIndice. Moves keep
' tree order and IDInserimento in step by changing both together.
Imports System.Data.OleDb
Imports System.Windows.Forms

Partial Public Class Indice
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Removes every data binding from the detail controls of the work, card and button panels.
    ''' WinForms throws when a second binding is added for the same property of a control, so
    ''' clearing first lets these controls be bound again to other rows or sources.
    ''' </summary>
    Private Sub DissociaBindigs()
        TBTitolo.DataBindings.Clear()
        RTBOperaDes.DataBindings.Clear()

        TBTitoloS.DataBindings.Clear()
        RTBSchedeDes.DataBindings.Clear()
        RTBSchedeUso.DataBindings.Clear()

        TBBot1Nome.DataBindings.Clear()
        RTBBot1Des.DataBindings.Clear()

        RTBBot2Luogo.DataBindings.Clear()
        RTBBot2Pro.DataBindings.Clear()

        TBBot3Nome.DataBindings.Clear()
        RTBBot3Des.DataBindings.Clear()

        RTBBot4Prest.DataBindings.Clear()
        RTBBot4Liv.DataBindings.Clear()
        RTBBot4Norm.DataBindings.Clear()

        CheckBBot3Man.DataBindings.Clear()

        TBBot5Nome.DataBindings.Clear()
        RTBBot5Des.DataBindings.Clear()
        NumericUpDown5Dur.DataBindings.Clear()
        NumericUpDown5Per.DataBindings.Clear()
        CheckBBot5Utente.DataBindings.Clear()
        TBBot5Euro.DataBindings.Clear()
        ComboBox5Cad.DataBindings.Clear()
        TBBot5Sca.DataBindings.Clear()

        RTBBot7Des.DataBindings.Clear()
        TBBot7CER.DataBindings.Clear()

    End Sub
    ''' <summary>
    ''' Saves all six tables. Validate commits the focused control's pending edit, and each EndEdit
    ''' pushes bound edits into the current row; without these steps Update would miss the last
    ''' change. Each table has its own Try, so one failure does not stop the later updates. Every
    ''' failure is shown with the name of its table. ApriDatabase runs
    ''' only after all six attempts.
    ''' </summary>
    Private Sub AggiornaDataBase()
        Validate()
        Try
            OperaBS.EndEdit()
            OperaDA.Update(OperaTable)
        Catch ex As Exception
            MsgBox(ex.Message & " Opera")
        End Try
        Try
            SubsisBS.EndEdit()
            SubsisDA.Update(SubsisTable)
        Catch ex As Exception
            MsgBox(ex.Message & " Subsis")
        End Try
        Try
            CompoBS.EndEdit()
            CompoDA.Update(CompoTable)
        Catch ex As Exception
            MsgBox(ex.Message & " Compo")
        End Try
        Try
            SchedeBS.EndEdit()
            SchedeDA.Update(SchedeTable)
        Catch ex As Exception
            MsgBox(ex.Message & " Schede")
        End Try
        ' Here a NullReferenceException is dropped without any message, unlike the four tables
        ' above; any other exception is still reported with the table name.
        Try
            CompoDesBS.EndEdit()
            CompoDesDA.Update(CompoDesTable)
        Catch ex As NullReferenceException
            ' nessun componente o scheda aperto: non c'è nulla da salvare
        Catch ex As Exception
            MsgBox(ex.Message & " CompoDes")
        End Try
        Try
            TabBottoniBS.EndEdit()
            TabBottoniDA.Update(TabBottoniTable)
        Catch ex As NullReferenceException
            ' nessun componente o scheda aperto: non c'è nulla da salvare
        Catch ex As Exception
            MsgBox(ex.Message & " TabBottoni")
        End Try

        ApriDatabase()
    End Sub
    ''' <summary>
    ''' Runs on every close of the form. The exit button saves and then calls Close, so on that path
    ''' AggiornaDataBase runs twice.
    ''' </summary>
    Private Sub Indice_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        AggiornaDataBase()
    End Sub
    Private Sub TSPAddOpera_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPAddOpera.Click
        AddOpera()
    End Sub
    Private Sub TSPAddSub_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPAddSub.Click
        ' The flag is true only while InserisciNuovoElementoTVIndice runs and is set back to False
        ' right after, so later inserts do not see it.
        fl_addsub = True
        InserisciNuovoElementoTVIndice("Indice")
        fl_addsub = False
    End Sub
    Private Sub TSPAddCompo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPAddCompo.Click

        ' A component can only be added under a subsystem node; no selection and a node of another
        ' kind both end with the same message and nothing is added.
        If GbNodePro Is Nothing Then
            MsgBox("Non è stato selezionato alcun Sub Sistema", vbOKOnly + vbCritical)
            Exit Sub
        End If
        If GbNodePro.Tag = "Subsistemi" Then
            fl_addcompo = True
            ' flcopyMul is cleared before the insert; unlike fl_addcompo it is not set back
            ' afterwards.
            flcopyMul = False
            InserisciNuovoElementoTVIndice("Indice")
            fl_addcompo = False
        Else
            MsgBox("Non è stato selezionato alcun Sub Sistema", vbOKOnly + vbCritical)
        End If
    End Sub
    Private Sub TSPAddScheda_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPAddScheda.Click
        If GbNodePro Is Nothing Then
            MsgBox("Non è stato selezionato alcun Componente", vbOKOnly + vbCritical)
            Exit Sub
        End If
        ' A card can only be added under a component node, checked the same way as for components
        ' above.
        If GbNodePro.Tag = "Componenti" Then
            fl_addscheda = True
            flcopyMul = False
            InserisciNuovoElementoTVIndice("Indice")
            fl_addscheda = False
        Else
            MsgBox("Non è stato selezionato alcun Componente", vbOKOnly + vbCritical)
        End If
    End Sub
    Private Sub TSPDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPDel.Click
        EliminaMultiplo()
    End Sub
    ''' <summary>
    ''' Swaps IDInserimento between the selected row and the row of its previous sibling, so the
    ''' saved order follows the tree. Nothing happens when GbNodePro is Nothing. MoveNodeUp moves
    ''' TVIndice.SelectedNode, not GbNodePro, so the two must be the same node. If the tag is none
    ''' of the three kinds, nothing moves but the tables are still saved.
    ''' </summary>
    Private Sub TSPSu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPSu.Click
        ' Reorders only when the node has a previous sibling at the same level; for the first
        ' child of a parent nothing is changed and nothing is saved.
        If Not GbNodePro Is Nothing AndAlso Not GbNodePro.PrevNode Is Nothing Then
            Dim dp, dn As DataRow()
            ' Tag is held as Object, so each comparison with a kind name below is late bound.
            Dim k As Object = GbNodePro.Tag
            If k = "Subsistemi" Then
                Dim N As String = GbNodePro.Name.ToString
                Dim P As String = GbNodePro.PrevNode.Name.ToString
                Dim piksub, pikInsert, nikInsert As Int32, nomesub As String
                ' Val takes the leading number of the node Name, so "12" or "12 abc" both give 12,
                ' and that number is quoted in the filter for Select. dn(0) and dp(0) expect one
                ' matching row each; an empty result throws here, and nothing in this method
                ' catches it.
                dn = SubsisTable.Select("IDsubsistema = " & "'" & Val(N) & "'")
                dp = SubsisTable.Select("IDsubsistema = " & "'" & Val(P) & "'")
                piksub = dn(0).Item("IDsubsistema")
                pikInsert = dn(0).Item("IDInserimento")
                nikInsert = dp(0).Item("IDInserimento")
                nomesub = dn(0).Item("nomesubsistema")
                ' Worked swap: if the selected row has IDInserimento 5 and its previous sibling 3,
                ' after these two lines the selected row holds 3 and the sibling 5, so ordering by
                ' IDInserimento puts the selected row first, matching the tree after MoveNodeUp.
                dn(0).Item("IDInserimento") = nikInsert
                dp(0).Item("IDInserimento") = pikInsert
                MoveNodeUp(TVIndice)
            ElseIf k = "Componenti" Then
                Dim N As String = GbNodePro.Name.ToString
                Dim P As String = GbNodePro.PrevNode.Name.ToString
                Dim pikCompo, pikInsert, nikInsert As Int32, nomeCompo As String
                ' Same swap as for subsystems, on CompoTable keyed by IDComponente.
                dn = CompoTable.Select("IDComponente = " & "'" & Val(N) & "'")
                dp = CompoTable.Select("IDComponente = " & "'" & Val(P) & "'")
                pikCompo = dn(0).Item("IDComponente")
                pikInsert = dn(0).Item("IDInserimento")
                nikInsert = dp(0).Item("IDInserimento")
                nomeCompo = dn(0).Item("nomecomponente")
                dn(0).Item("IDInserimento") = nikInsert
                dp(0).Item("IDInserimento") = pikInsert
                MoveNodeUp(TVIndice)
            ElseIf k = "Schede" Then
                Dim N As String = GbNodePro.Name.ToString
                Dim P As String = GbNodePro.PrevNode.Name.ToString
                Dim pikSched, pikInsert, nikInsert As Int32, nomeSched As String
                ' Same swap again, on SchedeTable keyed by IDschede.
                dn = SchedeTable.Select("IDschede = " & "'" & Val(N) & "'")
                dp = SchedeTable.Select("IDschede = " & "'" & Val(P) & "'")
                pikSched = dn(0).Item("IDschede")
                pikInsert = dn(0).Item("IDInserimento")
                nikInsert = dp(0).Item("IDInserimento")
                nomeSched = dn(0).Item("nomeschede")
                dn(0).Item("IDInserimento") = nikInsert
                dp(0).Item("IDInserimento") = pikInsert
                MoveNodeUp(TVIndice)
            End If
            ' Writes the swapped IDInserimento values to the database; it runs for any tag once a
            ' previous sibling exists.
            AggiornaDataBase()
        End If
    End Sub
    ''' <summary>
    ''' Moves the selected node one place up among its siblings by removing it and inserting it at
    ''' the index the previous sibling has after the removal. Example: nod at index 2, nodPrev at 1;
    ''' after Remove nodPrev is still at 1, nod goes in at 1 and nodPrev shifts to 2. A selected
    ''' node is required, since nod.PrevNode is read without a check.
    ''' </summary>
    Private Sub MoveNodeUp(ByVal MyTV As TreeView)
        ' Ottiene il nodo selezionato    
        Dim nod As TreeNode = MyTV.SelectedNode
        Dim nodPrev As TreeNode = nod.PrevNode
        ' Verifica se il nodo immediatamente precedente a quello 
        ' selezionato esiste    
        If Not nodPrev Is Nothing Then
            With MyTV
                ' Inizia l'aggiornamento dell'organigramma 
                .BeginUpdate()
                ' Rimuove il nodo selezionato    
                nod.Remove()
                ' Se il nodo è il primo del ramo di grado inferiore    
                ' si copia nella collezione Nodes della radice  
                If nodPrev.Parent Is Nothing Then
                    .Nodes.Insert(nodPrev.Index, nod)
                Else
                    ' Diversamente inserisce il nodo nella collezione 
                    ' Nodes del nodo genitore   
                    nodPrev.Parent.Nodes.Insert(nodPrev.Index, nod)
                End If
                ' Seleziona il nodo    
                .SelectedNode = nod
                ' Termina l'aggiornamento dell'organigramma    
                .EndUpdate()
            End With
        End If
    End Sub
    ''' <summary>
    ''' Mirror of TSPSu_Click toward the next sibling: IDInserimento is swapped with the row of
    ''' GbNodePro.NextNode, and MoveNodeDown moves TVIndice.SelectedNode, so the two must be the
    ''' same node. The last child of a parent changes nothing and saves nothing; a tag of another
    ''' kind saves without moving.
    ''' </summary>
    Private Sub TSPGiu_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPGiu.Click
        If Not GbNodePro Is Nothing AndAlso Not GbNodePro.NextNode Is Nothing Then

            Dim dp, dn As DataRow()
            Dim k As Object = GbNodePro.Tag
            If k = "Subsistemi" Then
                Dim N As String = GbNodePro.Name.ToString
                Dim P As String = GbNodePro.NextNode.Name.ToString
                Dim piksub, pikInsert, nikInsert As Int32, nomesub As String
                dn = SubsisTable.Select("IDsubsistema = " & "'" & Val(N) & "'")
                dp = SubsisTable.Select("IDsubsistema = " & "'" & Val(P) & "'")
                piksub = dn(0).Item("IDsubsistema")
                pikInsert = dn(0).Item("IDInserimento")
                nikInsert = dp(0).Item("IDInserimento")
                nomesub = dn(0).Item("nomesubsistema")
                dn(0).Item("IDInserimento") = nikInsert
                dp(0).Item("IDInserimento") = pikInsert
                MoveNodeDown(TVIndice)
            ElseIf k = "Componenti" Then
                Dim N As String = GbNodePro.Name.ToString
                Dim P As String = GbNodePro.NextNode.Name.ToString
                Dim pikCompo, pikInsert, nikInsert As Int32, nomeCompo As String
                dn = CompoTable.Select("IDComponente = " & "'" & Val(N) & "'")
                dp = CompoTable.Select("IDComponente = " & "'" & Val(P) & "'")
                pikCompo = dn(0).Item("IDComponente")
                pikInsert = dn(0).Item("IDInserimento")
                nikInsert = dp(0).Item("IDInserimento")
                nomeCompo = dn(0).Item("nomecomponente")
                dn(0).Item("IDInserimento") = nikInsert
                dp(0).Item("IDInserimento") = pikInsert
                MoveNodeDown(TVIndice)
            ElseIf k = "Schede" Then
                Dim N As String = GbNodePro.Name.ToString
                Dim P As String = GbNodePro.NextNode.Name.ToString
                Dim pikSched, pikInsert, nikInsert As Int32, nomeSched As String
                dn = SchedeTable.Select("IDschede = " & "'" & Val(N) & "'")
                dp = SchedeTable.Select("IDschede = " & "'" & Val(P) & "'")
                pikSched = dn(0).Item("IDschede")
                pikInsert = dn(0).Item("IDInserimento")
                nikInsert = dp(0).Item("IDInserimento")
                nomeSched = dn(0).Item("nomeschede")
                dn(0).Item("IDInserimento") = nikInsert
                dp(0).Item("IDInserimento") = pikInsert
                MoveNodeDown(TVIndice)
            End If
            AggiornaDataBase()

        End If
    End Sub
    ''' <summary>
    ''' Moves the selected node one place down. Once nod is removed, nodNext shifts into nod's old
    ''' index, so inserting at nodNext.Index + 1 puts nod just after it. Example: nod at 1, nodNext
    ''' at 2; after Remove nodNext is at 1 and nod is inserted at 2.
    ''' </summary>
    Private Sub MoveNodeDown(ByVal MyTV As TreeView)

        ' Ottiene il nodo selezionato    
        Dim nod As TreeNode = MyTV.SelectedNode
        Dim nodNext As TreeNode = nod.NextNode
        ' Verifica se il nodo immediatamente successivo a quello 
        ' selezionato esiste    
        If Not nodNext Is Nothing Then
            With MyTV
                ' Inizia l'aggiornamento dell'organigramma 
                .BeginUpdate()
                ' Rimuove il nodo selezionato    
                nod.Remove()
                ' Se il nodo è il primo del ramo di grado inferiore    
                ' si copia nella collezione Nodes della radice  
                If nodNext.Parent Is Nothing Then
                    .Nodes.Insert(nodNext.Index + 1, nod)
                Else
                    ' Diversamente inserisce il nodo nella collezione 
                    ' Nodes del nodo genitore   
                    nodNext.Parent.Nodes.Insert(nodNext.Index + 1, nod)
                End If
                ' Seleziona il nodo    
                .SelectedNode = nod
                ' Termina l'aggiornamento dell'organigramma    
                .EndUpdate()
            End With
        End If
    End Sub
    Private Sub TSPEsp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPEsp.Click
        TVIndice.ExpandAll()
    End Sub
    Private Sub TSPComprimi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPComprimi.Click
        ' After collapsing, the first root node is selected; this needs the tree to hold at least
        ' one root node.
        With TVIndice
            .CollapseAll()
            .SelectedNode = .Nodes(0)
        End With
    End Sub

    Private Sub TSPCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCheck.Click
        With TVIndice
            ' CheckBoxes is a Boolean compared with the strings "True" and "False"; by implicit
            ' conversion exactly one case matches, so each click flips the setting. ExpandAll then
            ' shows every node with its box.
            Select Case .CheckBoxes
                Case "True"
                    .CheckBoxes = False
                Case "False"
                    .CheckBoxes = True
            End Select

            .ExpandAll()
        End With
    End Sub

    ''' <summary>
    ''' flStrutture and the enabled state of the two buttons change together, so only one of the two
    ''' commands is available at a time and the guard prevents a repeated fill.
    ''' </summary>
    Private Sub TSPStrutt_on_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPStrutt_on.Click
        If flStrutture = False Then
            TSPStrutt_on.Enabled = False
            TSPStrutt_off.Enabled = True
            flStrutture = True
            LabelIndice.Text = "PROGETTO (Solo Strutture)"
            RiempiTreeViewIndiceStrutture()
        End If
    End Sub

    Private Sub TSPStrutt_off_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPStrutt_off.Click
        If flStrutture = True Then
            flStrutture = False
            TSPStrutt_off.Enabled = False
            TSPStrutt_on.Enabled = True
            LabelIndice.Text = "PROGETTO"
            RiempiTreeViewIndice()
        End If
    End Sub
    ''' <summary>
    ''' Each index sets the label text, flVuoto and the fill routine. Only index 1 uses
    ''' RiempiTreeViewIndiceStrutture; 0, 2 and 3 all use RiempiTreeViewIndice and differ only in
    ''' flVuoto and the label. Any other index, such as -1, leaves everything as it was.
    ''' </summary>
    Private Sub TSPFiltro_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPFiltro.SelectedIndexChanged
        Select Case TSPFiltro.SelectedIndex
            Case 0
                LabelIndice.Text = "PROGETTO"
                flVuoto = 0
                RiempiTreeViewIndice()
            Case 1
                LabelIndice.Text = "PROGETTO (Opere Strutturali)"
                flVuoto = 1
                RiempiTreeViewIndiceStrutture()
            Case 2
                LabelIndice.Text = "PROGETTO (Opere Verdi)"
                flVuoto = 2
                RiempiTreeViewIndice()
            Case 3
                LabelIndice.Text = "PROGETTO (Qualità Aria)"
                flVuoto = 3
                RiempiTreeViewIndice()
        End Select

    End Sub

    ''' <summary>
    ''' TVCerca_I and Fchiamante are set before Show, so they already hold this tree and this form
    ''' when the search form opens as an MDI child of MDIMaint; the child counter is increased by
    ''' one.
    ''' </summary>
    Private Sub TSPCerca_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCerca.Click
        Dim Newsfrm As New frmCercaTesto
        TVCerca_I = TVIndice
        Newsfrm.MdiParent = My.Forms.MDIMaint
        My.Forms.MDIMaint.m_ChildFormNumber += 1
        Newsfrm.Text = "Cerca testo in Progetto"
        Newsfrm.Fchiamante = Me
        Newsfrm.Show()
    End Sub

    Private Sub TSPEsci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPEsci.Click
        AggiornaDataBase()
        Me.Close()
    End Sub
    ''' <summary>
    ''' Adds one new title row under GbNodePro, writes it at once with the adapter, refills the
    ''' table and returns the largest key in it, which the caller uses as the new row's key. CTitoli
    ''' adds to CompoDesTable using the leading numbers of the node Name and of its parent's Name;
    ''' STitoli adds to TabBottoniTable using the card's Name number. Any other tipoBot returns 0,
    ''' which the caller reads as nothing added.
    ''' </summary>
    Private Function AggiungiBottone(ByVal tipoBot As String, ByVal myAddBot As String) As Integer
        Dim MaxPrimaryKey As Integer = 0
        Select Case tipoBot
            Case "CTitoli"
                Dim WhereCompoBot As String
                WhereCompoBot = "IDComponente = " & Val(GbNodePro.Name.ToString)
                With CompoDesTable
                    Dim daStr As DataRow() = .Select(WhereCompoBot)
                    ' Rows.Add() with no values adds an empty row to the table at once; its fields
                    ' are then filled in before Update sends it to the database.
                    Dim newRow As DataRow = .Rows.Add()
                    newRow.Item("IDFabbricato") = Val(GbNodePro.Parent.Name.ToString)
                    newRow.Item("bottone") = myAddBot
                    newRow.Item("IDComponente") = Val(GbNodePro.Name.ToString)
                    newRow.Item("titolo") = "Titolo"
                    newRow.Item("classe_req") = 0
                    CompoDesDA.Update(CompoDesTable)
                    ' Fill reloads the table from the database, so the stored rows and their keys
                    ' are present before MAX is taken; taking MAX as the new key relies on the new
                    ' row having the largest one.
                    CompoDesDA.Fill(CompoDesTable)
                    MaxPrimaryKey = .Compute("MAX(PrimaryKey)", "")
                End With
            Case "STitoli"
                Dim WhereSchedeBot As String
                WhereSchedeBot = "IDSchede = " & Val(GbNodePro.Name.ToString)
                With TabBottoniTable
                    Dim daStr As DataRow() = .Select(WhereSchedeBot)
                    Dim newRow As DataRow = .Rows.Add()
                    newRow.Item("IDBottoni") = myAddBot
                    newRow.Item("IDSchede") = Val(GbNodePro.Name.ToString)
                    newRow.Item("titolo") = "Titolo"
                    newRow.Item("Ditta") = 0
                    newRow.Item("Procedura") = 0
                    newRow.Item("Periodicita") = 0
                    newRow.Item("Durata") = 0
                    TabBottoniDA.Update(TabBottoniTable)
                    ' Same steps as for components, with IDTabBot as the key whose maximum is
                    ' returned.
                    TabBottoniDA.Fill(TabBottoniTable)
                    MaxPrimaryKey = .Compute("MAX(IDTabBot)", "")
                End With
        End Select
        Return MaxPrimaryKey
    End Function
    Private Sub TSPCompoAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoAdd.Click
        Dim MaxPrimKey As Integer
        ' The Tag of NodeBotClick picks the table: CBottoni adds a title under a component and
        ' SBottoni under a card. For CBottoni the stored button code is "bot" plus the leading
        ' number of the node Name, so a Name of "3" gives "bot3".
        If NodeBotClick.Tag = "CBottoni" Then
            Dim litipo As String
            litipo = "bot" & Val(NodeBotClick.Name)
            MaxPrimKey = AggiungiBottone("CTitoli", litipo)
            ' A key of 0 means nothing was added, so no tree node is made. The new node's Name
            ' begins with the key, which EliminaBottone later reads back with Val.
            If MaxPrimKey Then
                Dim NewChildNode As TreeNode
                NewChildNode = NodeBotClick.Nodes.Add(MaxPrimKey & " IDBot", "Titolo", 9, 9)
                NewChildNode.Tag = "CTitoli"
                NewChildNode.Expand()
            End If
        ElseIf NodeBotClick.Tag = "SBottoni" Then
            Dim litipo As String
            ' For SBottoni the node Name itself is stored as IDBottoni, and the button named
            ' B_isdi gets no titles at all.
            litipo = NodeBotClick.Name

            If litipo = "B_isdi" Then Exit Sub

            MaxPrimKey = AggiungiBottone("STitoli", litipo)
            If MaxPrimKey Then
                Dim NewChildNode As TreeNode
                NewChildNode = NodeBotClick.Nodes.Add(MaxPrimKey & " IDBot", "Titolo", 11, 11)
                NewChildNode.Tag = "STitoli"
                NewChildNode.Expand()
            End If

        End If
    End Sub
    ''' <summary>
    ''' Deletes every checked node of TVCompoI or, when none is checked, the single node in
    ''' NodeBotClick. Each checked node is put in NodeBotClick in turn because EliminaBottone works
    ''' only on that field, so after the loop NodeBotClick holds the last checked node.
    ''' </summary>
    Private Sub EliminaBottoneMultiplo()
        Dim MyListCheckNode As New List(Of TreeNode)
        CountCheckNodes(TVCompoI, MyListCheckNode)
        If MyListCheckNode.Count Then
            For Each mynode As TreeNode In MyListCheckNode
                NodeBotClick = mynode
                EliminaBottone()
            Next
        ElseIf Not NodeBotClick Is Nothing Then
            EliminaBottone()
        End If
    End Sub
    ''' <summary>
    ''' Deletes the row behind NodeBotClick after a Yes in the confirm box. The binding source is
    ''' filtered to the row whose key is the leading number of the node Name, so RemoveCurrent
    ''' removes that row, and the tree node is removed with it. The database sees the removal only
    ''' when the adapter Update runs, as in AggiornaDataBase.
    ''' </summary>
    Private Sub EliminaBottone()
        Dim FiltroBot As String
        Dim myBot As Integer

        If NodeBotClick Is Nothing Then Exit Sub
        Try
            Select Case NodeBotClick.Tag
                Case "CTitoli"

                    myBot = Val(NodeBotClick.Name)
                    With CompoDesBS
                        FiltroBot = "PrimaryKey = " & myBot
                        ' The filter stays set after this method, also when the answer is No, so
                        ' anything bound to CompoDesBS keeps seeing only this row until another
                        ' filter is set.
                        .Filter = FiltroBot
                        Dim risposta As String
                        risposta = MsgBox("ATTENZIONE!                    " & vbCrLf _
                                          & "Vuoi eliminare l'elemento:" & vbCrLf & vbCrLf & _
                                          NodeBotClick.Parent.Text.ToString() & ": " & vbCrLf & _
                                          NodeBotClick.Text.ToString() & "?" & vbCrLf & vbCrLf, vbCritical + vbYesNo)


                        If risposta = vbYes Then
                            .RemoveCurrent()
                            NodeBotClick.Remove()
                        End If


                    End With
                Case "STitoli"
                    myBot = Val(NodeBotClick.Name)
                    With TabBottoniBS
                        FiltroBot = "IDTabBot = " & myBot
                        ' Same filtering as above, on TabBottoniBS by IDTabBot.
                        .Filter = FiltroBot
                        Dim risposta As String
                        risposta = MsgBox("ATTENZIONE!                    " & vbCrLf _
                                          & "Vuoi eliminare l'elemento " & vbCrLf & vbCrLf & NodeBotClick.Parent.Text.ToString() & ": " _
                                          & NodeBotClick.Text.ToString() & "?" & vbCrLf & vbCrLf, vbCritical + vbYesNo)


                        If risposta = vbYes Then
                            .RemoveCurrent()
                            NodeBotClick.Remove()
                        End If

                    End With
            End Select
            ' Clearing the selection leaves no node selected in TVCompoI after a deletion attempt.
            TVCompoI.SelectedNode = Nothing
        Catch ex As Exception
            ' Any exception in the steps above, for example a node without a parent when the
            ' message is built, ends with this same message.
            MsgBox("Non è stato selezionato alcuna proprietà da cancellare", vbExclamation, "Attenzione")
        Finally
            ' The delete button is disabled on every path, success or failure.
            TSPCompoDel.Enabled = False
        End Try


    End Sub
    Private Sub TSPCompoDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoDel.Click
        EliminaBottoneMultiplo()
    End Sub
    Private Sub TSPCompoImm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoImm.Click
        Dim Newsfrm As New frmImmagine
        ' GbImmNode is set to GbNodePro before the modal dialog opens, so it already holds that
        ' node while frmImmagine is shown.
        GbImmNode = GbNodePro
        Newsfrm.ShowDialog()
    End Sub

    Private Sub TSPCompoEsp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoEsp.Click
        TVCompoI.ExpandAll()
    End Sub

    Private Sub TSPCompoComprimi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoComprimi.Click
        TVCompoI.CollapseAll()
    End Sub

    ''' <summary>
    ''' Toggles CheckBoxes the same way as TSPCheck_Click, but then expands only the first root
    ''' node, which must exist.
    ''' </summary>
    Private Sub TSPCompoCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoCheck.Click
        With TVCompoI
            Select Case .CheckBoxes
                Case "True"
                    .CheckBoxes = False
                Case "False"
                    .CheckBoxes = True
            End Select
            .Nodes(0).Expand()
        End With
    End Sub

    Private Sub TSPCompoEsci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoEsci.Click
        ' Empties and collapses the second panel of SplitContOpera, then saves all tables through
        ' AggiornaDataBase.
        With SplitContOpera
            .Panel2.Controls.Clear()
            .Panel2Collapsed = True
            AggiornaDataBase()

        End With
    End Sub

End Class
