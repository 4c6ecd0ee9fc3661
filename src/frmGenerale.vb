Imports System.Data.OleDb
Public Class frmGenerale
    Dim FabbriDA As OleDbDataAdapter     ' Dichiara un data adapter
    Dim FabbriTable As DataTable
    Dim FabbriCB As OleDbCommandBuilder
    Dim FabbriBS As BindingSource

    ' -- GESTIONE RTB ----
    Private myRTBcmenu As New RenvevikContextMenu.RtbContextMenu() ' menu Context RTB

    Private Sub frmGenerale_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' AGGIORNA LE IMMAGINI E IL CARATTERE
        If ScaleForm(Me) > 2 Then
            ToolStrip1.ImageScalingSize = New Size(40, 40)
        End If
        TLPGenerale.Dock = DockStyle.Fill
        TLPOpera.Dock = DockStyle.Fill
        ' -------- TABELLA FABBRICATI -----------
        ' -----Creazione dell'oggetto table adapter

        FabbriDA = New OleDbDataAdapter("select *  FROM Fabbricati", MyConn)
        ' The command builder must exist before Update, which needs its generated update command.
        FabbriCB = New OleDbCommandBuilder(FabbriDA)
        ' Popola i dato nella tabella DataTable dal Data Adapter.
        FabbriTable = New DataTable
        FabbriDA.Fill(FabbriTable)
        FabbriBS = New BindingSource
        FabbriBS.DataSource = FabbriTable

        ' Each keystroke writes straight to the current row of FabbriBS.
        TBCitta.DataBindings.Add("Text", FabbriBS, "citta", True, DataSourceUpdateMode.OnPropertyChanged)
        TBIndirizzo.DataBindings.Add("Text", FabbriBS, "via", True, DataSourceUpdateMode.OnPropertyChanged)
        TBProvincia.DataBindings.Add("Text", FabbriBS, "prov", True, DataSourceUpdateMode.OnPropertyChanged)
        TBCos.DataBindings.Add("Text", FabbriBS, "datacostru", True, DataSourceUpdateMode.OnPropertyChanged)
        TBRis.DataBindings.Add("Text", FabbriBS, "dataristru", True, DataSourceUpdateMode.OnPropertyChanged)
        RTBOpera.DataBindings.Add("Text", FabbriBS, "Topera", True, DataSourceUpdateMode.OnPropertyChanged)
        RTBDes.DataBindings.Add("Text", FabbriBS, "Dopera", True, DataSourceUpdateMode.OnPropertyChanged)
        RTBStudio.DataBindings.Add("Text", FabbriBS, "Studio", True, DataSourceUpdateMode.OnPropertyChanged)

        ' Both boxes are excluded from validation, so Me.Validate() does not check them and a
        ' blank or partial mask does not block saving; blank dates are set to DBNull below.
        TBCos.CausesValidation = False
        TBRis.CausesValidation = False
    End Sub

    ''' <summary>
    ''' The picker's short date uses the current culture and goes through the mask binding into
    ''' datacostru.
    ''' </summary>
    Private Sub DTPCos_TextChanged(sender As Object, e As EventArgs) Handles DTPCos.TextChanged
        TBCos.Text = DTPCos.Value.ToShortDateString
    End Sub

    Private Sub DTPRis_TextChanged(sender As Object, e As EventArgs) Handles DTPRis.TextChanged
        TBRis.Text = DTPRis.Value.ToShortDateString
    End Sub

    Private Sub AggiornaDataBase()

        ' ------- Controlla se il testo è cambiato e aggiorna il Database 
        Me.Validate() ' Controlla che i Text Box con CauseValidation = True siano ok

        ' With the "00/00/0000" mask and no digits typed, Text holds only the literal slashes, so
        ' this string marks an empty date.
        If TBCos.Text = "  /  /" Then
            ' la data viene lasciata vuota quindi viene aggiornata con DBNull.Value
            Dim FabbriRow As DataRow() = RigaCorrente()
            For Each row As DataRow In FabbriRow
                row("datacostru") = DBNull.Value
            Next
        End If

        If TBRis.Text = "  /  /" Then
            ' la data viene lasciata vuota quindi viene aggiornata con DBNull.Value
            Dim FabbriRow As DataRow() = RigaCorrente()
            For Each row As DataRow In FabbriRow
                row("dataristru") = DBNull.Value
            Next
        End If

        Try
            ' Validate the input, and, if complete, update the database:
            FabbriBS.EndEdit()
            ' Update uses the commands built by FabbriCB from the select; an exception is shown
            ' and the edits stay in the table.
            FabbriDA.Update(FabbriTable)
        Catch f_ex As Exception
            ' Il Costraint  non è come previsto
            MsgBox(f_ex.Message)
        End Try
    End Sub

    Private Function RigaCorrente() As DataRow()
        Dim drv As DataRowView = TryCast(FabbriBS.Current, DataRowView)
        If drv Is Nothing Then Return New DataRow() {}
        Return New DataRow() {drv.Row}
    End Function

    Private Sub frmGenerale_Closed(sender As Object, e As EventArgs) Handles Me.Closed
        AggiornaDataBase()
    End Sub

    Private Sub TSButtonEsci_Click(sender As Object, e As EventArgs) Handles TSButtonEsci.Click
        ' The Closed handler runs AggiornaDataBase again; after this Update the rows are accepted,
        ' so the second call sends only edits made in between.
        AggiornaDataBase()
        Me.Close()
    End Sub

    ' ----- EVENTI POPUP -----

    Private Sub RTBOpera_MouseDown(sender As Object, e As MouseEventArgs) Handles RTBOpera.MouseDown
        myRTBcmenu.Display(RTBOpera, e)
    End Sub

    Private Sub RTBDes_MouseDown(sender As Object, e As MouseEventArgs) Handles RTBDes.MouseDown
        myRTBcmenu.Display(RTBDes, e)
    End Sub

    Private Sub RTBStudio_MouseDown(sender As Object, e As MouseEventArgs) Handles RTBStudio.MouseDown
        myRTBcmenu.Display(RTBStudio, e)
    End Sub

    Private Sub TBCos_MouseClick(sender As Object, e As MouseEventArgs) Handles TBCos.MouseClick
        ' One ToolTip per box, made at the first click and kept for the next ones.
        Static toolTip1 As New ToolTip()

        toolTip1.AutoPopDelay = 5000
        toolTip1.InitialDelay = 100
        toolTip1.ReshowDelay = 0
        toolTip1.UseAnimation = False
        toolTip1.ShowAlways = True
        ' Set up the ToolTip text.
        toolTip1.SetToolTip(TBCos, "Inserire la Data nel formato 'gg/mm/aaaa'")
    End Sub

    Private Sub TBRis_MouseClick(sender As Object, e As MouseEventArgs) Handles TBRis.MouseClick
        ' One ToolTip per box, made at the first click and kept for the next ones.
        Static toolTip1 As New ToolTip()

        toolTip1.AutoPopDelay = 5000
        toolTip1.InitialDelay = 100
        toolTip1.ReshowDelay = 0
        toolTip1.UseAnimation = False
        toolTip1.ShowAlways = True
        ' Set up the ToolTip text.
        toolTip1.SetToolTip(TBRis, "Inserire la Data nel formato 'gg/mm/aaaa'")
    End Sub

    ''' <summary>
    ''' Stores the null as soon as the box is left blank, not only at save time.
    ''' </summary>
    Private Sub TBCos_LostFocus(sender As Object, e As EventArgs) Handles TBCos.LostFocus
        If TBCos.Text = "  /  /" Then
            ' la data viene lasciata vuota quindi viene aggiornata con DBNull.Value
            Dim FabbriRow As DataRow() = RigaCorrente()
            For Each row As DataRow In FabbriRow
                row("datacostru") = DBNull.Value
            Next
        End If
    End Sub

    Private Sub TBRis_LostFocus(sender As Object, e As EventArgs) Handles TBRis.LostFocus
        If TBRis.Text = "  /  /" Then
            ' la data viene lasciata vuota quindi viene aggiornata con DBNull.Value
            Dim FabbriRow As DataRow() = RigaCorrente()
            For Each row As DataRow In FabbriRow
                row("dataristru") = DBNull.Value
            Next
        End If
    End Sub
End Class
