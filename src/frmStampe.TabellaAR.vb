Imports System.Data.OleDb
Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

#Region "Istruzioni SQL per Stampa Grafica da schede per Analisi ridondanze"
    ''' <summary>
    ''' Fills Stampa_Sub and Stampa_Temp for the redundancy analysis print. It walks buildings, then
    ''' subsystems, components and record sheets, in that order. The readers ds, dss, dc, dsc and
    ''' dsao stay open together on pconn while the inserts run on the same connection. Rows are only
    ''' appended, so their order of insertion follows the nesting below.
    ''' </summary>
    Private Sub Crea_Tabella_AR()
        ' sSQL holds only the buildings query. The subsystem, component, sheet and Tab_Bottoni
        ' queries are kept in R_HD, inline literals and Stringa_N_it.
        Dim sSQL As String
        ' Dr serves the building query and then each subsystem query. cr serves the component
        ' query and, later in the same subsystem, each sheet query. DA serves every Tab_Bottoni
        ' query. A reader that is already open keeps its own command, so reassigning these
        ' variables does not disturb it.
        Dim cr, Dr, DA As OleDbCommand
        ' The five readers nest in this order: ds over buildings, dss over one building's
        ' subsystems, dc over one subsystem's components, dsc over one component's sheets, and
        ' dsao over one sheet's Tab_Bottoni rows.
        Dim ds As OleDbDataReader
        Dim dss As OleDbDataReader
        Dim dc As OleDbDataReader
        Dim dsc As OleDbDataReader
        Dim dsao As OleDbDataReader

        ' conta numbers the header tags. It is reset per subsystem for the com tags and per
        ' component for the sche tags. The second component pass and the detail passes never read
        ' it.
        Dim conta As Integer

        ' Stringa_N_it holds the text of whichever Tab_Bottoni query is about to run: anomalies,
        ' then checks, then maintenance rows.
        Dim Stringa_N_it As String
        ' stringaT is the cadence text of the current check row. "" & turns a null Cadenza into an
        ' empty string, so the Select Case below always gets a String.
        Dim stringaT As String
        ' x is kept as a String, but the cadence formula multiplies it by a Double. VB converts it
        ' to a number at that point, and only in the Case Else branch.
        Dim x As String
        ' y is the Scadenza passed to each check insert. It is today's date when the row has none.
        Dim y As Date
        ' IDTabbot is an Object, so the column value reaches CreaTotale with whatever type the
        ' reader returned.
        Dim IDTabbot As Object
        Dim Requisiti As String
        Dim Anomalie As String

        ' ditta_ and procedura_ are set on both branches for every check row, so a value never
        ' carries over from the previous row.
        Dim ditta_ As String = ""
        Dim procedura_ As String = ""

        Dim desc_riga As String = ""
        Dim nome_sub As String = ""
        Dim nome_com As String = ""
        Dim nome_sch As String = ""
        ' cad_pr is the printed cadence text for user B_cont rows. The specialist and maintenance
        ' blocks use their own locals for the same purpose.
        Dim cad_pr As String = ""

        Dim SQLtmp As String = Nothing
        Dim R_HD As String = Nothing

        ' Runs before the first insert. Everything below is a plain INSERT, so any row still in
        ' the print tables would be printed next to the new ones.
        PulisciTabelle()
        '*********************************************************************************
        sSQL = "select * from Fabbricati order by IDFabbricato"
        ' First use of Dr, for buildings in IDFabbricato order. Subsystems of a building are
        ' printed only while this reader is on that building.
        Dr = New OleDbCommand(sSQL, pconn)
        ds = Dr.ExecuteReader
        ' Each building row is used only for its IDFabbricato, to find subsystems, and its
        ' IDOpera, which is copied into the rows of the subsystem level and its headers.
        Do While ds.Read
            ' Only subsystems whose vuoto column equals 3 are printed, ordered by IDInserimento
            ' within the building.
            R_HD = "select * from Subsistemi where idfabbricato=? and vuoto=3 order by IDInserimento"

            Dr = New OleDbCommand(R_HD, pconn)
            ' OleDb binds ? placeholders by position, not by name. The parameter names here and
            ' below are labels only, and each Add must follow the order of the ? marks.
            Dr.Parameters.AddWithValue("@IDFabbricato", ds("IDFabbricato"))
            ' dss opens while ds is still positioned on the current building, and it is read to
            ' the end before ds moves on.
            dss = Dr.ExecuteReader

            Do While dss.Read
                ' Nome_sub and the nome_sub declared above are one variable, since VB names are
                ' not case-sensitive. It is set before any insert because every path built below
                ' starts with it.
                Nome_sub = dss("Codice")
                ' One Stampa_Sub row per subsystem. Its [IDInserimento] column gets the
                ' subsystem's Codice, the same text used as the first part of every path below.
                SQLtmp = "INSERT INTO Stampa_Sub ([IDFabbricato],[IDOpera],[IDInserimento],[NomeSub]) VALUES (?,?,?,?)"
                Try
                    ' Each insert builds a new command into STcmd, so no parameters carry over
                    ' from the previous insert.
                    STcmd = New OleDbCommand(SQLtmp, pconn)
                    With STcmd
                        ' IDFabbricato comes from the subsystem row and IDOpera from the building
                        ' row. The two readers must still be on matching rows, which the nesting
                        ' guarantees.
                        .Parameters.AddWithValue("@IDFabbricato", dss("IDFabbricato"))
                        .Parameters.AddWithValue("@IDOpera", ds("IDOpera"))
                        .Parameters.AddWithValue("@IDInserimento", Nome_sub)
                        .Parameters.AddWithValue("@NomeSub", dss("NomeSubsistema"))
                        ' ExecuteNonQuery runs on pconn while ds and dss are still open on the
                        ' same connection.
                        .ExecuteNonQuery()
                    End With
                    ' PerformStep stops at Maximum, so once the bar is full it is set back to 1
                    ' and keeps moving. With Maximum = 100, the 100th step shows full and the
                    ' 101st shows 1 plus Step. The bar shows activity, not the share of work done.
                    With ProgressBarStampe
                        ' The bar moves only when the insert succeeded, because PerformStep sits
                        ' inside the Try after ExecuteNonQuery.
                        .PerformStep()
                        If .Value = .Maximum Then .Value = 1
                    End With
                Catch ex As Exception
                    ' A failed Stampa_Sub insert only shows the message. The components of this
                    ' subsystem are still processed, so their rows can exist without a matching
                    ' Stampa_Sub row.
                    MsgBox(ex.Message)
                End Try
                ' Cancel is checked after every written row, outside the Try, so a failed insert
                ' can still be cancelled. It jumps straight to ToolEnd, and the rows already
                ' inserted stay in the tables.
                If Com_Esci_C = True Then GoTo ToolEnd

                '************************************************ COMPONENTI *****************************
                cr = New OleDbCommand("select * from Componenti where IDSubsistema = ? and fl_st=true order by idinserimento", pconn)
                ' The filter is the subsystem's IDSubsistema. Only components with fl_st true are
                ' listed, in idinserimento order.
                cr.Parameters.AddWithValue("@IDSubsistema", dss("IDSubsistema"))
                dc = cr.ExecuteReader
                ' When no component is flagged, both component passes and all sheet work are
                ' skipped, and only the Stampa_Sub row above stands for this subsystem.
                If dc.HasRows Then
                    ' conta is reset for each subsystem, so the header tags restart at com1 for
                    ' every subsystem that has flagged components.
                    conta = 0
                    ' First pass: one header row per flagged component. All header rows of a
                    ' subsystem are written before any of its comp or sheet rows.
                    Do While dc.Read
                        nome_com = dc("Codice")
                        ' conta is incremented before the insert, so the first component gets
                        ' "com1", not "com0".
                        conta = conta + 1
                        ' Header rows fill the subsystem and component columns and leave the sheet
                        ' columns unset.
                        SQLtmp = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        Try
                            STcmd = New OleDbCommand(SQLtmp, pconn)
                            With STcmd
                                ' The subsystem columns are read from dss for every row, so each
                                ' component row repeats the same subsystem values.
                                .Parameters.AddWithValue("@IDFabbricato", dss("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", ds("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", Nome_sub)
                                .Parameters.AddWithValue("@nomesubsistema", dss("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", dss("Descrizione"))
                                ' Path of the component as subsystem code, slash, component code.
                                ' For example, "SUB1" and "C2" give "SUB1/C2".
                                .Parameters.AddWithValue("@ncompo", Nome_sub & "/" & nome_com)
                                .Parameters.AddWithValue("@nomecomponente", dc("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", dc("Descrizione"))
                                ' The third component of a subsystem gets "com3". Only the first
                                ' pass numbers the tags, and the second pass writes the fixed tag
                                ' "comp".
                                .Parameters.AddWithValue("@IDBottoni", "com" & conta)
                                ' A failure here skips only this header row, and the numbering
                                ' still advances because conta was already incremented.
                                .ExecuteNonQuery()
                            End With
                            With ProgressBarStampe
                                .PerformStep()
                                If .Value = .Maximum Then .Value = 1
                            End With
                        Catch ex As Exception
                            ' The message is shown and the loop goes on with the next component
                            ' header.
                            MsgBox(ex.Message)
                        End Try
                        If Com_Esci_C = True Then GoTo ToolEnd
                    Loop
                    ' The same component query is run a second time. The first pass wrote only the
                    ' numbered header rows, com1..comN. This pass writes a "comp" row for each
                    ' component, followed by that component's sheets. Both passes use the same
                    ' ORDER BY idinserimento, so the components come back in the same order.
                    dc.Close()
                    ' If a component were added or flagged between the two reads, the header list
                    ' and the detail list would differ. Nothing here checks that they match.
                    dc = cr.ExecuteReader

                    ' Second pass over the same components. Each one now gets its comp row, its
                    ' sheet headers and its sheet details before the next component starts.
                    Do While dc.Read
                        ' nome_com must be refreshed here, because every sheet path of this
                        ' component is built from it below.
                        nome_com = dc("Codice")

                        ' Same column list as the first-pass header, so the comp row differs from
                        ' its com row only in IDBottoni.
                        SQLtmp = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?)"
                        Try
                            STcmd = New OleDbCommand(SQLtmp, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", dss("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", ds("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", Nome_sub)
                                .Parameters.AddWithValue("@nomesubsistema", dss("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", dss("Descrizione"))
                                .Parameters.AddWithValue("@ncompo", Nome_sub & "/" & nome_com)
                                .Parameters.AddWithValue("@nomecomponente", dc("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", dc("Descrizione"))
                                .Parameters.AddWithValue("@IDBottoni", "comp")
                                .ExecuteNonQuery()
                            End With
                            With ProgressBarStampe
                                .PerformStep()
                                If .Value = .Maximum Then .Value = 1
                            End With
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try
                        ' Cancel here leaves this component's comp row written without any of its
                        ' sheet rows.
                        If Com_Esci_C = True Then GoTo ToolEnd
                        '************************************************ SCHEDE *****************************
                        cr = New OleDbCommand("select * from Schede where IDComponente = ? and fl_st=true order by idinserimento", pconn)
                        ' From here on cr is the sheet query for this component. The sheet detail
                        ' pass below runs cr again and relies on it still being this query.
                        cr.Parameters.AddWithValue("@IDComponente", dc("IDComponente"))
                        ' dsc opens while ds, dss and dc are all still open on pconn.
                        dsc = cr.ExecuteReader
                        ' conta restarts for each component, so the sheet tags go sche1..sheN
                        ' within one component.
                        conta = 0
                        ' One header row per flagged sheet. The detail rows for the same sheets
                        ' come only after this loop ends, so a component's sheet headers all
                        ' precede its sheet details.
                        Do While dsc.Read

                            ' nome_sch is the sheet Codice. It goes into the paths and, for
                            ' Tab_Bottoni rows, into the first half of NBottone.
                            nome_sch = dsc("Codice")
                            conta = conta + 1
                            ' The sheet header repeats the building, subsystem and component
                            ' columns, unlike the detail rows written later for the same sheet.
                            SQLtmp = "INSERT INTO Stampa_Temp ([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
                            Try
                                STcmd = New OleDbCommand(SQLtmp, pconn)
                                With STcmd
                                    .Parameters.AddWithValue("@IDFabbricato", dss("IDFabbricato"))
                                    .Parameters.AddWithValue("@IDOpera", ds("IDOpera"))
                                    .Parameters.AddWithValue("@nsubsistema", Nome_sub)
                                    .Parameters.AddWithValue("@nomesubsistema", dss("NomeSubsistema"))
                                    .Parameters.AddWithValue("@Descrizione_Sub", dss("Descrizione"))
                                    .Parameters.AddWithValue("@ncompo", Nome_sub & "/" & nome_com)
                                    .Parameters.AddWithValue("@nomecomponente", dc("NomeComponente"))
                                    .Parameters.AddWithValue("@Descrizione_Com", dc("Descrizione"))
                                    ' Full path of the sheet. For example, "SUB1", "C2" and "S3"
                                    ' give "SUB1/C2/S3". The detail rows below repeat this exact
                                    ' text in [nscheda], so it must be built the same way in every
                                    ' insert.
                                    .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                    ' The source column is NomeSchede and the target column is
                                    ' NomeScheda.
                                    .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                    .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                    .Parameters.AddWithValue("@IDBottoni", "sche" & conta)
                                    .ExecuteNonQuery()
                                End With
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then .Value = 1
                                End With
                            Catch ex As Exception
                                MsgBox(ex.Message)
                            End Try
                            If Com_Esci_C = True Then GoTo ToolEnd

                        Loop
                        ' dsc is closed before the same sheet command runs again below, where dsc
                        ' takes the new reader.
                        dsc.Close()

                        ' This Try wraps the whole second pass over a component's record sheets.
                        ' An error outside the inner Try blocks, such as in ControllaCadenza,
                        ' TrovaNome, CreaTotale or the cadence product, lands here. It shows one
                        ' message and skips the remaining sheets of that component, and the walk
                        ' goes on with the next component.
                        Try
                            ' Second run of the Schede query for the same component. The first
                            ' pass wrote the numbered sche rows, and this pass writes the detail
                            ' for each sheet.
                            dsc = cr.ExecuteReader
                            ' For each sheet the order is: detail row, anomalies, user checks,
                            ' specialist checks, then user and specialist maintenance rows. This
                            ' keeps all of a sheet's rows together in Stampa_Temp.
                            Do While dsc.Read

                                ' nome_sch is read again, because it still holds the last sheet of
                                ' the header pass.
                                nome_sch = dsc("Codice")

                                ' The detail row sets only the sheet columns, UsoCorretto and the
                                ' image. The building, subsystem and component columns are not set
                                ' here.
                                SQLtmp = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[UsoCorretto],[Immagine],[IDBottoni]) VALUES (?,?,?,?,?,?)"
                                ' This inner Try covers only the detail insert. A failure shows a
                                ' message, and the anomalies and checks of the sheet are still
                                ' written.
                                Try
                                    STcmd = New OleDbCommand(SQLtmp, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                        .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                        ' UsoCorretto is copied as read, with no checkbox
                                        ' controlling it.
                                        .Parameters.AddWithValue("@UsoCorretto", dsc("UsoCorretto"))
                                        ' The image is copied only when Ck_ar_imm is checked.
                                        ' Otherwise an empty string goes in, not DBNull.
                                        If Ck_ar_imm.Checked = True Then
                                            .Parameters.AddWithValue("@Immagine", dsc("Immagine"))
                                        Else
                                            .Parameters.AddWithValue("@Immagine", "")
                                        End If
                                        ' The plain "sche" tag marks the detail row, while the
                                        ' numbered sche1, sche2… tags mark the header rows of the
                                        ' same sheet.
                                        .Parameters.AddWithValue("@IDBottoni", "sche")
                                        .ExecuteNonQuery()
                                    End With
                                    With ProgressBarStampe
                                        .PerformStep()
                                        If .Value = .Maximum Then .Value = 1
                                    End With
                                Catch ex As Exception
                                    MsgBox(ex.Message)
                                End Try
                                ' Cancel here leaves the sheet's detail row without its anomaly
                                ' and check rows.
                                If Com_Esci_C = True Then GoTo ToolEnd

                                '**************************************************  ANOMALIE SCHEDE *****************
                                Stringa_N_it = "select * from Tab_Bottoni where IDBottoni = 'B_anom' and IDSchede = ? order by Titolo"
                                ' Anomaly rows are read for every sheet, whatever the checkboxes
                                ' say. Only their description depends on a checkbox.
                                DA = New OleDbCommand(Stringa_N_it, pconn)
                                ' The filter uses the idschede of the sheet dsc is on now, the
                                ' same sheet whose detail row was just written.
                                DA.Parameters.AddWithValue("@IDSchede", dsc("idschede"))
                                dsao = DA.ExecuteReader
                                Do While dsao.Read
                                    ' desc_riga holds the row's Codice and is used only to build
                                    ' NBottone.
                                    desc_riga = dsao("Codice")

                                    SQLtmp = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[descrizione]) VALUES (?,?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(SQLtmp, pconn)
                                        With STcmd
                                            .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                            .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                            .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                            ' IDBottoni copies the stored value, which the query
                                            ' fixes to B_anom, so these rows carry that tag.
                                            .Parameters.AddWithValue("@IDBottoni", dsao("IDBottoni"))
                                            ' Button key is the sheet code, slash, row code. For
                                            ' example, "S3" and "A2" give "S3/A2".
                                            .Parameters.AddWithValue("@NBottone", nome_sch & "/" & desc_riga)
                                            .Parameters.AddWithValue("@titolo", dsao("Titolo"))
                                            ' The anomaly description is copied only when
                                            ' Ck_ar_an_des is checked. Otherwise an empty string
                                            ' is stored.
                                            If Ck_ar_an_des.Checked = True Then
                                                .Parameters.AddWithValue("@descrizione", dsao("Descrizione"))
                                            Else
                                                .Parameters.AddWithValue("@descrizione", "")
                                            End If
                                            .ExecuteNonQuery()
                                        End With
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then .Value = 1
                                        End With
                                    Catch ex As Exception
                                        MsgBox(ex.Message)
                                    End Try
                                    If Com_Esci_C = True Then GoTo ToolEnd
                                Loop
                                ' dsao is closed before the next block reuses the same variable
                                ' for another Tab_Bottoni query.
                                dsao.Close()
                                ' *********************************************************************************
                                '************************************************ CONTROLLI  DALL'UTENTE *************************************
                                If (Ck_ar_co.Checked = True) AndAlso (Ck_ar_co_ut.Checked = True) Then
                                    ' User B_cont rows are read only when both Ck_ar_co and
                                    ' Ck_ar_co_ut are checked, in Titolo order.
                                    Stringa_N_it = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ? and Utente=true  order by Titolo"
                                    DA = New OleDbCommand(Stringa_N_it, pconn)
                                    DA.Parameters.AddWithValue("@IDSchede", dsc("idschede"))
                                    ' Every Tab_Bottoni block opens dsao and closes it before the
                                    ' next block starts, so no two of these readers are open at
                                    ' once.
                                    dsao = DA.ExecuteReader
                                    Do While dsao.Read
                                        desc_riga = dsao("Codice")
                                        '******************************************************
                                        stringaT = "" & dsao("Cadenza")
                                        ' ControllaCadenza is called for every row, even when the
                                        ' cadence is one of the two fixed texts, where its result
                                        ' is not used.
                                        x = ControllaCadenza(stringaT)
                                        '*****************************************
                                        If dsao("Ditta") IsNot DBNull.Value Then
                                            ' Ditta is passed to TrovaNome as read, while
                                            ' Procedura below is first turned into text with "" &.
                                            ditta_ = TrovaNome("Tab_Ditte", dsao("Ditta"))
                                        Else
                                            ditta_ = ""
                                        End If
                                        If dsao("Procedura") IsNot DBNull.Value Then
                                            ' TrovaNome looks up a name in Tab_Controllo for the
                                            ' Procedura value. A null Procedura skips the lookup
                                            ' and leaves an empty string.
                                            procedura_ = TrovaNome("Tab_Controllo", "" & dsao("Procedura"))
                                        Else
                                            procedura_ = ""
                                        End If
                                        '*****************************************************

                                        IDTabbot = dsao("idtabbot")
                                        ' Requisiti and Anomalie are collected from Tab_Con_RP and
                                        ' Tab_Con_AN by the row's idtabbot. Only the two B_cont
                                        ' blocks fill these columns.
                                        Requisiti = CreaTotale("Tab_Con_RP", IDTabbot)
                                        ' Both lookups run for each user check row. The insert
                                        ' wraps their results in "" &, which turns a Nothing
                                        ' result into an empty string.
                                        Anomalie = CreaTotale("Tab_Con_AN", IDTabbot)

                                        ' "A guasto" and "Quando occorre" are printed as they are,
                                        ' and x is not used for them. Any other cadence is printed
                                        ' as Periodicita times x plus " giorni". Periodicita 2
                                        ' with x = "30" gives "60 giorni". A null Periodicita counts
                                        ' as 0.
                                        Select Case stringaT
                                            ' The match is on the exact text, so a cadence with
                                            ' extra spaces or other wording falls into Case Else
                                            ' and gets the day formula.
                                            Case "A guasto", "Quando occorre"
                                                cad_pr = stringaT

                                            Case Else
                                                ' Val reads only a leading number with a dot
                                                ' decimal. Periodicita "2,5" gives 2, so with x =
                                                ' "7" the text is "14 giorni".
                                                cad_pr = (Val("" & dsao("Periodicita")) * x) & " giorni"

                                        End Select
                                        '******************************************************************************************************************
                                        If dsao("Scadenza") Is DBNull.Value Then
                                            ' The text of today's date is converted back to a Date
                                            ' when assigned to y, so a check with no Scadenza is
                                            ' stored with the day the table is built.
                                            y = System.DateTime.Today.ToString
                                        Else
                                            ' A non-null Scadenza is assigned to the Date y as it
                                            ' is. A value that cannot convert to Date throws, and
                                            ' the outer Try skips the rest of the component's
                                            ' sheets.
                                            y = dsao("Scadenza")
                                        End If
                                        ' Sixteen columns and sixteen ? marks. The parameters
                                        ' below follow this exact column order, since binding is
                                        ' by position.
                                        SQLtmp = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(SQLtmp, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                                .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                                ' IDBottoni is the stored B_cont tag, which sets
                                                ' these rows apart from anomaly and maintenance rows
                                                ' of the same sheet.
                                                .Parameters.AddWithValue("@IDBottoni", dsao("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", nome_sch & "/" & desc_riga)
                                                .Parameters.AddWithValue("@titolo", dsao("Titolo"))
                                                ' Fixed label that tells user checks apart from
                                                ' specialist checks in the same Stampa_Temp columns.
                                                .Parameters.AddWithValue("@Utente", "dall'utente")
                                                ' User check descriptions are always copied.
                                                ' Ck_ar_co_des affects only the specialist rows.
                                                .Parameters.AddWithValue("@descrizione", dsao("Descrizione"))
                                                .Parameters.AddWithValue("@Procedura", "" & procedura_)
                                                .Parameters.AddWithValue("@Ditta", "" & ditta_)
                                                ' The raw Periodicita is stored as read, separately
                                                ' from the formatted Cadenza text.
                                                .Parameters.AddWithValue("@Periodicita", dsao("Periodicita"))
                                                .Parameters.AddWithValue("@Requisiti", "" & Requisiti)
                                                .Parameters.AddWithValue("@Anomalie", "" & Anomalie)
                                                .Parameters.AddWithValue("@Cadenza", cad_pr)
                                                .Parameters.AddWithValue("@durata", dsao("durata"))
                                                ' y is bound as a Date, so Scadenza receives a date
                                                ' value rather than text.
                                                .Parameters.AddWithValue("@Scadenza", y)
                                                .ExecuteNonQuery()
                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then .Value = 1
                                            End With
                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                        ' Cancel here leaves any remaining user checks, and every
                                        ' later block of this sheet, unwritten.
                                        If Com_Esci_C = True Then GoTo ToolEnd
                                    Loop
                                    ' Closed only when the user block ran, because dsao was opened
                                    ' only inside the If.
                                    dsao.Close()

                                End If
                                '************************************************ CONTROLLI DAL PERSONALE SPECIALIZZATO*************************************
                                If Ck_ar_co_dit.Checked = True Then
                                    ' Specialist checks for this sheet, in Titolo order. They have
                                    ' the same layout as the user checks above, with Utente=false.
                                    Stringa_N_it = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = ? and Utente=false  order by Titolo"
                                    ' Unlike the user block, this one is gated by Ck_ar_co_dit
                                    ' alone, and Ck_ar_co does not affect it.
                                    DA = New OleDbCommand(Stringa_N_it, pconn)
                                    DA.Parameters.AddWithValue("@IDSchede", dsc("idschede"))
                                    dsao = DA.ExecuteReader
                                    Do While dsao.Read
                                        desc_riga = dsao("Codice")
                                        '******************************************************
                                        stringaT = "" & dsao("Cadenza")
                                        ' Same cadence handling as the user block: the text is
                                        ' read null-safe and converted by ControllaCadenza.
                                        x = ControllaCadenza(stringaT)
                                        '******************************************************

                                        If dsao("Ditta") IsNot DBNull.Value Then
                                            ' Same lookups as for user checks, with Ditta passed
                                            ' as read and Procedura as text.
                                            ditta_ = TrovaNome("Tab_Ditte", dsao("Ditta"))
                                        Else
                                            ditta_ = ""
                                        End If
                                        If dsao("Procedura") IsNot DBNull.Value Then
                                            procedura_ = TrovaNome("Tab_Controllo", "" & dsao("Procedura"))
                                        Else
                                            procedura_ = ""
                                        End If
                                        '**************************************************
                                        IDTabbot = dsao("idtabbot")
                                        ' Requisiti and Anomalie are built the same way as for
                                        ' user checks.
                                        Requisiti = CreaTotale("Tab_Con_RP", IDTabbot)
                                        Anomalie = CreaTotale("Tab_Con_AN", IDTabbot)

                                        ' un_bott2 is declared in the loop body with an
                                        ' initializer, so it starts as Nothing on each row before
                                        ' the Select sets it.
                                        Dim un_bott2 As String = Nothing
                                        Select Case stringaT
                                            Case "A guasto", "Quando occorre"
                                                un_bott2 = stringaT

                                            Case Else
                                                ' Same formula as for user checks. Periodicita 1
                                                ' with x = "7" gives "7 giorni".
                                                un_bott2 = (Val("" & dsao("Periodicita")) * x) & " giorni"

                                        End Select

                                        '*********************************************************************************************************
                                        If dsao("Scadenza") Is DBNull.Value Then
                                            ' Same default as above, so the date of the run stands
                                            ' in for a missing deadline.
                                            y = System.DateTime.Today.ToString
                                        Else
                                            y = dsao("Scadenza")
                                        End If
                                        ' Same sixteen columns in the same order as the user check
                                        ' insert, so both kinds of B_cont row line up in
                                        ' Stampa_Temp.
                                        SQLtmp = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(SQLtmp, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                                .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                                .Parameters.AddWithValue("@IDBottoni", dsao("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", nome_sch & "/" & desc_riga)
                                                .Parameters.AddWithValue("@titolo", dsao("Titolo"))
                                                ' Fixed label for rows done by specialists.
                                                .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                ' The specialist check description is copied only
                                                ' when Ck_ar_co_des is checked. Otherwise an empty
                                                ' string is stored.
                                                If Ck_ar_co_des.Checked = True Then
                                                    .Parameters.AddWithValue("@descrizione", dsao("Descrizione"))
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If
                                                .Parameters.AddWithValue("@Procedura", "" & procedura_)
                                                .Parameters.AddWithValue("@Ditta", "" & ditta_)
                                                .Parameters.AddWithValue("@Periodicita", dsao("Periodicita"))
                                                .Parameters.AddWithValue("@Requisiti", "" & Requisiti)
                                                .Parameters.AddWithValue("@Anomalie", "" & Anomalie)
                                                ' un_bott2 carries the cadence text built above for
                                                ' this specialist row.
                                                .Parameters.AddWithValue("@Cadenza", un_bott2)
                                                .Parameters.AddWithValue("@durata", dsao("durata"))
                                                .Parameters.AddWithValue("@Scadenza", y)
                                                .ExecuteNonQuery()
                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then .Value = 1
                                            End With
                                        Catch ex As Exception
                                            MsgBox(ex.Message)
                                        End Try
                                        If Com_Esci_C = True Then GoTo ToolEnd
                                    Loop
                                    ' Closed only when the specialist block ran.
                                    dsao.Close()
                                End If

                                '**************************************************************************************************

                                '****************************************************CONTROLLI IN MANUTENZIONE DALL'UTENTE

                                If Ck_ar_in.Checked = True Then
                                    ' User maintenance rows need Ck_ar_in and Ck_ar_in_ut. The
                                    ' specialist ones further down need Ck_ar_in and Ck_ar_in_dit.
                                    If Ck_ar_in_ut.Checked = True Then
                                        ' B_inma user rows for this sheet, in Titolo order.
                                        Stringa_N_it = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ? and Utente=true  order by Titolo"
                                        DA = New OleDbCommand(Stringa_N_it, pconn)
                                        DA.Parameters.AddWithValue("@IDSchede", dsc("idschede"))
                                        dsao = DA.ExecuteReader
                                        Do While dsao.Read
                                            desc_riga = dsao("Codice")
                                            '******************************************************
                                            stringaT = "" & dsao("Cadenza")
                                            ' The cadence is converted as in the B_cont blocks.
                                            x = ControllaCadenza(stringaT)
                                            '******************************************************
                                            If dsao("Ditta") IsNot DBNull.Value Then
                                                ditta_ = TrovaNome("Tab_Ditte", dsao("Ditta"))
                                            Else
                                                ditta_ = ""
                                            End If
                                            If dsao("Procedura") IsNot DBNull.Value Then
                                                ' Here Procedura is passed to TrovaNome as read,
                                                ' without the "" & used in the B_cont blocks.
                                                procedura_ = TrovaNome("Tab_Controllo", dsao("Procedura"))
                                            Else
                                                procedura_ = ""
                                            End If
                                            '**********************************************
                                            Dim un_bott1 As String = Nothing
                                            Select Case stringaT
                                                Case "A guasto", "Quando occorre"
                                                    un_bott1 = stringaT

                                                Case Else
                                                    ' Same day formula: Periodicita 3 with x = "30"
                                                    ' gives "90 giorni".
                                                    un_bott1 = (Val("" & dsao("Periodicita")) * x) & " giorni"

                                            End Select

                                            '*************************************************
                                            If dsao("Scadenza") Is DBNull.Value Then
                                                ' Same today default for a missing Scadenza as in
                                                ' the check blocks.
                                                y = System.DateTime.Today.ToString
                                            Else
                                                y = dsao("Scadenza")
                                            End If
                                            ' B_inma rows leave Requisiti and Anomalie unset, and
                                            ' no CreaTotale call is made for them.
                                            SQLtmp = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            ' Fourteen columns here: the check layout without
                                            ' Requisiti and Anomalie. The parameters follow this
                                            ' order.
                                            Try
                                                STcmd = New OleDbCommand(SQLtmp, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                                    .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                                    .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                                    .Parameters.AddWithValue("@IDBottoni", dsao("IDBottoni"))
                                                    .Parameters.AddWithValue("@NBottone", nome_sch & "/" & desc_riga)
                                                    .Parameters.AddWithValue("@titolo", dsao("Titolo"))
                                                    ' The same "dall'utente" label as user checks.
                                                    ' IDBottoni B_inma tells the two kinds of row apart.
                                                    .Parameters.AddWithValue("@Utente", "dall'utente")
                                                    ' For B_inma rows the description depends on
                                                    ' Ck_ar_in_des, both for users and for specialists.
                                                    If Ck_ar_in_des.Checked = True Then
                                                        .Parameters.AddWithValue("@descrizione", dsao("Descrizione"))
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    .Parameters.AddWithValue("@Procedura", "" & procedura_)
                                                    .Parameters.AddWithValue("@Ditta", "" & ditta_)
                                                    .Parameters.AddWithValue("@Periodicita", dsao("Periodicita"))
                                                    ' un_bott1 carries the cadence text built above for
                                                    ' this maintenance row.
                                                    .Parameters.AddWithValue("@Cadenza", un_bott1)
                                                    .Parameters.AddWithValue("@durata", dsao("durata"))
                                                    .Parameters.AddWithValue("@Scadenza", y)
                                                    .ExecuteNonQuery()
                                                End With
                                                With ProgressBarStampe
                                                    .PerformStep()
                                                    If .Value = .Maximum Then .Value = 1
                                                End With
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                            If Com_Esci_C = True Then GoTo ToolEnd
                                        Loop
                                        ' Closed only when the user maintenance block ran.
                                        dsao.Close()
                                    End If

                                    '*****************************************************CONTROLLI  IN MANUTENZIONE DAL PERSONALE SPECIALIZZATO
                                    If Ck_ar_in_dit.Checked = True Then
                                        ' B_inma specialist rows for this sheet, also in Titolo
                                        ' order.
                                        Stringa_N_it = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = ? and Utente=false  order by Titolo"
                                        DA = New OleDbCommand(Stringa_N_it, pconn)
                                        DA.Parameters.AddWithValue("@IDSchede", dsc("idschede"))
                                        dsao = DA.ExecuteReader
                                        Do While dsao.Read
                                            ' desc_riga is refreshed for every row and goes into
                                            ' NBottone as sheet code, slash, row code.
                                            desc_riga = dsao("Codice")

                                            '******************************************************
                                            stringaT = "" & dsao("Cadenza")
                                            ' Cadenza, Ditta and Procedura are handled exactly as
                                            ' in the user maintenance block.
                                            x = ControllaCadenza(stringaT)
                                            '******************************************************

                                            If dsao("Ditta") IsNot DBNull.Value Then
                                                ditta_ = TrovaNome("Tab_Ditte", dsao("Ditta"))
                                            Else
                                                ditta_ = ""
                                            End If
                                            If dsao("Procedura") IsNot DBNull.Value Then
                                                procedura_ = TrovaNome("Tab_Controllo", dsao("Procedura"))
                                            Else
                                                procedura_ = ""
                                            End If
                                            '**************************************************
                                            Dim un_bott3 As String = Nothing
                                            Select Case stringaT
                                                Case "A guasto", "Quando occorre"
                                                    un_bott3 = stringaT

                                                Case Else
                                                    ' Same day formula as the other blocks.
                                                    un_bott3 = (Val("" & dsao("Periodicita")) * x) & " giorni"

                                            End Select

                                            '*************************************************
                                            If dsao("Scadenza") Is DBNull.Value Then
                                                y = System.DateTime.Today.ToString
                                            Else
                                                y = dsao("Scadenza")
                                            End If
                                            ' Same fourteen columns as the user maintenance
                                            ' insert.
                                            SQLtmp = "INSERT INTO Stampa_Temp ([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza]) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                            Try
                                                STcmd = New OleDbCommand(SQLtmp, pconn)
                                                With STcmd
                                                    .Parameters.AddWithValue("@nscheda", Nome_sub & "/" & nome_com & "/" & nome_sch)
                                                    .Parameters.AddWithValue("@NomeScheda", dsc("NomeSchede"))
                                                    .Parameters.AddWithValue("@Descrizione_Sche", dsc("Descrizione"))
                                                    .Parameters.AddWithValue("@IDBottoni", dsao("IDBottoni"))
                                                    .Parameters.AddWithValue("@NBottone", nome_sch & "/" & desc_riga)
                                                    .Parameters.AddWithValue("@titolo", dsao("Titolo"))
                                                    ' The specialist label matches the one used for
                                                    ' specialist B_cont rows.
                                                    .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                    ' Ck_ar_in_des, not Ck_ar_co_des, decides the
                                                    ' description here.
                                                    If Ck_ar_in_des.Checked = True Then
                                                        .Parameters.AddWithValue("@descrizione", dsao("Descrizione"))
                                                    Else
                                                        .Parameters.AddWithValue("@descrizione", "")
                                                    End If
                                                    .Parameters.AddWithValue("@Procedura", "" & procedura_)
                                                    .Parameters.AddWithValue("@Ditta", "" & ditta_)
                                                    .Parameters.AddWithValue("@Periodicita", dsao("Periodicita"))
                                                    .Parameters.AddWithValue("@Cadenza", un_bott3)
                                                    .Parameters.AddWithValue("@durata", dsao("durata"))
                                                    .Parameters.AddWithValue("@Scadenza", y)
                                                    ' A failed insert here shows a message, and the loop
                                                    ' still goes on to the bar update and the cancel
                                                    ' check below.
                                                    .ExecuteNonQuery()
                                                End With
                                            Catch ex As Exception
                                                MsgBox(ex.Message)
                                            End Try
                                            ' In this block the progress step comes after the
                                            ' Catch, so the bar moves even when the insert failed.
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then .Value = 1
                                            End With
                                            ' Cancel is checked after each maintenance row, as in
                                            ' every other block.
                                            If Com_Esci_C = True Then GoTo ToolEnd
                                        Loop
                                        ' Closed only when this specialist maintenance block ran.
                                        dsao.Close()
                                    End If
                                End If

                            Loop
                            ' Closed after the last sheet. The next component opens a fresh dsc
                            ' for its sheet headers.
                            dsc.Close()
                        Catch ex As Exception
                            ' Reached on any error in the detail pass outside the inner Try
                            ' blocks. After the message, the code below closes only the readers
                            ' this pass opened.
                            MsgBox(ex.Message)
                            ' dsao may still be open from the block that failed. It is closed so
                            ' that the next component's blocks can reuse the variable.
                            If dsao IsNot Nothing AndAlso Not dsao.IsClosed Then dsao.Close()
                            If dsc IsNot Nothing AndAlso Not dsc.IsClosed Then dsc.Close()
                        End Try
                    Loop
                End If
                ' dc is closed here even when the subsystem had no flagged components and HasRows
                ' was False.
                dc.Close()
            Loop
            ' Closing dss here, and ds after the outer loop, releases each reader once its level
            ' is fully read.
            dss.Close()
        Loop
        ' Normal end of the walk. Execution then falls into ToolEnd, where every reader is already
        ' closed and each check is skipped.
        ds.Close()
' Cancel lands here. The print tables then hold whatever was written up to the last row before
' cancel.
ToolEnd:
        ' The readers are closed innermost first. A GoTo from any depth reaches here, and the
        ' Nothing checks cover readers never opened, such as when no building exists.
        If dsao IsNot Nothing AndAlso Not dsao.IsClosed Then dsao.Close()
        If dsc IsNot Nothing AndAlso Not dsc.IsClosed Then dsc.Close()
        If dc IsNot Nothing AndAlso Not dc.IsClosed Then dc.Close()
        If dss IsNot Nothing AndAlso Not dss.IsClosed Then dss.Close()
        ' ds is closed last, after every reader opened beneath it.
        If ds IsNot Nothing AndAlso Not ds.IsClosed Then ds.Close()
    End Sub

#End Region


End Class
