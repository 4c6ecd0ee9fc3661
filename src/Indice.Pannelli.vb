' Code-behind for the panels of the Indice form. It fills combo boxes and list views from OLE DB
' lookup and link tables, switches the halves of SplitContBottoni, copies edited titles into
' labels and tree nodes, and writes combo choices into TabRow before calling AggiornaDataBase. The
' handlers share form state: MyConn for every query, NodeBotClick and GbNodePro for the current
' button and card (their Name is read with Val as a numeric ID), TabRow, CompoDesTable and
' CopyConn. After a lookup-editing dialog closes, MyConn is reset from pconn before the combo is
' refilled. CopyConn points at MyConn only while AddInTargetTabANRP runs.
Option Explicit On

Imports System.Data.OleDb
Imports System.Windows.Forms.TreeNode
Imports System.DateTime


Imports Microsoft.Win32
Imports Microsoft

Partial Public Class Indice
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Loads every Modelli row but tests only the first row's bottone6. If that value is the text
    ''' "Null", every row gets "B_isdi". For example, with three rows whose first bottone6 reads
    ''' "Null", all three are set. An empty table makes Rows(0) throw.
    ''' </summary>
    Private Sub VerificaModelli()
        Dim strsql As String = "select * from Modelli"
        Dim myDataA As New OleDbDataAdapter(strsql, MyConn)
        Dim cmdDat As New OleDbCommandBuilder(myDataA)
        Dim myTAB As New DataTable
        Dim myBind As New BindingSource

        ' Fill opens a closed connection for the read and leaves it in its earlier state.
        myDataA.Fill(myTAB)
        myBind.DataSource = myTAB

        If myTAB.Rows(0).Item("bottone6") = "Null" Then
            For Each rdummy In myTAB.Rows
                rdummy.Item("bottone6") = "B_isdi"
            Next
        End If
        Try
            Me.Validate()
            myBind.EndEdit()
            ' The command builder derives the UPDATE from "select * from Modelli", which needs the
            ' table to return a key column; only modified rows are sent.
            myDataA.Update(myTAB)
            myDataA.Dispose()
            cmdDat.Dispose()
            myTAB.Dispose()
            myBind.Dispose()
        Catch ex As Exception
        End Try

    End Sub


    ''' <summary>
    ''' Walks every Schede row and checks Tab_Bottoni for a 'B_isdi' button on that card. Where
    ''' there is none, it inserts one titled "Fine Vita" with Ditta, Procedura, Periodicita and
    ''' Durata set to 0. For example, card 7 without that button gains a row with IDSchede 7.
    ''' </summary>
    Private Sub AggiungiFineVita()

        Dim SqlComm As New OleDbCommand
        SqlComm.Connection = MyConn

        SqlComm.CommandText = "select * from Schede"
        Dim myreader As OleDbDataReader
        myreader = SqlComm.ExecuteReader

        Dim w = myreader

        Do While w.Read
            ' The card ID is converted with CInt and concatenated into the SQL text, so a
            ' non-numeric IDSchede fails here.
            Dim strSql As String = "select * from Tab_Bottoni where IDSchede = " & CInt(w.Item("IDSchede")) _
                                            & " And IDBottoni = 'B_isdi'"

            Dim NewComm As New OleDbCommand
            NewComm.Connection = MyConn
            NewComm.CommandText = strSql
            Dim myreader1 As OleDbDataReader
            myreader1 = NewComm.ExecuteReader

            ' No rows means this card has no 'B_isdi' button yet, so one is created.
            If myreader1.HasRows = False Then
                Dim StrSqq As String = "select * from Tab_Bottoni where IDSchede = " & CInt(w.Item("IDSchede"))
                Dim myDataA As New OleDbDataAdapter(StrSqq, MyConn)
                Dim cmdDat As New OleDbCommandBuilder(myDataA)
                Dim myTAB As New DataTable
                Dim myBind As New BindingSource
                'apro con una connessione
                myDataA.Fill(myTAB)
                myBind.DataSource = myTAB
                ' Rows.Add appends a new row in the Added state; columns not set below keep their
                ' defaults.
                Dim CurRow As DataRow = myTAB.Rows.Add
                CurRow.Item("IDBottoni") = "B_isdi"
                CurRow.Item("IDSchede") = myreader.Item("IDSchede")
                CurRow.Item("titolo") = "Fine Vita"
                CurRow.Item("Ditta") = 0
                CurRow.Item("Procedura") = 0
                CurRow.Item("Periodicita") = 0
                CurRow.Item("Durata") = 0
                ' This Update sends the INSERT for the new row; the following Fill reads the
                ' card's buttons back into the same table.
                myDataA.Update(myTAB)
                'carico la tabella
                myDataA.Fill(myTAB)

                Try
                    Me.Validate()
                    myBind.EndEdit()
                    myDataA.Update(myTAB)
                    myDataA.Dispose()
                    cmdDat.Dispose()
                    myTAB.Dispose()
                    myBind.Dispose()
                Catch ex As Exception
                End Try

            End If
            ' The inner reader is closed on every iteration, whether or not a row was inserted.
            myreader1.Close()

        Loop
        w = Nothing

        myreader.Close()

        End Sub

    ''' <summary>
    ''' Fills ComboBox3ClReq with every requirement class ordered by description, keyed by ID_Req as
    ''' text. Returns the description whose ID_Req equals myClassReq, or "" if none matches; the
    ''' caller puts that into the combo's Text.
    ''' </summary>
    Private Function Riembi_ComboBox_Requisiti(myClassReq As Integer) As String
        '3 classe
        Dim strSql As String = "Select * from Tab_CL_Requisiti Order by descrizione"
        Dim SqlComm As New OleDbCommand(strSql, MyConn)
        Dim myReader As IDataReader = SqlComm.ExecuteReader
        Dim myVal As String = ""

        Dim myDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
        Dim myCounter As Integer = 0

        With myReader
            Do While .Read
                myCounter = myCounter + 1
                ' Dictionary.Add throws on a repeated key, so ID_Req values must be unique.
                myDictionary.Add(.Item("ID_Req").ToString(), .Item("descrizione").ToString())
                ' A late-bound comparison between the field value and the Integer argument.
                If .Item("ID_Req") = myClassReq Then
                    myVal = (.Item("descrizione").ToString)
                End If
            Loop
        End With

        With ComboBox3ClReq
            ' The dictionary's items are KeyValuePair entries, which is why DisplayMember is
            ' "Value" and ValueMember is "Key"; SelectedValue is then the key string.
            .DataSource = New BindingSource With {.DataSource = myDictionary}
            .DisplayMember = "Value"
            .ValueMember = "Key"
        End With
        myReader.Close()
        Return myVal
    End Function

    ''' <summary>
    ''' Generic lookup filler. sqlAdd must return columns named ID and descrizione. Builds the same
    ''' Key/Value binding as above and returns the description for MyID, or "" when MyID is not
    ''' found, for example when it is 0.
    ''' </summary>
    Private Function AddItemsCMB(sqlAdd As String, MyCombo As ComboBox, MyID As Integer) As String
        Dim SqlComm As New OleDbCommand(sqlAdd, MyConn)
        Dim myReader As IDataReader = SqlComm.ExecuteReader
        Dim myVal As String = ""
        Dim myDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)

        With myReader
            Do While .Read
                myDictionary.Add(.Item("ID").ToString(), .Item("descrizione").ToString())
                If .Item("ID") = MyID Then
                    myVal = (.Item("descrizione").ToString)
                End If
            Loop
        End With


        ' The list is given through DataSource: Mono's BindingSource(list, member) fails on an
        ' empty dictionary (a lookup table with no rows).
        MyCombo.DataSource = New BindingSource With {.DataSource = myDictionary}
        MyCombo.DisplayMember = "Value"
        MyCombo.ValueMember = "Key"

        myReader.Close()
        Return myVal
    End Function

    ''' <summary>
    ''' Loads the six fixed cadence choices and selects "Giorni". The last two are the ones
    ''' ComboBox5Cad_SelectedIndexChanged treats as having no duration or period.
    ''' </summary>
    Private Sub AddItemsCMB_Cadenza(MyComboC As ComboBox)
        With MyComboC.Items
            .Clear()
            .Add("Giorni")
            .Add("Settimane")
            .Add("Mesi")
            .Add("Anni")
            .Add("A guasto")
            .Add("Quando occorre")
        End With

        MyComboC.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' The Integer keys 0 to 3 are converted to the strings "0" to "3" on Add, because the
    ''' dictionary is typed String to String. Key 0 means not defined.
    ''' </summary>
    Private Sub AddItemsCMBVita()
        Dim myDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)
        myDictionary.Add(0, "<non definito>")
        myDictionary.Add(1, "Riciclabile")
        myDictionary.Add(2, "Parzialmente Riciclabile")
        myDictionary.Add(3, "Non Riciclabile")

        With ComboBox7Vita
            ' This list always holds four entries, so the two-argument BindingSource constructor
            ' gets a non-empty list.
            .DataSource = New BindingSource(myDictionary, Nothing)
            .DisplayMember = "Value"
            .ValueMember = "Key"
        End With
    End Sub

    ''' <summary>
    ''' Removes whatever controls were placed in Panel2, collapses it, then saves through
    ''' AggiornaDataBase.
    ''' </summary>
    Private Sub TSPOperaEsci_Click(sender As Object, e As EventArgs) Handles TSPOperaEsci.Click

        With SplitContOpera
            .Panel2.Controls.Clear()
            .Panel2Collapsed = True
        End With

        AggiornaDataBase()

    End Sub

    ''' <summary>
    ''' Each Right/Left button pair (1/2, 3/4, 5/6) flips SplitContBottoni between its two halves,
    ''' so exactly one half is visible.
    ''' </summary>
    Private Sub BTNRight1_Click(sender As Object, e As EventArgs) Handles BTNRight1.Click

        With SplitContBottoni
            .Panel1Collapsed = True
            .Panel2Collapsed = False

        End With

    End Sub

    Private Sub BTNLeft2_Click(sender As Object, e As EventArgs) Handles BTNLeft2.Click
        With SplitContBottoni
            .Panel1Collapsed = False
            .Panel2Collapsed = True
        End With
    End Sub

    Private Sub BTNRight3_Click(sender As Object, e As EventArgs) Handles BTNRight3.Click

        With SplitContBottoni
            .Panel1Collapsed = True
            .Panel2Collapsed = False
        End With
    End Sub

    Private Sub BTNLeft4_Click(sender As Object, e As EventArgs) Handles BTNLeft4.Click

        With SplitContBottoni
            .Panel1Collapsed = False
            .Panel2Collapsed = True
        End With
    End Sub

    Private Sub BTNRight5_Click(sender As Object, e As EventArgs) Handles BTNRight5.Click
        With SplitContBottoni
            .Panel1Collapsed = True
            .Panel2Collapsed = False
        End With
        ' Both fillers read NodeBotClick and GbNodePro, so these must already point at the current
        ' button and card when panel 2 opens.
        RiempiComboBox6AN()
        RiempiComboBox6Req()
    End Sub

    Private Sub BTNLeft6_Click(sender As Object, e As EventArgs) Handles BTNLeft6.Click
        With SplitContBottoni
            .Panel1Collapsed = False
            .Panel2Collapsed = True
        End With
    End Sub

    ''' <summary>
    ''' Mirrors the title into the group box and, according to GbNodePro.Tag, into a prefixed label.
    ''' For example, Tag "Subsistemi" with text "Pompa" gives "SUBSISTEMA: Pompa". Any other Tag
    ''' changes only the group box.
    ''' </summary>
    Private Sub TBTitolo_LostFocus(sender As Object, e As EventArgs) Handles TBTitolo.LostFocus
        With TBTitolo
            GbNodePro.Text = .Text
            Dim PDttag As Object = GbNodePro.Tag

            Select Case PDttag
                Case "Opera"
                    TSLCar.Text = "CORPO D'OPERA: " & .Text
                Case "Subsistemi"
                    TSLCar.Text = "SUBSISTEMA: " & .Text
                Case "Componenti"
                    TSCompoLabel.Text = "COMPONENTE: " & .Text
                    ' For components the root node of TVCompoI is renamed too, so that tree must
                    ' have at least one node.
                    TVCompoI.Nodes(0).Text = TBTitolo.Text
            End Select
        End With

    End Sub

    ''' <summary>
    ''' Card version of the title sync: the group box, the card label and the first node of TVCompoI
    ''' all take the new text.
    ''' </summary>
    Private Sub TBTitoloS_LostFocus(sender As Object, e As EventArgs) Handles TBTitoloS.LostFocus
        With TBTitoloS
            GbNodePro.Text = .Text
            TSCompoLabel.Text = "SCHEDA: " & .Text
            TVCompoI.Nodes(0).Text = .Text
        End With
    End Sub

    ''' <summary>
    ''' Renames the selected tree node and both labels that show this button's name on either side
    ''' of the split.
    ''' </summary>
    Private Sub TBBot1Nome_LostFocus(sender As Object, e As EventArgs) Handles TBBot1Nome.LostFocus
        With TBBot1Nome
            NodeBotClick.Text = .Text
            LabelBot1Nome.Text = .Text
            LabelBot2Nome.Text = .Text
        End With
    End Sub

    Private Sub TBBot3Nome_LostFocus(sender As Object, e As EventArgs) Handles TBBot3Nome.LostFocus
        With TBBot3Nome
            NodeBotClick.Text = .Text
            LabelBot3Nome.Text = .Text
            LabelBot4Nome.Text = .Text
        End With
    End Sub


    ''' <summary>
    ''' Writes the chosen class key into classe_req of the CompoDesTable rows whose PrimaryKey
    ''' equals the numeric Name of NodeBotClick. The change stays in the in-memory table.
    ''' </summary>
    Private Sub ComboBox3ClReq_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox3ClReq.SelectionChangeCommitted
        Dim currentRows() As DataRow
        ' Val yields 0 for a non-numeric Name, giving the filter "PrimaryKey = 0". A Name of "42"
        ' gives "PrimaryKey = 42".
        currentRows = CompoDesTable.Select("PrimaryKey = " & Val(NodeBotClick.Name.ToString()) & "")

        For Each wdummy In currentRows
            wdummy("classe_req") = ComboBox3ClReq.SelectedValue
        Next
    End Sub

    Private Sub TBBot5Nome_LostFocus(sender As Object, e As EventArgs) Handles TBBot5Nome.LostFocus
        With TBBot5Nome
            NodeBotClick.Text = .Text
            LabelBot5Nome.Text = .Text
            LabelBot6Nome.Text = .Text
        End With
    End Sub

    ''' <summary>
    ''' The selected key string converts to Integer; no selection (Nothing) converts to 0. The value
    ''' goes into TabRow's Procedura column and is saved at once.
    ''' </summary>
    Private Sub ComboBox5Pro_LostFocus(sender As Object, e As EventArgs) Handles ComboBox5Pro.LostFocus
        Dim Valx As Integer = ComboBox5Pro.SelectedValue
        Try
            TabRow.Item("Procedura") = Valx
            AggiornaDataBase()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub ComboBox5Ditta_LostFocus(sender As Object, e As EventArgs) Handles ComboBox5Ditta.LostFocus
        Dim Valx As Integer = ComboBox5Ditta.SelectedValue
        Try
            TabRow.Item("Ditta") = Valx
            AggiornaDataBase()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Copies the picked date into TBBot5Sca as a short date in the current culture's format.
    ''' </summary>
    Private Sub DateTimePicker5_TextChanged(sender As Object, e As EventArgs) Handles DateTimePicker5.TextChanged
        TBBot5Sca.Text = DateTimePicker5.Value.ToShortDateString
    End Sub

    ''' <summary>
    ''' "A guasto" and "Quando occorre" have no fixed schedule, so duration and period are zeroed
    ''' and locked. Choosing another cadence unlocks them but leaves them at 0.
    ''' </summary>
    Private Sub ComboBox5Cad_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ComboBox5Cad.SelectedIndexChanged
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

    ''' <summary>
    ''' Keeps the current key, lets the user edit Tab_Controllo in a modal dialog, then reloads the
    ''' combo and shows the description of the kept key.
    ''' </summary>
    Private Sub BTN5An_Click(sender As Object, e As EventArgs) Handles BTN5An.Click
        Dim curValue As Object = ComboBox5Pro.SelectedValue
        Dim frmControlli As New frmControlli
        frmControlli.ShowDialog()
        frmControlli.WindowState = FormWindowState.Normal
        ' MyConn is reassigned from pconn before the refill, so the query runs on that connection
        ' whatever the dialog did with MyConn.
        MyConn = pconn
        ComboBox5Pro.Text = AddItemsCMB("select * from Tab_Controllo order by Descrizione", ComboBox5Pro, CInt(curValue))
    End Sub

    Private Sub BTN5Ditte_Click(sender As Object, e As EventArgs) Handles BTN5Ditte.Click
        Dim curValue As Object = ComboBox5Ditta.SelectedValue
        Dim frmDitte As New frmDitte
        frmDitte.ShowDialog()
        frmDitte.WindowState = FormWindowState.Normal
        MyConn = pconn
        ComboBox5Ditta.Text = AddItemsCMB("select * from Tab_Ditte order by Descrizione", ComboBox5Ditta, CInt(curValue))
    End Sub
    ''' <summary>
    ''' Each requirement of the current component (Des_componenti rows with bottone 'bot4', owner
    ''' taken from GbNodePro.Parent.Name) goes into ListView6Req once per matching Tab_Con_RP link
    ''' for this button, checked when fl_stampa is True. Unlinked requirements go into ComboBox6Req
    ''' as candidates.
    ''' </summary>
    Private Sub RiempiComboBox6Req()
        Dim currentIDBot As Double = Val(NodeBotClick.Name)
        Dim CurrentComp As Double = Val(GbNodePro.Parent.Name)

        With ListView6Req
            .LargeImageList = CurrentImmageList
            .SmallImageList = CurrentImmageList
            .Clear()
            .View = View.List
            .CheckBoxes = True

            .Sorting = Windows.Forms.SortOrder.Ascending

            ' IDComponente is compared as text; a parent Name of "15" gives IDComponente = '15'.
            Dim strSql As String = "select * from Des_componenti where bottone = 'bot4' and IDComponente = '" & CurrentComp & "' order by titolo"
            Dim SqlComm As New OleDbCommand(strSql, MyConn)
            Dim myreader As OleDbDataReader = SqlComm.ExecuteReader

            Dim myDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)

            With myreader
                If .HasRows Then
                    Do While .Read
                        Dim chekCom As String = "select * from Tab_Con_RP where IDTabBot = " & currentIDBot & " and KeyID = " & .Item("PrimaryKey")
                        Dim myComm As New OleDbCommand(chekCom, MyConn)
                        Dim myread1 As OleDbDataReader = myComm.ExecuteReader
                        If myread1.HasRows Then
                            Do While myread1.Read
                                With myreader
                                    ' The key argument becomes the item's Name, which the delete
                                    ' button and the LostFocus handler read back with Val as
                                    ' KeyID. The image index points into CurrentImmageList.
                                    Dim dummyitem As ListViewItem = ListView6Req.Items.Add(.Item("PrimaryKey"), .Item("Titolo").ToString, 9)
                                    If myread1("fl_stampa") = True Then
                                        dummyitem.Checked = True
                                    End If
                                End With
                            Loop
                        Else
                            myDictionary.Add(.Item("PrimaryKey").ToString(), .Item("Titolo").ToString())
                        End If
                        myread1.Close()

                    Loop
                End If
            End With

            ' An empty candidate list gets one blank entry so the combo has an item and
            ' SelectedIndex = 0 is valid. Text is then cleared so nothing is shown.
            If myDictionary.Count = 0 Then
                myDictionary.Add("", "")
            End If

            With ComboBox6Req
                .DataSource = New BindingSource(myDictionary, Nothing)
                .DisplayMember = "Value"
                .ValueMember = "Key"
                .SelectedIndex = 0
                .Text = ""
            End With

            myreader.Close()

        End With


    End Sub

    ''' <summary>
    ''' Same split for anomalies. 'B_anom' buttons of the current card (GbNodePro.Name) linked to
    ''' this button in Tab_Con_AN are listed; the others become ComboBox6An candidates. Both are
    ''' keyed by IDTabBot, and the list view has no checkboxes.
    ''' </summary>
    Private Sub RiempiComboBox6AN()
        Dim currentIDBot As Double = Val(NodeBotClick.Name)
        Dim CurrentIDsch As Double = Val(GbNodePro.Name)

        With ListView6An
            .LargeImageList = CurrentImmageList
            .SmallImageList = CurrentImmageList

            .Clear()
            .View = View.List
            .Sorting = Windows.Forms.SortOrder.Ascending


            Dim strSql As String = "select * from Tab_Bottoni where IDBottoni = 'B_anom' " _
                                & "and IDSchede = " & CurrentIDsch & " order by titolo"
            Dim SqlComm As New OleDbCommand(strSql, MyConn)
            Dim myreader As OleDbDataReader = SqlComm.ExecuteReader

            Dim myDictionary As Dictionary(Of String, String) = New Dictionary(Of String, String)

            With myreader
                If .HasRows Then
                    Do While .Read
                        Dim chekCom As String = "select * from Tab_Con_AN where IDTabBot = " & currentIDBot & " and KeyID = " & .Item("IDTabBot")
                        Dim MyComA As New OleDbCommand(chekCom, MyConn)
                        Dim myread1 As OleDbDataReader = MyComA.ExecuteReader
                        If myread1.HasRows Then
                            Do While myread1.Read
                                ListView6An.Items.Add(.Item("IDTabBot"), .Item("Titolo").ToString,
                                                      ImageIndex:=11)
                            Loop
                        Else
                            ' se non esiste il riferimento lo accodo alla lista componenti
                            myDictionary.Add(.Item("IDTabBot").ToString(), .Item("Titolo").ToString())
                        End If
                        myread1.Close()
                    Loop
                End If
            End With

            If myDictionary.Count = 0 Then
                myDictionary.Add("", "")
            End If

            With ComboBox6An
                .DataSource = New BindingSource(myDictionary, Nothing)
                .DisplayMember = "Value"
                .ValueMember = "Key"
                .SelectedIndex = 0
                .Text = ""
            End With

            myreader.Close()
        End With

    End Sub

    ''' <summary>
    ''' Shows the chosen requirement at once, stores the link in Tab_Con_RP through
    ''' AddInTargetTabANRP, then rebuilds both controls from the database so the new link moves from
    ''' the combo to the list.
    ''' </summary>
    Private Sub ComboBox6Req_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox6Req.SelectionChangeCommitted
        Dim currentIDBot As Double = Val(NodeBotClick.Name)
        Dim theComboRP As ComboBox = ComboBox6Req

        If theComboRP.Items.Count <> 0 Then

            ' SelectedItem is a boxed KeyValuePair; .value is resolved by late binding to its
            ' Value, the title.
            ListView6Req.Items.Add(currentIDBot.ToString(), theComboRP.SelectedItem.value, 11)

            ' CopyConn is set just before AddInTargetTabANRP and cleared right after.
            CopyConn = MyConn
            With theComboRP
                AddInTargetTabANRP(currentIDBot, "Tab_Con_RP", Val(.SelectedValue), False)
            End With

            CopyConn = Nothing

        End If

        theComboRP = Nothing
        RiempiComboBox6Req()
    End Sub
    ''' <summary>
    ''' Anomaly counterpart of the requirement selection handler, writing the link into Tab_Con_AN.
    ''' </summary>
    Private Sub ComboBox6An_SelectionChangeCommitted(sender As Object, e As EventArgs) Handles ComboBox6An.SelectionChangeCommitted
        Dim currentIDBot As Double = Val(NodeBotClick.Name)
        Dim theComboRP As ComboBox = ComboBox6An

        If theComboRP.Items.Count <> 0 Then

            'se voglio il carattere rosso devo usare system drawing
            ListView6An.Items.Add(currentIDBot.ToString(), theComboRP.SelectedItem.value, 11)

            CopyConn = MyConn
            With theComboRP
                AddInTargetTabANRP(currentIDBot, "Tab_Con_AN", Val(.SelectedValue), False)
            End With

            CopyConn = Nothing


        End If

        theComboRP = Nothing
        RiempiComboBox6AN()
    End Sub
    ''' <summary>
    ''' The selected item's Name is the KeyID. The link row is removed through RemovedaTabCon_ANRP
    ''' with a select on button ID and KeyID, then the refill puts the requirement back among the
    ''' combo candidates. With no selection, nothing happens.
    ''' </summary>
    Private Sub BTN6DelReq_Click(sender As Object, e As EventArgs) Handles BTN6DelReq.Click
        Dim currentIDBot As Double = Val(NodeBotClick.Name)

        If ListView6Req.SelectedItems.Count = 0 Then
            Return
        Else
            Dim selIndex As Integer = Val(ListView6Req.SelectedItems.Item(0).Name)
            Dim DatSQLD As String = "select * from Tab_Con_RP where IDTabBot = " _
                & currentIDBot & " and KeyID = " & selIndex
            RemovedaTabCon_ANRP(DatSQLD)
            RiempiComboBox6Req()
        End If
    End Sub
    ''' <summary>
    ''' Same removal for anomaly links in Tab_Con_AN.
    ''' </summary>
    Private Sub BTN6DelAn_Click(sender As Object, e As EventArgs) Handles BTN6DelAn.Click
        Dim currentIDBot As Double = Val(NodeBotClick.Name)

        If ListView6An.SelectedItems.Count = 0 Then
            Return
        Else
            Dim selIndex As Integer = Val(ListView6An.SelectedItems.Item(0).Name)
            Dim DatSQLD As String = "select * from Tab_Con_AN where IDTabBot = " _
                & currentIDBot & " and KeyID = " & selIndex

            RemovedaTabCon_ANRP(DatSQLD)
            RiempiComboBox6AN()
        End If
    End Sub

    ''' <summary>
    ''' Saves each list item's checkbox into fl_stampa of its Tab_Con_RP link, with one
    ''' ChangeChechReq round trip per item, so three items mean three fills and updates.
    ''' </summary>
    Private Sub ListView6Req_LostFocus(sender As Object, e As EventArgs) Handles ListView6Req.LostFocus
        Dim TotalItem As Integer = ListView6Req.Items.Count
        If TotalItem = 0 Then
            Return
        Else
            Dim currentIDBot As Double = Val(NodeBotClick.Name)
            For i As Integer = 0 To (TotalItem - 1)
                Dim selIndex As Integer = Val(ListView6Req.Items(i).Name)
                Dim currentFlag As Boolean = ListView6Req.Items(i).Checked
                Dim DatSQLD As String = "select * from Tab_Con_RP where IDTabBot = " _
                & currentIDBot & " and KeyID = " & selIndex

                ChangeChechReq(DatSQLD, currentFlag)
            Next

        End If
    End Sub

    ''' <summary>
    ''' The Integer key is kept across the dialog and used to show the matching class once the list
    ''' is reloaded.
    ''' </summary>
    Private Sub BTNReq_Click(sender As Object, e As EventArgs) Handles BTNReq.Click
        Dim curValue As Integer = ComboBox3ClReq.SelectedValue
        Dim frmCLRequisiti As New frmCLRequisiti
        frmCLRequisiti.ShowDialog()
        frmCLRequisiti.WindowState = FormWindowState.Normal
        MyConn = pconn
        ComboBox3ClReq.Text = Riembi_ComboBox_Requisiti(curValue)
    End Sub

    ''' <summary>
    ''' Reformats the amount with "N" (group separators and two decimals in the current culture);
    ''' under en-US, "1234.5" becomes "1,234.50". Text that does not parse is left as typed.
    ''' </summary>
    Private Sub TBBot5Euro_LostFocus(sender As Object, e As EventArgs) Handles TBBot5Euro.LostFocus
        Try
            Dim nuvalue As Single = Convert.ToSingle(TBBot5Euro.Text)
            TBBot5Euro.Text = nuvalue.ToString("N")
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Sets fl_stampa to myFl on every row checksql returns and saves them. A query that returns no
    ''' rows changes nothing.
    ''' </summary>
    Private Sub ChangeChechReq(checksql As String, myFl As Boolean)
        Dim myDataA As New OleDbDataAdapter(checksql, MyConn)
        Dim cmdDat As New OleDbCommandBuilder(myDataA)
        Dim myTAB As New DataTable
        Dim myBind As New BindingSource

        myDataA.Fill(myTAB)
        myBind.DataSource = myTAB

        For Each rdummy In myTAB.Rows
            rdummy.Item("fl_stampa") = myFl
        Next

        Try
            Me.Validate()
            myBind.EndEdit()
            myDataA.Update(myTAB)
            myDataA.Dispose()
            cmdDat.Dispose()
            myTAB.Dispose()
            myBind.Dispose()
        Catch ex As Exception
        End Try


    End Sub

    ''' <summary>
    ''' The key "0" to "3" converts to Integer and is written into TabRow's Procedura column, then
    ''' saved.
    ''' </summary>
    Private Sub ComboBox7Vita_LostFocus(sender As Object, e As EventArgs) Handles ComboBox7Vita.LostFocus
        Dim Valx As Integer = ComboBox7Vita.SelectedValue
        Try
            TabRow.Item("Procedura") = Valx
            AggiornaDataBase()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' frmPDFLancia reads the shared NomefilePDF, so it is set before Show. The path is
    ''' concatenated directly, so AppPath must end with a separator.
    ''' </summary>
    Private Sub BTN7CER_Click(sender As Object, e As EventArgs) Handles BTN7CER.Click
        Dim frmpdf As New frmPDFLancia
        NomefilePDF = AppPath & "template\CODICI_CER.pdf"
        frmpdf.Show()
        frmpdf.Hide()
    End Sub

End Class
