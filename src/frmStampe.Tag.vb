' Builds RTF print files from templates. Each print routine copies a fixed RTF template to an
' output file named after Opera_Stampa and sets fl_stampa. It then builds its print table and
' passes the copy to MIANORtfTag, which reopens it through a DLLRTF1.RtfTagProducer and runs
' Ciclo_Sui_Tag over its ## tags. Ciclo_Sui_Tag parses each tag with DecodeTag: table tags go to
' RiempiTabella or RiempiTabella_M according to fl_stampa, and every other tag gets one column
' value from the first row of the table it names. OggettoRTFTag, fl_stampa and the ANA array are
' shared across these methods, so fl_stampa must be set before MIANORtfTag is called.
Imports DLLRTF1

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Costs print: uses the NTC template when flstampa_CDS is set and the RTF one otherwise, and
    ''' runs with fl_stampa "pi", so its table tags go through RiempiTabella rather than
    ''' RiempiTabella_M.
    ''' </summary>
    Private Sub cmd_Costi()
        ' Any failure jumps to the handler, including FileCopy onto an output file that is still
        ' open elsewhere; the handler only shows the "close the RTF file" message, and Lab_Costi
        ' is not made visible.
        On Error GoTo Errore

        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")
        If flstampa_CDS Then
            NomefileIN = AppPath + "Template\stampaNTC_Costi.RTF"
        Else
            NomefileIN = AppPath + "Template\stampaRTF_Costi.RTF"
        End If
        Nomefile = MyPath + Opera_Stampa + "_costi.RTF"

        Lab_InStampa.Text = "File in stampa: ... costi.rtf"
        System.Windows.Forms.Application.DoEvents()
        ' FileCopy overwrites the previous output, so every run starts again from the untouched
        ' template with all its tags in place.
        FileCopy(NomefileIN, Nomefile)
        nome_cost = Nomefile
        fl_stampa = "pi"

        ' Runs before MIANORtfTag, so whatever it prepares is already in place when the tags read
        ' the database.
        Crea_Tabella_Costi()

        MIANORtfTag(Nomefile)
        ' Unlike the other routines, this label has no length check on the file name.
        Lab_Costi.Text = MyLeft(Nomefile, 3) + " ... \" + Opera_Stampa + "_costi.RTF"
        Lab_Costi.Visible = True
        OggettoRTFTag = Nothing
        System.Windows.Forms.Application.DoEvents()
        Exit Sub

Errore: ' Handle exceptions.
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence as cmd_Costi, but with the fv template and fl_stampa "fv", which sends table
    ''' tags to RiempiTabella_M.
    ''' </summary>
    Private Sub cmd_fv_Click()
        On Error GoTo Errore

        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")
        NomefileIN = AppPath + "Template\stampaRTF_fv.RTF"
        Nomefile = MyPath + Opera_Stampa + "_fv.RTF"

        Lab_InStampa.Text = "File in stampa: ... fv.rtf"
        System.Windows.Forms.Application.DoEvents()
        FileCopy(NomefileIN, Nomefile)
        nome_fivi = Nomefile
        fl_stampa = "fv"

        Crea_Tabella_FV()

        MIANORtfTag(Nomefile)

        ' The suffix "_fv.RTF" is 7 characters, which matches the 7 passed to MyRight. For
        ' example, a 14-character Opera_Stampa gives 21 > 20 and takes the short form.
        If Len(Opera_Stampa + "_fv.RTF") > 20 Then
            Lab_FV.Text = MyLeft(Nomefile, 3) + " ... " + MyRight(Opera_Stampa + "_fv.RTF", 7)
        Else
            Lab_FV.Text = MyLeft(Nomefile, 3) + " ... \" + Opera_Stampa + "_fv.RTF"
        End If
        Lab_FV.Visible = True
        OggettoRTFTag = Nothing
        System.Windows.Forms.Application.DoEvents()
        Exit Sub

Errore: ' Handle exceptions.
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence as cmd_fv_Click, with the av template, fl_stampa "av" and output path kept in
    ''' nome_arve.
    ''' </summary>
    Private Sub cmd_av_Click()
        On Error GoTo Errore

        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")
        NomefileIN = AppPath + "Template\stampaRTF_av.RTF"
        Nomefile = MyPath + Opera_Stampa + "_av.RTF"

        Lab_InStampa.Text = "File in stampa: ... av.rtf"
        System.Windows.Forms.Application.DoEvents()
        FileCopy(NomefileIN, Nomefile)
        nome_arve = Nomefile
        fl_stampa = "av"

        Crea_Tabella_AV()

        MIANORtfTag(Nomefile)

        If Len(Opera_Stampa + "_av.RTF") > 20 Then
            Lab_AV.Text = MyLeft(Nomefile, 3) + " ... " + MyRight(Opera_Stampa + "_av.RTF", 7)
        Else
            Lab_AV.Text = MyLeft(Nomefile, 3) + " ... \" + Opera_Stampa + "_av.RTF"
        End If
        Lab_AV.Visible = True
        OggettoRTFTag = Nothing
        System.Windows.Forms.Application.DoEvents()
        Exit Sub

Errore: ' Handle exceptions.
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence as cmd_fv_Click, with the ar template, fl_stampa "ar" and output path kept in
    ''' nome_quar.
    ''' </summary>
    Private Sub cmd_ar_Click()
        On Error GoTo Errore

        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")
        NomefileIN = AppPath + "Template\stampaRTF_ar.RTF"
        Nomefile = MyPath + Opera_Stampa + "_ar.RTF"

        Lab_InStampa.Text = "File in stampa: ... ar.rtf"
        System.Windows.Forms.Application.DoEvents()
        FileCopy(NomefileIN, Nomefile)
        nome_quar = Nomefile
        fl_stampa = "ar"

        Crea_Tabella_AR()

        MIANORtfTag(Nomefile)

        If Len(Opera_Stampa + "_ar.RTF") > 20 Then
            Lab_AR.Text = MyLeft(Nomefile, 3) + " ... " + MyRight(Opera_Stampa + "_ar.RTF", 7)
        Else
            Lab_AR.Text = MyLeft(Nomefile, 3) + " ... \" + Opera_Stampa + "_ar.RTF"
        End If
        Lab_AR.Visible = True
        OggettoRTFTag = Nothing
        System.Windows.Forms.Application.DoEvents()
        Exit Sub

Errore: ' Handle exceptions.
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub
    ''' <summary>
    ''' The caller has already copied the template to Nome, so passing Nome as both source and
    ''' destination makes the tags get replaced in that copy. This replaces the producer created by
    ''' the caller, and Ciclo_Sui_Tag works on the one opened here.
    ''' </summary>
    Private Sub MIANORtfTag(ByVal Nome As String)
        ' Crea un nuovo oggetto RtfTagProducer.  
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")

        ' Imposta i parametri del produttore di tag: il nome del file template 
        ' e il nome del nuovo file RTF da produrre. 
        If OggettoRTFTag.NuovoFileXML(Nome, Nome) = False Then
            ' Se l'attivazione del file fallisce, emette un segnale acustico.
            OggettoRTFTag = Nothing
            Beep()

            Nome = ""
        Else
            UCase(Nome)

            ' Crea il file di testo RTF
            Ciclo_Sui_Tag()
            ' Closes the file only after every tag has been processed; on the failure branch no
            ' tags are touched.
            OggettoRTFTag.ChiudiFile(True)
            OggettoRTFTag = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Visits the ## tags in the order the producer numbers them, from 1 to the count it reports.
    ''' It dispatches table tags to the table fillers and fills every other tag, #IMMAGINE ones
    ''' included, from a single database value.
    ''' </summary>
    Private Sub Ciclo_Sui_Tag()
        Dim QUERY As String
        Dim Tabella, CAMPO, filtro As String
        Dim posi As String = ""
        Dim TabOn As Integer
        Dim TipoTab As String = ""
        Dim WidthI, HeightI As Long

        Dim Valore_Campo As String
        Dim UltimoPagina, I As Long
        Dim OkTag As Long

        UltimoPagina = OggettoRTFTag.TrovaTagsCancellettoCancelletto
        For I = 1 To UltimoPagina
            filtro = OggettoRTFTag.TagCancellettoCancelletto(I)
            ' DecodeTag returns -1 (True) for any non-empty tag and 0 for an empty one, so empty
            ' tags are skipped.
            OkTag = DecodeTag(filtro, TabOn, TipoTab, Tabella, CAMPO, posi, WidthI, HeightI)
            If OkTag Then

                If (TabOn = -1) Then
                    ' Only these six modes use RiempiTabella_M. Every other mode, such as "pi"
                    ' from cmd_Costi or "pp", uses RiempiTabella.
                    If fl_stampa = "mu" Or fl_stampa = "mm" Or fl_stampa = "gen" Or fl_stampa = "fv" Or fl_stampa = "av" Or fl_stampa = "ar" Then
                        RiempiTabella_M(OggettoRTFTag, filtro, TipoTab, Tabella)
                    Else
                        RiempiTabella(OggettoRTFTag, filtro, TipoTab, Tabella)
                    End If

                Else
                    ' The ORDER BY decides which record is row 0, and only row 0 is read below, so
                    ' changing the ordering changes the printed value.
                    If Tabella = "STAMPA_TEMP" Then
                        QUERY = "Select * from " & Tabella & " order by nsubsistema, ncompo, nscheda"
                    Else
                        If (Tabella = "STAMPA_GEN") Or (Tabella = "STAMPA_SOG") Then
                            QUERY = "Select * from " & Tabella & " order by IDKey"
                        Else
                            If (Tabella = "STAMPA_TESTATA") Or (Tabella = "STAMPA_COSTI") Then
                                QUERY = "Select * from " & Tabella
                            Else
                                If (Tabella = "FABBRICATI") Then
                                    ' OleDb placeholders are positional, so the "?" gets its value
                                    ' from the single parameter added next, whatever name it is
                                    ' given.
                                    QUERY = "Select * from " & Tabella & " where idfabbricato=?"
                                Else
                                    QUERY = "Select * from " & Tabella & " order by idinserimento"
                                End If
                            End If
                        End If
                    End If
                    Valore_Campo = Nothing
                    Dim adapter As OleDb.OleDbDataAdapter = New OleDb.OleDbDataAdapter(QUERY, pconn)
                    If (Tabella = "FABBRICATI") Then adapter.SelectCommand.Parameters.AddWithValue("@idfabbricato", Opera)
                    Dim dTable As DataTable = New DataTable
                    Dim cmdbuild As OleDb.OleDbCommandBuilder = New OleDb.OleDbCommandBuilder(adapter)
                    Dim bs As BindingSource = New BindingSource
                    adapter.Fill(dTable)
                    bs.DataSource = dTable
                    Try
                        ' Loop throgh each column that you retrived from database table
                        For Each col As DataColumn In dTable.Columns
                            ' CAMPO is already upper-case from DecodeTag, so the column match
                            ' ignores case. The first matching column wins, and if none matches
                            ' Valore_Campo stays Nothing.
                            If UCase(col.ColumnName) = CAMPO Then
                                ' With no rows, Rows(0) throws. The catch shows the message and
                                ' RiempiTag still runs with Valore_Campo as Nothing.
                                Valore_Campo = dTable.Rows(0).Item(col.Ordinal).ToString
                                Exit For
                            End If
                        Next
                    Catch ex As Exception
                        MsgBox(ex.Message)
                    End Try

                    Call RiempiTag(OggettoRTFTag, filtro, Tabella, CAMPO, Valore_Campo, posi, 1)

                    With ProgressBarStampe
                        .PerformStep()
                        ' Resets to 1 on reaching Maximum so the bar keeps moving however many
                        ' tags there are. For example, with Maximum 100 the 100th step puts it
                        ' back to 1.
                        If .Value = .Maximum Then .Value = 1
                    End With

                    ' Runs after RiempiTag has used the tag text in filtro.
                    OggettoRTFTag.SostituisciStrTag(filtro, CAMPO)

                    ' Com_Esci_C is checked only after field tags; table tags never stop the loop.
                    If Com_Esci_C Then Exit For

                    adapter.Dispose()
                    dTable.Dispose()
                    cmdbuild.Dispose()
                    bs.Dispose()
                End If

            End If
        Next

    End Sub
    ''' <summary>
    ''' Parses one tag into table type, table, field, position and image size through the ByRef
    ''' arguments.
    ''' </summary>
    Private Function DecodeTag(ByRef Tag1 As String, ByRef TabOn As Integer, ByRef TipoTab As String, ByRef Tabella As String, ByRef CAMPO As String, ByRef posi As String, ByRef WidthI As Long, ByRef HeightI As Long) As Long

        Dim APPOGGIO As String
        Dim conta As Integer

        ' All outputs are reset first, so an empty tag leaves nothing from the previous tag.
        TabOn = 0 : TipoTab = "" : Tabella = "" : CAMPO = "" : posi = "" : DecodeTag = 0
        WidthI = 0 : HeightI = 0

        If Tag1 = "" Then Exit Function
        ' Upper-casing and removing spaces makes the keywords and field names match regardless of
        ' case and spacing.
        APPOGGIO = UCase(Tag1)
        APPOGGIO = Replace(APPOGGIO, " ", "")

        If InStr(APPOGGIO, "#TABELLA") > 0 Then
            TabOn = -1
            APPOGGIO = Estrae_Stringa(APPOGGIO, "#TABELLA", "")
        ElseIf InStr(APPOGGIO, "#IMMAGINE") > 0 Then
            TabOn = -2
            APPOGGIO = Estrae_Stringa(APPOGGIO, "#IMMAGINE", "")
        End If

        ' # and / are both turned into |, so the two characters are treated alike as separators.
        APPOGGIO = Replace(APPOGGIO, "#", "|")
        APPOGGIO = Replace(APPOGGIO, "/", "|") & vbCrLf
        ' ReDim without Preserve clears ANA, so no fields carry over from the previous tag.
        ReDim ANA(10, 1)
        Call Carico_167(APPOGGIO, ANA, 1)

        conta = 0
        ' For table tags, slot 1 holds the table type and shifts the rest by one: table in 2,
        ' field in 3, position in 4. Otherwise table is in 1, field in 2 and position in 3.
        If TabOn = -1 Then
            TipoTab = Trim(ANA(1, 1))
            conta = 1
        End If
        ' Width and height come from slots 3 and 4, so for image tags posi reads the same slot as
        ' the width. Val turns non-numeric text into 0.
        If TabOn = -2 Then
            WidthI = CLng(Val(ANA(3, 1)))
            HeightI = CLng(Val(ANA(4, 1)))
        End If

        Tabella = Trim(ANA(1 + conta, 1))
        CAMPO = Trim(ANA(2 + conta, 1))
        posi = ANA(3 + conta, 1)

        DecodeTag = -1

    End Function

    ''' <summary>
    ''' Fills a table tag. Type "D" repeats template rows for each database record, and type "F"
    ''' only opens a fixed table and reads its tag count.
    ''' </summary>
    Private Sub RiempiTabella(ByVal OggettoRTFTag As RtfTagProducer, ByVal TagTabella As String, ByVal TipoTab As String, ByVal Tabella As String)

        Dim adapter As New OleDb.OleDbDataAdapter
        Dim dTable As New DataTable
        Dim cmdbuild As New OleDb.OleDbCommandBuilder(adapter)
        Dim bs As New BindingSource

        Dim QUERY, Class_req, precl_r, subsistema_r, precs_r, compo_r, precc_r, scheda_r, precsc_r As String
        Dim requisito_t, requisito_t1 As String

        Dim NR_Tag_Canc As Long
        Dim TabOn, I, J, NL As Integer
        Dim Pos_tag As Long
        Dim APPOGGIO As String = ""
        Dim colvuota1 As String = ""
        Dim dr As DataRow
        Dim UltimoRecord As Integer

        Dim Tabella2 As String = ""
        Dim xAPPOGGIO As String = ""
        Dim nr_tags As Long
        ' Decodes the tag again to get its field and position, which are passed to ColonneRiga as
        ' APPOGGIO and xAPPOGGIO. The literal zeros go to the ByRef size arguments as temporaries.
        Call DecodeTag(TagTabella, TabOn, colvuota1, Tabella2, APPOGGIO, xAPPOGGIO, 0, 0)
        NL = 1
        Try
            Select Case TipoTab
                Case "D"

                    ' Pos_tag is the last template row. Each record emits rows nr_igu to
                    ' Pos_tag-1, and row Pos_tag is written once after all records.
                    Pos_tag = OggettoRTFTag.ApriTabellaTag(TagTabella)

                    If Tabella = "STAMPA_TEMP" Then
                        If fl_stampa = "pp" Then
                            QUERY = "Select * from " & Tabella & " order by IDKey, nbottone"
                        Else
                            QUERY = "Select * from " & Tabella & " order by nsubsistema, ncompo, nscheda, nbottone"
                        End If
                    Else
                        QUERY = "Select * from " & Tabella & " order by idinserimento"
                    End If

                    adapter = New System.Data.OleDb.OleDbDataAdapter(QUERY, pconn)
                    adapter.Fill(dTable)
                    bs.DataSource = dTable

                    ' Template row 1 is written once, before any record.
                    OggettoRTFTag.TipoRigaTabellaCorrente(1)
                    OggettoRTFTag.SalvaRigaTabellaCorrente()

                    ' With no records, the table is reopened and EliminaChiudiTabella is called,
                    ' so no data rows are produced.
                    If bs.Count = 0 Then

                        Pos_tag = OggettoRTFTag.ApriTabellaTag(TagTabella)
                        OggettoRTFTag.EliminaChiudiTabella()

                    Else
                        bs.MoveFirst()

                        dr = dTable.Rows(bs.Position())

                        With dr
                            If Tabella = "STAMPA_TEMP" Then

                                Select Case fl_stampa
                                    Case "pp"
                                        Class_req = .Item("Classe_Req").ToString
                                        subsistema_r = .Item("nsubsistema").ToString
                                        compo_r = .Item("ncompo").ToString
                                        scheda_r = .Item("nscheda").ToString

                                        requisito_t = .Item("requisito_T").ToString
                                    Case Else
                                        subsistema_r = .Item("nsubsistema").ToString
                                        compo_r = .Item("ncompo").ToString
                                        scheda_r = .Item("nscheda").ToString

                                End Select
                                ' The starting values "0" and Nothing mean the first record
                                ' usually matches no key, so nr_igu stays 2 unless a key is
                                ' literally "0".
                                precl_r = Nothing
                                precs_r = "0"
                                precc_r = "0"
                                precsc_r = "0"
                                requisito_t1 = Nothing
                            End If
                        End With

                        For I = 1 To bs.Count
                            dr = dTable.Rows(bs.Position())

                            With dr
                                ' nr_igu is the first template row emitted for this record. Rows
                                ' from 2 to nr_igu-1 are skipped when keys repeat the previous
                                ' record, so those rows print only when a key changes.
                                Dim nr_igu As Long = 2

                                If Tabella = "STAMPA_TEMP" Then
                                    Select Case fl_stampa
                                        Case "pi"
                                            ' Example: previous keys (1,2,3) and current (1,2,5)
                                            ' give 4, then 6, but not 7, so rows 6 onward are
                                            ' emitted.
                                            If subsistema_r = precs_r Then nr_igu = 4
                                            If subsistema_r = precs_r And compo_r = precc_r Then nr_igu = 6
                                            If subsistema_r = precs_r And compo_r = precc_r And scheda_r = precsc_r Then nr_igu = 7

                                        Case "pp"
                                            ' Within the same Classe_Req, the most specific match
                                            ' wins: same requisito_T and component gives 13, same
                                            ' component 9, same subsystem 8, otherwise 6. A new
                                            ' class restarts at 2.
                                            If Class_req = precl_r Then
                                                nr_igu = 6
                                                If requisito_t = requisito_t1 And compo_r = precc_r Then
                                                    nr_igu = 13
                                                Else
                                                    If compo_r = precc_r Then
                                                        nr_igu = 9
                                                    Else
                                                        If subsistema_r = precs_r Then
                                                            nr_igu = 8
                                                        Else
                                                            nr_igu = 6
                                                        End If
                                                    End If
                                                End If
                                                ' A B_cont record skips to row 13 whenever its class
                                                ' repeats.
                                                If .Item("IDBottoni").ToString = "B_cont" Then nr_igu = 13
                                            Else
                                                nr_igu = 2
                                            End If
                                        Case Else
                                            ' These checks are independent and the last true one
                                            ' wins. For example, a new subsystem with the same
                                            ' component and scheda still gives 9.
                                            If subsistema_r = precs_r Then nr_igu = 4
                                            If compo_r = precc_r Then nr_igu = 6
                                            If scheda_r = precsc_r Then nr_igu = 9

                                    End Select

                                End If

                                ' ColonneRiga fills the columns of each template row from J with
                                ' the current record dr.
                                For J = nr_igu To Pos_tag - 1

                                    OggettoRTFTag.TipoRigaTabellaCorrente(J)
                                    'scorre tutti i tags e inserisce le colonne
                                    nr_tags = OggettoRTFTag.NumeroTagsCancCancRigaCorrenteTabella
                                    If nr_tags > 0 And J > 3 And J < Pos_tag Then
                                        OggettoRTFTag.TipoRigaTabellaCorrente(J)
                                        Call ColonneRiga(nr_tags, dr, UltimoRecord, TipoTab, Tabella, APPOGGIO, xAPPOGGIO)
                                    Else
                                        Call ColonneRiga(nr_tags, dr, UltimoRecord, TipoTab, Tabella, APPOGGIO, xAPPOGGIO)
                                    End If
                                Next

                                ' ATTENZIONE 9 giu 2023 --------------------
                                If Tabella = "STAMPA_TEMP" Then
                                    ' These columns are read in every mode, so STAMPA_TEMP must
                                    ' contain Classe_Req and requisito_T. A missing column throws
                                    ' and is caught below, leaving the table unfinished.
                                    Class_req = .Item("Classe_Req").ToString
                                    subsistema_r = .Item("nsubsistema").ToString
                                    compo_r = .Item("ncompo").ToString
                                    scheda_r = .Item("nscheda").ToString

                                    requisito_t = .Item("requisito_T").ToString
                                End If

                            End With
                            ' After this step the "prec" variables hold the record about to be
                            ' processed and the "_r" variables hold the one just printed. Because
                            ' equality is symmetric, the tests above still compare each record
                            ' with the previous one.
                            bs.MoveNext()
                            dr = dTable.Rows(bs.Position())

                            With dr
                                If bs.Position + 1 <= bs.Count Then
                                    If Tabella = "STAMPA_TEMP" Then

                                        precl_r = .Item("Classe_Req").ToString
                                        precs_r = .Item("nsubsistema").ToString
                                        precc_r = .Item("ncompo").ToString
                                        precsc_r = .Item("nscheda").ToString

                                        requisito_t1 = .Item("requisito_T").ToString

                                    End If

                                End If
                            End With

                        Next

                        ' The closing row is written and the table is saved only after the last
                        ' record.
                        OggettoRTFTag.TipoRigaTabellaCorrente(Pos_tag)
                        OggettoRTFTag.SalvaRigaTabellaCorrente()
                        OggettoRTFTag.SalvaTabellaCorrente()

                    End If
                    bs.Dispose()
                    adapter.Dispose()
                    dTable.Dispose()
                    cmdbuild.Dispose()

                ' Fixed tables only have their tag count read into NR_Tag_Canc. Any TipoTab other
                ' than "D" or "F" does nothing.
                Case "F"
                    'Tabella Fissa
                    OggettoRTFTag.ApriTabellaFissa(TagTabella)
                    NR_Tag_Canc = OggettoRTFTag.NumeroTagsTabellaFissa
            End Select
        Catch ex As Exception
            ' Any error, such as a missing column or a failed query, shows its message and leaves
            ' the table as far as it got.
            MsgBox(ex.Message, MsgBoxStyle.OkOnly)
        End Try

    End Sub


End Class
