' Builds the Indice form's navigation tree for one scheda and swaps the right-hand detail panels
' when a node is clicked. Riempi_TVCompo_Schede finds the scheda's model through SchedeTable and
' CompoTable. It reads up to twelve button IDs from Modelli, their captions from Bottoni and the
' scheda's title rows from Tab_Bottoni, and lays them out as root, button and title nodes. The Tag
' given to each node (Scheda, SBottoni, STitoli) is what TVCompo_NodeMouseClick switches on. The
' fill routine creates TabBottoniTable, TabBottoniBS and their adapter, and the click handler
' filters and data-binds them, so the tree must be filled before any STitoli node is clicked.
Imports System.Data.OleDb

Partial Public Class Indice
    Inherits System.Windows.Forms.Form

#Region " Riempimento degli oggetti "
    ''' <summary>
    ''' Rebuilds TVCompoI from scratch for the scheda My_IdSchede. Readers are executed directly on
    ''' MyConn, so it must already be open. MyBottoni has one row per button position 1 to 12:
    ''' column 0 is the button ID, 1 its NomeBottoni caption and 2 its TipoModello. Row 0 is never
    ''' read by the loops below.
    ''' </summary>
    Private Sub Riempi_TVCompo_Schede(ByVal My_IdSchede As Integer)

        Dim SQL As String
        Dim SqlBottoni As String
        Dim MyBottoni(12, 2), MyNomeCh, MyNomeMod As String
        Dim CMDBottoni As OleDbCommand
        Dim DataRDBottoni As IDataReader

        Dim MyIdModello As Integer

        Dim RecB, RecS, RecSp As Integer
        Dim id, IdVecchio, IdSerie As String

        ''Ricerco prima la tabella Modello che serve per riempire i campi successivi

        Dim CMDComp As OleDbCommand
        Dim DataRDComp As IDataReader
        Dim EpRec As Integer
        ' Every slot starts as the text "Null", the same sentinel the Modelli columns use, so
        ' later loops treat any unfilled position as absent.
        For RecB = 0 To 12
            For RecS = 0 To 2
                MyBottoni(RecB, RecS) = "Null"
            Next
        Next

        id = ""
        IdVecchio = ""
        '____________ RICERCO LE SUE CARATTERISTICHE SULLA TABELLA COMPONENTI E SULLA SCHEDA
        'TROVA A QUALE MODELLO APPARTIENE
        Dim row() As DataRow
        ' IDSchede is matched as quoted text. If several schede or components match, MyIdModello
        ' keeps the last IDModello seen. If none match, it stays 0 and Modelli is queried for
        ' PrimaryKey 0.
        row = SchedeTable.Select("IDSchede = '" & ((My_IdSchede)) & "'")
        For Each r In row
            Dim row0() As DataRow
            row0 = CompoTable.Select("IDComponente = " & (Val(r("IDComponente").ToString)) & "")
            For Each r0 In row0
                MyIdModello = Val(r0("IDModello").ToString)
            Next
        Next
        'ricercare i bottoni attivi nella prima riga della TabellaModelli
        SQL = "select * from Modelli where PrimaryKey =" & MyIdModello.ToString
        Dim NewCMD As New OleDbCommand(SQL, MyConn)
        Dim NewDataR As IDataReader = NewCMD.ExecuteReader

        EpRec = 0
        ' Reads bottone1 to bottone12 into column 0 of positions 1 to 12. The first column whose
        ' text is exactly "Null" ends the scan of the whole reader through GoTo SEXI, so later
        ' positions stay "Null" even if later columns hold IDs. A database NULL converts to an
        ' empty string, not "Null", and is stored as an ID.
        While NewDataR.Read
            MyNomeMod = NewDataR.Item("NomeModello")
            EpRec = 1
            While EpRec < 13
                If NewDataR.Item("bottone" & EpRec.ToString).ToString = "Null" Then GoTo SEXI
                MyBottoni(EpRec, 0) = NewDataR.Item("bottone" & EpRec.ToString).ToString
                EpRec = EpRec + 1
            End While
        End While
