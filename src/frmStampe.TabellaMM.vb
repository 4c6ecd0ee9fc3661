Imports System.Data.OleDb

Partial Public Class frmStampe
    Inherits Form

#Region "Stampa Regionale"


    ''' <summary>
    ''' Fills Stampa_Sub and Stampa_Temp for the maintenance plan print. It walks buildings, their
    ''' subsystems, components and cards, and the card rows in Tab_Bottoni. Rows are written in the
    ''' order the print reads them, so moving a block changes where its rows appear. Option boxes
    ''' decide which blocks run and which text columns are filled. A cancel returns at once and
    ''' leaves the rows written so far in place.
    ''' </summary>
    Private Sub Crea_Tabella_MM()
        ' Each name on this line and the next is a String, because a VB.NET Dim list with one As
        ' clause gives that type to every name in it. strSqlB holds the text of each INSERT in
        ' turn. strsql1 keeps the component query so it can be passed to Crea_Elenco_Requisiti and
        ' then run twice. condition holds, in turn, the Tab_Bottoni queries for card requirements,
        ' controls and improvements.
        Dim condition, messaggio, strSql, strSqlB, strsql1, strsql2 As String
        Dim strSqlDes, strSqlSch, strSqlDiag, strSqlAnom, strSqlNote As String
        ' schedan holds the Codice of the card being processed. It is the last segment of nscheda
        ' and the first segment of NBottone for card-level rows, so it must be set before those
        ' rows are built. Both card passes assign it at the top of their loop.
        Dim schedan As String
        ' classerq carries the requirement class into the Tab_CL_Requisiti lookup. The field read
        ' from classe_req is converted to Integer on assignment, and the number is then
        ' concatenated into the query text.
        Dim classerq As Integer
        Dim Requisiti As String
        Dim Anomalie As String
        ' Cadenza and Durata also appear below as cadenza and durata. VB names are not
        ' case-sensitive, so these are the same variables. Cadenza keeps the raw cadence text of
        ' the current Tab_Bottoni row and chooses the Select Case branch. Durata receives the text
        ' that is finally stored in the Cadenza column.
        Dim Cadenza As String
        Dim Durata As String
        ' Scadenza is reassigned for every control and improvement row. Each row therefore carries
        ' its own due date or today's date, never the value left by the previous row.
        Dim Scadenza As Date
        Dim ditta As String
        Dim procedura As String
        ' PeriodicitaS receives the value returned by ControllaCadenza for the current row. It is
        ' declared String and becomes a number only in the multiplication. Whatever
        ' ControllaCadenza returns must therefore convert to a number for the Case Else branch to
        ' succeed.
        Dim PeriodicitaS As String
        ' idtabbot is kept as Object so the idtabbot field reaches CreaTotale unconverted. It is
        ' set only in the two control blocks, and those are the only rows whose Requisiti and
        ' Anomalie columns are bound.
        Dim idtabbot As Object
        Dim codsub As String
        Dim codcom As String
        ' codsch holds several kinds of code: the Des_componenti Codice of a bot2 or bot3 detail,
        ' and the Tab_Bottoni Codice of an anomaly, control or improvement. Each block assigns it
        ' before building NBottone, so a value left by an earlier block is never printed.
        Dim codsch As String
        ' conta only feeds the numeric suffix of the com and sche IDBottoni tags. No other column
        ' uses it.
        Dim conta As Integer
        ' The readers below nest while they run. ckfabb stays open while ckoper is read, ckoper
        ' while ckcom is read, and ckcom while the detail, card and Tab_Bottoni readers run. All
        ' of them share the connection pconn.
        Dim cmdt1 As OleDbCommand
        Dim ckfabb As OleDbDataReader
        Dim cmd As OleDbCommand
        Dim ckoper As OleDbDataReader
        Dim cmdcom As OleDbCommand
        Dim ckcom As OleDbDataReader
        Dim cmds As OleDbCommand
        Dim cksch As OleDbDataReader
        ' ckschesecond serves the diagnosis, anomaly and note queries, ckschesecondcont serves
        ' both control queries, and ckschesecondins serves both improvement queries. Within one
        ' card, each is closed before the next query reuses the variable.
        Dim ckschesecond As OleDbDataReader
        Dim ckschesecondcont As OleDbDataReader
        Dim ckschesecondins As OleDbDataReader
        ' For each component, ckcomps reads Des_componenti twice, first the bot2 rows and then the
        ' bot3 rows. It is closed between the two queries.
        Dim ckcomps As OleDbDataReader

        ' cancello i dati della tabella stampa_temp
        Call PulisciTabelle()
        ' creo la tabella stampa_temp con dati recuperati in altre tabelele
        messaggio = "select * from Fabbricati order by IDFabbricato"
        ' Buildings are walked in IDFabbricato order, and everything below nests inside this loop.
        ' Insertion order therefore runs building, subsystem, component, card.
        cmdt1 = New OleDbCommand(messaggio, pconn)
        ' The building reader stays open for the whole walk and is closed only after the last
        ' building. Its IDOpera is read again for the Stampa_Sub row and for the building-level
        ' columns of every subsystem and component row.
        ckfabb = cmdt1.ExecuteReader()
        ' A building with no printable subsystem still runs the subsystem query. It writes
        ' nothing, so it leaves no row in either print table.
        Do While ckfabb.Read()

            ' Only subsystems flagged fl_st and with vuoto other than 3 are printed, in
            ' IDInserimento order. The building id from the reader is concatenated into the SQL
            ' text.
            strSql = "select * from Subsistemi where idfabbricato=" & ckfabb("IDFabbricato") & " and fl_st=true and vuoto<>3 order by IDInserimento"
            ' ckoper supplies IDFabbricato, NomeSubsistema and Descrizione to every row written
            ' under this subsystem, from the Stampa_Sub row down to the card index rows. It must
            ' stay on the current subsystem until all of that subsystem's components are done.
            cmd = New OleDbCommand(strSql, pconn)
            ckoper = cmd.ExecuteReader()
            ' For one subsystem, rows are written in this order: the Stampa_Sub row, the
            ' requirement rows, one index row per component, and then, for each component, its
            ' comp row, bot2 and bot3 details, card index rows and the full card blocks.
            Do While ckoper.Read()
                ' codsub is the first segment of every path code written below (ncompo, nscheda
                ' and the subsystem NBottone).
                codsub = ckoper("Codice")
                ' OleDb matches ? placeholders by position, not by the names given to
                ' AddWithValue. The parameters below must therefore be added in exactly the order
                ' of the column list. The same rule holds for every INSERT in this method.
                strSqlB = "INSERT INTO Stampa_Sub " &
                    "([IDFabbricato],[IDOpera],[IDInserimento],[NomeSub])" &
                    " VALUES (?,?,?,?)"
                ' The Try covers the field reads inside AddWithValue as well as the insert. A
                ' field that cannot be read from ckoper or ckfabb is reported in the same message
                ' box, and the walk goes on.
                Try
                    ' STcmd is not local; each insert replaces it with a new command on pconn.
                    STcmd = New OleDbCommand(strSqlB, pconn)
                    With STcmd
                        ' IDFabbricato is taken from the subsystem row, not the building row. Both
                        ' hold the same value, because the subsystem query is filtered on this
                        ' building's IDFabbricato.
                        .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                        ' IDOpera comes from the building row, so all subsystems of one building
                        ' share it.
                        .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                        ' The IDInserimento column of Stampa_Sub receives the subsystem Codice,
                        ' not the IDInserimento field of Subsistemi.
                        .Parameters.AddWithValue("@IDInserimento", codsub)
                        .Parameters.AddWithValue("@NomeSub", ckoper("NomeSubsistema"))
                        .ExecuteNonQuery()
                        With ProgressBarStampe
                            .PerformStep()
                            ' The row total is never counted beforehand, so the bar wraps back to
                            ' 1 each time it fills. It shows activity, not the share of work done.
                            ' The same step follows every insert below.
                            If .Value = .Maximum Then
                                .Value = 1
                            End If
                        End With
                    End With
                Catch ex As Exception
                    ' A failed insert shows its message and the loop goes on with the next row.
                    ' That row is missing from the print, and the user sees one box per failure.
                    MsgBox(ex.Message)
                End Try
                ' Cancel is checked after each row written. Exit Sub returns at once, and rows
                ' already inserted stay in Stampa_Sub and Stampa_Temp.
                If Com_Esci_C = True Then
                    Exit Sub
                End If
                ' data reader per la comp
                strsql1 = "select * from Componenti where IDSubsistema = " _
                & ckoper("IDSubsistema") & " and fl_st=true order by idinserimento"
                ' This call comes before the read of Stampa_RP_Schede just below. Each KeyID from
                ' that table is looked up as Des_componenti.PrimaryKey to build this subsystem's
                ' requirement rows.
                Call Crea_Elenco_Requisiti(strsql1, "descompo")
                ' The query has no filter. Every row in Stampa_RP_Schede after the call above
                ' becomes requirement rows for this subsystem, printed in Codice order rather than
                ' component order.
                strsql2 = "select * from Stampa_RP_Schede order by Codice"
                Dim pCmdx As New OleDbCommand(strsql2, pconn)
                Dim ckschereq As OleDbDataReader = pCmdx.ExecuteReader
                ' When Stampa_RP_Schede returns no rows, the whole requirement block is skipped
                ' and the subsystem goes straight to its component rows.
                If ckschereq.HasRows = True Then
                    While ckschereq.Read

                        ' KeyID is concatenated without quotes, so it is compared with PrimaryKey
                        ' as a number. Each Des_componenti row that matches produces its own set
                        ' of requirement rows.
                        Dim StrSqlCdx As String = "select * from Des_componenti where PrimaryKey=" & ckschereq("KeyID")
                        Dim cmdx As New OleDbCommand(StrSqlCdx, pconn)
                        ' ckdescom is opened once per KeyID and closed after its rows, before the
                        ' next KeyID is read.
                        Dim ckdescom As OleDbDataReader = cmdx.ExecuteReader
                        While ckdescom.Read

                            ' A requirement class of 0 is treated as class 1, so requirements
                            ' without a class still print under the Tab_CL_Requisiti row with
                            ' ID_Req 1. When no row matches classerq, the loop below writes
                            ' nothing and the requirement does not appear in the print.
                            If ckdescom("classe_req") = 0 Then
                                classerq = 1
                            Else
                                ' Any nonzero class is converted to Integer here and used as the
                                ' ID_Req key as it stands.
                                classerq = ckdescom("classe_req")
                            End If
                            Dim Srtqx As String = "select * from Tab_CL_Requisiti where ID_Req=" & classerq

                            Dim cmdck As New OleDbCommand(Srtqx, pconn)
                            ' ckcomreq reads the class row. Its descrizione fills the classe_req
                            ' column of the inserted row, so the numeric class itself is never
                            ' stored.
                            Dim ckcomreq As OleDbDataReader = cmdck.ExecuteReader
                            ' One Stampa_Temp row is written per matching class row, so a class id
                            ' present twice in Tab_CL_Requisiti prints the requirement twice.
                            Do While ckcomreq.Read


                                ' These requirement rows fill thirteen columns and leave the
                                ' component and card columns empty. Only nsubsistema and NBottone
                                ' place them under their subsystem.
                                strSqlB = "INSERT INTO Stampa_Temp " & _
                                                                 "([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [IDBottoni],[NBottone],[titolo],[descrizione],[classe_req],[prestazioni],[Livello_minimo],[Normativa])" & _
                                                                 " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(strSqlB, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                                        .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                                        .Parameters.AddWithValue("@nsubsistema", codsub)
                                        .Parameters.AddWithValue("@nomesubsistema", ckoper("NomeSubsistema"))
                                        .Parameters.AddWithValue("@Descrizione_Sub", ckoper("Descrizione"))
                                        ' bot4 marks a requirement row both here and under cards.
                                        ' The two kinds differ in which columns are filled:
                                        ' nsubsistema and the building columns here, nscheda under
                                        ' a card.
                                        .Parameters.AddWithValue("@IDBottoni", "bot4")
                                        ' NBottone joins the subsystem code and the Des_componenti
                                        ' code with a slash. For example, "01" and "7" give
                                        ' "01/7".
                                        .Parameters.AddWithValue("@NBottone", codsub & "/" & ckdescom("codice"))
                                        ' Titolo, prestazioni and livelli_minimi are always
                                        ' copied. Only descrizione and Normativa depend on option
                                        ' boxes.
                                        .Parameters.AddWithValue("@titolo", ckdescom("titolo"))
                                        ' With the box unchecked, the requirement row is still
                                        ' written with an empty description. Ck_mm_rq_nor does the
                                        ' same for Normativa.
                                        If Ck_mm_rq_des.Checked = True Then
                                            .Parameters.AddWithValue("@descrizione", ckdescom("descrizione"))
                                        Else
                                            .Parameters.AddWithValue("@descrizione", "")
                                        End If

                                        ' classe_req receives the class text from
                                        ' Tab_CL_Requisiti. A requirement stored with class 0
                                        ' therefore shows the text of the row with ID_Req 1.
                                        .Parameters.AddWithValue("@classe_req", ckcomreq("descrizione"))
                                        .Parameters.AddWithValue("@prestazioni", ckdescom("prestazioni"))
                                        .Parameters.AddWithValue("@Livello_minimo", ckdescom("livelli_minimi"))
                                        If Ck_mm_rq_nor.Checked = True Then
                                            .Parameters.AddWithValue("@Normativa", ckdescom("Normativa"))
                                        Else
                                            .Parameters.AddWithValue("@Normativa", "")
                                        End If
                                        .ExecuteNonQuery()
                                    End With
                                    With ProgressBarStampe
                                        .PerformStep()
                                        If .Value = .Maximum Then
                                            .Value = 1
                                        End If
                                    End With

                                Catch MyEx As Exception
                                    MsgBox(MyEx.Message)
                                End Try
                                ' Cancel is also checked after each requirement row, so a long
                                ' requirement list can be stopped partway through.
                                If Com_Esci_C = True Then Exit Sub
                            Loop
                            ckcomreq.Close()
                        End While
                        ckdescom.Close()
                    End While

                    ckschereq.Close()

                End If


                ' Components are read twice with the same query. This first pass writes only an
                ' index row per component, tagged com1, com2, ... in query order. The second pass
                ' below writes a comp row followed by that component's details. All index rows of
                ' a subsystem therefore come before its detail rows. For example, three components
                ' give com1, com2, com3, then comp plus details three times.
                cmdcom = New OleDbCommand(strsql1, pconn)
                ' The command is kept in cmdcom so that the same query text, strsql1, can run a
                ' second time after this reader is closed.
                ckcom = cmdcom.ExecuteReader
                ' A subsystem with no printable component writes no index, detail or card rows.
                ' Its reader is still closed after this If.
                If ckcom.HasRows = True Then
                    ' Numbering restarts for each subsystem, so com1 always denotes the first
                    ' component of the current subsystem.
                    conta = 0
                    Do While ckcom.Read

                        ' codcom is the second segment of ncompo and nscheda, and the first
                        ' segment of the NBottone of bot2 and bot3 rows.
                        codcom = ckcom("Codice")
                        conta = conta + 1
                        strSqlB = "INSERT INTO Stampa_Temp " & _
                                           "([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni])" & _
                                           " VALUES (?,?,?,?,?,?,?,?,?)"
                        Try
                            STcmd = New OleDbCommand(strSqlB, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", codsub)
                                .Parameters.AddWithValue("@nomesubsistema", ckoper("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", ckoper("Descrizione"))
                                ' ncompo is the subsystem and component codes joined by a slash,
                                ' for example "01/02".
                                .Parameters.AddWithValue("@ncompo", codsub & "/" & codcom)
                                .Parameters.AddWithValue("@nomecomponente", ckcom("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", ckcom("Descrizione"))
                                ' The third component of a subsystem, for example, is tagged
                                ' "com3".
                                .Parameters.AddWithValue("@IDBottoni", "com" & conta)
                                .ExecuteNonQuery()
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then
                                        .Value = 1
                                    End If
                                End With
                            End With

                        Catch MyEx As Exception
                            MsgBox(MyEx.Message)
                        End Try
                        If Com_Esci_C = True Then Exit Sub
                    Loop
                    ' The first reader is closed before the same command runs again for the second
                    ' pass.
                    ckcom.Close()
                    ' Reopening the same command returns the components again in idinserimento
                    ' order. The comp rows therefore follow the same sequence as the com index
                    ' rows written above.
                    ckcom = cmdcom.ExecuteReader
                    Do While ckcom.Read()
                        codcom = ckcom("Codice")
                        strSqlB = "INSERT INTO Stampa_Temp " &
                                          "([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub], [ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni])" &
                                          " VALUES (?,?,?,?,?,?,?,?,?)"
                        Try
                            STcmd = New OleDbCommand(strSqlB, pconn)
                            With STcmd
                                .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                                .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                                .Parameters.AddWithValue("@nsubsistema", codsub)
                                .Parameters.AddWithValue("@nomesubsistema", ckoper("NomeSubsistema"))
                                .Parameters.AddWithValue("@Descrizione_Sub", ckoper("Descrizione"))
                                .Parameters.AddWithValue("@ncompo", codsub & "/" & codcom)
                                .Parameters.AddWithValue("@nomecomponente", ckcom("NomeComponente"))
                                .Parameters.AddWithValue("@Descrizione_Com", ckcom("Descrizione"))
                                ' Every full component row carries the fixed tag comp. Its ncompo,
                                ' such as "01/02", shows which component it is.
                                .Parameters.AddWithValue("@IDBottoni", "comp")
                                .ExecuteNonQuery()
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then
                                        .Value = 1
                                    End If
                                End With
                            End With

                        Catch MyEx As Exception
                            MsgBox(MyEx.Message)
                        End Try
                        If Com_Esci_C = True Then Exit Sub
                        ' Details are split by bottone. This query takes the component's bot2 rows
                        ' in codice order, and a second query takes its bot3 rows. All bot2
                        ' details of a component therefore print before any of its bot3 details.
                        strSqlDes = "select * from Des_componenti where IDComponente='" _
                        & ckcom("IDComponente") & "' " _
                        & "and bottone ='bot2' order by IDComponente, codice"
                        Dim pCmdt As New OleDbCommand(strSqlDes, pconn)
                        ckcomps = pCmdt.ExecuteReader
                        ' This Try wraps the whole read loop. An error while reading bot2 details
                        ' shows one message and ends the bot2 rows for this component. The bot3
                        ' details and the cards still run afterwards.
                        Try
                            Do While ckcomps.Read()
                                ' Only details with a description or an image are printed. A null
                                ' field gives "" from ToString, so null and empty count the same.
                                If ckcomps("descrizione").ToString <> "" Or _
                                    ckcomps("immagine").ToString <> "" Then
                                    ' codsch is set only for details that pass the filter, because
                                    ' it is needed only to build their NBottone.
                                    codsch = ckcomps("Codice")
                                    strSqlB = "INSERT INTO Stampa_Temp " & _
                                           "([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni],[NBottone],[titolo],[descrizione],[repertorio],[luogo],[Immagine])" & _
                                           " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(strSqlB, pconn)
                                        With STcmd
                                            .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                                            .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                                            .Parameters.AddWithValue("@nsubsistema", codsub)
                                            .Parameters.AddWithValue("@nomesubsistema", ckoper("NomeSubsistema"))
                                            .Parameters.AddWithValue("@Descrizione_Sub", ckoper("Descrizione"))
                                            ' Each detail row carries the same ncompo as its comp
                                            ' row, which ties the detail to its component. The
                                            ' building and subsystem columns are repeated as well.
                                            .Parameters.AddWithValue("@ncompo", codsub & "/" & codcom)
                                            .Parameters.AddWithValue("@nomecomponente", ckcom("NomeComponente"))
                                            .Parameters.AddWithValue("@Descrizione_Com", ckcom("Descrizione"))
                                            .Parameters.AddWithValue("@IDBottoni", "bot2")
                                            ' Component detail rows build NBottone from the
                                            ' component code, not the subsystem code. Component
                                            ' "02" and detail "5" give "02/5".
                                            .Parameters.AddWithValue("@NBottone", codcom & "/" & codsch)
                                            .Parameters.AddWithValue("@titolo", ckcomps("titolo"))
                                            .Parameters.AddWithValue("@descrizione", ckcomps("descrizione"))
                                            .Parameters.AddWithValue("@repertorio", ckcomps("repertorio"))
                                            .Parameters.AddWithValue("@luogo", ckcomps("luogo"))
                                            ' The detail image is copied whatever the state of
                                            ' Ck_mm_imm. That box governs only the image of the
                                            ' full card row.
                                            .Parameters.AddWithValue("@Immagine", ckcomps("Immagine"))
                                            .ExecuteNonQuery()
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With
                                        End With
                                    Catch MyEx As Exception
                                        MsgBox(MyEx.Message)
                                    End Try
                                    If Com_Esci_C = True Then Exit Sub
                                End If
                            Loop
                        Catch MyEx As Exception
                            MsgBox(MyEx.Message)
                        End Try

                        ' ckcomps is closed here so the variable can hold the bot3 reader next.
                        ckcomps.Close()

                        strSqlDes = "select * from Des_componenti where IDComponente='" _
                        & ckcom("IDComponente") & "' " _
                        & "and bottone ='bot3' order by IDComponente, codice"
                        Dim pCmdz As New OleDbCommand(strSqlDes, pconn)
                        ckcomps = pCmdz.ExecuteReader
                        Do While ckcomps.Read()
                            ' bot3 details print when any one of description, repertorio, luogo or
                            ' image is filled. Null counts as empty here too.
                            If ckcomps("descrizione").ToString <> "" Or _
                                ckcomps("repertorio").ToString <> "" Or _
                                ckcomps("luogo").ToString <> "" Or _
                                ckcomps("immagine").ToString <> "" Then
                                codsch = ckcomps("Codice")
                                strSqlB = "INSERT INTO Stampa_Temp " & _
                                       "([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[IDBottoni],[NBottone],[titolo],[descrizione],[repertorio],[luogo],[Immagine])" & _
                                       " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(strSqlB, pconn)
                                    With STcmd
                                        .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                                        .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                                        .Parameters.AddWithValue("@nsubsistema", codsub)
                                        .Parameters.AddWithValue("@nomesubsistema", ckoper("NomeSubsistema"))
                                        .Parameters.AddWithValue("@Descrizione_Sub", ckoper("Descrizione"))
                                        .Parameters.AddWithValue("@ncompo", codsub & "/" & codcom)
                                        .Parameters.AddWithValue("@nomecomponente", ckcom("NomeComponente"))
                                        .Parameters.AddWithValue("@Descrizione_Com", ckcom("Descrizione"))
                                        ' bot3 rows use the same fifteen columns as bot2 rows.
                                        ' They differ only in this tag and in the wider filter
                                        ' above.
                                        .Parameters.AddWithValue("@IDBottoni", "bot3")
                                        .Parameters.AddWithValue("@NBottone", codcom & "/" & codsch)
                                        .Parameters.AddWithValue("@titolo", ckcomps("titolo"))
                                        .Parameters.AddWithValue("@descrizione", ckcomps("descrizione"))
                                        .Parameters.AddWithValue("@repertorio", ckcomps("repertorio"))
                                        .Parameters.AddWithValue("@luogo", ckcomps("luogo"))
                                        .Parameters.AddWithValue("@Immagine", ckcomps("Immagine"))
                                        .ExecuteNonQuery()
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then
                                                .Value = 1
                                            End If
                                        End With
                                    End With

                                Catch MyEx As Exception
                                    MsgBox(MyEx.Message)
                                End Try
                                If Com_Esci_C = True Then Exit Sub
                            End If
                        Loop
                        ckcomps.Close()
                        ' Cards are filtered on fl_st and ordered by idinserimento. The command is
                        ' kept in cmds because the same query runs again for the second card pass.
                        strSqlSch = "select * from Schede where IDComponente = " _
                        & ckcom("IDComponente") & " and fl_st=true order by idinserimento"
                        cmds = New OleDbCommand(strSqlSch, pconn)
                        cksch = cmds.ExecuteReader
                        ' conta is reused from the component pass and reset here, so card tags
                        ' restart at sche1 for each component.
                        conta = 0
                        ' Each card gives one index row here. The full card blocks come only in
                        ' the second pass, after every index row of this component.
                        Do While cksch.Read
                            schedan = cksch("Codice")
                            conta = conta + 1

                            strSqlB = "INSERT INTO Stampa_Temp " & _
                                              "([IDFabbricato],[IDOpera],[nsubsistema],[nomesubsistema],[Descrizione_Sub],[ncompo],[nomecomponente],[Descrizione_Com],[nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni])" & _
                                              " VALUES (?,?,?,?,?,?,?,?,?,?,?,?)"
                            Try
                                STcmd = New OleDbCommand(strSqlB, pconn)
                                With STcmd
                                    .Parameters.AddWithValue("@IDFabbricato", ckoper("IDFabbricato"))
                                    .Parameters.AddWithValue("@IDOpera", ckfabb("IDOpera"))
                                    .Parameters.AddWithValue("@nsubsistema", codsub)
                                    .Parameters.AddWithValue("@nomesubsistema", ckoper("NomeSubsistema"))
                                    .Parameters.AddWithValue("@Descrizione_Sub", ckoper("Descrizione"))
                                    .Parameters.AddWithValue("@ncompo", codsub & "/" & codcom)
                                    .Parameters.AddWithValue("@nomecomponente", ckcom("NomeComponente"))
                                    .Parameters.AddWithValue("@Descrizione_Com", ckcom("Descrizione"))
                                    ' nscheda is the three-level path, for example "01/02/03". The
                                    ' second card pass uses the same format, so its rows match
                                    ' this index row.
                                    .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                    .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                    .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                    ' The second card of a component, for example, is tagged
                                    ' "sche2".
                                    .Parameters.AddWithValue("@IDBottoni", "sche" & conta)
                                    .ExecuteNonQuery()
                                End With
                                With ProgressBarStampe
                                    .PerformStep()
                                    If .Value = .Maximum Then
                                        .Value = 1
                                    End If
                                End With

                            Catch MyEx As Exception
                                MsgBox(MyEx.Message)
                            End Try
                            If Com_Esci_C = True Then Exit Sub
                        Loop
                        ' The first card reader must be closed before cmds is executed again.
                        cksch.Close()
                        ' A failure anywhere in this second pass over the cards lands in this
                        ' Catch, including a conversion in the cadence arithmetic below. One
                        ' message is shown, the remaining cards of this component are skipped, and
                        ' the loop moves on to the next component.
                        Try
                            ' Cards are read a second time. The first pass wrote one sche1, sche2,
                            ' ... index row per card, with full building, subsystem and component
                            ' columns. This pass writes a sche row per card, followed by its
                            ' diagnosis, requirements, anomalies, controls, interventions,
                            ' improvements and notes, in that order. Rows here carry no building,
                            ' subsystem or component columns. Only nscheda, such as "01/02/03" for
                            ' subsystem 01, component 02, card 03, ties them to their card.
                            cksch = cmds.ExecuteReader()
                            Do While cksch.Read()
                                ' Both passes read the same query, so schedan repeats the sequence
                                ' of codes seen in the index pass, and each card block lines up
                                ' with its index row.
                                schedan = cksch("Codice")
                                strSqlB = "INSERT INTO Stampa_Temp " & _
                                                "([nscheda],[NomeScheda],[Descrizione_Sche],[Immagine],[IDBottoni])" & _
                                                " VALUES (?,?,?,?,?)"
                                Try
                                    STcmd = New OleDbCommand(strSqlB, pconn)
                                    With STcmd
                                        ' codsub and codcom still hold the current subsystem and
                                        ' component, because this pass runs inside the component
                                        ' loop. For subsystem "01", component "02" and card "03",
                                        ' every row of this card gets "01/02/03".
                                        .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                        .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                        .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                        ' The card image is copied only when Ck_mm_imm is checked;
                                        ' otherwise an empty string is stored.
                                        If Ck_mm_imm.Checked = True Then
                                            .Parameters.AddWithValue("@Immagine", cksch("Immagine"))
                                        Else
                                            .Parameters.AddWithValue("@Immagine", "")
                                        End If
                                        ' The full card row is tagged sche, while its index row
                                        ' carried sche1, sche2 and so on.
                                        .Parameters.AddWithValue("@IDBottoni", "sche")
                                        .ExecuteNonQuery()
                                    End With
                                    With ProgressBarStampe
                                        .PerformStep()
                                        If .Value = .Maximum Then
                                            .Value = 1
                                        End If
                                    End With
                                Catch MyEx As Exception
                                    MsgBox(MyEx.Message)
                                End Try
                                If Com_Esci_C = True Then Exit Sub
                                ' Diagnosis rows take IDBottoni, title and description straight
                                ' from Tab_Bottoni, and no option box filters them.
                                strSqlDiag = "select * from Tab_Bottoni where IDBottoni='B_diag' and IDSchede = " _
                                & cksch("idschede")

                                Dim CmdTabbot As New OleDbCommand(strSqlDiag, pconn)
                                ckschesecond = CmdTabbot.ExecuteReader
                                ' Each B_diag row of the card becomes one diagnosis row. This
                                ' query has no ORDER BY, so the rows come in whatever order the
                                ' table returns them.
                                Do While ckschesecond.Read()

                                    strSqlB = "INSERT INTO Stampa_Temp " & _
                                                     "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[titolo],[descrizione])" & _
                                                     " VALUES (?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(strSqlB, pconn)
                                        With STcmd
                                            .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                            .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                            .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                            ' IDBottoni is copied from Tab_Bottoni, so for these
                                            ' rows it holds B_diag.
                                            .Parameters.AddWithValue("@IDBottoni", ckschesecond("IDBottoni"))
                                            .Parameters.AddWithValue("@titolo", ckschesecond("Titolo"))
                                            .Parameters.AddWithValue("@descrizione", ckschesecond("Descrizione"))

                                            .ExecuteNonQuery()
                                        End With
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then
                                                .Value = 1
                                            End If
                                        End With
                                    Catch MyEx As Exception
                                        MsgBox(MyEx.Message)

                                    End Try
                                    If Com_Esci_C = True Then Exit Sub
                                Loop
                                ckschesecond.Close()
                                ' vado a compilare la tabella delle prestazioni da associare alle schede
                                condition = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = " & CStr(cksch("IDSchede")) & _
                                " order by Titolo"
                                ' This follows the same pattern as for the subsystem, driven here
                                ' by the card's B_cont rows. The call precedes the read of
                                ' Stampa_RP_Schede, and each KeyID found is looked up in
                                ' Des_componenti.
                                Call Crea_Elenco_Requisiti(condition, "tabbottoni")

                                ' Stampa_RP_Schede is read again after Crea_Elenco_Requisiti has
                                ' run with this card's B_cont query. These requirement rows
                                ' therefore belong to the card, not to the subsystem.
                                strsql2 = "select * from Stampa_RP_Schede order by Codice"
                                Dim pCmdr As New OleDbCommand(strsql2, pconn)
                                ckschereq = pCmdr.ExecuteReader
                                ' If Stampa_RP_Schede has no rows, the card gets no requirement
                                ' rows and processing goes on to its anomalies.
                                If ckschereq.HasRows = True Then
                                    While ckschereq.Read
                                        Dim StrSqlCdx As String = "select * from Des_componenti where PrimaryKey=" & ckschereq("KeyID")
                                        Dim cmdx As New OleDbCommand(StrSqlCdx, pconn)
                                        Dim ckdescom As OleDbDataReader = cmdx.ExecuteReader
                                        While ckdescom.Read

                                            ' The same 0-to-1 class rule as in the subsystem block
                                            ' applies here, so a class prints the same way at both
                                            ' levels.
                                            If ckdescom("classe_req") = 0 Then
                                                classerq = 1
                                            Else
                                                classerq = ckdescom("classe_req")
                                            End If

                                            Dim Srtqx As String = "select * from Tab_CL_Requisiti where ID_Req=" & classerq

                                            Dim cmdck As New OleDbCommand(Srtqx, pconn)
                                            Dim ckcomreq As OleDbDataReader = cmdck.ExecuteReader
                                            Do While ckcomreq.Read


                                                ' Card requirement rows fill eleven columns. The
                                                ' card identity comes from cksch, and the
                                                ' requirement data from Des_componenti and
                                                ' Tab_CL_Requisiti. No building, subsystem or
                                                ' component column is filled.
                                                strSqlB = "INSERT INTO Stampa_Temp " & _
                                                                                 "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[descrizione],[classe_req],[prestazioni],[Livello_minimo],[Normativa])" & _
                                                                                 " VALUES (?,?,?,?,?,?,?,?,?,?,?)"


                                                Try
                                                    STcmd = New OleDbCommand(strSqlB, pconn)
                                                    With STcmd
                                                        .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                                        .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                                        .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                                        .Parameters.AddWithValue("@IDBottoni", "bot4")
                                                        ' Requirement rows under a card build NBottone from
                                                        ' the card code. Card "03" and requirement "7" give
                                                        ' "03/7", whereas subsystem requirement rows at 121
                                                        ' start with the subsystem code.
                                                        .Parameters.AddWithValue("@NBottone", schedan & "/" & ckdescom("codice"))
                                                        .Parameters.AddWithValue("@titolo", ckdescom("titolo"))
                                                        If Ck_mm_rq_des.Checked = True Then
                                                            .Parameters.AddWithValue("@descrizione", ckdescom("descrizione"))
                                                        Else
                                                            .Parameters.AddWithValue("@descrizione", "")
                                                        End If

                                                        .Parameters.AddWithValue("@classe_req", ckcomreq("descrizione"))
                                                        .Parameters.AddWithValue("@prestazioni", ckdescom("prestazioni"))
                                                        .Parameters.AddWithValue("@Livello_minimo", ckdescom("livelli_minimi"))
                                                        If Ck_mm_rq_nor.Checked = True Then
                                                            .Parameters.AddWithValue("@Normativa", ckdescom("Normativa"))
                                                        Else
                                                            .Parameters.AddWithValue("@Normativa", "")
                                                        End If
                                                        .ExecuteNonQuery()
                                                    End With
                                                    With ProgressBarStampe
                                                        .PerformStep()
                                                        If .Value = .Maximum Then
                                                            .Value = 1
                                                        End If
                                                    End With
                                                Catch MyEx As Exception
                                                    MsgBox(MyEx.Message)
                                                End Try
                                                If Com_Esci_C = True Then Exit Sub
                                            Loop

                                            ckcomreq.Close()
                                        End While
                                        ckdescom.Close()
                                    End While
                                    ckschereq.Close()
                                End If

                                ' vado a compilare le anomalie
                                strSqlAnom = "select * from Tab_Bottoni where IDBottoni = 'B_anom' and IDSchede = " & CStr(cksch("idschede")) & _
                                " order by Titolo"
                                ' Anomalies are the card's B_anom rows, ordered by Titolo.
                                Dim PCmdy As New OleDbCommand(strSqlAnom, pconn)
                                ckschesecond = PCmdy.ExecuteReader
                                Do While ckschesecond.Read()
                                    ' The anomaly Codice becomes the second segment of NBottone,
                                    ' so card "03" with anomaly "2" gives "03/2".
                                    codsch = ckschesecond("Codice")
                                    strSqlB = "INSERT INTO Stampa_Temp " & _
                                                     "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[descrizione])" & _
                                                     " VALUES (?,?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(strSqlB, pconn)
                                        With STcmd
                                            .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                            .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                            .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                            .Parameters.AddWithValue("@IDBottoni", ckschesecond("IDBottoni"))
                                            .Parameters.AddWithValue("@NBottone", schedan & "/" & codsch)
                                            .Parameters.AddWithValue("@titolo", ckschesecond("Titolo"))
                                            ' Anomaly descriptions follow Ck_mm_an_des, but the
                                            ' anomaly row itself is always written.
                                            If Ck_mm_an_des.Checked = True Then
                                                .Parameters.AddWithValue("@descrizione", ckschesecond("Descrizione"))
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
                                    Catch MyEx As Exception
                                        MsgBox(MyEx.Message)
                                    End Try
                                    If Com_Esci_C = True Then Exit Sub
                                Loop
                                ckschesecond.Close()
                                '                    PRESTAZIONE
                                If Ck_mm_co.Checked = True AndAlso Ck_mm_co_ut.Checked = True Then
                                    ' User controls are printed only when both Ck_mm_co and
                                    ' Ck_mm_co_ut are checked. Utente=true selects them.
                                    condition = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = " & CStr(cksch("idschede")) & " and Utente=true " & _
                                    " order by Titolo"
                                    Dim ComandoScheT As New OleDbCommand(condition, pconn)
                                    ckschesecondcont = ComandoScheT.ExecuteReader
                                    Do While ckschesecondcont.Read()
                                        codsch = ckschesecondcont("Codice")
                                        ' A null Cadenza becomes an empty string. That matches
                                        ' neither fixed text in the Select Case, so the row goes
                                        ' to the multiplication branch with whatever
                                        ' ControllaCadenza returns for an empty string.
                                        cadenza = "" & ckschesecondcont("Cadenza")
                                        ' ControllaCadenza is called for every row, including the
                                        ' two cadences whose Select Case branch ignores its
                                        ' result.
                                        PeriodicitaS = ControllaCadenza(cadenza)
                                        ' The firm name is looked up only for a non-null Ditta; a
                                        ' null gives an empty string.
                                        If ckschesecondcont("Ditta") IsNot DBNull.Value Then
                                            ' TrovaNome receives the table name and the Ditta
                                            ' field as read, and its result becomes the Ditta text
                                            ' of the row.
                                            ditta = TrovaNome("Tab_Ditte", ckschesecondcont("Ditta"))
                                        Else
                                            ditta = ""
                                        End If
                                        If ckschesecondcont("Procedura") IsNot DBNull.Value Then
                                            ' Procedura is prefixed with an empty string, so
                                            ' TrovaNome receives it as text. The improvement
                                            ' blocks pass the raw field instead.
                                            procedura = TrovaNome("Tab_Controllo", "" & ckschesecondcont("Procedura"))
                                        Else
                                            procedura = ""
                                        End If

                                        idtabbot = ckschesecondcont("idtabbot")
                                        ' Requirement and anomaly summaries are built for each
                                        ' control row from its idtabbot. The improvement rows
                                        ' below leave these columns unfilled.
                                        Requisiti = CreaTotale("Tab_Con_RP", idtabbot)
                                        Anomalie = CreaTotale("Tab_Con_AN", idtabbot)
                                        ' Every branch of the Select Case assigns Durata, so after
                                        ' it the value never depends on an earlier row.
                                        Durata = Nothing
                                        Select Case cadenza
                                            ' "A guasto" and "Quando occorre" have no fixed
                                            ' period. They are printed as they are, without the
                                            ' multiplication.
                                            Case "A guasto"
                                                Durata = "A guasto"
                                            Case "Quando occorre"
                                                Durata = "Quando occorre"
                                            Case Else
                                                ' Periodicita is multiplied by the factor from
                                                ' ControllaCadenza through late binding, so a
                                                ' numeric string factor is converted. For example,
                                                ' Periodicita 2 and a factor of "30" give 60, stored
                                                ' as "60 giorni". A null Periodicita counts as 0.
                                                Durata = Val("" & ckschesecondcont("Periodicita")) * PeriodicitaS
                                                Durata = Durata & " giorni"
                                        End Select
                                        ' A missing due date prints as today. The date is turned
                                        ' into text and converted back to a Date using the current
                                        ' culture.
                                        If ckschesecondcont("Scadenza") Is DBNull.Value Then
                                            Scadenza = Date.Today.ToString
                                        Else
                                            ' A due date present in the row is converted from the
                                            ' field to Date on assignment.
                                            Scadenza = ckschesecondcont("Scadenza")
                                        End If

                                        strSqlB = "INSERT INTO Stampa_Temp " & _
                                                        "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza])" & _
                                                        " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(strSqlB, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                                .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                                ' IDBottoni holds B_cont for both control blocks. In
                                                ' the printed rows, only the Utente text separates
                                                ' user controls from firm controls.
                                                .Parameters.AddWithValue("@IDBottoni", ckschesecondcont("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", schedan & "/" & codsch)
                                                .Parameters.AddWithValue("@titolo", ckschesecondcont("Titolo"))
                                                ' The Utente column holds display text, not the
                                                ' boolean. It is "dall'utente" here and "dal
                                                ' personale specializzato" for Utente=false rows.
                                                .Parameters.AddWithValue("@Utente", "dall'utente")
                                                ' User controls always carry their description. Firm
                                                ' controls at 684 follow Ck_mm_co_des instead.
                                                .Parameters.AddWithValue("@descrizione", ckschesecondcont("Descrizione"))

                                                .Parameters.AddWithValue("@Procedura", If(procedura, ""))
                                                ' If turns a Nothing result into an empty string, so
                                                ' the parameter never carries Nothing.
                                                .Parameters.AddWithValue("@Ditta", If(ditta, ""))
                                                ' Periodicita is stored as read, null included. Only
                                                ' the Cadenza text, through Val, treats a null as 0.
                                                .Parameters.AddWithValue("@Periodicita", ckschesecondcont("Periodicita"))
                                                .Parameters.AddWithValue("@Requisiti", If(Requisiti, ""))
                                                .Parameters.AddWithValue("@Anomalie", If(Anomalie, ""))
                                                ' The text built in the Select Case goes into the
                                                ' Cadenza column. The durata column gets the stored
                                                ' durata field unchanged.
                                                .Parameters.AddWithValue("@Cadenza", Durata)
                                                .Parameters.AddWithValue("@durata", ckschesecondcont("durata"))
                                                .Parameters.AddWithValue("@Scadenza", Scadenza)

                                                .ExecuteNonQuery()
                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With
                                        Catch MyEx As Exception
                                            MsgBox(MyEx.Message)
                                        End Try
                                        If Com_Esci_C = True Then Exit Sub
                                    Loop
                                    ckschesecondcont.Close()
                                End If
                                '               INTERVENTO
                                If Ck_mm_co_dit.Checked = True Then
                                    ' Firm controls (Utente=false) are gated by Ck_mm_co_dit.
                                    condition = "select * from Tab_Bottoni where IDBottoni='B_cont' and IDSchede = " & CStr(cksch("idschede")) & " and Utente=false " & _
                                     " order by Titolo"
                                    ' This query differs from the user block only in Utente=false.
                                    ' It runs whenever Ck_mm_co_dit is checked, whatever the state
                                    ' of Ck_mm_co.
                                    Dim ComandoScheT As New OleDbCommand(condition, pconn)
                                    ckschesecondcont = ComandoScheT.ExecuteReader
                                    Do While ckschesecondcont.Read()
                                        codsch = ckschesecondcont("Codice")
                                        cadenza = "" & ckschesecondcont("Cadenza")
                                        ' From here on, the cadence, firm, procedure, requirement,
                                        ' anomaly, period and due-date steps repeat those of the
                                        ' user control block. A change to one should be carried
                                        ' over to the other so the two kinds of control print
                                        ' alike.
                                        PeriodicitaS = ControllaCadenza(cadenza)
                                        If ckschesecondcont("Ditta") IsNot DBNull.Value Then
                                            ditta = TrovaNome("Tab_Ditte", ckschesecondcont("Ditta"))
                                        Else
                                            ditta = ""
                                        End If
                                        If ckschesecondcont("Procedura") IsNot DBNull.Value Then
                                            procedura = TrovaNome("Tab_Controllo", "" & ckschesecondcont("Procedura"))
                                        Else
                                            procedura = ""
                                        End If
                                        idtabbot = ckschesecondcont("idtabbot")
                                        Requisiti = CreaTotale("Tab_Con_RP", idtabbot)
                                        Anomalie = CreaTotale("Tab_Con_AN", idtabbot)
                                        Durata = Nothing
                                        Select Case cadenza
                                            Case "A guasto"
                                                Durata = "A guasto"
                                            Case "Quando occorre"
                                                Durata = "Quando occorre"
                                            Case Else
                                                ' For example, Periodicita 3 with a factor of "7"
                                                ' gives 21 and the stored text "21 giorni". A null
                                                ' Periodicita gives "0 giorni".
                                                Durata = Val("" & ckschesecondcont("Periodicita")) * PeriodicitaS
                                                Durata = Durata & " giorni"
                                        End Select
                                        If ckschesecondcont("Scadenza") Is DBNull.Value Then
                                            Scadenza = Date.Today.ToString
                                        Else
                                            Scadenza = ckschesecondcont("Scadenza")
                                        End If

                                        strSqlB = "INSERT INTO Stampa_Temp " & _
                                                        "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Requisiti],[Anomalie],[Cadenza],[durata],[Scadenza])" & _
                                                        " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(strSqlB, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                                .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                                .Parameters.AddWithValue("@IDBottoni", ckschesecondcont("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", schedan & "/" & codsch)
                                                .Parameters.AddWithValue("@titolo", ckschesecondcont("Titolo"))
                                                ' Firm rows carry this text in Utente. It is the
                                                ' same text used for firm improvements below.
                                                .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                If Ck_mm_co_des.Checked = True Then
                                                    .Parameters.AddWithValue("@descrizione", ckschesecondcont("Descrizione"))
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If

                                                .Parameters.AddWithValue("@Procedura", If(procedura, ""))
                                                .Parameters.AddWithValue("@Ditta", If(ditta, ""))
                                                .Parameters.AddWithValue("@Periodicita", ckschesecondcont("Periodicita"))
                                                .Parameters.AddWithValue("@Requisiti", If(Requisiti, ""))
                                                .Parameters.AddWithValue("@Anomalie", If(Anomalie, ""))
                                                .Parameters.AddWithValue("@Cadenza", Durata)
                                                .Parameters.AddWithValue("@durata", ckschesecondcont("durata"))
                                                .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                .ExecuteNonQuery()
                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With
                                        Catch MyEx As Exception
                                            MsgBox(MyEx.Message)
                                        End Try
                                        If Com_Esci_C = True Then Exit Sub
                                    Loop
                                    ckschesecondcont.Close()
                                End If
                                ' Vado a prendere le informazioni sui migliorativi utente
                                If Ck_mm_in_ut.Checked = True Then
                                    ' User improvements depend only on Ck_mm_in_ut. Both
                                    ' improvement blocks take Ck_mm_in_des for the description.
                                    condition = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = " & CStr(cksch("idschede")) & _
                                  " and Utente=true " & _
                                  " order by Titolo"
                                    ' User improvements are the card's B_inma rows with
                                    ' Utente=true, ordered by Titolo.
                                    Dim ComandoScheT As New OleDbCommand(condition, pconn)

                                    ckschesecondins = ComandoScheT.ExecuteReader
                                    Do While ckschesecondins.Read()
                                        codsch = ckschesecondins("Codice")
                                        cadenza = "" & ckschesecondins("Cadenza")
                                        ' The factor is found the same way as for controls, and
                                        ' the Durata text built below goes into the Cadenza
                                        ' column, as it does there.
                                        PeriodicitaS = ControllaCadenza(cadenza)

                                        If ckschesecondins("Ditta") IsNot DBNull.Value Then
                                            ditta = TrovaNome("Tab_Ditte", ckschesecondins("Ditta"))
                                        Else

                                            ditta = ""
                                        End If
                                        If ckschesecondins("Procedura") IsNot DBNull.Value Then

                                            ' Here the Procedura field is passed to TrovaNome as
                                            ' read, without the empty-string prefix that the
                                            ' control blocks add.
                                            procedura = TrovaNome("Tab_Controllo", ckschesecondins("Procedura"))
                                        Else

                                            procedura = ""
                                        End If

                                        Durata = Nothing
                                        Select Case cadenza
                                            Case "A guasto"
                                                Durata = "A guasto"
                                            Case "Quando occorre"
                                                Durata = "Quando occorre"
                                            Case Else
                                                ' If ControllaCadenza returned "1" and Periodicita
                                                ' were 12, Durata would become 12 and then "12
                                                ' giorni".
                                                Durata = Val("" & ckschesecondins("Periodicita")) * PeriodicitaS
                                                Durata = Durata & " giorni"
                                        End Select
                                        If ckschesecondins("Scadenza") Is DBNull.Value Then

                                            Scadenza = Date.Today.ToString
                                        Else

                                            Scadenza = ckschesecondins("Scadenza")
                                        End If

                                        ' This INSERT has fourteen columns. Requisiti and Anomalie
                                        ' are not in the column list, so the improvement rows
                                        ' leave them to whatever Stampa_Temp stores by default.
                                        strSqlB = "INSERT INTO Stampa_Temp " & _
                                                        "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza])" & _
                                                        " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(strSqlB, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                                .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                                .Parameters.AddWithValue("@IDBottoni", ckschesecondins("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", schedan & "/" & codsch)
                                                .Parameters.AddWithValue("@titolo", ckschesecondins("Titolo"))
                                                ' "dall'utente" marks these rows as user
                                                ' improvements in the printed Utente column, as it
                                                ' does for user controls.
                                                .Parameters.AddWithValue("@Utente", "dall'utente")
                                                If Ck_mm_in_des.Checked = True Then
                                                    .Parameters.AddWithValue("@descrizione", ckschesecondins("Descrizione"))
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If

                                                .Parameters.AddWithValue("@Procedura", If(procedura, ""))
                                                .Parameters.AddWithValue("@Ditta", If(ditta, ""))
                                                .Parameters.AddWithValue("@Periodicita", ckschesecondins("Periodicita"))
                                                .Parameters.AddWithValue("@Cadenza", Durata)
                                                .Parameters.AddWithValue("@durata", ckschesecondins("durata"))
                                                .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                .ExecuteNonQuery()
                                            End With
                                            With ProgressBarStampe
                                                .PerformStep()
                                                If .Value = .Maximum Then
                                                    .Value = 1
                                                End If
                                            End With
                                        Catch MyEx As Exception
                                            MsgBox(MyEx.Message)
                                        End Try
                                        If Com_Esci_C = True Then Exit Sub
                                    Loop
                                    ckschesecondins.Close()
                                End If
                                ' Vado a prendere le informazioni sui migliorativi ditta specializzata
                                If Ck_mm_in_dit.Checked = True Then
                                    ' Firm improvements are the B_inma rows with Utente=false.
                                    ' They run whenever Ck_mm_in_dit is checked, whatever the
                                    ' state of the user improvement box.
                                    condition = "select * from Tab_Bottoni where IDBottoni='B_inma' and IDSchede = " & CStr(cksch("idschede")) & _
                                   " and Utente=false " & " order by Titolo"
                                    Dim ComandoScheT As New OleDbCommand(condition, pconn)


                                    ckschesecondins = ComandoScheT.ExecuteReader
                                    Do While ckschesecondins.Read()
                                        codsch = ckschesecondins("Codice")
                                        cadenza = "" & ckschesecondins("Cadenza")
                                        PeriodicitaS = ControllaCadenza(cadenza)

                                        If ckschesecondins("Ditta") IsNot DBNull.Value Then
                                            ditta = TrovaNome("Tab_Ditte", ckschesecondins("Ditta"))
                                        Else
                                            ditta = ""
                                        End If
                                        If ckschesecondins("Procedura") IsNot DBNull.Value Then
                                            procedura = TrovaNome("Tab_Controllo", ckschesecondins("Procedura"))
                                        Else
                                            procedura = ""
                                        End If

                                        Durata = Nothing
                                        Select Case cadenza
                                            Case "A guasto"
                                                Durata = "A guasto"
                                            Case "Quando occorre"
                                                Durata = "Quando occorre"
                                            Case Else
                                                Durata = Val("" & ckschesecondins("Periodicita")) * PeriodicitaS
                                                Durata = Durata & " giorni"
                                        End Select
                                        If ckschesecondins("Scadenza") Is DBNull.Value Then
                                            Scadenza = Date.Today.ToString
                                        Else
                                            Scadenza = ckschesecondins("Scadenza")
                                        End If
                                        strSqlB = "INSERT INTO Stampa_Temp " & _
                                                        "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[NBottone],[titolo],[Utente],[descrizione],[Procedura],[Ditta],[Periodicita],[Cadenza],[durata],[Scadenza])" & _
                                                        " VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?)"
                                        Try
                                            STcmd = New OleDbCommand(strSqlB, pconn)
                                            With STcmd
                                                .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                                .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                                .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                                .Parameters.AddWithValue("@IDBottoni", ckschesecondins("IDBottoni"))
                                                .Parameters.AddWithValue("@NBottone", schedan & "/" & codsch)
                                                .Parameters.AddWithValue("@titolo", ckschesecondins("Titolo"))
                                                .Parameters.AddWithValue("@Utente", "dal personale specializzato")
                                                If Ck_mm_in_des.Checked = True Then
                                                    .Parameters.AddWithValue("@descrizione", ckschesecondins("Descrizione"))
                                                Else
                                                    .Parameters.AddWithValue("@descrizione", "")
                                                End If

                                                .Parameters.AddWithValue("@Procedura", If(procedura, ""))
                                                .Parameters.AddWithValue("@Ditta", If(ditta, ""))
                                                .Parameters.AddWithValue("@Periodicita", ckschesecondins("Periodicita"))
                                                .Parameters.AddWithValue("@Cadenza", Durata)
                                                .Parameters.AddWithValue("@durata", ckschesecondins("durata"))
                                                .Parameters.AddWithValue("@Scadenza", Scadenza)
                                                .ExecuteNonQuery()
                                            End With
                                        Catch MyEx As Exception
                                            MsgBox(MyEx.Message)
                                        End Try
                                        ' Here the bar steps after the Try, so it moves even when
                                        ' the insert fails. In the other blocks it moves only
                                        ' after a successful insert.
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then
                                                .Value = 1
                                            End If
                                        End With
                                        ' As in the other blocks, cancel is checked once per row,
                                        ' after its insert has been attempted.
                                        If Com_Esci_C = True Then Exit Sub
                                    Loop
                                    ckschesecondins.Close()
                                End If
                                ' Note generali sulla scheda
                                strSqlNote = "select * from Tab_Bottoni where IDBottoni='B_note' and IDSchede = " & cksch("idschede")
                                ' Notes are the card's B_note rows, copied with their title and
                                ' description and filtered by no option box. They are the last
                                ' rows written for a card.
                                Dim CmdTabbotN As New OleDbCommand(strSqlNote, pconn)
                                ckschesecond = CmdTabbotN.ExecuteReader
                                Do While ckschesecond.Read

                                    strSqlB = "INSERT INTO Stampa_Temp " & _
                                                     "([nscheda],[NomeScheda],[Descrizione_Sche],[IDBottoni],[titolo],[descrizione])" & _
                                                     " VALUES (?,?,?,?,?,?)"
                                    Try
                                        STcmd = New OleDbCommand(strSqlB, pconn)
                                        With STcmd
                                            .Parameters.AddWithValue("@nscheda", codsub & "/" & codcom & "/" & schedan)
                                            .Parameters.AddWithValue("@NomeScheda", cksch("NomeSchede"))
                                            .Parameters.AddWithValue("@Descrizione_Sche", cksch("Descrizione"))
                                            .Parameters.AddWithValue("@IDBottoni", ckschesecond("IDBottoni"))
                                            .Parameters.AddWithValue("@titolo", ckschesecond("Titolo"))
                                            .Parameters.AddWithValue("@descrizione", ckschesecond("Descrizione"))

                                            .ExecuteNonQuery()
                                        End With
                                        With ProgressBarStampe
                                            .PerformStep()
                                            If .Value = .Maximum Then
                                                .Value = 1
                                            End If
                                        End With
                                    Catch MyEx As Exception
                                        MsgBox(MyEx.Message)

                                    End Try

                                    If Com_Esci_C = True Then Exit Sub
                                Loop
                                ' With the note reader closed, the loop moves on to the next card
                                ' of the second pass.
                                ckschesecond.Close()
                            Loop
                            ' Closing the card reader ends this component's card blocks. The
                            ' component loop then writes the next comp row.
                            cksch.Close()
                        Catch ex As Exception
                            MsgBox(ex.Message)
                        End Try

                    Loop
                End If
                ' The component reader is closed after both component passes and all their cards,
                ' before the next subsystem is read.
                ckcom.Close()

            Loop
            ' Closing ckoper ends the subsystem walk for this building, and the loop moves on to
            ' the next building.
            ckoper.Close()

        Loop
        ' After the last building, the reader is closed and the method ends with Stampa_Sub and
        ' Stampa_Temp fully written.
        ckfabb.Close()

    End Sub
#End Region

End Class
