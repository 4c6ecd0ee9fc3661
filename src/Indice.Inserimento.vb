' Adds Opera, Subsistemi, Componenti and Schede nodes to TVIndice and inserts the matching rows
' into the tables behind the tree, reusing rows that already exist. InserisciNuovoElementoTVIndice
' picks a source node: GbCopyNode, the chosen opera, or GbNodePro. The source's Tag decides how
' many levels it rebuilds under NodX_OP, from the Subsistemi level down. InserisciInTVIndiceDaCDS
' does the same for the rows marked in MatCDS_C and MatCDS_S, under the first root node.
' AddSubsistema is the shared insert-or-find step, and it leaves the new or found ID in
' id_idsubsistema, which callers read right after to build node keys.
Partial Public Class Indice
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' sender is expected to be "Indice" or "Archivio". Any other value keeps GbCopyNode as the
    ''' source. Each branch below rebuilds the source's parent chain top-down, so the IDs that
    ''' AddSubsistema and AddCompo leave behind are in place before the next level is added.
    ''' </summary>
    Public Sub InserisciNuovoElementoTVIndice(ByVal sender As String)
        ' Filled ByRef by AddSubsistema only when it inserts a row. It is only used to add that
        ' new node, so it can stay 0 otherwise.
        Dim ColoreImm As Integer
        Dim NodX_SB, NodX_CO, NodX_SC, NodX_DesPro As TreeNode
        NodX_SB = Nothing
        NodX_CO = Nothing
        NodX_DesPro = Nothing
        ' Every node is added under NodX_OP, so without it nothing is written to the tree or the
        ' database.
        If NodX_OP Is Nothing Then
            MsgBox("Nessun Corpo d'Opera scelto!", vbExclamation, Nothing)
            Exit Sub
        End If
        ' Node names are built as "<id> IDOpera", and Val reads only the leading number. For
        ' example, "12 IDOpera" gives 12.
        Dim IDFabbricato_DaRendere As Integer = Val(NodX_OP.Name)
        ' This default is kept when sender is "Indice" but none of the add flags is set.
        NodX_DesPro = GbCopyNode
        Select Case sender
            Case "Indice"
                If fl_addsub = True Then
                    NodX_DesPro = NodX_OP
                ElseIf fl_addcompo = True Or fl_addscheda = True Then
                    NodX_DesPro = GbNodePro
                End If
            Case "Archivio"
                NodX_DesPro = GbCopyNode
        End Select
        ' The Tag tells how deep the source sits. A "Schede" source uses Parent.Parent to reach
        ' its Subsistemi node, so the tree levels must match these Tags.
        Select Case NodX_DesPro.Tag
            Case "Opera"
                ' A new Subsistemi row gets a placeholder name and an empty description. Vuoto 0
                ' makes AddSubsistema return image index 3.
                id_subsistema = "- Nuovo Sub Sistema -"
                descrizione_sub_arc = ""
                struttura_vuoto_arc = 0
                ' Every insert is preceded by this check. When it is true, the method exits before
                ' AggiornaDataBase runs.
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                ' AddSubsistema returns True only when it inserted a row. When it returns False,
                ' id_idsubsistema holds the existing row's ID, so the " IDSub" key below still
                ' finds the node.
                If AddSubsistema(IDFabbricato_DaRendere, id_subsistema, ColoreImm) = True Then
                    NodX_SB = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", id_subsistema, ColoreImm, ColoreImm)
                    NodX_SB.Tag = "Subsistemi"
                    NodX_OP.Expand()
                Else
                    If flcopyMul = False Then
                        MsgBox("Subsistema già inserito", MsgBoxStyle.Information, Nothing)
                    Else
                        NodX_SB = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                    End If
                End If
                ' With flcopyMul set, the components are copied under the subsystem as well, even
                ' when the subsystem already existed.
                If flcopyMul = True Then
                    AddCompoMul(IDFabbricato_DaRendere, id_idsubsistema, NodX_SB)
                End If
            Case "Subsistemi"
                NodX_SB = NodX_DesPro
                ' The name comes from the source node, so a subsystem with the same name under
                ' this opera is reused instead of duplicated.
                id_subsistema = NodX_DesPro.Text
                If fl_addcompo = True Then
                    id_compo = "- Nuovo Componente -"
                    id_idmodello = 8
                End If
                ' When copying rather than adding, the archive row that GbCopyNode points at
                ' supplies the description and the Vuoto value stored with the new row.
                If fl_addsub = False And fl_addcompo = False Then
                    id_idsubsistema_arc = Val(GbCopyNode.Name)
                    Dim sqlsub As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
                    descrizione_sub_arc = AssegnaCampoArc(sqlsub, "descrizione")
                    struttura_vuoto_arc = AssegnaCampoArc(sqlsub, "Vuoto")
                End If
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                If AddSubsistema(IDFabbricato_DaRendere, id_subsistema, ColoreImm) = True Then
                    NodX_SB = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", NodX_DesPro.Text, ColoreImm, ColoreImm)
                    NodX_SB.Tag = "Subsistemi"
                    NodX_OP.Expand()
                Else
                    ' When adding a component, the subsystem is expected to exist, so its node is
                    ' looked up instead of reporting a duplicate.
                    If fl_addcompo = True Then
                        NodX_SB = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                    Else
                        MsgBox("Subsistema già inserito", MsgBoxStyle.Information, Nothing)
                    End If
                End If
                ' From the archive only the subsystem itself is copied here. Components are
                ' created only when the call comes from the index.
                If sender <> "Archivio" Then
                    If flcopyMul = False Then
                        If AddCompo(IDFabbricato_DaRendere, id_idsubsistema, id_compo) = True Then
                            NodX_CO = NodX_SB.Nodes.Add(id_idcompo & " IDComp", id_compo, 4, 4)
                            NodX_CO.Tag = "Componenti"
                            NodX_DesPro.Expand()
                        Else
                            MsgBox("Componennte già inserito", MsgBoxStyle.Information, Nothing)
                        End If
                    Else
                        AddCompoMul(IDFabbricato_DaRendere, id_idsubsistema, NodX_SB)
                    End If
                End If
                ' Cleared so that a later call does not still act as if a component were being
                ' added.
                fl_addcompo = False
            Case "Componenti"
                NodX_SB = NodX_DesPro.Parent
                NodX_CO = NodX_DesPro
                id_subsistema = NodX_SB.Text
                ' Apostrophes are doubled because AddCompo builds a quoted filter from this value.
                ' The node text keeps the original spelling.
                id_compo = Replace(NodX_CO.Text, "'", "''")
                id_idmodello = AssegnaIDModello(id_compo)
                If fl_addscheda = True Then
                    id_scheda = "- Nuova Scheda -"
                End If
                If fl_addcompo = False And fl_addscheda = False Then
                    ' A component node's Parent is its subsystem, so both archive IDs are parsed
                    ' from the node names the same way as above.
                    id_idsubsistema_arc = Val(GbCopyNode.Parent.Name)
                    id_idcompo_arc = Val(GbCopyNode.Name)
                    Dim sqlsub As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
                    descrizione_sub_arc = AssegnaCampoArc(sqlsub, "descrizione")
                    struttura_vuoto_arc = AssegnaCampoArc(sqlsub, "Vuoto")
                    Dim sqlcompo As String = "select * from Componenti where IDComponente= " & id_idcompo_arc & ""
                    descrizione_compo_arc = AssegnaCampoArc(sqlcompo, "descrizione")
                End If
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                ' The parent subsystem is ensured first, so id_idsubsistema is valid when AddCompo
                ' uses it.
                If AddSubsistema(IDFabbricato_DaRendere, id_subsistema, ColoreImm) = True Then
                    ' NodX_SB.Text on the right is read before the assignment, so it is still the
                    ' source subsystem's text.
                    NodX_SB = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", NodX_SB.Text, ColoreImm, ColoreImm)
                    NodX_SB.Tag = "Subsistemi"
                Else
                    NodX_SB = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                End If
                ' This exit shows no message, unlike the other checks.
                If ControlloChiave(TVIndice) Then
                    Exit Sub
                End If
                If AddCompo(IDFabbricato_DaRendere, id_idsubsistema, id_compo) = True Then
                    ' NodX_CO.Text is likewise evaluated before NodX_CO is replaced by the new
                    ' node.
                    NodX_CO = NodX_SB.Nodes.Add(id_idcompo & " IDComp", NodX_CO.Text, 4, 4)
                    NodX_CO.Tag = "Componenti"
                    NodX_SB.Expand()
                Else
                    If fl_addscheda = True Then
                        NodX_CO = getNodeByVal(NodX_SB, id_idcompo & " IDComp")
                    Else
                        MsgBox("Componennte già inserito", MsgBoxStyle.Information, Nothing)
                    End If
                End If
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                ' Copying from the archive stops at the component level.
                If sender <> "Archivio" Then
                    If flcopyMul = False Then
                        ' A scheda created here starts with an empty description.
                        descrizione_sche_arc = ""
                        If AddScheda(IDFabbricato_DaRendere, id_scheda) = True Then
                            NodX_SC = NodX_CO.Nodes.Add(id_idscheda & " IDSche", id_scheda, 5, 5)
                            NodX_SC.Tag = "Schede"
                            NodX_CO.Expand()
                        Else
                            MsgBox("Scheda già inserita", MsgBoxStyle.Information, Nothing)
                        End If
                    Else
                        AddSchedaMul(IDFabbricato_DaRendere, NodX_CO)
                    End If
                End If
                fl_addscheda = False
            Case "Schede"
                ' A Schede node sits two levels below its subsystem.
                NodX_SB = NodX_DesPro.Parent.Parent
                NodX_CO = NodX_DesPro.Parent
                NodX_SC = NodX_DesPro
                id_subsistema = NodX_SB.Text
                id_compo = Replace(NodX_CO.Text, "'", "''")
                id_scheda = Replace(NodX_SC.Text, "'", "''")
                id_idmodello = AssegnaIDModello(id_compo)
                ' When copying, fields are read for all three archive levels so that each
                ' recreated row carries its archive values.
                If fl_addscheda = False Then
                    id_idsubsistema_arc = Val(GbCopyNode.Parent.Parent.Name)
                    id_idcompo_arc = Val(GbCopyNode.Parent.Name)
                    id_idscheda_arc = Val(GbCopyNode.Name)
                    Dim sqlsub As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
                    descrizione_sub_arc = AssegnaCampoArc(sqlsub, "descrizione")
                    struttura_vuoto_arc = AssegnaCampoArc(sqlsub, "Vuoto")
                    Dim sqlcompo As String = "select * from Componenti where IDComponente= " & id_idcompo_arc & ""
                    descrizione_compo_arc = AssegnaCampoArc(sqlcompo, "descrizione")
                    Dim sqlsch As String = "select * from Schede where IDSchede = " & id_idscheda_arc & ""
                    descrizione_sche_arc = AssegnaCampoArc(sqlsch, "descrizione")
                    immagine_sche_arc = AssegnaCampoArc(sqlsch, "immagine")
                    usocorretto_sche_arc = AssegnaCampoArc(sqlsch, "usocorretto")
                End If
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                If AddSubsistema(IDFabbricato_DaRendere, id_subsistema, ColoreImm) = True Then
                    NodX_SB = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", NodX_SB.Text, ColoreImm, ColoreImm)
                    NodX_SB.Tag = "Subsistemi"
                Else
                    NodX_SB = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                End If
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                If AddCompo(IDFabbricato_DaRendere, id_idsubsistema, id_compo) = True Then
                    NodX_CO = NodX_SB.Nodes.Add(id_idcompo & " IDComp", NodX_CO.Text, 4, 4)
                    NodX_CO.Tag = "Componenti"
                    NodX_SB.Expand()
                Else
                    ' When fl_addscheda is set, NodX_CO keeps pointing at the source's parent
                    ' node.
                    If fl_addscheda = False Then
                        NodX_CO = getNodeByVal(NodX_SB, id_idcompo & " IDComp")
                        If fl_addcompo = True Then
                            MsgBox("Componennte già inserito", MsgBoxStyle.Information, Nothing)
                        End If
                    End If
                End If
                If ControlloChiave(TVIndice) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", vbExclamation, "Attenzione")
                    Exit Sub
                End If
                If AddScheda(IDFabbricato_DaRendere, id_scheda) = True Then
                    ' The Tag is set directly on the node returned by Add.
                    NodX_CO.Nodes.Add(id_idscheda & " IDSche", NodX_SC.Text, 5, 5).Tag = "Schede"
                    NodX_CO.Expand()
                Else
                    MsgBox("Scheda già inserita", MsgBoxStyle.Information, Nothing)
                End If
        End Select
        ' Reached only by paths that did not exit early. The database is saved, then reopened.
        AggiornaDataBase()
        ApriDatabase()
    End Sub
    ''' <summary>
    ''' Builds the opera named after the current database file, then copies the marked Componenti
    ''' and Schede rows under one archive subsystem.
    ''' </summary>
    Private Sub InserisciInTVIndiceDaCDS()
        Dim CopyIDFabbricato As Integer
        Dim CopyNomeFabbricato As String
        Dim ColoreImm As Integer
        Dim NodX_SB, NodX_CO, NodX_SC As TreeNode
        NodX_SB = Nothing
        NodX_CO = Nothing
        ' CopyConn is set for the length of this run and set back to Nothing at the end.
        CopyConn = aconn
        ' Takes the file name without folder or extension. For example, "D:\x\Casa.mdb" gives
        ' "Casa". The first dot ends the name, so "a.b.mdb" gives "a".
        CopyNomeFabbricato = MyRight(NomeDataBase, Len(NomeDataBase) - InStrRev(NomeDataBase, "\"))
        CopyNomeFabbricato = MyLeft(CopyNomeFabbricato, InStr(CopyNomeFabbricato, ".") - 1)
        Dim DRTar() As DataRow
        ' If several rows match, the loop keeps the last one's IDFabbricato. If none match, it
        ' stays 0.
        DRTar = OperaTable.Select("idopera = '" & Replace(CopyNomeFabbricato, "'", "''") & "'")
        Dim i As Integer
        For i = 0 To DRTar.Length - 1
            CopyIDFabbricato = DRTar(i)("IDFabbricato")
        Next i
        AddNodeI_Progetto((CopyIDFabbricato), CopyNomeFabbricato)
        ' "cds" selects archive subsystem 1, and any other value selects 43.
        Select Case TipoFileCDS
            Case "cds"
                id_idsubsistema_arc = 1
            Case Else
                id_idsubsistema_arc = 43
        End Select

        Dim sqlsub As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
        descrizione_sub_arc = AssegnaCampoArc(sqlsub, "descrizione")
        struttura_vuoto_arc = AssegnaCampoArc(sqlsub, "Vuoto")
        ' The archive name is used as the key, so an existing subsystem with that name in this
        ' opera is reused.
        id_subsistema = AssegnaCampoArc(sqlsub, "nomesubsistema")
        If AddSubsistema(CopyIDFabbricato, id_subsistema, ColoreImm) = True Then
            ' The node goes under the first root node with the fixed image 3, not the Vuoto-based
            ' index that AddSubsistema returns.
            NodX_SB = TVIndice.Nodes(0).Nodes.Add(id_idsubsistema & " IDSub", id_subsistema, 3, 3)
            NodX_SB.Tag = "Subsistemi"
        Else
            NodX_SB = getNodeByVal(TVIndice.Nodes(0), id_idsubsistema & " IDSub")
        End If
        Dim NumCDSC As Integer
        ' Column 1 of MatCDS_C holds the component ID, and a 1 in column 2 marks the row for
        ' copying.
        For NumCDSC = 1 To MaxNumCompo
            If MatCDS_C(NumCDSC, 2) = 1 Then
                id_idcompo_arc = MatCDS_C(NumCDSC, 1)
                Dim sqlcompo As String = "select * from Componenti where IDComponente= " & id_idcompo_arc & ""
                descrizione_compo_arc = AssegnaCampoArc(sqlcompo, "descrizione")
                id_compo = AssegnaCampoArc(sqlcompo, "nomecomponente")
                id_idmodello = AssegnaCampoArc(sqlcompo, "IDModello")
                ' Cleared before AddCompo so that each marked component is treated as a copy.
                fl_addcompo = False
                If AddCompo(CopyIDFabbricato, id_idsubsistema, id_compo) = True Then
                    NodX_CO = NodX_SB.Nodes.Add(id_idcompo & " IDComp", id_compo, 4, 4)
                    NodX_CO.Tag = "Componenti"
                    NodX_SB.Expand()
                Else
                    NodX_CO = getNodeByVal(NodX_SB, id_idcompo & " IDComp")
                End If
                Dim NumCDSS As Integer
                Dim sqlsch As String
                ' Every marked scheda is checked for every component. Only those whose archive
                ' IDComponente equals the current component are added.
                For NumCDSS = 1 To MaxNumSchede
                    If MatCDS_S(NumCDSS, 2) = 1 Then
                        id_idscheda_arc = MatCDS_S(NumCDSS, 1)
                        sqlsch = "select * from Schede where IDSchede = " & id_idscheda_arc & ""
                        If AssegnaCampoArc(sqlsch, "IDComponente") = id_idcompo_arc Then
                            descrizione_sche_arc = AssegnaCampoArc(sqlsch, "descrizione")
                            immagine_sche_arc = AssegnaCampoArc(sqlsch, "immagine")
                            usocorretto_sche_arc = AssegnaCampoArc(sqlsch, "usocorretto")
                            id_scheda = AssegnaCampoArc(sqlsch, "nomeschede")
                            fl_addscheda = False
                            ' When the scheda already exists, nothing is added and no message is
                            ' shown.
                            If AddScheda(CopyIDFabbricato, id_scheda) = True Then
                                NodX_CO.Nodes.Add(id_idscheda & " IDSche", id_scheda, 5, 5).Tag = "Schede"
                                NodX_CO.Expand()
                            End If
                        End If
                    End If
                Next
            End If
        Next NumCDSC
        ' The flag and both matrices are reset so that the next run starts with no marked rows.
        fl_Cds = False
        MatCDS_C = New Object(0, 0) {}
        MatCDS_S = New Object(0, 0) {}
        CopyConn = Nothing
        ' Save errors are ignored here.
        Try
            AggiornaDataBase()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Inserts an empty Opera row, writes it, reloads the table, and treats the highest
    ''' IDFabbricato as the new row's ID.
    ''' </summary>
    Private Sub AddOpera()
        Try
            With OperaTable
                .Rows.Add()
                OperaDA.Update(OperaTable)
                OperaDA.Fill(OperaTable)
                Dim max As Integer = .Compute("MAX(IDFabbricato)", "")
                Dim DRS() As DataRow = .Select("IDFabbricato = '" & max & "'")
                For i As Integer = 0 To DRS.Length - 1
                    ' The placeholder name is set in the table after the Update call above.
                    DRS(i).Item("IDOpera") = "- Nuova Opera -"
                Next
                ' The key "<id> IDOpera" is what InserisciNuovoElementoTVIndice later parses with
                ' Val.
                TVIndice.Nodes.Add(max & " IDOpera", "- Nuova Opera -", 1, 2).Tag = "Opera"
            End With
        Catch ex As Exception
            ' On any error no node is added and the caller is not told.
            Return
        End Try
    End Sub
#Region "INSERIMENTO IN DATABASE"
    ''' <summary>
    ''' Returns True only when a new row was inserted. Either way it sets id_idsubsistema, and on
    ''' insert it returns the image index through tipoIMM.
    ''' </summary>
    Private Function AddSubsistema(ByVal idfab As Object, ByVal idsub As Object, ByRef tipoIMM As Object) As Boolean
        AddSubsistema = False
        Try
            With SubsisBS
                ' The filter matches by opera and name, with apostrophes doubled for the filter
                ' literal.
                .Filter = "idfabbricato = '" & idfab & "' and nomesubsistema = '" & Replace(idsub, "'", "''") & "'"
                With SubsisTable
                    .DefaultView.RowFilter = SubsisBS.Filter
                    ' The same expression on DefaultView tells whether the pair already exists.
                    If .DefaultView.Count = 0 Then
                        With SubsisTable.Rows.Add()
                            .Item("IDFabbricato") = idfab
                            .Item("nomesubsistema") = idsub
                            ' Appending "" turns a Nothing description into an empty string.
                            .Item("descrizione") = descrizione_sub_arc & ""
                            .Item("Vuoto") = struttura_vuoto_arc
                        End With
                        SubsisDA.Update(SubsisTable)
                        SubsisDA.Fill(SubsisTable)
                        ' The highest ID after the reload is taken as the inserted row's ID and
                        ' stored in the shared id_idsubsistema.
                        id_idsubsistema = .Compute("MAX(IDSubsistema)", "")
                        Dim DRS() As DataRow = .Select("IDSubsistema = '" & id_idsubsistema & "'")
                        Dim i As Integer
                        For i = 0 To DRS.Length - 1
                            DRS(i).Item("IDInserimento") = id_idsubsistema
                        Next
                        ' Vuoto 0, 1, 2 and 3 map to images 3, 15, 13 and 14. Any other value
                        ' leaves tipoIMM unchanged.
                        Select Case struttura_vuoto_arc
                            Case 0
                                tipoIMM = 3
                            Case 1
                                tipoIMM = 15
                            Case 2
                                tipoIMM = 13
                            Case 3
                                tipoIMM = 14
                        End Select
                        AddSubsistema = True
                    Else
                        ' When the pair exists, the first match's ID is returned through the
                        ' shared field and the result stays False.
                        id_idsubsistema = .DefaultView(0).Item("IDSubsistema")
                        SubsisBS.Filter = ""
                    End If
                End With
                .Filter = ""
            End With
        Catch ex As Exception
        End Try
    End Function
#End Region
End Class
