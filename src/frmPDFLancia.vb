Imports System.IO

''' <summary>
''' Apre NomefilePDF con il programma che il sistema associa ai PDF. Chi la chiama la mostra e
''' la nasconde subito.
''' </summary>
Public Class frmPDFLancia

    Private Sub frmPDFLancia_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not File.Exists(NomefilePDF) Then
            MsgBox("File non trovato: " & NomefilePDF, MsgBoxStyle.Exclamation, "MaintPro")
            Exit Sub
        End If
        Try
            Process.Start(New ProcessStartInfo(PercorsoReale(NomefilePDF)) With {.UseShellExecute = True})
        Catch ex As Exception
            MsgBox("Impossibile aprire " & NomefilePDF & ": " & ex.Message, MsgBoxStyle.Exclamation, "MaintPro")
        End Try
    End Sub

    ''' <summary>
    ''' Il percorso come lo vede il sistema: il programma esterno non conosce le "\" né le
    ''' maiuscole diverse ("template\CODICI_CER.pdf") che il programma accetta.
    ''' </summary>
    Private Function PercorsoReale(ByVal nome As String) As String
        Dim percorso As String = Path.GetPathRoot(Path.GetFullPath(nome))
        For Each parte As String In Replace(Path.GetFullPath(nome), "\", "/").Substring(percorso.Length).Split("/"c)
            Dim trovati = Directory.GetFileSystemEntries(percorso).Where(Function(f) String.Equals(Path.GetFileName(f), parte, StringComparison.OrdinalIgnoreCase))
            percorso = If(trovati.Any(), trovati.First(), Path.Combine(percorso, parte))
        Next
        Return percorso
    End Function

End Class
