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
            ' il programma esterno non conosce le "\" che il programma accetta
            Process.Start(New ProcessStartInfo(Replace(NomefilePDF, "\", "/")) With {.UseShellExecute = True})
        Catch ex As Exception
            MsgBox("Impossibile aprire " & NomefilePDF & ": " & ex.Message, MsgBoxStyle.Exclamation, "MaintPro")
        End Try
    End Sub

End Class
