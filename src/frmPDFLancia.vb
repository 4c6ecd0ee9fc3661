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
        ' il programma esterno non conosce le "\" che il programma accetta
        Dim percorso As String = Replace(NomefilePDF, "\", "/")
        Try
            Try
                Process.Start(New ProcessStartInfo(percorso) With {.UseShellExecute = True})
            Catch ex As System.ComponentModel.Win32Exception
                ' Mono non passa un documento al programma del sistema: lo si chiede a xdg-open
                Process.Start(New ProcessStartInfo("xdg-open", """" & percorso & """") With {.UseShellExecute = False})
            End Try
        Catch ex As Exception
            MsgBox("Impossibile aprire " & NomefilePDF & ": " & ex.Message, MsgBoxStyle.Exclamation, "MaintPro")
        End Try
    End Sub

End Class
