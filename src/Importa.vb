' Imports a project from another OleDb database into a new project file copied from
' template\default.set. ImportaAltroProgetto opens Mconn on the source, copies the template next
' to it and opens the shared pconn on the copy. It then runs a nested import: each TblCorpiOpera
' row becomes a Subsistemi row, and each TblUnitaTecnologiche row becomes a Componenti row with
' its requirements in Des_componenti. Each TblElementiManutenibili row becomes a Schede row with
' its anomaly, control and intervention rows in Tab_Bottoni. Source tables are read through
' readers on Mconn and target rows are written through adapters on pconn, with each new key
' recovered by refilling the table and taking the column maximum. Lookup tables are matched by
' description and extended when a value is missing, and control links are rebuilt by matching
' KeyCtrl values written earlier.
Imports System.Data.OleDb
Module Importa
    ''' <summary>
    ''' Connection to the source project being imported; pconn, used alongside it, points at the new
    ''' project file that receives every write.
    ''' </summary>
    Dim Mconn As OleDbConnection
    Sub ImportaAltroProgetto()

        ' Opened before NomeDataBase is reassigned below, so Mconn stays on the source file for
        ' the whole import.
        Mconn = New OleDbConnection(ConnIndice & NomeDataBase)
        Mconn.Open()

        Dim NewTemplate As String
        Dim NewProj As String
        NewTemplate = AppPath & "template\default.set"
        ' The length handed to MyLeft is the name's length minus three, the size of a three-letter
        ' extension, and mnp is appended to the result.
        NewProj = MyLeft(NomeDataBase, Len(NomeDataBase) - 3) & "mnp"

        If NomeDataBase <> Nothing Then
            ' The template is copied to the derived path, and from here on NomeDataBase names the
            ' new project rather than the source.
            FileCopy(NewTemplate, NewProj)
            NomeDataBase = NewProj
        End If

        ' pconn is opened only after the copy exists, and every target table read and write below
        ' goes through it.
        pconn = New OleDbConnection(ConnIndice & NomeDataBase)
        pconn.Open()

        'pulizia
        PulisciTabelle()
        'aggiungo le varie sezioni
        CopiaTabelle()
        ' Both connections are closed only after the whole nested import has returned, since every
        ' reader and adapter below needs them open.
        Mconn.Close()
        pconn.Close()
    End Sub

    ''' <summary>
    ''' Creates the single Fabbricati row that all imported data hangs from and starts the import
    ''' under its key. When a row with IDFabbricato 1 already exists, nothing is added and nothing
    ''' is imported.
    ''' </summary>
    Private Sub CopiaTabelle()
        Dim strsql As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim ptable As New DataTable
        Dim pbsource As New BindingSource

        'effettuo stesse operazioni sulle categorie
        strsql = "select * from Fabbricati"
        pdataadapter = New OleDbDataAdapter(strsql, pconn)
        pComBuild = New OleDbCommandBuilder(pdataadapter)
        pdataadapter.Fill(ptable)
        pbsource.DataSource = ptable
        Try
            Dim IDFabb As Integer = 1
            ' The filter compares against a quoted 1, which the DataView converts to the column's
            ' type, so only the row with key 1 counts.
            pbsource.Filter = "IDFabbricato = '" & IDFabb & "'"
            'siccome è la procedura di importazione progetto, non deve avvenire l'inserimento del valore se è già stato importato in precedenza.
            If pbsource.Count = 0 Then
                'nome fabbricato
                With ptable
                    Dim MyRow As DataRow = .Rows.Add()
                    MyRow.Item("IDOpera") = "- Nuovo Progetto -"
                End With
                ' Update inserts the new row through the command builder. The refill that follows
                ' brings the key assigned by the database into the table, so MAX(IDFabbricato) can
                ' find it.
                pdataadapter.Update(ptable)
                pdataadapter.Fill(ptable)
                'qui effettuo l'importazione dei Subsistemi
                ImportaProgetto(CInt(ptable.Compute("MAX(IDFabbricato)", "")))
            End If
        Catch ex As Exception
            ' A failure in the insert or anywhere in the nested import ends here with a message,
            ' and the import is not retried.
            MsgBox("AddOpera " & ex.Message)
        Finally
            pdataadapter.Dispose()
            ptable.Dispose()
            pComBuild.Dispose()
            pbsource.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Turns each source TblCorpiOpera row into a Subsistemi row under building key IDFabb. It
    ''' imports that subsystem's components before moving to the next source row.
    ''' </summary>
    Private Sub ImportaProgetto(ByVal IDFabb As Object)
        Dim strsql As String
        Dim CaricoSubsistema As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim precordSet As OleDbCommand
        Dim precord As OleDbDataReader
        Dim prow As DataRow

        'effettuo stesse operazioni sulle categorie
        strsql = "select * from TblCorpiOpera"
        precordSet = New OleDbCommand(strsql, Mconn)
        precord = precordSet.ExecuteReader
        'effettuo un ciclo sui corpi opera (qui Subsistema)
        If precord.HasRows = False Then Exit Sub
        ' The reader on Mconn stays open across the whole loop, so the component, requirement and
        ' card imports below run while it is positioned on the current row.
        While precord.Read
            'alla fine li carico
            CaricoSubsistema = "select * from Subsistemi"
            ' Subsistemi is reloaded in full for every source row, so each pass starts from a
            ' fresh table that includes the rows added on earlier passes.
            pdataadapter = New OleDbDataAdapter(CaricoSubsistema, pconn)
            pComBuild = New OleDbCommandBuilder(pdataadapter)
            Dim ptable As New DataTable
            Dim pbsource As New BindingSource
            pdataadapter.Fill(ptable)
            pbsource.DataSource = ptable
            Try
                ' The € character is removed from title and description before they are stored.
                Dim Nomesubsistema As String = Replace(precord.Item("Titolo"), "€", "")
                Dim Descrizione As String = Replace(precord.Item("Descrizione"), "€", "")
                Dim rtf As New RichTextBox
                ' The description is treated as RTF, and reading Text back stores plain text. Text
                ' that is not valid RTF makes this setter throw, so the catch below reports it and
                ' no Subsistemi row is added for that source row.
                rtf.Rtf = Descrizione

                prow = ptable.Rows.Add()
                prow.Item("IDFabbricato") = IDFabb
                prow.Item("nomesubsistema") = Nomesubsistema
                prow.Item("descrizione") = rtf.Text
                prow.Item("Vuoto") = 0
                pdataadapter.Update(ptable)
                ' The refill lets MAX(IDSubsistema) see the key just assigned, provided new keys
                ' are higher than existing ones.
                pdataadapter.Fill(ptable)
                Dim IDSubsistema As Object = ptable.Compute("MAX(IDSubsistema)", "")
                ' Each row loaded with the new key gets IDInserimento set to that same key, and
                ' the Update after the loop writes the change back.
                Dim matches() As DataRow = ptable.Select("IDSubsistema = '" & IDSubsistema & "'")
                For i As Integer = 0 To matches.Length - 1
                    matches(i).Item("IDInserimento") = IDSubsistema
                Next
                ' Components are imported only after this second write, so they reference a
                ' subsystem row that is already complete in the target.
                pdataadapter.Update(ptable)
                'qui carico i componenti
                ImportaComponenti(precord.Item("IdCorpoOpera"), IDFabb, IDSubsistema)
            Catch ex As Exception
                ' A failure affects only the current source row, and the loop goes on with the
                ' next TblCorpiOpera row.
                MsgBox("AddSubsistema " & ex.Message)
            Finally
                pdataadapter.Dispose()
                pComBuild.Dispose()
                ptable.Dispose()
                pbsource.Dispose()
            End Try
        End While
        precord.Close()
        precord = Nothing
    End Sub

    ''' <summary>
    ''' Imports the TblUnitaTecnologiche rows of source corpo IdCO as Componenti rows tied to
    ''' building IDFab_C and subsystem IDSub. It uses the same insert, refill and maximum-key steps
    ''' as ImportaProgetto.
    ''' </summary>
    Private Sub ImportaComponenti(ByVal IdCO As Object, ByVal IDFab_C As Object, ByVal IDSub As Object)
        Dim strsql As String
        Dim CaricoComponente As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim precordSet As OleDbCommand
        Dim precord As OleDbDataReader
        Dim prow As DataRow

        'effettuo stesse operazioni sulle categorie
        strsql = "select * from TblUnitaTecnologiche where IdCorpoOpera = " & IdCO
        precordSet = New OleDbCommand(strsql, Mconn)
        precord = precordSet.ExecuteReader
        'effettuo un ciclo sui corpi opera (qui Subsistema)
        If precord.HasRows = False Then Exit Sub
        While precord.Read
            'alla fine li carico
            CaricoComponente = "select * from Componenti"
            pdataadapter = New OleDbDataAdapter(CaricoComponente, pconn)
            pComBuild = New OleDbCommandBuilder(pdataadapter)
            Dim ptable As New DataTable
            Dim pbsource As New BindingSource
            pdataadapter.Fill(ptable)
            pbsource.DataSource = ptable
            Try
                Dim NomeComponente As String = Replace(precord.Item("Titolo"), "€", "")
                Dim Descrizione As String = Replace(precord.Item("Descrizione"), "€", "")
                Dim rtf As New RichTextBox
                ' Same RTF-to-plain-text conversion as for subsystems; invalid RTF skips this
                ' component and everything beneath it.
                rtf.Rtf = Descrizione

                prow = ptable.Rows.Add()
                prow.Item("IDFabbricato") = IDFab_C
                prow.Item("IDSubsistema") = IDSub
                prow.Item("nomecomponente") = NomeComponente
                prow.Item("IDModello") = 8 '  tipologia unità tecnologica
                prow.Item("descrizione") = rtf.Text
                pdataadapter.Update(ptable)
                pdataadapter.Fill(ptable)
                ' The maximum over the whole refilled Componenti table is taken as the key of the
                ' component just inserted.
                Dim IDCompo As Object = ptable.Compute("MAX(IDComponente)", "")
                Dim matches() As DataRow = ptable.Select("IDComponente = '" & IDCompo & "'")
                For i As Integer = 0 To matches.Length - 1
                    matches(i).Item("IDInserimento") = IDCompo
                Next
                ' Requirements are imported before cards because the control links built inside
                ' ImportaSchede find Des_Componenti rows by the KeyCtrl that ImportaRequisiti
                ' writes. Reversing the two calls would leave those links unmatched.
                pdataadapter.Update(ptable)
                'qui carico i requisiti
                ImportaRequisiti(precord.Item("IdUnitaTecnologica"), IDFab_C, IDCompo)
                'qui carico le schede
                ImportaSchede(precord.Item("IdUnitaTecnologica"), IDFab_C, IDCompo)


            Catch ex As Exception
                ' Errors thrown out of ImportaRequisiti, which has no handler of its own, also
                ' land here and end the work on this component, including its cards.
                MsgBox("AddComponente " & ex.Message)
            Finally
                pdataadapter.Dispose()
                pComBuild.Dispose()
                ptable.Dispose()
                pbsource.Dispose()
            End Try
        End While
        precord.Close()
        precord = Nothing

    End Sub

    ''' <summary>
    ''' Imports the maintainable elements of source unit IdUT as Schede rows of component IDCompo,
    ''' then their anomalies, controls and interventions.
    ''' </summary>
    Private Sub ImportaSchede(ByVal IdUT As Object, ByVal IDFabb_S As Object, ByVal IDCompo As Object)
        Dim strsql As Object
        Dim CaricoSchede As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim precordSet As OleDbCommand
        Dim precord As OleDbDataReader
        Dim prow As DataRow

        'effettuo stesse operazioni sulle categorie
        strsql = "select * from TblElementiManutenibili where IdUnitaTecnologica = " & IdUT
        precordSet = New OleDbCommand(strsql, Mconn)
        precord = precordSet.ExecuteReader
        'effettuo un ciclo sui corpi opera (qui Subsistema)
        If precord.HasRows = False Then Exit Sub
        While precord.Read
            'alla fine li carico
            CaricoSchede = "select * from Schede where IDComponente = " & IDCompo
            ' Only this component's cards are loaded, so MAX(IDSchede) below is taken among them.
            ' The new card has the largest key as long as keys increase.
            pdataadapter = New OleDbDataAdapter(CaricoSchede, pconn)
            pComBuild = New OleDbCommandBuilder(pdataadapter)
            Dim ptable As New DataTable
            Dim pbsource As New BindingSource
            pdataadapter.Fill(ptable)
            pbsource.DataSource = ptable
            Try
                Dim NomeScheda As String = Replace(precord.Item("Titolo"), "€", "")
                Dim Descrizione As String = Replace(precord.Item("Descrizione"), "€", "")
                ' ModalitaUso is only stripped of €, not converted from RTF, so it is stored as
                ' read.
                Dim UsoCorr As String = Replace(precord.Item("ModalitaUso"), "€", "")
                Dim rtf As New RichTextBox
                rtf.Rtf = Descrizione

                prow = ptable.Rows.Add()
                prow.Item("IDFabbricato") = IDFabb_S
                prow.Item("IDComponente") = IDCompo
                prow.Item("nomeschede") = NomeScheda
                prow.Item("descrizione") = rtf.Text
                prow.Item("usocorretto") = UsoCorr
                pdataadapter.Update(ptable)
                pdataadapter.Fill(ptable)
                Dim IDSchede As Object = ptable.Compute("MAX(IDSchede)", "")
                Dim matches() As DataRow = ptable.Select("IDSchede = '" & IDSchede & "'")
                For i As Integer = 0 To matches.Length - 1
                    matches(i).Item("IDInserimento") = IDSchede
                Next
                ' Anomalies must be imported before controls. ImportaControlli links each control
                ' to anomalies by finding Tab_Bottoni rows whose KeyCtrl holds the source
                ' IdAnomalia, which ImportaAnomalie writes.
                pdataadapter.Update(ptable)
                'qui carico le Anomalie
                ImportaAnomalie(precord.Item("IdElementoManutenibile"), IDSchede)
                'qui carico i controlli
                ImportaControlli(precord.Item("IdElementoManutenibile"), IDSchede)
                'qui carico gli interventi
                ImportaInterventi(precord.Item("IdElementoManutenibile"), IDSchede)
            Catch ex As Exception
                ' A failure skips whatever of this card's anomalies, controls and interventions is
                ' not yet imported, and the loop moves to the next element.
                MsgBox("AddScheda " & ex.Message)
            Finally
                pdataadapter.Dispose()
                pComBuild.Dispose()
                ptable.Dispose()
                pbsource.Dispose()
            End Try
        End While
        precord.Close()
        precord = Nothing
    End Sub

    ''' <summary>
    ''' Copies the requirements of source unit ReqIdUT whose IdElementoManutenibile is 0 into
    ''' Des_componenti for component IdComp. The source IdRequisito is kept in KeyCtrl for the
    ''' control linking done later.
    ''' </summary>
    Private Sub ImportaRequisiti(ByVal ReqIdUT As Object, ByVal IDFabb_req As Object, ByVal IdComp As Object)
        Dim strsql As Object
        Dim strInsert As String
        Dim prow As DataRow
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim precordSet As OleDbCommand
        Dim precord As OleDbDataReader
        'possiedo l'IdComp nella tabella Des_componenti
        strsql = "select * from TblRequisiti where IdUnitaTecnologica = " & ReqIdUT & " And IdElementoManutenibile = 0"
        precordSet = New OleDbCommand(strsql, Mconn)
        precord = precordSet.ExecuteReader
        If precord.HasRows = False Then Exit Sub
        While precord.Read
            ' The component's Des_componenti rows are loaded on each pass to give the adapter a
            ' table with the right schema to append the new row to.
            strInsert = "select * from Des_componenti where IDComponente = '" & IdComp & "'"
            pdataadapter = New OleDbDataAdapter(strInsert, pconn)
            pComBuild = New OleDbCommandBuilder(pdataadapter)
            Dim ptable As New DataTable
            Dim pbsource As New BindingSource
            pdataadapter.Fill(ptable)
            pbsource.DataSource = ptable
            Dim NomeReq As String = Replace(precord.Item("Titolo"), "€", "")
            Dim Requisito As String = Replace(precord.Item("Requisito"), "€", "")
            prow = ptable.Rows.Add()
            prow.Item("IDComponente") = IdComp
            prow.Item("IDFabbricato") = IDFabb_req
            prow.Item("bottone") = "bot4"
            prow.Item("titolo") = NomeReq
            prow.Item("descrizione") = Requisito
            prow.Item("pm") = False
            prow.Item("mm") = True
            prow.Item("mt") = False
            prow.Item("mu") = False
            ' Performance, minimum level and standards are copied unchanged, without the €
            ' stripping applied to title and requirement text.
            prow.Item("prestazioni") = precord.Item("Prestazione")
            prow.Item("livelli_minimi") = precord.Item("LivelloPrestazione")
            prow.Item("Normativa") = precord.Item("Norme")
            ' TrovaClReq turns the source class id into the target Tab_CL_Requisiti key, adding
            ' the class there when its description is new.
            prow.Item("classe_req") = TrovaClReq(precord.Item("ClasseRequisiti"))
            ' TrovaID later searches Des_Componenti by this source IdRequisito to link controls to
            ' this requirement.
            prow.Item("KeyCtrl") = precord.Item("IdRequisito")
            pdataadapter.Update(ptable)
            pdataadapter.Fill(ptable)
            pdataadapter.Dispose()
            pComBuild.Dispose()
            ptable.Dispose()
            pbsource.Dispose()
        End While
        precord.Close()
        precord = Nothing
    End Sub

    ''' <summary>
    ''' Adds each source anomaly of element IDElMa to Tab_Bottoni as a B_anom row of card
    ''' IDAnSchede. The source IdAnomalia is kept in KeyCtrl so controls can be linked to it later.
    ''' </summary>
    Private Sub ImportaAnomalie(ByVal IDElMa As Object, ByVal IDAnSchede As Object)
        Dim strForAnoma As Object
        Dim cmdAnomalie As OleDbCommand
        Dim rdrAnomalie As OleDbDataReader
        'Carico Anomalie
        strForAnoma = "select * from TblAnomalie where IdElementoManutenibile = " & IDElMa
        cmdAnomalie = New OleDbCommand(strForAnoma, Mconn)
        rdrAnomalie = cmdAnomalie.ExecuteReader

        Dim strForBottoni As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim ptable As New DataTable
        Dim pbsource As New BindingSource
        'effettuo stesse operazioni sulle categorie
        strForBottoni = "select * from Tab_Bottoni where IDSchede = " & IDAnSchede
        pdataadapter = New OleDbDataAdapter(strForBottoni, pconn)
        pComBuild = New OleDbCommandBuilder(pdataadapter)
        pdataadapter.Fill(ptable)
        pbsource.DataSource = ptable

        With rdrAnomalie
            ' With no anomalies, the reader and adapter objects are released before leaving and
            ' nothing is written for this card.
            If .HasRows = False Then
                .Close()
                pdataadapter.Dispose()
                pComBuild.Dispose()
                ptable.Dispose()
                pbsource.Dispose()
                Exit Sub
            End If
            While .Read
                Dim Nomeanom As String = Replace(!Titolo, "€", "")
                ' Anomaly text is stored without RTF conversion, unlike subsystem, component and
                ' card descriptions.
                Dim DesAnomalie As String = Replace(!Descrizione, "€", "")
                Dim PrRow As DataRow
                PrRow = ptable.Rows.Add
                PrRow("IDSchede") = IDAnSchede
                PrRow("IDBottoni") = "B_anom"
                PrRow("Titolo") = Nomeanom
                PrRow("Descrizione") = DesAnomalie
                PrRow("KeyCtrl") = !IdAnomalia
                ' Each row is written as soon as it is built. Update sends only rows in the Added
                ' state, so rows from earlier passes and from the refill are not inserted again.
                pdataadapter.Update(ptable)
                pdataadapter.Fill(ptable)

            End While
            .Close()
        End With
        pdataadapter.Dispose()
        pComBuild.Dispose()
        ptable.Dispose()
        pbsource.Dispose()
    End Sub

    ''' <summary>
    ''' Adds each source control of element IDElMa to card IDConSchede as a B_cont row of
    ''' Tab_Bottoni, translating firm, procedure and cadence codes to target values. It then
    ''' rebuilds the control's links to requirements and anomalies.
    ''' </summary>
    Private Sub ImportaControlli(ByVal IDElMa As Object, ByVal IDConSchede As Object)


        Dim strsql As Object
        Dim cmdControlli As OleDbCommand
        Dim rdrControlli As OleDbDataReader
        'effettuo stesse operazioni sulle categorie
        strsql = "select * from TblControlli where IdElementoManutenibile = " & IDElMa
        cmdControlli = New OleDbCommand(strsql, Mconn)
        rdrControlli = cmdControlli.ExecuteReader

        Dim CaricoControlli As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim ptable As New DataTable
        Dim pbsource As New BindingSource
        'effettuo stesse operazioni sulle categorie
        CaricoControlli = "select * from Tab_Bottoni where IDSchede = " & IDConSchede
        pdataadapter = New OleDbDataAdapter(CaricoControlli, pconn)
        pComBuild = New OleDbCommandBuilder(pdataadapter)
        pdataadapter.Fill(ptable)
        pbsource.DataSource = ptable


        With rdrControlli
            If .HasRows = False Then Exit Sub
            While .Read
                ' The source IdControllo is kept before the row is built because AddANRP uses it
                ' to find this control's entries in the source link tables.
                Dim KeyControllo As Integer = !IdControllo
                Dim NomeControl As String = Replace(!Titolo, "€", "")
                Dim DesControl As String = Replace(!Descrizione, "€", "")
                ' ToString turns a null TipoDitta into an empty string, which TrovaDitta then
                ' looks up as a description.
                Dim DittaControl As String = !TipoDitta.ToString

                Dim PrRow As DataRow
                PrRow = ptable.Rows.Add
                PrRow("IDSchede") = IDConSchede
                PrRow("IDBottoni") = "B_cont"
                PrRow("Titolo") = NomeControl
                PrRow("Descrizione") = DesControl
                PrRow("Utente") = !FlagUtente
                PrRow("Ditta") = TrovaDitta(DittaControl)
                ' Firm and procedure come back as target keys, or 0 when the source lookup row is
                ' missing.
                PrRow("Procedura") = TrovaProcedura(CType(!Tipologia, Integer))
                ' Periodicita takes the numeric Cadenza, while the Cadenza column takes the unit
                ' text from TrovaCadenza. For example, Cadenza 6 with CadenzaTipo 2 gives
                ' Periodicita 6 and Cadenza Mesi.
                PrRow("Periodicita") = !Cadenza
                PrRow("Cadenza") = TrovaCadenza(!CadenzaTipo)
                pdataadapter.Update(ptable)
                pdataadapter.Fill(ptable)
                ' After the refill, the largest IDTabbot on this card is taken as the key of the
                ' control just added; the link rows point to that key.
                Dim IdTabBot As Integer = ptable.Compute("MAX(IDTabbot)", "")

                ' Both link passes read source links with the source control key and write target
                ' links with the new Tab_Bottoni key.
                AddANRP(KeyControllo, IdTabBot, "TblCtrlRequisiti", "IdRequisito", False)
                AddANRP(KeyControllo, IdTabBot, "TblCtrlAnomalie", "IdAnomalia", False)

            End While
            .Close()
        End With
        pdataadapter.Dispose()
        pComBuild.Dispose()
        ptable.Dispose()
        pbsource.Dispose()
    End Sub

    ''' <summary>
    ''' Same pattern as ImportaControlli for TblInterventi, writing B_inma rows with firm,
    ''' periodicity and cadence, but with no procedure and no links.
    ''' </summary>
    Private Sub ImportaInterventi(ByVal IDElMa As Object, ByVal IDConSchede As Object)
        Dim strsql As Object
        Dim cmdInterventi As OleDbCommand
        Dim rdrInterventi As OleDbDataReader
        'effettuo stesse operazioni sulle categorie
        strsql = "select * from TblInterventi where IdElementoManutenibile = " & IDElMa
        cmdInterventi = New OleDbCommand(strsql, Mconn)
        rdrInterventi = cmdInterventi.ExecuteReader

        Dim CaricoInterventi As String
        Dim pdataadapter As OleDbDataAdapter
        Dim pComBuild As OleDbCommandBuilder
        Dim ptable As New DataTable
        Dim pbsource As New BindingSource
        'effettuo stesse operazioni sulle categorie
        CaricoInterventi = "select * from Tab_Bottoni where IDSchede = " & IDConSchede
        pdataadapter = New OleDbDataAdapter(CaricoInterventi, pconn)
        pComBuild = New OleDbCommandBuilder(pdataadapter)
        pdataadapter.Fill(ptable)
        pbsource.DataSource = ptable

        With rdrInterventi
            If .HasRows = False Then Exit Sub
            While .Read
                Dim NameInterv As String = Replace(!Titolo, "€", "")
                Dim DesInterv As String = Replace(!Descrizione, "€", "")
                Dim DittaControl As String = !TipoDitta.ToString

                Dim PrRow As DataRow
                PrRow = ptable.Rows.Add
                PrRow("IDSchede") = IDConSchede
                PrRow("IDBottoni") = "B_inma"
                PrRow("Titolo") = NameInterv
                PrRow("Descrizione") = DesInterv
                PrRow("Utente") = !FlagUtente
                PrRow("Ditta") = TrovaDitta(DittaControl)
                PrRow("Periodicita") = !Cadenza
                PrRow("Cadenza") = TrovaCadenza(!CadenzaTipo)


                pdataadapter.Update(ptable)
                pdataadapter.Fill(ptable)
            End While
            .Close()
        End With

        pdataadapter.Dispose()
        pComBuild.Dispose()
        ptable.Dispose()
        pbsource.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the Tab_CL_Requisiti key for source class Mt_ID, matched by description. When the
    ''' target lacks that description it is inserted with a null ClEsigenza; 0 is returned when the
    ''' source has no class with that id.
    ''' </summary>
    Private Function TrovaClReq(ByVal Mt_ID As Integer) As Integer
        Dim IDComp As Integer
        Dim risultato As Integer = 0
        Dim strsql As String
        Dim cmdControlli As OleDbCommand
        Dim rdrControlli As OleDbDataReader
        strsql = "select * from TblClasseRequisiti where Id = " & Mt_ID
        cmdControlli = New OleDbCommand(strsql, Mconn)
        rdrControlli = cmdControlli.ExecuteReader
        With rdrControlli
            If .HasRows = False Then GoTo Fine
            While .Read
                ' Single quotes are doubled so the description can sit inside a SQL string
                ' literal: l'acqua becomes l''acqua.
                Dim ValoreTipo As String = Replace(!Descrizione, "'", "''")
                Dim pdataadapter As OleDbDataAdapter
                Dim pComBuild As OleDbCommandBuilder
                Dim pbsource As New BindingSource
                Dim ptable As New DataTable
                strsql = "select * from Tab_CL_Requisiti where Descrizione = '" & ValoreTipo & "'"
                pdataadapter = New OleDbDataAdapter(strsql, pconn)
                pComBuild = New OleDbCommandBuilder(pdataadapter)
                pdataadapter.Fill(ptable)
                pbsource.DataSource = ptable
                'la procedura di importazione progetti aggiunge valori, le componenti non importati verranno comunque
                'inseriti nell'elenco della libreria nel caso non esistano già

                If ptable.Rows.Count = 0 Then
                    ' A missing class is added, written and refilled so MAX(ID_Req) returns the
                    ' key the database just assigned.
                    Dim myRow As DataRow = ptable.Rows.Add()
                    myRow.Item("Descrizione") = !Descrizione
                    myRow.Item("ClEsigenza") = DBNull.Value
                    pdataadapter.Update(ptable)
                    pdataadapter.Fill(ptable)
                    IDComp = CInt(ptable.Compute("MAX(ID_Req)", ""))
                Else
                    ' When several target rows share the description, the first one loaded is
                    ' used.
                    IDComp = CInt(ptable.Rows(0).Item("ID_Req"))
                End If
                Try
                    ' The insert above has already been written, so this second Update normally
                    ' has nothing to send; a failure is only reported.
                    pbsource.EndEdit()
                    pdataadapter.Update(ptable)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                pdataadapter.Dispose()
                pComBuild.Dispose()
                pbsource.Dispose()
                ptable.Dispose()
            End While
            ' With several source rows for the id, the key found for the last row read is
            ' returned.
            risultato = IDComp
        End With
Fine:
        rdrControlli.Close()
        Return risultato
    End Function

    ''' <summary>
    ''' Returns the Tab_Ditte key for the firm type described by Mt_Ditta, copying description and
    ''' Codice from TblTipologiaDitta when the target lacks that description. Returns 0 when the
    ''' source has no match.
    ''' </summary>
    Private Function TrovaDitta(ByVal Mt_Ditta As Object) As Integer
        Dim IDComp As Integer
        Dim risultato As Integer = 0
        ' Only the text before the first CRLF is looked up. InStr returns 0 when there is none,
        ' which equals Nothing for an Integer, so single-line text is left alone; a first CRLF at
        ' position 14 gives MyLeft 13.
        If InStr(Mt_Ditta, vbCrLf) <> Nothing Then
            Mt_Ditta = MyLeft(Mt_Ditta, InStr(Mt_Ditta, vbCrLf) - 1)
        End If
        Dim strsql As String
        Dim cmdControlli As OleDbCommand
        Dim rdrControlli As OleDbDataReader
        strsql = "select * from TblTipologiaDitta where Descrizione = ?"
        cmdControlli = New OleDbCommand(strsql, Mconn)
        ' The description is passed as a positional parameter, with a null value sent as an empty
        ' string.
        cmdControlli.Parameters.AddWithValue("@Descrizione", CStr(If(Mt_Ditta, "")))
        rdrControlli = cmdControlli.ExecuteReader
        With rdrControlli
            If .HasRows = False Then GoTo Fine
            While .Read
                Dim ValoreTipo As String = Replace(!Descrizione, "'", "''")
                Dim pdataadapter As OleDbDataAdapter
                Dim pComBuild As OleDbCommandBuilder
                Dim pbsource As New BindingSource
                Dim ptable As New DataTable
                strsql = "select * from Tab_Ditte where Descrizione = '" & ValoreTipo & "'"
                pdataadapter = New OleDbDataAdapter(strsql, pconn)
                pComBuild = New OleDbCommandBuilder(pdataadapter)
                pdataadapter.Fill(ptable)
                pbsource.DataSource = ptable

                If ptable.Rows.Count = 0 Then
                    With ptable
                        Dim myRow As DataRow = .Rows.Add()
                        myRow.Item("Descrizione") = rdrControlli!Descrizione
                        myRow.Item("Codice") = rdrControlli!Codice
                        pdataadapter.Update(ptable)
                        pdataadapter.Fill(ptable)
                        IDComp = CInt(.Compute("MAX(ID)", ""))
                    End With
                Else
                    ' An existing firm is reused by taking the first matching row's ID.
                    IDComp = CInt(ptable.Rows(0).Item("ID"))
                End If
                Try
                    pbsource.EndEdit()
                    ' Errors from this second Update are ignored without a message, unlike in
                    ' TrovaClReq.
                    pdataadapter.Update(ptable)
                Catch ex As Exception

                End Try
                pdataadapter.Dispose()
                pComBuild.Dispose()
                pbsource.Dispose()
                ptable.Dispose()
            End While
            risultato = IDComp
        End With
