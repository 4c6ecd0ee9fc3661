''' <summary>
''' Fills the about form's labels on load with the application title, a dotted version string built
''' from the four assembly version parts, and a fixed three-line regulation text.
''' </summary>
Public Class frmAbout

    Private Sub frmAbout_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim maior As String = My.Application.Info.Version.Major
        Dim minor As String = My.Application.Info.Version.Minor
        Dim build As String = My.Application.Info.Version.Build
        Dim revision As String = My.Application.Info.Version.Revision
        Dim versione As String = maior & "." & minor & "." & build & "." & revision
        ' Filling makes TLP01 resize together with the form.
        TLP01.Dock = DockStyle.Fill
        lblVersion.Text = "Versione: " & versione
        lblTitle.Text = My.Application.Info.Title
        ' Fixed regulation text, split into three lines with vbCrLf.
        lblDescription.Text = "Realizzazione Piano di Manutenzione in conformità al" & vbCrLf _
                            & "D.P.R. n°207 del 05/10/2010 - art.38" & vbCrLf _
                            & "e al paragrafo 10.1 della Circolare del C.S.LL.PP. n. 7 del 21.01.2019"
    End Sub
End Class
