' Fills the print tables for the inspection sheets by walking buildings, then their printable
' subsystems, components and cards, and appending one row per item with parameterised OleDb
' inserts on the shared connection pconn. Each subsystem gets a row in Stampa_Sub, and every other
' row goes to Stampa_Temp. The check boxes on the form decide which detail sections (procedures,
' anomalies, checks, wall-integrity items) are written and whether their images and descriptions
' are copied. After every insert the shared ProgressBarStampe steps and the flag Com_Esci_C is
' tested, so setting that flag stops the build after the current row.
Imports System.Data.OleDb
Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

#Region "Stampa Fogli Verifiche"

    'TABELLA PER LA STAMPA NEI FOGLI VERIFICHE
    Private Sub Crea_Tabella_FV()

        'variabili
        Dim strCompo As String
        Dim Procedura As String
        Dim nscheda As String
        Dim periodicita As String
        Dim Requisiti As String
        Dim Anomalie As String
        Dim Cadenza As String
        Dim Ditta As String
        Dim r As String = Nothing
        Dim ISD As String = Nothing

        ' Runs before any row is written. Every insert below only appends, so whatever this call
        ' leaves in Stampa_Sub and Stampa_Temp stays beside the new rows.
        PulisciTabelle()

        ' Maps the Tab_Bottoni Procedura number to its title. Slot 0 has no label, and only 1 and
        ' 2 ever produce a row further down.
        Dim tipo_proc(3) As String
        tipo_proc(0) = Nothing
        tipo_proc(1) = "Riciclabile"
        tipo_proc(2) = "Parzialmente Riciclabile"
        tipo_proc(3) = "Non Riciclabile"

        Dim j As Integer
        Dim Proc As String

        ' The building reader stays open through all the nested loops, because every row written
        ' for a subsystem also takes IDOpera from the current building.
        Dim CmdI As New OleDbCommand("select * from Fabbricati order by IDFabbricato", pconn)
        Dim RdI As OleDbDataReader
        RdI = CmdI.ExecuteReader
        While RdI.Read
            'ciclo su tutti gli edifici 
            ISD = "select * from Subsistemi where idfabbricato=? and fl_st=true and vuoto<>3 order by IDInserimento"

            ' Keeps only subsystems of this building whose fl_st flag is true and whose vuoto is
            ' not 3. They are read in IDInserimento order, which is the order their rows are
            ' appended.
            Dim CmdS As New OleDbCommand(ISD, pconn)
            ' OleDb binds "?" placeholders by position, not by the parameter names given here. The
            ' order of the AddWithValue calls must therefore match the order of the placeholders
            ' in every command in this method.
            CmdS.Parameters.AddWithValue("@idfabbricato", RdI!IDFabbricato)
            Dim RdS As OleDbDataReader = CmdS.ExecuteReader
            Dim k As String
            While RdS.Read
                ' The subsystem code k is the first segment of every path code built below. For
                ' example, with k = "2", component "5" and card "3", the paths are "2/5" and
                ' "2/5/3".
                k = RdS.Item("Codice") 'numero interno subsistema corrente
                'Inserimento Subsistema

                r = "INSERT INTO Stampa_Sub ([IDFabbricato],[IDOpera],[IDInserimento],[NomeSub]) VALUES (?,?,?,?)"
                ' Writes the subsystem's heading row. A failed insert only shows the message, and
                ' the loop goes on with the component rows.
                Try
                    STcmd = New OleDbCommand(r, pconn)
                    With STcmd
                        .Parameters.AddWithValue("@IDFabbricato", RdS.Item("IDFabbricato"))
                        .Parameters.AddWithValue("@IDOpera", RdI.Item("IDOpera"))
                        ' This column receives the subsystem's Codice (k), not an IDInserimento
                        ' value read from the subsystem row.
                        .Parameters.AddWithValue("@IDInserimento", k)
                        .Parameters.AddWithValue("@NomeSub", RdS!NomeSubsistema)
                        .ExecuteNonQuery()
                        ' The bar advances once per written row. When it reaches Maximum it jumps
                        ' back to 1, so it cycles instead of stopping full, since the total row
                        ' count is not known in advance.
                        With ProgressBarStampe
                            .PerformStep()
                            If .Value = .Maximum Then .Value = 1
                        End With
                    End With
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                ' Com_Esci_C is the stop flag. Here the subsystem and building readers are closed
                ' before returning, and the later checks in this method return straight away.
                If Com_Esci_C = True Then RdS.Close() : RdI.Close() : Exit Sub
                ' Only components with fl_st true are read, in IDInserimento order. The same
                ' command is run twice, once for each of the two passes below.
                Dim COMPO As String = "select * from Componenti where IDSubsistema = ? and fl_st=true order by idinserimento"  'createcommand
                Dim cCOMPO As New OleDbCommand(COMPO, pconn)
                cCOMPO.Parameters.AddWithValue("@IDSubsistema", RdS!IDSubsistema)
                Dim RdCOMPO As OleDbDataReader = cCOMPO.ExecuteReader
                ' A subsystem with no printable components skips both passes. Its reader is still
                ' closed after this block.
                If RdCOMPO.HasRows Then
                    ' Counts components within the current subsystem, so the first pass labels
                    ' them "com1", "com2" and so on, restarting at 1 for each subsystem.
                    Dim nBottC As Integer = 0
                    While RdCOMPO.Read
                        strCompo = RdCOMPO!Codice     'Post Foglio. (n intero compo.)
                        nBottC += 1
                        'Inserimento Componente
                        r = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        ' The first pass writes one short row per component, before any card rows.
                        ' This gives the subsystem a list of all its components.
                        Try
                            STcmd = New OleDbCommand(r, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", RdS.Item("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", RdI.Item("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", k)
                                .Parameters.AddWithValue("@nomesubsistema", RdS!NomeSubsistema)
                                .Parameters.AddWithValue("@Descrizione_Sub", RdS!Descrizione)
                                ' The component path is the subsystem code, a slash, then the
                                ' component code, e.g. "2" and "5" give "2/5".
                                .Parameters.AddWithValue("@ncompo", k & "/" & strCompo)
                                .Parameters.AddWithValue("@nomecomponente", RdCOMPO!NomeComponente)
                                .Parameters.AddWithValue("@Descrizione_Com", RdCOMPO!Descrizione)
                                ' With three components the rows get "com1", "com2", "com3" in
                                ' reader order.
                                .Parameters.AddWithValue("@IDBottoni", "com" & nBottC)
                                .ExecuteNonQuery()
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then .Value = 1
                                End With
                            End With
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        If Com_Esci_C = True Then Exit Sub
                    End While
                    ' A data reader only moves forward, so the same query is run again to walk the
                    ' components a second time.
                    RdCOMPO.Close()
                    RdCOMPO = cCOMPO.ExecuteReader
                    While RdCOMPO.Read
                        strCompo = RdCOMPO!Codice     'Post Foglio. (n intero compo.)
                        'Inserimento Componente
                        r = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        ' The second pass writes another row for the component, this time tagged
                        ' "comp". Its card rows and detail rows follow right after it.
                        Try
                            STcmd = New OleDbCommand(r, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", RdS.Item("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", RdI.Item("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", k)
                                .Parameters.AddWithValue("@nomesubsistema", RdS!NomeSubsistema)
                                .Parameters.AddWithValue("@Descrizione_Sub", RdS!Descrizione)
                                .Parameters.AddWithValue("@ncompo", k & "/" & strCompo)
                                .Parameters.AddWithValue("@nomecomponente", RdCOMPO!NomeComponente)
                                .Parameters.AddWithValue("@Descrizione_Com", RdCOMPO!Descrizione)
                                ' Every second-pass component row carries the fixed tag "comp",
                                ' unlike the numbered "com" tags of the first pass.
                                .Parameters.AddWithValue("@IDBottoni", "comp")
                                .ExecuteNonQuery()
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then .Value = 1
                                End With
                            End With
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        If Com_Esci_C = True Then Exit Sub
                        ' Reads the component's cards with fl_st true, in IDInserimento order. The
                        ' command is kept, because the same query runs again for the detail rows.
                        Dim strScheda As String = "select * from Schede where IDComponente = ? and fl_st=true order by idinserimento"
                        Dim cScheda As New OleDbCommand(strScheda, pconn)
                        cScheda.Parameters.AddWithValue("@IDComponente", RdCOMPO!IDComponente)
                        Dim RdSchede As OleDbDataReader = cScheda.ExecuteReader
                        ' Numbers only the cards that pass VerificaScheda, restarting for each
                        ' component. If cards A, B and C are read and B fails, A becomes "sche1"
                        ' and C becomes "sche2".
                        Dim nBottS As Integer = 0
                        While RdSchede.Read
                            ' Cards that fail VerificaScheda get no row here. The second pass
                            ' applies the same test, so they get no detail rows either.
                            If VerificaScheda(RdSchede!idschede) Then
                                nscheda = RdSchede!Codice      'Post Foglio (n intero scheda)
                                nBottS += 1
                                'Inserimento Scheda
                                r = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(r, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@IDFabbricato", RdS.Item("IDFabbricato"))
                                        .Parameters.AddWithValue("@IDOpera", RdI.Item("IDOpera"))
                                        .Parameters.AddWithValue("@nsubsistema", k)
                                        .Parameters.AddWithValue("@nomesubsistema", RdS!NomeSubsistema)
                                        .Parameters.AddWithValue("@Descrizione_Sub", RdS!Descrizione)
                                        .Parameters.AddWithValue("@ncompo", k & "/" & strCompo)
                                        .Parameters.AddWithValue("@nomecomponente", RdCOMPO!NomeComponente)
                                        .Parameters.AddWithValue("@Descrizione_Com", RdCOMPO!Descrizione)
                                        ' The full card path joins three codes, e.g. subsystem
                                        ' "2", component "5" and card "3" give "2/5/3".
                                        .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                        .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                        .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                        .Parameters.AddWithValue("@IDBottoni", "sche" & nBottS)
                                        .ExecuteNonQuery()
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then .Value = 1
                                        End With
                                    End With
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                If Com_Esci_C = True Then Exit Sub
                            End If
                        End While
                        ' The card reader has to be closed before the same command runs again for
                        ' the detail pass.
                        RdSchede.Close()
                        ' Declared outside the Try so that the handler at the end can close
                        ' whichever Tab_Bottoni reader was open when an error occurred. The one
                        ' variable holds each of the detail queries in turn.
                        Dim RdKproc As OleDbDataReader = Nothing
                        Try
                            ' The card query runs a second time. This pass writes the procedure,
                            ' anomaly and check rows of the cards that got a card row above.
                            RdSchede = cScheda.ExecuteReader
                            While RdSchede.Read
                                If Not VerificaScheda(RdSchede!idschede) Then Continue While
                                nscheda = RdSchede!Codice
                                ' RICICLAGGIO 
                                Dim strKProc As String = "select * from Tab_Bottoni where IDBottoni='B_isdi' and IDSchede = ? order by IDSchede"
                                Dim cKproc As New OleDbCommand(strKProc, pconn)
                                cKproc.Parameters.AddWithValue("@IDSchede", RdSchede!idschede)
                                RdKproc = cKproc.ExecuteReader
                                While RdKproc.Read
                                    ' A Procedura outside 0 to 3 raises an index error, and a null
                                    ' one fails conversion. Either error goes to the outer
                                    ' handler, which shows the message and drops the remaining
                                    ' cards of this component.
                                    Proc = tipo_proc(RdKproc!Procedura)

                                    j = RdKproc!Procedura
                                    Select Case j
                                        ' Only procedures 1 and 2 produce a row. A value of 0 or 3
                                        ' ("Non Riciclabile") writes nothing for this entry.
                                        Case 1, 2
                                            'Inserimento Riciclaggio / Isolamento /Disinfestazione
                                            r = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[Immagine],[IDBottoni],[descrizione],[Titolo],[Periodicita]) VALUES (?,?,?,?,?,?,?,?)"
                                            ' Detail rows fill only the card columns, not the
                                            ' building and subsystem ones. They are tied to their
                                            ' card by the shared path in nscheda and by their
                                            ' place right after it.
                                            Try
                                                STcmd = New OleDbCommand(r, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                                    .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                                    .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                                    ' The card image is copied only when Ck_fv_imm is
                                                    ' ticked. Otherwise an empty string is stored, not a
                                                    ' null.
                                                    If Ck_fv_imm.Checked Then
                                                        .Parameters.AddWithValue("@Immagine", RdSchede!Immagine)
                                                    Else
                                                        .Parameters.AddWithValue("@Immagine", "")
                                                    End If
                                                    ' The plain "sche" tag marks this procedure row. The
                                                    ' card heading rows written earlier carry numbered
                                                    ' tags such as "sche1".
                                                    .Parameters.AddWithValue("@IDBottoni", "sche")
                                                    ' Ck_fv_des decides whether the procedure's own
                                                    ' description text is copied.
                                                    If Ck_fv_des.Checked Then
                                                        .Parameters.AddWithValue("@descrizione", RdKproc!Descrizione)
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    ' The title is the upper-case label of the
                                                    ' procedure, e.g. Procedura 1 gives "RICICLABILE"
                                                    ' and 2 gives "PARZIALMENTE RICICLABILE".
                                                    .Parameters.AddWithValue("@Titolo", UCase(Proc) & "")
                                                    ' Periodicita is copied as stored, without the
                                                    ' cadence arithmetic used for the check rows.
                                                    .Parameters.AddWithValue("@Periodicita", RdKproc!Periodicita)

                                                    .ExecuteNonQuery()
                                                    With ProgressBarStampe

                                                        .PerformStep()
                                                        If .Value = .Maximum Then .Value = 1
                                                    End With
                                                End With
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                            If Com_Esci_C = True Then Exit Sub
                                    End Select
                                End While
                                ' This reader must be closed before the next query reuses the
                                ' variable.
                                RdKproc.Close()
                                If Com_Esci_C = True Then Exit Sub
                                ' Ck_fv_an turns the anomaly section on. Whether the anomaly
                                ' descriptions are copied is decided separately by Ck_fv_an_des.
                                If Ck_fv_an.Checked Then
                                    'ANOMALIE ISOLAMENTO, RICICLAGGIO E DISINFESTAZIONE
                                    Dim strAnom As String = "select * from Tab_Bottoni where IDBottoni = 'B_anom' and IDSchede = ? order by Titolo"
                                    ' Anomaly entries of the card, tagged B_anom, come out sorted
                                    ' by Titolo, which is the order their rows are appended.
                                    Dim cAnom As New OleDbCommand(strAnom, pconn)
                                    cAnom.Parameters.AddWithValue("@IDSchede", RdSchede!idschede)
                                    RdKproc = cAnom.ExecuteReader
                                    While RdKproc.Read
                                        Dim nBott As String
                                        ' Codice is read as the entry's own number and becomes the
                                        ' last segment of NBottone.
                                        nBott = RdKproc!Codice
                                        'Inserimento Anomalie 
                                        r = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[descrizione]) VALUES (?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(r, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                                .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                                .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                                ' Stores the tag read from Tab_Bottoni, so anomaly
                                                ' rows carry "B_anom" in IDBottoni.
                                                .Parameters.AddWithValue("@IDBottoni", RdKproc!IDBottoni)
                                                ' NBottone joins only the card's own code and the
                                                ' entry code, not the full path. Card "3" with entry
                                                ' "1" gives "3/1".
                                                .Parameters.AddWithValue("@NBottone", nscheda & "/" & nBott)
                                                .Parameters.AddWithValue("@titolo", RdKproc!Titolo)
                                                ' When Ck_fv_an_des is cleared the description is
                                                ' stored as an empty string.
                                                If Ck_fv_an_des.Checked Then
                                                    .Parameters.AddWithValue("@descrizione", RdKproc!Descrizione)
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If
                                                .ExecuteNonQuery()
                                                With ProgressBarStampe
                                                    .PerformStep()
                                                    If .Value = .Maximum Then .Value = 1
                                                End With
                                            End With
                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                        If Com_Esci_C = True Then Exit Sub
                                    End While
                                    RdKproc.Close()
                                End If
                                ' User checks need both Ck_fv_co and Ck_fv_co_ut ticked.
                                If Ck_fv_co.Checked = True Then
                                    If Ck_fv_co_ut.Checked = True Then
                                        ' VERIFICHE A CARICO DELLE DITTE A SECONDA DEL TIPO DI USO DELLA SCHEDA
                                        'CONTROLLI PER ISOLAMENTO - DISINFESTAZIONE - RICICLAGGIO            
                                        Dim strKProc3 As String = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ?" & " and Utente=true " & " order by Titolo"
                                        Dim ckproc3 As New OleDbCommand(strKProc3, pconn)
                                        ckproc3.Parameters.AddWithValue("@IDSchede", RdSchede!idschede)
                                        RdKproc = ckproc3.ExecuteReader
                                        While RdKproc.Read
                                            Dim nBott As String
                                            nBott = RdKproc!Codice
                                            ' Prefixing "" turns a null Cadenza into an empty
                                            ' string, so it never matches the two text cases and
                                            ' goes to the multiplication branch.
                                            periodicita = "" & RdKproc!Cadenza
                                            ' The result is a string, and the late-bound
                                            ' multiplication below converts it to a number. So for
                                            ' cadences other than the two text ones it has to hold
                                            ' a numeric string.
                                            Dim i As String = ControllaCadenza(periodicita)
                                            'Verifico se e' stata selezionata una ditta fornitrice durante l'inserimento
                                            If RdKproc!Ditta IsNot System.DBNull.Value Then
                                                ' Ditta holds an id. TrovaNome turns it into a name
                                                ' from Tab_Ditte, and a missing id stores an empty
                                                ' name.
                                                Ditta = TrovaNome("Tab_Ditte", RdKproc!Ditta)
                                            Else
                                                Ditta = ""
                                            End If
                                            If RdKproc!Procedura IsNot System.DBNull.Value Then
                                                ' A non-null Procedura is looked up by name in
                                                ' Tab_Controllo. A null one stores an empty string.
                                                Procedura = TrovaNome("Tab_Controllo", "" & RdKproc!Procedura)
                                            Else
                                                Procedura = ""
                                            End If
                                            ' The check's own key, idtabbot, is passed to
                                            ' CreaTotale for both the requirements and the
                                            ' anomalies. Only the B_cont rows write those two
                                            ' columns.
                                            Dim id As Object = RdKproc!idtabbot
                                            Requisiti = CreaTotale("Tab_Con_RP", id)
                                            Anomalie = CreaTotale("Tab_Con_AN", id)

                                            ' "A guasto" and "Quando occorre" are copied as text.
                                            ' Any other cadence is Periodicita times the factor,
                                            ' e.g. Periodicita 2 and factor "30" give "60 giorni".
                                            Select Case periodicita
                                                Case "A guasto"
                                                    Cadenza = "A guasto"
                                                Case "Quando occorre"
                                                    Cadenza = "Quando occorre"
                                                Case Else
                                                    Cadenza = RdKproc!Periodicita * i
                                                    Cadenza = Cadenza & " giorni"
                                            End Select
                                            Dim Scadenza As Date
                                            ' A check with no due date gets today's date. The text
                                            ' form of today is converted back into the Date
                                            ' variable, so the time part is midnight.
                                            If RdKproc!Scadenza Is System.DBNull.Value Then
                                                Scadenza = Date.Today.ToString
                                            Else
                                                Scadenza = RdKproc!Scadenza
                                            End If


                                            'Inserisco Controllo per utente
                                            r = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            Try
                                                STcmd = New OleDbCommand(r, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                                    .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                                    .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                                    .Parameters.AddWithValue("@IDBottoni", RdKproc!IDBottoni)
                                                    .Parameters.AddWithValue("@NBottone", nscheda & "/" & nBott)
                                                    .Parameters.AddWithValue("@titolo", RdKproc!Titolo)
                                                    ' Marks who performs the check. The specialist block
                                                    ' stores "dal personale specializzato" instead.
                                                    .Parameters.AddWithValue("@Utente", "dall'utente")
                                                    ' The user check's description is always copied.
                                                    ' There is no description box for this section,
                                                    ' unlike the specialist and wall-integrity rows.
                                                    .Parameters.AddWithValue("@descrizione", RdKproc!Descrizione)
                                                    .Parameters.AddWithValue("@Procedura", Procedura & "")
                                                    .Parameters.AddWithValue("@Ditta", Ditta & "")
                                                    .Parameters.AddWithValue("@Periodicita", RdKproc!Periodicita)
                                                    .Parameters.AddWithValue("@Requisiti", Requisiti & "")
                                                    .Parameters.AddWithValue("@Anomalie", Anomalie & "")
                                                    .Parameters.AddWithValue("@Cadenza", Cadenza)
                                                    .Parameters.AddWithValue("@durata", RdKproc!durata)
                                                    .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                    ' A failed insert only shows its message. The bar
                                                    ' step inside the Try is then skipped, but the stop
                                                    ' flag below is still checked.
                                                    .ExecuteNonQuery
                                                    With ProgressBarStampe
                                                        .PerformStep()
                                                        If .Value = .Maximum Then .Value = 1
                                                    End With
                                                End With
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try

                                            If Com_Esci_C = True Then Exit Sub

                                        End While
                                        ' Closes the user-check reader so the specialist query can
                                        ' reuse the variable.
                                        RdKproc.Close()
                                    End If
                                End If

                                ' This block is not nested under Ck_fv_co. Specialist checks are
                                ' written whenever Ck_fv_co_dit is checked, even with Ck_fv_co
                                ' cleared.
                                If Ck_fv_co_dit.Checked Then
                                    'CONTROLLI PER ISOLAMENTO - DISINFESTAZIONE - RICICLAGGIO

                                    'VERIFICHE A CARICO DEL PERSONALE SPECIALIZZATO A SECONDA DEL TIPO DI UTILIZZO DELLA SCHEDA
                                    Dim strKProc3 As String = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ?" & " and Utente=false " & " order by Titolo"
                                    Dim ckproc3 As New OleDbCommand(strKProc3, pconn)
                                    ckproc3.Parameters.AddWithValue("@IDSchede", RdSchede!idschede)
                                    RdKproc = ckproc3.ExecuteReader
                                    While RdKproc.Read
                                        Dim nBott As String
                                        nBott = RdKproc!Codice
                                        periodicita = "" & RdKproc!Cadenza
                                        Dim i As String = ControllaCadenza(periodicita)
                                        'Verifico se e' stata selezionata una ditta fornitrice durante l'inserimento
                                        If RdKproc!Ditta IsNot System.DBNull.Value Then
                                            Ditta = TrovaNome("Tab_Ditte", RdKproc!Ditta)
                                        Else
                                            Ditta = ""
                                        End If
                                        If RdKproc!Procedura IsNot System.DBNull.Value Then
                                            Procedura = TrovaNome("Tab_Controllo", "" & RdKproc!Procedura)
                                        Else
                                            Procedura = ""
                                        End If
                                        Dim id As Object = RdKproc!idtabbot
                                        Requisiti = CreaTotale("Tab_Con_RP", id)
                                        Anomalie = CreaTotale("Tab_Con_AN", id)

                                        Select Case periodicita
                                            Case "A guasto"
                                                Cadenza = "A guasto"
                                            Case "Quando occorre"
                                                Cadenza = "Quando occorre"
                                            Case Else
                                                Cadenza = RdKproc!Periodicita * i
                                                Cadenza = Cadenza & " giorni"
                                        End Select
                                        Dim Scadenza As Date
                                        ' As for user checks, a missing due date becomes today at
                                        ' midnight.
                                        If RdKproc!Scadenza Is System.DBNull.Value Then
                                            Scadenza = Date.Today.ToString
                                        Else
                                            Scadenza = RdKproc!Scadenza
                                        End If


                                        'INSERISCO CONTROLLI DELLE DITTE PER RICICLAGGIO ISOLAMENTO E DISINFESTAZIONE
                                        r = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(r, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                                .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                                .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                                .Parameters.AddWithValue("@IDBottoni", RdKproc!IDBottoni)
                                                .Parameters.AddWithValue("@NBottone", nscheda & "/" & nBott)
                                                .Parameters.AddWithValue("@titolo", RdKproc!Titolo)
                                                ' Stores the specialist label. Whether the
                                                ' description is copied depends on Ck_fv_co_des.
                                                .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                If Ck_fv_co_des.Checked Then
                                                    .Parameters.AddWithValue("@descrizione", RdKproc!Descrizione)
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If
                                                .Parameters.AddWithValue("@Procedura", Procedura & "")
                                                .Parameters.AddWithValue("@Ditta", Ditta & "")
                                                .Parameters.AddWithValue("@Periodicita", RdKproc!Periodicita)
                                                .Parameters.AddWithValue("@Requisiti", Requisiti & "")
                                                .Parameters.AddWithValue("@Anomalie", Anomalie & "")
                                                .Parameters.AddWithValue("@Cadenza", Cadenza)
                                                .Parameters.AddWithValue("@durata", RdKproc!durata)
                                                .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                .ExecuteNonQuery
                                                With ProgressBarStampe
                                                    .PerformStep()
                                                    If .Value = .Maximum Then .Value = 1
                                                End With
                                            End With
                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                        If Com_Esci_C = True Then Exit Sub
                                    End While
                                    ' The specialist reader is closed before the wall-integrity
                                    ' queries reuse the variable.
                                    RdKproc.Close()
                                End If

                                ' Ck_fv_in gates both wall-integrity blocks. Inside it,
                                ' Ck_fv_in_ut and Ck_fv_in_dit choose the user entries and the
                                ' specialist entries.
                                If Ck_fv_in.Checked Then
                                    If Ck_fv_in_ut.Checked Then
                                        'CONTROLLI INTEGRITA'MURO
                                        '---------------------------------------------------------------------------------------------------------------------------------------------
                                        'Verifica elementi dalla scheda in base al tipo utente
                                        '---------------------------------------------------------------------------------------------------------------------------------------------
                                        Dim strsche4 As String = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ?" & " and Utente=true " & " order by Titolo"
                                        Dim cksche4 As New OleDbCommand(strsche4, pconn)
                                        cksche4.Parameters.AddWithValue("@IDSchede", RdSchede!idschede)
                                        RdKproc = cksche4.ExecuteReader
                                        'Controllo tipo utente
                                        While RdKproc.Read
                                            Dim nBott As String
                                            nBott = RdKproc!Codice
                                            periodicita = "" & RdKproc!Cadenza
                                            Dim i As String = ControllaCadenza(periodicita)
                                            'Controllo se presente procedure
                                            'Verifico se e' stata selezionata una ditta fornitrice durante l'inserimento
                                            If RdKproc!Ditta IsNot System.DBNull.Value Then
                                                Ditta = TrovaNome("Tab_Ditte", RdKproc!Ditta)
                                            Else
                                                Ditta = ""
                                            End If
                                            If RdKproc!Procedura IsNot System.DBNull.Value Then
                                                ' The Procedura value is passed to TrovaNome as
                                                ' read, without the empty-string prefix used for the
                                                ' B_cont lookups.
                                                Procedura = TrovaNome("Tab_Controllo", RdKproc!Procedura)
                                            Else
                                                Procedura = ""
                                            End If
                                            Select Case periodicita
                                                Case "A guasto"
                                                    Cadenza = "A guasto"
                                                Case "Quando occorre"
                                                    Cadenza = "Quando occorre"
                                                Case Else
                                                    ' The same cadence rule as above: a numeric cadence
                                                    ' gives Periodicita times the factor, followed by "
                                                    ' giorni".
                                                    Cadenza = RdKproc!Periodicita * i
                                                    Cadenza = Cadenza & " giorni"
                                            End Select
                                            Dim Scadenza As Date
                                            If RdKproc!Scadenza Is System.DBNull.Value Then
                                                Scadenza = Date.Today.ToString
                                            Else
                                                Scadenza = RdKproc!Scadenza
                                            End If


                                            'Inserisco Controllo per utente
                                            r = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            Try
                                                STcmd = New OleDbCommand(r, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                                    .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                                    .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                                    .Parameters.AddWithValue("@IDBottoni", RdKproc!IDBottoni)
                                                    .Parameters.AddWithValue("@NBottone", nscheda & "/" & nBott)
                                                    .Parameters.AddWithValue("@titolo", RdKproc!Titolo)
                                                    .Parameters.AddWithValue("@Utente", "dall'utente")
                                                    ' One box, Ck_fv_in_des, controls the descriptions
                                                    ' of both the user and the specialist wall-integrity
                                                    ' rows.
                                                    If Ck_fv_in_des.Checked Then
                                                        .Parameters.AddWithValue("@descrizione", RdKproc!Descrizione)
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    .Parameters.AddWithValue("@Procedura", Procedura & "")
                                                    .Parameters.AddWithValue("@Ditta", Ditta & "")
                                                    .Parameters.AddWithValue("@Periodicita", RdKproc!Periodicita)
                                                    .Parameters.AddWithValue("@Cadenza", Cadenza)
                                                    .Parameters.AddWithValue("@durata", RdKproc!durata)
                                                    .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                    .ExecuteNonQuery
                                                    With ProgressBarStampe
                                                        .PerformStep()
                                                        If .Value = .Maximum Then .Value = 1
                                                    End With
                                                End With
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                            If Com_Esci_C = True Then Exit Sub
                                        End While
                                        RdKproc.Close()
                                    End If

                                    ' The specialist wall-integrity entries (Utente=false) are
                                    ' only read when Ck_fv_in is also ticked.
                                    If Ck_fv_in_dit.Checked Then
                                        'VERIFICA ELEMENTI DALLA SCHEDA IN BASE AL TIPO UTENTE
                                        Dim strsche4 As String = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ?" & " and Utente=false " & " order by Titolo"
                                        Dim cksche4 As New OleDbCommand(strsche4, pconn)
                                        cksche4.Parameters.AddWithValue("@IDSchede", RdSchede!idschede)
                                        RdKproc = cksche4.ExecuteReader
                                        'Controllo tipo utente
                                        While RdKproc.Read
                                            Dim nBott As String
                                            nBott = RdKproc!Codice
                                            periodicita = "" & RdKproc!Cadenza
                                            Dim i As String = ControllaCadenza(periodicita)
                                            'Controllo se presente procedure
                                            'Verifico se e' stata selezionata una ditta fornitrice durante l'inserimento
                                            If RdKproc!Ditta IsNot System.DBNull.Value Then
                                                Ditta = TrovaNome("Tab_Ditte", RdKproc!Ditta)
                                            Else
                                                Ditta = ""
                                            End If
                                            If RdKproc!Procedura IsNot System.DBNull.Value Then
                                                Procedura = TrovaNome("Tab_Controllo", RdKproc!Procedura)
                                            Else
                                                Procedura = ""
                                            End If
                                            Select Case periodicita
                                                Case "A guasto"
                                                    Cadenza = "A guasto"
                                                Case "Quando occorre"
                                                    Cadenza = "Quando occorre"
                                                Case Else
                                                    Cadenza = RdKproc!Periodicita * i
                                                    Cadenza = Cadenza & " giorni"
                                            End Select
                                            Dim Scadenza As Date
                                            If RdKproc!Scadenza Is System.DBNull.Value Then
                                                Scadenza = Date.Today.ToString
                                            Else
                                                Scadenza = RdKproc!Scadenza
                                            End If

                                            'Inserisco Controllo per ditta
                                            r = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            Try
                                                STcmd = New OleDbCommand(r, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", k & "/" & strCompo & "/" & nscheda)
                                                    .Parameters.AddWithValue("@NomeScheda", RdSchede!NomeSchede)
                                                    .Parameters.AddWithValue("@Descrizione_Sche", RdSchede!Descrizione)
                                                    .Parameters.AddWithValue("@IDBottoni", RdKproc!IDBottoni)
                                                    .Parameters.AddWithValue("@NBottone", nscheda & "/" & nBott)
                                                    .Parameters.AddWithValue("@titolo", RdKproc!Titolo)
                                                    .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                    If Ck_fv_in_des.Checked Then
                                                        .Parameters.AddWithValue("@descrizione", RdKproc!Descrizione)
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    .Parameters.AddWithValue("@Procedura", Procedura & "")
                                                    .Parameters.AddWithValue("@Ditta", Ditta & "")
                                                    .Parameters.AddWithValue("@Periodicita", RdKproc!Periodicita)
                                                    .Parameters.AddWithValue("@Cadenza", Cadenza)
                                                    .Parameters.AddWithValue("@durata", RdKproc!durata)
                                                    .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                    .ExecuteNonQuery
                                                End With
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                            ' Here the bar steps outside the Try, so it also
                                            ' advances when the insert fails.
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then .Value = 1
                                            End With
                                            If Com_Esci_C = True Then Exit Sub
                                        End While
                                        ' The last detail reader for this card is closed before
                                        ' the next card reuses the variable.
                                        RdKproc.Close()
                                    End If
                                End If
                            End While
                            ' Closes the second card reader once every card of the component has
                            ' its detail rows.
                            RdSchede.Close()
                        Catch ex As Exception
                            ' Any error in the detail pass that the inner handlers do not catch
                            ' lands here. The readers are closed and the outer loop goes on with
                            ' the next component.
                            MsgBox(ex.Message)
                            RdSchede.Close()
                            ' RdKproc is still Nothing if the error came before the first
                            ' Tab_Bottoni query, so it is only closed when it was assigned.
                            If RdKproc IsNot Nothing Then RdKproc.Close()
                        End Try
                    End While
                End If
                ' Also closes the reader of a subsystem that had no components and so never
                ' entered the passes.
                RdCOMPO.Close()
            End While
            ' The subsystem reader closes after its last subsystem, before the next building's
            ' subsystems are queried.
            RdS.Close()
        End While
        ' The building reader closes only after every building has been processed.
        RdI.Close()

    End Sub
#End Region
End Class