Fine:
        rdrControlli.Close()
        Return risultato
    End Function

    ''' <summary>
    ''' Same lookup-or-insert as TrovaDitta for control types: TblTipologiaControllo row Mt_ID is
    ''' matched to Tab_Controllo by description, and Codice is copied when a new row is needed.
    ''' </summary>
    Private Function TrovaProcedura(ByVal Mt_ID As Integer) As Integer
        Dim IDComp As Integer
        Dim risultato As Integer = 0
        Dim strsql As String
        Dim cmdControlli As OleDbCommand
        Dim rdrControlli As OleDbDataReader
        strsql = "select * from TblTipologiaControllo where Id = " & Mt_ID
        cmdControlli = New OleDbCommand(strsql, Mconn)
        rdrControlli = cmdControlli.ExecuteReader
        With rdrControlli
            If .HasRows = False Then GoTo Fine
            While .Read
                Dim ValoreTipo As String = Replace(!Descrizione, "'", "''")
                Dim pdataadapter As OleDbDataAdapter
                Dim pComBuild As OleDbCommandBuilder
                Dim pbsource As New BindingSource
                Dim ptable As New DataTable
                strsql = "select * from Tab_Controllo where Descrizione = '" & ValoreTipo & "'"
                pdataadapter = New OleDbDataAdapter(strsql, pconn)
                pComBuild = New OleDbCommandBuilder(pdataadapter)
                pdataadapter.Fill(ptable)
                pbsource.DataSource = ptable
                If ptable.Rows.Count = 0 Then
                    Dim myRow As DataRow = ptable.Rows.Add()
                    myRow.Item("Descrizione") = !Descrizione
                    myRow.Item("Codice") = !Codice
                    pdataadapter.Update(ptable)
                    pdataadapter.Fill(ptable)
                    IDComp = CInt(ptable.Compute("MAX(ID)", ""))
                Else
                    IDComp = CInt(ptable.Rows(0).Item("ID"))
                End If
                Try
                    pbsource.EndEdit()
                    pdataadapter.Update(ptable)
                Catch ex As Exception

                End Try
                pdataadapter.Dispose()
                pComBuild.Dispose()
                pbsource.Dispose()
                ptable.Dispose()
            End While
            risultato = IDComp
        End With