SEXI:
        ' The reader has to be closed here because the connection cannot run the Bottoni command
        ' while a reader is open on it.
        NewDataR.Close()
        'Cerco anche i Bottoni presenti in tabella per avere Nome_Bot Tipo_Modello
        CMDBottoni = New OleDbCommand
        CMDBottoni.Connection = MyConn

        ' Fills caption and model type for each used position with a parameterised lookup on
        ' Bottoni, reusing one command and clearing its parameters on each pass. If no Bottoni row
        ' matches, columns 1 and 2 keep "Null", and that text becomes the tree caption.
        EpRec = 1
        While EpRec < 13
            If MyBottoni(EpRec, 0) = "Null" Then GoTo SEXIB
            CMDBottoni.CommandText = "select * from Bottoni where IDBottoni = ?"
            CMDBottoni.Parameters.Clear()
            CMDBottoni.Parameters.AddWithValue("@IDBottoni", MyBottoni(EpRec, 0))
            DataRDBottoni = CMDBottoni.ExecuteReader
            With DataRDBottoni
                While .Read
                    If .FieldCount = 0 Then GoTo NeBo
                    MyBottoni(EpRec, 1) = .Item("NomeBottoni").ToString
                    MyBottoni(EpRec, 2) = .Item("TipoModello").ToString
NeBo:
                End While
            End With
            ' Closed on every pass so the next ExecuteReader on the same connection can run.
            DataRDBottoni.Close()
SEXIB:
            EpRec = EpRec + 1
        End While

        ''Carico i titoli di tutti i bottoni della scheda
        SqlBottoni = "select * from Tab_Bottoni where IDSchede = " & My_IdSchede & ""
        ' Loads every Tab_Bottoni row of the scheda into a fresh table. The command builder
        ' derives insert, update and delete commands from this select, so edits made through
        ' TabBottoniBS bindings can be written back with TabBottoniDA.Update.
        TabBottoniDA = New OleDbDataAdapter(SqlBottoni, MyConn)
        TabBottoniCB = New OleDbCommandBuilder(TabBottoniDA)
        TabBottoniTable = New DataTable
        TabBottoniDA.Fill(TabBottoniTable)
        TabBottoniBS = New BindingSource
        TabBottoniBS.DataSource = TabBottoniTable

        Dim NodeRoot As TreeNode
        With TVCompoI
            .ImageList = CurrentImmageList
            .Nodes.Clear()
            Dim N1 As TreeNode
            ' The root node is keyed by the scheda ID and captioned with GbNodePro's text. Image
            ' index 12 and Tag "Scheda" send clicks on it to ModificaSchede.
            N1 = TVCompoI.Nodes.Add(My_IdSchede.ToString, GbNodePro.Text.ToString, 12, 12)
            N1.Tag = "Scheda"

            NodeRoot = N1

        End With
        NodeRoot.Expand()
        ''_________________________________________QUI SUL NODO ROOT ADESSO DEVI INSERIRE I TITOLI PER CIASCUN BOTTONE
        RecB = 0
        For EpRec = 1 To 12
            If MyBottoni(EpRec, 0) = "Null" Then GoTo SEXIB2

            ' When fl_Verde is set, reaching B_isdi ends the loop, so B_isdi and every button
            ' listed after it are left out of the tree. When it is clear, B_isdi is shown like the
            ' others.
            If fl_Verde = True Then
                ''_____________________________________PER VISUALIZZARE LE PERIODICHE
                If MyBottoni(EpRec, 0) = "B_isdi" Then Exit For
            End If

            RecB = RecB + 1

            Dim N2 As TreeNode
            Dim nome As String = MyBottoni(EpRec, 0).ToString
            Dim testo As String = MyBottoni(EpRec, 1).ToString
            ' Keyed by the button ID so the click handler can read it back through Node.Name, as
            ' it does for B_isdi.
            N2 = NodeRoot.Nodes.Add(nome, testo.ToString, 10, 10)
            N2.Tag = "SBottoni"
            N2.Expand()

            With TabBottoniBS

                ' Narrows Tab_Bottoni to this button's rows. The child loop reads DefaultView, so
                ' the filter text is copied onto it as well. After the loop the filter is left on
                ' the last button shown.
                .Filter = "IDBottoni = '" & nome & "'"
                .Sort = "IDTabBot"
                TabBottoniTable.DefaultView.RowFilter = TabBottoniBS.Filter
            End With
            ''____________________________________AGGIUNGO I FIGLI

            If TabBottoniTable.DefaultView.Count = 0 Then GoTo FineAG
            Dim rowview As Object
            For Each rowview In TabBottoniTable.DefaultView
                Dim n3 As TreeNode
                ' Each title node is keyed by its IDTabBot so that an STitoli click can find the
                ' row again by filtering on that key.
                Dim idtit As String = CType(rowview("idtabbot"), String)
                n3 = N2.Nodes.Add(idtit, rowview("titolo").ToString, 11, 11)
                n3.Tag = "STitoli"

            Next

