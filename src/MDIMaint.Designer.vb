<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MDIMaint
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
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.MenuProgetto = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuNuovo = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuApri = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuImporta = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuSep1 = New System.Windows.Forms.ToolStripSeparator()
        Me.MenuEsci = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuArchivio = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuStampe = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuGenerale = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.MenuInformazioni = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip()
        Me.TSProgressBar = New System.Windows.Forms.ToolStripProgressBar()
        Me.MenuStrip1.SuspendLayout()
        Me.StatusStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuProgetto, Me.MenuArchivio, Me.MenuStampe, Me.MenuGenerale, Me.MenuInfo})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1024, 24)
        Me.MenuStrip1.TabIndex = 0
        '
        'MenuProgetto
        '
        Me.MenuProgetto.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuNuovo, Me.MenuApri, Me.MenuImporta, Me.MenuSep1, Me.MenuEsci})
        Me.MenuProgetto.Name = "MenuProgetto"
        Me.MenuProgetto.Text = "&Progetto"
        '
        'MenuNuovo
        '
        Me.MenuNuovo.Name = "MenuNuovo"
        Me.MenuNuovo.Text = "&Nuovo..."
        '
        'MenuApri
        '
        Me.MenuApri.Name = "MenuApri"
        Me.MenuApri.Text = "&Apri..."
        '
        'MenuImporta
        '
        Me.MenuImporta.Name = "MenuImporta"
        Me.MenuImporta.Text = "&Importa progetto precedente..."
        '
        'MenuSep1
        '
        Me.MenuSep1.Name = "MenuSep1"
        '
        'MenuEsci
        '
        Me.MenuEsci.Name = "MenuEsci"
        Me.MenuEsci.Text = "&Esci"
        '
        'MenuArchivio
        '
        Me.MenuArchivio.Name = "MenuArchivio"
        Me.MenuArchivio.Text = "&Archivio"
        '
        'MenuStampe
        '
        Me.MenuStampe.Name = "MenuStampe"
        Me.MenuStampe.Text = "&Stampe"
        '
        'MenuGenerale
        '
        Me.MenuGenerale.Name = "MenuGenerale"
        Me.MenuGenerale.Text = "&Dati generali"
        '
        'MenuInfo
        '
        Me.MenuInfo.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.MenuInformazioni})
        Me.MenuInfo.Name = "MenuInfo"
        Me.MenuInfo.Text = "&?"
        '
        'MenuInformazioni
        '
        Me.MenuInformazioni.Name = "MenuInformazioni"
        Me.MenuInformazioni.Text = "&Informazioni..."
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TSProgressBar})
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 746)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(1024, 22)
        Me.StatusStrip1.TabIndex = 1
        '
        'TSProgressBar
        '
        Me.TSProgressBar.Name = "TSProgressBar"
        Me.TSProgressBar.Size = New System.Drawing.Size(200, 16)
        Me.TSProgressBar.Visible = False
        '
        'MDIMaint
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1024, 768)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.IsMdiContainer = True
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "MDIMaint"
        Me.Text = "MaintPro - Piano di Manutenzione"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.StatusStrip1.ResumeLayout(False)
        Me.StatusStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents MenuProgetto As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuNuovo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuApri As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuImporta As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuSep1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents MenuEsci As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuArchivio As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuStampe As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuGenerale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuInfo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MenuInformazioni As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents TSProgressBar As System.Windows.Forms.ToolStripProgressBar
End Class
