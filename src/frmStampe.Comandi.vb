' Drives the print-selection form: on load it sizes the layout, restores the chosen plan type and
' deletes leftover work files. The Go button either reuses existing print files or clears them and
' runs Stampa_relazioni. Stampa_relazioni calls the selected report routines in a fixed order and
' checks the shared Com_Esci_C flag before each one; the Stop button sets that flag. Both
' Stampa_relazioni and Stampa_Costi first read the key and may close the form before printing.
' Stampa_Costi empties the Stampa_Costi table, then builds the cost report only when both cost
' dates are set.
Imports System.Data.OleDb

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    Private Sub frmStampe_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the shared OggettoRTFTag reference before the form is disposed.
        OggettoRTFTag = Nothing
        Me.Dispose()
    End Sub
    Private Sub frmStampe_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.SuspendLayout()
        ' A factor above 2 gets 40-pixel toolbar icons and 50-pixel-high tabs; any other factor
        ' gets 30-pixel tabs.
        Dim scalex As Double = ScaleForm(Me)
        If scalex > 2 Then
            ToolStrip1.ImageScalingSize = New Size(40, 40)
            TabControl.ItemSize = New Size(TabControl.ItemSize.Width, 50)
        Else
            TabControl.ItemSize = New Size(TabControl.ItemSize.Width, 30)
        End If

        ProgressBarStampe.Visible = False
        Lab_InStampa.Text = vbNullString
        TLPStampe.Dock = DockStyle.Fill
        Me.Width = MDIMaint.Width * 0.6


        lbl_stampe.Text = "SCELTA DEL TIPO DI STAMPE"
        Option1.Text = "PIANO DI MANUTENZIONE" & vbCrLf & "(Art.27 dell’Allegato I.7 al D.Lgs.36/2023)"
        Option2.Text = "PIANO DI MANUTENZIONE DELLA PARTE STRUTTURALE DELL'OPERA" & vbCrLf & "(paragrafo 10.1 della Circolare del C.S.LL.PP. n. 7 del 21.01.2019)"
        ' Restores the previously chosen mode. Setting Checked raises CheckedChanged when the
        ' value changes, which also enables or disables the report checkboxes.
        If flstampa_CDS = True Then
            Option2.Checked = True
        Else
            Option1.Checked = True
        End If


        ' With owner drawing, the tab headers are painted through the DrawItem event rather than
        ' by the system.
        TabControl.DrawMode = TabDrawMode.OwnerDrawFixed
        TabControl1.DrawMode = TabDrawMode.OwnerDrawFixed

        TLPScelta.Dock = DockStyle.Fill
        TLPStampe.Dock = DockStyle.Fill
        TLPGenerale.Dock = DockStyle.Fill
        TLPProg.Dock = DockStyle.Fill
        TLPManMan.Dock = DockStyle.Fill
        TLPManUso.Dock = DockStyle.Fill
        TLPFineVita.Dock = DockStyle.Fill
        TLPAreeVerdi.Dock = DockStyle.Fill
        TLPAria.Dock = DockStyle.Fill

        AttivaCheck()
        ' The cost report starts unselected even after AttivaCheck.
        Ck_Costi.Checked = False
        Pulisci_label()
        ' *** cancellazione file di lavoro
        Try
            ' Dir returns an empty string when no file matches, so Kill runs only if work files
            ' exist. Any error, such as a locked file, is ignored.
            If Dir(MyPath & "work*.*") <> vbNullString Then
                Kill(MyPath & "work*.*")
            End If
        Catch ex As Exception
        End Try
        ' Binds the shared command to the open connection; Stampa_Costi later replaces it with a
        ' new command on the same connection.
        STcmd.Connection = pconn
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Runs on any change to Checked, including when the option is cleared, so it is not limited to
    ''' the user choosing it.
    ''' </summary>
    Private Sub Option1_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Option1.CheckedChanged
        flstampa_CDS = False
        AttivaCheck()
    End Sub
    Private Sub Option2_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Option2.CheckedChanged
        flstampa_CDS = True
        DisattivaCheck_Altro()
    End Sub

    Private Sub TSBAttiva_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSBAttiva.Click
        AttivaCheck()
    End Sub
    Private Sub TSBDisattiva_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSBDisattiva.Click
        ' Clears the existing print data before disabling every report checkbox.
        Pulisci_tutto()
        DisattivaCheck()
    End Sub

    Private Sub TSBGo_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSBGo.Click

        With Lab_InStampa
            .Text = ""
            .Font = New Font(.Font, FontStyle.Regular)
        End With
        ' Keeps the shared flag in step with the first option before printing.
        If Option1.Checked = True Then flstampa_CDS = False
        fl_scelta_stampa = True
        With ProgressBarStampe
            .Visible = True
            .ForeColor = Color.FromArgb(46, 96, 206)
            ' Setting Maximum to 0 pulls Value down to 0, which resets the bar. PerformStep then
            ' moves it to 1 of 100.
            .Maximum = 0
            .Maximum = 100
            .Step = 1
            .Style = ProgressBarStyle.Continuous
            .PerformStep()
        End With
        Lab_InStampa.Text = "Preparazione file di stampa"
        ' Lets the label and bar repaint before the long print run starts.
        Application.DoEvents()


        ' A negative DeltaCosti means the cost end date comes before the start date. The run stops
        ' and the end date resets to today.
        If DeltaCosti < 0 Then
            ProgressBarStampe.Visible = False
            Lab_InStampa.Text = vbNullString
            MessageBox.Show("La Data finale deve essere maggiore di quella iniziale!", "MaintPro - Errore", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            DTP_DF.Value = Date.Today
            Exit Sub
        End If

        ' When a single combined print is requested and any earlier print file name is set, the
        ' user can reuse those files (Yes goes straight to StampaTotale) or regenerate them. Every
        ' other case clears and regenerates.
        If Check_unico.Checked = True Then
            If nome_gen <> vbNullString Or nome_sint <> vbNullString Or nome_spre <> vbNullString Or nome_scon <> vbNullString Or nome_man <> vbNullString Or nome_uso <> vbNullString Then
                If MessageBox.Show("Vuoi utilizzare i file di stampa esistenti?", "Stampa Relazioni", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                    Pulisci_tutto()
                    Stampa_relazioni()
                    Exit Sub
                Else
                    StampaTotale()
                    Exit Sub
                End If
            Else
                Pulisci_tutto()
                Stampa_relazioni()
                Exit Sub
            End If

        Else
            Pulisci_tutto()
            Stampa_relazioni()
            Exit Sub
        End If


    End Sub

    Private Sub TSBStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSBStop.Click
        ' Only sets the flag. Stampa_relazioni checks it before each report, so a report that has
        ' already started still runs to its end.
        Com_Esci_C = True
    End Sub

    Private Sub TSPEsci_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TSPEsci.Click
        Me.Dispose()
    End Sub


    Private Sub Stampa_relazioni()
        ' * * * blocco di lettura chiave     *  *  *

        On Error Resume Next
        Dim CHIAVE As String = vbNullString
        Dim Buser, Bsupervisor, Badvanced As Boolean
        Leggi_Chiave(CHIAVE, Buser, Bsupervisor, Badvanced)

        ' * * * blocco di verifica chiave   *  *  *
        If Key_Bit <> Buser And Key_Stampe = Badvanced And Not Key_Trial Then
            MsgBox("          CHIAVE NON COLLEGATA!" & vbCrLf & vbCrLf &
                   "PROCEDURA IN VERSIONE DIMOSTRATIVA" & vbCrLf &
                   "                (Max 20 articoli nell'Indice)", vbExclamation, "Chiave di Protezione")
            Me.Close() : Exit Sub
        ElseIf Key_Trial Then
            MsgBox("          CHIAVE NON COLLEGATA!" & vbCrLf & vbCrLf & "PROCEDURA IN VERSIONE " & CHIAVE)
        End If


        ' Resets any earlier stop request so a new run starts fresh.
        Com_Esci_C = False

        ' If no report is selected, the method returns before any numbering or tables are built.
        If Ck_gen.Checked = 0 And Ck_Costi.Checked = 0 And Ck_si.Checked = 0 And Ck_sc.Checked = 0 And Ck_sp.Checked = 0 And Ck_mm.Checked = 0 And Ck_mu.Checked = 0 And Ck_fv.Checked = 0 And Ck_av.Checked = 0 And Ck_ar.Checked = 0 Then
            MsgBox("NON E' STATA SELEZIONATA ALCUNA RELAZIONE!", vbExclamation)
            Exit Sub
        End If

        Pulisci_label()
        ' Numbering and the general table are built before any report, since the report routines
        ' run after them.
        Crea_Numerazione()
        Crea_Tabella_GEN()
        If Not Com_Esci_C Then
            If Ck_gen.Checked Then
                cmd_gen_Click()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_Costi.Checked Then
                Stampa_Costi()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_si.Checked Then
                cmd_pi_Click()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_sc.Checked Then
                cmd_pc_Click()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_sp.Checked Then
                cmd_pp_Click()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_mm.Checked Then
                cmd_mm_Click()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_mu.Checked Then
                cmd_mu_Click()
            End If
        End If
        If Not Com_Esci_C Then
            If Ck_fv.Checked Then
                cmd_fv_Click()
            End If
        End If

        If Not Com_Esci_C Then
            ' In the second plan type, cmd_av runs before cmd_ar. Otherwise it runs after cmd_ar
            ' (see below).
            If Ck_av.Checked And flstampa_CDS Then
                cmd_av_Click()
            End If
        End If

        If Not Com_Esci_C Then
            If Ck_ar.Checked Then
                cmd_ar_Click()
            End If
        End If
        If Not flstampa_CDS Then
            If Not Com_Esci_C Then
                If Ck_av.Checked Then
                    cmd_av_Click()
                End If
            End If
        End If

        ' After a stop, the labels are cleared. The completion text is still shown below.
        If Com_Esci_C Then
            Pulisci_label()
        End If
        Lab_InStampa.Text = "Stampe Completate"
        ProgressBarStampe.Visible = False
        ' The combined document is assembled only after every selected report has run.
        If Check_unico.Checked = True Then StampaTotale()


    End Sub

    Private Sub Stampa_Costi()

        ' * * * blocco di lettura chiave     *  *  *

        On Error Resume Next
        Dim CHIAVE As String = vbNullString
        Dim Buser, Bsupervisor, Badvanced As Boolean
        Leggi_Chiave(CHIAVE, Buser, Bsupervisor, Badvanced)

        ' * * * blocco di verifica chiave   *  *  *
        If Key_Bit <> Buser And Key_Stampe = Badvanced And Not Key_Trial Then
            MsgBox("          CHIAVE NON COLLEGATA!" & vbCrLf & vbCrLf &
                   "PROCEDURA IN VERSIONE DIMOSTRATIVA" & vbCrLf &
                   "                (Max 20 articoli nell'Indice)", vbExclamation, "Chiave di Protezione")
            Me.Close() : Exit Sub
        ElseIf Key_Trial Then
            MsgBox("          CHIAVE NON COLLEGATA!" & vbCrLf & vbCrLf & "PROCEDURA IN VERSIONE " & CHIAVE)
        End If

        ' The cost table is emptied on every call, even when the dates below are missing and no
        ' new costs are written.
        STcmd = New OleDbCommand("Delete * from Stampa_Costi", pconn)
        STcmd.ExecuteNonQuery()
        ' This literal is the default Date value, so an unset start or end date leaves the table
        ' empty and skips cmd_Costi.
        If CostiDataIn = #12:00:00 AM# Or CostiDataFin = #12:00:00 AM# Then Exit Sub

        cmd_Costi()

        If Com_Esci_C Then
            Pulisci_label()
        End If

    End Sub

End Class