FineAG:
SEXIB2:
        Next EpRec

        With TVCompoI
            ' TreeView.Sort with no custom sorter orders every level by node text. Buttons and
            ' titles therefore end up alphabetical, not in model position or IDTabBot order.
            .Sort()
            .Nodes.Item(0).Expand()
        End With
        ''________________FINE RICERCO TUTTI TITOLI E RIEMPIMENTO DEL TREEVIEW
    End Sub
#End Region

#Region " EVENTI "

    ''' <summary>
    ''' Keeps the outer splitter at a third of the form width whenever the form is resized.
    ''' </summary>
    Private Sub Indice_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Try
            ' The division yields a Double that CType rounds: a width of 1000 gives 333.33, so the
            ' distance is 333. SplitterDistance throws when the value falls outside the allowed
            ' range, as can happen at very small sizes, and the empty Catch skips that resize.
            SplitContOpera.SplitterDistance = CType(Me.Width / 3, Integer)
        Catch EX As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Handles every node click. It stores the node in NodeBotClick, resets the right pane, then
    ''' shows and binds the panel that matches the node's Tag. Riempi_TVCompo_Schede does not create
    ''' the Componente, CBottoni and CTitoli tags.
    ''' </summary>
    Private Sub TVCompo_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TVCompoI.NodeMouseClick

        ' Runs before NodeBotClick and the bindings are replaced, so at that point they still
        ' refer to the previous selection.
        AggiornaDataBase()
        NodeBotClick = e.Node

        ' Must precede every DataBindings.Add below. Windows Forms throws an ArgumentException
        ' when a second binding targets the same control property, and the same properties are
        ' bound again on each click.
        DissociaBindigs()
        ' Detaches and hides all detail panels, so each case below re-adds only the ones it needs.
        SplitContCompo.Panel2.Controls.Clear()
        TLPBot1.Visible = False
        TLPBot2.Visible = False
        TLPBot3.Visible = False
        TLPBot4.Visible = False
        TLPBot5.Visible = False
        TLPBot6.Visible = False
        TLPBot7.Visible = False
        ' For any tag other than CTitoli, the right pane and SplitContBottoni are hidden. The
        ' STitoli cases make them visible again themselves.
        If Not e.Node.Tag = "CTitoli" Then
            SplitContCompo.Panel2.Visible = False
            SplitContBottoni.Visible = False
        End If
        Select Case e.Node.Tag
            Case "Componente"
                ModificaCompo(GbNodePro)
                TSLCar.Visible = False
                ' Collapses the first button under the root. This assumes the root has at least
                ' one child; otherwise Item(0) throws.
                TVCompoI.Nodes.Item(0).Nodes.Item(0).Collapse()
            Case "Scheda"
                ModificaSchede(GbNodePro)
                TVCompoI.Nodes.Item(0).Nodes.Item(0).Collapse()
            Case "CBottoni"
                LabelCompoNome.Text = e.Node.Text.ToString
                TSPCompoAdd.Enabled = True
                TSPCompoDel.Enabled = False
            Case "SBottoni"
                LabelCompoNome.Text = e.Node.Text.ToString
                ' B_isdi allows neither adding nor deleting. Every other button enables add only.
                If e.Node.Name = "B_isdi" Then
                    TSPCompoAdd.Enabled = False
                    TSPCompoDel.Enabled = False
                Else
                    TSPCompoAdd.Enabled = True
                    TSPCompoDel.Enabled = False
                End If

            Case "CTitoli"
                ''''__________________________________GESTIONE BOTTONI PRINCIPALI
                CompoDesBS.Filter = "PrimaryKey = '" & Val(e.Node.Name) & "'"
                CompoDesTable.DefaultView.RowFilter = CompoDesBS.Filter
                Dim row As DataRowView = CompoDesTable.DefaultView.Item(0)

                ''__________________________________GESTIONE BOTTONI
                Dim CLASSE_REQUISITO As Integer = CType(row("classe_req"), Integer)
                ' The bottone column picks the layout: bot2 uses a single description panel, while
                ' bot3 and bot4 use the two-pane SplitContBottoni. With any other value, no panel
                ' is added and the right pane stays hidden.
                Select Case row("bottone")
                    Case "bot2"
                        ''_________AGGIORNAMENTO CELLE INFORMATIVE A SEGUITO RISCONTRO STORICO MODIFICHE FUNZ REGISTRO MOD
                        TBBot1Nome.DataBindings.Add("Text", CompoDesBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot1Des.DataBindings.Add("Text", CompoDesBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)

                        '__GESTIONE DELLA VISUALIZZAZIONE___________-
                        With SplitContCompo
                            .Panel2.Controls.Add(TLPBot1)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With TLPBot1
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        BTNRight1.Visible = False

                        '_________________REDEFINIZIONI OGGETTI INFORMATIVI

                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        ' The labels take a one-time copy of the title. They are not bound, so
                        ' later edits in TBBot1Nome do not reach them.
                        LabelBot1Nome.Text = TBBot1Nome.Text
                        LabelBot2Nome.Text = TBBot1Nome.Text

                    Case "bot3"
                        TBBot1Nome.DataBindings.Add("Text", CompoDesBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot1Des.DataBindings.Add("Text", CompoDesBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot2Luogo.DataBindings.Add("Text", CompoDesBS, "luogo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot2Pro.DataBindings.Add("Text", CompoDesBS, "repertorio", True, DataSourceUpdateMode.OnPropertyChanged)

                        With SplitContCompo
                            .Panel2.Controls.Add(SplitContBottoni)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With SplitContBottoni
                            .Panel1.Controls.Add(TLPBot1)
                            .Panel2.Controls.Add(TLPBot2)
                            .Dock = DockStyle.Fill
                            ' Panel2 with TLPBot2 starts collapsed, so only TLPBot1 shows at
                            ' first. BTNRight1 is made visible only in this layout.
                            .Panel2Collapsed = True
                            .Panel1Collapsed = False
                            .Visible = True
                        End With

                        With TLPBot1
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With
                        With TLPBot2
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        BTNRight1.Visible = True
                        LabelBot1Nome.Text = TBBot1Nome.Text
                        LabelBot2Nome.Text = TBBot1Nome.Text

                    Case "bot4"
                        TBBot3Nome.DataBindings.Add("Text", CompoDesBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot3Des.DataBindings.Add("Text", CompoDesBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot4Prest.DataBindings.Add("Text", CompoDesBS, "prestazioni", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot4Liv.DataBindings.Add("Text", CompoDesBS, "livelli_minimi", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot4Norm.DataBindings.Add("Text", CompoDesBS, "normativa", True, DataSourceUpdateMode.OnPropertyChanged)
                        ' Checked e non CheckState: su Mono CheckState non si lega a un campo Sì/No.
                        CheckBBot3Man.DataBindings.Add("Checked", CompoDesBS, "mm", True, DataSourceUpdateMode.OnPropertyChanged)
                        With SplitContCompo
                            .Panel2.Controls.Add(SplitContBottoni)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With SplitContBottoni
                            .Panel1.Controls.Add(TLPBot3)
                            .Panel2.Controls.Add(TLPBot4)
                            .Dock = DockStyle.Fill
                            .Panel2Collapsed = True
                            .Panel1Collapsed = False
                            .Visible = True
                        End With

                        With TLPBot3
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With
                        With TLPBot4
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With
                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        LabelBot3Nome.Text = TBBot3Nome.Text
                        LabelBot4Nome.Text = TBBot3Nome.Text
                        ' Riempi_TVCompo_Schede is not involved here. Riembi_ComboBox_Requisiti
                        ' receives the classe_req number, and its return value becomes the combo's
                        ' text.
                        ComboBox3ClReq.Text = Riembi_ComboBox_Requisiti(CLASSE_REQUISITO)

                End Select

                ' Every CTitoli node enables delete but not add, whatever its bottone value.
                TSPCompoAdd.Enabled = False
                TSPCompoDel.Enabled = True

            Case "STitoli" '________________________________gestione bottone Singolo Titoli III livello
                ' Replaces the per-button filter left by Riempi_TVCompo_Schede with the single
                ' title keyed by the node name. TabRow is not a local, so the selected row stays
                ' available after this handler returns.
                TabBottoniBS.Filter = "IDTabBot = '" & Val(e.Node.Name) & "'"
                TabBottoniTable.DefaultView.RowFilter = TabBottoniBS.Filter

                ' Item(0) throws if the title row is no longer in TabBottoniTable.
                TabRow = TabBottoniTable.DefaultView.Item(0)
                ''''_____________________________________GESTIONE BOTTONI DIAGNOSTICI
                Select Case TabRow("IDBottoni")
                    Case "B_anom"
                        ''_________AGGIORNAMENTO CELLE INFORMATIVE A SEGUITO RISCONTRO STORICO MODIFICHE FUNZ REGISTRO MOD
                        TBBot1Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot1Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)

                        '__GESTIONE DELLA VISUALIZZAZIONE___________-
                        With SplitContCompo
                            .Panel2.Controls.Add(TLPBot1)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With TLPBot1
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        BTNRight1.Visible = False

                        '_________________REDEFINIZIONI OGGETTI INFORMATIVI

                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        LabelBot1Nome.Text = TBBot1Nome.Text

                    Case "B_cont"

                        Dim DITTA As Integer = 0
                        Dim PROCEDURA As Integer = 0

                        ' In VB, comparing a String with Nothing treats Nothing as an empty
                        ' string, so this only tests for non-empty text. A database NULL gives ""
                        ' and leaves DITTA at 0. Text such as "7" becomes 7, while non-numeric
                        ' text makes CType throw.
                        If TabRow("Ditta").ToString <> Nothing Then DITTA = CType(TabRow("Ditta").ToString, Integer)
                        If TabRow("Procedura").ToString <> Nothing Then PROCEDURA = CType(TabRow("Procedura").ToString, Integer)

                        ' These controls are shared with B_inma, which hides them, so each case
                        ' sets their visibility and captions explicitly.
                        LabelBot5Pro.Visible = True
                        ComboBox5Pro.Visible = True
                        BTN5An.Visible = True
                        BTNRight5.Visible = True
                        CheckBBot5Utente.Text = "Controllo eseguibile dall'utente"
                        LabelBot5Costo.Text = "Costo Totale"
                        AddItemsCMB_Cadenza(ComboBox5Cad)

                        TBBot5Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot5Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                        ' Durata and Periodicita are bound through the NumericUpDown Text
                        ' property, not Value.
                        NumericUpDown5Dur.DataBindings.Add("Text", TabBottoniBS, "Durata", True, DataSourceUpdateMode.OnPropertyChanged)
                        NumericUpDown5Per.DataBindings.Add("Text", TabBottoniBS, "Periodicita", True, DataSourceUpdateMode.OnPropertyChanged)
                        CheckBBot5Utente.DataBindings.Add("Checked", TabBottoniBS, "Utente", True, DataSourceUpdateMode.OnPropertyChanged)
                        TBBot5Euro.DataBindings.Add("Text", TabBottoniBS, "Costo", True, DataSourceUpdateMode.OnPropertyChanged)

                        ComboBox5Cad.DataBindings.Add("Text", TabBottoniBS, "Cadenza", True, DataSourceUpdateMode.OnPropertyChanged)
                        TBBot5Sca.DataBindings.Add("Text", TabBottoniBS, "Scadenza", True, DataSourceUpdateMode.OnPropertyChanged)

                        ' Runs after the binding, so the combo already shows the current row's
                        ' Cadenza. For A guasto and Quando occorre the duration is blanked and
                        ' locked. Any other text, including an empty one, enables it.
                        If ComboBox5Cad.Text = "A guasto" Or ComboBox5Cad.Text = "Quando occorre" Then
                            NumericUpDown5Dur.Text = Nothing
                            NumericUpDown5Dur.Enabled = False
                        Else
                            NumericUpDown5Dur.Enabled = True
                        End If

                        ''MODIFICA 2009
                        ''Ottimizzazzione funzione di riempimento combobox semplificata

                        With SplitContCompo
                            .Panel2.Controls.Add(SplitContBottoni)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With SplitContBottoni
                            ' TLPBot5 goes in Panel1 and TLPBot6 in Panel2, which starts
                            ' collapsed.
                            .Panel1.Controls.Add(TLPBot5)
                            .Panel2.Controls.Add(TLPBot6)
                            .Dock = DockStyle.Fill
                            .Panel2Collapsed = True
                            .Panel1Collapsed = False
                            .Visible = True
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With

                        With TLPBot5
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With
                        With TLPBot6
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        ' AddItemsCMB receives the query, the combo and the stored Ditta ID (0
                        ' when the field was empty), and its result sets the combo text. A checked
                        ' Utente flag then blanks the Ditta combo. The procedure combo is filled
                        ' the same way from Tab_Controllo.
                        ComboBox5Ditta.Text = AddItemsCMB("select * from Tab_Ditte order by Descrizione", ComboBox5Ditta, DITTA)
                        If CheckBBot5Utente.CheckState = CheckState.Checked Then ComboBox5Ditta.Text = ""
                        ComboBox5Pro.Text = AddItemsCMB("select * from Tab_Controllo order by Descrizione", ComboBox5Pro, PROCEDURA)

                        '_________________REDEFINIZIONI OGGETTI INFORMATIVI

                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        LabelBot5Nome.Text = TBBot5Nome.Text
                        LabelBot6Nome.Text = TBBot5Nome.Text

                    Case "B_diag"

                        TBBot1Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot1Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)


                        With SplitContCompo
                            .Panel2.Controls.Add(TLPBot1)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With TLPBot1
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        BTNRight1.Visible = False
                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        LabelBot1Nome.Text = TBBot1Nome.Text

                    Case "B_inma"

                        Dim DITTA As Integer = 0

                        If TabRow("Ditta").ToString <> Nothing Then DITTA = CType(TabRow("Ditta").ToString, Integer)

                        ' Uses the same editing controls as B_cont, but with the procedure
                        ' controls hidden and Procedura ignored. TLPBot5 goes straight into the
                        ' right pane without SplitContBottoni, so TLPBot6 is not shown.
                        LabelBot5Pro.Visible = False
                        ComboBox5Pro.Visible = False
                        BTN5An.Visible = False
                        BTNRight5.Visible = False
                        CheckBBot5Utente.Text = "Intervento eseguibile dall'utente"
                        LabelBot5Costo.Text = "Costo Totale"
                        AddItemsCMB_Cadenza(ComboBox5Cad)

                        TBBot5Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot5Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                        NumericUpDown5Dur.DataBindings.Add("Text", TabBottoniBS, "Durata", True, DataSourceUpdateMode.OnPropertyChanged)
                        NumericUpDown5Per.DataBindings.Add("Text", TabBottoniBS, "Periodicita", True, DataSourceUpdateMode.OnPropertyChanged)
                        CheckBBot5Utente.DataBindings.Add("Checked", TabBottoniBS, "Utente", True, DataSourceUpdateMode.OnPropertyChanged)
                        TBBot5Euro.DataBindings.Add("Text", TabBottoniBS, "Costo", True, DataSourceUpdateMode.OnPropertyChanged)
                        ComboBox5Cad.DataBindings.Add("Text", TabBottoniBS, "Cadenza", True, DataSourceUpdateMode.OnPropertyChanged)
                        TBBot5Sca.DataBindings.Add("Text", TabBottoniBS, "Scadenza", True, DataSourceUpdateMode.OnPropertyChanged)

                        If ComboBox5Cad.Text = "A guasto" Or ComboBox5Cad.Text = "Quando occorre" Then
                            NumericUpDown5Dur.Text = Nothing
                            NumericUpDown5Dur.Enabled = False
                        Else
                            NumericUpDown5Dur.Enabled = True
                        End If


                        With SplitContCompo
                            .Panel2.Controls.Add(TLPBot5)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With TLPBot5
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        ComboBox5Ditta.Text = AddItemsCMB("select * from Tab_Ditte order by Descrizione", ComboBox5Ditta, DITTA)
                        If CheckBBot5Utente.CheckState = CheckState.Checked Then ComboBox5Ditta.Text = ""

                        '_________________REDEFINIZIONI OGGETTI INFORMATIVI
                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        LabelBot5Nome.Text = TBBot5Nome.Text
                        LabelBot6Nome.Text = TBBot5Nome.Text
                    Case "B_note"
                        TBBot1Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                        RTBBot1Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)

                        With SplitContCompo
                            .Panel2.Controls.Add(TLPBot1)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        With TLPBot1
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With

                        BTNRight1.Visible = False


                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                        LabelBot1Nome.Text = TBBot1Nome.Text

                    Case "B_isdi" '_______________pulsante b_isdi 
                        ' B_isdi binds the Periodicita column to TBBot7CER and uses the Procedura
                        ' column as a list position.
                        RTBBot7Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                        TBBot7CER.DataBindings.Add("Text", TabBottoniBS, "Periodicita", True, DataSourceUpdateMode.OnPropertyChanged)

                        With SplitContCompo
                            .Panel2.Controls.Add(TLPBot7)
                            .Panel2Collapsed = False
                            .Panel2.Visible = True
                            .Visible = True
                            .Dock = DockStyle.Fill
                            .SplitterDistance = CType(Me.Width / 3, Integer)
                        End With
                        AddItemsCMBVita()
                        ' Procedura is used as SelectedIndex, a zero-based position in the list
                        ' that AddItemsCMBVita has just filled: 2 selects the third entry. A value
                        ' past the end of the list makes SelectedIndex throw. Unlike the test, the
                        ' conversion uses the field value itself rather than its text.
                        If TabRow("Procedura").ToString <> Nothing Then ComboBox7Vita.SelectedIndex = CType(TabRow("Procedura"), Integer)
                        With TLPBot7
                            .Visible = True
                            .Dock = DockStyle.Fill
                        End With
                        LabelCompoNome.Text = e.Node.Parent.Text.ToString
                End Select

                ' Titles under B_isdi can be neither added nor deleted. Every other title,
                ' including IDBottoni values not matched above, enables delete only.
                If Not TabRow("IDBottoni") = "B_isdi" Then
                    TSPCompoAdd.Enabled = False
                    TSPCompoDel.Enabled = True
                Else
                    TSPCompoAdd.Enabled = False
                    TSPCompoDel.Enabled = False
                End If

        End Select

    End Sub


#End Region

End Class