Fine:
        rdrControlli.Close()
        Return risultato
    End Function

    ''' <summary>
    ''' Maps the source cadence code to the unit text stored in Tab_Bottoni.Cadenza, with 0 giving
    ''' Giorni through 5 giving Quando occorre. Any other code returns Nothing.
    ''' </summary>
    Private Function TrovaCadenza(ByRef n_cad As Integer) As String
        Dim risultato As String = Nothing
        Select Case n_cad
            Case 0
                risultato = "Giorni"
            Case 1
                risultato = "Settimane"
            Case 2
                risultato = "Mesi"
            Case 3
                risultato = "Anni"
            Case 4
                risultato = "A guasto"
            Case 5
                risultato = "Quando occorre"
        End Select
        Return risultato
    End Function

    ''' <summary>
    ''' Rebuilds the links of one control. It reads the source link table named by table for control
    ''' id_rp_an_a and maps each linked key through TrovaID to its target row. For each one found,
    ''' it inserts a link to Tab_Bottoni row id_rp_an_p.
    ''' </summary>
    Private Sub AddANRP(ByRef id_rp_an_a As Object, _
                    ByVal id_rp_an_p As Object, _
                    ByVal table As Object, _
                    ByVal KeyID As Object, _
                    ByVal flStampa As Object)

        Dim strsql As Object
        Dim precordSet As OleDbCommand
        Dim precord As OleDbDataReader
        Dim pFlStampa As Boolean
        Dim pIdTabBot As Integer
        'effettuo stesse operazioni sulle categorie
        strsql = "select * from " & table & " where IdControllo = " & id_rp_an_a
        precordSet = New OleDbCommand(strsql, Mconn)
        precord = precordSet.ExecuteReader
        'effettuo un ciclo sui corpi opera (qui Subsistema)
        If precord.HasRows = False Then Exit Sub
        With precord
            While .Read
                ' KeyID names the source column holding the linked key, IdRequisito or IdAnomalia,
                ' whose value was stored in KeyCtrl when that row was imported.
                Dim NewID As Integer = TrovaID(.Item(KeyID), table)
                pIdTabBot = NewID
                ' A result of 0 means no imported row carries that key, so the link is skipped.
                ' The print flag passed on is pFlStampa, which holds Boolean's default False.
                If pIdTabBot <> 0 Then InserisciANRP(id_rp_an_p, table, pIdTabBot, pFlStampa)
            End While
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' Finds the target key for a source requirement or anomaly id by searching KeyCtrl:
    ''' Des_Componenti.PrimaryKey for requirements, Tab_Bottoni.IDTabBot for anomalies.
    ''' </summary>
    Private Function TrovaID(ByRef Keyid As Object, ByVal Table As Object) As Integer
        Dim sqlTab As String = Nothing
        Dim ricavo As Integer = 0
        Dim rReader As IDataReader
        Select Case Table
            Case "TblCtrlRequisiti"
                ' The search covers the whole target table, not just the current component or
                ' card.
                sqlTab = "select * from Des_Componenti where KeyCtrl = " & Keyid
            Case "TblCtrlAnomalie"
                sqlTab = "select * from Tab_Bottoni where KeyCtrl = " & Keyid
        End Select
        Dim myCommand As OleDbCommand = New OleDbCommand(sqlTab, pconn)
        rReader = myCommand.ExecuteReader
        ' Each matching row overwrites ricavo, so with several matches the last one read is
        ' returned, and 0 when none matches.
        While rReader.Read
            Select Case Table
                Case "TblCtrlRequisiti"
                    ricavo = rReader.Item("PrimaryKey")
                Case "TblCtrlAnomalie"
                    ricavo = rReader.Item("IDTabBot")
            End Select
        End While
        rReader.Close()
        Return ricavo
    End Function

    ''' <summary>
    ''' Writes one link row, keyed by the control's IDTabbot and the linked row's key: requirement
    ''' links go to Tab_Con_RP with the print flag, anomaly links to Tab_Con_AN without it.
    ''' </summary>
    Private Sub InserisciANRP(ByRef IdRpAnPro As Object, ByVal Table As Object, ByVal KeyID As Object, ByVal MyFlSt As Object)
        Dim InsertStr As String = Nothing
        Try
            Select Case Table
                Case "TblCtrlRequisiti"
                    InsertStr = "Tab_Con_RP"
                    Dim sqlins2 As String = "INSERT INTO " & InsertStr & _
                                            " ([idtabbot],[KeyID],[fl_stampa]) VALUES (?,?,?)"
                    Dim MyCommand1 As OleDbCommand = New OleDbCommand(sqlins2, pconn)
                    ' OleDb matches these parameters by position, so the AddWithValue order must
                    ' follow the column list; the names are only labels.
                    MyCommand1.Parameters.AddWithValue("@idtabbot", IdRpAnPro)
                    MyCommand1.Parameters.AddWithValue("@KeyID", KeyID)
                    MyCommand1.Parameters.AddWithValue("@fl_stampa", MyFlSt)
                    MyCommand1.ExecuteNonQuery()
                Case "TblCtrlAnomalie"
                    InsertStr = "Tab_Con_AN"
                    Dim sqlinsAN As String = "INSERT INTO " & InsertStr & _
                                            " ([idtabbot],[KeyID]) VALUES (?,?)"
                    Dim MyCommand1 As OleDbCommand = New OleDbCommand(sqlinsAN, pconn)
                    MyCommand1.Parameters.AddWithValue("@idtabbot", IdRpAnPro)
                    MyCommand1.Parameters.AddWithValue("@KeyID", KeyID)
                    MyCommand1.ExecuteNonQuery()
            End Select
        Catch ex As Exception
            ' A failed insert is reported and the import continues with the next link.
            MsgBox(ex.Message)
        End Try
    End Sub

End Module
