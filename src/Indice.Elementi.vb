Imports System.Data.OleDb

Partial Public Class Indice
    Inherits System.Windows.Forms.Form

#Region "Albero e caselle di testo"
    Public Sub New()
        InitializeComponent()
        ' i pannelli si legano ogni volta a voci diverse: i legami tolti vanno spenti
        SpegniLegamiTolti(Me)
    End Sub

    ''' <summary>
    ''' La form è disegnata per uno schermo grande: sotto Mono le tabelle dei pannelli vanno
    ''' ridotte a parte (ScalaTabelle), come .NET fa da sé.
    ''' </summary>
    Protected Overrides Sub ScaleControl(ByVal factor As SizeF, ByVal specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then ScalaTabelle(Me, factor)
    End Sub

    ''' <summary>
    ''' L'albero è OwnerDrawText: senza questo disegno i nomi dei nodi non si vedono. Il nodo
    ''' scelto ha lo sfondo verde chiaro, come nell'Archivio.
    ''' </summary>
    Private Sub TVIndice_DrawNode(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles TVIndice.DrawNode
        If (e.State And TreeNodeStates.Selected) <> 0 Then
            e.Graphics.FillRectangle(Brushes.LightGreen, e.Bounds)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, e.Node.NodeFont, e.Bounds, Color.Black, Color.Empty, TextFormatFlags.VerticalCenter)
        Else
            e.Graphics.FillRectangle(SystemBrushes.Window, e.Bounds)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, e.Node.NodeFont, e.Bounds, SystemColors.WindowText, Color.Empty, TextFormatFlags.VerticalCenter)
        End If
    End Sub

    ' Menu contestuale delle caselle di testo: ognuna passa se stessa
    Private Sub RTBBot1Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot1Des.MouseDown
        myRTBcmenu.Display(RTBBot1Des, e)
    End Sub
    Private Sub RTBBot2Luogo_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot2Luogo.MouseDown
        myRTBcmenu.Display(RTBBot2Luogo, e)
    End Sub
    Private Sub RTBBot2Pro_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot2Pro.MouseDown
        myRTBcmenu.Display(RTBBot2Pro, e)
    End Sub
    Private Sub RTBBot3Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot3Des.MouseDown
        myRTBcmenu.Display(RTBBot3Des, e)
    End Sub
    Private Sub RTBBot4Liv_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot4Liv.MouseDown
        myRTBcmenu.Display(RTBBot4Liv, e)
    End Sub
    Private Sub RTBBot4Norm_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot4Norm.MouseDown
        myRTBcmenu.Display(RTBBot4Norm, e)
    End Sub
    Private Sub RTBBot4Prest_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot4Prest.MouseDown
        myRTBcmenu.Display(RTBBot4Prest, e)
    End Sub
    Private Sub RTBBot5Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot5Des.MouseDown
        myRTBcmenu.Display(RTBBot5Des, e)
    End Sub
    Private Sub RTBBot7Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot7Des.MouseDown
        myRTBcmenu.Display(RTBBot7Des, e)
    End Sub
    Private Sub RTBOperaDes_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBOperaDes.MouseDown
        myRTBcmenu.Display(RTBOperaDes, e)
    End Sub
    Private Sub RTBSchedeDes_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBSchedeDes.MouseDown
        myRTBcmenu.Display(RTBSchedeDes, e)
    End Sub
    Private Sub RTBSchedeUso_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBSchedeUso.MouseDown
        myRTBcmenu.Display(RTBSchedeUso, e)
    End Sub
#End Region

