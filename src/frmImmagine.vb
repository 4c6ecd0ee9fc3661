Imports System.Data.OleDb
Imports System.IO

''' <summary>
''' Immagine della scheda GbImmNode (Val(Name) = IDSchede), nel campo Schede.immagine di MyConn.
''' Il campo tiene i byte del file come testo, un carattere per byte: è la forma che le stampe
''' (frmStampePDA, Immagine) riscrivono in un file con FilePut e aprono con Image.FromFile.
''' </summary>
Public Class frmImmagine

    Private Sub frmImmagine_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Text = "Immagine della scheda: " & GbImmNode.Text
        MostraImmagine()
    End Sub

    ' Legge il campo e lo mostra passando per un file, come fanno le stampe
    Private Sub MostraImmagine()
        Dim cmd As New OleDbCommand("select immagine from Schede where IDSchede = ?", MyConn)
        cmd.Parameters.AddWithValue("@IDSchede", Val(GbImmNode.Name))
        Dim valore As String = "" & cmd.ExecuteScalar()
        If PBImmagine.Image IsNot Nothing Then PBImmagine.Image.Dispose()
        PBImmagine.Image = Nothing
        If valore = "" Then Exit Sub

        Dim NomeFile As String = Path.GetTempFileName()
        Dim Num As Integer = FreeFile()
        FileOpen(Num, NomeFile, OpenMode.Binary)
        FilePut(Num, valore)
        FileClose(Num)
        Try
            Using img As Image = Image.FromFile(NomeFile)
                PBImmagine.Image = New Bitmap(img)
            End Using
        Catch ex As Exception
            MsgBox("L'immagine della scheda non è leggibile.", MsgBoxStyle.Exclamation, Me.Text)
        End Try
        File.Delete(NomeFile)
    End Sub

    Private Sub SalvaImmagine(ByVal valore As Object)
        Dim cmd As New OleDbCommand("update Schede set immagine = ? where IDSchede = ?", MyConn)
        cmd.Parameters.AddWithValue("@immagine", valore)
        cmd.Parameters.AddWithValue("@IDSchede", Val(GbImmNode.Name))
        cmd.ExecuteNonQuery()
    End Sub

    ''' <summary>
    ''' Sostituisce l'immagine con il file scelto, letto con FileGet come testo.
    ''' </summary>
    Private Sub BTNCarica_Click(sender As Object, e As EventArgs) Handles BTNCarica.Click
        If OFDImmagine.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
        CaricaFile(OFDImmagine.FileName)
    End Sub

    Friend Sub CaricaFile(ByVal NomeFile As String)
        Try
            Image.FromFile(NomeFile).Dispose()
        Catch ex As Exception
            MsgBox("Il file scelto non è un'immagine.", MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End Try
        Dim valore As String = Space(FileLen(NomeFile))
        Dim Num As Integer = FreeFile()
        FileOpen(Num, NomeFile, OpenMode.Binary, OpenAccess.Read)
        FileGet(Num, valore)
        FileClose(Num)
        SalvaImmagine(valore)
        MostraImmagine()
    End Sub

    Private Sub BTNRimuovi_Click(sender As Object, e As EventArgs) Handles BTNRimuovi.Click
        SalvaImmagine(DBNull.Value)
        MostraImmagine()
    End Sub

    Private Sub BTNChiudi_Click(sender As Object, e As EventArgs) Handles BTNChiudi.Click
        Me.Close()
    End Sub

End Class
