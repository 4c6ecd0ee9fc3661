<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmCercaTesto
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.LabelCerca = New System.Windows.Forms.Label()
        Me.TBCerca = New System.Windows.Forms.TextBox()
        Me.BTNTrova = New System.Windows.Forms.Button()
        Me.BTNChiudi = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'LabelCerca
        '
        Me.LabelCerca.AutoSize = True
        Me.LabelCerca.Location = New System.Drawing.Point(12, 15)
        Me.LabelCerca.Name = "LabelCerca"
        Me.LabelCerca.Size = New System.Drawing.Size(90, 16)
        Me.LabelCerca.TabIndex = 0
        Me.LabelCerca.Text = "Testo da cercare:"
        '
        'TBCerca
        '
        Me.TBCerca.Location = New System.Drawing.Point(130, 12)
        Me.TBCerca.Name = "TBCerca"
        Me.TBCerca.Size = New System.Drawing.Size(260, 22)
        Me.TBCerca.TabIndex = 1
        '
        'BTNTrova
        '
        Me.BTNTrova.Location = New System.Drawing.Point(130, 45)
        Me.BTNTrova.Name = "BTNTrova"
        Me.BTNTrova.Size = New System.Drawing.Size(130, 28)
        Me.BTNTrova.TabIndex = 2
        Me.BTNTrova.Text = "Trova successivo"
        Me.BTNTrova.UseVisualStyleBackColor = True
        '
        'BTNChiudi
        '
        Me.BTNChiudi.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BTNChiudi.Location = New System.Drawing.Point(270, 45)
        Me.BTNChiudi.Name = "BTNChiudi"
        Me.BTNChiudi.Size = New System.Drawing.Size(120, 28)
        Me.BTNChiudi.TabIndex = 3
        Me.BTNChiudi.Text = "Chiudi"
        Me.BTNChiudi.UseVisualStyleBackColor = True
        '
        'frmCercaTesto
        '
        Me.AcceptButton = Me.BTNTrova
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.BTNChiudi
        Me.ClientSize = New System.Drawing.Size(404, 85)
        Me.Controls.Add(Me.LabelCerca)
        Me.Controls.Add(Me.TBCerca)
        Me.Controls.Add(Me.BTNTrova)
        Me.Controls.Add(Me.BTNChiudi)
        Me.ForeColor = System.Drawing.Color.DarkBlue
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmCercaTesto"
        Me.Text = "Cerca testo"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents LabelCerca As System.Windows.Forms.Label
    Friend WithEvents TBCerca As System.Windows.Forms.TextBox
    Friend WithEvents BTNTrova As System.Windows.Forms.Button
    Friend WithEvents BTNChiudi As System.Windows.Forms.Button
End Class
