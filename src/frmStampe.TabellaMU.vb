' Builds the print tables Stampa_Sub and Stampa_Temp for a report of the building hierarchy: each
' building's printable subsystems, their components, each component's cards, and each card's
' button records (diagnosis, anomalies, maintenance, notes). Crea_Tabella_MU calls PulisciTabelle
' and then walks Fabbricati, Subsistemi, Componenti and Schede. It does this with nested
' OleDbDataReaders on the shared connection pconn, writing one parameterized INSERT per output row
' through the form field STcmd. The IDBottoni column tags what kind of row each Stampa_Temp record
' is. It holds "com" plus a counter for components, "sche" plus a counter for card headers, a
' plain "sche" for card details, and the Tab_Bottoni code for button rows. The check boxes
' Ck_mu_imm and Ck_mu_des decide whether images and descriptions are copied. ProgressBarStampe
' ticks on each successful insert, and the flag Com_Esci_C is checked after most inserts so that a
' run can stop early.
Imports System.Data.OleDb

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rows go out in the order set by each query's ORDER BY. For every subsystem, Stampa_Temp
    ''' first receives all its component rows. Then, component by component, it receives all card
    ''' header rows, followed by each card's detail row and button rows. Codes are joined with "/"
    ''' into path strings, so subsystem "1", component "3" and card "4" give ncompo "1/3" and
    ''' nscheda "1/3/4".
    ''' </summary>
    Private Sub Crea_Tabella_MU()

        Dim sql As String = Nothing
        Dim sql1 As String = Nothing
        Dim sql2 As String = Nothing
        Dim sql3 As String = Nothing
        Dim sql4 As String = Nothing
        Dim sql5 As String = Nothing
        Dim sql6 As String = Nothing
        Dim sql7 As String = Nothing
        Dim sql8 As String = Nothing
        Dim ncompo As Integer
        Dim nscheda As Integer
        Dim ncadenza As String = Nothing
        Dim Unita_misura As String = Nothing
        Dim ditta As String = Nothing
        Dim procedura As String = Nothing
        Dim nsubsistema As String = Nothing
        Dim ncompohh As String = Nothing
        Dim nsche As String = Nothing
        Dim requiss As String = Nothing
        Dim anomaliass As String = Nothing

        Call PulisciTabelle()

        ' Buildings are visited in IDFabbricato order. This reader stays open for the whole run,
        ' and every nested query below is issued while it is open.
        sql = "select * from Fabbricati order by IDFabbricato"
        Dim cmd As New OleDbCommand(sql, pconn)
        Dim dtrFabb As OleDbDataReader = cmd.ExecuteReader
        Do While dtrFabb.Read()
            ' Only subsystems flagged fl_st whose vuoto is not 3 are printed. Any other subsystem
            ' is skipped together with all its components and cards, because those are only
            ' reached from here.
            sql1 = "select * from Subsistemi where idfabbricato=? and fl_st=true and vuoto<>3 order by IDInserimento"
            Dim cmd1 As New OleDbCommand(sql1, pconn)
            cmd1.Parameters.AddWithValue("@IDFabbricato", dtrFabb.Item("IDFabbricato"))
            Dim dtrSub As OleDbDataReader = cmd1.ExecuteReader
            Do While dtrSub.Read()
                ' The subsystem Codice is stored as IDInserimento in Stampa_Sub and becomes the
                ' first segment of every path string built for this subsystem.
                nsubsistema = dtrSub.Item("Codice")
                ' OleDb binds the ? markers by position, not by name, so the AddWithValue calls
                ' must follow the column list order exactly; the @ names serve only as labels. The
                ' same holds for every INSERT below.
                sql8 = "INSERT INTO Stampa_Sub ([IDFabbricato],[IDOpera],[IDInserimento],[NomeSub]) VALUES (?,?,?,?)"
                Try
                    STcmd = New OleDbCommand(sql8, pconn)
                    With STcmd
                        .Parameters.AddWithValue("@IDFabbricato", dtrSub.Item("IDFabbricato"))
                        .Parameters.AddWithValue("@IDOpera", dtrFabb.Item("IDOpera"))
                        .Parameters.AddWithValue("@IDInserimento", nsubsistema)
                        .Parameters.AddWithValue("@NomeSub", dtrSub.Item("NomeSubsistema"))
                        .ExecuteNonQuery()

                        ' PerformStep adds Step to Value, and when Maximum is reached the bar
                        ' restarts at 1. The bar therefore cycles as a busy indicator instead of
                        ' showing a share of the work, which is never counted in advance.
                        With ProgressBarStampe
                            .PerformStep()
                            If .Value = .Maximum Then
                                .Value = 1
                            End If
                        End With

                    End With
                Catch ex As Exception
                    ' A failed insert shows its message and the loop carries on with the next
                    ' record. Because the progress step sits inside the Try, failed rows do not
                    ' move the bar.
                    MsgBox(ex.Message)
                End Try
                ' Com_Esci_C is read after each subsystem row. When it is set, both open readers
                ' are closed and the method returns, leaving the rest of the hierarchy unwritten.
                If Com_Esci_C = True Then
                    dtrSub.Close()
                    dtrFabb.Close()
                    Exit Sub
                End If

                sql2 = "select * from Componenti where IDSubsistema = ? and fl_st=true order by idinserimento"
                Dim cmd2 As New OleDbCommand(sql2, pconn)
                cmd2.Parameters.AddWithValue("@IDSubsistema", dtrSub.Item("IDSubsistema"))
                Dim dtrCompo As OleDbDataReader = cmd2.ExecuteReader
                ' ncompo restarts for each subsystem and counts from 1, so the component rows of
                ' one subsystem are tagged com1, com2, com3 and so on in query order.
                ncompo = 0
                If dtrCompo.HasRows Then
                    Do While dtrCompo.Read()
                        ncompohh = dtrCompo.Item("Codice")
                        ncompo = ncompo + 1
                        sql8 = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        Try
                            STcmd = New OleDbCommand(sql8, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", dtrSub.Item("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", dtrFabb.Item("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", nsubsistema)
                                .Parameters.AddWithValue("@nomesubsistema", dtrSub.Item("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", dtrSub.Item("Descrizione"))
                                ' The component path joins the subsystem and component codes, for
                                ' example "1" and "3" give "1/3".
                                .Parameters.AddWithValue("@ncompo", nsubsistema & "/" & ncompohh)
                                .Parameters.AddWithValue("@nomecomponente", dtrCompo.Item("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", dtrCompo.Item("Descrizione"))
                                .Parameters.AddWithValue("@IDBottoni", "com" & ncompo)
                                .ExecuteNonQuery()

                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then
                                        .Value = 1
                                    End If
                                End With

                            End With
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        If Com_Esci_C = True Then Exit Sub
                    Loop
                End If
                ' A data reader only moves forward, so the second pass over the same components
                ' runs sql2 again on a new command once the first reader is closed. The two passes
                ' are what place all component rows of a subsystem ahead of any of its card rows.
                dtrCompo.Close()
                Dim cmd4 As New OleDbCommand(sql2, pconn)
                cmd4.Parameters.AddWithValue("@IDSubsistema", dtrSub.Item("IDSubsistema"))
                dtrCompo = cmd4.ExecuteReader
                ncompo = 0
                If dtrCompo.HasRows Then
                    Do While dtrCompo.Read()
                        ncompohh = dtrCompo.Item("Codice")
                        ' Each component's cards are also read twice: the first pass writes one
                        ' header row per card, and the second writes each card's detail row and
                        ' its button rows.
                        sql3 = "select * from Schede where IDComponente = ? and fl_st=true order by idinserimento"
                        Dim cmd3 As New OleDbCommand(sql3, pconn)
                        cmd3.Parameters.AddWithValue("@IDComponente", dtrCompo.Item("IDComponente"))
                        Dim dtrsch As OleDbDataReader = cmd3.ExecuteReader
                        ' nscheda restarts for every component, so its card header rows are tagged
                        ' sche1, sche2 and so on in idinserimento order.
                        nscheda = 0
                        Do While dtrsch.Read()
                            nsche = dtrsch.Item("Codice")
                            nscheda = nscheda + 1
                            sql8 = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
                            Try
                                STcmd = New OleDbCommand(sql8, pconn)
                                With STcmd
                                    .Parameters.AddWithValue("@IDFabbricato", dtrSub.Item("IDFabbricato"))
                                    .Parameters.AddWithValue("@IDOpera", dtrFabb.Item("IDOpera"))
                                    .Parameters.AddWithValue("@nsubsistema", nsubsistema)
                                    .Parameters.AddWithValue("@nomesubsistema", dtrSub.Item("NomeSubsistema"))
                                    .Parameters.AddWithValue("@Descrizione_Sub", dtrSub.Item("Descrizione"))
                                    .Parameters.AddWithValue("@ncompo", nsubsistema & "/" & ncompohh)
                                    .Parameters.AddWithValue("@nomecomponente", dtrCompo.Item("NomeComponente"))
                                    .Parameters.AddWithValue("@Descrizione_Com", dtrCompo.Item("Descrizione"))
                                    ' The card path adds the card code to the component path, for
                                    ' example "1/3" and card "4" give "1/3/4".
                                    .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                    .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                    .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                    .Parameters.AddWithValue("@IDBottoni", "sche" & nscheda)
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
                            If Com_Esci_C = True Then Exit Sub
                        Loop
                        dtrsch.Close()

                        ' The card query is run again on a fresh command because the first card
                        ' reader has already been read to the end and closed.
                        Dim cmd5 As New OleDbCommand(sql3, pconn)
                        cmd5.Parameters.AddWithValue("@IDComponente", dtrCompo.Item("IDComponente"))
                        dtrsch = cmd5.ExecuteReader
                        Do While dtrsch.Read()
                            nsche = dtrsch.Item("Codice")
                            ' The detail row carries only card fields and leaves the building,
                            ' subsystem and component columns out. Its IDBottoni is plain "sche",
                            ' which sets it apart from the numbered header rows.
                            sql8 = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[usocorretto],[Immagine],[IDBottoni]) VALUES (?,?,?,?,?,?)"
                            Try
                                STcmd = New OleDbCommand(sql8, pconn)
                                With STcmd
                                    .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                    .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                    .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                    .Parameters.AddWithValue("@usocorretto", dtrsch.Item("usocorretto"))
                                    ' Images are copied only when Ck_mu_imm is checked; otherwise
                                    ' an empty string is stored in their place.
                                    If Ck_mu_imm.Checked = True Then
                                        .Parameters.AddWithValue("@Immagine", dtrsch.Item("Immagine"))
                                    Else
                                        .Parameters.AddWithValue("@Immagine", "")
                                    End If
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

                            'BOTTONI DIAGNOSI
                            sql4 = "select * from Tab_Bottoni where IDBottoni='B_diag' and IDSchede = ?"
                            ' Diagnosis records for this card are copied with their title and full
                            ' description. Unlike anomalies and maintenance, they ignore Ck_mu_des
                            ' and get no NBottone.
                            Dim cmd6 As New OleDbCommand(sql4, pconn)
                            cmd6.Parameters.AddWithValue("@IDSchede", dtrsch.Item("idschede"))
                            Dim dtrdiag As OleDbDataReader = cmd6.ExecuteReader
                            Do While dtrdiag.Read()
                                sql8 = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[titolo],[descrizione]) VALUES (?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(sql8, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                        .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                        ' IDBottoni comes straight from Tab_Bottoni, so these rows
                                        ' carry the B_diag tag rather than a com or sche tag.
                                        .Parameters.AddWithValue("@IDBottoni", dtrdiag.Item("IDBottoni"))
                                        .Parameters.AddWithValue("@titolo", dtrdiag.Item("Titolo"))
                                        .Parameters.AddWithValue("@descrizione", dtrdiag.Item("Descrizione"))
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
                                If Com_Esci_C = True Then Exit Sub
                            Loop
                            dtrdiag.Close()

                            'BOTTONI anomalie
                            sql5 = "select * from Tab_Bottoni where IDBottoni = " & "'" & "B_anom" & "'" & " and IDSchede = ? order by Titolo"
                            ' Anomaly records for the card are read sorted by Titolo rather than
                            ' by insertion order.
                            Dim cmd7 As New OleDbCommand(sql5, pconn)
                            cmd7.Parameters.AddWithValue("@IDSchede", dtrsch.Item("idschede"))
                            Dim dtrAnom As OleDbDataReader = cmd7.ExecuteReader
                            Do While dtrAnom.Read()
                                Dim idbot As String = dtrAnom.Item("Codice")
                                sql8 = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[descrizione]) VALUES (?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(sql8, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                        .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                        .Parameters.AddWithValue("@IDBottoni", dtrAnom.Item("IDBottoni"))
                                        ' NBottone joins the card code and the button Codice, for
                                        ' example card "4" and button "2" give "4/2". It does not
                                        ' include the full subsystem/component path.
                                        .Parameters.AddWithValue("@NBottone", nsche & "/" & idbot)
                                        .Parameters.AddWithValue("@titolo", dtrAnom.Item("Titolo"))
                                        ' With Ck_mu_des unchecked, the anomaly title is kept but
                                        ' its description is stored as an empty string.
                                        If Ck_mu_des.Checked = True Then
                                            .Parameters.AddWithValue("@descrizione", dtrAnom.Item("Descrizione"))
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
                                If Com_Esci_C = True Then Exit Sub
                            Loop
                            dtrAnom.Close()

                            'BOTTONI MANUTENZIONI
                            'MANUTENZIONE DALL'UTENTE
                            sql6 = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ? and Utente=true " & " order by Titolo"
                            ' User maintenance records are those tagged B_cont with Utente set.
                            ' Each one becomes a single row enriched with looked-up names, totals,
                            ' a cadence text and a due date.
                            Dim cmd8 As New OleDbCommand(sql6, pconn)
                            cmd8.Parameters.AddWithValue("@IDSchede", dtrsch.Item("idschede"))
                            Dim dtrCont As OleDbDataReader = cmd8.ExecuteReader
                            Do While dtrCont.Read()
                                Dim idbot As String = dtrCont.Item("Codice")
                                ' Prefixing "" turns a null Cadenza into an empty string, so the
                                ' comparisons below never meet DBNull. An empty cadence falls
                                ' through to the computed day count.
                                ncadenza = "" & dtrCont.Item("Cadenza")
                                ' The value returned here is used only as the day multiplier in
                                ' the cadence calculation below.
                                Unita_misura = ControllaCadenza(ncadenza)
                                ' The company name is looked up only when Ditta is set; otherwise
                                ' an empty name is stored.
                                If Not dtrCont.Item("Ditta") Is DBNull.Value Then
                                    ditta = TrovaNome("Tab_Ditte", dtrCont.Item("Ditta"))
                                Else
                                    ditta = ""
                                End If
                                If Not dtrCont.Item("Procedura") Is DBNull.Value Then
                                    ' Here Procedura is turned into text before the lookup.
                                    procedura = TrovaNome("Tab_Controllo", "" & dtrCont.Item("Procedura"))
                                Else
                                    procedura = ""
                                End If
                                Dim idtabbot As Object = dtrCont.Item("idtabbot")
                                ' CreaTotale is called twice with the same idtabbot, once on
                                ' Tab_Con_RP and once on Tab_Con_AN. The results fill the
                                ' Requisiti and Anomalie columns, which only this maintenance
                                ' block writes.
                                requiss = CreaTotale("Tab_Con_RP", idtabbot)
                                anomaliass = CreaTotale("Tab_Con_AN", idtabbot)
                                Dim cadenzahh As String = Nothing
                                ' The two cadence words "A guasto" and "Quando occorre" are passed
                                ' through unchanged; they are not turned into a day count.
                                If ncadenza = "A guasto" Then
                                    cadenzahh = "A guasto"
                                ElseIf ncadenza = "Quando occorre" Then
                                    cadenzahh = "Quando occorre"
                                Else
                                    ' Any other cadence is Periodicita times the unit from
                                    ' ControllaCadenza, expressed in days. For example,
                                    ' Periodicita 2 and a unit of 30 give "60 giorni". A null
                                    ' Periodicita counts as 0.
                                    cadenzahh = Val("" & dtrCont.Item("Periodicita")) * Unita_misura
                                    cadenzahh = cadenzahh & " giorni"
                                End If
                                Dim scagli As Date
                                ' When Scadenza is missing, today's date goes into the row. It is
                                ' formatted as text and read back into a Date, which leaves
                                ' midnight of today.
                                If dtrCont.Item("Scadenza") Is DBNull.Value Then
                                    scagli = Date.Today.ToString
                                Else
                                    scagli = dtrCont.Item("Scadenza")
                                End If
                                ' Sixteen columns match sixteen markers, and the parameters below
                                ' follow that same order.
                                sql8 = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(sql8, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                        .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                        .Parameters.AddWithValue("@IDBottoni", dtrCont.Item("IDBottoni"))
                                        .Parameters.AddWithValue("@NBottone", nsche & "/" & idbot)
                                        .Parameters.AddWithValue("@titolo", dtrCont.Item("Titolo"))
                                        ' Utente is stored as a fixed label rather than the
                                        ' record's own Utente flag.
                                        .Parameters.AddWithValue("@Utente", "dall'utente")
                                        If Ck_mu_des.Checked = True Then
                                            .Parameters.AddWithValue("@descrizione", dtrCont.Item("Descrizione"))
                                        Else
                                            .Parameters.AddWithValue("@descrizione", "")
                                        End If
                                        ' Appending "" turns a Nothing into an empty string, so
                                        ' Procedura, Ditta, Requisiti and Anomalie are always
                                        ' stored as text.
                                        .Parameters.AddWithValue("@Procedura", procedura & "")
                                        .Parameters.AddWithValue("@Ditta", ditta & "")
                                        ' Periodicita is stored as read, null included, next to
                                        ' the Cadenza text derived from it.
                                        .Parameters.AddWithValue("@Periodicita", dtrCont.Item("Periodicita"))
                                        .Parameters.AddWithValue("@Requisiti", requiss & "")
                                        .Parameters.AddWithValue("@Anomalie", anomaliass & "")
                                        .Parameters.AddWithValue("@Cadenza", cadenzahh)
                                        .Parameters.AddWithValue("@durata", dtrCont.Item("durata"))
                                        .Parameters.AddWithValue("@Scadenza", scagli)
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
                                If Com_Esci_C = True Then Exit Sub
                            Loop
                            dtrCont.Close()

                            'MANUTENZIONE DALLA DITTA
                            sql7 = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ? and Utente=true " & " order by Titolo"
                            ' Maintenance records tagged B_inma are selected with the same
                            ' Utente=true filter. They go through the same steps as B_cont, except
                            ' that Procedura is passed to TrovaNome without the text prefix and no
                            ' Requisiti or Anomalie totals are computed.
                            Dim cmd9 As New OleDbCommand(sql7, pconn)
                            cmd9.Parameters.AddWithValue("@IDSchede", dtrsch.Item("idschede"))
                            Dim dtrContDit As OleDbDataReader = cmd9.ExecuteReader
                            Do While dtrContDit.Read()
                                Dim idbot As String = dtrContDit.Item("Codice")
                                ncadenza = "" & dtrContDit.Item("Cadenza")
                                Unita_misura = ControllaCadenza(ncadenza)
                                If Not dtrContDit.Item("Ditta") Is DBNull.Value Then
                                    ditta = TrovaNome("Tab_Ditte", dtrContDit.Item("Ditta"))
                                Else
                                    ditta = ""
                                End If
                                If Not dtrContDit.Item("Procedura") Is DBNull.Value Then
                                    procedura = TrovaNome("Tab_Controllo", dtrContDit.Item("Procedura"))
                                Else
                                    procedura = ""
                                End If
                                Dim cadenzahh As String = Nothing
                                If ncadenza = "A guasto" Then
                                    cadenzahh = "A guasto"
                                ElseIf ncadenza = "Quando occorre" Then
                                    cadenzahh = "Quando occorre"
                                Else
                                    ' This uses the same day conversion as the B_cont block above,
                                    ' with this reader's Periodicita.
                                    cadenzahh = Val("" & dtrContDit.Item("Periodicita")) * Unita_misura
                                    cadenzahh = cadenzahh & " giorni"
                                End If
                                Dim scagli As Date
                                If dtrContDit.Item("Scadenza") Is DBNull.Value Then
                                    scagli = Date.Today.ToString
                                Else
                                    scagli = dtrContDit.Item("Scadenza")
                                End If
                                ' Fourteen columns match fourteen markers; Requisiti and Anomalie
                                ' are left out of this row.
                                sql8 = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(sql8, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                        .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                        .Parameters.AddWithValue("@IDBottoni", dtrContDit.Item("IDBottoni"))
                                        .Parameters.AddWithValue("@NBottone", nsche & "/" & idbot)
                                        .Parameters.AddWithValue("@titolo", dtrContDit.Item("Titolo"))
                                        .Parameters.AddWithValue("@Utente", "dall'utente")
                                        If Ck_mu_des.Checked = True Then
                                            .Parameters.AddWithValue("@descrizione", dtrContDit.Item("Descrizione"))
                                        Else
                                            .Parameters.AddWithValue("@descrizione", "")
                                        End If
                                        .Parameters.AddWithValue("@Procedura", procedura & "")
                                        .Parameters.AddWithValue("@Ditta", ditta & "")
                                        .Parameters.AddWithValue("@Periodicita", dtrContDit.Item("Periodicita"))
                                        .Parameters.AddWithValue("@Cadenza", cadenzahh)
                                        .Parameters.AddWithValue("@durata", dtrContDit.Item("durata"))
                                        .Parameters.AddWithValue("@Scadenza", scagli)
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
                                If Com_Esci_C = True Then Exit Sub
                            Loop
                            dtrContDit.Close()


                            'BOTTONI NOTE
                            sql4 = "select * from Tab_Bottoni where IDBottoni='B_note' and IDSchede = ?"
                            ' Notes have no ORDER BY, and their description is always copied,
                            ' whatever the state of Ck_mu_des.
                            Dim cmd10 As New OleDbCommand(sql4, pconn)
                            cmd10.Parameters.AddWithValue("@IDSchede", dtrsch.Item("idschede"))
                            Dim dtrnote As OleDbDataReader = cmd10.ExecuteReader
                            Do While dtrnote.Read()
                                sql8 = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[titolo],[descrizione]) VALUES (?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(sql8, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@nscheda", nsubsistema & "/" & ncompohh & "/" & nsche)
                                        .Parameters.AddWithValue("@NomeScheda", dtrsch.Item("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", dtrsch.Item("Descrizione"))
                                        .Parameters.AddWithValue("@IDBottoni", dtrnote.Item("IDBottoni"))
                                        .Parameters.AddWithValue("@titolo", dtrnote.Item("Titolo"))
                                        .Parameters.AddWithValue("@descrizione", dtrnote.Item("Descrizione"))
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
                                If Com_Esci_C = True Then Exit Sub
                            Loop
                            dtrnote.Close()
                        Loop
                        ' This closes the second card reader of the current component; the next
                        ' component opens its own pair of card readers.
                        dtrsch.Close()
                    Loop
                End If
                ' This closes the second component reader, after every component of the subsystem
                ' has had its card rows written.
                dtrCompo.Close()
            Loop
            dtrSub.Close()
        Loop
        ' Readers close innermost first, and the building reader is closed last, once every
        ' building has been processed.
        dtrFabb.Close()

    End Sub

End Class
