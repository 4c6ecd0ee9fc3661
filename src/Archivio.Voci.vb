' Builds the editing area of the Archivio form for the component tree and keeps the archive tables
' in the shape that area expects. A click on a tree node saves pending data and drops old
' bindings. It then hides every editing panel and picks one by the node's Tag and, for title
' nodes, by the record's button type, binding its controls to CompoDesBS or TabBottoniBS on the
' clicked record. The lookup helpers fill combo boxes from OleDb queries and return the
' description matching a stored ID, which the caller writes into the combo text. Two maintenance
' routines update the database: one puts B_isdi into bottone6 of Modelli, the other gives each
' Schede record a "Fine Vita" row in Tab_Bottoni.
Imports System.Data.OleDb

Partial Public Class Archivio
    Inherits Form

    ''' <summary>
    ''' Every case below adds new DataBindings to the same fixed set of controls on each click, and
    ''' WinForms rejects a second binding on a property that is already bound, so the two calls
    ''' before the layout work must stay ahead of any Add. NodeBotClick keeps the clicked node for
    ''' the rest of the form.
    ''' </summary>
    Private Sub TVCompo_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles TVCompoA.NodeMouseClick
        AggiornaDataBase()
        NodeBotClick = e.Node
        DissociaBindigs()
        ' Panel2 is emptied and all seven TLPBot panels are hidden, so only the layout the
        ' matching case adds back is shown; a tag or button type with no case leaves the area
        ' empty.
        SplitContCompo.Panel2.Controls.Clear()
        TLPBot1.Visible = False
        TLPBot2.Visible = False
        TLPBot3.Visible = False
        TLPBot4.Visible = False
        TLPBot5.Visible = False
        TLPBot6.Visible = False
        TLPBot7.Visible = False
        ' CTitoli nodes keep the containers' current visibility because each of their button cases
        ' sets Panel2 and SplitContBottoni visible again; every other tag hides them here.
        If Not e.Node.Tag = "CTitoli" Then
            SplitContCompo.Panel2.Visible = False
            SplitContBottoni.Visible = False
        End If

        ' Componente and Scheda open their own editors on GbNodeArc. The two Bottoni tags are
        ' group nodes that only set the label and toolbar. The two Titoli tags are single records
        ' that get a bound editing panel.
        Select Case e.Node.Tag
            Case "Componente"
                ModificaCompo(GbNodeArc)
                TSLCar.Visible = False
            Case "Scheda"
                ModificaSchede(GbNodeArc)
            Case "CBottoni"
                LabelCompoNome.Text = e.Node.Text.ToString
                TSPCompoAdd.Enabled = True
                TSPCompoDel.Enabled = False
            Case "SBottoni"
                LabelCompoNome.Text = e.Node.Text.ToString
                ' A B_isdi group gets neither add nor delete, matching the title case at the end,
                ' so its "Fine Vita" entry is managed only by AggiungiFineVita.
                If e.Node.Name <> "B_isdi" Then
                    TSPCompoAdd.Enabled = True
                    TSPCompoDel.Enabled = False
                Else
                    TSPCompoAdd.Enabled = False
                    TSPCompoDel.Enabled = False
                End If
            Case "CTitoli"
                With CompoDesBS
                    ' The node Name carries the record key. For example, Name "42" gives Val 42
                    ' and the filter "PrimaryKey = '42'", while a non-numeric name gives 0. The
                    ' same filter is set on the BindingSource, so the bound controls sit on the
                    ' record read through DefaultView.
                    .Filter = "PrimaryKey = '" & Val(e.Node.Name) & "'"
                    CompoDesTable.DefaultView.RowFilter = .Filter
                    ' The first row of the filtered view is the clicked record; if no row matches,
                    ' Item(0) throws and the handler stops here.
                    Dim rowCr As DataRowView = CompoDesTable.DefaultView.Item(0)
                    Dim MyClassreq As Integer = rowCr.Item("classe_req")
                    ' The record's bottone value picks the layout: bot2 shows one panel, while
                    ' bot3 and bot4 use SplitContBottoni with a second panel loaded but collapsed.
                    ' Any other value shows nothing but still enables delete below.
                    Select Case rowCr.Item("bottone")
                        Case "bot2"
                            TBBot1Nome.DataBindings.Add("Text", CompoDesBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                            RTBBot1Des.DataBindings.Add("Text", CompoDesBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                            With SplitContCompo
                                .Panel2.Controls.Add(TLPBot1)
                                .Panel2Collapsed = False
                                .Panel2.Visible = True
                                .Visible = True
                                .Dock = DockStyle.Fill
                                ' The tree side gets a third of the form width, for example 300
                                ' pixels when the form is 900 wide; the Double result is converted
                                ' back to Integer on assignment.
                                .SplitterDistance = Me.Width / 3
                            End With
                            With TLPBot1
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            BTNRight1.Visible = False   'nascondo il pulsante inserisci requisito
                            LabelCompoNome.Text = e.Node.Parent.Text.ToString
                            ' The labels copy the bound title once, at the moment of the click;
                            ' they have no binding, so later edits in the text box do not reach
                            ' them.
                            LabelBot1Nome.Text = TBBot1Nome.Text
                            LabelBot2Nome.Text = TBBot1Nome.Text
                        Case "bot3"
                            TBBot1Nome.DataBindings.Add("Text", CompoDesBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                            RTBBot1Des.DataBindings.Add("Text", CompoDesBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                            With SplitContCompo
                                .Panel2.Controls.Add(SplitContBottoni)
                                .Panel2Collapsed = False
                                .Panel2.Visible = True
                                .Visible = True
                                .Dock = DockStyle.Fill
                                .SplitterDistance = Me.Width / 3
                            End With
                            With SplitContBottoni
                                .Panel1.Controls.Add(TLPBot1)
                                .Panel2.Controls.Add(TLPBot2)
                                .Dock = DockStyle.Fill
                                ' TLPBot2 is placed in Panel2 but that panel starts collapsed, so
                                ' only the first panel shows until something expands it.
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
                            BTNRight1.Visible = False   'nascondo il pulsante inserisci requisito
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
                                .SplitterDistance = Me.Width / 3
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
                            ' The combo is refilled with all requirement classes, and its text is
                            ' set to the description whose ID_Req equals classe_req, or to an
                            ' empty string when none matches.
                            ComboBox3ClReq.Text = Riembi_ComboBox_Requisiti(MyClassreq)
                    End Select
                End With
                TSPCompoAdd.Enabled = False
                TSPCompoDel.Enabled = True
            Case "STitoli"
                With TabBottoniBS
                    ' Same pattern as CTitoli but keyed on IDTabBot. TabRow stays set after the
                    ' Select, because the toolbar choice at the end reads it again.
                    .Filter = "IDTabBot = '" & Val(e.Node.Name) & "'"
                    TabBottoniTable.DefaultView.RowFilter = .Filter
                    TabRow = TabBottoniTable.DefaultView.Item(0)
                    Select Case TabRow.Item("IDBottoni")
                        Case "B_anom"
                            TBBot1Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                            RTBBot1Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                            With SplitContCompo
                                .Panel2.Controls.Add(TLPBot1)
                                .Panel2Collapsed = False
                                .Panel2.Visible = True
                                .Visible = True
                                .Dock = DockStyle.Fill
                                .SplitterDistance = Me.Width / 3
                            End With
                            With TLPBot1
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            BTNRight1.Visible = False   'nascondo il pulsante inserisci requisito
                            LabelCompoNome.Text = e.Node.Parent.Text.ToString
                            LabelBot1Nome.Text = TBBot1Nome.Text
                        Case "B_cont"
                            Dim MyDitta As Integer = 0
                            Dim MyProcedura As Integer = 0
                            ' Comparing a String to Nothing with <> treats Nothing as an empty
                            ' string, so a null field (DBNull gives "") keeps the default 0. A
                            ' stored 7 gives "7", which is converted to 7 on assignment; a
                            ' non-numeric text would throw.
                            If TabRow.Item("Ditta").ToString <> Nothing Then
                                MyDitta = TabRow.Item("Ditta").ToString
                            End If
                            If TabRow.Item("Procedura").ToString <> Nothing Then
                                MyProcedura = TabRow.Item("Procedura").ToString
                            End If
                            ' B_cont and B_inma share TLPBot5, so each case sets these controls
                            ' and texts itself; otherwise a previous click on the other type would
                            ' leave them in the wrong state.
                            LabelBot5Pro.Visible = True
                            ComboBox5Pro.Visible = True
                            BTN5An.Visible = True
                            BTNRight5.Visible = True
                            CheckBBot5Utente.Text = "Controllo eseguibile dall'utente"
                            LabelBot5Costo.Text = "Costo Totale"
                            ' The combo is filled and set to its first entry before its Text is
                            ' bound; in the other order, the SelectedIndex change would push
                            ' "Giorni" into the record through the OnPropertyChanged binding.
                            AddItemsCMB_Cadenza(ComboBox5Cad)
                            TBBot5Nome.DataBindings.Add("Text", TabBottoniBS, "titolo", True, DataSourceUpdateMode.OnPropertyChanged)
                            RTBBot5Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                            NumericUpDown5Dur.DataBindings.Add("Text", TabBottoniBS, "Durata", True, DataSourceUpdateMode.OnPropertyChanged)
                            NumericUpDown5Per.DataBindings.Add("Text", TabBottoniBS, "Periodicita", True, DataSourceUpdateMode.OnPropertyChanged)
                            CheckBBot5Utente.DataBindings.Add("Checked", TabBottoniBS, "Utente", True, DataSourceUpdateMode.OnPropertyChanged)
                            TBBot5Euro.DataBindings.Add("Text", TabBottoniBS, "Costo", True, DataSourceUpdateMode.OnPropertyChanged)
                            ComboBox5Cad.DataBindings.Add("Text", TabBottoniBS, "Cadenza", True, DataSourceUpdateMode.OnPropertyChanged)
                            TBBot5Sca.DataBindings.Add("Text", TabBottoniBS, "Scadenza", True, DataSourceUpdateMode.OnPropertyChanged)
                            ' These two cadences have no interval, so the duration is cleared and
                            ' locked; the check reads the value the binding has just loaded.
                            If ComboBox5Cad.Text = "A guasto" Or ComboBox5Cad.Text = "Quando occorre" Then
                                NumericUpDown5Dur.Text = Nothing
                                NumericUpDown5Dur.Enabled = False
                            Else
                                NumericUpDown5Dur.Enabled = True
                            End If
                            With SplitContCompo
                                .Panel2.Controls.Add(SplitContBottoni)
                                .Panel2Collapsed = False
                                .Panel2.Visible = True
                                .Visible = True
                                .Dock = DockStyle.Fill
                                .SplitterDistance = Me.Width / 3
                            End With
                            With SplitContBottoni
                                .Panel1.Controls.Add(TLPBot5)
                                .Panel2.Controls.Add(TLPBot6)
                                .Dock = DockStyle.Fill
                                .Panel2Collapsed = True
                                .Panel1Collapsed = False
                                .Visible = True
                                ' Only this case also sets the inner splitter, giving the first of
                                ' the two button panels a third of the form width.
                                .SplitterDistance = Me.Width / 3
                            End With
                            With TLPBot5
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            With TLPBot6
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            ' AddItemsCMB fills the firm list and returns the description matching
                            ' the stored Ditta, for example an empty string when Ditta is 0 and no
                            ' firm has ID 0.
                            ComboBox5Ditta.Text = AddItemsCMB("select * from Tab_Ditte order by Descrizione", ComboBox5Ditta, MyDitta)
                            ' After the fill, which shows the stored Ditta: an entry the user does
                            ' himself shows none.
                            If CheckBBot5Utente.CheckState = CheckState.Checked Then
                                ComboBox5Ditta.Text = ""
                            End If
                            ' The procedure list is filled the same way from Tab_Controllo, using
                            ' the Procedura ID read above.
                            ComboBox5Pro.Text = AddItemsCMB("select * from Tab_Controllo order by Descrizione", ComboBox5Pro, MyProcedura)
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
                                .SplitterDistance = Me.Width / 3
                            End With
                            With TLPBot1
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            BTNRight1.Visible = False   'nascondo il pulsante inserisci requisito
                            LabelCompoNome.Text = e.Node.Parent.Text.ToString
                            LabelBot1Nome.Text = TBBot1Nome.Text
                        Case "B_inma"

                            'prepariamo le query per impostare i giusti binding tra il tablelayout e la tabella Tab_Bottoni
                            Dim MyDitta As Integer = 0
                            If TabRow.Item("Ditta").ToString <> Nothing Then
                                MyDitta = TabRow.Item("Ditta").ToString
                            End If
                            ' Maintenance entries have no procedure, so its label, combo and the
                            ' two buttons tied to it are hidden.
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
                                ' Unlike B_cont, TLPBot5 goes straight into Panel2 with no second
                                ' panel.
                                .Panel2.Controls.Add(TLPBot5)
                                .Panel2Collapsed = False
                                .Panel2.Visible = True
                                .Visible = True
                                .Dock = DockStyle.Fill
                                .SplitterDistance = Me.Width / 3
                            End With
                            With TLPBot5
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            ComboBox5Ditta.Text = AddItemsCMB("select * from Tab_Ditte order by Descrizione", ComboBox5Ditta, MyDitta)
                            ' After the fill, which shows the stored Ditta: an entry the user does
                            ' himself shows none.
                            If CheckBBot5Utente.CheckState = CheckState.Checked Then
                                ComboBox5Ditta.Text = ""
                            End If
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
                                .SplitterDistance = Me.Width / 3
                            End With
                            With TLPBot1
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            BTNRight1.Visible = False   'nascondo il pulsante inserisci requisito
                            LabelCompoNome.Text = e.Node.Parent.Text.ToString
                            LabelBot1Nome.Text = TBBot1Nome.Text
                        Case "B_isdi"
                            RTBBot7Des.DataBindings.Add("Text", TabBottoniBS, "Descrizione", True, DataSourceUpdateMode.OnPropertyChanged)
                            ' The CER text box is bound to the Periodicita column.
                            TBBot7CER.DataBindings.Add("Text", TabBottoniBS, "Periodicita", True, DataSourceUpdateMode.OnPropertyChanged)
                            With SplitContCompo
                                .Panel2.Controls.Add(TLPBot7)
                                .Panel2Collapsed = False
                                .Panel2.Visible = True
                                .Visible = True
                                .Dock = DockStyle.Fill
                                .SplitterDistance = Me.Width / 3
                            End With
                            AddItemsCMBVita()
                            If TabRow.Item("Procedura").ToString <> Nothing Then
                                ' Procedura holds a list position here, not a record ID: 0 selects
                                ' the first entry that AddItemsCMBVita put in the list, and the
                                ' value must be lower than the item count or the assignment
                                ' throws.
                                ComboBox7Vita.SelectedIndex = TabRow.Item("Procedura")
                            End If
                            With TLPBot7
                                .Visible = True
                                .Dock = DockStyle.Fill
                            End With
                            LabelCompoNome.Text = e.Node.Parent.Text.ToString
                    End Select
                End With
                ' The B_isdi title can be neither added nor deleted; every other title, including
                ' types with no case above, enables only delete.
                If Not TabRow.Item("IDBottoni") = "B_isdi" Then
                    TSPCompoAdd.Enabled = False
                    TSPCompoDel.Enabled = True
                Else
                    TSPCompoAdd.Enabled = False
                    TSPCompoDel.Enabled = False
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Loads the whole Modelli table through an adapter whose command builder generates the write
    ''' commands, so the row edits below are saved by Update. Only the first row decides: if its
    ''' bottone6 holds the text "Null", every row's bottone6 becomes "B_isdi". An empty table throws
    ''' at Rows.Item(0), outside the Try.
    ''' </summary>
    Private Sub VerificaModelli()
        Dim mySchede As String = "select * from Modelli"
        Dim mySD As New OleDbDataAdapter(mySchede, ModuleMaint.aconn)
        Dim myCB As New OleDbCommandBuilder(mySD)
        Dim myTable As New DataTable
        Dim myBS As New BindingSource

        'carico la tabella con il dataadapter
        mySD.Fill(myTable)
        myBS.DataSource = myTable

        If myTable.Rows.Item(0)("bottone6") = "Null" Then
            For Each r As Object In myTable.Rows
                r("bottone6") = "B_isdi"
            Next
        End If

        ' Any error from validating or saving is caught and dropped, so the caller never learns
        ' whether the update reached the database.
        Try
            Me.Validate()
            myBS.EndEdit()
            mySD.Update(myTable)
            mySD.Dispose()
            myCB.Dispose()
            myTable.Dispose()
            myBS.Dispose()
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' For every Schede record, a second query on the same connection checks Tab_Bottoni for a
    ''' B_isdi row. When none exists, the procedure loads that scheda's rows, adds one, and saves it
    ''' through a command-builder adapter. Running it again adds nothing for schede that already
    ''' have the row.
    ''' </summary>
    Private Sub AggiungiFineVita()
        Dim mySchede As String = "select * from Schede"
        Dim myCMD As New OleDbCommand
        Dim myDR As OleDbDataReader
        Dim DRVerifica As OleDbDataReader

        myCMD.Connection = ModuleMaint.aconn
        myCMD.CommandText = mySchede
        myDR = myCMD.ExecuteReader

        While myDR.Read
            'verifico che per ogni scheda ci sia il B_isdi
            Dim mySqlVer As String = "select * from Tab_Bottoni where IDSchede = " & CInt(myDR.Item("IDSchede")) & " And IDBottoni = 'B_isdi'"
            ' For example, IDSchede 5 gives "select * from Tab_Bottoni where IDSchede = 5 And
            ' IDBottoni = 'B_isdi'"; CInt keeps the value numeric in the SQL text.
            Dim myVerCMD As New OleDbCommand
            myVerCMD.Connection = ModuleMaint.aconn
            myVerCMD.CommandText = mySqlVer
            DRVerifica = myVerCMD.ExecuteReader

            ' HasRows is enough here; the matching row itself is never read.
            If Not DRVerifica.HasRows Then
                'devo aggiungere B_isdi

                Dim mysql As String = "select * from Tab_Bottoni where IDSchede = " & CInt(myDR.Item("IDSchede"))
                Dim mySD As New OleDbDataAdapter(mysql, ModuleMaint.aconn)
                Dim myCB As New OleDbCommandBuilder(mySD)
                Dim myTable As New DataTable
                Dim myBS As New BindingSource
                Dim RowCr As DataRow

                'carico la tabella con il dataadapter
                mySD.Fill(myTable)
                myBS.DataSource = myTable
                'inserisco una riga nella tabella
                RowCr = myTable.Rows.Add()
                'modifico il nome del bottone
                RowCr("IDBottoni") = "B_isdi"
                RowCr("IDSchede") = myDR.Item("IDSchede")
                RowCr("titolo") = "Fine Vita"
                ' The zeros give the new row values the click handler can use: Procedura 0 selects
                ' the first end-of-life entry in ComboBox7Vita, and Periodicita 0 fills the CER
                ' box.
                RowCr("Ditta") = 0
                RowCr("Procedura") = 0
                RowCr("Periodicita") = 0
                RowCr("Durata") = 0
                'aggiorno il database con il valore inserito
                mySD.Update(myTable)
                ' The first Update inserts the new row; the table is then reloaded and saved once
                ' more inside the Try, where any error is dropped.
                mySD.Fill(myTable)
                Try
                    Me.Validate()
                    myBS.EndEdit()
                    mySD.Update(myTable)
                    mySD.Dispose()
                    myCB.Dispose()
                    myTable.Dispose()
                    myBS.Dispose()
                Catch ex As Exception
                End Try
            End If
            ' The check reader is closed on every pass, before the outer reader moves to the next
            ' scheda.
            DRVerifica.Close()
        End While
        myDR.Close()

    End Sub

    ''' <summary>
    ''' Fills ComboBox3ClReq with every requirement class, keyed by ID_Req and showing descrizione,
    ''' and returns the description of myClassReq or "" when no class has that ID. A repeated ID_Req
    ''' makes Dictionary.Add throw.
    ''' </summary>
    Private Function Riembi_ComboBox_Requisiti(ByVal myClassReq As Integer) As String

        Dim mysql As String = "Select * from Tab_CL_Requisiti Order by descrizione"
        Dim myCMD As New OleDbCommand(mysql, ModuleMaint.aconn)
        Dim myDR As IDataReader
        Dim MySelected As String = ""
        Dim myCBitem As New Dictionary(Of String, String)
        Dim myRecords As Integer = 0

        myDR = myCMD.ExecuteReader

        While myDR.Read
            myRecords += 1
            myCBitem.Add(myDR("ID_Req").ToString, myDR("descrizione").ToString)
            ' The comparison is late bound, with the field value as Object against the Integer
            ' argument; when IDs repeat in a way Add still accepts, the last matching row wins.
            If myDR("ID_Req") = myClassReq Then
                MySelected = myDR("descrizione").ToString
            End If
        End While
        With Me.ComboBox3ClReq
            ' Dictionary entries enumerate as KeyValuePair items, which is why the display and
            ' value members are "Value" and "Key".
            .DataSource = New BindingSource(myCBitem, Nothing)
            .DisplayMember = "Value"
            .ValueMember = "Key"
        End With
        myDR.Close()
        Return MySelected
    End Function
    ''' <summary>
    ''' Runs sqlAdd, which must return columns named ID and descrizione, and fills MyCombo with
    ''' them. It returns the description whose ID equals MyID, for example "" when MyID is 0 and no
    ''' row has ID 0. The caller assigns the result to the combo's Text to select that entry.
    ''' </summary>
    Private Function AddItemsCMB(ByVal sqlAdd As String, ByVal MyCombo As ComboBox, ByVal MyID As Integer) As String

        Dim myCMD As New OleDbCommand(sqlAdd, ModuleMaint.aconn)
        Dim myDR As IDataReader
        Dim MySelected As String = ""
        Dim myCBitem As New Dictionary(Of String, String)

        myDR = myCMD.ExecuteReader

        'my code get datas index/key
        While myDR.Read
            myCBitem.Add(myDR("ID").ToString, myDR("descrizione").ToString)
            ' The field is compared late bound to the Integer MyID; an ID repeated in the query
            ' throws at Add before it gets here.
            If myDR("ID") = MyID Then
                MySelected = myDR("descrizione").ToString
            End If
        End While

        ' The list is given through DataSource: Mono's BindingSource(list, member) fails on an
        ' empty dictionary (a lookup table with no rows).
        With MyCombo
            .DataSource = New BindingSource With {.DataSource = myCBitem}
            .DisplayMember = "Value"
            .ValueMember = "Key"
        End With
        myDR.Close()
        Return MySelected
    End Function
    ''' <summary>
    ''' The six cadence texts must stay spelled exactly as they are, because the click handler
    ''' compares ComboBox5Cad.Text with "A guasto" and "Quando occorre" to lock the duration.
    ''' </summary>
    Private Sub AddItemsCMB_Cadenza(ByVal MyComboC As ComboBox) 'riempio la combobox con la periodicità

        With MyComboC.Items
            .Clear()
            .Add("Giorni")
            .Add("Settimane")
            .Add("Mesi")
            .Add("Anni")
            .Add("A guasto")
            .Add("Quando occorre")
        End With
        ' Starting on "Giorni" gives the combo a defined text before the caller binds it to the
        ' stored Cadenza.
        MyComboC.SelectedIndex = 0
    End Sub

End Class
