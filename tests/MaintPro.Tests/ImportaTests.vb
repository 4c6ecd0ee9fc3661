Imports System.Reflection
Imports MaintPro

''' <summary>
''' Progetto > Importa: un progetto precedente (tabelle Tbl*) diventa un progetto nuovo accanto,
''' con lo stesso nome e l'estensione .mnp, che la finestra principale apre.
''' </summary>
Public Class ImportaTests

    ' Il progetto precedente: due corpi d'opera, le loro unità tecnologiche ed elementi
    ' manutenibili, requisiti, anomalie, controlli, interventi, i loro legami e le tabelle di codifica.
    Private Const Vecchio As String =
        "CREATE TABLE TblCorpiOpera (IdCorpoOpera INTEGER, Titolo TEXT, Descrizione TEXT);" &
        "CREATE TABLE TblUnitaTecnologiche (IdUnitaTecnologica INTEGER, IdCorpoOpera INTEGER, Titolo TEXT, Descrizione TEXT);" &
        "CREATE TABLE TblElementiManutenibili (IdElementoManutenibile INTEGER, IdUnitaTecnologica INTEGER, Titolo TEXT, Descrizione TEXT, ModalitaUso TEXT);" &
        "CREATE TABLE TblRequisiti (IdRequisito INTEGER, IdUnitaTecnologica INTEGER, IdElementoManutenibile INTEGER, Titolo TEXT, Requisito TEXT, Prestazione TEXT, LivelloPrestazione TEXT, Norme TEXT, ClasseRequisiti INTEGER);" &
        "CREATE TABLE TblClasseRequisiti (Id INTEGER, Descrizione TEXT);" &
        "CREATE TABLE TblAnomalie (IdAnomalia INTEGER, IdElementoManutenibile INTEGER, Titolo TEXT, Descrizione TEXT);" &
        "CREATE TABLE TblControlli (IdControllo INTEGER, IdElementoManutenibile INTEGER, Titolo TEXT, Descrizione TEXT, TipoDitta TEXT, FlagUtente BOOLEAN, Tipologia INTEGER, Cadenza INTEGER, CadenzaTipo INTEGER);" &
        "CREATE TABLE TblInterventi (IdElementoManutenibile INTEGER, Titolo TEXT, Descrizione TEXT, TipoDitta TEXT, FlagUtente BOOLEAN, Cadenza INTEGER, CadenzaTipo INTEGER);" &
        "CREATE TABLE TblTipologiaDitta (Descrizione TEXT, Codice TEXT);" &
        "CREATE TABLE TblTipologiaControllo (Id INTEGER, Descrizione TEXT, Codice TEXT);" &
        "CREATE TABLE TblCtrlRequisiti (IdControllo INTEGER, IdRequisito INTEGER);" &
        "CREATE TABLE TblCtrlAnomalie (IdControllo INTEGER, IdAnomalia INTEGER);" &
        "INSERT INTO TblCorpiOpera VALUES (1, 'Strutture', '{\rtf1\ansi Strutture portanti\par}'), (2, 'Impianti€', '{\rtf1\ansi Impianti\par}');" &
        "INSERT INTO TblUnitaTecnologiche VALUES (10, 1, 'Solai', '{\rtf1\ansi Solai in laterocemento\par}'), (20, 2, 'Impianto idrico', '{\rtf1\ansi Rete idrica\par}');" &
        "INSERT INTO TblElementiManutenibili VALUES (100, 10, 'Travetti', '{\rtf1\ansi Travetti\par}', 'Non caricare'), (200, 20, 'Tubazioni', '{\rtf1\ansi Tubi\par}', 'Vedere le perdite');" &
        "INSERT INTO TblClasseRequisiti VALUES (3, 'Di stabilità'), (4, 'Non definita');" &
        "INSERT INTO TblRequisiti VALUES (1000, 10, 0, 'Resistenza', 'Reggere i carichi', 'Nessun cedimento', 'Di norma', 'NTC 2018', 3), (1001, 10, 100, 'Del travetto', 'x', 'x', 'x', 'x', 4);" &
        "INSERT INTO TblAnomalie VALUES (500, 100, 'Fessurazioni', 'Lesioni'), (501, 200, 'Perdite', 'Acqua dai giunti');" &
        "INSERT INTO TblTipologiaDitta VALUES ('Muratore', 'MUR'), ('Idraulico', 'IDR');" &
        "INSERT INTO TblTipologiaControllo VALUES (1, 'A vista', 'CV');" &
        "INSERT INTO TblControlli VALUES (700, 100, 'Fessure', 'Verifica', 'Muratore' || char(13,10) || 'Idraulico', 0, 1, 12, 2), (701, 200, 'Tenuta', 'Giunti', 'Idraulico', 1, 1, 1, 3);" &
        "INSERT INTO TblInterventi VALUES (200, 'Giunti nuovi', 'Guarnizioni', 'Idraulico', 0, 5, 4);" &
        "INSERT INTO TblCtrlRequisiti VALUES (700, 1000);" &
        "INSERT INTO TblCtrlAnomalie VALUES (700, 500), (701, 501);"

    ''' <summary>
    ''' Each call builds the old-format project in its own GUID-named temp folder. The .mnp written
    ''' beside it, and any "*.mnp" search in that folder, therefore only ever see this test's files.
    ''' The file gets the .mdb extension, but its tables and rows come from the Vecchio script run
    ''' through Esegui.
    ''' </summary>
    Private Function ProgettoPrecedente() As String
        Dim cartella = IO.Path.Combine(IO.Path.GetTempPath(), "maintpro-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(cartella)
        Dim file = IO.Path.Combine(cartella, "vecchio.mdb")
        Esegui(file, Vecchio)
        Return file
    End Function

    ''' <summary>
    ''' Fa clic sul menu; nella scelta del file che compare scrive il file dato e preme Apri, o
    ''' preme Annulla se il file è Nothing. Restituisce titolo e filtro della scelta.
    ''' </summary>
    Private Function Scegli(ByVal menu As ToolStripMenuItem, ByVal file As String) As String
        ' visto stays Nothing until a file dialog is seen, so a non-Nothing result proves the
        ' dialog appeared, even when it was cancelled.
        Dim visto As String = Nothing
        Dim timer As New Timer With {.Interval = 50}
        ' campo reads a non-public field declared one level above the runtime type; for an
        ' OpenFileDialog that level is FileDialog, where Mono keeps the dialog's buttons and file
        ' name box.
        Dim campo = Function(o As Object, nome As String) o.GetType().BaseType.GetField(nome, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(o)
        AddHandler timer.Tick, Sub()
                                   ' ToList takes a snapshot, because clicking a dialog button
                                   ' closes its form and would change OpenForms during the loop.
                                   For Each f In Application.OpenForms.Cast(Of Form)().ToList()
                                       ' The form is matched by type name because Mono's
                                       ' DialogForm type is not public. The visto check handles
                                       ' only the first visible dialog, so later ticks that still
                                       ' see it before it closes do nothing.
                                       If f.GetType().Name = "DialogForm" AndAlso f.Visible AndAlso visto Is Nothing Then
                                           ' The DialogForm keeps its FileDialog in the non-public
                                           ' owner field, and that is where Title and Filter are
                                           ' read from.
                                           Dim dialogo As FileDialog = f.GetType().GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)
                                           ' The filter itself contains "|", so a result reads
                                           ' like "Apri progetto|File mnp (*.mnp)|*.mnp": title
                                           ' first, then the whole filter.
                                           visto = dialogo.Title & "|" & dialogo.Filter
                                           If file Is Nothing Then
                                               CType(campo(dialogo, "cancelButton"), Button).PerformClick()
                                           Else
                                               ' The path is typed into the file name box and the
                                               ' Open/Save button is clicked, the same steps a user
                                               ' takes.
                                               CType(campo(dialogo, "fileNameComboBox"), ComboBox).Text = file
                                               CType(campo(dialogo, "openSaveButton"), Button).PerformClick()
                                           End If
                                       End If
                                   Next
                               End Sub
        ' The timer must be running before the click, because PerformClick does not return while
        ' the modal dialog is open. Disposing it in Finally stops the ticks even when the menu
        ' handler throws.
        timer.Start()
        Try
            menu.PerformClick()
        Finally
            timer.Dispose()
        End Try
        Return visto
    End Function

    <Fact>
    Public Sub ImportaScriveAccantoIlProgettoNuovoConIDatiDelPrecedenteELoApre()
        ' A project is opened first, so the import has to replace an open project.
        NuovoProgettoDiProva()
        Dim vecchio = ProgettoPrecedente()
        ' The expected new project has the same folder and name as the old file, with the
        ' extension changed to .mnp.
        Dim nuovo = IO.Path.ChangeExtension(vecchio, "mnp")

        Assert.Equal("Importa progetto precedente|File mdb (*.mdb)|*.mdb", Scegli(Principale().MenuImporta, vecchio))

        Assert.Equal(nuovo, NomeDataBase)
        ' After the import, the project connection is open and MyConn refers to the very same
        ' object as pconn.
        Assert.Equal(ConnectionState.Open, pconn.Sqlite.State)
        Assert.Same(pconn, MyConn)
        ' Opera_Stampa takes the file name without folder or extension.
        Assert.Equal("vecchio", Opera_Stampa)
        ' Building 1 keeps the default title, because the old corpi d'opera become subsystems, not
        ' the building.
        Assert.Equal("- Nuovo Progetto -", Valore(nuovo, "select IDOpera from Fabbricati where IDFabbricato = 1"))
        ' corpi d'opera -> subsistemi, unità -> componenti (modello 8), elementi -> schede; RTF in testo
        Assert.Equal("Strutture|Strutture portanti;Impianti|Impianti", Valore(nuovo, "select group_concat(nomesubsistema || '|' || trim(descrizione, char(10)), ';') from Subsistemi where IDFabbricato = 1"))
        ' Rows are chained Subsistemi → Componenti → Schede and ordered by IDSchede. Corpo 1
        ' 'Strutture' → unità 10 'Solai' → elemento 100 'Travetti' with ModalitaUso 'Non caricare'
        ' gives "Strutture/Solai/8/Travetti/Non caricare". Every imported component has IDModello
        ' 8. The old title 'Impianti€' is expected back as 'Impianti'.
        Assert.Equal("Strutture/Solai/8/Travetti/Non caricare;Impianti/Impianto idrico/8/Tubazioni/Vedere le perdite", Valore(nuovo,
            "select group_concat(x, ';') from (select s.nomesubsistema || '/' || c.nomecomponente || '/' || c.IDModello || '/' || k.nomeschede || '/' || k.usocorretto as x " &
            "from Subsistemi s join Componenti c on c.IDSubsistema = s.IDSubsistema join Schede k on k.IDComponente = c.IDComponente order by k.IDSchede)"))
        ' solo i requisiti dell'unità, con la classe presa per descrizione
        Assert.Equal("Solai/bot4/Resistenza/Nessun cedimento/NTC 2018/Di stabilità", Valore(nuovo,
            "select group_concat(c.nomecomponente || '/' || d.bottone || '/' || d.titolo || '/' || d.prestazioni || '/' || d.Normativa || '/' || r.Descrizione, ';') " &
            "from Des_componenti d join Componenti c on c.IDComponente = d.IDComponente join Tab_CL_Requisiti r on r.ID_Req = d.classe_req"))
        ' anomalie, controlli e interventi (il Fine Vita lo aggiunge l'Indice che si apre); la ditta è la
        ' prima riga del tipo, la cadenza in parole
        Assert.Equal("Travetti/B_anom/Fessurazioni/0//;Travetti/B_cont/Fessure/0/Muratore/12 Mesi;Tubazioni/B_anom/Perdite/0//;Tubazioni/B_cont/Tenuta/1/Idraulico/1 Anni;Tubazioni/B_inma/Giunti nuovi/0/Idraulico/5 A guasto", Valore(nuovo,
            "select group_concat(x, ';') from (select k.nomeschede || '/' || b.IDBottoni || '/' || b.Titolo || '/' || b.Utente || '/' || ifnull(d.Descrizione, '') || '/' || ifnull(b.Periodicita || ' ' || b.Cadenza, '') as x " &
            "from Tab_Bottoni b join Schede k on k.IDSchede = b.IDSchede left join Tab_Ditte d on d.ID = b.Ditta where b.IDBottoni <> 'B_isdi' order by b.IDTabBot)"))
        ' A control's Tipologia becomes Procedura, which points into Tab_Controllo: 'Tenuta' has
        ' Tipologia 1, the only TblTipologiaControllo row, so it reads back 'A vista'. In the
        ' assertion above, control 700 (Cadenza 12, CadenzaTipo 2) is expected as '12 Mesi', 701
        ' (1, 3) as '1 Anni' and the intervento (5, 4) as '5 A guasto'. TipoDitta 'Muratore' CRLF
        ' 'Idraulico' keeps only 'Muratore'. Requirement 1001, tied to element 100, does not
        ' appear among the unit's requirements.
        Assert.Equal("A vista", Valore(nuovo, "select t.Descrizione from Tab_Bottoni b join Tab_Controllo t on t.ID = b.Procedura where b.Titolo = 'Tenuta'"))
        ' i legami dei controlli con requisiti e anomalie
        Assert.Equal("Fessure-Resistenza", Valore(nuovo, "select group_concat(b.Titolo || '-' || d.titolo) from Tab_Con_RP l join Tab_Bottoni b on b.IDTabBot = l.IDTabBot join Des_componenti d on d.PrimaryKey = l.KeyID"))
        ' In Tab_Con_AN, KeyID is the IDTabBot of the anomaly's own Tab_Bottoni row, hence the
        ' second join on Tab_Bottoni. The old links (700, 500) and (701, 501) give
        ' Fessure-Fessurazioni and Tenuta-Perdite, in link order.
        Assert.Equal("Fessure-Fessurazioni;Tenuta-Perdite", Valore(nuovo, "select group_concat(x, ';') from (select b.Titolo || '-' || a.Titolo as x from Tab_Con_AN l join Tab_Bottoni b on b.IDTabBot = l.IDTabBot join Tab_Bottoni a on a.IDTabBot = l.KeyID order by l.ID)"))

        ' il progetto importato si riapre con Apri
        Principale().ChiudiProgetto()
        ' The same Scegli drives the Apri menu; its dialog offers only .mnp files.
        Assert.Equal("Apri progetto|File mnp (*.mnp)|*.mnp", Scegli(Principale().MenuApri, nuovo))
        Assert.Equal(nuovo, NomeDataBase)
        ' Closing the project leaves nothing open for the next test.
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub AnnullareLaSceltaNonImportaENonApreNulla()
        Dim aperto = NuovoProgettoDiProva()
        Dim vecchio = ProgettoPrecedente()

        ' NotNull shows that both dialogs really appeared and were cancelled, not that no dialog
        ' opened.
        Assert.NotNull(Scegli(Principale().MenuImporta, Nothing))
        Assert.NotNull(Scegli(Principale().MenuApri, Nothing))

        ' After the cancelled choice, MyFile is the empty string.
        Assert.Equal("", MyFile)
        ' The project opened before the two cancelled choices is still the current one, and its
        ' connection is still open.
        Assert.Equal(aperto, NomeDataBase)
        Assert.Equal(ConnectionState.Open, pconn.Sqlite.State)
        ' The old project's folder holds no .mnp, so a cancelled import writes nothing.
        Assert.Empty(IO.Directory.GetFiles(IO.Path.GetDirectoryName(vecchio), "*.mnp"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub UnProgettoPrecedenteMancanteNonLasciaProgettiAperti()
        NuovoProgettoDiProva()
        ' The folder exists, because ProgettoPrecedente created it, but manca.mdb does not.
        Dim manca = IO.Path.Combine(IO.Path.GetDirectoryName(ProgettoPrecedente()), "manca.mdb")
        Dim esito As Boolean = True

        ' ImportaProgetto is called directly with the path, without the dialog. esito starts True,
        ' so a False result can only come from the call.
        Dim testi = Messaggi(Sub() esito = Principale().ImportaProgetto(manca))

        Assert.False(esito)
        ' Assert.Single checks there was exactly one message and returns it for the StartsWith
        ' check.
        Assert.StartsWith("Impossibile importare il progetto " & manca, Assert.Single(testi))
        ' A failed import also leaves the previously opened project closed: pconn is Nothing and
        ' the general menu is disabled.
        Assert.Null(pconn)
        Assert.False(Principale().MenuGenerale.Enabled)
        ' No .mnp is left beside the missing file.
        Assert.False(IO.File.Exists(IO.Path.ChangeExtension(manca, "mnp")))
    End Sub

    <Fact>
    Public Sub PulisciTabelleSvuotaLeTabelleDiLavoroDelleStampeMaNonQuelleGenerali()
        Dim file = NuovoProgettoDiProva()
        ' One row goes into each of the four Stampa_* work tables and each of the four STAMPA_*
        ' general tables.
        Esegui(file, "insert into Stampa_Temp (nscheda) values ('Sc-01'); insert into Stampa_Sub (NomeSub) values ('Su');" &
                     "insert into Stampa_RP_Schede (IDTabBot) values (1); insert into Stampa_Costi default values;" &
                     "insert into STAMPA_GEN default values; insert into STAMPA_SOG default values;" &
                     "insert into STAMPA_ELENCO default values; insert into STAMPA_TESTATA default values;")

        PulisciTabelle()

        ' The four work tables are expected empty after PulisciTabelle: 0 rows in total.
        Assert.Equal(0L, Valore(file, "select (select count(*) from Stampa_Temp) + (select count(*) from Stampa_Sub) + (select count(*) from Stampa_RP_Schede) + (select count(*) from Stampa_Costi)"))
        ' The four general tables keep their one row each, so the total is 4.
        Assert.Equal(4L, Valore(file, "select (select count(*) from STAMPA_GEN) + (select count(*) from STAMPA_SOG) + (select count(*) from STAMPA_ELENCO) + (select count(*) from STAMPA_TESTATA)"))
        Principale().ChiudiProgetto()
    End Sub

End Class
