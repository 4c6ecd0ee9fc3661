' Gives the Archivio form its commands: toolbar handlers that add, delete, reorder, filter and
' search nodes of the TVArchivio tree and entries of TVCompoA, plus helpers that carry these
' changes to the database. Subsystems, components, sheets, descriptions and buttons are edited in
' the form's in-memory tables, and those edits reach the database when AggiornaDataBase runs,
' which happens after tree deletes and moves, on exit and on close. Linked rows in Des_componenti,
' Tab_Bottoni, Tab_Con_RP and Tab_Con_AN are loaded into short-lived adapters over aconn and
' deleted at once instead. Handlers share state through fields such as GbNodeArc, NodeBotClick and
' fl_delpro, and through flags that are raised only for the length of one call.
Imports System.Data.OleDb
Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Finds every sheet row whose mycampo column equals myid, so it serves both a single sheet
    ''' (IDSchede) and all sheets of one component (IDComponente). The rows are only marked deleted
    ''' here and leave the database at the next AggiornaDataBase, while their buttons are removed
    ''' from the database at once.
    ''' </summary>
    Private Sub RemoveScheda(ByRef mycampo As Object, ByVal myid As Object)
        Dim MRows() As DataRow = SchedeTable.Select(mycampo & " = '" & myid & "'")
        If MRows.Count <> 0 Then
            For Each Mybrow As DataRow In MRows
                ' A confirmation is asked for each row only when the node being deleted is the
                ' sheet itself; when a component or subsystem is deleted the question was already
                ' asked once, so its sheets go without asking.
                If GbNodeArc.Tag = "Schede" Then
                    Dim r As Integer = MsgBox("ATTENZIONE!                    " & Chr(13) & Chr(10) & "Vuoi eliminare la Scheda:      " & Chr(13) & Chr(10) & Chr(13) & Chr(10) & Mybrow("nomeschede").ToString & "?" & Chr(13) & Chr(10) & Chr(13) & Chr(10), MsgBoxStyle.Critical + vbYesNo)
                    If r = vbYes Then
                        With Mybrow
                            ' The id is read before Delete, because a row marked deleted no longer
                            ' gives its values back normally.
                            RemoveSchedaDaTabBottoni(.Item("idschede"))
                        End With
                        Mybrow.Delete()
                        ' Tells EliminaClick that something was removed, so it drops the tree node
                        ' and saves; a refusal leaves the flag as it was.
                        fl_delpro = True
                    End If
                Else
                    With Mybrow
                        RemoveSchedaDaTabBottoni(.Item("idschede"))
                    End With
                    Mybrow.Delete()
                    fl_delpro = True
                End If
            Next
        End If
    End Sub
    Private Sub RemoveCompoDaDescomponenti(ByRef my_idcomp As Object)
        Dim MySql As String
        ' OleDb binds parameters by position to the ? placeholder, so the parameter name is only a
        ' label.
        MySql = "select * from Des_componenti where IDComponente = ?"
        Dim TabAdap_TB As New OleDbDataAdapter(MySql, aconn)
        TabAdap_TB.SelectCommand.Parameters.AddWithValue("@IDComponente", CStr(my_idcomp))
        ' The command builder derives from this single-table select the DELETE command that Update
        ' needs.
        Dim TabComBuil_TB As New OleDbCommandBuilder(TabAdap_TB)
        Dim TabTable_TB As New DataTable
        Dim TabBindSrc_TB As New BindingSource
        With TabAdap_TB
            .Fill(TabTable_TB)
            TabBindSrc_TB.DataSource = TabTable_TB
        End With
        If TabBindSrc_TB.Count <> 0 Then
            TabBindSrc_TB.MoveFirst()
            ' Delete only marks the rows; the Update below removes them from the database
            ' immediately, independent of the form's own tables.
            For Each Mybrow In TabTable_TB.Rows
                Mybrow.Delete()
            Next
        End If

        '
        'AGGIORNO DATABASE      '
        '
        Try
            ' Errors from the save reach the caller.
            Me.Validate()
            TabBindSrc_TB.EndEdit()
            TabAdap_TB.Update(TabTable_TB)
            TabAdap_TB.Dispose()
            TabComBuil_TB.Dispose()
            TabTable_TB.Dispose()
            TabBindSrc_TB.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Sub
    Private Sub RemoveSchedaDaTabBottoni(ByRef my_idsh As Object)
        Dim MySql As String
        ' Same pattern as RemoveCompoDaDescomponenti, for the buttons of one sheet; each button's
        ' links are deleted before the button itself.
        MySql = "select * from Tab_Bottoni where IDSchede = ?"
        Dim TabAdap_TB As New OleDbDataAdapter(MySql, aconn)
        TabAdap_TB.SelectCommand.Parameters.AddWithValue("@IDSchede", my_idsh)
        Dim TabComBuil_TB As New OleDbCommandBuilder(TabAdap_TB)
        Dim TabTable_TB As New DataTable
        Dim TabBindSrc_TB As New BindingSource
        With TabAdap_TB
            .Fill(TabTable_TB)
            TabBindSrc_TB.DataSource = TabTable_TB
        End With
        If TabBindSrc_TB.Count <> 0 Then
            TabBindSrc_TB.MoveFirst()
            For Each Mybrow In TabTable_TB.Rows
                MySql = "select * from Tab_Con_RP where IDTabBot = ?"
                ' Each call to the link helper commits its own delete, so links already removed
                ' stay removed even if a later step throws.
                RemovedaTabCon_ANRP(MySql, Mybrow.Item("idtabbot"))
                MySql = "select * from Tab_Con_AN where IDTabBot = ?"
                RemovedaTabCon_ANRP(MySql, Mybrow.Item("idtabbot"))
                Mybrow.Delete()
            Next
        End If
        '
        'AGGIORNO DATABASE      '
        '
        Try
            Me.Validate()
            TabBindSrc_TB.EndEdit()
            TabAdap_TB.Update(TabTable_TB)
            TabAdap_TB.Dispose()
            TabComBuil_TB.Dispose()
            TabTable_TB.Dispose()
            TabBindSrc_TB.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Deletes, and commits at once, every row the given select returns. With no id no parameter is
    ''' bound, so the query must then be complete without a placeholder.
    ''' </summary>
    Private Sub RemovedaTabCon_ANRP(ByVal mysql As String, Optional ByVal myidtabbot As Object = Nothing)
        Dim TabAdap_CM As New OleDbDataAdapter(mysql, aconn)
        If myidtabbot IsNot Nothing Then
            TabAdap_CM.SelectCommand.Parameters.AddWithValue("@IDTabBot", myidtabbot)
        End If
        Dim TabComBuil_CM As New OleDbCommandBuilder(TabAdap_CM)
        Dim TabTable_CM As New DataTable
        Dim TabBindSrc_CM As New BindingSource
        With TabAdap_CM
            .Fill(TabTable_CM)
            TabBindSrc_CM.DataSource = TabTable_CM
        End With
        If TabBindSrc_CM.Count <> 0 Then
            TabBindSrc_CM.MoveFirst()
            For Each Mybrow In TabTable_CM.Rows
                Mybrow.Delete()
            Next
        End If

        '
        'AGGIORNO DATABASE      '
        '
        Try
            Me.Validate()
            TabBindSrc_CM.EndEdit()
            TabAdap_CM.Update(TabTable_CM)
            TabAdap_CM.Dispose()
            TabComBuil_CM.Dispose()
            TabTable_CM.Dispose()
            TabBindSrc_CM.Dispose()
        Catch ex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' Loads the whole table and returns the largest value in col, e.g. 7 for values 3, 7 and 5.
    ''' </summary>
    Private Function TrovaMaxId(ByVal table As String, ByVal col As String) As Integer
        Dim Max As Integer = 0
        Dim MySql As String
        MySql = "select * from " & table
        Dim TabAdap_CM As New OleDbDataAdapter(MySql, aconn)
        Dim TabComBuil_CM As New OleDbCommandBuilder(TabAdap_CM)
        Dim TabTable_CM As New DataTable
        Dim TabBindSrc_CM As New BindingSource
        With TabAdap_CM
            .Fill(TabTable_CM)
            TabBindSrc_CM.DataSource = TabTable_CM
        End With
        ' On an empty table Compute returns DBNull, and 0 is returned.
        Dim MaxVal As Object = TabTable_CM.Compute("MAX(" & col & ")", "")
        ' The assignment narrows the maximum to Integer, so col must hold whole numbers within
        ' Integer range.
        If Not IsDBNull(MaxVal) Then Max = MaxVal
        '
        'DISPOSE      '
        '
        TabAdap_CM.Dispose()
        TabComBuil_CM.Dispose()
        TabTable_CM.Dispose()
        TabBindSrc_CM.Dispose()

        Return Max
    End Function

    ''' <summary>
    ''' Unhooks each listed property control from its data source, so edits in them no longer reach
    ''' any row. A property must be unbound like this before it is bound again, since WinForms
    ''' refuses a second binding on the same property.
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
    ''' Validate commits the edit in the focused control, and EndEdit commits the current row of
    ''' each binding source before saving. Each table is saved in its own Try, so one failure does
    ''' not stop the rest. Each failure is shown with the table's name.
    ''' </summary>
    Private Sub AggiornaDataBase()
        ' Runs before any EndEdit so the value still being typed in the focused control is pushed
        ' into its row first.
        Me.Validate()

        Try

            SubsisBS.EndEdit()
            ' After a successful Update the adapter accepts the changes, so a later save with no
            ' new edits writes nothing.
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
    End Sub

    Private Sub Archivio_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Every close, including one not started by TSPEsci, saves the pending edits.
        AggiornaDataBase()
    End Sub

    Private Sub BTNReq_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNReq.Click
        Dim frmReq As New frmCLRequisiti
        ' The requirements dialog reads the shared MyConn, so it points at the archive connection
        ' only while the modal dialog is open and goes back to pconn afterwards.
        MyConn = aconn
        frmReq.ShowDialog()
        frmReq.WindowState = FormWindowState.Normal
        MyConn = pconn
        frmReq.Dispose()
    End Sub
    Private Sub TSPAddSub_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPAddSub.Click
        ' Raised only for the length of the insert call and lowered once it returns; the two add
        ' handlers below do the same with their own flags.
        fl_addsub = True
        InserisciNuovoElementoTVArchivio("Archivio")
        fl_addsub = False
    End Sub

    Private Sub TSPAddCompo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPAddCompo.Click
        ' A component can only be added under a subsystem node; no node, or a node of another
        ' kind, gives the same message.
        If GbNodeArc Is Nothing Then
            MsgBox("Non è stato selezionato alcun Sub Sistema", MsgBoxStyle.Critical)
            Exit Sub
        End If
        If GbNodeArc.Tag = "Subsistemi" Then
            fl_addcompo = True
            InserisciNuovoElementoTVArchivio("Archivio")
            fl_addcompo = False
        Else
            MsgBox("Non è stato selezionato alcun Sub Sistema", MsgBoxStyle.Critical)
        End If
    End Sub
    Private Sub TSPAddScheda_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPAddScheda.Click
        If GbNodeArc Is Nothing Then
            MsgBox("Non è stato selezionato alcun Componente", MsgBoxStyle.Critical)
            Exit Sub
        End If
        ' Likewise a sheet can only be added under a component node.
        If GbNodeArc.Tag = "Componenti" Then
            fl_addscheda = True
            InserisciNuovoElementoTVArchivio("Archivio")
            fl_addscheda = False
        Else
            MsgBox("Non è stato selezionato alcun Componente", MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub TSPToProg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPToProg.Click
        InserisciMultiplo()
    End Sub

    Private Sub TSPDel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPDel.Click
        ' In checkbox mode every checked node is deleted, otherwise only the current node
        ' GbNodeArc.
        If TVArchivio.CheckBoxes = True Then
            EliminaMultiplo()
        Else
            EliminaClick()
        End If
        ' Closing the properties panel also saves, and DoEvents lets the tree repaint before the
        ' handler returns.
        TSPCompoEsci_Click(TSPCompoEsci, New System.EventArgs)
        Application.DoEvents()

    End Sub

    ''' <summary>
    ''' Elimina l'elemento GbNodeArc con tutto il suo contenuto: per un subsistema o un componente
    ''' chiede conferma una volta, per una scheda la chiede RemoveScheda. I componenti perdono le
    ''' descrizioni, le schede le voci e i legami. Il nodo sparisce solo se qualcosa è stato tolto.
    ''' </summary>
    Private Sub EliminaClick()
        ' Val reads the leading digits of the node name, e.g. 12 from "12 IDBot", and gives 0 when
        ' there are none.
        Dim myid As Integer = Val(GbNodeArc.Name)
        ' Reset so that only a delete made during this call removes the node.
        fl_delpro = False
        Select Case GbNodeArc.Tag
            Case "Subsistemi", "Componenti"
                Dim r As Integer = MsgBox("ATTENZIONE!                    " & Chr(13) & Chr(10) & "Vuoi eliminare con tutto il suo contenuto:" & Chr(13) & Chr(10) & Chr(13) & Chr(10) & GbNodeArc.Text & "?" & Chr(13) & Chr(10) & Chr(13) & Chr(10), MsgBoxStyle.Critical + vbYesNo)
                If r <> vbYes Then Exit Sub
                ' For a subsystem every component whose IDSubsistema matches is removed; for a
                ' component only the row with that IDComponente.
                Dim mycampo As String = "IDComponente"
                If GbNodeArc.Tag = "Subsistemi" Then mycampo = "IDSubsistema"
                For Each Mybrow As DataRow In CompoTable.Select(mycampo & " = '" & myid & "'")
                    ' For each component its descriptions are deleted in the database at once,
                    ' then its sheets go without further questions because the node is not a
                    ' sheet, and last the component row is marked; its id is read before that
                    ' Delete.
                    RemoveCompoDaDescomponenti(Mybrow("IDComponente"))
                    RemoveScheda("IDComponente", Mybrow("IDComponente"))
                    Mybrow.Delete()
                Next
                ' The same field picks out the subsystem row itself when a subsystem is deleted.
                For Each Mybrow As DataRow In SubsisTable.Select(mycampo & " = '" & myid & "'")
                    Mybrow.Delete()
                Next
                fl_delpro = True
            Case "Schede"
                ' Here fl_delpro becomes True only if the user confirms inside RemoveScheda.
                RemoveScheda("IDSchede", myid)
        End Select
        If fl_delpro Then
            GbNodeArc.Remove()
            AggiornaDataBase()
        End If
    End Sub

    ''' <summary>
    ''' Elimina gli elementi spuntati. Un nodo il cui padre è spuntato se ne va con il padre, per
    ''' cui si elimina solo il primo nodo spuntato di ogni ramo (la radice non conta).
    ''' </summary>
    Private Sub EliminaMultiplo()
        Dim ListNode As New List(Of TreeNode)
        CountCheckNodes(TVArchivio, ListNode)
        ' The loop variable is the shared field GbNodeArc, so each EliminaClick call acts on that
        ' turn's node and asks its own confirmation.
        For Each GbNodeArc In ListNode
            ' Example: a checked component under a checked subsystem is skipped, since deleting
            ' the subsystem already takes it; under an unchecked subsystem it is deleted by
            ' itself.
            If GbNodeArc.Parent IsNot Nothing AndAlso (Not GbNodeArc.Parent.Checked Or GbNodeArc.Parent.Tag = "Archivio") Then
                EliminaClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Moves a subsystem, component or sheet one place up: in the data by trading IDInserimento
    ''' with the previous sibling, in the tree through MoveNodeUp, then saves.
    ''' </summary>
    Private Sub TSPSu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPSu.Click
        If GbNodeArc Is Nothing Then
            Exit Sub
        End If
        ' The first child cannot move up, so nothing changes.
        Dim ctrlsuccessivo As TreeNode = GbNodeArc.PrevNode
        If ctrlsuccessivo Is Nothing Then
            Exit Sub
        End If
        Dim MyIDSub As Integer
        Dim IDSub As Integer
        Dim MyIDInsert As Integer
        Dim myArray() As DataRow
        Dim myArray1() As DataRow
        Dim Mybrow, Mybrow1 As DataRow

        Select Case GbNodeArc.Tag
            Case "Subsistemi"
                ' The previous sibling is looked up in the same table, so it must be of the same
                ' kind, and both nodes need a matching row or taking element 0 throws.
                myArray = SubsisTable.Select("IDsubsistema = '" & Val(GbNodeArc.Name) & "'")
                myArray1 = SubsisTable.Select("IDsubsistema = '" & Val(GbNodeArc.PrevNode.Name) & "'")

                Mybrow = myArray(0)
                Mybrow1 = myArray1(0)
                MyIDSub = Mybrow("IDsubsistema")
                MyIDInsert = Mybrow("IDInserimento")
                IDSub = Mybrow1("IDInserimento")
                Dim NomeSub As String = Mybrow("nomesubsistema")

                ' Example: this row has 5 and the previous one 3; afterwards this row has 3 and
                ' the previous one 5.
                Mybrow("IDInserimento") = IDSub
                Mybrow1("IDInserimento") = MyIDInsert

                ' MoveNodeUp moves the tree's SelectedNode while the rows come from GbNodeArc, so
                ' both must be the same node for the tree and the data to agree.
                MoveNodeUp(TVArchivio)
            Case "Componenti"
                myArray = CompoTable.Select("IDComponente = '" & Val(GbNodeArc.Name) & "'")
                myArray1 = CompoTable.Select("IDComponente = '" & Val(GbNodeArc.PrevNode.Name) & "'")

                Mybrow = myArray(0)
                Mybrow1 = myArray1(0)
                MyIDSub = Mybrow("IDComponente")
                MyIDInsert = Mybrow("IDInserimento")
                IDSub = Mybrow1("IDInserimento")
                Dim NomeSub As String = Mybrow("nomecomponente")

                Mybrow("IDInserimento") = IDSub
                Mybrow1("IDInserimento") = MyIDInsert

                MoveNodeUp(TVArchivio)
            Case "Schede"
                myArray = SchedeTable.Select("IDschede = '" & Val(GbNodeArc.Name) & "'")
                myArray1 = SchedeTable.Select("IDschede = '" & Val(GbNodeArc.PrevNode.Name) & "'")

                Mybrow = myArray(0)
                Mybrow1 = myArray1(0)
                MyIDSub = Mybrow("IDschede")
                MyIDInsert = Mybrow("IDInserimento")
                IDSub = Mybrow1("IDInserimento")
                Dim NomeSub As String = Mybrow("nomeschede")

                Mybrow("IDInserimento") = IDSub
                Mybrow1("IDInserimento") = MyIDInsert

                MoveNodeUp(TVArchivio)
        End Select
        AggiornaDataBase()
    End Sub
    ''' <summary>
    ''' Exits for a first child, so a node never leaves its parent.
    ''' </summary>
    Private Sub MoveNodeUp(ByVal MyTV As TreeView)
        Dim SelNode As TreeNode = MyTV.SelectedNode
        Dim PrevNode As TreeNode = SelNode.PrevNode

        If PrevNode Is Nothing Then
            Exit Sub
        End If
        With MyTV
            .BeginUpdate()
            ' Removing the node clears the selection, which is set back below.
            SelNode.Remove()
            If PrevNode.Parent Is Nothing Then
                ' PrevNode stands before the removed node, so its index is unchanged; e.g. A, B, C
                ' with C selected becomes A, C, B by inserting at B's index 1.
                .Nodes.Insert(PrevNode.Index, SelNode)

            Else
                PrevNode.Parent.Nodes.Insert(PrevNode.Index, SelNode)
            End If
            .SelectedNode = SelNode
            .EndUpdate()
        End With
    End Sub
    ''' <summary>
    ''' Mirror of TSPSu_Click using the next sibling; the same rules on matching rows and on
    ''' GbNodeArc being the selected node hold.
    ''' </summary>
    Private Sub TSPGiu_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPGiu.Click
        If GbNodeArc Is Nothing Then
            Exit Sub
        End If
        Dim ctrlsuccessivo As TreeNode = GbNodeArc.NextNode
        If ctrlsuccessivo Is Nothing Then
            Exit Sub
        End If
        Dim MyIDSub As Integer
        Dim IDSub As Integer
        Dim MyIDInsert As Integer

        Select Case GbNodeArc.Tag
            Case "Subsistemi"
                Dim myArray() As DataRow = SubsisTable.Select("IDsubsistema = '" & Val(GbNodeArc.Name) & "'")
                Dim myArray1() As DataRow = SubsisTable.Select("IDsubsistema = '" & Val(GbNodeArc.NextNode.Name) & "'")

                Dim Mybrow As DataRow = myArray(0)
                Dim Mybrow1 As DataRow = myArray1(0)
                MyIDSub = Mybrow("IDsubsistema")
                MyIDInsert = Mybrow("IDInserimento")
                IDSub = Mybrow1("IDInserimento")
                Dim NomeSub As String = Mybrow("nomesubsistema")

                Mybrow("IDInserimento") = IDSub
                Mybrow1("IDInserimento") = MyIDInsert

                MoveNodeDown(TVArchivio)
            Case "Componenti"
                Dim myArray() As DataRow = CompoTable.Select("IDComponente = '" & Val(GbNodeArc.Name) & "'")
                Dim myArray1() As DataRow = CompoTable.Select("IDComponente = '" & Val(GbNodeArc.NextNode.Name) & "'")

                Dim Mybrow As DataRow = myArray(0)
                Dim Mybrow1 As DataRow = myArray1(0)
                MyIDSub = Mybrow("IDComponente")
                MyIDInsert = Mybrow("IDInserimento")
                IDSub = Mybrow1("IDInserimento")
                Dim NomeSub As String = Mybrow("nomecomponente")

                Mybrow("IDInserimento") = IDSub
                Mybrow1("IDInserimento") = MyIDInsert

                MoveNodeDown(TVArchivio)
            Case "Schede"
                Dim myArray() As DataRow = SchedeTable.Select("IDschede = '" & Val(GbNodeArc.Name) & "'")
                Dim myArray1() As DataRow = SchedeTable.Select("IDschede = '" & Val(GbNodeArc.NextNode.Name) & "'")

                Dim Mybrow As DataRow = myArray(0)
                Dim Mybrow1 As DataRow = myArray1(0)
                MyIDSub = Mybrow("IDschede")
                MyIDInsert = Mybrow("IDInserimento")
                IDSub = Mybrow1("IDInserimento")
                Dim NomeSub As String = Mybrow("nomeschede")

                ' Example: this row has 3 and the next one 5; they become 5 and 3.
                Mybrow("IDInserimento") = IDSub
                Mybrow1("IDInserimento") = MyIDInsert

                MoveNodeDown(TVArchivio)
        End Select
        AggiornaDataBase()
    End Sub
    Private Sub MoveNodeDown(ByVal MyTV As TreeView)
        Dim SelNode As TreeNode = MyTV.SelectedNode
        Dim NextNode As TreeNode = SelNode.NextNode

        If NextNode Is Nothing Then
            Exit Sub
        End If
        With MyTV
            .BeginUpdate()
            SelNode.Remove()
            If NextNode.Parent Is Nothing Then
                ' After the removal NextNode's index has dropped by one, so +1 puts the node right
                ' after it; e.g. A, B, C with A selected becomes B, A, C by inserting at 1.
                .Nodes.Insert(NextNode.Index + 1, SelNode)

            Else
                NextNode.Parent.Nodes.Insert(NextNode.Index + 1, SelNode)
            End If
            .SelectedNode = SelNode
            .EndUpdate()
        End With

    End Sub

    Private Sub TSPEsp_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPEsp.Click
        TVArchivio.ExpandAll()
    End Sub

    Private Sub TSPComprimi_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPComprimi.Click
        TVArchivio.CollapseAll()
    End Sub


    Private Sub TSPCheck_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPCheck.Click
        With TVArchivio
            Select Case .CheckBoxes
                ' The Boolean is compared with the strings "True" and "False", which Visual Basic
                ' converts, so each click toggles the checkboxes and enables the multiple insert
                ' button only while they are shown.
                Case "True"
                    .CheckBoxes = False
                    TSPToProg.Enabled = False
                Case "False"
                    .CheckBoxes = True
                    TSPToProg.Enabled = True
            End Select
            .CollapseAll()
            ' The tree is then shown collapsed with only the first root open, so it needs at least
            ' one root node.
            .Nodes(0).Expand()
        End With

    End Sub

    Private Sub TSPCerca_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPCerca.Click
        Dim frmcerca As New frmCercaTesto
        ' The search form receives the tree to search through the shared TVCerca_A and this form
        ' as its caller, and opens as a non-modal MDI child.
        TVCerca_A = TVArchivio
        frmcerca.MdiParent = MDIMaint
        MDIMaint.m_ChildFormNumber = MDIMaint.m_ChildFormNumber + 1
        frmcerca.Text = "Cerca testo in Archivio"
        frmcerca.Fchiamante = Me
        frmcerca.Show()
    End Sub

    Private Sub TSPEsci_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPEsci.Click
        ' Close raises Closed, whose handler saves once more.
        AggiornaDataBase()
        Me.Close()
    End Sub

    Private Sub TSPStrutt_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPStrutt.Click
        ' Toggles between all subsystems and only those with Vuoto = 1; the tree is rebuilt from
        ' the filtered source each time.
        If flStrutture_arc = False Then
            TSPStrutt.Image = My.Resources.strutture_arc
            flStrutture_arc = True
            LabelArchivio.Text = "ARCHIVIO (Solo Strutture)"
            SubsisBS.Filter = "Vuoto = 1"
        Else
            flStrutture_arc = False
            TSPStrutt.Image = My.Resources.strutture_arc_no
            LabelArchivio.Text = "ARCHIVIO"
            SubsisBS.Filter = ""
        End If
        RiempiTreeViewArchivio()
    End Sub

    Private Sub TSPFiltro_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPFiltro.SelectedIndexChanged
        ' Indexes 1 to 3 show only subsystems whose Vuoto equals the index, and 0 clears the
        ' filter. This handler and TSPStrutt_Click write the same filter, so the last one used
        ' wins, and this one leaves flStrutture_arc unchanged.
        Select Case TSPFiltro.SelectedIndex
            Case 0
                LabelArchivio.Text = "ARCHIVIO"
                SubsisBS.Filter = ""
            Case 1
                LabelArchivio.Text = "ARCHIVIO (Opere Strutturali)"
                SubsisBS.Filter = "Vuoto = 1"
            Case 2
                LabelArchivio.Text = "ARCHIVIO (Opere Verdi)"
                SubsisBS.Filter = "Vuoto = 2"
            Case 3
                LabelArchivio.Text = "ARCHIVIO (Qualità Aria)"
                SubsisBS.Filter = "Vuoto = 3"
        End Select
        RiempiTreeViewArchivio()
    End Sub
    ''' <summary>
    ''' Adds a new entry row for the node GbNodeArc, saves it at once and returns its key; an
    ''' unknown tipoBot returns 0, which the caller treats as nothing added.
    ''' </summary>
    Private Function AggiungiBottone(ByVal tipoBot As String, ByVal myAddBot As String) As Integer
        Dim ritorno As Integer = 0
        Select Case tipoBot
            Case "CTitoli"
                Dim MyCompoDesTable = CompoDesTable
                MyCompoDesTable.Select("IDComponente = " & Val(GbNodeArc.Name.ToString) & "")
                Dim row As DataRow
                row = MyCompoDesTable.Rows.Add()
                With row
                    ' The parent node's number goes into IDFabbricato and the node's own number
                    ' into IDComponente.
                    .Item("IDFabbricato") = Val(GbNodeArc.Parent.Name.ToString)
                    .Item("bottone") = myAddBot
                    .Item("IDComponente") = Val(GbNodeArc.Name.ToString)
                    .Item("titolo") = "Titolo"
                    .Item("classe_req") = 0

                End With

                ' Saving and refilling straight away brings the key assigned by the database into
                ' the table; the new row is taken to be the one with the largest PrimaryKey, e.g.
                ' 41 when the others run up to 40.
                CompoDesDA.Update(CompoDesTable)
                CompoDesDA.Fill(CompoDesTable)
                ritorno = MyCompoDesTable.Compute("MAX(PrimaryKey)", "")
                MyCompoDesTable = Nothing
            Case "STitoli"
                Dim MyTabBottoniTable = TabBottoniTable
                MyTabBottoniTable.Select("IDSchede = " & Val(GbNodeArc.Name.ToString) & "")
                Dim row As DataRow
                row = MyTabBottoniTable.Rows.Add()
                With row
                    ' The clicked button node's name is stored as IDBottoni and the sheet's number
                    ' as IDSchede; the other numeric fields start at 0.
                    .Item("IDBottoni") = myAddBot
                    .Item("IDSchede") = Val(GbNodeArc.Name.ToString)
                    .Item("titolo") = "Titolo"

                    .Item("Ditta") = 0
                    .Item("Procedura") = 0
                    .Item("Periodicita") = 0
                    .Item("Durata") = 0
                End With

                TabBottoniDA.Update(TabBottoniTable)
                TabBottoniDA.Fill(TabBottoniTable)
                ' As above, the largest IDTabBot after the refill is returned as the new row's
                ' key.
                ritorno = MyTabBottoniTable.Compute("MAX(IDTabBot)", "")
                MyTabBottoniTable = Nothing
        End Select
        Return ritorno

    End Function

    Private Sub TSPCompoAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPCompoAdd.Click
        ' NodeBotClick must be set, and only button nodes of a component (CBottoni) or of a sheet
        ' (SBottoni) get a new child.
        Select Case NodeBotClick.Tag
            Case "CBottoni"
                ' E.g. a node named "3" gives the button code "bot3".
                Dim myAddBot As String = "bot" & Val(NodeBotClick.Name)
                Dim Myid As Integer = AggiungiBottone("CTitoli", myAddBot)
                If Myid Then
                    ' The key "41 IDBot" lets Val recover 41 when the entry is deleted; image 9
                    ' marks component entries and 11 sheet entries.
                    Dim Myknode As TreeNode = NodeBotClick.Nodes.Add(Myid & " IDBot", "Titolo", 9, 9)
                    Myknode.Tag = "CTitoli"
                    Myknode.Expand()
                End If

            Case "SBottoni"
                Dim myAddBot As String = NodeBotClick.Name
                Dim Myid As Integer = AggiungiBottone("STitoli", myAddBot)
                If Myid Then
                    Dim Myknode As TreeNode = NodeBotClick.Nodes.Add(Myid & " IDBot", "Titolo", 11, 11)
                    Myknode.Tag = "STitoli"
                    Myknode.Expand()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Elimina le voci spuntate di TVCompoA o, se nessuna è spuntata, quella cliccata. Ogni voce
    ''' chiede conferma; una voce di scheda porta via anche i suoi legami in Tab_Con_RP e
    ''' Tab_Con_AN. Le righe lasciano il database al prossimo AggiornaDataBase.
    ''' </summary>
    Private Sub TSPCompoDel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoDel.Click
        Dim MyListCheckNode As New List(Of TreeNode)
        CountCheckNodes(TVCompoA, MyListCheckNode)
        ' With nothing checked and no clicked node the list stays empty and nothing is deleted.
        If MyListCheckNode.Count = 0 And Not NodeBotClick Is Nothing Then MyListCheckNode.Add(NodeBotClick)
        For Each mynode As TreeNode In MyListCheckNode
            ' Each node in turn becomes NodeBotClick, and the field is left on the last one
            ' handled.
            NodeBotClick = mynode
            Dim myBot As Integer = Val(NodeBotClick.Name)
            ' Only entry nodes are deleted; checked button nodes are passed over.
            Select Case NodeBotClick.Tag
                Case "CTitoli", "STitoli"
                    Dim risposta As Integer = MsgBox("ATTENZIONE!                    " & vbCrLf _
                                      & "Vuoi eliminare l'elemento:" & vbCrLf & vbCrLf & _
                                      NodeBotClick.Parent.Text.ToString() & ": " & vbCrLf & _
                                      NodeBotClick.Text.ToString() & "?" & vbCrLf & vbCrLf, vbCritical + vbYesNo)
                    If risposta = vbYes Then
                        If NodeBotClick.Tag = "CTitoli" Then
                            ' The filter narrows the binding source to the one row with this key,
                            ' e.g. PrimaryKey = 41, so RemoveCurrent removes that row.
                            CompoDesBS.Filter = "PrimaryKey = " & myBot
                            CompoDesBS.RemoveCurrent()
                        Else
                            ' The links are deleted in the database right away, while the entry
                            ' row itself waits for the next save.
                            RemovedaTabCon_ANRP("select * from Tab_Con_RP where IDTabBot = ?", myBot)
                            RemovedaTabCon_ANRP("select * from Tab_Con_AN where IDTabBot = ?", myBot)
                            TabBottoniBS.Filter = "IDTabBot = " & myBot
                            TabBottoniBS.RemoveCurrent()
                        End If
                        NodeBotClick.Remove()
                    End If
            End Select
        Next
        TVCompoA.SelectedNode = Nothing
        TSPCompoDel.Enabled = False
    End Sub

    Private Sub TSPCompoImm_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoImm.Click
        Dim Newsfrm As New frmImmagine
        ' L'immagine è quella della scheda aperta, nell'archivio.
        GbImmNode = GbNodeArc
        ' As in BTNReq_Click, the image form uses aconn only while it is open as a modal dialog.
        MyConn = aconn
        Newsfrm.ShowDialog()
        MyConn = pconn
    End Sub

    Private Sub TSPCompoEsp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoEsp.Click
        TVCompoA.ExpandAll()
    End Sub

    Private Sub TSPCompoComprimi_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoComprimi.Click
        TVCompoA.CollapseAll()
    End Sub

    Private Sub TSPCompoCheck_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoCheck.Click
        With TVCompoA
            Select Case .CheckBoxes
                Case "True"
                    .CheckBoxes = False
                Case "False"
                    .CheckBoxes = True
            End Select
            ' Count is used as the condition, so an empty list skips the expand.
            If .Nodes.Count Then .Nodes(0).Expand()
        End With
    End Sub

    Private Sub TSPCompoEsci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPCompoEsci.Click
        With SplitContOpera
            ' Svuota e chiude il pannello delle proprietà, poi salva.
            .Panel2.Controls.Clear()
            .Panel2Collapsed = True
            AggiornaDataBase()
        End With
    End Sub
End Class
