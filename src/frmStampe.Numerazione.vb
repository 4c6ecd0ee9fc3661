' Assigns sequential display codes to the records of a building survey and produces RTF print
' documents from templates. Crea_Numerazione walks buildings, then their subsystems, components,
' description pages and cards, and writes codes such as Su-001, Co-001 and Sc-001 back to each
' table through the shared STcmd command on pconn. Requirement rows are staged in Stampa_RP_Schede
' for each subsystem and then numbered by CreaNumerazioneRequisiti. Each cmd_*_Click handler
' copies a template to a file named after Opera_Stampa, fills it through a Crea_Tabella_* routine
' and MIANORtfTag, and then shows the output path in a label.
Imports DLLRTF1
Imports System.Data.OleDb


Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Numbering is nested: building, subsystem, component, then description pages and cards. Each
    ''' record gets a code from a counter, and flagged records are marked with fl_st for printing.
    ''' The open readers and the STcmd updates all share pconn.
    ''' </summary>
    Private Sub Crea_Numerazione()
        ' With On Error, a failing statement reports its message and execution resumes after it,
        ' so one bad update does not stop the numbering.
        On Error GoTo Errore
        Dim strSQL As String
        Dim strSQLc As String
        Dim strSQLs As String
        Dim strSQLp As String
        Dim strSQLn As String
        Dim strSQLstampa As String
        Dim comm_n As OleDbCommand
        ' contatore, contatore_c and contatore_s are set to zero once, before the loops. Codes
        ' therefore run on across buildings and subsystems: if the first building ends at Su-004,
        ' the next building starts at Su-005.
        Dim contatore As Integer
        Dim Codice_Su As String
        Dim contatore_c As Integer
        Dim Codice_Co As String
        Dim contatore_s As Integer
        Dim Codice_Sc As String
        ' Only indexes 1 to 4 are filled, and the card loop reads only 1 to 3. B_note rows
        ' therefore get no code here.
        Dim Vettore(4) As String
        Dim Sigla As String

        Dim Sigla_Bot As String = Nothing
        ' contatore_B is reused by the description-page loop and the card-button loop, and each
        ' loop resets it itself.
        Dim contatore_B As Integer
        Dim Txt_pagina As String = Nothing
        Dim Ancoraggio As String = Nothing
        Dim Num_Ancoraggio As String = Nothing

        ' Runs once before any record is visited, so the fl_st flags set below start from the
        ' state this call leaves.
        Pulisci_flag_stampa()

        ' ctr_stampe counts subsystems, components and cards together against the 20-record limit
        ' applied when no key flag is set.
        ctr_stampe = 0
        contatore = 0
        contatore_c = 0
        contatore_s = 0

        Vettore(1) = "B_anom"
        Vettore(2) = "B_cont"
        Vettore(3) = "B_inma"
        Vettore(4) = "B_note"

        ' Buildings are read in IDFabbricato order, so Su numbers follow that order first and then
        ' IDInserimento within each building.
        strSQLn = "select * from Fabbricati order by IDFabbricato"
        comm_n = New OleDbCommand(strSQLn, pconn)
        Dim rec_n As OleDbDataReader = comm_n.ExecuteReader()
        If rec_n.HasRows Then
            While rec_n.Read
                ' With flstampa_CDS set, only subsystems with Vuoto = 1 are numbered and counted.
                If Not flstampa_CDS Then
                    strSQL = "select * from Subsistemi where idfabbricato = " & rec_n!IDFabbricato & _
                           " order by IDInserimento "
                Else
                    strSQL = "select * from Subsistemi where idfabbricato = " & rec_n!IDFabbricato & _
                          " and Vuoto = 1 order by IDInserimento "

                End If

                Dim comm As OleDbCommand = New OleDbCommand(strSQL, pconn)
                Dim rec As OleDbDataReader = comm.ExecuteReader()
                If rec.HasRows Then
                    While rec.Read()
                        Dim ID_subsistema As Integer = rec!IDSubsistema

                        ' The total number of steps is not known in advance. The bar goes back to
                        ' 1 when it reaches Maximum, so it cycles instead of stopping full.
                        With ProgressBarStampe
                            .PerformStep()
                            If .Value = .Maximum Then .Value = 1
                        End With

                        contatore = contatore + 1

                        ' The staging table is emptied for each subsystem.
                        ' CreaNumerazioneRequisiti therefore sees only the bot4 rows gathered for
                        ' the current subsystem.
                        STcmd = New OleDbCommand("Delete * from Stampa_RP_Schede", pconn)
                        STcmd.ExecuteNonQuery()

                        ' Pads to three digits: 7 becomes Su-007, 42 becomes Su-042, and 123
                        ' becomes Su-123. From 1000 the code simply grows to four digits.
                        If contatore < 10 Then
                            Codice_Su = "Su-00" & contatore
                        ElseIf contatore < 100 Then
                            Codice_Su = "Su-0" & contatore
                        Else
                            Codice_Su = "Su-" & contatore
                        End If


                        STcmd.CommandText = "UPDATE Subsistemi SET Codice = '" & Codice_Su & "' WHERE IDSubsistema=" & ID_subsistema & ";"
                        STcmd.ExecuteNonQuery()

                        'Sezione Chiave
                        If Key_Bit = False And Key_Stampe = False And Key_Trial = False Then
                            ' When Key_Bit, Key_Stampe and Key_Trial are all False, each record
                            ' adds to ctr_stampe. The 21st record has its Codice written but ends
                            ' the whole method before its fl_st is set, and everything after it is
                            ' left unnumbered.
                            ctr_stampe = ctr_stampe + 1
                            If ctr_stampe > 20 Then Exit Sub
                            STcmd.CommandText = "UPDATE Subsistemi SET fl_st = " & True & " WHERE IDSubsistema=" & ID_subsistema & ";"
                            STcmd.ExecuteNonQuery()
                        Else
                            ' With any key flag set, the record is flagged and no count is kept.
                            STcmd.CommandText = "UPDATE Subsistemi SET fl_st = " & True & " WHERE IDSubsistema=" & ID_subsistema & ";"
                            STcmd.ExecuteNonQuery()
                        End If


                        'codici componenti
                        strSQLc = "select * from Componenti where IDSubsistema = " & ID_subsistema
                        ' Components of the current subsystem are read without an ORDER BY, so
                        ' their Co order is whatever order the database returns.
                        Dim comm_c As OleDbCommand = New OleDbCommand(strSQLc, pconn)
                        Dim rec_c As OleDbDataReader = comm_c.ExecuteReader()

                        If rec_c.HasRows Then
                            While rec_c.Read
                                Dim ID_comp As Integer = rec_c!IDComponente

                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then .Value = 1
                                End With

                                ' Co numbering is global too: the first component of the second
                                ' subsystem follows the last component of the first.
                                contatore_c = contatore_c + 1
                                If contatore_c < 10 Then
                                    Codice_Co = "Co-00" & contatore_c
                                ElseIf contatore_c < 100 Then
                                    Codice_Co = "Co-0" & contatore_c
                                Else
                                    Codice_Co = "Co-" & contatore_c
                                End If

                                STcmd.CommandText = "UPDATE Componenti SET Codice = '" & Codice_Co & "' WHERE IDComponente=" & ID_comp & ";"
                                STcmd.ExecuteNonQuery()

                                'Sezione Chiave
                                If Key_Bit = False And Key_Stampe = False And Key_Trial = False Then
                                    ' This shares ctr_stampe with subsystems and cards. Five
                                    ' subsystems with three components each reach 20 records
                                    ' before the sixth subsystem's first component.
                                    ctr_stampe = ctr_stampe + 1
                                    If ctr_stampe > 20 Then Exit Sub
                                    STcmd.CommandText = "UPDATE Componenti SET fl_st = " & True & " WHERE IDComponente=" & ID_comp & ";"
                                    STcmd.ExecuteNonQuery()
                                Else
                                    STcmd.CommandText = "UPDATE Componenti SET fl_st = " & True & " WHERE IDComponente=" & ID_comp & ";"
                                    STcmd.ExecuteNonQuery()
                                End If

                                ' Visits the pages bot1 to bot4 for each component. contatore_B
                                ' restarts at each page, so every page of every component counts
                                ' from 001.
                                For id As Integer = 1 To 4

                                    Txt_pagina = "bot" & id
                                    contatore_B = 0

                                    ' IDComponente is compared as a quoted text value, and rows
                                    ' come out sorted by Titolo, which sets the numbering order.
                                    strSQLp = "select * from Des_componenti where IDComponente='" & ID_comp _
                                    & "' and bottone='" & Txt_pagina & "' order by Titolo"

                                    Dim comm_p As OleDbCommand = New OleDbCommand(strSQLp, pconn)
                                    Dim rec_p As OleDbDataReader = comm_p.ExecuteReader()
                                    If rec_p.HasRows Then
                                        While rec_p.Read
                                            Dim IDKey As Integer = rec_p!PrimaryKey

                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then .Value = 1
                                            End With

                                            ' Quotes are doubled only on the bot4 path, because
                                            ' only that path puts the title into an SQL string
                                            ' literal.
                                            Ancoraggio = rec_p!titolo
                                            If Txt_pagina = "bot4" Then
                                                Ancoraggio = Replace(Ancoraggio, "'", "''")
                                            End If

                                            contatore_B = contatore_B + 1

                                            ' bot2 rows get the prefix Ub and bot3 rows get Do.
                                            ' bot4 rows are not coded here: their title is copied
                                            ' into Stampa_RP_Schede under the subsystem ID, and
                                            ' CreaNumerazioneRequisiti numbers them later.
                                            Select Case Txt_pagina

                                                Case "bot1"

                                                Case "bot2"
                                                    Sigla_Bot = "Ub"

                                                Case "bot3"
                                                    Sigla_Bot = "Do"

                                                Case "bot4"
                                                    STcmd.CommandText = "INSERT INTO Stampa_RP_Schede (IDTabBot , KeyID, Codice) Values ('" & ID_subsistema & "', " & IDKey & ",  '" & Ancoraggio & "')"

                                                    STcmd.ExecuteNonQuery()

                                            End Select

                                            ' For example, the third row of bot3 becomes Do-003,
                                            ' written to Des_componenti by PrimaryKey.
                                            If Txt_pagina <> "bot4" Then
                                                If contatore_B < 10 Then
                                                    Num_Ancoraggio = Sigla_Bot & "-00" & contatore_B
                                                ElseIf contatore_B < 100 Then
                                                    Num_Ancoraggio = Sigla_Bot & "-0" & contatore_B
                                                Else
                                                    Num_Ancoraggio = Sigla_Bot & "-" & contatore_B
                                                End If

                                                STcmd.CommandText = "UPDATE Des_componenti SET Codice = '" & Num_Ancoraggio & "' WHERE PrimaryKey=" & IDKey & ";"
                                                STcmd.ExecuteNonQuery()
                                            End If

                                        End While

                                    End If
                                    ' The page reader is closed before the next page's query opens
                                    ' another reader.
                                    rec_p.Close()

                                Next

                                'codici schede
                                strSQLs = "select * from Schede where IDComponente = " & ID_comp & " order by IDSchede"
                                ' Cards are read in IDSchede order, which decides their Sc
                                ' sequence.
                                Dim comm_s As OleDbCommand = New OleDbCommand(strSQLs, pconn)
                                Dim rec_s As OleDbDataReader = comm_s.ExecuteReader()

                                If rec_s.HasRows Then
                                    While rec_s.Read
                                        Dim ID_schede As Integer = rec_s!IDSchede

                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then .Value = 1
                                        End With

                                        ' Sc numbering runs on across components and subsystems,
                                        ' like Co.
                                        contatore_s = contatore_s + 1
                                        If contatore_s < 10 Then
                                            Codice_Sc = "Sc-00" & contatore_s
                                        ElseIf contatore_s < 100 Then
                                            Codice_Sc = "Sc-0" & contatore_s
                                        Else
                                            Codice_Sc = "Sc-" & contatore_s
                                        End If


                                        STcmd.CommandText = "UPDATE Schede SET Codice = '" & Codice_Sc & "' WHERE IDSchede=" & ID_schede & ";"
                                        STcmd.ExecuteNonQuery()

                                        'Sezione Chiave
                                        If Key_Bit = False And Key_Stampe = False And Key_Trial = False Then
                                            ' The card is the third kind of record counted toward
                                            ' the same 20-record limit.
                                            ctr_stampe = ctr_stampe + 1
                                            If ctr_stampe > 20 Then Exit Sub
                                            STcmd.CommandText = "UPDATE Schede SET fl_st = " & True & " WHERE IDSchede=" & ID_schede & ";"
                                            STcmd.ExecuteNonQuery()
                                        Else
                                            STcmd.CommandText = "UPDATE Schede SET fl_st = " & True & " WHERE IDSchede=" & ID_schede & ";"
                                            STcmd.ExecuteNonQuery()
                                        End If

                                        ' Visits B_anom, B_cont and B_inma in turn for the current
                                        ' card.
                                        For Chiave As Integer = 1 To 3

                                            strSQLstampa = "select * from Tab_Bottoni where IDSchede= " & ID_schede & " and IDBottoni='" & Vettore(Chiave) & "' ORDER by Titolo"

                                            Dim comm_stampa As OleDbCommand = New OleDbCommand(strSQLstampa, pconn)
                                            Dim rec_stampa As OleDbDataReader = comm_stampa.ExecuteReader()

                                            If rec_stampa.HasRows Then
                                                ' The counter resets only when the button type has
                                                ' rows. Each type on each card therefore counts from
                                                ' 001, for example An-001, An-002, then Cn-001.
                                                contatore_B = 0
                                                While rec_stampa.Read

                                                    Dim ID_tab_bot As Integer = rec_stampa!IDTabBot

                                                    ' Maps the button identifier to a prefix: An, Cn or
                                                    ' In.
                                                    Select Case (Vettore(Chiave))
                                                        Case "B_anom"
                                                            Sigla = "An"
                                                        Case "B_cont"
                                                            Sigla = "Cn"
                                                        Case "B_inma"
                                                            Sigla = "In"
                                                    End Select

                                                    contatore_B = contatore_B + 1

                                                    If contatore_B < 10 Then
                                                        Num_Ancoraggio = Sigla & "-00" & contatore_B
                                                    ElseIf contatore_B < 100 Then
                                                        Num_Ancoraggio = Sigla & "-0" & contatore_B
                                                    Else
                                                        Num_Ancoraggio = Sigla & "-" & contatore_B
                                                    End If

                                                    ' Com_Esci_C is checked before each button update.
                                                    ' When it is True, the whole method ends and keeps
                                                    ' the codes already written.
                                                    If Com_Esci_C = True Then Exit Sub
                                                    STcmd.CommandText = "UPDATE Tab_Bottoni SET Codice = '" & Num_Ancoraggio & "' WHERE IDTabBot=" & ID_tab_bot & ";"
                                                    STcmd.ExecuteNonQuery()

                                                End While
                                            End If

                                            rec_stampa.Close()

                                        Next
                                    End While

                                End If
                                rec_s.Close()

                            End While

                        End If
                        rec_c.Close()

                        ' Called after all components of the subsystem are done, when the staging
                        ' table holds every bot4 title for this subsystem.
                        CreaNumerazioneRequisiti(ID_subsistema)

                    End While

                    rec.Close()

                End If

            End While
        End If
        rec_n.Close()
        Exit Sub

' Shows the error text, and Resume Next continues with the statement after the one that failed.
Errore:     ' This is how to trap a run-time error
        MsgBox(Err.Description)
        Resume Next
    End Sub

    ''' <summary>
    ''' Numbers the staged requirement titles of one subsystem as Re-NNN. Rows with the same title
    ''' share a number, and the codes are written back to Des_componenti.
    ''' </summary>
    Private Sub CreaNumerazioneRequisiti(ByRef id_idsub As Object)
        ' Ordering by codice, which holds the staged title, puts equal titles next to each other
        ' so a single pass can group them.
        Dim strsql As String = "select * from Stampa_RP_Schede where IDTabBot = " & id_idsub & " order by codice"

        Dim dpa As New OleDbDataAdapter(strsql, pconn)
        Dim dst As New DataTable
        Dim dcb As New OleDbCommandBuilder(dpa)
        Dim bsr As New BindingSource


        Dim Req As Integer = 0
        Dim Sigla As String = Nothing

        dpa.Fill(dst)
        bsr.DataSource = dst

        Try

            ' With no staged rows for the subsystem, nothing is written.
            If dst.Rows.Count <> 0 Then
                ' cod starts as the first title, so the first row always takes number 1.
                Dim cod As Object = dst.Rows(0)("codice")

                ' Walks the rows in order. Titles A, A, B, C, C give Re-001, Re-001, Re-002,
                ' Re-003, Re-003. A new number starts only when the title differs from the
                ' previous row.
                For Each riga As Object In dst.Rows
                    Dim co As Object = riga("codice")
                    If cod = co Then
                        If Req = 0 Then
                            Req = 1
                        End If
                    Else
                        cod = riga("codice")
                        Req += 1
                    End If

                    ' Same three-digit padding as the other codes: 5 becomes Re-005 and 12 becomes
                    ' Re-012.
                    If Req < 10 Then
                        Sigla = "Re-00" & Req
                    ElseIf Req < 100 Then
                        Sigla = "Re-0" & Req
                    Else
                        Sigla = "Re-" & Req
                    End If

                    ' KeyID holds the Des_componenti PrimaryKey saved during staging, which links
                    ' each code back to its description row.
                    STcmd.CommandText = "UPDATE Des_componenti SET Codice = '" & Sigla & "' WHERE PrimaryKey=" & riga("KeyID") & ";"
                    STcmd.ExecuteNonQuery()
                Next

            End If

        Catch ex As Exception
            ' A failure stops the remaining rows of this subsystem and shows the message. The
            ' caller then continues with the next subsystem.
            MsgBox(Err.Description)
        Finally
            ' The adapter, binding source, command builder and table are disposed whether or not
            ' the loop failed.
            dpa.Dispose()
            bsr.Dispose()
            dcb.Dispose()
            dst.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Copies the template chosen by flstampa_CDS to MyPath &amp; Opera_Stampa &amp; "_gen.RTF",
    ''' overwriting any earlier copy. Then it builds the table and passes the copy to
    ''' MIANORtfTag. The template itself is never passed on.
    ''' </summary>
    Private Sub cmd_gen_Click()

        On Error GoTo Errore
        ' The late-bound COM object is kept in the form-level OggettoRTFTag and set to Nothing
        ' only after the document is complete. On the error path it stays assigned.
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")

        ' The NTC template is used when flstampa_CDS is set, and the RTF template otherwise. Both
        ' give the same output name.
        If flstampa_CDS Then
            NomefileIN = AppPath & "Template\stampaNTC_gen.RTF"
        Else
            NomefileIN = AppPath & "Template\stampaRTF_gen.RTF"
        End If

        Nomefile = MyPath & Opera_Stampa & "_gen.RTF"

        Lab_InStampa.Text = "File in stampa: ... gen.rtf"
        ' Lets the status label repaint before the copy and table building block the interface.
        Application.DoEvents()

        ' FileCopy overwrites the earlier output. It fails when that file is open in another
        ' program, and control jumps to Errore.
        FileCopy(NomefileIN, Nomefile)

        ' nome_gen and fl_stampa are set before Crea_Tabella_GEN and MIANORtfTag run, so the
        ' shared fields name the document being built while they execute.
        nome_gen = Nomefile
        fl_stampa = "gen"


        Crea_Tabella_GEN()

        MIANORtfTag(Nomefile)

        ' Shows the first three characters of the path, then the file name, in a shortened label.
        Lab_gen.Text = MyLeft(Nomefile, 3) & " ... \" & Opera_Stampa & "_gen.RTF"
        Lab_gen.Visible = True

        OggettoRTFTag = Nothing

        Exit Sub
