' Copies or creates entries of the three-level archive (subsystem, component, sheet) under the
' building node NodX_OP, writing each new row to the local tables through their data adapters and
' adding a matching tree node. InserisciNuovoElementoTVArchivio picks the source node and reads
' its descriptions from CopyConn, then walks down the levels. At each level, AddSubsistema,
' AddCompo and AddScheda either reuse a row with the same parent and name or insert one, and leave
' its key in a shared field (id_idsubsistema, id_idcompo, id_idscheda) for the next level.
' AddCompoMul and AddSchedaMul copy every child of a source row, and CopiaRigheArc copies
' dependent rows, remapping keys through the dictionaries it returns. Much of the state lives in
' form-level fields and flags (fl_addsub, fl_addcompo, fl_addscheda, flcopyMul), so the order of
' calls decides which values each step sees.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OleDb.OleDbConnection
Imports Microsoft.VisualBasic.FileIO
Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The source node, chosen by sender, and its Tag decide how many levels are created. Each
    ''' level is inserted only if missing, so copying a sheet also creates its subsystem and
    ''' component under NodX_OP when they are absent. Any early Exit Sub skips the final
    ''' AggiornaDataBase and ApriDatabase calls.
    ''' </summary>
    Private Sub InserisciNuovoElementoTVArchivio(ByVal sender As String)
        Dim NodSub As TreeNode = Nothing
        Dim NodComp As TreeNode = Nothing
        Dim NodScheda As TreeNode = Nothing
        If IsNothing(NodX_OP) Then
            MsgBox("Nessun Corpo d'Opera scelto!", MsgBoxStyle.Exclamation)
            Exit Sub
        End If
        ' Val reads the leading number of the node name, or 0 if there is none; this is the
        ' IDFabbricato every new subsystem receives.
        Dim idx_nodo As Integer = Val(NodX_OP.Name)
        Dim NodPadre As TreeNode
        Dim NodPadreSub As TreeNode
        Dim NodPadreComp As TreeNode

        ' The default source is GbNodeArc. From the Archivio tree with fl_addsub set, the building
        ' node itself is the source; from Indice the source is GbCopyNode.
        NodPadre = GbNodeArc
        Select Case sender
            Case "Archivio"
                If fl_addsub Then NodPadre = NodX_OP
            Case "Indice"
                NodPadre = GbCopyNode
        End Select

        Select Case NodPadre.Tag
            Case "Archivio"
                ' A placeholder subsystem with an empty description; a second one under the same
                ' building is found by name and only reported.
                id_subsistema = "- Nuovo Sub Sistema -"
                descrizione_sub_arc = ""
                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If
                If AddSubsistema(idx_nodo, id_subsistema) Then

                    ' Node keys are the new id followed by a level suffix, so id 12 gives "12
                    ' IDSub" and Val on the key reads 12 back. The image index is 3 for
                    ' subsystems, 4 for components and 5 for sheets.
                    NodSub = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", id_subsistema, 3, 3)

                    NodSub.Tag = "Subsistemi"
                    NodX_OP.Expand()
                Else
                    ' AddSubsistema left the existing row's id in id_idsubsistema, so the existing
                    ' node is looked up by the same key.
                    NodSub = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                    If Not flcopyMul Then
                        MsgBox("Subsistema già inserito", MsgBoxStyle.Information)
                    End If
                End If
                'inserimento multiplo
                If flcopyMul Then
                    ' Copies every source component of id_idsubsistema_arc, with its sheets, under
                    ' the subsystem node.
                    AddCompoMul(NodSub, id_idsubsistema)
                End If
            Case "Subsistemi"
                NodPadreSub = NodPadre
                ' Quotes are doubled because the name is placed inside a quoted DataView filter
                ' literal in AddSubsistema.
                id_subsistema = Replace(NodPadre.Text, "'", "''")
                If fl_addcompo Then
                    id_compo = "- Nuovo Componente -"
                    id_idmodello = 8
                End If
                ' With neither flag set this is a copy from the archive: the source subsystem id
                ' comes from GbCopyNode's key, and its description is fetched through CopyConn so
                ' that AddSubsistema stores it.
                If Not fl_addsub And Not fl_addcompo Then
                    id_idsubsistema_arc = Val(GbCopyNode.Name)
                    Dim sqlarc As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
                    descrizione_sub_arc = AssegnaCampoArc(sqlarc, "descrizione")
                End If
                ' When ControlloChiave returns True nothing more is added, and the database
                ' refresh at the end is skipped.
                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If
                If AddSubsistema(idx_nodo, id_subsistema) Then
                    ' The node shows the unescaped source text, while the row's name is the
                    ' escaped copy.
                    NodSub = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", NodPadreSub.Text, 3, 3)
                    NodSub.Tag = "Subsistemi"
                    NodX_OP.Expand()
                Else
                    If Not fl_addcompo Then
                        MsgBox("Subsistema già inserito", MsgBoxStyle.Information)
                    End If
                    NodSub = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                End If
                ' Without flcopyMul only the single component id_compo is added; with it, all
                ' source components are copied instead.
                If Not flcopyMul Then
                    If AddCompo(id_idsubsistema, id_compo) Then
                        NodComp = NodSub.Nodes.Add(id_idcompo & " IDComp", id_compo, 4, 4)
                        NodComp.Tag = "Componenti"
                        NodPadre.Expand()
                    Else
                        MsgBox("Componente già inserito", MsgBoxStyle.Information)
                    End If
                Else
                    AddCompoMul(NodSub, id_idsubsistema)
                End If
                ' Resetting the flag keeps a later call from creating another blank component.
                fl_addcompo = False
            Case "Componenti"
                ' The source is a component, so its parent node is the subsystem; both names are
                ' escaped for the filters.
                NodPadreSub = NodPadre.Parent
                NodPadreComp = NodPadre
                id_subsistema = Replace(NodPadreSub.Text, "'", "''")
                id_compo = Replace(NodPadreComp.Text, "'", "''")

                ' The model comes from the source Componenti row with the same name, or is 0 when
                ' a component or sheet is being added new.
                id_idmodello = AssegnaIDModello(NodPadreComp.Text)
                If fl_addscheda Then id_scheda = "- Nuova Scheda -"

                ' For a copy, the source ids are read from the keys of GbCopyNode and its parent,
                ' and both descriptions are fetched so that AddSubsistema and AddCompo store them.
                If Not fl_addcompo And Not fl_addscheda Then
                    id_idsubsistema_arc = Val(GbCopyNode.Parent.Name)
                    id_idcompo_arc = Val(GbCopyNode.Name)
                    Dim sqlarc As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
                    descrizione_sub_arc = AssegnaCampoArc(sqlarc, "descrizione")
                    Dim sqlarccompo As String = "select * from Componenti where IDComponente= " & id_idcompo_arc & ""
                    descrizione_compo_arc = AssegnaCampoArc(sqlarccompo, "descrizione")
                End If

                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If
                If AddSubsistema(idx_nodo, id_subsistema) Then
                    NodSub = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", NodPadreSub.Text, 3, 3)
                    NodSub.Tag = "Subsistemi"
                Else
                    NodSub = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                End If
                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If

                ' An existing component's node is reused so the sheet lands under it. The message
                ' is suppressed while a new sheet is being added, since an existing component is
                ' expected then.
                If AddCompo(id_idsubsistema, id_compo) Then
                    NodComp = NodSub.Nodes.Add(id_idcompo & " IDComp", NodPadreComp.Text, 4, 4)
                    NodComp.Tag = "Componenti"
                    NodSub.Expand()
                Else
                    If Not fl_addscheda Then
                        MsgBox("Componente già inserito", MsgBoxStyle.Information)
                    End If
                    NodComp = getNodeByVal(NodSub, id_idcompo & " IDComp")
                End If
                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If
                If Not flcopyMul Then
                    descrizione_sche_arc = ""
                    If AddScheda(id_scheda) Then
                        NodScheda = NodComp.Nodes.Add(id_idscheda & " IDSche", id_scheda, 5, 5)
                        NodScheda.Tag = "Schede"
                        NodComp.Expand()
                    Else
                        MsgBox("Scheda già inserita", MsgBoxStyle.Information)
                    End If
                Else
                    ' Copies all sheets of component id_idcompo_arc under NodComp.
                    AddSchedaMul(NodComp)
                End If
                fl_addscheda = False
            Case "Schede"
                ' A sheet node sits two levels below its subsystem, so Parent.Parent gives the
                ' subsystem and Parent the component.
                NodPadreSub = NodPadre.Parent.Parent
                NodPadreComp = NodPadre.Parent
                Dim NodPadreScheda As TreeNode = NodPadre
                id_subsistema = Replace(NodPadreSub.Text, "'", "''")
                id_compo = Replace(NodPadreComp.Text, "'", "''")
                id_scheda = Replace(NodPadreScheda.Text, "'", "''")
                id_idmodello = AssegnaIDModello(NodPadreComp.Text)
                ' Unless a new sheet is being added, all source ids come from GbCopyNode's chain
                ' of keys. The sheet's description, image and correct-use text are fetched for
                ' AddScheda, and each AssegnaCampoArc call runs its query again.
                If Not fl_addscheda Then
                    id_idsubsistema_arc = Val(GbCopyNode.Parent.Parent.Name)
                    id_idcompo_arc = Val(GbCopyNode.Parent.Name)
                    id_idscheda_arc = Val(GbCopyNode.Name)
                    Dim sqlarc As String = "select * from Subsistemi where IDSubsistema = " & id_idsubsistema_arc & ""
                    descrizione_sub_arc = AssegnaCampoArc(sqlarc, "descrizione")
                    Dim sqlarccompo As String = "select * from Componenti where IDComponente= " & id_idcompo_arc & ""
                    descrizione_compo_arc = AssegnaCampoArc(sqlarccompo, "descrizione")
                    Dim sqlarcscheda As String = "select * from Schede where IDSchede = " & id_idscheda_arc & ""
                    descrizione_sche_arc = AssegnaCampoArc(sqlarcscheda, "descrizione")
                    immagine_sche_arc = AssegnaCampoArc(sqlarcscheda, "immagine")
                    usocorretto_sche_arc = AssegnaCampoArc(sqlarcscheda, "usocorretto")
                End If

                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If
                If AddSubsistema(idx_nodo, id_subsistema) Then
                    NodSub = NodX_OP.Nodes.Add(id_idsubsistema & " IDSub", NodPadreSub.Text, 3, 3)
                    NodSub.Tag = "Subsistemi"
                Else
                    NodSub = getNodeByVal(NodX_OP, id_idsubsistema & " IDSub")
                End If
                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If


                If AddCompo(id_idsubsistema, id_compo) Then

                    NodComp = NodSub.Nodes.Add(id_idcompo & " IDComp", NodPadreComp.Text, 4, 4)
                    NodComp.Tag = "Componenti"
                    NodSub.Expand()
                Else
                    If fl_addscheda = False Then
                        NodComp = getNodeByVal(NodSub, id_idcompo & " IDComp")
                    End If


                End If
                If ControlloChiave(TVArchivio) Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    Exit Sub
                End If
                If AddScheda(id_scheda) Then
                    NodScheda = NodComp.Nodes.Add(id_idscheda & " IDSche", NodPadreScheda.Text, 5, 5)
                    NodScheda.Tag = "Schede"
                    NodComp.Expand()
                Else
                    MsgBox("Scheda già inserita", MsgBoxStyle.Information)
                End If

        End Select
        AggiornaDataBase()
        ApriDatabase()
    End Sub

    ''' <summary>
    ''' The shared field GbNodeArc is itself the loop variable, so each node that CountCheckNodes
    ''' put in ListNode is also GbNodeArc during the call. CopyConn is pointed at aconn, so source
    ''' reads go through this form's own connection.
    ''' </summary>
    Private Sub InserisciMultiplo()
        Dim ListNode As New List(Of TreeNode)
        CountCheckNodes(TVArchivio, ListNode)
        For Each GbNodeArc In ListNode
            CopyConn = aconn
            GbCopyNode = GbNodeArc
            Indice.InserisciNuovoElementoTVIndice("Archivio")
        Next
    End Sub

    ''' <summary>
    ''' Finds a subsystem by building id and name, or inserts it; in both cases id_idsubsistema ends
    ''' up holding its id. Returns True only for a new row, and any exception is swallowed and
    ''' yields False.
    ''' </summary>
    Private Function AddSubsistema(ByRef idfab, idsub) As Boolean
        AddSubsistema = False
        Try
            ' Both values are compared as quoted strings, so idsub must already have its quotes
            ' doubled; "Muro d'ambito" has to arrive as "Muro d''ambito".
            SubsisBS.Filter = "idfabbricato = '" & idfab & "' and nomesubsistema = " & "'" & idsub & "'"
            With SubsisTable
                .DefaultView.RowFilter = SubsisBS.Filter
                If .DefaultView.Count = 0 Then
                    Dim NewRow As DataRow = SubsisTable.Rows.Add()
                    NewRow("IDFabbricato") = idfab
                    NewRow("nomesubsistema") = idsub
                    NewRow("descrizione") = descrizione_sub_arc & ""
                    NewRow("vuoto") = 0
                    ' Update writes the new row and Fill reloads so the key assigned by the
                    ' database appears. The largest IDSubsistema is taken as that key: existing
                    ' rows 10 and 11 plus a new row numbered 12 give 12.
                    SubsisDA.Update(SubsisTable)
                    SubsisDA.Fill(SubsisTable)
                    id_idsubsistema = .Compute("MAX(IDSubsistema)", "")
                    Dim AggIDInserimento() As DataRow = .Select("IDSubsistema = '" & id_idsubsistema & "'")
                    Dim k As Integer
                    ' Copies the new key into the IDInserimento column of the matching rows in
                    ' SubsisTable.
                    For k = 0 To AggIDInserimento.Length - 1
                        AggIDInserimento(k)("IDInserimento") = id_idsubsistema
                    Next
                    AddSubsistema = True
                Else
                    ' For an existing row, the id is taken from the first filtered match.
                    id_idsubsistema = .DefaultView.Item(0)("IDSubsistema")
                    SubsisBS.Filter = ""
                End If
                SubsisBS.Filter = ""
            End With
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Follows the AddSubsistema pattern one level down, keyed by IDSubsistema and name, and stores
    ''' id_idmodello and descrizione_compo_arc. A copied component (fl_addcompo not set) also
    ''' receives the source's Des_componenti rows through AddDesCompo, which refreshes NuoviDes.
    ''' </summary>
    Private Function AddCompo(ByRef idsub, idcompo) As Boolean
        AddCompo = False
        Try
            CompoBS.Filter = "IDSubsistema = '" & idsub & "' and nomecomponente = " & "'" & idcompo & "'"
            With CompoTable
                .DefaultView.RowFilter = CompoBS.Filter
                If .DefaultView.Count = 0 Then
                    Dim row As DataRow = .Rows.Add()
                    row("IDSubsistema") = idsub
                    row("nomecomponente") = idcompo
                    row("IDModello") = id_idmodello
                    row("descrizione") = descrizione_compo_arc & ""
                    CompoDA.Update(CompoTable)
                    CompoDA.Fill(CompoTable)

                    id_idcompo = .Compute("MAX(IDComponente)", "")
                    Dim AggIDInserimento() As DataRow = .Select("IDComponente = '" & id_idcompo & "'")
                    Dim k As Integer
                    For k = 0 To AggIDInserimento.Length - 1
                        AggIDInserimento(k)("IDInserimento") = id_idcompo
                    Next
                    AddCompo = True
                    If Not fl_addcompo Then
                        AddDesCompo(id_idcompo_arc, id_idcompo)
                    End If
                Else
                    id_idcompo = .DefaultView.Item(0)("IDComponente")
                    CompoBS.Filter = ""
                End If
                CompoBS.Filter = ""
            End With
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Reads every component of source subsystem id_idsubsistema_arc over CopyConn and inserts
    ''' those missing under idsub, taking name, model and description straight from the reader. Each
    ''' component, new or existing, then has its sheets copied by AddSchedaMul, which reads the
    ''' id_idcompo_arc set at the top of the loop.
    ''' </summary>
    Private Sub AddCompoMul(AddNode, ByRef idsub)
        Dim sql As String
        sql = "select * from Componenti where IDSubsistema = " & id_idsubsistema_arc & ""
        Dim CmdArc As New OleDbCommand(sql, CopyConn)
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        Dim NodCompo As TreeNode = Nothing
        With RdrArc
            ' With no source components, the reader is closed and nothing is added.
            If Not .HasRows Then
                .Close()
                Exit Sub
            End If
            While .Read
                id_idcompo_arc = .Item("IDComponente")
                ' An exception on one component is swallowed, and the loop moves on to the next
                ' one.
                Try
                    CompoBS.Filter = "IDSubsistema = '" & idsub & "' And nomecomponente = '" & Replace(.Item("nomecomponente").ToString, "'", "''") & "'"
                    CompoTable.DefaultView.RowFilter = CompoBS.Filter
                    If CompoTable.DefaultView.Count = 0 Then
                        Dim rowCompo As DataRow = CompoTable.Rows.Add()
                        rowCompo("IDSubsistema") = idsub
                        rowCompo("nomecomponente") = .Item("nomecomponente")
                        rowCompo("IDModello") = .Item("IDModello")
                        rowCompo("descrizione") = .Item("descrizione")
                        CompoDA.Update(CompoTable)
                        CompoDA.Fill(CompoTable)
                        id_idcompo = CompoTable.Compute("MAX(IDComponente)", "")
                        Dim AggIDInserimento() As DataRow = CompoTable.Select("IDComponente = '" & id_idcompo & "'")
                        Dim k As Integer
                        For k = 0 To AggIDInserimento.Length - 1
                            AggIDInserimento(k)("IDInserimento") = id_idcompo
                        Next
                        ' Only newly inserted components get the Des_componenti copy, so NuoviDes
                        ' is not refreshed for components that already existed.
                        AddDesCompo(id_idcompo_arc, id_idcompo)
                        NodCompo = AddNode.Nodes.Add(id_idcompo & " IDComp", .Item("nomecomponente").ToString, 4, 4)
                        NodCompo.Tag = "Componenti"
                        AddNode.Expand()
                    Else
                        id_idcompo = CompoTable.DefaultView.Item(0)("IDComponente")
                        ' For an existing component, its node is looked up by key. Sheets are
                        ' still copied to it below, and AddScheda skips any whose name is already
                        ' present.
                        NodCompo = getNodeByVal(AddNode, id_idcompo & " IDComp")
                        CompoBS.Filter = ""
                    End If
                    CompoBS.Filter = ""
                    AddSchedaMul(NodCompo)
                Catch ex As Exception
                End Try
            End While
            .Close()
        End With

    End Sub

    ''' <summary>
    ''' Come AddCompo per le schede: aggiunge sotto id_idcompo la scheda idscheda, se non c'è già,
    ''' con descrizione, uso corretto e immagine presi dalla sorgente. Una scheda nuova riceve la
    ''' sua riga di Fine Vita; una scheda copiata riceve le voci e i legami di id_idscheda_arc.
    ''' </summary>
    Private Function AddScheda(ByRef idscheda) As Boolean
        AddScheda = False
        Try
            ' Sheets are matched by name within id_idcompo, which must already hold the current
            ' component's id from AddCompo or AddCompoMul.
            SchedeBS.Filter = "IDComponente = '" & id_idcompo & "' and nomeschede = " & "'" & idscheda & "'"
            With SchedeTable
                .DefaultView.RowFilter = SchedeBS.Filter
                If .DefaultView.Count = 0 Then
                    Dim row As DataRow = .Rows.Add()
                    row("IDComponente") = id_idcompo
                    row("nomeschede") = idscheda
                    row("descrizione") = descrizione_sche_arc & ""
                    row("usocorretto") = usocorretto_sche_arc & ""
                    row("immagine") = immagine_sche_arc & ""
                    SchedeDA.Update(SchedeTable)
                    ' The same Update, Fill and MAX step used for subsystems yields the new
                    ' IDSchede.
                    SchedeDA.Fill(SchedeTable)

                    id_idscheda = .Compute("MAX(IDSchede)", "")
                    Dim AggIDInserimento() As DataRow = .Select("IDSchede = '" & id_idscheda & "'")
                    Dim k As Integer
                    For k = 0 To AggIDInserimento.Length - 1
                        AggIDInserimento(k)("IDInserimento") = id_idscheda
                    Next
                    AddScheda = True
                    If fl_addscheda Then
                        AggiungiFineVita()
                    Else
                        ' Buttons are copied first so that the map from old to new IDTabBot can
                        ' carry each button's link rows across. Tab_Con_AN rows get their KeyID
                        ' remapped to the new buttons, and Tab_Con_RP rows to the new requirement
                        ' keys that the latest AddDesCompo call left in NuoviDes.
                        Dim NuoviBot As Dictionary(Of String, Object) = CopiaRigheArc("Tab_Bottoni", "IDTabBot", "IDSchede", id_idscheda_arc, id_idscheda)
                        For Each vecchio As String In NuoviBot.Keys
                            CopiaRigheArc("Tab_Con_AN", "ID", "IDTabBot", vecchio, NuoviBot(vecchio), NuoviBot)
                            CopiaRigheArc("Tab_Con_RP", "ID", "IDTabBot", vecchio, NuoviBot(vecchio), NuoviDes)
                        Next
                    End If
                Else
                    id_idscheda = .DefaultView.Item(0)("IDSchede")
                End If
                SchedeBS.Filter = ""
            End With
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Copia sotto AddNode tutte le schede del componente sorgente id_idcompo_arc.
    ''' </summary>
    Private Sub AddSchedaMul(AddNode)
        ' OleDb parameters are positional, so the single ? takes id_idcompo_arc whatever the
        ' parameter's name.
        Dim CmdArc As New OleDbCommand("select * from Schede where IDComponente = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@IDComponente", id_idcompo_arc)
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        With RdrArc
            While .Read
                ' Each source sheet's id and texts go into the shared fields that AddScheda reads;
                ' a null field becomes an empty string through the concatenation.
                id_idscheda_arc = .Item("IDSchede")
                descrizione_sche_arc = "" & .Item("descrizione")
                usocorretto_sche_arc = "" & .Item("usocorretto")
                immagine_sche_arc = "" & .Item("immagine")
                ' The escaped name is used only for matching and storing, while the node shows the
                ' original. Sheets that already exist get no new node.
                If AddScheda(Replace(.Item("nomeschede").ToString, "'", "''")) Then
                    AddNode.Nodes.Add(id_idscheda & " IDSche", .Item("nomeschede").ToString, 5, 5).Tag = "Schede"
                End If
            End While
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Copia le descrizioni (Des_componenti) del componente sorgente idArc nel componente idNew;
    ''' NuoviDes ricorda la nuova chiave di ogni requisito per i legami dei controlli.
    ''' </summary>
    Private Sub AddDesCompo(ByVal idArc, ByVal idNew)
        ' Replaces NuoviDes with the map from source to new PrimaryKey. For example, source
        ' descriptions 31 and 32 copied as 88 and 89 give {"31": 88, "32": 89}, which AddScheda
        ' uses for the Tab_Con_RP links.
        NuoviDes = CopiaRigheArc("Des_componenti", "PrimaryKey", "IDComponente", CStr(idArc), CStr(idNew))
    End Sub

    ''' <summary>
    ''' Keys are source PrimaryKey values as strings and values are the new keys; the map is shared
    ''' between AddDesCompo and AddScheda.
    ''' </summary>
    Private NuoviDes As New Dictionary(Of String, Object)

    ''' <summary>
    ''' Copia da CopyConn in aconn le righe di tabella con campo = idArc, dando loro campo = idNew;
    ''' la chiave la assegna il database. Rende, per ogni riga, chiave sorgente -> chiave nuova.
    ''' Per i legami, KeyID passa per NuoviKeyID; un legame a una riga non copiata si perde.
    ''' </summary>
    Private Function CopiaRigheArc(ByVal tabella As String, ByVal chiave As String, ByVal campo As String, ByVal idArc As Object, ByVal idNew As Object, Optional ByVal NuoviKeyID As Dictionary(Of String, Object) = Nothing) As Dictionary(Of String, Object)
        Dim NuoveChiavi As New Dictionary(Of String, Object)
        Dim CmdArc As New OleDbCommand("select * from " & tabella & " where " & campo & " = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@" & campo, idArc)
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        ' The adapter loads only the rows already under idNew, so MAX over TabTable covers the
        ' target's rows. The command builder supplies the INSERT from this select.
        Dim TabDA As New OleDbDataAdapter("select * from " & tabella & " where " & campo & " = ?", aconn)
        TabDA.SelectCommand.Parameters.AddWithValue("@" & campo, idNew)
        Dim TabCB As New OleDbCommandBuilder(TabDA)
        Dim TabTable As New DataTable
        TabDA.Fill(TabTable)
        While RdrArc.Read
            ' Map keys are strings, so the source KeyID is looked up through ToString.
            If NuoviKeyID IsNot Nothing AndAlso Not NuoviKeyID.ContainsKey(RdrArc("KeyID").ToString) Then Continue While
            Dim row As DataRow = TabTable.Rows.Add()
            For Each col As DataColumn In TabTable.Columns
                ' Every column except the key is copied by name, so each target column must also
                ' exist in the source row; the key itself is left for the database to assign.
                If col.ColumnName <> chiave Then row(col) = RdrArc(col.ColumnName)
            Next
            row(campo) = idNew
            If NuoviKeyID IsNot Nothing Then row("KeyID") = NuoviKeyID(RdrArc("KeyID").ToString)
            ' Writing and reloading after each row makes every new key readable before the next
            ' row is copied. For example, buttons 5 and 7 of sheet 3 copied to sheet 40 as 91 and
            ' 92 return {"5": 91, "7": 92}.
            TabDA.Update(TabTable)
            TabDA.Fill(TabTable)
            NuoveChiavi(RdrArc(chiave).ToString) = TabTable.Compute("MAX(" & chiave & ")", "")
        End While
        RdrArc.Close()
        Return NuoveChiavi
    End Function

    ''' <summary>
    ''' Runs sqlarc on CopyConn and returns campo from the last row read, or "" when no row is
    ''' returned; the concatenation turns a null field into "".
    ''' </summary>
    Private Function AssegnaCampoArc(ByVal sqlarc As String, ByVal campo As String) As String
        AssegnaCampoArc = ""
        Dim CmdArc As New OleDbCommand(sqlarc, CopyConn)
        Dim RdrArc As IDataReader = CmdArc.ExecuteReader
        With RdrArc
            While .Read
                AssegnaCampoArc = "" & .Item(campo)
            End While
            .Close()
        End With
    End Function

    ''' <summary>
    ''' Returns 0 for a new component or sheet. Otherwise the source component is matched by name
    ''' alone, not by subsystem, so the last row read sets the model when several share the name,
    ''' and the result is 0 when none matches.
    ''' </summary>
    Private Function AssegnaIDModello(ByRef idcompo) As Integer
        AssegnaIDModello = 0
        If fl_addcompo Or fl_addscheda Then Exit Function
        Dim sql As String
        sql = "select * from Componenti where nomecomponente = ?"
        Dim CmdArc As New OleDbCommand(sql, CopyConn)
        CmdArc.Parameters.AddWithValue("@nomecomponente", "" & idcompo)
        Dim RdrArc As IDataReader = CmdArc.ExecuteReader
        With RdrArc
            While .Read
                AssegnaIDModello = .Item("IDModello")
            End While
            .Close()
        End With
    End Function

End Class
