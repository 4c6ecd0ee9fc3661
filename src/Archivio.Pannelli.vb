' Handles the archive form's events: it switches the button panels, mirrors edited names into
' labels and tree nodes, and writes combo and list choices back to the database. Most handlers key
' their work on Val(NodeBotClick.Name), the numeric id of the clicked button node, so that node
' must be set before these panels are used. The two Riempi routines share one pattern. For each
' candidate record they look up a link row: linked records go into a ListView keyed by their id,
' and unlinked ones go into a Dictionary bound to a ComboBox for picking. The add and delete
' handlers change links through helpers and then call the matching Riempi routine to rebuild both
' controls.
Imports System.Data.OleDb

Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

#Region "Private Components"

#End Region

#Region " ComboBox Data Management"

    ''' <summary>
    ''' The integer literal keys are converted to the strings "0" to "3". With ValueMember "Key",
    ''' SelectedValue is therefore a string, for example "2", which ComboBox7Vita_LostFocus converts
    ''' back to the Integer 2.
    ''' </summary>
    Private Sub AddItemsCMBVita()
        Dim CMBItem = New Dictionary(Of String, String) From {{0, "<non definito>"}, {1, "Riciclabile"}, {2, "Parzialmente Riciclabile"}, {3, "Non Riciclabile"}}
        With ComboBox7Vita
            ' Binding a Dictionary through a BindingSource exposes its KeyValuePair entries, which
            ' is why DisplayMember and ValueMember name "Value" and "Key".
            .DataSource = New BindingSource(CMBItem, Nothing)
            .DisplayMember = "Value"
            .ValueMember = "Key"
        End With
    End Sub

#End Region

#Region " TreeBottoni Management"

    Private Sub TSPOperaEsci_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles TSPOperaEsci.Click

        ' The detail panel is emptied and hidden before the save, so the form returns to its
        ' collapsed layout whether or not AggiornaDataBase succeeds.
        With SplitContOpera
            .Panel2.Controls.Clear()
            .Panel2Collapsed = True
        End With
        AggiornaDataBase()

    End Sub

    ''' <summary>
    ''' The Right buttons show panel 2 and hide panel 1, and the Left buttons reverse this. Only one
    ''' of the two panels is visible at a time.
    ''' </summary>
    Private Sub BTNRight1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNRight1.Click

        With SplitContBottoni
            .Panel1Collapsed = True
            .Panel2Collapsed = False
        End With

    End Sub

    Private Sub BTNLeft2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNLeft2.Click

        With SplitContBottoni
            .Panel1Collapsed = False
            .Panel2Collapsed = True
        End With

    End Sub

    Private Sub BTNRight3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNRight3.Click

        With SplitContBottoni
            .Panel1Collapsed = True
            .Panel2Collapsed = False
        End With

    End Sub

    Private Sub BTNLeft4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNLeft4.Click

        With SplitContBottoni
            .Panel1Collapsed = False
            .Panel2Collapsed = True
        End With

    End Sub

    Private Sub BTNRight5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNRight5.Click

        With SplitContBottoni
            .Panel1Collapsed = True
            .Panel2Collapsed = False
            ' Unlike the other Right buttons, this one refreshes both lists, so panel 2 opens with
            ' the current links for NodeBotClick.
            RiempiComboBox6AN()
            RiempiComboBox6Req()
        End With

    End Sub

    Private Sub BTNLeft6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTNLeft6.Click
        With SplitContBottoni
            .Panel1Collapsed = False
            .Panel2Collapsed = True
        End With
    End Sub
#End Region

#Region "TBTextBox Management"

    Private Sub TBTitolo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBTitolo.LostFocus

        With TBTitolo
            GbNodeArc.Text = .Text
            ' The Tag picks which status label gets the prefixed title. For "Componenti", the root
            ' of TVCompoA is renamed as well. Any other tag updates only GbNodeArc.
            Select Case GbNodeArc.Tag
                Case "Opera"
                    TSLCar.Text = "CORPO D'OPERA: " & .Text
                Case "Subsistemi"
                    TSLCar.Text = "SUBSISTEMA: " & .Text
                Case "Componenti"
                    TSCompoLabel.Text = "COMPONENTE: " & .Text
                    TVCompoA.Nodes(0).Text = TBTitolo.Text
            End Select
        End With

    End Sub

    Private Sub TBTitoloS_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBTitoloS.LostFocus

        With TBTitoloS
            GbNodeArc.Text = .Text
            TSCompoLabel.Text = "SCHEDA: " & .Text
            TVCompoA.Nodes(0).Text = .Text
        End With

    End Sub

    Private Sub TBBot1Nome_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBBot1Nome.LostFocus

        ' Copying the text to the tree node and to both labels keeps every place that shows this
        ' button's name in step.
        With TBBot1Nome
            NodeBotClick.Text = .Text
            LabelBot1Nome.Text = .Text
            LabelBot2Nome.Text = .Text
        End With
    End Sub

    Private Sub TBBot3Nome_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBBot3Nome.LostFocus

        With TBBot3Nome
            NodeBotClick.Text = .Text
            LabelBot3Nome.Text = .Text
            LabelBot4Nome.Text = .Text
        End With
    End Sub

    Private Sub ComboBox3ClReq_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox3ClReq.SelectionChangeCommitted
        ' Val keeps only the leading digits of the node name, so "42" or "42x" selects PrimaryKey
        ' = 42, and an empty name selects 0. The change is made only to the in-memory
        ' CompoDesTable rows.
        Dim rs As DataRow() = CompoDesTable.Select("PrimaryKey = " & Val(NodeBotClick.Name.ToString()) & "")
        For Each row As DataRow In rs
            row("classe_req") = ComboBox3ClReq.SelectedValue
        Next
    End Sub

    Private Sub TBBot5Nome_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBBot5Nome.LostFocus

        With TBBot5Nome
            NodeBotClick.Text = .Text
            LabelBot5Nome.Text = .Text
            LabelBot6Nome.Text = .Text
        End With

    End Sub

    Private Sub ComboBox5Pro_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox5Pro.LostFocus
        ' The selection is read before the Try. Failures while writing TabRow or saving are
        ' swallowed, so the value can silently stay unsaved.
        Dim NewData As Integer = ComboBox5Pro.SelectedValue
        Try
            TabRow("Procedura") = NewData
            AggiornaDataBase()
        Catch myerror As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub ComboBox5Dittao_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox5Ditta.LostFocus
        Dim NewData As Integer = ComboBox5Ditta.SelectedValue
        Try
            TabRow("Ditta") = NewData
            AggiornaDataBase()
        Catch myerror As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub DateTimePicker5_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DateTimePicker5.TextChanged

        ' ToShortDateString formats with the current culture, so the text in TBBot5Sca follows the
        ' machine's date settings.
        TBBot5Sca.Text = DateTimePicker5.Value.ToShortDateString

    End Sub

    Private Sub ComboBox5Cad_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ComboBox5Cad.SelectedIndexChanged
        ' These two schedules have no fixed interval, so duration and period are forced to 0 and
        ' locked. Any other choice only re-enables the fields and keeps their last values.
        If ComboBox5Cad.Text = "A guasto" Or ComboBox5Cad.Text = "Quando occorre" Then
            NumericUpDown5Dur.Value = 0
            NumericUpDown5Dur.Enabled = False
            NumericUpDown5Per.Value = 0
            NumericUpDown5Per.Enabled = False
        Else
            NumericUpDown5Dur.Enabled = True
            NumericUpDown5Per.Enabled = True
        End If
    End Sub

    Private Sub BTN5An_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN5An.Click
        Dim dialogo As New frmControlli
        ' ShowDialog blocks until the dialog closes, so MyConn points at aconn only while the
        ' dialog is open and is set back to pconn afterwards.
        MyConn = aconn
        dialogo.ShowDialog()
        dialogo.WindowState = FormWindowState.Normal
        MyConn = pconn
    End Sub

    Private Sub BTN5Ditte_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN5Ditte.Click
        Dim dialogo As New frmDitte
        MyConn = aconn
        dialogo.ShowDialog()
        dialogo.WindowState = FormWindowState.Normal
        MyConn = pconn
    End Sub

#End Region

#Region "Bottone 6"


    ''' <summary>
    ''' Splits 'bot4' records of the current sheet into linked ones (listed with a print checkbox)
    ''' and unlinked ones (offered in ComboBox6Req). The sheet id comes from the name of GbNodeArc's
    ''' parent.
    ''' </summary>
    Private Sub RiempiComboBox6Req()
        Dim NodeIndex As Double = Val(NodeBotClick.Name)
        Dim SchedaIndex As Double = Val(ModuleMaint.GbNodeArc.Parent.Name)

        With ListView6Req
            .SuspendLayout()
            .LargeImageList = CurrentImmageList
            .SmallImageList = CurrentImmageList
            ' Clear removes the items and the columns, so the list is rebuilt from nothing on
            ' every call.
            .Clear()
            .View = View.List
            .CheckBoxes = True
            .Sorting = SortOrder.Ascending
            .ResumeLayout()

        End With

        Dim strCom1 As String
        strCom1 = "select * from Des_componenti where bottone = 'bot4' and IDComponente = '" & SchedaIndex _
                  & "' order by titolo"
        Dim cmd11 As OleDbCommand
        cmd11 = New OleDbCommand(strCom1, aconn)
        Dim dr11 As OleDbDataReader
        dr11 = cmd11.ExecuteReader()

        'Initiate  the dropdownlists with an empty Dictionary
        Dim CMBItem = New Dictionary(Of String, String)
        With dr11

            ' Check to see if the DataReader has any rows.
            If .HasRows = True Then

                ' Read advances the OleDbDataReader to the next record.
                While .Read()

                    ' populate the list        
                    Dim strCom2 As String = "select * from Tab_Con_RP where IDTabBot = " & NodeIndex & " and KeyID = " & dr11("PrimaryKey")
                    Dim cmd12 As OleDbCommand
                    Dim dr12 As OleDbDataReader

                    cmd12 = New OleDbCommand(strCom2, aconn)
                    dr12 = cmd12.ExecuteReader()
                    If dr12.HasRows Then
                        ListView6Req.SuspendLayout()
                        While dr12.Read
                            ' The item key is the PrimaryKey, which is later recovered through
                            ' Val(Item.Name) by the delete and check handlers. One item is added
                            ' for each matching link row.
                            Dim Entry As ListViewItem = ListView6Req.Items.Add(dr11("PrimaryKey"), dr11("Titolo").ToString, 9)
                            If dr12("fl_stampa") = True Then
                                Entry.Checked = True
                            End If
                        End While
                        ListView6Req.ResumeLayout()
                        dr12.Close()

                    Else

                        ' Dictionary.Add throws if the same PrimaryKey appears twice among the
                        ' unlinked records.
                        CMBItem.Add(dr11("PrimaryKey").ToString, dr11("Titolo").ToString)
                        dr12.Close()
                    End If
                End While
            End If
        End With

        ' A placeholder keeps the list non-empty, because setting SelectedIndex = 0 on an empty
        ' ComboBox would raise ArgumentOutOfRangeException.
        If CMBItem.Count = 0 Then
            CMBItem.Add("", "")
        End If

        With Me.ComboBox6Req
            .DataSource = New BindingSource(CMBItem, Nothing)
            .DisplayMember = "Value"
            .ValueMember = "Key"
            .SelectedIndex = 0
            ' Clearing Text after selecting index 0 leaves the box showing nothing, so no choice
            ' looks made until the user commits one.
            .Text = ""
        End With

        dr11.Close()

    End Sub

    ''' <summary>
    ''' Same split as RiempiComboBox6Req, using 'B_anom' buttons from Tab_Bottoni, keyed by IDTabBot
    ''' and linked through Tab_Con_AN. The sheet id here is GbNodeArc's own name, and the list has
    ''' no checkboxes.
    ''' </summary>
    Private Sub RiempiComboBox6AN()
        Dim NodeIndex As Double = Val(NodeBotClick.Name)
        Dim SchedaIndex As Double = Val(ModuleMaint.GbNodeArc.Name)

        With ListView6An
            .LargeImageList = CurrentImmageList
            .SmallImageList = CurrentImmageList
            .Clear()
            .View = View.List
            .Sorting = SortOrder.Ascending

        End With

        Dim strCom1 As String
        strCom1 = "select * from Tab_Bottoni where IDBottoni = 'B_anom' and IDSchede = " & SchedaIndex _
                  & " order by titolo"
        Dim cmd11 As OleDbCommand
        cmd11 = New OleDbCommand(strCom1, aconn)
        Dim dr11 As OleDbDataReader
        dr11 = cmd11.ExecuteReader()

        'Initiate  the dropdownlists with an empty Dictionary
        Dim CMBItem = New Dictionary(Of String, String)
        With dr11

            ' Check to see if the DataReader has any rows.
            If .HasRows = True Then

                ' Read advances the OleDbDataReader to the next record.
                While .Read()

                    ' populate the list        
                    Dim strCom2 As String = "select * from Tab_Con_AN where IDTabBot = " & NodeIndex & " and KeyID = " & dr11("IDTabBot")
                    Dim cmd12 As OleDbCommand
                    Dim dr12 As OleDbDataReader

                    cmd12 = New OleDbCommand(strCom2, aconn)
                    dr12 = cmd12.ExecuteReader()
                    If dr12.HasRows Then
                        While dr12.Read
                            Me.ListView6An.Items.Add(dr11("IDTabBot"), dr11("Titolo").ToString, 11)
                        End While
                        dr12.Close()
                    Else

                        CMBItem.Add(dr11("IDTabBot").ToString, dr11("Titolo").ToString)
                        dr12.Close()

                    End If

                End While

            End If
        End With

        If CMBItem.Count = 0 Then
            CMBItem.Add("", "")
        End If

        With Me.ComboBox6An
            .DataSource = New BindingSource(CMBItem, Nothing)
            .DisplayMember = "Value"
            .ValueMember = "Key"
            .SelectedIndex = 0
            .Text = ""
        End With

        dr11.Close()

    End Sub

    Private Sub ComboBox6Req_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox6Req.SelectionChangeCommitted

        Dim NodeIndex As Double = Val(NodeBotClick.Name)

        ' The item added here is short-lived. RiempiComboBox6Req clears and rebuilds the list
        ' right after, keyed by PrimaryKey.
        With Me.ComboBox6Req
            If .Items.Count <> 0 Then
                ListView6Req.Items.Add(NodeIndex.ToString, .SelectedItem.value, 11)
                ' CopyConn points at aconn only for the duration of the AddInTargetTabANRP call
                ' and is cleared afterwards.
                CopyConn = aconn
                AddInTargetTabANRP(NodeIndex, "Tab_Con_RP", Val(.SelectedValue), False)
                CopyConn = Nothing
            End If
        End With
        RiempiComboBox6Req()

    End Sub

    Private Sub ComboBox6An_SelectionChangeCommitted(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox6An.SelectionChangeCommitted

        Dim NodeIndex As Double = Val(NodeBotClick.Name)

        With Me.ComboBox6An
            If .Items.Count <> 0 Then
                ListView6An.Items.Add(NodeIndex.ToString, .SelectedItem.value, 11)
                CopyConn = aconn
                AddInTargetTabANRP(NodeIndex, "Tab_Con_AN", Val(.SelectedValue), False)
                CopyConn = Nothing
            End If
        End With
        RiempiComboBox6AN()

    End Sub


    Private Sub BTN6DelReq_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BTN6DelReq.Click

        Dim NodeIndex As Double = Val(NodeBotClick.Name)

        If ListView6Req.SelectedItems.Count <> 0 Then
            ' Only the first selected item is handled. Its Name holds the KeyID that the Riempi
            ' routine gave it.
            Dim ItemIndex As Integer = Val(ListView6Req.SelectedItems(0).Name)
            Dim strCom As String = "select * from Tab_Con_RP where IDTabBot = " & NodeIndex & " and KeyID = " & ItemIndex

            RemovedaTabCon_ANRP(strCom)

            ' Rebuilding refreshes both the list and the combo from the database after the
            ' removal.
            RiempiComboBox6Req()

        End If

    End Sub


    Private Sub BTN6DelAn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BTN6DelAn.Click

        Dim NodeIndex As Double = Val(NodeBotClick.Name)

        If ListView6An.SelectedItems.Count <> 0 Then
            Dim ItemIndex As Integer = Val(ListView6An.SelectedItems(0).Name)
            Dim strCom As String = "select * from Tab_Con_AN where IDTabBot = " & NodeIndex & " and KeyID = " & ItemIndex

            RemovedaTabCon_ANRP(strCom)

            RiempiComboBox6AN()

        End If
    End Sub


    ''' <summary>
    ''' On leaving the list, every item's check state is written to fl_stampa of its link row,
    ''' whether or not it changed.
    ''' </summary>
    Private Sub ListView6Req_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ListView6Req.LostFocus

        Dim strCom As String

        Dim opzione As Integer = ListView6Req.Items.Count
        Dim myFl As Boolean

        If opzione <> 0 Then
            Dim NodeIndex As Double = Val(NodeBotClick.Name)
            For i = 0 To (opzione - 1)
                Dim ItemIndex As Integer = Val(ListView6Req.Items(i).Name)
                myFl = ListView6Req.Items(i).Checked
                strCom = "select * from Tab_Con_RP where IDTabBot = " & NodeIndex & " and KeyID = " & ItemIndex

                ChangeChechReq(strCom, myFl)

            Next

        End If

    End Sub

    ''' <summary>
    ''' Loads the link rows matched by checksql, sets fl_stampa on each one, and saves them through
    ''' an adapter. Its UPDATE is generated by the OleDbCommandBuilder from the SELECT. Any error
    ''' during the save is swallowed.
    ''' </summary>
    Private Sub ChangeChechReq(ByVal checksql As String, ByVal myFl As Boolean)
        Dim da As New OleDb.OleDbDataAdapter(checksql, aconn)

        Dim cb As New System.Data.OleDb.OleDbCommandBuilder(da)

        Dim dt As New DataTable()
        Dim bs As New BindingSource()

        da.Fill(dt)
        bs.DataSource = dt

        ' When the query matches no rows, the loop does nothing and Update has nothing to send.
        For Each myrow As Object In dt.Rows
            myrow("fl_stampa") = myFl
        Next

        Try

            Me.Validate()
            bs.EndEdit()

            da.Update(dt)
            da.Dispose()
            cb.Dispose()
            dt.Dispose()
            bs.Dispose()

        Catch exc As Exception
            Exit Sub
        End Try

    End Sub


    Private Sub TBBot5Euro_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles TBBot5Euro.LostFocus
        Dim fEuro As Single
        Try
            ' A valid number is reformatted with grouping and two decimals; for example, 1234.5
            ' becomes "1,234.50" under a culture that uses a comma for grouping. Text that cannot
            ' be parsed is left as typed.
            fEuro = Convert.ToSingle(TBBot5Euro.Text)
            TBBot5Euro.Text = fEuro.ToString("##,##0.00")
        Catch
        End Try

    End Sub
#End Region

#Region "Bottone 7 - Catalogazione"

    Private Sub ComboBox7Vita_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles ComboBox7Vita.LostFocus
        ' SelectedValue is the string key from AddItemsCMBVita, such as "3", converted here to the
        ' Integer 3.
        Dim NewData As Integer = ComboBox7Vita.SelectedValue
        Try
            TabRow("Procedura") = NewData
            AggiornaDataBase()
        Catch myerror As Exception
            Exit Sub
        End Try
    End Sub

    Private Sub BTN7CER_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BTN7CER.Click
        Dim dialogo As New frmPDFLancia
        ' The PDF path is built by appending the template-relative file name to AppPath and is
        ' stored in NomefilePDF before the form is shown.
        NomefilePDF = AppPath & "template\CODICI_CER.pdf"
        dialogo.Show()
        dialogo.Hide()
    End Sub


#End Region
End Class
