Imports System.Data.OleDb

''' <summary>
''' Tabella delle classi dei requisiti (Tab_CL_Requisiti) del database in uso (MyConn).
''' </summary>
Public Class frmCLRequisiti

    Private RequisitiDA As OleDbDataAdapter
    Private RequisitiCB As OleDbCommandBuilder
    Private RequisitiTable As DataTable
    Private RequisitiBS As BindingSource

    Private Sub frmCLRequisiti_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        RequisitiDA = New OleDbDataAdapter("select * from Tab_CL_Requisiti", MyConn)
        RequisitiCB = New OleDbCommandBuilder(RequisitiDA)
        RequisitiTable = New DataTable
        RequisitiDA.Fill(RequisitiTable)
        RequisitiBS = New BindingSource
        RequisitiBS.DataSource = RequisitiTable
        DGVRequisiti.DataSource = RequisitiBS
        ' La chiave la assegna il database
        DGVRequisiti.Columns("ID_Req").ReadOnly = True
        RigaVuotaInFondo(DGVRequisiti, RequisitiTable)
    End Sub

    ''' <summary>
    ''' Alla chiusura salva le righe aggiunte, cambiate o tolte.
    ''' </summary>
    Private Sub frmCLRequisiti_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Me.Validate()
            DGVRequisiti.EndEdit()
            RequisitiBS.EndEdit()
            ' le righe rimaste vuote (quella in fondo) non sono dati
            For Each riga As DataRow In RequisitiTable.Select("Descrizione is null and ClEsigenza is null", "", DataViewRowState.Added)
                riga.Delete()
            Next
            RequisitiDA.Update(RequisitiTable)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

End Class
