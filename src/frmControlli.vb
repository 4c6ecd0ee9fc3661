Imports System.Data.OleDb

''' <summary>
''' Tabella delle procedure di controllo (Tab_Controllo) del database in uso (MyConn).
''' </summary>
Public Class frmControlli

    Private ControlliDA As OleDbDataAdapter
    Private ControlliCB As OleDbCommandBuilder
    Private ControlliTable As DataTable
    Private ControlliBS As BindingSource

    Private Sub frmControlli_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ControlliDA = New OleDbDataAdapter("select * from Tab_Controllo", MyConn)
        ControlliCB = New OleDbCommandBuilder(ControlliDA)
        ControlliTable = New DataTable
        ControlliDA.Fill(ControlliTable)
        ControlliBS = New BindingSource
        ControlliBS.DataSource = ControlliTable
        DGVControlli.DataSource = ControlliBS
        ' La chiave la assegna il database
        DGVControlli.Columns("ID").ReadOnly = True
        RigaVuotaInFondo(DGVControlli, ControlliTable)
    End Sub

    ''' <summary>
    ''' Alla chiusura salva le righe aggiunte, cambiate o tolte.
    ''' </summary>
    Private Sub frmControlli_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Me.Validate()
            DGVControlli.EndEdit()
            ControlliBS.EndEdit()
            ' le righe rimaste vuote (quella in fondo) non sono dati
            For Each riga As DataRow In ControlliTable.Select("Descrizione is null and Codice is null", "", DataViewRowState.Added)
                riga.Delete()
            Next
            ControlliDA.Update(ControlliTable)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

End Class
