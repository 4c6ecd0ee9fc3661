Imports System.Data.OleDb
Imports System.Data.Common

Imports excel = Microsoft.Office.Interop.Excel


Partial Public Class frmStampe
    Inherits Form

    ''' <summary>
    ''' Builds Stampa_Sub and Stampa_Temp for every building. It goes down through subsystems,
    ''' components, sheets and their buttons, writing rows in the order the report reads them.
    ''' </summary>
    Private Sub Crea_Tabella_AV()
        ' Lista_Nome, Lista_Nome1, Lista_Nome2 and Lista_Nome3 hold the Codice of the current
        ' subsystem, component, sheet and button. They are declared for the whole method, so each
        ' inner level reads whatever the enclosing loops last assigned. Every path code is joined
        ' from them at the moment of the insert.
        Dim Q As String = Nothing, Q1 As String = Nothing, Comando As String, Comando1 As String, Comando2 As String, Comando3 As String, Ritorno As String, Ritorno1 As String
        Dim Lista_Nome1 As String, Lista_Nome2 As String, Lista_Nome3 As String
        ' Contatore numbers components within one subsystem for the "comN" rows of the first
        ' component pass. Contatore1, declared further down, does the same for sheets within one
        ' component.
        Dim Contatore As Integer
        Dim Lista_Nome As String
        ' cadenza, conta_cad, nome_cadenza, Nome_Ditta and Nome_Proc are recomputed for every
        ' control or intervention button before its insert, so no value from a previous button
        ' reaches the next row. conta_cad is a String, even though it later takes part in a
        ' multiplication.
        Dim cadenza As String, conta_cad As String, nome_cadenza As String, Nome_Ditta As String, Nome_Proc As String
        ' riadata receives the Scadenza value for each control or intervention row. Both branches
        ' of the null test assign it before every insert.
        Dim riadata As Date

        ' Called once, before the first insert. Every statement that follows only appends rows to
        ' Stampa_Sub and Stampa_Temp.
        PulisciTabelle()

        '******* NEW ELENCO  PROGR *****************

        Comando = "select * from Fabbricati order by IDFabbricato"
        ' The building query has no filter, so every row of Fabbricati is processed, in
        ' IDFabbricato order. The building row supplies IDOpera to every row that carries building
        ' context.
        Dim cmdF As New OleDbCommand(Comando, pconn)
        ' This reader stays open for the whole run. Inner readers and every insert execute on the
        ' same pconn while it is still open.
        Dim rsF As OleDbDataReader = cmdF.ExecuteReader()
        ' One pass per building. All rows for a building are written before the next building
        ' starts, so Stampa_Sub and Stampa_Temp grow in building order.
        While rsF.Read()

            ' Only subsystems with vuoto=2 are listed. They are ordered by IDInserimento, which
            ' fixes the order of everything written beneath them.
            Q1 = "select * from Subsistemi where idfabbricato=? and vuoto=2 order by IDInserimento"
            ' The command is built anew for each building. Only the parameter value changes
            ' between iterations.
            Dim cmd1F As New OleDbCommand(Q1, pconn)
            ' OleDb binds ? placeholders by position, not by parameter name. The order of the
            ' AddWithValue calls must therefore follow the order of the ? marks, here and in every
            ' command of this method.
            cmd1F.Parameters.AddWithValue("@IDFabbricato", rsF("IDFabbricato"))
            Dim rs1F As OleDbDataReader = cmd1F.ExecuteReader()
            ' Each listed subsystem gets one Stampa_Sub row, followed by the component and sheet
            ' rows beneath it in Stampa_Temp.
            While rs1F.Read()
                ' The subsystem Codice is the first segment of every path code built below.
                Lista_Nome = rs1F("Codice")
                '********** PROGR **********************************
                Q = "INSERT INTO Stampa_Sub ([IDFabbricato],[IDOpera],[IDInserimento],[NomeSub]) VALUES (?,?,?,?)"
                ' When an insert fails, its message is shown and the run goes on. The row is
                ' missing from Stampa_Sub, but the components of this subsystem are still
                ' processed.
                Try
                    ' STcmd is replaced for every insert. It only ever holds the most recent
                    ' statement.
                    STcmd = New OleDbCommand(Q, pconn)
                    With STcmd
                        ' IDFabbricato comes from the subsystem row. The query filtered that row
                        ' to the current building, so it equals rsF("IDFabbricato").
                        .Parameters.AddWithValue("@IDFabbricato", rs1F("IDFabbricato"))
                        .Parameters.AddWithValue("@IDOpera", rsF("IDOpera"))
                        ' The IDInserimento column receives the subsystem Codice, not the
                        ' subsystem's own IDInserimento.
                        .Parameters.AddWithValue("@IDInserimento", Lista_Nome)
                        ' NomeSub receives NomeSubsistema, the same value later written to
                        ' nomesubsistema in each Stampa_Temp row of this subsystem.
                        .Parameters.AddWithValue("@NomeSub", rs1F("NomeSubsistema"))
                        .ExecuteNonQuery()

                    End With
                    With ProgressBarStampe
                        ' PerformStep adds Step to Value and stops at Maximum instead of passing
                        ' it, so the equality test below also catches a step that would overshoot.
                        ' The same wrap follows every insert in this method.
                        .PerformStep()
                        ' No total is counted in advance. The bar wraps back to 1 at Maximum, so
                        ' it shows activity, not the fraction done.
                        If .Value = .Maximum Then
                            .Value = 1
                        End If
                    End With

                Catch ex As Exception
                    ' MsgBox is modal. The run halts until the user closes the box, and each
                    ' failed row raises its own box.
                    MsgBox(ex.Message)
                End Try
                ' Com_Esci_C is tested after every insert. Jumping to Fine0 ends the whole method,
                ' because nothing follows the label. Deeper levels use Exit Sub, which has the
                ' same effect.
                If Com_Esci_C = True Then rs1F.Close() : rsF.Close() : GoTo Fine0
                '********** END PROGR **********************************

                Comando2 = "select * from Componenti where IDSubsistema = ? and fl_st=true order by idinserimento"

                ' cmd2 is kept after this first read, because the second component pass runs it
                ' again with the same parameter.
                Dim cmd2 As New OleDbCommand(Comando2, pconn)
                cmd2.Parameters.AddWithValue("@IDSubsistema", rs1F("IDSubsistema"))
                ' This reader stays open on pconn, alongside rsF and rs1F, while the inserts below
                ' run.
                Dim rs2 As OleDbDataReader = cmd2.ExecuteReader()

                ' A subsystem with no printable components (fl_st=true) gets only its Stampa_Sub
                ' row, and no Stampa_Temp rows.
                If rs2.HasRows Then

                    ' Reset for each subsystem, so component numbering starts again at "com1"
                    ' under every subsystem.
                    Contatore = 0
                    ' First component pass. It writes one numbered row per component, with
                    ' subsystem and component context but no sheet columns.
                    While rs2.Read()
                        ' The component Codice is the second segment of the path code and of the
                        ' ncompo value.
                        Lista_Nome1 = rs2.Item("Codice")
                        Contatore = Contatore + 1
                        '********** PROGR **********************************
                        Q = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        ' Contatore is raised before the insert. If the "com2" insert fails, the
                        ' next component still gets "com3", so the gap in the numbering remains.
                        Try
                            STcmd = New OleDbCommand(Q, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", rs1F("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", rsF("IDOpera"))
                                ' nsubsistema repeats the subsystem Codice that Stampa_Sub stored
                                ' in IDInserimento. That value is what the two tables share.
                                .Parameters.AddWithValue("@nsubsistema", Lista_Nome)
                                .Parameters.AddWithValue("@nomesubsistema", rs1F("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", rs1F("Descrizione"))
                                ' Path code subsystem/component. Codice values "S1" and "C2" give
                                ' "S1/C2".
                                .Parameters.AddWithValue("@ncompo", Lista_Nome & "/" & Lista_Nome1)
                                .Parameters.AddWithValue("@nomecomponente", rs2("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", rs2("Descrizione"))
                                ' The counter has already been incremented, so the first component
                                ' gives "com1" and the third gives "com3".
                                .Parameters.AddWithValue("@IDBottoni", "com" & Contatore)
                                .ExecuteNonQuery()

                            End With

                            With ProgressBarStampe
                                .PerformStep()
                                If .Value = .Maximum Then
                                    .Value = 1
                                End If
                            End With

                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        ' Cancelling here ends the method at once. The second component pass and
                        ' every sheet are skipped.
                        If Com_Esci_C = True Then GoTo Fine0
                        '********** END PROGR **********************************

                    End While
                    ' The reader is closed before cmd2 runs again, so the second pass gets a fresh
                    ' reader from the same command.
                    rs2.Close()
                    ' The component query runs a second time with the same parameter, so the
                    ' second pass sees the same rows in the same order. The first pass writes one
                    ' "com1", "com2", … row per component. The second pass writes a "comp" row for
                    ' each component, followed by that component's sheets. With 3 components the
                    ' order is com1, com2, com3, then comp and its sheets, three times.
                    rs2 = cmd2.ExecuteReader()
                    'PARTE CORRELATA
                    While rs2.Read()
                        ' Lista_Nome1 is reassigned on every read, so the sheet rows below always
                        ' carry the current component's code.
                        Lista_Nome1 = rs2.Item("Codice")

                        Q = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        Try
                            STcmd = New OleDbCommand(Q, pconn)
                            With STcmd

                                .Parameters.AddWithValue("@IDFabbricato", rs1F("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", rsF("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", Lista_Nome)
                                .Parameters.AddWithValue("@nomesubsistema", rs1F("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", rs1F("Descrizione"))
                                .Parameters.AddWithValue("@ncompo", Lista_Nome & "/" & Lista_Nome1)
                                .Parameters.AddWithValue("@nomecomponente", rs2("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", rs2("Descrizione"))
                                ' Every component header written by this pass has the same
                                ' IDBottoni, "comp". The rows differ only in ncompo, names and
                                ' descriptions.
                                .Parameters.AddWithValue("@IDBottoni", "comp")
                                .ExecuteNonQuery()

                            End With

                            With ProgressBarStampe
                                .PerformStep()
                                If .Value = .Maximum Then
                                    .Value = 1
                                End If
                            End With

                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        ' Cancelling after a "comp" row ends the method before the sheets of that
                        ' component are read.
                        If Com_Esci_C = True Then GoTo Fine0
                        ' Only sheets with fl_st=true are listed, in idinserimento order. Both
                        ' sheet passes use the same filter and order, because cmdSCh1 is reused.
                        Comando3 = "select * from Schede where IDComponente = ? and fl_st=true order by idinserimento"


                        Dim cmdSCh1 As New OleDbCommand(Comando3, pconn)
                        cmdSCh1.Parameters.AddWithValue("@IDComponente", rs2("IDComponente"))
                        ' cmdSCh1 is kept, because the second sheet pass runs it again for the
                        ' same component.
                        Dim rsSch1 As OleDbDataReader = cmdSCh1.ExecuteReader()
                        ' Contatore1 restarts at 0 for every component. Sheet numbering is
                        ' therefore per component, as in "sche1", "sche2", while components number
                        ' per subsystem.
                        Dim Contatore1 As Integer = 0
                        ' First sheet pass. It writes one "scheN" row per sheet, with the full
                        ' building, subsystem and component columns beside the sheet columns.
                        While rsSch1.Read()


                            ' The sheet Codice is the third segment of nscheda and the first
                            ' segment of every NBottone for this sheet.
                            Lista_Nome2 = rsSch1.Item("Codice")
                            Contatore1 = Contatore1 + 1


                            ' Twelve columns and twelve ? marks. The AddWithValue calls follow
                            ' this column order.
                            Q = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"

                            ' As with components, Contatore1 is raised before the insert. A failed
                            ' "sche1" insert still leaves the next sheet numbered "sche2".
                            Try
                                STcmd = New OleDbCommand(Q, pconn)
                                With STcmd

                                    .Parameters.AddWithValue("@IDFabbricato", rs1F("IDFabbricato"))
                                    .Parameters.AddWithValue("@IDOpera", rsF("IDOpera"))
                                    .Parameters.AddWithValue("@nsubsistema", Lista_Nome)
                                    .Parameters.AddWithValue("@nomesubsistema", rs1F("NomeSubsistema"))
                                    .Parameters.AddWithValue("@Descrizione_Sub", rs1F("Descrizione"))
                                    .Parameters.AddWithValue("@ncompo", Lista_Nome & "/" & Lista_Nome1)
                                    .Parameters.AddWithValue("@nomecomponente", rs2("NomeComponente"))
                                    .Parameters.AddWithValue("@Descrizione_Com", rs2("Descrizione"))
                                    ' Path code subsystem/component/sheet. "S1", "C2" and "K3"
                                    ' give "S1/C2/K3". The same key is repeated on every row that
                                    ' belongs to this sheet.
                                    .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                    .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                    .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                    ' With two sheets under a component, the rows read "sche1" and
                                    ' "sche2". The next component starts again at "sche1".
                                    .Parameters.AddWithValue("@IDBottoni", "sche" & Contatore1)
                                    .ExecuteNonQuery()

                                End With
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then
                                        .Value = 1
                                    End If
                                End With

                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                            ' Cancelling inside the first sheet pass ends the method before the
                            ' second pass writes any "sche" row.
                            If Com_Esci_C = True Then GoTo Fine0
                        End While

                        ' The reader is closed before cmdSCh1 runs again inside the Try below.
                        rsSch1.Close()
                        ' rsBott points at the last control or intervention reader opened, so the
                        ' Catch at the end of the second sheet pass can close it. The anomaly
                        ' reader rs10 is never assigned to it. rsBott is not reset between sheets,
                        ' so it may still point at a reader that was closed earlier.
                        Dim rsBott As OleDbDataReader = Nothing
                        ' This Try covers the whole second sheet pass, not only the inserts. An
                        ' exception raised outside an insert's own Try lands here. The remaining
                        ' sheets of the current component are then skipped, and the loop moves on
                        ' to the next component.
                        Try

                            ' Sheets are also read twice. The first pass writes "scheN" rows with
                            ' the full building, subsystem and component context. This second pass
                            ' writes one "sche" row per sheet, followed by that sheet's anomalies,
                            ' checks and interventions.
                            rsSch1 = cmdSCh1.ExecuteReader()
                            ' Each sheet's rows come in a fixed order: its "sche" row, its
                            ' anomalies, user checks, specialist checks, user interventions, then
                            ' specialist interventions. Each button block is sorted by Titolo.
                            While rsSch1.Read()
                                ' Lista_Nome2 is reassigned here, so the button rows below join to
                                ' this sheet's nscheda.
                                Lista_Nome2 = rsSch1.Item("Codice")


                                ' This row fills only the sheet columns. The building, subsystem
                                ' and component columns stay unset, and rows are tied to their
                                ' sheet by nscheda.
                                Q = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[UsoCorretto],[Immagine],[IDBottoni]) VALUES (?,?,?,?,?,?)"

                                Try
                                    STcmd = New OleDbCommand(Q, pconn)
                                    With STcmd
                                        ' This nscheda equals the one written on the matching
                                        ' "scheN" row of the first pass, so both rows share a key.
                                        .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                        .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                        ' UsoCorretto is filled only in this row. The numbered
                                        ' "scheN" rows and the button rows leave it unset.
                                        .Parameters.AddWithValue("@UsoCorretto", rsSch1("UsoCorretto"))
                                        ' The image is copied only when Ck_av_imm is checked.
                                        ' Otherwise an empty string goes into Immagine.
                                        If Ck_av_imm.Checked = True Then
                                            ' The Immagine field value is passed as read, so a
                                            ' null image stays null.
                                            .Parameters.AddWithValue("@Immagine", rsSch1("Immagine"))
                                        Else
                                            .Parameters.AddWithValue("@Immagine", "")
                                        End If

                                        ' The bare "sche" separates this sheet header from the
                                        ' numbered "scheN" row of the first pass that carries the
                                        ' same nscheda.
                                        .Parameters.AddWithValue("@IDBottoni", "sche")
                                        .ExecuteNonQuery()


                                    End With
                                    With ProgressBarStampe
                                        .PerformStep()
                                        If .Value = .Maximum Then
                                            .Value = 1
                                        End If
                                    End With

                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                ' From this point, cancelling uses Exit Sub. Like GoTo Fine0, it
                                ' leaves the method at once without reaching any later statement.
                                If Com_Esci_C = True Then Exit Sub

                                ' PRENDO I BOTTONI ANO
                                '---------------------------------- ANOMALIE -------------------------------------------------------------
                                Q1 = "select * from Tab_Bottoni where IDBottoni = 'B_anom' and IDSchede = ? order by Titolo"
                                ' Anomaly buttons are listed for every sheet, with no checkbox
                                ' gate on the rows themselves. They are matched by the literal
                                ' IDBottoni 'B_anom' and sorted by Titolo.
                                Dim cmd10 As New OleDbCommand(Q1, pconn)
                                ' The sheet key idschede links Tab_Bottoni rows to the current
                                ' sheet. Every button query in this loop filters on it.
                                cmd10.Parameters.AddWithValue("@IDSchede", rsSch1.Item("idschede"))
                                Dim rs10 As OleDbDataReader = cmd10.ExecuteReader()
                                While rs10.Read

                                    ' The button Codice is the second segment of NBottone.
                                    Lista_Nome3 = rs10("Codice")

                                    Q = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[descrizione]) VALUES (?,?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(Q, pconn)
                                        With STcmd

                                            ' nscheda ties each anomaly row to its sheet's "sche"
                                            ' header and to the sheet's other button rows.
                                            .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                            .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                            .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                            ' IDBottoni is copied from the button row, so it
                                            ' carries the button kind, always "B_anom" here.
                                            ' Component and sheet rows use a counter instead.
                                            .Parameters.AddWithValue("@IDBottoni", rs10("IDBottoni"))
                                            ' NBottone joins only the sheet code and the button
                                            ' code. "K3" and "B7" give "K3/B7", not the full path.
                                            .Parameters.AddWithValue("@NBottone", Lista_Nome2 & "/" & Lista_Nome3)
                                            .Parameters.AddWithValue("@titolo", rs10("Titolo"))
                                            ' When Ck_av_an_des is cleared, the anomaly row is
                                            ' still written, with an empty description.
                                            If Ck_av_an_des.Checked = True Then
                                                .Parameters.AddWithValue("@descrizione", rs10("Descrizione"))

                                            Else
                                                .Parameters.AddWithValue("@descrizione", "")
                                            End If


                                            .ExecuteNonQuery()


                                        End With
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then
                                                .Value = 1
                                            End If
                                        End With

                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                    ' Cancelling between anomalies ends the method. No further
                                    ' button row of this sheet is written.
                                    If Com_Esci_C = True Then Exit Sub

                                End While

                                ' The reader is closed before the next button query. Each button
                                ' kind opens its own reader on pconn.
                                rs10.Close()
                                '---------------------------------------- CONTROLLI UTENTE ------------------------------------------------

                                If Ck_av_co.Checked = True AndAlso Ck_av_co_ut.Checked = True Then

                                    ' PRENDO I BOTTONI CONTROLLI
                                    ' nr = 1  dal personale specializzato
                                    ' nr = 0 dall'utente

                                    Comando1 = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ? and Utente=true  order by Titolo"
                                    ' User checks need both Ck_av_co and Ck_av_co_ut. The
                                    ' specialist branch further down tests only Ck_av_co_dit, so
                                    ' it does not depend on Ck_av_co.
                                    Dim cmd11 As New OleDbCommand(Comando1, pconn)
                                    cmd11.Parameters.AddWithValue("@IDSchede", rsSch1.Item("idschede"))
                                    Dim rs11 As OleDbDataReader = cmd11.ExecuteReader()
                                    ' This is recorded so that an exception while reading user
                                    ' checks lets the outer Catch close this reader.
                                    rsBott = rs11

                                    While rs11.Read

                                        ' Lista_Nome3 feeds NBottone as it does for anomalies, so
                                        ' all button rows of one sheet share the sheet-code
                                        ' prefix.
                                        Lista_Nome3 = rs11("Codice")
                                        ' Prefixing "" turns a null Cadenza into an empty string,
                                        ' so the Select Case and ControllaCadenza always receive a
                                        ' string.
                                        cadenza = "" & rs11("Cadenza")
                                        ' conta_cad is computed for every row but used only in the
                                        ' Case Else branch. For "A guasto" and "Quando occorre"
                                        ' its value is discarded.
                                        conta_cad = ControllaCadenza(cadenza)
                                        ' A null Ditta leaves the firm name empty. Otherwise the
                                        ' name is looked up in Tab_Ditte.
                                        If rs11("Ditta") Is DBNull.Value = False Then
                                            ' TrovaNome receives the table name and the raw Ditta
                                            ' value. Its result becomes the Ditta column text.
                                            Nome_Ditta = TrovaNome("Tab_Ditte", rs11("Ditta"))
                                        Else
                                            Nome_Ditta = ""
                                        End If
                                        ' A null Procedura leaves the procedure name empty.
                                        ' Otherwise the name is looked up in Tab_Controllo.
                                        If rs11("Procedura") Is DBNull.Value = False Then
                                            ' Here Procedura is passed as a string after the ""
                                            ' prefix. The intervention branches pass the raw field
                                            ' value instead.
                                            Nome_Proc = TrovaNome("Tab_Controllo", "" & rs11("Procedura"))
                                        Else
                                            Nome_Proc = ""
                                        End If

                                        ' idtabbot is the key for both CreaTotale lookups, so
                                        ' Requisiti and Anomalie describe the same button.
                                        Dim ID2111 As Object = rs11("idtabbot")
                                        ' The Tab_Con_RP lookup gives the text stored in
                                        ' Requisiti, and the Tab_Con_AN lookup gives the text
                                        ' stored in Anomalie. The "" prefix turns a Nothing or
                                        ' null result into an empty string.
                                        Dim Tabella1 As Object = "Tab_Con_RP"
                                        'Requisiti di prestazione
                                        Ritorno = "" & CreaTotale(Tabella1, ID2111)
                                        Dim Tabella2 As Object = "Tab_Con_AN"
                                        Ritorno1 = "" & CreaTotale(Tabella2, ID2111)

                                        nome_cadenza = Nothing

                                        ' Only the exact texts "A guasto" and "Quando occorre" are
                                        ' stored without a period. Any other text, including the
                                        ' empty string from a null Cadenza, takes Case Else.
                                        Select Case cadenza

                                            ' Matching compares the whole text. "A guasto " with a
                                            ' trailing space, for example, falls to Case Else and
                                            ' becomes a number of days.
                                            Case "A guasto"
                                                'Attenzione
                                                nome_cadenza = "A guasto"
                                            Case "Quando occorre"
                                                'Attenzione
                                                nome_cadenza = "Quando occorre"
                                            Case Else
                                                ' A null Periodicita counts as 0.
                                                ' For example, if ControllaCadenza returns "30" and
                                                ' Periodicita is 2, Cadenza becomes "60 giorni".
                                                nome_cadenza = Val("" & rs11("Periodicita")) * conta_cad
                                                ' The numeric product becomes text in the current
                                                ' culture before " giorni" is appended. A whole
                                                ' product such as 60 gives "60 giorni". A fractional
                                                ' product shows that culture's decimal separator.
                                                nome_cadenza = nome_cadenza & " giorni"

                                        End Select
                                        ' A missing due date defaults to today. The value is
                                        ' turned into a string and back into a Date using the
                                        ' current culture, so it carries no time part.
                                        If rs11("Scadenza") Is DBNull.Value = True Then
                                            riadata = Date.Today.ToString
                                        Else
                                            ' The field value is converted to Date on assignment.
                                            ' A value that does not convert throws outside the
                                            ' insert's Try and reaches the outer Catch.
                                            riadata = rs11("Scadenza")
                                        End If

                                        ' Sixteen columns and sixteen ? marks. The AddWithValue
                                        ' calls below follow the column order exactly.
                                        Q = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(Q, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                                .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                                ' IDBottoni is "B_cont" for every row of this
                                                ' branch, as the query requires.
                                                .Parameters.AddWithValue("@IDBottoni", rs11("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", Lista_Nome2 & "/" & Lista_Nome3)
                                                .Parameters.AddWithValue("@titolo", rs11("Titolo"))
                                                ' Utente stores a readable label, not a boolean.
                                                ' "dall'utente" matches Utente=true in the query
                                                ' above.
                                                .Parameters.AddWithValue("@Utente", "dall'utente")
                                                ' User checks always carry their description. The
                                                ' specialist branch makes it depend on Ck_av_co_des.
                                                .Parameters.AddWithValue("@descrizione", rs11("Descrizione"))
                                                ' Nome_Proc and Nome_Ditta are already strings at
                                                ' this point. Each is empty when its source field
                                                ' was null.
                                                .Parameters.AddWithValue("@Procedura", "" & Nome_Proc)
                                                .Parameters.AddWithValue("@Ditta", "" & Nome_Ditta)
                                                ' Periodicita is stored as read, null included.
                                                ' Cadenza carries the value derived from it above.
                                                .Parameters.AddWithValue("@Periodicita", rs11("Periodicita"))
                                                .Parameters.AddWithValue("@Requisiti", "" & Ritorno)
                                                .Parameters.AddWithValue("@Anomalie", "" & Ritorno1)
                                                ' Cadenza holds either one of the two fixed texts or
                                                ' a number of days followed by " giorni".
                                                .Parameters.AddWithValue("@Cadenza", nome_cadenza)
                                                .Parameters.AddWithValue("@durata", rs11("durata"))
                                                ' Scadenza receives the row's due date, or today's
                                                ' date when the field was null.
                                                .Parameters.AddWithValue("@Scadenza", riadata)
                                                .ExecuteNonQuery()


                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With

                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                        ' Cancelling between user checks ends the method before
                                        ' the specialist checks and interventions of this sheet.
                                        If Com_Esci_C = True Then Exit Sub

                                    End While

                                    ' The reader is closed before the specialist query opens its
                                    ' own. rsBott still points at this closed reader afterwards.
                                    rs11.Close()

                                End If

                                ' Specialist checks (Utente=false) are added when Ck_av_co_dit is
                                ' checked.
                                If Ck_av_co_dit.Checked = True Then
                                    ' PRENDO I BOTTONI CONTROLLI
                                    ' nr = 1  dal personale specializzato
                                    ' nr = 0 dall'utente

                                    Comando1 = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ? and Utente=false  order by Titolo"
                                    ' Specialist checks differ from user checks only in
                                    ' Utente=false, the Utente label and the description gate.
                                    Dim cmd11 As New OleDbCommand(Comando1, pconn)
                                    cmd11.Parameters.AddWithValue("@IDSchede", rsSch1.Item("idschede"))
                                    Dim rs11 As OleDbDataReader = cmd11.ExecuteReader()
                                    ' As in the user branch, rsBott now points at this reader for
                                    ' the outer Catch.
                                    rsBott = rs11

                                    While rs11.Read

                                        Lista_Nome3 = rs11("Codice")
                                        cadenza = "" & rs11("Cadenza")
                                        ' conta_cad and the name lookups below follow the same
                                        ' rules as in the user-check branch.
                                        conta_cad = ControllaCadenza(cadenza)
                                        If rs11("Ditta") Is DBNull.Value = False Then
                                            Nome_Ditta = TrovaNome("Tab_Ditte", rs11("Ditta"))
                                        Else
                                            Nome_Ditta = ""
                                        End If
                                        If rs11("Procedura") Is DBNull.Value = False Then
                                            Nome_Proc = TrovaNome("Tab_Controllo", "" & rs11("Procedura"))
                                        Else
                                            Nome_Proc = ""
                                        End If
                                        ' ID111 plays the same role as ID2111 in the user branch:
                                        ' it is the key for both CreaTotale lookups.
                                        Dim ID111 As Object = rs11("idtabbot")


                                        Dim Tabella3 As Object = "Tab_Con_RP"
                                        'Requisiti di prestazione
                                        Ritorno = "" & CreaTotale(Tabella3, ID111)
                                        Dim Tabella4 As Object = "Tab_Con_AN"
                                        Ritorno1 = "" & CreaTotale(Tabella4, ID111)

                                        nome_cadenza = Nothing

                                        Select Case cadenza

                                            Case "A guasto"
                                                'Attenzione
                                                nome_cadenza = "A guasto"
                                            Case "Quando occorre"
                                                'Attenzione
                                                nome_cadenza = "Quando occorre"
                                            Case Else
                                                ' The day count is computed as in the user branch:
                                                ' Periodicita through Val, multiplied by conta_cad.
                                                nome_cadenza = Val("" & rs11("Periodicita")) * conta_cad
                                                nome_cadenza = nome_cadenza & " giorni"

                                        End Select
                                        ' The default matches the user branch: a null Scadenza
                                        ' becomes today's date.
                                        If rs11("Scadenza") Is DBNull.Value = True Then
                                            riadata = Date.Today.ToString
                                        Else
                                            riadata = rs11("Scadenza")
                                        End If

                                        Q = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(Q, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                                .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                                .Parameters.AddWithValue("@IDBottoni", rs11("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", Lista_Nome2 & "/" & Lista_Nome3)
                                                .Parameters.AddWithValue("@titolo", rs11("Titolo"))
                                                ' "dal personale specializzato" matches Utente=false
                                                ' in this branch's query.
                                                .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                ' Specialist check descriptions depend on
                                                ' Ck_av_co_des. When it is cleared, the row is
                                                ' written with an empty description.
                                                If Ck_av_co_des.Checked = True Then
                                                    .Parameters.AddWithValue("@descrizione", rs11("Descrizione"))
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If

                                                .Parameters.AddWithValue("@Procedura", "" & Nome_Proc)
                                                .Parameters.AddWithValue("@Ditta", "" & Nome_Ditta)
                                                .Parameters.AddWithValue("@Periodicita", rs11("Periodicita"))
                                                .Parameters.AddWithValue("@Requisiti", "" & Ritorno)
                                                .Parameters.AddWithValue("@Anomalie", "" & Ritorno1)

                                                .Parameters.AddWithValue("@Cadenza", nome_cadenza)
                                                .Parameters.AddWithValue("@durata", rs11("durata"))
                                                .Parameters.AddWithValue("@Scadenza", riadata)
                                                .ExecuteNonQuery()


                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With

                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                        ' Cancelling here ends the method before any intervention
                                        ' row of this sheet.
                                        If Com_Esci_C = True Then Exit Sub

                                    End While

                                    ' The reader is closed. rsBott keeps pointing at it until
                                    ' another branch reassigns it.
                                    rs11.Close()


                                End If


                                ' Interventions (B_inma) need Ck_av_in. The user and specialist
                                ' parts then depend on Ck_av_in_ut and Ck_av_in_dit, and both use
                                ' Ck_av_in_des for the description.
                                If Ck_av_in.Checked = True Then
                                    ' User interventions are buttons of kind 'B_inma' with
                                    ' Utente=true, sorted by Titolo.
                                    If Ck_av_in_ut.Checked = True Then
                                        ' PRENDO I BOTTONI CONTROLLI
                                        ' nr = 1  dal personale specializzato
                                        ' nr = 0 dall'utente

                                        Comando1 = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ? and Utente=true  order by Titolo"
                                        Dim cmd11 As New OleDbCommand(Comando1, pconn)
                                        cmd11.Parameters.AddWithValue("@IDSchede", rsSch1.Item("idschede"))
                                        Dim rs11 As OleDbDataReader = cmd11.ExecuteReader()
                                        ' rsBott now points at this reader, so the outer Catch can
                                        ' close it if reading fails.
                                        rsBott = rs11
                                        While rs11.Read

                                            Lista_Nome3 = rs11("Codice")
                                            cadenza = "" & rs11("Cadenza")
                                            conta_cad = ControllaCadenza(cadenza)
                                            If rs11("Ditta") Is DBNull.Value = False Then
                                                Nome_Ditta = TrovaNome("Tab_Ditte", rs11("Ditta"))
                                            Else
                                                Nome_Ditta = ""
                                            End If
                                            If rs11("Procedura") Is DBNull.Value = False Then
                                                ' Here the raw Procedura field is passed to
                                                ' TrovaNome, without the "" prefix used in the check
                                                ' branches.
                                                Nome_Proc = TrovaNome("Tab_Controllo", rs11("Procedura"))
                                            Else
                                                Nome_Proc = ""
                                            End If

                                            nome_cadenza = Nothing

                                            Select Case cadenza

                                                Case "A guasto"

                                                    nome_cadenza = "A guasto"
                                                Case "Quando occorre"

                                                    nome_cadenza = "Quando occorre"
                                                Case Else
                                                    ' Cadenza follows the same three-way rule as for
                                                    ' checks, with the same Val behaviour on
                                                    ' Periodicita.
                                                    nome_cadenza = Val("" & rs11("Periodicita")) * conta_cad
                                                    nome_cadenza = nome_cadenza & " giorni"

                                            End Select
                                            If rs11("Scadenza") Is DBNull.Value = True Then
                                                riadata = Date.Today.ToString
                                            Else
                                                riadata = rs11("Scadenza")
                                            End If

                                            ' Intervention rows have no Requisiti or Anomalie
                                            ' columns, and no CreaTotale lookup is made for them.
                                            Q = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            ' Fourteen columns and fourteen ? marks. Requisiti and
                                            ' Anomalie stay unset on intervention rows.
                                            Try
                                                STcmd = New OleDbCommand(Q, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                                    .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                                    .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                                    .Parameters.AddWithValue("@IDBottoni", rs11("IDBottoni"))
                                                    .Parameters.AddWithValue("@NBottone", Lista_Nome2 & "/" & Lista_Nome3)
                                                    .Parameters.AddWithValue("@titolo", rs11("Titolo"))
                                                    ' "dall'utente" matches Utente=true in this branch's
                                                    ' query.
                                                    .Parameters.AddWithValue("@Utente", "dall'utente")
                                                    ' Both intervention branches use Ck_av_in_des, so
                                                    ' one checkbox controls the descriptions of user and
                                                    ' specialist interventions alike.
                                                    If Ck_av_in_des.Checked = True Then
                                                        .Parameters.AddWithValue("@descrizione", rs11("Descrizione"))
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    .Parameters.AddWithValue("@Procedura", "" & Nome_Proc)
                                                    .Parameters.AddWithValue("@Ditta", "" & Nome_Ditta)
                                                    .Parameters.AddWithValue("@Periodicita", rs11("Periodicita"))
                                                    .Parameters.AddWithValue("@Cadenza", nome_cadenza)
                                                    .Parameters.AddWithValue("@durata", rs11("durata"))
                                                    .Parameters.AddWithValue("@Scadenza", riadata)
                                                    .ExecuteNonQuery()


                                                End With
                                                With ProgressBarStampe
                                                    .PerformStep()
                                                    If .Value = .Maximum Then
                                                        .Value = 1
                                                    End If
                                                End With

                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                            ' Cancelling here ends the method before the
                                            ' specialist interventions of this sheet.
                                            If Com_Esci_C = True Then Exit Sub

                                        End While

                                        ' The reader is closed before the specialist intervention
                                        ' query runs.
                                        rs11.Close()
                                    End If
                                    ' Specialist interventions are 'B_inma' buttons with
                                    ' Utente=false. They are written after all user interventions
                                    ' of the same sheet.
                                    If Ck_av_in_dit.Checked = True Then

                                        ' PRENDO I BOTTONI CONTROLLI
                                        ' nr = 1  dal personale specializzato
                                        ' nr = 0 dall'utente

                                        Comando1 = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ? and Utente=false  order by Titolo"
                                        Dim cmd11 As New OleDbCommand(Comando1, pconn)
                                        cmd11.Parameters.AddWithValue("@IDSchede", rsSch1.Item("idschede"))
                                        Dim rs11 As OleDbDataReader = cmd11.ExecuteReader()
                                        ' rsBott now points at this last button reader of the
                                        ' sheet.
                                        rsBott = rs11
                                        While rs11.Read

                                            Lista_Nome3 = rs11("Codice")
                                            cadenza = "" & rs11("Cadenza")
                                            conta_cad = ControllaCadenza(cadenza)
                                            If rs11("Ditta") Is DBNull.Value = False Then
                                                Nome_Ditta = TrovaNome("Tab_Ditte", rs11("Ditta"))
                                            Else
                                                Nome_Ditta = ""
                                            End If
                                            If rs11("Procedura") Is DBNull.Value = False Then
                                                Nome_Proc = TrovaNome("Tab_Controllo", rs11("Procedura"))
                                            Else
                                                Nome_Proc = ""
                                            End If

                                            nome_cadenza = Nothing

                                            Select Case cadenza

                                                Case "A guasto"

                                                    nome_cadenza = "A guasto"
                                                Case "Quando occorre"

                                                    nome_cadenza = "Quando occorre"
                                                Case Else
                                                    nome_cadenza = Val("" & rs11("Periodicita")) * conta_cad
                                                    nome_cadenza = nome_cadenza & " giorni"

                                            End Select
                                            If rs11("Scadenza") Is DBNull.Value = True Then
                                                riadata = Date.Today.ToString
                                            Else
                                                riadata = rs11("Scadenza")
                                            End If

                                            Q = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            Try
                                                STcmd = New OleDbCommand(Q, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", Lista_Nome & "/" & Lista_Nome1 & "/" & Lista_Nome2)
                                                    .Parameters.AddWithValue("@NomeScheda", rsSch1("NomeSchede"))
                                                    .Parameters.AddWithValue("@Descrizione_Sche", rsSch1("Descrizione"))
                                                    .Parameters.AddWithValue("@IDBottoni", rs11("IDBottoni"))
                                                    .Parameters.AddWithValue("@NBottone", Lista_Nome2 & "/" & Lista_Nome3)
                                                    .Parameters.AddWithValue("@titolo", rs11("Titolo"))
                                                    ' "dal personale specializzato" matches Utente=false
                                                    ' in this branch's query.
                                                    .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                    If Ck_av_in_des.Checked = True Then
                                                        .Parameters.AddWithValue("@descrizione", rs11("Descrizione"))
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    .Parameters.AddWithValue("@Procedura", "" & Nome_Proc)
                                                    .Parameters.AddWithValue("@Ditta", "" & Nome_Ditta)
                                                    .Parameters.AddWithValue("@Periodicita", rs11("Periodicita"))
                                                    .Parameters.AddWithValue("@Cadenza", nome_cadenza)
                                                    .Parameters.AddWithValue("@durata", rs11("durata"))
                                                    .Parameters.AddWithValue("@Scadenza", riadata)
                                                    .ExecuteNonQuery()


                                                End With
                                            Catch ex As Exception
                                                ' A failed insert shows its message. The bar still
                                                ' steps just below.
                                                MsgBox(ex.Message)
                                            End Try

                                            ' In this branch the progress step sits outside the
                                            ' Try, so the bar also advances when the insert fails.
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With


                                            ' Cancelling between specialist interventions ends the
                                            ' method. The sheet loop does not continue.
                                            If Com_Esci_C = True Then Exit Sub

                                        End While

                                        ' The last button reader of the sheet is closed here, and
                                        ' the loop moves on to the next sheet.
                                        rs11.Close()

                                    End If


                                End If
                            End While

                            ' This is the normal end of the second sheet pass. After an exception
                            ' this line is skipped, and the Catch closes the reader instead.
                            rsSch1.Close()

                        Catch ex As Exception
                            ' One message is shown for the whole remaining sheet pass. The loop
                            ' then reads the next component from rs2.
                            MsgBox(ex.Message)
                            ' rsBott may point at a reader from an earlier branch or sheet that is
                            ' already closed. The IsClosed test avoids closing it twice.
                            If rsBott IsNot Nothing AndAlso Not rsBott.IsClosed Then rsBott.Close()
                            ' If the exception came from reopening the sheet reader, rsSch1 still
                            ' refers to the first-pass reader. That reader is already closed, so
                            ' the test skips it.
                            If Not rsSch1.IsClosed Then rsSch1.Close()
                        End Try
                    End While
                End If
                ' The component reader is closed here whether or not it had rows.
                rs2.Close()
            End While
            ' Closed after all components of every listed subsystem of this building have been
            ' written.
            rs1F.Close()
        End While

        ' Closed after the last building. A normal run then reaches Fine0.
        rsF.Close()


' Cancel target. It is the last statement, so GoTo Fine0 and Exit Sub both leave the method
' straight away.
Fine0:

    End Sub

End Class
