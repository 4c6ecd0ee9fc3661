' Fills the rows of an RTF table template from one data row, and keeps the print-option check
' boxes and the cost-period pickers of frmStampe consistent. ColonneRiga walks the tags of the
' current template row held by OggettoRTFTag. For each tag it decodes the tag, finds the field's
' value in the row's table, has RiempiTag turn that value into printable text, writes the text
' back in place of the tag and, at the end, saves the row. RiempiTag can load a value into the ANA
' grid through Carico_167, pick one cell by position and report through posi whether the next cell
' holds text. The CheckedChanged handlers push a parent box's state down to its dependent boxes,
' and the date-picker handlers keep the cost period's start from falling after its end.
Imports DLLRTF1

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Handles cTagTab tags of the current table row. The parameters are ByRef with no type, so
    ''' they are Object. Tabella, CAMPO, posi, TabOn and TipoTab go back to the caller holding
    ''' whatever the last tag left in them. CurrentColumn must expose Table and Item(ordinal), as a
    ''' DataRow does.
    ''' </summary>
    Private Sub ColonneRiga(ByRef cTagTab, ByRef CurrentColumn, ByRef TabOn, ByRef TipoTab, ByRef Tabella, ByRef CAMPO, ByRef posi)
        Dim TabellaCorrente As String
        Dim ValueCampo As String
        Dim RigaBianca As Boolean = False
        Dim NomeTittabella As String
        Dim appo As String
        Dim k As Long
        Dim j As Integer
        Dim Riga As Integer
        Dim ExisteTag As Long
        Dim Tag1 As String
        Dim a As Long, b As Long
        Dim TabCorr As String
        Dim CRCurr As String
        Dim MaxExisteTag As Long
        Dim Risultato As Long

        ' TabCorr keeps the caller's table name, so a tag that decodes without a table name falls
        ' back to it.
        TabCorr = Tabella
        Try
            ' k runs from 1 to cTagTab, so the row's tag list is read 1-based; when cTagTab is 0
            ' the loop is skipped.
            For k = 1 To cTagTab
                Tag1 = OggettoRTFTag.TagCancCancRigaCorrenteTabella(k)
                ' A nonzero result from DecodeTag is the only thing that lets the tag be filled
                ' further down. Tabella, CAMPO and posi are passed in as variables, so the checks
                ' that follow use the values left in them after the call.
                MaxExisteTag = DecodeTag(Tag1, TabOn, TipoTab, Tabella, CAMPO, posi, a, b)
                If Tabella = "" Then Tabella = TabCorr
                ' Reset for each tag so that a value found for one tag never carries over to the
                ' next.
                ValueCampo = ""
                Try
                    ' Column names are upper-cased before the comparison while CAMPO is not, so
                    ' only an upper-case CAMPO can match. Example: column "Descrizione" matches
                    ' CAMPO "DESCRIZIONE". If no column matches, ValueCampo stays empty.
                    For Each appCol As DataColumn In CurrentColumn.Table.Columns
                        If UCase(appCol.ColumnName) = CAMPO Then
                            ' In VB a string compared with Nothing is compared with "", so a
                            ' DBNull or empty cell (both ToString to "") gives ValueCampo = "",
                            ' and any other value is converted to its string form.
                            If Not (CurrentColumn.Item(appCol.Ordinal).ToString = Nothing) Then
                                ValueCampo = CurrentColumn.Item(appCol.Ordinal)
                            Else
                                ValueCampo = ""
                            End If
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ' A failed lookup is shown and the loop carries on with ValueCampo empty.
                    MsgBox(ex.Message)
                End Try
                ' decodifico se esiste il tag

                If MaxExisteTag Then
                    ' TabOn = -2 sends the tag to Immagine with the fixed title "TABELLA",
                    ' bypassing RiempiTag and the tag replacement.
                    If TabOn = -2 Then
                        NomeTittabella = "TABELLA"
                        Immagine(Tag1, Tabella, CAMPO, ValueCampo, NomeTittabella, j)
                    Else
                        ' RiempiTag returns the printable text in CAMPO. Riga = 1 selects index 1
                        ' of ANA's second dimension when posi is positive.
                        RiempiTag(OggettoRTFTag, Tag1, Tabella, CAMPO, ValueCampo, posi, 1)

                        ' With fl_stampa = "pp", only /CLASSE_REQ tags get passed through
                        ' FormattaComeVoceIndice; in every other mode, only /NOMESUBSISTEMA tags
                        ' do. The tag is upper-cased first, so the match ignores case.
                        Select Case fl_stampa
                            Case "pp"
                                If InStr(UCase(Tag1), "/CLASSE_REQ") > 0 Then
                                    ' appo keeps the unformatted text, which is passed as the
                                    ' second argument next to it.
                                    appo = CAMPO
                                    CAMPO = OggettoRTFTag.FormattaComeVoceIndice(CStr(CAMPO), appo)
                                End If

                            Case Else
                                If InStr(UCase(Tag1), "/NOMESUBSISTEMA") > 0 Then
                                    appo = CAMPO
                                    CAMPO = OggettoRTFTag.FormattaComeVoceIndice(CStr(CAMPO), appo)
                                End If

                        End Select
                        ' Puts the final text in place of the tag in the current row; this runs
                        ' only for tags that DecodeTag accepted and whose TabOn is not -2.
                        OggettoRTFTag.SostituisciStrTagRigaCorrenteTabella(Tag1, CAMPO)
                    End If
                End If
                ' RigaBianca becomes True once any tag leaves CAMPO non-empty, because CAMPO <>
                ' Nothing is CAMPO <> "" here. The check also runs for tags DecodeTag rejected, so
                ' whatever CAMPO holds after decoding counts too.
                If CAMPO <> Nothing Then
                    RigaBianca = True
                End If
            Next

            ' A row is saved only if at least one tag left text in CAMPO, or if the row has no
            ' tags. Example: with cTagTab = 3 and all three fields empty, RigaBianca stays False
            ' and the row is not saved.
            If RigaBianca Then
                OggettoRTFTag.SalvaRigaTabellaCorrente()
            Else
                If cTagTab = 0 Then
                    OggettoRTFTag.SalvaRigaTabellaCorrente()
                End If
            End If

        Catch ex As Exception
            ' An error outside the column lookup abandons the remaining tags and skips saving the
            ' row.
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Sets CAMPO to the text for one tag along one of two paths. A tag that stands for the table
    ''' itself takes the table name. Otherwise ValueCampo is passed through SostituisciCR and, when
    ''' posi is a positive number, reduced first to one cell of ANA.
    ''' </summary>
    Private Sub RiempiTag(ByVal OggettoRTFTag As RtfTagProducer, ByRef Tag1 As String, ByRef Tabella As String, ByRef CAMPO As String, ByRef ValueCampo As String, ByRef posi As String, ByRef Riga As Integer)
        Dim Appo As String
        Dim ApponTag As String

        On Error GoTo errore

        Appo = ""
        ApponTag = ""

        ' And binds tighter than Or, so this reads: Tabella empty, or (the tag without spaces
        ' equals #Tabella# and CAMPO empty). Example: Tag1 "# T1 #", Tabella "T1", CAMPO "" gives
        ' "#T1#", a match, so CAMPO becomes "T1" before Estrae_DVT and SostituisciCR.
        If Tabella = "" Or _
            "#" & Tabella & "#" = Replace(Tag1, " ", "") And CAMPO = "" Then
            If CAMPO = "" Then CAMPO = Tabella
            CAMPO = Estrae_DVT(CAMPO)
            Appo = SostituisciCR(CAMPO)
            CAMPO = Appo
            Exit Sub
        End If

        ' Past the table check, the column value replaces whatever CAMPO held; an empty value
        ' leaves CAMPO empty.
        Appo = ValueCampo

        If Appo <> "" Then
            ' Val reads only the leading number of posi, so a non-numeric posi counts as 0 and the
            ' whole value is used. A positive posi indexes ANA's first dimension, which the ReDim
            ' sizes to 0..20 by 0..10.
            If Val(posi) > 0 Then
                ReDim ANA(20, 10)
                ' ApponTag is still empty here, so Replace leaves the text as it is and the line
                ' only appends a trailing "|".
                Appo = Replace(Appo, ApponTag, "|", 1, -1, CompareMethod.Binary) & "|" & ApponTag
                Carico_167(Appo, ANA, 1)
                ' Example: posi "3" with Riga 1 reads ANA(3, 1).
                Appo = ANA(Val(posi), Riga)

                'INSERITO PER CELLE VUOTE
                Appo = SostituisciCR(Appo)
                ' If the cell at the same posi and the next Riga holds text, posi is set to "-1".
                ' Because posi is ByRef here and in ColonneRiga, the caller receives that value.
                If UBound(ANA, 2) > Riga Then
                    If ANA(Val(posi), Riga + 1) <> "" Then
                        posi = "-1"
                    End If
                End If
                ' Shrinks ANA to a single element once the cell has been read.
                ReDim ANA(0, 0)
            Else
                Appo = SostituisciCR(Appo)
            End If
        End If
        CAMPO = Appo
        Exit Sub
' Every error empties Appo and resumes at the next statement, so the sub carries on with whatever
' CAMPO holds at that point. Error 94 (invalid use of Null) is passed over without a message. Error 3265
' is reported as a wrong field named by the tag.
errore:
        Appo = ""
        If Err.Number = 3265 Then
            MsgBox("Attenzione campo " & Tag1 & " non corretto !", MsgBoxStyle.Critical)
            Resume Next
        ElseIf Err.Number = 94 Then
            Resume Next
        Else
            MsgBox(Err.Description)
            Resume Next
        End If
    End Sub

    ''' <summary>
    ''' Gives the three section boxes the same state. Each one that actually changes fires its own
    ''' CheckedChanged, which in turn checks and enables, or unchecks and disables, its dependent
    ''' boxes. The result labels are cleared on every change.
    ''' </summary>
    Private Sub Ck_pm_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_pm.CheckedChanged
        If Ck_pm.Checked = True Then
            Ck_si.Checked = True
            Ck_sc.Checked = True
            Ck_sp.Checked = True
        Else
            Ck_si.Checked = False
            Ck_sc.Checked = False
            Ck_sp.Checked = False
        End If
        Lab_si.Text = Nothing
        Lab_sp.Text = Nothing
        Lab_sc.Text = Nothing
    End Sub

    ''' <summary>
    ''' A dependent box follows its parent in both Checked and Enabled, so it can be ticked only
    ''' while the parent is ticked.
    ''' </summary>
    Private Sub Ck_si_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_si.CheckedChanged
        If Ck_si.Checked = False Then
            Ck_si_des.Checked = False
            Ck_si_des.Enabled = False
        Else
            Ck_si_des.Checked = True
            Ck_si_des.Enabled = True
        End If
        Lab_si.Text = Nothing
        Lab_sp.Text = Nothing
        Lab_sc.Text = Nothing
    End Sub

    Private Sub Ck_sc_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_sc.CheckedChanged
        If Ck_sc.Checked = False Then
            Ck_sc_des.Checked = False
            Ck_sc_des.Enabled = False
        Else
            Ck_sc_des.Checked = True
            Ck_sc_des.Enabled = True
        End If
        Lab_si.Text = Nothing
        Lab_sp.Text = Nothing
        Lab_sc.Text = Nothing
    End Sub

    ''' <summary>
    ''' Changing Ck_sp_co here also fires Ck_sp_co_CheckedChanged, which sets Ck_sp_co_des once more
    ''' to the same state.
    ''' </summary>
    Private Sub Ck_sp_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_sp.CheckedChanged
        If Ck_sp.Checked = False Then
            Ck_sp_rq_des.Checked = False
            Ck_sp_rq_des.Enabled = False
            Ck_sp_rq_pre.Checked = False
            Ck_sp_rq_pre.Enabled = False
            Ck_sp_rq_nor.Checked = False
            Ck_sp_rq_nor.Enabled = False
            Ck_sp_co.Checked = False
            Ck_sp_co.Enabled = False
            Ck_sp_co_des.Checked = False
            Ck_sp_co_des.Enabled = False
        Else
            Ck_sp_rq_des.Checked = True
            Ck_sp_rq_des.Enabled = True
            Ck_sp_rq_pre.Checked = True
            Ck_sp_rq_pre.Enabled = True
            Ck_sp_rq_nor.Checked = True
            Ck_sp_rq_nor.Enabled = True
            Ck_sp_co.Checked = True
            Ck_sp_co.Enabled = True
            Ck_sp_co_des.Checked = True
            Ck_sp_co_des.Enabled = True
        End If
        Lab_si.Text = Nothing
        Lab_sp.Text = Nothing
        Lab_sc.Text = Nothing
    End Sub

    ''' <summary>
    ''' Unlike the section handlers, this one leaves the result labels untouched.
    ''' </summary>
    Private Sub Ck_sp_co_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_sp_co.CheckedChanged
        If Ck_sp_co.Checked = False Then
            Ck_sp_co_des.Checked = False
            Ck_sp_co_des.Enabled = False
        Else
            Ck_sp_co_des.Checked = True
            Ck_sp_co_des.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Same cascade for the Ck_mm group; changing Ck_mm_co also fires its own handler for its three
    ''' dependent boxes. Only Lab_mm is cleared.
    ''' </summary>
    Private Sub Ck_mm_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_mm.CheckedChanged
        If Ck_mm.Checked = False Then
            Ck_mm_rq_des.Checked = False
            Ck_mm_rq_des.Enabled = False
            Ck_mm_rq_nor.Checked = False
            Ck_mm_rq_nor.Enabled = False
            Ck_mm_an_des.Checked = False
            Ck_mm_an_des.Enabled = False
            Ck_mm_co.Checked = False
            Ck_mm_co.Enabled = False
            Ck_mm_co_des.Checked = False
            Ck_mm_co_des.Enabled = False
            Ck_mm_co_ut.Checked = False
            Ck_mm_co_ut.Enabled = False
            Ck_mm_co_dit.Checked = False
            Ck_mm_co_dit.Enabled = False
            Ck_mm_in_des.Checked = False
            Ck_mm_in_des.Enabled = False
            Ck_mm_in_ut.Checked = False
            Ck_mm_in_ut.Enabled = False
            Ck_mm_in_dit.Checked = False
            Ck_mm_in_dit.Enabled = False
            Ck_mm_imm.Checked = False
            Ck_mm_imm.Enabled = False
        Else
            Ck_mm_rq_des.Checked = True
            Ck_mm_rq_des.Enabled = True
            Ck_mm_rq_nor.Checked = True
            Ck_mm_rq_nor.Enabled = True
            Ck_mm_an_des.Checked = True
            Ck_mm_an_des.Enabled = True
            Ck_mm_co.Checked = True
            Ck_mm_co.Enabled = True
            Ck_mm_co_des.Checked = True
            Ck_mm_co_des.Enabled = True
            Ck_mm_co_ut.Checked = True
            Ck_mm_co_ut.Enabled = True
            Ck_mm_co_dit.Checked = True
            Ck_mm_co_dit.Enabled = True
            Ck_mm_in_des.Checked = True
            Ck_mm_in_des.Enabled = True
            Ck_mm_in_ut.Checked = True
            Ck_mm_in_ut.Enabled = True
            Ck_mm_in_dit.Checked = True
            Ck_mm_in_dit.Enabled = True
            Ck_mm_imm.Checked = True
            Ck_mm_imm.Enabled = True
        End If
        Lab_mm.Text = Nothing
    End Sub

    Private Sub Ck_mm_co_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_mm_co.CheckedChanged
        If Ck_mm_co.Checked = False Then
            Ck_mm_co_des.Checked = False
            Ck_mm_co_des.Enabled = False
            Ck_mm_co_ut.Checked = False
            Ck_mm_co_ut.Enabled = False
            Ck_mm_co_dit.Checked = False
            Ck_mm_co_dit.Enabled = False
        Else
            Ck_mm_co_des.Checked = True
            Ck_mm_co_des.Enabled = True
            Ck_mm_co_ut.Checked = True
            Ck_mm_co_ut.Enabled = True
            Ck_mm_co_dit.Checked = True
            Ck_mm_co_dit.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only Lab_mu is cleared here.
    ''' </summary>
    Private Sub Ck_mu_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_mu.CheckedChanged
        If Ck_mu.Checked = False Then
            Ck_mu_des.Checked = False
            Ck_mu_des.Enabled = False
            Ck_mu_imm.Checked = False
            Ck_mu_imm.Enabled = False
        Else
            Ck_mu_des.Checked = True
            Ck_mu_des.Enabled = True
            Ck_mu_imm.Checked = True
            Ck_mu_imm.Enabled = True
        End If
        Lab_mu.Text = Nothing
    End Sub

    ''' <summary>
    ''' Same parent-and-child rule as the other groups: the three detail boxes take Ck_av_co's
    ''' checked and enabled state.
    ''' </summary>
    Private Sub Ck_av_co_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_av_co.CheckedChanged
        If Ck_av_co.Checked = False Then
            Ck_av_co_des.Checked = False
            Ck_av_co_des.Enabled = False
            Ck_av_co_ut.Checked = False
            Ck_av_co_ut.Enabled = False
            Ck_av_co_dit.Checked = False
            Ck_av_co_dit.Enabled = False
        Else
            Ck_av_co_des.Checked = True
            Ck_av_co_des.Enabled = True
            Ck_av_co_ut.Checked = True
            Ck_av_co_ut.Enabled = True
            Ck_av_co_dit.Checked = True
            Ck_av_co_dit.Enabled = True
        End If
    End Sub

    Private Sub Ck_av_in_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_av_in.CheckedChanged
        If Ck_av_in.Checked = False Then
            Ck_av_in_des.Checked = False
            Ck_av_in_des.Enabled = False
            Ck_av_in_ut.Checked = False
            Ck_av_in_ut.Enabled = False
            Ck_av_in_dit.Checked = False
            Ck_av_in_dit.Enabled = False
        Else
            Ck_av_in_des.Checked = True
            Ck_av_in_des.Enabled = True
            Ck_av_in_ut.Checked = True
            Ck_av_in_ut.Enabled = True
            Ck_av_in_dit.Checked = True
            Ck_av_in_dit.Enabled = True
        End If
    End Sub

    Private Sub Ck_ar_co_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_ar_co.CheckedChanged
        If Ck_ar_co.Checked = False Then
            Ck_ar_co_des.Checked = False
            Ck_ar_co_des.Enabled = False
            Ck_ar_co_ut.Checked = False
            Ck_ar_co_ut.Enabled = False
            Ck_ar_co_dit.Checked = False
            Ck_ar_co_dit.Enabled = False
        Else
            Ck_ar_co_des.Checked = True
            Ck_ar_co_des.Enabled = True
            Ck_ar_co_ut.Checked = True
            Ck_ar_co_ut.Enabled = True
            Ck_ar_co_dit.Checked = True
            Ck_ar_co_dit.Enabled = True
        End If
    End Sub

    Private Sub Ck_ar_in_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_ar_in.CheckedChanged
        If Ck_ar_in.Checked = False Then
            Ck_ar_in_des.Checked = False
            Ck_ar_in_des.Enabled = False
            Ck_ar_in_ut.Checked = False
            Ck_ar_in_ut.Enabled = False
            Ck_ar_in_dit.Checked = False
            Ck_ar_in_dit.Enabled = False
        Else
            Ck_ar_in_des.Checked = True
            Ck_ar_in_des.Enabled = True
            Ck_ar_in_ut.Checked = True
            Ck_ar_in_ut.Enabled = True
            Ck_ar_in_dit.Checked = True
            Ck_ar_in_dit.Enabled = True
        End If
    End Sub

    Private Sub Ck_fv_co_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_fv_co.CheckedChanged
        If Ck_fv_co.Checked = False Then
            Ck_fv_co_des.Checked = False
            Ck_fv_co_des.Enabled = False
            Ck_fv_co_ut.Checked = False
            Ck_fv_co_ut.Enabled = False
            Ck_fv_co_dit.Checked = False
            Ck_fv_co_dit.Enabled = False
        Else
            Ck_fv_co_des.Checked = True
            Ck_fv_co_des.Enabled = True
            Ck_fv_co_ut.Checked = True
            Ck_fv_co_ut.Enabled = True
            Ck_fv_co_dit.Checked = True
            Ck_fv_co_dit.Enabled = True
        End If
    End Sub

    Private Sub Ck_fv_in_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_fv_in.CheckedChanged
        If Ck_fv_in.Checked = False Then
            Ck_fv_in_des.Checked = False
            Ck_fv_in_des.Enabled = False
            Ck_fv_in_ut.Checked = False
            Ck_fv_in_ut.Enabled = False
            Ck_fv_in_dit.Checked = False
            Ck_fv_in_dit.Enabled = False
        Else
            Ck_fv_in_des.Checked = True
            Ck_fv_in_des.Enabled = True
            Ck_fv_in_ut.Checked = True
            Ck_fv_in_ut.Enabled = True
            Ck_fv_in_dit.Checked = True
            Ck_fv_in_dit.Enabled = True
        End If
    End Sub

    Private Sub Ck_fv_an_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_fv_an.CheckedChanged
        If Ck_fv_an.Checked = False Then
            Ck_fv_an_des.Checked = False
            Ck_fv_an_des.Enabled = False
        Else
            Ck_fv_an_des.Checked = True
            Ck_fv_an_des.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Any change of Ck_fv sets Ck_fv_des to match, but in both directions it unchecks the co, in
    ''' and imm boxes. Unchecking Ck_fv_co and Ck_fv_in fires their handlers, which disable their
    ''' detail boxes, and re-checking Ck_fv does not tick them again.
    ''' </summary>
    Private Sub Ck_fv_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_fv.CheckedChanged
        If Ck_fv.Checked = True Then
            Ck_fv_des.Checked = True
        Else
            Ck_fv_des.Checked = False
        End If
        Ck_fv_co.Checked = False
        Ck_fv_in.Checked = False
        Ck_fv_imm.Checked = False
    End Sub

    ''' <summary>
    ''' In both directions the three sub-boxes are cleared and must be ticked again by hand; the
    ''' state of Ck_av itself is not read.
    ''' </summary>
    Private Sub Ck_av_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_av.CheckedChanged
        Ck_av_co.Checked = False
        Ck_av_in.Checked = False
        Ck_av_imm.Checked = False
    End Sub

    ''' <summary>
    ''' Same as Ck_av: any change clears the co, in and imm boxes, and the co and in handlers then
    ''' disable their detail boxes.
    ''' </summary>
    Private Sub Ck_ar_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_ar.CheckedChanged
        Ck_ar_co.Checked = False
        Ck_ar_in.Checked = False
        Ck_ar_imm.Checked = False
    End Sub

    ''' <summary>
    ''' Both branches read the two pickers into CostiDataIn and CostiDataFin, so the period holds
    ''' the pickers' current values whether or not they are shown.
    ''' </summary>
    Private Sub Ck_Costi_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Ck_Costi.CheckedChanged
        If Ck_Costi.Checked = True Then
            Label_DI.Visible = True
            DTP_DI.Visible = True
            CostiDataIn = DTP_DI.Value
            Label_DF.Visible = True
            DTP_DF.Visible = True
            CostiDataFin = DTP_DF.Value
        Else
            Label_DI.Visible = False
            DTP_DI.Visible = False
            CostiDataIn = DTP_DI.Value
            Label_DF.Visible = False
            DTP_DF.Visible = False
            CostiDataFin = DTP_DF.Value
        End If
        Lab_Costi.Text = Nothing
    End Sub

    ''' <summary>
    ''' Only the date parts are compared, so times are ignored and a same-day range (0) is accepted.
    ''' Example: end on the 10th and start set to the 12th gives -2, so the warning appears and the
    ''' start resets to today; when that reset changes the value it raises ValueChanged again and
    ''' the check runs once more.
    ''' </summary>
    Private Sub DTP_DI_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DTP_DI.ValueChanged
        CostiDataIn = DTP_DI.Value
        DeltaCosti = (CostiDataFin.Date - CostiDataIn.Date).Days
        If DeltaCosti < 0 Then
            MessageBox.Show("La Data finale deve essere maggiore di quella iniziale!", "MaintPro - Errore", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DTP_DI.Value = Date.Today
        End If
    End Sub

    ''' <summary>
    ''' Same check as for the start date: an end date before CostiDataIn is replaced by today and
    ''' checked again through this same event.
    ''' </summary>
    Private Sub DTP_DF_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles DTP_DF.ValueChanged
        CostiDataFin = DTP_DF.Value
        DeltaCosti = (CostiDataFin.Date - CostiDataIn.Date).Days
        If DeltaCosti < 0 Then
            MessageBox.Show("La Data finale deve essere maggiore di quella iniziale!", "MaintPro - Errore", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            DTP_DF.Value = Date.Today
        End If
    End Sub

End Class
