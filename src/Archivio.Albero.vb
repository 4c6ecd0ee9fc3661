' Builds and drives the archive tree and the detail panels of the Archivio form. ApriDatabase
' loads the subsystem, component and card tables into shared adapters, command builders, tables
' and binding sources, which every other method here reads, so it must run first; ChiudiDataBase
' disposes them. A single click stores the clicked node in GbNodeArc. A double click clears the
' panels and bindings, then, by the node's Tag, calls ModificaSubsistema, ModificaCompo or
' ModificaSchede. Each of these docks the panels, binds the text controls to a filtered binding
' source and rebuilds the TVCompoA tree. Filters compare IDs as quoted strings built from node
' keys read with Val.
Imports System.Data.OleDb


Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

#Region "Varie Tree View Compo e Schede"

    ''' <summary>
    ''' Adds one child node under componode for each card of component idCMP, in idinserimento
    ''' order, with key "&lt;idschede&gt; IDSche", image 5 and Tag "Schede". Returns True only after
    ''' the whole loop has run. Returns False when there are no cards or when ControlloChiave stops
    ''' the loop; on those paths SchedeBS keeps its filter.
    ''' </summary>
    Private Function GetSchedaProgetto(ByRef componode As Object, ByVal idCMP As Object) As Boolean

        Dim fl As Boolean = False

        ' The ID is compared as text, e.g. idCMP 7 gives "IDComponente = '7'".
        SchedeBS.Filter = "IDComponente = '" & idCMP & "'"
        SchedeBS.Sort = "idinserimento"
        ' Mirrors the filter on the table's default view, so code reading SchedeTable.DefaultView
        ' sees the same rows as SchedeBS.
        SchedeTable.DefaultView.RowFilter = SchedeBS.Filter

        If SchedeBS.Count = 0 Then Return fl

        SchedeBS.MoveFirst()

        For Each sch In SchedeBS

            ' Checked before each node is added; a True result returns False and keeps any nodes
            ' already added.
            If ControlloChiave(Me.TVArchivio) = True Then
                Return False
            End If

            ' The " IDSche" suffix keeps the key readable by Val: ModificaSchede does Val("12
            ' IDSche"), which gives 12.
            componode.Nodes.Add(sch("idschede") & " IDSche", sch("nomeschede").ToString, 5, 5).Tag = "Schede"

        Next

        fl = True
        ' The binding-source filter is cleared only on this success path; the table view's
        ' RowFilter stays set.
        SchedeBS.Filter = ""
        Return fl
    End Function

    ''' <summary>
    ''' For each table, creates an adapter ordered by IDInserimento on aconn and a command builder
    ''' so the adapter can generate update commands. It then fills a new DataTable and wraps it in a
    ''' BindingSource. Repeated calls replace the shared objects without disposing the old ones.
    ''' </summary>
    Private Sub ApriDatabase()
        Dim SqlSubsis As String = "select * from Subsistemi order by IDInserimento"
        Dim SqlCompo As String = "select * from Componenti order by IDInserimento"
        Dim SqlSchede As String = "select * from Schede order by IDInserimento"

        SubsisDA = New OleDbDataAdapter(SqlSubsis, aconn)
        SubsisCB = New OleDbCommandBuilder(SubsisDA)
        SubsisTable = New DataTable
        SubsisDA.Fill(SubsisTable)
        SubsisBS = New BindingSource
        SubsisBS.DataSource = SubsisTable

        CompoDA = New OleDbDataAdapter(SqlCompo, aconn)
        CompoCB = New OleDbCommandBuilder(CompoDA)
        CompoTable = New DataTable
        CompoDA.Fill(CompoTable)
        CompoBS = New BindingSource
        CompoBS.DataSource = CompoTable

        SchedeDA = New OleDbDataAdapter(SqlSchede, aconn)
        SchedeCB = New OleDbCommandBuilder(SchedeDA)
        SchedeTable = New DataTable
        SchedeDA.Fill(SchedeTable)
        SchedeBS = New BindingSource
        SchedeBS.DataSource = SchedeTable
    End Sub
    ''' <summary>
    ''' Disposes the twelve objects created by ApriDatabase. They must be recreated by ApriDatabase
    ''' before any other method here uses them again.
    ''' </summary>
    Private Sub ChiudiDataBase()
        SubsisDA.Dispose()
        SubsisCB.Dispose()
        SubsisTable.Dispose()
        SubsisBS.Dispose()
        CompoDA.Dispose()
        CompoCB.Dispose()
        CompoTable.Dispose()
        CompoBS.Dispose()
        SchedeDA.Dispose()
        SchedeCB.Dispose()
        SchedeTable.Dispose()
        SchedeBS.Dispose()
    End Sub


#End Region


#Region "Doppio Click e Click su TreeView"

    'verifica il click dalla tvarchivio
    Private Sub TVArchivio_NodeMouseClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TVArchivio.NodeMouseClick

        ' Runs the exit button's handler and lets pending UI messages process before the selected
        ' node changes.
        TSPCompoEsci_Click(TSPCompoEsci, New System.EventArgs)
        Application.DoEvents()
        GbNodeArc = e.Node 'seleziona il nodo per singolo click

        ' The Tag gives the node's depth (Archivio > Subsistemi > Componenti > Schede), so NodX_OP
        ' always ends on the archive-level ancestor. Any other Tag leaves NodX_OP unchanged.
        Select Case GbNodeArc.Tag
            Case "Archivio"
                NodX_OP = GbNodeArc
            Case "Subsistemi"
                NodX_OP = GbNodeArc.Parent
            Case "Componenti"
                NodX_OP = GbNodeArc.Parent.Parent
            Case "Schede"
                NodX_OP = GbNodeArc.Parent.Parent.Parent
        End Select

    End Sub
    'verifica il doppio click dalla tvarchivio
    Private Sub TVArchivio_NodeMouseDoubleClick(sender As Object, e As TreeNodeMouseClickEventArgs) Handles TVArchivio.NodeMouseDoubleClick

        ' Acts on GbNodeArc, which the single-click handler sets when the first click of the
        ' double click arrives, not on e.Node.
        DissociaBindigs()

        TSPCompoImm.Visible = False
        TSPCompoCheck.Visible = True
        ' Empties and hides both split containers and clears the title and description bindings.
        ' The Modifica methods re-add these bindings, and adding a second binding to the same
        ' property would throw.
        With SplitContOpera
            .Panel2.Controls.Clear()
            .Panel2Collapsed = True 'contavia tlpopera 
        End With
        With SplitContCompo   'contavia compo e schede e opera
            .Panel1.Controls.Clear()
            .Panel2.Controls.Clear()
            .Visible = False
        End With

        With TBTitolo  'titolo opera
            .DataBindings.Clear()
        End With

        With RTBOperaDes 'descrizione opera
            .DataBindings.Clear()
        End With

        ' CheckBoxes is reset to False because ModificaCompo and ModificaSchede rebuild TVCompoA
        ' only while it is False. This makes every double click reload the tree.
        With TVCompoA
            .ImageList = Me.CurrentImmageList 'immagini
            .Nodes.Clear()
            .CheckBoxes = False
        End With

        ' An "Archivio" node, or any other Tag, builds no panel; the node is still expanded.
        Select Case GbNodeArc.Tag
            Case "Subsistemi" 'click Opera
                ModificaSubsistema(GbNodeArc) 'crea pannello opera e compo            
                TSLCar.Visible = True
            Case "Componenti" 'click compo
                ModificaCompo(GbNodeArc) 'crea pannello compo            
                TSLCar.Visible = False
            Case "Schede" 'click su schede
                ModificaSchede(GbNodeArc)
                TSPCompoImm.Visible = True
        End Select

        GbNodeArc.Expand()

    End Sub
#End Region

#Region "Modificae SubSistema e Componente"

    ''' <summary>
    ''' Shows TLPOpera in the right half of SplitContOpera and binds the title and description to
    ''' the subsystem whose ID is the node's Name.
    ''' </summary>
    Private Sub ModificaSubsistema(ByVal SubNode As TreeNode)

        Dim ID_Sub As Double

        ToolStripOperaDown.Visible = True

        With SplitContOpera 'panvio opera
            .Panel2.Controls.Add(TLPOpera) ' inserisce TLPOPERA nel panel2
            .Panel2Collapsed = False 'mostra tlpopera nel panel2
            ' Me.Width / 2 is a Double that is rounded when stored in the integer
            ' SplitterDistance.
            .SplitterDistance = Me.Width / 2 'ridimensione
        End With
        RTBOperaDes.Dock = DockStyle.Fill 'espande RTBOperaDes
        With TLPOpera
            .Visible = True
            .Dock = DockStyle.Fill
        End With

        ' attach controls
        TBTitolo.DataBindings.Add("Text", SubsisBS, "NomeSubsistema", True, DataSourceUpdateMode.OnPropertyChanged)
        RTBOperaDes.DataBindings.Add("Text", SubsisBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
        ' Val reads the leading number of the key, e.g. "3" gives 3 and the filter "IDSubsistema =
        ' '3'". Filtering after binding moves the current item to the matching row.
        ID_Sub = Val(SubNode.Name)
        SubsisBS.Filter = "IDSubsistema = '" & ID_Sub & "'"

        ' Read after the filter, so the label shows the filtered subsystem's name.
        TSLCar.Text = "SUBSISTEMA: " & Me.TBTitolo.Text.ToString

    End Sub  'modifica un subsistema
    ''' <summary>
    ''' Nests SplitContCompo in SplitContOpera, with TLPCompo in its first panel and TLPOpera in its
    ''' second. It then reuses TLPOpera's title and description controls for the component.
    ''' </summary>
    Private Sub ModificaCompo(ByVal CompoNode As TreeNode) 'apre sia sub che compo

        Dim ID_Compo As Double

        ToolStripOperaDown.Visible = False 'toolstrip per opera in alto a dx

        With SplitContOpera
            .Dock = DockStyle.Fill
            .Panel2.Controls.Add(SplitContCompo)
            .Panel2Collapsed = False 'mostra pannello compo
            .SplitterDistance = Me.Width / 3
        End With

        With SplitContCompo
            .Visible = True
            .Dock = DockStyle.Fill
            .Panel1.Controls.Add(TLPCompo) ' inserisce TLPCompo nel panel1
            TLPCompo.Dock = DockStyle.Fill
            .Panel2.Controls.Add(TLPOpera)
            .Panel2Collapsed = False
            .Panel2.Visible = True 'mostra tlpopera nel panel2
            .SplitterDistance = Me.Width / 3 'ingrandisce il panel1 della opera
        End With

        With TLPOpera
            .Dock = DockStyle.Fill
            .Visible = True
        End With
        With TLPCompo
            .Visible = True
            .Dock = DockStyle.Fill
        End With
        RTBOperaDes.Dock = DockStyle.Fill 'espande RTBOperaDes

        ' attach controls
        ID_Compo = Val(CompoNode.Name)
        With CompoBS
            ' The filter is set before binding, so the controls show the selected component's row
            ' as soon as they are bound.
            .Filter = "IDComponente = '" & ID_Compo & "'" 'filtra solo i dati compo

            TBTitolo.DataBindings.Add("Text", CompoBS, "NomeComponente", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBOperaDes.DataBindings.Add("Text", CompoBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
            ' Mirrors the filter on CompoTable's default view for code that reads the table view
            ' directly.
            CompoTable.DefaultView.RowFilter = .Filter ' filtra anche componente table x altri acompo     
            TSCompoLabel.Text = "COMPONENTE: " & Me.TBTitolo.Text.ToString
        End With


        ' Add and delete are disabled while a component is shown.
        TSPCompoAdd.Enabled = False
        TSPCompoDel.Enabled = False

        'riempie tv compo
        If TVCompoA.CheckBoxes = False Then 'quando passo da compo a compo ricarica treeview
            Riempi_TVCompo_Compo(ID_Compo)
        End If
    End Sub   'modifica una compo

    ''' <summary>
    ''' Same nested layout as ModificaCompo, but the second panel holds TLPSchede, with three
    ''' controls bound to the card row. It also sets fl_Verde from the card's subsystem before the
    ''' card tree is built.
    ''' </summary>
    Private Sub ModificaSchede(ByVal SchedaNode As TreeNode)

        Dim ID_Schede As Double
        ' Reset on every call; Riempi_TVCompo_Schede reads it to decide where to stop listing
        ' buttons.
        fl_Verde = False
        ToolStripOperaDown.Visible = False 'toolstrip opera in alto a destra            
        With SplitContOpera
            .Dock = DockStyle.Fill
            .Panel2.Controls.Add(SplitContCompo)
            .Panel2Collapsed = False 'mostra pannello compo
            .SplitterDistance = Me.Width / 3
        End With

        With SplitContCompo
            .Visible = True
            .Dock = DockStyle.Fill
            .Panel1.Controls.Add(TLPCompo) ' inserisce TLPCompo nel panel1
            TLPCompo.Dock = DockStyle.Fill
            .Panel2.Controls.Add(TLPSchede)
            .Panel2Collapsed = False
            .Panel2.Visible = True 'mostra tlpschede nel panel2    
            .SplitterDistance = Me.Width / 3 'ingrandisce il panel1 della opera
        End With

        With TLPSchede
            .Visible = True
            .Dock = DockStyle.Fill
        End With

        With TLPCompo
            .Visible = True
            .Dock = DockStyle.Fill
        End With

        ' attach controls
        ID_Schede = Val(SchedaNode.Name)

        With SchedeBS
            .Filter = "IDSchede = '" & ID_Schede & "'" 'filtra solo i dati scheda
            TBTitoloS.DataBindings.Add("Text", SchedeBS, "NomeSchede", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBSchedeDes.DataBindings.Add("Text", SchedeBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
            RTBSchedeUso.DataBindings.Add("Text", SchedeBS, "UsoCorretto", True, DataSourceUpdateMode.OnPropertyChanged)
            SchedeTable.DefaultView.RowFilter = .Filter ' filtra anche schede table      
            TSCompoLabel.Text = "SCHEDA: " & Me.TBTitoloS.Text.ToString
        End With

        ' A card node's grandparent is its subsystem node (Scheda under Componente under
        ' Subsistema).
        Dim ID_Sub As Double = Val(SchedaNode.Parent.Parent.Name)
        SubsisBS.Filter = "IDSubsistema = '" & ID_Sub & "'"


        With SubsisTable
            .DefaultView.RowFilter = SubsisBS.Filter
            ' Needs at least one matching subsystem row, since Item(0) is read without a count
            ' check. A "vuoto" value of 2 sets fl_Verde.
            If .DefaultView.Item(0).Item("vuoto") = 2 Then
                fl_Verde = True
            End If
        End With

        LabelCompoNome.Text = ""
        TSPCompoAdd.Enabled = False
        TSPCompoDel.Enabled = False
        'riempie tv compo

        If TVCompoA.CheckBoxes = False Then 'quando passo da compo a schede ricarica treeview
            Riempi_TVCompo_Schede(ID_Schede)
        End If

    End Sub   'modifiche schede

    ''' <summary>
    ''' Loads the component's Des_componenti rows into the CompoDes fields. It then builds a root
    ''' node named after GbNodeArc with Tag "Componente", three group nodes, and one title node for
    ''' each row whose bottone matches the group.
    ''' </summary>
    Private Sub Riempi_TVCompo_Compo(ByVal My_IdCompo As Integer)
        'riempe la tvcompo per la visione componente

        Dim SqlDesComos As String = "select * from Des_componenti where IDComponente = '" & My_IdCompo.ToString & "'"
        CompoDesDA = New OleDbDataAdapter(SqlDesComos, aconn)
        CompoDesCB = New OleDbCommandBuilder(CompoDesDA)
        CompoDesTable = New DataTable
        CompoDesDA.Fill(CompoDesTable)
        CompoDesBS = New BindingSource
        CompoDesBS.DataSource = CompoDesTable

        With TVCompoA
            .ImageList = Me.CurrentImmageList
            .Nodes.Clear()
        End With

        Dim NomeCompo As String = GbNodeArc.Text.ToString

        Dim nodo As TreeNode = TVCompoA.Nodes.Add(My_IdCompo.ToString, NomeCompo, 4, 4)
        nodo.Tag = "Componente"
        nodo.Expand()

        Dim BotStr As String = "bot"
        Dim BotNomStr As String = ""

        ' i runs from 2 to 4, giving groups bot2 Ubicazione, bot3 Documentazione and bot4
        ' Requisiti e Prestazioni, with keys such as "2 IDBot".
        For i = 2 To 4
            BotStr = "bot" & i
            Select Case BotStr
                Case "bot1"
                Case "bot2"
                    BotNomStr = "Ubicazione"
                Case "bot3"
                    BotNomStr = "Documentazione"
                Case "bot4"
                    BotNomStr = "Requisiti e Prestazioni"
            End Select

            Dim nodo1 As TreeNode = nodo.Nodes.Add(i & " IDBot", BotNomStr.ToString, 8, 8)
            nodo1.Tag = "CBottoni"
            nodo1.Expand()

            With CompoDesBS
                .Filter = "bottone = '" & BotStr & "'"
                .Sort = "Titolo"
            End With
            ' The loop below iterates the table's default view, so the filter has to be copied
            ' from CompoDesBS to it.
            CompoDesTable.DefaultView.RowFilter = CompoDesBS.Filter

            For Each drv In CompoDesTable.DefaultView

                ' Title node key is the row's PrimaryKey, with image 9 and Tag "CTitoli".
                nodo1.Nodes.Add(drv("PrimaryKey"), drv("titolo").ToString, 9, 9).Tag = "CTitoli"

            Next drv

        Next i

        ' Sort orders every level by node text, so groups and titles appear alphabetically, not in
        ' bot order.
        With TVCompoA
            .Sort()
            .Nodes.Item(0).Expand()
        End With

    End Sub

    ''' <summary>
    ''' Works in steps: it finds the card's component and that component's model, reads the model's
    ''' bottone1 to bottone12 IDs, and looks up each button's name and type in Bottoni. It then
    ''' loads the card's Tab_Bottoni rows and builds a tree of button groups with their titles.
    ''' </summary>
    Private Sub Riempi_TVCompo_Schede(ByVal My_IdSchede As Integer) 'riempie tv compo per visione schede      

        Dim i As Integer : Dim j As Integer : Dim k As Integer 'contatori for e do for modello bottoni
        Dim Mydr() As DataRow 'linee della tabella schede
        Dim My_IdComp As Integer ' item row compo
        Dim Mydr1() As DataRow 'linea della tabella componenti

        ''CREAZIONE ARRAY STRUTTURE SCHEDA bottoni e modelli
        '(k,0)=idbottoni (k,1)=nomebottone (k,2)=tipomodello
        Dim el_Boto(12, 2) As String 's riempe di null

        ' The text "Null" marks an empty slot in every column. Row 0 is never filled, because
        ' button slots start at 1.
        For k = 0 To 12
            For l = 0 To 2
                el_Boto(k, l) = "Null"
            Next
        Next
        'sql seleziona IDcomponente schede
        Mydr = SchedeTable.Select("IDSchede = '" & My_IdSchede & "'")
        For indr = 0 To Mydr.Length - 1
            'sql seleziona idcomponente compo e idmodello compo
            Mydr1 = CompoTable.Select("IDComponente = " & Val(Mydr(indr).Item("IDComponente").ToString) & "")
            For indr1 = 0 To Mydr1.Length - 1
                My_IdComp = Val(Mydr1(indr1).Item("IDModello").ToString)
            Next
        Next

        Dim SelectMod As String = "select * from Modelli where PrimaryKey =" & My_IdComp.ToString   'sql seleziona nome modello e bottone
        Dim ScomandoM As New OleDbCommand(SelectMod, aconn)
        Dim DreaderM As IDataReader = ScomandoM.ExecuteReader


        Dim My_Modello As String
        j = 0
        ' Fills slots from bottone1 upward until a column whose text is "Null". Exit While then
        ' also ends the read loop. For example, bottone1 "A", bottone2 "B" and bottone3 "Null"
        ' fill slots 1 and 2.
        While DreaderM.Read 'prova incremento  i per riempire l array solo x bottoni pieni
            My_Modello = DreaderM("NomeModello")
            j = 1
            Do
                If DreaderM("bottone" & j.ToString).ToString = "Null" Then
                    Exit While
                Else
                    el_Boto(j, 0) = DreaderM("bottone" & j.ToString).ToString 'riempe con IDbottoni
                End If
                j = j + 1
            Loop While j <= 12
        End While
        DreaderM.Close()

        ' One command is reused for every slot; its parameters are cleared each time, and OleDb
        ' binds the "?" by position.
        Dim SelctBot As OleDbCommand = New OleDb.OleDbCommand
        SelctBot.Connection = aconn
        Dim Boreader As IDataReader

        For j = 1 To 12 ' bottone1 bottone2 cerca idbottoni modelli negli archivi bottoni 
            If el_Boto(j, 0) <> "Null" Then

                SelctBot.CommandText = "select * from Bottoni where IDBottoni = ?"  'sql seleziona nome modello e bottone
                SelctBot.Parameters.Clear()
                SelctBot.Parameters.AddWithValue("@IDBottoni", el_Boto(j, 0))

                Boreader = SelctBot.ExecuteReader

                With Boreader
                    Do While .Read         'prova incremento  i per riempire l array solo x bottoni pieni

                        ' If several Bottoni rows match, the last one read sets the name and type.
                        If .FieldCount <> 0 Then
                            el_Boto(j, 1) = .Item("NomeBottoni").ToString
                            el_Boto(j, 2) = .Item("TipoModello").ToString
                        End If

                    Loop
                End With
                Boreader.Close()
            End If
        Next

        ' Unlike the other filters, IDSchede is compared here as an unquoted number.
        Dim SqlTabCompo As String = "select * from Tab_Bottoni where IDSchede = " & My_IdSchede & ""
        TabBottoniDA = New OleDbDataAdapter(SqlTabCompo, aconn)
        TabBottoniCB = New OleDbCommandBuilder(TabBottoniDA)
        TabBottoniTable = New DataTable
        TabBottoniDA.Fill(TabBottoniTable)
        TabBottoniBS = New BindingSource
        TabBottoniBS.DataSource = TabBottoniTable

        With TVCompoA
            .ImageList = Me.CurrentImmageList
            .Nodes.Clear()
        End With

        Dim nodo As TreeNode = TVCompoA.Nodes.Add(My_IdSchede.ToString, GbNodeArc.Text.ToString, 12, 12)
        nodo.Tag = "Scheda"
        nodo.Expand()

        Dim t_k As Integer = 0
        For k = 1 To 12

            If el_Boto(k, 0) <> "Null" Then
                ' When fl_Verde is set, reaching slot "B_isdi" ends the whole loop, so that button
                ' and every later slot are left out of the tree.
                If fl_Verde = True And el_Boto(k, 0) = "B_isdi" Then
                    Exit For
                End If

                t_k = t_k + 1
                Dim txt As String = el_Boto(k, 0).ToString
                Dim NomeBot As String = el_Boto(k, 1).ToString
                ' Group key is the button ID, with image 10 and Tag "SBottoni". Its title children
                ' are keyed by idtabbot, with image 11 and Tag "STitoli".
                Dim nodo1 As TreeNode = nodo.Nodes.Add(txt, NomeBot.ToString, 10, 10)
                nodo1.Tag = "SBottoni"
                nodo1.Expand()

                With TabBottoniBS
                    .Filter = "IDBottoni = '" & txt & "'"
                    .Sort = "IDTabBot"
                End With
                TabBottoniTable.DefaultView.RowFilter = TabBottoniBS.Filter
                If TabBottoniTable.DefaultView.Count <> 0 Then
                    For Each drv1 In TabBottoniTable.DefaultView

                        nodo1.Nodes.Add(drv1("idtabbot"), drv1("titolo").ToString, 11, 11).Tag = "STitoli"
                    Next drv1
                End If
            End If
        Next k    '2 @contatore per for iterno riempe i sottordinati

        With TVCompoA
            ' Sorting by text reorders the button groups and their titles alphabetically.
            .Sort() ' serve a ordina prima e uscita da bottoni/titoli 
            .Nodes.Item(0).Expand()
        End With

    End Sub

#End Region

#Region "Dimensionamento Archivio+ Smontaggi"

    ''' <summary>
    ''' Keeps the left panel at a third of the form's width. Any exception is discarded, such as one
    ''' raised when the distance is outside what the panels' minimum sizes allow.
    ''' </summary>
    Private Sub Archivio_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
        Try
            With SplitContOpera
                .SplitterDistance = Me.Width / 3
            End With
        Catch ex As Exception
        End Try


    End Sub


#End Region


End Class
