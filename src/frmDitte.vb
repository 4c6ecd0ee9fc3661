Imports System.Data.OleDb

''' <summary>
''' Tabella delle ditte (Tab_Ditte) del database in uso (MyConn).
''' </summary>
Public Class frmDitte

    Private DitteDA As OleDbDataAdapter
    Private DitteCB As OleDbCommandBuilder
    Private DitteTable As DataTable
    Private DitteBS As BindingSource

    Private Sub frmDitte_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        DitteDA = New OleDbDataAdapter("select * from Tab_Ditte", MyConn)
        DitteCB = New OleDbCommandBuilder(DitteDA)
        DitteTable = New DataTable
        DitteDA.Fill(DitteTable)
        DitteBS = New BindingSource
        DitteBS.DataSource = DitteTable
        DGVDitte.DataSource = DitteBS
        ' La chiave la assegna il database
        DGVDitte.Columns("ID").ReadOnly = True
        RigaVuotaInFondo(DGVDitte, DitteTable)
    End Sub

    ''' <summary>
    ''' Alla chiusura salva le righe aggiunte, cambiate o tolte.
    ''' </summary>
    Private Sub frmDitte_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Try
            Me.Validate()
            DGVDitte.EndEdit()
            DitteBS.EndEdit()
            ' le righe rimaste vuote (quella in fondo) non sono dati
            For Each riga As DataRow In DitteTable.Select("Descrizione is null and Codice is null", "", DataViewRowState.Added)
                riga.Delete()
            Next
            DitteDA.Update(DitteTable)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Exclamation, Me.Text)
        End Try
    End Sub

End Class
