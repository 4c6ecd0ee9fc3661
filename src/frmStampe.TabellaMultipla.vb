' Fills one table of an RTF template from a database table. RiempiTabella_M loads every record of
' the named table through OleDb. For each record it picks a band of template rows, from irow up to
' iprogr − 1, and ColonneRiga fills the tags of each row in that band. The band depends on the
' table, on fl_stampa for STAMPA_TEMP, and on whether key values changed from the previous record;
' paired local variables carry those values from one loop pass to the next. The RtfTagProducer
' calls follow a fixed order: open the tagged table, process row 1, process the data bands,
' process row TagN1, then save the table, or remove it when the query returns nothing.
Imports DLLRTF1
Imports MaintPro.frmStampe
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' TipoTab "D" fills the table from Tabella, "F" only opens a fixed table, and any other value
    ''' does nothing. Every exception inside is caught and shown in a message box, so the caller
    ''' never sees a failure.
    ''' </summary>
    Private Sub RiempiTabella_M(ByVal OggettoRTFTag As RtfTagProducer, ByVal TagTabella As String, ByVal TipoTab As String, ByVal Tabella As String)
        Dim giLivello As Integer
        Dim liNewCol As Integer
        Dim liNumCel As Integer

        Dim lc As New System.Data.OleDb.OleDbDataAdapter
        Dim objDataTable As New DataTable
        Dim cb As OleDbCommandBuilder = New OleDbCommandBuilder(lc)

        Dim lista As String
        Dim bind As String
        Dim lid As Object
        Dim lbAggiungi As Boolean
        Dim bbm As New BindingSource
        Dim Idfabbricato As String = ""
        Dim IDsubsistema As String = ""
        Dim Idcompo As String = ""
        Dim IDAnagr As String = ""
        Dim IDHabitat As String = ""
        Dim Mod_C As String = ""
        Dim Qualifica As String = ""
        ' The *_old variables hold the key of the next record, read at the end of each pass. The
        ' matching unsuffixed variables hold the key of the record just emitted. Comparing the two
        ' on the following pass tells whether a group such as building, subsystem or user has
        ' changed.
        Dim IDFabbricato_old As String = ""
        Dim NSubsistema_Old As String = ""
        ' Seeded with "0" so that on the first STAMPA_GEN record with ndom other than 1 it differs
        ' from IDFabb_old, unless the first idunita is itself "0".
        Dim IDunita_old As String = ""
        Dim Utente As String = ""
        Dim Utente_old As String = ""
        Dim bottone_old As String = ""
        Dim IDProg_old As String = ""
        Dim IDFabb_old As String = ""
        Dim bottone As String = ""
        Dim IDFabb_P As String = ""
        Dim CSub_P As String = ""
        Dim CComp_P As String = ""
        Dim RigaINIZtabella As Long
        Dim RigaFINEtabella As Long
        Dim iRigaTag As Long
        Dim nTabelleTrovate As Long = 0
        ' Starts False. It is set the first time a STAMPA_TEMP "mm" record has empty idfabbricato
        ' and idbottoni "bot4", and this method never resets it, so only that first record starts
        ' at row 35.
        Dim PrimaVoltaBoc As Boolean

        Dim TabellaVera As Boolean
        Dim idx As Integer
        ' First template row of the band for the current record. It is reset to 2 on every pass,
        ' so a record that matches no case starts at row 2.
        Dim irow As Long
        ' One past the last template row of the band. It is not reset per record, so a record that
        ' matches no case reuses the previous record's value. Before any match the value is 0, so
        ' the row loop runs zero times.
        Dim iprogr As Long
        Dim ord As Integer = 0
        Dim IDpagina_OLD As String = ""
        Dim ndom_OLD As Integer
        Dim TipoPert As String
        Dim Commessa As String = ""
        Dim Commessa_P As String = ""
        Dim DestProg As String = ""
        Dim DestProg_P As String = ""
        ' The *_P variables hold the current STAMPA_ELENCO record's building, subsystem and
        ' component. CodiceEdificio, CodiceSub and CComp hold those of the next record. All three
        ' start at "0" so that the first record counts as a change.
        Dim CodiceEdificio As String = ""
        Dim CodiceEdificio_P As String = ""
        Dim CodiceSub As String = ""
        Dim CodiceSub_P As String = ""
        Dim CComp As String = ""
        Dim DescLivello As String = ""
        Dim DescLivello_P As String = ""
        Dim LivelloCompo As String = ""
        Dim LivelloCompo_P As String = ""
        Dim IDRdP_P As String = ""
        Dim IDRdP As String = ""
        Dim Ordine As Integer = 0
        Dim Ordine_P As Integer = 0
        Dim TipoElenco As String = ""
        Dim TipoElenco_P As String = ""
        Dim ln, ParI, lnum, parF As Long
        Dim stringaIni As String = ""
        Dim stringaFin As String = ""
        Dim sCaratt As String = ""
        Dim sLista As String = ""
        Dim ParIF As Long = 0
        Dim ParFF As Long = 0
        Dim ParIN As Long = 0
        Dim ParFN As Long = 0
        Dim NagniStanchi As Boolean
        Dim TagN1 As Long

        ' DecodeTag receives the tag and these variables. sCaratt and sLista, as they stand after
        ' this call, are passed unchanged to every ColonneRiga call below.
        Call DecodeTag(TagTabella, giLivello, stringaIni, stringaFin, sCaratt, sLista, ParIF, ParFF)

        liNewCol = 1

        Try

            ' Only "D" reads the database. The "F" branch just opens a fixed table, and an unknown
            ' type leaves the document untouched.
            Select Case TipoTab
                Case "D"
                    ' TagN1, the number returned for the opened table, is used later as the row
                    ' selected after all data rows. For tables with no dedicated case it is also
                    ' the end of each record's band.
                    TagN1 = OggettoRTFTag.ApriTabellaTag(TagTabella)
                    ' The ORDER BY clauses matter. Group changes are detected by comparing
                    ' neighbouring records, so records of the same key must be adjacent. Tabella
                    ' is concatenated straight into the SQL text.
                    Select Case Tabella
                        Case "STAMPA_SOG"
                            lista = "Select * from " & Tabella & " order by IDKey"
                        Case "STAMPA_GEN"
                            lista = "Select * from " & Tabella & " order by IDKey"
                        Case "FABBRICATI"
                            ' FABBRICATI is filtered to idfabbricato = 1 rather than sorted, so at
                            ' most the rows with that key are printed.
                            lista = "Select * from " & Tabella & " where idfabbricato=1"
                        Case "STAMPA_TEMP"
                            lista = "Select * from " & Tabella & " order by IDKey, nbottone"
                        Case "STAMPA_SUB"
                            lista = "Select * from " & Tabella & " order by idfabbricato, idinserimento"
                        Case "STAMPA_ELENCO"
                            lista = "Select * from " & Tabella & " order by IDKey"
                        Case "STAMPA_TESTATA"
                            lista = "Select * from " & Tabella
                        Case Else
                            lista = "Select * from " & Tabella & " order by idinserimento"
                    End Select
                    ' A new adapter is built on the query and the form-level connection pconn.
                    ' Fill loads the whole result into objDataTable before any row is processed.
                    lc = New OleDbDataAdapter(lista, pconn)
                    lc.Fill(objDataTable)
                    ' The BindingSource only supplies a cursor over objDataTable. Position indexes
                    ' the DataTable rows directly, because no sort or filter is set on it.
                    bbm.DataSource = objDataTable
                    ' Row 1 of the template is selected and saved once, before any data band,
                    ' regardless of the table.
                    OggettoRTFTag.TipoRigaTabellaCorrente(1)
                    OggettoRTFTag.SalvaRigaTabellaCorrente()

                    ' A zero count skips the fill and takes the branch that removes the table from
                    ' the document.
                    If bbm.Count <> 0 Then
                        bbm.MoveFirst()
                        ' The first record seeds the state used for group-change tests. Current
                        ' keys come from row 0, and the comparison partners are set to "0" or
                        ' Nothing so that the first record is treated as a change.
                        Dim r As DataRow = objDataTable.Rows(bbm.Position)

                        With r
                            Select Case Tabella
                                Case "STAMPA_TEMP"
                                    ' All five layouts seed the same values. Any other fl_stampa
                                    ' leaves every key empty.
                                    Select Case fl_stampa
                                        Case "mm"
                                            Idfabbricato = .Item("idfabbricato").ToString
                                            IDsubsistema = .Item("nsubsistema").ToString
                                            Idcompo = .Item("ncompo").ToString
                                            Utente = .Item("utente").ToString
                                            ' "0" makes the first comparison against the seeded
                                            ' keys fail unless the data itself holds "0".
                                            ' Utente_old = Nothing compares equal to an empty
                                            ' Utente, because VB string comparison treats Nothing
                                            ' as "".
                                            IDFabbricato_old = "0"
                                            NSubsistema_Old = "0"
                                            Utente_old = Nothing
                                        Case "mu"
                                            Idfabbricato = .Item("idfabbricato").ToString
                                            IDsubsistema = .Item("nsubsistema").ToString
                                            Idcompo = .Item("ncompo").ToString
                                            Utente = .Item("utente").ToString
                                            IDFabbricato_old = "0"
                                            NSubsistema_Old = "0"
                                            Utente_old = Nothing
                                        Case "av"
                                            Idfabbricato = .Item("idfabbricato").ToString
                                            IDsubsistema = .Item("nsubsistema").ToString
                                            Idcompo = .Item("ncompo").ToString
                                            Utente = .Item("utente").ToString
                                            IDFabbricato_old = "0"
                                            NSubsistema_Old = "0"
                                            Utente_old = Nothing
                                        Case "ar"
                                            Idfabbricato = .Item("idfabbricato").ToString
                                            IDsubsistema = .Item("nsubsistema").ToString
                                            Idcompo = .Item("ncompo").ToString
                                            Utente = .Item("utente").ToString
                                            IDFabbricato_old = "0"
                                            NSubsistema_Old = "0"
                                            Utente_old = Nothing
                                        Case "fv"
                                            Idfabbricato = .Item("idfabbricato").ToString
                                            IDsubsistema = .Item("nsubsistema").ToString
                                            Idcompo = .Item("ncompo").ToString
                                            Utente = .Item("utente").ToString
                                            IDFabbricato_old = "0"
                                            NSubsistema_Old = "0"
                                            Utente_old = Nothing
                                    End Select
                                Case "STAMPA_GEN"
                                    ' IDFabb_old receives the first idunita. IDunita_old is "0",
                                    ' so the first STAMPA_GEN record with ndom other than 1 takes
                                    ' the "unit changed" row.
                                    IDFabb_old = .Item("idunita").ToString
                                    IDunita_old = "0"
                                Case "STAMPA_ELENCO"
                                    ' The *_P values start as the first record's keys. The
                                    ' comparison partners start at "0", so the first record beyond
                                    ' Ordine 1 starts at the header row for a new building.
                                    IDFabb_P = .Item("IDFabbricato").ToString
                                    CSub_P = .Item("CSub").ToString
                                    CComp_P = .Item("CComp").ToString
                                    CodiceEdificio = "0"
                                    CodiceSub = "0"
                                    CComp = "0"
                            End Select
                        End With

                        ' The loop runs once per record. The row is taken from bbm.Position, which
                        ' MoveNext advances at the end of each pass, so idx itself is never used
                        ' as an index.
                        For idx = 1 To bbm.Count
                            Dim rowi As DataRow = objDataTable.Rows(bbm.Position)

                            ' 2 is the default start row. Cases that set no irow emit from row 2
                            ' up to iprogr − 1.
                            irow = 2

                            With rowi

                                Select Case Tabella
                                    Case "STAMPA_TEMP"
                                        Select Case fl_stampa
                                            Case "mu"
                                                ' ToString turns DBNull into "", and comparing with
                                                ' Nothing in VB tests for the empty string, so this
                                                ' runs only when nbottone has text. The count passed
                                                ' to MyRight is one less than the position of the
                                                ' last "/". For "ab/cd", InStrRev gives 3, so 2 is
                                                ' passed. With no "/", -1 is passed.
                                                If .Item("nbottone").ToString <> Nothing Then
                                                    bottone = MyRight(.Item("nbottone"), InStrRev(.Item("nbottone"), "/") - 1)
                                                    If bottone Is Nothing Then bottone = ""
                                                End If
                                                ' For "mu", a record with a building id takes the
                                                ' upper bands, rows 2–11. Records without one are
                                                ' placed by idbottoni alone in rows 12–48.
                                                If .Item("idfabbricato").ToString <> Nothing Then
                                                    ' Idfabbricato holds the last non-empty building of
                                                    ' the previous record, and IDFabbricato_old holds
                                                    ' this record's. When they are equal, the band
                                                    ' starts one row lower, at 3. This matters only if
                                                    ' the "com" jump below leaves irow untouched.
                                                    If Idfabbricato = IDFabbricato_old Then
                                                        irow = irow + 1
                                                    End If
                                                    ' An unchanged subsystem moves the start to row 6,
                                                    ' unless idbottoni is "com1". Example: a "com2"
                                                    ' record with the same subsystem emits only row 6,
                                                    ' while "com1" emits rows 2–6, or 3–6 when the
                                                    ' building is unchanged.
                                                    If IDsubsistema = NSubsistema_Old And .Item("idbottoni").ToString <> "com1" Then
                                                        irow = 6
                                                        iprogr = 7
                                                    Else
                                                        iprogr = 7
                                                    End If
                                                    ' "sche1" overrides the start, giving rows 7–11. Any
                                                    ' other value that does not pass the "com" test
                                                    ' gives rows 11 only.
                                                    If .Item("idbottoni").ToString = "sche1" Then
                                                        irow = 7
                                                        iprogr = 12
                                                    ElseIf MyLeft(.Item("idbottoni"), 3) = "com" Then
                                                        GoTo esci
                                                    Else
                                                        irow = 11
                                                        iprogr = 12
                                                    End If
                                                Else
                                                    ' idbottoni is an Object here, so Select Case
                                                    ' compares it with each string by late binding. A
                                                    ' value matching no case keeps irow 2 and the
                                                    ' previous iprogr.
                                                    Select Case .Item("idbottoni")
                                                        Case "sche"
                                                            irow = 12
                                                            iprogr = 16
                                                        Case "B_diag"
                                                            irow = 16
                                                            iprogr = 20
                                                        Case "B_anom"
                                                            ' Bottone "An-001" adds three leading rows. It emits
                                                            ' rows 20–24, while any other bottone emits rows
                                                            ' 23–24.
                                                            If bottone <> "An-001" Then
                                                                irow = 23
                                                            Else
                                                                irow = 20
                                                            End If
                                                            iprogr = 25
                                                        Case "B_cont"
                                                            ' Utente is reset to Nothing only in the "mm", "av",
                                                            ' "ar" and "fv" paths. In "mu", Utente_old is never
                                                            ' updated after the seed, so this test compares
                                                            ' against Nothing and is true only when Utente is
                                                            ' empty. True starts the band lower, at rows 27–34
                                                            ' instead of 25–34.
                                                            If Utente = Utente_old Then
                                                                irow = 27
                                                            Else
                                                                irow = 25
                                                            End If
                                                            iprogr = 35
                                                        Case "B_inma"
                                                            If Utente = Utente_old Then
                                                                irow = 38
                                                            Else
                                                                irow = 35
                                                            End If
                                                            iprogr = 43
                                                        Case "B_note"
                                                            irow = 43
                                                            iprogr = 49
                                                    End Select
                                                End If
' The target of the "com" jump. It sits at the end of the "mu" statements, so reaching it ends the
' "mu" case.
esci:
                                            Case "mm"
                                                If .Item("nbottone").ToString <> Nothing Then
                                                    bottone = MyRight(.Item("nbottone"), InStrRev(.Item("nbottone"), "/") - 1)
                                                    If bottone Is Nothing Then bottone = ""
                                                End If
                                                ' For "mm", a record with a building id is placed in
                                                ' rows 2–26 by idbottoni and by whether the
                                                ' subsystem changed. Records without one use rows
                                                ' 27–70.
                                                If .Item("idfabbricato").ToString <> Nothing Then
                                                    ' IDsubsistema is the previous record's last
                                                    ' non-empty subsystem, and NSubsistema_Old is this
                                                    ' record's. A "bot4" record in the same subsystem
                                                    ' emits rows 6–10. In a new subsystem it falls to
                                                    ' the branch below with irow 2, emitting rows 2–10.
                                                    If IDsubsistema = NSubsistema_Old And .Item("idbottoni").ToString = "bot4" Then
                                                        irow = 6
                                                        iprogr = 11
                                                    ElseIf .Item("idbottoni").ToString = "com1" Then
                                                        irow = 11
                                                        iprogr = 13
                                                    ElseIf .Item("idbottoni").ToString <> "bot4" Then
                                                        ' Example: "bot2" with bottone "Ub-001" emits rows
                                                        ' 15–19, and any other bottone emits rows 16–19.
                                                        ' "comp" emits rows 13–14, and other "com" values
                                                        ' emit row 12.
                                                        Select Case .Item("idbottoni")
                                                            Case "comp"
                                                                irow = 13
                                                                iprogr = 15
                                                            Case "bot2"
                                                                If bottone <> "Ub-001" Then
                                                                    irow = 16
                                                                Else
                                                                    irow = 15
                                                                End If
                                                                iprogr = 20
                                                            Case "bot3"
                                                                If bottone <> "Do-001" Then
                                                                    irow = 21
                                                                Else
                                                                    irow = 20
                                                                End If
                                                                iprogr = 25
                                                            Case Else
                                                                If MyLeft(.Item("idbottoni"), 3) = "com" Then
                                                                    irow = 12
                                                                    iprogr = 13
                                                                End If
                                                        End Select
                                                    Else
                                                        ' Reached only for "bot4" in a changed subsystem.
                                                        ' irow stays at its default 2, so the band also
                                                        ' covers the header rows before row 6.
                                                        iprogr = 11
                                                    End If
                                                    ' This test runs after the assignments above and can
                                                    ' override them. "sche1" gives rows 25–26. Values
                                                    ' that fail both the "bot" and "com" prefix tests
                                                    ' give row 26. Exit Select leaves the fl_stampa
                                                    ' selection, which is already the last step of this
                                                    ' case.
                                                    If .Item("idbottoni").ToString = "sche1" Then
                                                        irow = 25
                                                        iprogr = 27
                                                        Exit Select
                                                    ElseIf MyLeft(.Item("idbottoni"), 3) <> "bot" And MyLeft(.Item("idbottoni"), 3) <> "com" Then
                                                        irow = 26
                                                        iprogr = 27
                                                        Exit Select
                                                    End If
                                                Else
                                                    ' Without a building id, the band is chosen by
                                                    ' idbottoni only. Each case ends where the next
                                                    ' begins: iprogr 31 for "sche" matches irow 31 for
                                                    ' "B_diag", and so on up to row 70.
                                                    Select Case .Item("idbottoni")
                                                        Case "sche"
                                                            irow = 27
                                                            iprogr = 31
                                                        Case "B_diag"
                                                            irow = 31
                                                            iprogr = 35
                                                        Case "bot4"
                                                            ' The first "bot4" of this kind emits rows 35–40 and
                                                            ' sets the flag. Every later one emits only rows
                                                            ' 37–40.
                                                            If PrimaVoltaBoc = True Then
                                                                irow = 37
                                                            Else
                                                                irow = 35
                                                                PrimaVoltaBoc = True
                                                            End If
                                                            iprogr = 41
                                                        Case "B_anom"
                                                            If bottone <> "An-001" Then
                                                                irow = 44
                                                            Else
                                                                irow = 41
                                                            End If
                                                            iprogr = 47
                                                        ' Utente equals Utente_old only when the next record
                                                        ' kept both the user and the idbottoni value of the
                                                        ' previous one. In that case the band starts at row
                                                        ' 49 instead of 46.
                                                        Case "B_cont"
                                                            If Utente = Utente_old Then
                                                                irow = 49
                                                            Else
                                                                irow = 46
                                                            End If
                                                            iprogr = 58
                                                        Case "B_inma"
                                                            If Utente = Utente_old Then
                                                                irow = 60
                                                            Else
                                                                irow = 57
                                                            End If
                                                            iprogr = 66
                                                        Case "B_note"
                                                            irow = 66
                                                            iprogr = 71
                                                    End Select
                                                End If
                                            ' The "av" layout uses a shorter template. "com1"
                                            ' emits rows 5–6, "comp" rows 7–8, other "com" values
                                            ' row 6, "bot4" rows 2–4, "sche1" rows 9–10, and other
                                            ' non-bot/com values row 10.
                                            Case "av"
                                                If .Item("nbottone").ToString <> Nothing Then
                                                    bottone = MyRight(.Item("nbottone"), InStrRev(.Item("nbottone"), "/") - 1)
                                                    If bottone Is Nothing Then bottone = ""
                                                End If
                                                If .Item("idfabbricato").ToString <> Nothing Then
                                                    If .Item("idbottoni").ToString = "com1" Then
                                                        irow = 5
                                                        iprogr = 7
                                                    ElseIf .Item("idbottoni").ToString <> "bot4" Then
                                                        Select Case .Item("idbottoni")
                                                            Case "comp"
                                                                irow = 7
                                                                iprogr = 9
                                                            Case Else
                                                                If MyLeft(.Item("idbottoni"), 3) = "com" Then
                                                                    irow = 6
                                                                    iprogr = 7
                                                                End If
                                                        End Select
                                                    Else
                                                        ' "bot4" leaves irow at 2 and sets iprogr 5, so it
                                                        ' emits rows 2–4. It starts with "bot", so the
                                                        ' prefix test below does not override it.
                                                        iprogr = 5
                                                    End If
                                                    ' This runs after the block above and can override
                                                    ' it, so "sche1" always wins over the earlier
                                                    ' assignments.
                                                    If .Item("idbottoni").ToString = "sche1" Then
                                                        irow = 9
                                                        iprogr = 11
                                                        Exit Select
                                                    ElseIf MyLeft(.Item("idbottoni"), 3) <> "bot" And MyLeft(.Item("idbottoni"), 3) <> "com" Then
                                                        irow = 10
                                                        iprogr = 11
                                                        Exit Select
                                                    End If
                                                Else
                                                    ' Without a building id, the "av" bands are "sche"
                                                    ' rows 11–15, "B_anom" rows 16–20 or 18–20, "B_cont"
                                                    ' rows 21–31 or 23–31, and "B_inma" rows 32–39 or
                                                    ' 34–39.
                                                    Select Case .Item("idbottoni")
                                                        Case "sche"
                                                            irow = 11
                                                            iprogr = 16
                                                        Case "B_anom"
                                                            If bottone <> "An-001" Then
                                                                irow = 18
                                                            Else
                                                                irow = 16
                                                            End If
                                                            iprogr = 21
                                                        Case "B_cont"
                                                            If Utente = Utente_old Then
                                                                irow = 23
                                                            Else
                                                                irow = 21
                                                            End If
                                                            iprogr = 32
                                                        Case "B_inma"
                                                            If Utente = Utente_old Then
                                                                irow = 34
                                                            Else
                                                                irow = 32
                                                            End If
                                                            iprogr = 40
                                                    End Select
                                                End If
                                            ' "ar" uses exactly the same row numbers and tests as
                                            ' "av".
                                            Case "ar"
                                                If .Item("nbottone").ToString <> Nothing Then
                                                    bottone = MyRight(.Item("nbottone"), InStrRev(.Item("nbottone"), "/") - 1)
                                                    If bottone Is Nothing Then bottone = ""
                                                End If
                                                If .Item("idfabbricato").ToString <> Nothing Then
                                                    If .Item("idbottoni").ToString = "com1" Then
                                                        irow = 5
                                                        iprogr = 7
                                                    ElseIf .Item("idbottoni").ToString <> "bot4" Then
                                                        Select Case .Item("idbottoni")
                                                            Case "comp"
                                                                irow = 7
                                                                iprogr = 9
                                                            Case Else
                                                                If MyLeft(.Item("idbottoni"), 3) = "com" Then
                                                                    irow = 6
                                                                    iprogr = 7
                                                                End If
                                                        End Select
                                                    Else
                                                        iprogr = 5
                                                    End If
                                                    If .Item("idbottoni").ToString = "sche1" Then
                                                        irow = 9
                                                        iprogr = 11
                                                        Exit Select
                                                    ElseIf MyLeft(.Item("idbottoni"), 3) <> "bot" And MyLeft(.Item("idbottoni"), 3) <> "com" Then
                                                        irow = 10
                                                        iprogr = 11
                                                        Exit Select
                                                    End If
                                                Else
                                                    Select Case .Item("idbottoni")
                                                        Case "sche"
                                                            irow = 11
                                                            iprogr = 16
                                                        Case "B_anom"
                                                            If bottone <> "An-001" Then
                                                                irow = 18
                                                            Else
                                                                irow = 16
                                                            End If
                                                            iprogr = 21
                                                        Case "B_cont"
                                                            If Utente = Utente_old Then
                                                                irow = 23
                                                            Else
                                                                irow = 21
                                                            End If
                                                            iprogr = 32
                                                        Case "B_inma"
                                                            If Utente = Utente_old Then
                                                                irow = 34
                                                            Else
                                                                irow = 32
                                                            End If
                                                            iprogr = 40
                                                    End Select
                                                End If
                                            ' "fv" has the same row numbers as "av" but no Exit
                                            ' Select. That does not change the result, because
                                            ' nothing follows the tests in this case.
                                            Case "fv"
                                                If .Item("nbottone").ToString <> Nothing Then
                                                    bottone = MyRight(.Item("nbottone"), InStrRev(.Item("nbottone"), "/") - 1)
                                                    If bottone Is Nothing Then bottone = ""
                                                End If
                                                If .Item("idfabbricato").ToString <> Nothing Then
                                                    If .Item("idbottoni").ToString = "com1" Then
                                                        irow = 5
                                                        iprogr = 7
                                                    ElseIf .Item("idbottoni").ToString <> "bot4" Then
                                                        Select Case .Item("idbottoni")
                                                            Case "comp"
                                                                irow = 7
                                                                iprogr = 9
                                                            Case Else
                                                                If MyLeft(.Item("idbottoni"), 3) = "com" Then
                                                                    irow = 6
                                                                    iprogr = 7
                                                                End If
                                                        End Select
                                                    Else
                                                        iprogr = 5
                                                    End If
                                                    If .Item("idbottoni").ToString = "sche1" Then
                                                        irow = 9
                                                        iprogr = 11
                                                    ElseIf MyLeft(.Item("idbottoni"), 3) <> "bot" And MyLeft(.Item("idbottoni"), 3) <> "com" Then
                                                        irow = 10
                                                        iprogr = 11
                                                    End If
                                                Else
                                                    Select Case .Item("idbottoni")
                                                        Case "sche"
                                                            irow = 11
                                                            iprogr = 16
                                                        Case "B_anom"
                                                            If bottone <> "An-001" Then
                                                                irow = 18
                                                            Else
                                                                irow = 16
                                                            End If
                                                            iprogr = 21
                                                        Case "B_cont"
                                                            If Utente = Utente_old Then
                                                                irow = 23
                                                            Else
                                                                irow = 21
                                                            End If
                                                            iprogr = 32
                                                        Case "B_inma"
                                                            If Utente = Utente_old Then
                                                                irow = 34
                                                            Else
                                                                irow = 32
                                                            End If
                                                            iprogr = 40
                                                    End Select
                                                End If
                                        End Select
                                    ' Each soggetto owns a fixed three-row band, for example
                                    ' "resu" emits rows 5–7 and "impe" rows 29–31. An unknown
                                    ' soggetto keeps irow 2 and the previous iprogr.
                                    Case "STAMPA_SOG"
                                        Select Case .Item("soggetto")
                                            Case "comm"
                                                irow = 2
                                                iprogr = 5
                                            Case "resu"
                                                irow = 5
                                                iprogr = 8
                                            Case "cosp"
                                                irow = 8
                                                iprogr = 11
                                            Case "cose"
                                                irow = 11
                                                iprogr = 14
                                            Case "prog"
                                                irow = 14
                                                iprogr = 17
                                            Case "dire"
                                                irow = 17
                                                iprogr = 20
                                            Case "coll"
                                                irow = 20
                                                iprogr = 23
                                            Case "reda"
                                                irow = 23
                                                iprogr = 26
                                            Case "stap"
                                                irow = 26
                                                iprogr = 29
                                            Case "impe"
                                                irow = 29
                                                iprogr = 32
                                        End Select
                                    Case "STAMPA_GEN"
                                        ' ndom = 1 marks the first entry of a page and starts at
                                        ' the page's first row. Later entries emit only their
                                        ' trailing rows.
                                        Select Case .Item("IDPagina")
                                            Case "P_loca"
                                                If .Item("ndom") = 1 Then
                                                    irow = 2
                                                Else
                                                    irow = 4
                                                End If
                                                iprogr = 5
                                            Case "P_cons"
                                                If .Item("ndom") = 1 Then
                                                    irow = 6
                                                Else
                                                    irow = 8
                                                End If
                                                iprogr = 9
                                            Case "P_terr"
                                                ' Example: a "P_terr" record with ndom 2 whose
                                                ' idunita differs from the previous record's emits
                                                ' rows 18–19. With the same idunita it emits only
                                                ' row 19. With ndom 1 it emits rows 9–19.
                                                If .Item("ndom") = 1 Then
                                                    irow = 9
                                                ElseIf IDunita_old <> IDFabb_old Then
                                                    irow = 18
                                                Else
                                                    irow = 19
                                                End If
                                                iprogr = 20
                                            Case "P_immo"
                                                If .Item("ndom") = 1 Then
                                                    irow = 20
                                                ElseIf IDunita_old <> IDFabb_old Then
                                                    irow = 29
                                                Else
                                                    irow = 30
                                                End If
                                                iprogr = 31
                                            Case "P_dage"
                                                If .Item("ndom") = 1 Then
                                                    irow = 31
                                                ElseIf IDunita_old <> IDFabb_old Then
                                                    irow = 33
                                                Else
                                                    irow = 34
                                                End If
                                                iprogr = 35
                                            Case "P_uimm"
                                                If .Item("ndom") = 1 Then
                                                    irow = 35
                                                ElseIf IDunita_old <> IDFabb_old Then
                                                    irow = 37
                                                Else
                                                    irow = 38
                                                End If
                                                iprogr = 39
                                            Case "P_pert"
                                                If .Item("ndom") = 1 Then
                                                    irow = 39
                                                ElseIf IDunita_old <> IDFabb_old Then
                                                    irow = 40
                                                Else
                                                    irow = 41
                                                End If
                                                iprogr = 42
                                        End Select
                                    Case "STAMPA_ELENCO"
                                        ' The deeper the change in the
                                        ' building/subsystem/component hierarchy, the earlier the
                                        ' band starts, so more heading rows are repeated. Ordine 1
                                        ' always emits the whole block for that Tipo.
                                        Select Case .Item("Tipo")
                                            Case "opera"
                                                If .Item("Ordine") = 1 Then
                                                    irow = 2
                                                Else
                                                    irow = 4
                                                End If
                                                iprogr = 5
                                            Case "sub"
                                                If .Item("Ordine") = 1 Then
                                                    irow = 5
                                                ElseIf IDFabb_P <> CodiceEdificio Then
                                                    irow = 6
                                                Else
                                                    irow = 7
                                                End If
                                                iprogr = 8
                                            Case "comp"
                                                ' Example: a "comp" record with Ordine 2, the same
                                                ' building as the previous record and a new CSub
                                                ' emits rows 10–11. A new building gives rows 9–11,
                                                ' and nothing changed gives row 11 only.
                                                If .Item("Ordine") = 1 Then
                                                    irow = 8
                                                ElseIf IDFabb_P <> CodiceEdificio Then
                                                    irow = 9
                                                ElseIf CSub_P <> CodiceSub Then
                                                    irow = 10
                                                Else
                                                    irow = 11
                                                End If
                                                iprogr = 12
                                            Case "sche"
                                                If .Item("Ordine") = 1 Then
                                                    irow = 12
                                                ElseIf IDFabb_P <> CodiceEdificio Then
                                                    irow = 13
                                                ElseIf CSub_P <> CodiceSub Then
                                                    irow = 14
                                                ElseIf CComp_P <> CComp Then
                                                    irow = 15
                                                Else
                                                    irow = 16
                                                End If
                                                iprogr = 17
                                        End Select
                                    ' Tables without their own case emit rows 2 to TagN1 − 1 for
                                    ' every record, so each record repeats the whole body of the
                                    ' template.
                                    Case Else
                                        iprogr = TagN1
                                End Select

                                ' Each template row in the band is selected, its tag count is
                                ' read, and ColonneRiga fills it from rowi. Both branches make the
                                ' same ColonneRiga call; the first selects the row a second time
                                ' before the call.
                                For liNewCol = irow To iprogr - 1

                                    OggettoRTFTag.TipoRigaTabellaCorrente(liNewCol)

                                    ' The value returned for the selected row is passed to
                                    ' ColonneRiga as its first argument, together with the current
                                    ' record.
                                    iRigaTag = OggettoRTFTag.NumeroTagsCancCancRigaCorrenteTabella()
                                    If iRigaTag > 0 And liNewCol > 3 And liNewCol < iprogr Then
                                        OggettoRTFTag.TipoRigaTabellaCorrente(liNewCol)
                                        Call ColonneRiga(iRigaTag, rowi, liNumCel, TipoTab, Tabella, sCaratt, sLista)

                                    Else
                                        Call ColonneRiga(iRigaTag, rowi, liNumCel, TipoTab, Tabella, sCaratt, sLista)
                                    End If
                                Next
                                ' After the band is emitted, the current record's keys are stored
                                ' as the "previous" values for the next pass. Empty building,
                                ' subsystem or component values leave the earlier value in place.
                                Select Case Tabella
                                    Case "STAMPA_TEMP"
                                        Select Case fl_stampa
                                            Case "mu"
                                                Utente = .Item("utente").ToString
                                            Case "mm"
                                                Utente = .Item("utente").ToString
                                                ' Mod_C keeps this record's idbottoni so the code
                                                ' after MoveNext can see whether the next record
                                                ' belongs to another button group. "mu" does not set
                                                ' it.
                                                Mod_C = .Item("idbottoni").ToString
                                            Case "av"
                                                Utente = .Item("utente").ToString
                                                Mod_C = .Item("idbottoni").ToString
                                            Case "ar"
                                                Utente = .Item("utente").ToString
                                                Mod_C = .Item("idbottoni").ToString
                                            Case "fv"
                                                Utente = .Item("utente").ToString
                                                Mod_C = .Item("idbottoni").ToString
                                        End Select
                                        If .Item("idfabbricato").ToString <> Nothing Then
                                            Idfabbricato = .Item("idfabbricato")
                                        End If
                                        If .Item("nsubsistema").ToString <> Nothing Then
                                            IDsubsistema = .Item("nsubsistema")
                                        End If
                                        If .Item("ncompo").ToString <> Nothing Then
                                            Idcompo = .Item("ncompo")
                                        End If
                                    Case "STAMPA_GEN"
                                        ' This record's idunita becomes the "previous unit" that
                                        ' the next STAMPA_GEN record compares against.
                                        IDFabb_old = .Item("idunita").ToString
                                    Case "STAMPA_ELENCO"
                                        IDFabb_P = .Item("IDFabbricato").ToString
                                        If .Item("CSub").ToString <> Nothing Then
                                            CSub_P = .Item("CSub")
                                        End If
                                        If .Item("CComp").ToString <> Nothing Then
                                            CComp_P = .Item("CComp")
                                        End If
                                End Select
                            End With
                            ' On the last record, BindingSource.MoveNext leaves Position on the
                            ' last row, so r1 below is the same row that was just emitted.
                            bbm.MoveNext()

                            ' r1 is the upcoming record, read ahead so its keys can be stored in
                            ' the *_old variables before its own pass.
                            Dim r1 As DataRow = objDataTable.Rows(bbm.Position)

                            If bbm.Position <= bbm.Count Then
                                Select Case Tabella
                                    Case "STAMPA_TEMP"
                                        ' A change of idbottoni between this record and the next
                                        ' sets Utente to Nothing. The next record's B_cont or
                                        ' B_inma test then fails, unless its user is empty, so it
                                        ' starts at the longer band.
                                        If fl_stampa = "mm" Or fl_stampa = "fv" Or fl_stampa = "av" Or fl_stampa = "ar" Then
                                            If Mod_C <> r1.Item("idbottoni").ToString Then
                                                Utente = Nothing
                                            End If
                                            Utente_old = r1.Item("utente").ToString
                                        End If

                                        ' IDFabbricato_old and NSubsistema_Old take the upcoming
                                        ' record's values only when they are non-empty. The
                                        ' building and subsystem tests on the next pass therefore
                                        ' compare against the last non-empty values.
                                        If r1.Item("idfabbricato").ToString <> Nothing Then
                                            IDFabbricato_old = r1.Item("IDFabbricato")
                                        End If
                                        If r1.Item("nsubsistema").ToString <> Nothing Then
                                            NSubsistema_Old = r1.Item("nsubsistema")
                                        End If
                                        If r1.Item("ncompo").ToString <> Nothing Then
                                            Idcompo = r1.Item("ncompo")
                                        End If

                                    Case "STAMPA_GEN"
                                        ' IDunita_old receives the upcoming record's idunita,
                                        ' which the next pass compares with IDFabb_old.
                                        IDunita_old = r1.Item("idunita")
                                    Case "STAMPA_ELENCO"
                                        ' The upcoming record's building is always taken, even
                                        ' when empty. CSub and CComp are taken only when
                                        ' non-empty, so an empty subsystem or component keeps the
                                        ' earlier value.
                                        CodiceEdificio = r1.Item("IDFabbricato").ToString
                                        If r1.Item("CSub").ToString <> Nothing Then
                                            CodiceSub = r1.Item("CSub")
                                        End If
                                        If r1.Item("CComp").ToString <> Nothing Then
                                            CComp = r1.Item("CComp")
                                        End If
                                End Select
                            End If
                        Next

                        ' After all data bands, row TagN1 is selected and saved, then the whole
                        ' table is saved. This happens only when at least one record was read.
                        OggettoRTFTag.TipoRigaTabellaCorrente(TagN1)
                        OggettoRTFTag.SalvaRigaTabellaCorrente()

                        OggettoRTFTag.SalvaTabellaCorrente()

                    Else
                        ' With no records, the table is opened again by its tag and
                        ' EliminaChiudiTabella is called on it, so no row-1 or TagN1 processing
                        ' remains for an empty result.
                        TagN1 = OggettoRTFTag.ApriTabellaTag(TagTabella)
                        OggettoRTFTag.EliminaChiudiTabella()
                    End If

                    ' These objects are disposed only on the normal "D" path. An exception before
                    ' this point goes straight to the handler.
                    bbm.Dispose()
                    lc.Dispose()
                    objDataTable.Dispose()
                    cb.Dispose()

                Case "F"
                    ' Fixed tables take no data from the database. The table is opened and
                    ' NumeroTagsTabellaFissa is read, and nothing else happens for "F".
                    OggettoRTFTag.ApriTabellaFissa(TagTabella)
                    Dim N1 As Long = OggettoRTFTag.NumeroTagsTabellaFissa()

            End Select

            Exit Sub

        Catch ex As Exception
            ' Only the exception message is shown and the method returns. Any RTF table left open
            ' at that point stays as it is.
            MsgBox(ex.Message)
        End Try
    End Sub
End Class