Errore:
        ' The message asks the user to close the RTF file before generating it again and adds the
        ' original error text.
        MsgBox(Err.Description & " Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence as cmd_gen_Click for the mm document, with nome_man and Crea_Tabella_MM. Its
    ''' error message leaves out the error text.
    ''' </summary>
    Private Sub cmd_mm_Click()


        On Error GoTo Errore
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")

        If flstampa_CDS Then
            NomefileIN = AppPath & "Template\stampaNTC_mm.RTF"
        Else
            NomefileIN = AppPath & "Template\stampaRTF_mm.RTF"
        End If

        Nomefile = MyPath & Opera_Stampa & "_mm.RTF"

        Lab_InStampa.Text = "File in stampa: ... mm.rtf"
        Application.DoEvents()

        FileCopy(NomefileIN, Nomefile)

        ' nome_man keeps the path of the last mm document produced.
        nome_man = Nomefile
        fl_stampa = "mm"


        Crea_Tabella_MM()

        MIANORtfTag(Nomefile)

        Lab_mm.Text = MyLeft(Nomefile, 3) & " ... \" & Opera_Stampa & "_mm.RTF"
        Lab_mm.Visible = True

        OggettoRTFTag = Nothing

        ' A final DoEvents lets the label change appear before the handler returns.
        Application.DoEvents()
        Exit Sub

Errore:
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence for the mu document: nome_uso, fl_stampa set to mu, and Crea_Tabella_MU.
    ''' </summary>
    Private Sub cmd_mu_Click()

        On Error GoTo Errore
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")

        If flstampa_CDS Then
            NomefileIN = AppPath & "Template\stampaNTC_mu.RTF"
        Else
            NomefileIN = AppPath & "Template\stampaRTF_mu.RTF"
        End If

        Nomefile = MyPath & Opera_Stampa & "_mu.RTF"

        Lab_InStampa.Text = "File in stampa: ... mu.rtf"
        Application.DoEvents()

        FileCopy(NomefileIN, Nomefile)

        nome_uso = Nomefile
        fl_stampa = "mu"


        Crea_Tabella_MU()

        MIANORtfTag(Nomefile)

        Lab_mu.Text = MyLeft(Nomefile, 3) & " ... \" & Opera_Stampa & "_mu.RTF"
        Lab_mu.Visible = True

        OggettoRTFTag = Nothing

        Application.DoEvents()
        Exit Sub

Errore:
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence for the pc document, stored in nome_scon and built by Crea_Tabella_PC.
    ''' </summary>
    Private Sub cmd_pc_Click()

        On Error GoTo Errore
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")

        If flstampa_CDS Then
            NomefileIN = AppPath & "Template\stampaNTC_pc.RTF"
        Else
            NomefileIN = AppPath & "Template\stampaRTF_pc.RTF"
        End If

        Nomefile = MyPath & Opera_Stampa & "_pc.RTF"

        Lab_InStampa.Text = "File in stampa: ... pc.rtf"
        Application.DoEvents()

        FileCopy(NomefileIN, Nomefile)

        nome_scon = Nomefile
        fl_stampa = "pc"

        Crea_Tabella_PC()

        MIANORtfTag(Nomefile)

        ' The suffix is 7 characters long, so the shorter label is used once Opera_Stampa is
        ' longer than 13 characters. A 14-character name gives a length of 21.
        If Len(Opera_Stampa & "_pp.RTF") > 20 Then
            Lab_sc.Text = MyLeft(Nomefile, 3) & " ... " & MyRight(Opera_Stampa & "_pc.RTF", 7)
        Else
            Lab_sc.Text = MyLeft(Nomefile, 3) & " ... \" & Opera_Stampa & "_pc.RTF"
        End If

        Lab_sc.Visible = True

        OggettoRTFTag = Nothing

        Application.DoEvents()
        Exit Sub

Errore:
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence for the pi document, stored in nome_sint and built by Crea_Tabella_PI.
    ''' </summary>
    Private Sub cmd_pi_Click()

        On Error GoTo Errore
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")

        If flstampa_CDS Then
            NomefileIN = AppPath & "Template\stampaNTC_pi.RTF"
        Else
            NomefileIN = AppPath & "Template\stampaRTF_pi.RTF"
        End If

        Nomefile = MyPath & Opera_Stampa & "_pi.RTF"

        Lab_InStampa.Text = "File in stampa: ... pi.rtf"
        Application.DoEvents()

        FileCopy(NomefileIN, Nomefile)

        nome_sint = Nomefile
        fl_stampa = "pi"


        Crea_Tabella_PI()

        MIANORtfTag(Nomefile)
        ' Uses the same 20-character test as the pc label: names over 13 characters get the
        ' shortened form.
        If Len(Opera_Stampa & "_pi.RTF") > 20 Then
            Lab_si.Text = MyLeft(Nomefile, 3) & " ... " & MyRight(Opera_Stampa & "_pi.RTF", 7)
        Else
            Lab_si.Text = MyLeft(Nomefile, 3) & " ... \" & Opera_Stampa & "_pi.RTF"
        End If
        Lab_si.Visible = True

        OggettoRTFTag = Nothing
        Application.DoEvents()

        Exit Sub

Errore:
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

    ''' <summary>
    ''' Same sequence for the pp document, stored in nome_spre and built by Crea_Tabella_PP.
    ''' </summary>
    Private Sub cmd_pp_Click()

        On Error GoTo Errore
        OggettoRTFTag = CreateObject("DLLRTF1.RtfTagProducer")
        If flstampa_CDS Then
            NomefileIN = AppPath & "Template\stampaNTC_pp.RTF"
        Else
            NomefileIN = AppPath & "Template\stampaRTF_pp.RTF"
        End If

        Nomefile = MyPath & Opera_Stampa & "_pp.RTF"

        Lab_InStampa.Text = "File in stampa: ... pp.rtf"
        Application.DoEvents()

        FileCopy(NomefileIN, Nomefile)

        nome_spre = Nomefile
        fl_stampa = "pp"


        Crea_Tabella_PP()

        MIANORtfTag(Nomefile)

        ' For example, Opera_Stampa "Ponte" gives "Ponte_pp.RTF", 12 characters, so the full name
        ' follows the drive prefix.
        If Len(Opera_Stampa & "_pp.RTF") > 20 Then
            Lab_sp.Text = MyLeft(Nomefile, 3) & " ... " & MyRight(Opera_Stampa & "_pp.RTF", 7)
        Else
            Lab_sp.Text = MyLeft(Nomefile, 3) & " ... \" & Opera_Stampa & "_pp.RTF"
        End If
        Lab_sp.Visible = True

        OggettoRTFTag = Nothing
        Application.DoEvents()

        Exit Sub

Errore:
        MsgBox("Chiudere il file RTF prima di rigenerarlo!", MsgBoxStyle.Critical)

    End Sub

End Class