#Region "INSERIMENTO IN DATABASE: componenti e schede"
    ''' <summary>
    ''' Come AddSubsistema: True solo se aggiunge la riga, e allora id_idcompo è il nuovo ID; se
    ''' nel subsistema c'è già un componente con quel nome dà False e id_idcompo è il suo. Il nome
    ''' arriva con gli apici raddoppiati. Un componente copiato dall'archivio porta con sé le sue
    ''' voci (Des_componenti).
    ''' </summary>
    Private Function AddCompo(ByVal idfab As Object, ByVal idsub As Object, ByVal idcompo As Object) As Boolean
        AddCompo = False
        Try
            CompoBS.Filter = "IDSubsistema = '" & idsub & "' and nomecomponente = '" & idcompo & "'"
            With CompoTable
                .DefaultView.RowFilter = CompoBS.Filter
                If .DefaultView.Count = 0 Then
                    Dim row As DataRow = .Rows.Add()
                    row("IDFabbricato") = idfab
                    row("IDSubsistema") = idsub
                    row("nomecomponente") = Replace(idcompo, "''", "'")
                    row("IDModello") = id_idmodello
                    row("descrizione") = descrizione_compo_arc & ""
                    CompoDA.Update(CompoTable)
                    CompoDA.Fill(CompoTable)
                    id_idcompo = .Compute("MAX(IDComponente)", "")
                    For Each r As DataRow In .Select("IDComponente = '" & id_idcompo & "'")
                        r("IDInserimento") = id_idcompo
                    Next
                    AddCompo = True
                    If Not fl_addcompo Then
                        AddDesCompo(idfab, id_idcompo_arc, id_idcompo)
                    End If
                Else
                    id_idcompo = .DefaultView.Item(0)("IDComponente")
                End If
                CompoBS.Filter = ""
            End With
        Catch ex As Exception
        End Try
    End Function

    ''' <summary>
    ''' Aggiunge la scheda nel componente id_idcompo, come AddCompo. Una scheda nuova riceve la sua
    ''' voce di Fine Vita; una scheda copiata dall'archivio (id_idscheda_arc) porta con sé le sue
    ''' voci (Tab_Bottoni) e i loro collegamenti.
    ''' </summary>
    Private Function AddScheda(ByVal idfab As Object, ByVal idscheda As Object) As Boolean
        AddScheda = False
        Try
            SchedeBS.Filter = "IDComponente = '" & id_idcompo & "' and nomeschede = '" & idscheda & "'"
            With SchedeTable
                .DefaultView.RowFilter = SchedeBS.Filter
                If .DefaultView.Count = 0 Then
                    Dim row As DataRow = .Rows.Add()
                    row("IDFabbricato") = idfab
                    row("IDComponente") = id_idcompo
                    row("nomeschede") = Replace(idscheda, "''", "'")
                    row("descrizione") = descrizione_sche_arc & ""
                    row("usocorretto") = usocorretto_sche_arc & ""
                    row("immagine") = immagine_sche_arc & ""
                    SchedeDA.Update(SchedeTable)
                    SchedeDA.Fill(SchedeTable)
                    id_idscheda = .Compute("MAX(IDSchede)", "")
                    For Each r As DataRow In .Select("IDSchede = '" & id_idscheda & "'")
                        r("IDInserimento") = id_idscheda
                    Next
                    AddScheda = True
                    If fl_addscheda Then
                        AggiungiFineVita()
                    Else
                        AddBottoniScheda(id_idscheda_arc, id_idscheda)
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
    ''' Copia tutti i componenti del subsistema id_idsubsistema_arc dell'archivio nel subsistema
    ''' idsub, ognuno con le sue schede.
    ''' </summary>
    Private Sub AddCompoMul(ByVal idfab As Object, ByVal idsub As Object, ByVal AddNode As TreeNode)
        Dim CmdArc As New OleDbCommand("select * from Componenti where IDSubsistema = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@IDSubsistema", id_idsubsistema_arc)
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        Dim NodCompo As TreeNode
        With RdrArc
            While .Read
                id_idcompo_arc = .Item("IDComponente")
                id_idmodello = Val("" & .Item("IDModello"))
                descrizione_compo_arc = "" & .Item("descrizione")
                If AddCompo(idfab, idsub, Replace(.Item("nomecomponente") & "", "'", "''")) Then
                    NodCompo = AddNode.Nodes.Add(id_idcompo & " IDComp", .Item("nomecomponente").ToString, 4, 4)
                    NodCompo.Tag = "Componenti"
                    AddNode.Expand()
                Else
                    NodCompo = getNodeByVal(AddNode, id_idcompo & " IDComp")
                End If
                AddSchedaMul(idfab, NodCompo)
            End While
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Copia tutte le schede del componente id_idcompo_arc dell'archivio nel componente id_idcompo.
    ''' </summary>
    Private Sub AddSchedaMul(ByVal idfab As Object, ByVal NodComp As TreeNode)
        Dim CmdArc As New OleDbCommand("select * from Schede where IDComponente = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@IDComponente", id_idcompo_arc)
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        With RdrArc
            While .Read
                id_idscheda_arc = .Item("IDSchede")
                descrizione_sche_arc = "" & .Item("descrizione")
                usocorretto_sche_arc = "" & .Item("usocorretto")
                immagine_sche_arc = "" & .Item("immagine")
                If AddScheda(idfab, Replace(.Item("nomeschede") & "", "'", "''")) Then
                    NodComp.Nodes.Add(id_idscheda & " IDSche", .Item("nomeschede").ToString, 5, 5).Tag = "Schede"
                    NodComp.Expand()
                End If
            End While
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Copia le voci (Des_componenti) del componente idArc dell'archivio nel componente idNew.
    ''' </summary>
    Private Sub AddDesCompo(ByVal idfab As Object, ByVal idArc As Object, ByVal idNew As Object)
        Dim CmdArc As New OleDbCommand("select * from Des_componenti where IDComponente = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@IDComponente", CStr(idArc))
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        While RdrArc.Read
            CopiaRigaArc("Des_componenti", "PrimaryKey", RdrArc, "IDComponente", CStr(idNew), "IDFabbricato", idfab)
        End While
        RdrArc.Close()
    End Sub

    ''' <summary>
    ''' Copia le voci (Tab_Bottoni) della scheda idArc dell'archivio nella scheda idNew, poi i
    ''' collegamenti dei suoi controlli: le anomalie della stessa scheda (Tab_Con_AN) e i requisiti
    ''' del componente (Tab_Con_RP), ritrovati nel progetto per titolo.
    ''' </summary>
    Private Sub AddBottoniScheda(ByVal idArc As Object, ByVal idNew As Object)
        Dim Nuovi As New Dictionary(Of Long, Object)
        Dim CmdArc As New OleDbCommand("select * from Tab_Bottoni where IDSchede = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@IDSchede", idArc)
        Dim RdrArc As OleDbDataReader = CmdArc.ExecuteReader
        While RdrArc.Read
            Nuovi(RdrArc("IDTabBot")) = CopiaRigaArc("Tab_Bottoni", "IDTabBot", RdrArc, "IDSchede", idNew)
        End While
        RdrArc.Close()

        For Each IdBotArc As Long In Nuovi.Keys
            CmdArc = New OleDbCommand("select * from Tab_Con_AN where IDTabBot = ?", CopyConn)
            CmdArc.Parameters.AddWithValue("@IDTabBot", IdBotArc)
            RdrArc = CmdArc.ExecuteReader
            While RdrArc.Read
                If Nuovi.ContainsKey(RdrArc("KeyID")) Then
                    CopiaRigaArc("Tab_Con_AN", "ID", RdrArc, "IDTabBot", Nuovi(IdBotArc), "KeyID", Nuovi(RdrArc("KeyID")))
                End If
            End While
            RdrArc.Close()

            CmdArc = New OleDbCommand("select * from Tab_Con_RP where IDTabBot = ?", CopyConn)
            CmdArc.Parameters.AddWithValue("@IDTabBot", IdBotArc)
            RdrArc = CmdArc.ExecuteReader
            While RdrArc.Read
                Dim titolo As String = AssegnaCampoArc("select * from Des_componenti where PrimaryKey = " & RdrArc("KeyID"), "titolo")
                Dim CmdReq As New OleDbCommand("select PrimaryKey from Des_componenti where IDComponente = ? and bottone = 'bot4' and titolo = ?", MyConn)
                CmdReq.Parameters.AddWithValue("@IDComponente", CStr(id_idcompo))
                CmdReq.Parameters.AddWithValue("@titolo", titolo)
                Dim KeyReq As Object = CmdReq.ExecuteScalar
                If KeyReq IsNot Nothing Then
                    CopiaRigaArc("Tab_Con_RP", "ID", RdrArc, "IDTabBot", Nuovi(IdBotArc), "KeyID", KeyReq)
                End If
            End While
            RdrArc.Close()
        Next
    End Sub

    ''' <summary>
    ''' Scrive nella tabella del progetto la riga letta dall'archivio, senza la sua chiave e con i
    ''' valori dati (coppie campo, valore) al posto dei suoi; restituisce la chiave nuova.
    ''' </summary>
    Private Function CopiaRigaArc(ByVal tabella As String, ByVal chiave As String, ByVal RdrArc As OleDbDataReader, ByVal ParamArray valori() As Object) As Object
        Dim campi As New List(Of String)
        Dim CmdPro As New OleDbCommand("", MyConn)
        For i As Integer = 0 To RdrArc.FieldCount - 1
            Dim campo As String = RdrArc.GetName(i)
            If LCase(campo) <> LCase(chiave) Then
                Dim valore As Object = RdrArc(i)
                For k As Integer = 0 To valori.Length - 2 Step 2
                    If LCase(valori(k)) = LCase(campo) Then valore = valori(k + 1)
                Next
                campi.Add("[" & campo & "]")
                CmdPro.Parameters.AddWithValue("@" & campo, valore)
            End If
        Next
        CmdPro.CommandText = "insert into " & tabella & " (" & String.Join(", ", campi) & ") values (" _
                             & String.Join(", ", Enumerable.Repeat("?", campi.Count)) & ")"
        CmdPro.ExecuteNonQuery()
        Return New OleDbCommand("select max(" & chiave & ") from " & tabella, MyConn).ExecuteScalar
    End Function

    ''' <summary>
    ''' Il campo dell'ultima riga letta da CopyConn, o "" se nessuna riga corrisponde.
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
    ''' Il modello del componente di CopyConn che ha questo nome; 0 per un elemento nuovo.
    ''' </summary>
    Private Function AssegnaIDModello(ByRef idcompo) As Integer
        AssegnaIDModello = 0
        If fl_addcompo Or fl_addscheda Then Exit Function
        Dim CmdArc As New OleDbCommand("select * from Componenti where nomecomponente = ?", CopyConn)
        CmdArc.Parameters.AddWithValue("@nomecomponente", "" & idcompo)
        Dim RdrArc As IDataReader = CmdArc.ExecuteReader
        With RdrArc
            While .Read
                AssegnaIDModello = .Item("IDModello")
            End While
            .Close()
        End With
    End Function
#End Region

#Region "ELIMINAZIONE"
    ''' <summary>
    ''' Elimina gli elementi spuntati o, se nessuno è spuntato, quello scelto (GbNodePro), ognuno
    ''' dopo conferma, con tutto ciò che contiene: componenti, schede, voci e collegamenti.
    ''' </summary>
    Private Sub EliminaMultiplo()
        Dim ListNode As New List(Of TreeNode)
        CountCheckNodes(TVIndice, ListNode)
        If ListNode.Count = 0 And GbNodePro IsNot Nothing Then ListNode.Add(GbNodePro)
        ' Chiude il pannello aperto salvando, prima di togliere le righe
        TSPCompoEsci_Click(TSPCompoEsci, New System.EventArgs())
        For Each MyNode As TreeNode In ListNode
            ' un elemento dentro un altro spuntato se ne va con quello
            Dim padre As TreeNode = MyNode.Parent
            While padre IsNot Nothing AndAlso Not ListNode.Contains(padre)
                padre = padre.Parent
            End While
            If padre Is Nothing Then
                Dim risposta As Integer = MsgBox("ATTENZIONE!                    " & vbCrLf _
                                          & "Vuoi eliminare l'elemento:" & vbCrLf & vbCrLf _
                                          & MyNode.Text & "?" & vbCrLf & vbCrLf, vbCritical + vbYesNo)
                If risposta = vbYes Then
                    EliminaElemento(MyNode.Tag, Val(MyNode.Name))
                    If GbNodePro Is MyNode Then GbNodePro = Nothing
                    MyNode.Remove()
                End If
            End If
        Next
        AggiornaDataBase()
    End Sub

    ''' <summary>
    ''' Toglie dalle tabelle l'elemento e il suo contenuto; le righe delle tabelle dell'albero
    ''' lasciano il database al salvataggio, le voci e i collegamenti subito.
    ''' </summary>
    Private Sub EliminaElemento(ByVal tipo As String, ByVal id As Integer)
        Select Case tipo
            Case "Opera"
                For Each r As DataRow In SubsisTable.Select("IDFabbricato = " & id)
                    EliminaElemento("Subsistemi", r("IDSubsistema"))
                Next
                For Each r As DataRow In OperaTable.Select("IDFabbricato = " & id)
                    r.Delete()
                Next
            Case "Subsistemi"
                For Each r As DataRow In CompoTable.Select("IDSubsistema = " & id)
                    EliminaElemento("Componenti", r("IDComponente"))
                Next
                For Each r As DataRow In SubsisTable.Select("IDSubsistema = " & id)
                    r.Delete()
                Next
            Case "Componenti"
                For Each r As DataRow In SchedeTable.Select("IDComponente = " & id)
                    EliminaElemento("Schede", r("IDSchede"))
                Next
                RemovedaTabCon_ANRP("select * from Des_componenti where IDComponente = ?", CStr(id))
                For Each r As DataRow In CompoTable.Select("IDComponente = " & id)
                    r.Delete()
                Next
            Case "Schede"
                Dim CmdBot As New OleDbCommand("select * from Tab_Bottoni where IDSchede = ?", MyConn)
                CmdBot.Parameters.AddWithValue("@IDSchede", id)
                Dim RdrBot As OleDbDataReader = CmdBot.ExecuteReader
                While RdrBot.Read
                    RemovedaTabCon_ANRP("select * from Tab_Con_RP where IDTabBot = ?", RdrBot("IDTabBot"))
                    RemovedaTabCon_ANRP("select * from Tab_Con_AN where IDTabBot = ?", RdrBot("IDTabBot"))
                End While
                RdrBot.Close()
                RemovedaTabCon_ANRP("select * from Tab_Bottoni where IDSchede = ?", id)
                For Each r As DataRow In SchedeTable.Select("IDSchede = " & id)
                    r.Delete()
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Toglie subito dal database le righe della select; con un id, questo va al suo unico "?".
    ''' </summary>
    Private Sub RemovedaTabCon_ANRP(ByVal mysql As String, Optional ByVal myidtabbot As Object = Nothing)
        Dim TabAdap_CM As New OleDbDataAdapter(mysql, MyConn)
        If myidtabbot IsNot Nothing Then
            TabAdap_CM.SelectCommand.Parameters.AddWithValue("@IDTabBot", myidtabbot)
        End If
        Dim TabComBuil_CM As New OleDbCommandBuilder(TabAdap_CM)
        Dim TabTable_CM As New DataTable
        TabAdap_CM.Fill(TabTable_CM)
        For Each Mybrow As DataRow In TabTable_CM.Rows
            Mybrow.Delete()
        Next
        TabAdap_CM.Update(TabTable_CM)
    End Sub
#End Region

End Class
