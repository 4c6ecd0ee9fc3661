Option Strict On
Option Explicit On

Namespace My

    'Avvio del programma: la finestra principale è l'istanza predefinita di MDIMaint,
    'la stessa che il codice usa come MDIMaint e My.Forms.MDIMaint.
    Partial Friend Class MyApplication

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = False
            Me.EnableVisualStyles = True
            Me.ShutDownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        <Global.System.Diagnostics.DebuggerStepThroughAttribute()> _
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.MaintPro.MDIMaint
        End Sub
    End Class

End Namespace
