Imports MaintPro

''' <summary>
''' Le stampe (frmStampe) come le apre Stampe nella finestra principale, su un progetto piccolo:
''' un'opera, quattro sottosistemi (generico, strutturale, area verde, qualità dell'aria) con un
''' componente e una scheda ciascuno (12 elementi, sotto il limite dimostrativo di 20) e le loro voci.
''' </summary>
Public Class StampeTests

    ''' <summary>Un progetto nuovo (l'Indice che si apre vi mette l'opera 1), riempito con istruzioni SQL sul suo file.</summary>
    Private Function ProgettoConElementi() As String
        Dim file = NuovoProgettoDiProva()
        Dim sql As New List(Of String) From {
            "update Fabbricati set IDOpera = 'Scuola Verdi', descrizione = 'Edificio scolastico', citta = 'Brescia', via = 'Via Roma 1', prov = 'BS', datacostru = '1975-09-01 00:00:00', Topera = 'Ampliamento scuola media', Dopera = 'Nuove aule al piano primo', Studio = 'Studio Tecnico Rossi' where IDFabbricato = 1",
            "insert into Tab_Ditte (ID, Descrizione) values (1, 'Ditta Elettra')",
            "insert into Tab_Controllo (ID, Descrizione) values (1, 'Controllo a vista')",
            "insert into Tab_CL_Requisiti (ID_Req, Descrizione) values (2, 'Sicurezza')"}
        ' Each row holds the tag used in descriptions, then the subsystem, component and scheda
        ' names; row i turns into the IDs i + 1.
        Dim nomi = {{"Generico", "Impianto elettrico", "Quadro generale", "Interruttore differenziale"},
                    {"Strutturale", "Strutture portanti", "Pilastri", "Pilastro in calcestruzzo"},
                    {"Verde", "Aree verdi", "Prato", "Tappeto erboso"},
                    {"Aria", "Qualità dell'aria", "Ventilazione", "Filtro aria"}}
        For i = 0 To 3
            ' n is the ID shared by the subsystem, component and scheda of row i; b spaces the
            ' Tab_Bottoni IDs nine apart, so row 0 uses 1 to 8, row 1 10 to 17, row 2 19 to 26 and
            ' row 3 28 to 35.
            Dim n = i + 1, b = i * 9
            ' Apostrophes are doubled so "Qualità dell'aria" stays one SQL string literal.
            sql.Add($"insert into Subsistemi (IDSubsistema, IDFabbricato, nomesubsistema, descrizione, Vuoto, IDInserimento) values ({n}, 1, '{nomi(i, 1).Replace("'", "''")}', 'Descrizione {nomi(i, 0)}', {If(i = 0, 0, i)}, {n})")
            ' Every component uses model 8, the template row whose bottone6 is B_isdi.
            sql.Add($"insert into Componenti (IDComponente, IDFabbricato, IDSubsistema, nomecomponente, IDModello, descrizione, IDInserimento) values ({n}, 1, {n}, '{nomi(i, 2)}', 8, 'Componente {nomi(i, 0)}', 1)")
            sql.Add($"insert into Schede (IDSchede, IDFabbricato, IDComponente, nomeschede, descrizione, usocorretto, IDInserimento) values ({n}, 1, {n}, '{nomi(i, 3)}', 'Scheda {nomi(i, 0)}', 'Uso corretto {nomi(i, 0)}', 1)")
            sql.Add($"insert into Des_componenti (IDComponente, IDFabbricato, bottone, titolo, descrizione, luogo, repertorio) values ('{n}', 1, 'bot2', 'Ubicazione {nomi(i, 0)}', 'Dove si trova', 'Piano terra', 'Tavola 3')")
            sql.Add($"insert into Des_componenti (IDComponente, IDFabbricato, bottone, titolo, descrizione) values ('{n}', 1, 'bot3', 'Documentazione {nomi(i, 0)}', 'Manuale del fornitore')")
            ' The requisito row gets the explicit key n * 10 (10, 20, 30, 40) so Tab_Con_RP below
            ' can point at it; classe_req 2 is the Sicurezza requisito inserted above.
            sql.Add($"insert into Des_componenti (PrimaryKey, IDComponente, IDFabbricato, bottone, titolo, descrizione, prestazioni, livelli_minimi, normativa, mm, classe_req) values ({n * 10}, '{n}', 1, 'bot4', 'Requisito {nomi(i, 0)}', 'Resistenza', 'Prestazione {nomi(i, 0)}', 'Livello minimo', 'UNI 11257', 1, 2)")
            ' Each entry is a fragment placed inside one pair of quotes, filling IDBottoni,
            ' Titolo, Utente, Ditta, Procedura and Periodicita; for i = 0 and v = 2 it becomes
            ' 'B_cont', 'Controllo utente Generico', 1, 0, 0, '6'.
            Dim voci = {"B_diag', 'Diagnostica {0}', 0, 0, 0, '",
                        "B_anom', 'Anomalia {0}', 0, 0, 0, '",
                        "B_cont', 'Controllo utente {0}', 1, 0, 0, '6",
                        "B_cont', 'Controllo ditta {0}', 0, 1, 1, '12",
                        "B_inma', 'Intervento utente {0}', 1, 0, 0, '1",
                        "B_inma', 'Intervento ditta {0}', 0, 1, 1, '2",
                        "B_note', 'Nota {0}', 0, 0, 0, '",
                        "B_isdi', 'Fine vita {0}', 0, 0, 1, '17 01 01"}
            For v = 0 To voci.Length - 1
                ' Voce v gets ID b + v + 1 and the text "Descrizione voce v + 1"; only the B_isdi
                ' voce (v = 7) has an empty Cadenza, and its Periodicita holds a code rather than
                ' a month count.
                sql.Add($"insert into Tab_Bottoni (IDTabBot, IDSchede, IDBottoni, Titolo, Utente, Ditta, Procedura, Periodicita, Descrizione, Durata, Costo, Cadenza, Scadenza) values ({b + v + 1}, {n}, '{String.Format(voci(v), nomi(i, 0))}', 'Descrizione voce {v + 1}', 1, 100, '{If(v = 7, "", "Mesi")}', '2024-01-10 00:00:00')")
            Next
            ' Links the Controllo utente voce (b + 3) to the requisito row of the same scheda and
            ' to the Anomalia voce (b + 2).
            sql.Add($"insert into Tab_Con_RP (IDTabBot, KeyID, fl_stampa) values ({b + 3}, {n * 10}, 1)")
            sql.Add($"insert into Tab_Con_AN (IDTabBot, KeyID) values ({b + 3}, {b + 2})")
        Next
        ' All statements run in a single call once the loop has built them.
        Esegui(file, sql.ToArray())
        Return file
    End Function

    ''' <summary>Stampe > frmStampe, come la apre la finestra principale.</summary>
    Private Function ApriStampe() As frmStampe
        Principale().MenuStampe.PerformClick()
        ' Last picks the newest frmStampe when an earlier one is still among the children.
        Return Principale().MdiChildren.OfType(Of frmStampe)().Last()
    End Function

    ''' <summary>
    ''' Spunta le caselle date (la sezione, poi le sue opzioni; "-casella" la toglie), preme Go e
    ''' restituisce i messaggi comparsi.
    ''' </summary>
    Private Function Stampa(ByVal stampe As frmStampe, ParamArray caselle() As String) As List(Of String)
        ' Disattiva is pressed before any box is ticked, so every call starts from the same state.
        stampe.TSBDisattiva.PerformClick()
        For Each casella In caselle
            ' Find searches nested containers, and Single fails when a name is missing or
            ' repeated; a leading "-" is trimmed from the name and leaves the box unchecked.
            CType(stampe.Controls.Find(casella.TrimStart("-"c), True).Single(), CheckBox).Checked = Not casella.StartsWith("-")
        Next
        ' Go is pressed inside Messaggi, so the returned list holds whatever messages it raised.
        Return Messaggi(Sub() stampe.TSBGo.PerformClick())
    End Function

    ''' <summary>Il testo del documento scritto nella cartella del progetto; nessun tag #…# rimasto.</summary>
    Private Function Documento(ByVal suffisso As String) As String
        Dim testo = IO.File.ReadAllText(MyPath & Opera_Stampa & suffisso)
        Assert.StartsWith("{\rtf1", testo)
        ' The pattern matches a tag such as #Abc/def#, a word between hashes followed by one or
        ' more slash-separated parts; a match would mean a placeholder was left unfilled.
        Assert.DoesNotMatch("#[A-Za-z_]+(/[A-Za-z_$.0-9\\]+)+#", testo)
        Return testo
    End Function

    ''' <summary>
    ''' Each row gives the file suffix, the boxes to tick separated by "|" (a leading "-" unticks)
    ''' and the expected texts, where a leading "!" means the text must be absent; non-ASCII letters
    ''' are written as RTF hex escapes, the form the file stores them in.
    ''' </summary>
    <Theory>
    <InlineData("_gen.RTF", "Ck_gen", "Studio Tecnico Rossi|Citt\'e0 Brescia|Fabbricato Scuola Verdi|Data di costruzione|Su-001 Impianto elettrico|Co-002 Pilastri|Sc-004 Filtro aria|Nuove aule al piano primo")>
    <InlineData("_pi.RTF", "Ck_si", "Su-001 Impianto elettrico|Co-001 Quadro generale|Sc-001 Interruttore differenziale|Sc-001/In-001 Intervento ditta Generico|Ditta Elettra|60 giorni|Sc-003/In-002 Intervento utente Verde")>
    <InlineData("_pc.RTF", "Ck_sc", "Su-002 Strutture portanti|Co-002 Pilastri|Diagnostica Strutturale|Sc-002/Cn-001 Controllo ditta Strutturale|Controllo a vista|-Requisito Strutturale|-Anomalia Strutturale")>
    <InlineData("_pp.RTF", "Ck_sp", "Sicurezza|Su-001 Impianto elettrico|Co-001/Re-001 Requisito Generico|Livello minimo|Sc-001/Cn-002 Controllo utente Generico|180 giorni")>
    <InlineData("_mm.RTF", "Ck_mm|-Ck_mm_in_dit", "Su-001/Re-001 Requisito Generico|Su-001/Co-001 Quadro generale|Co-001/Ub-001 Ubicazione Generico|Co-001/Do-001 Documentazione Generico|Su-001/Co-001/Sc-001 Interruttore differenziale|Sc-001/An-001 Anomalia Generico|Sc-001/Cn-002 Controllo utente Generico|Sc-001/Cn-001 Controllo ditta Generico|Sc-001/In-002 Intervento utente Generico|!Intervento ditta|Nota Generico")>
    <InlineData("_mu.RTF", "Ck_mu", "Su-002 Strutture portanti|Su-002/Co-002 Pilastri|Su-002/Co-002/Sc-002 Pilastro in calcestruzzo|Uso corretto Strutturale|Sc-002/An-001 Anomalia Strutturale|Sc-002/In-002 Intervento utente Strutturale|Nota Strutturale")>
    <InlineData("_fv.RTF", "Ck_fv|Ck_fv_an|Ck_fv_co|Ck_fv_in|-Ck_fv_in_dit", "Su-001/Co-001/Sc-001 Interruttore differenziale|RICICLABILE Descrizione voce 8 17 01 01|Sc-001/An-001 Anomalia Generico|Sc-001/Cn-001 Controllo ditta Generico|Sc-001/In-002 Intervento utente Generico|!Intervento ditta")>
    <InlineData("_av.RTF", "Ck_av|Ck_av_co|Ck_av_in|-Ck_av_in_dit", "Su-003 Aree verdi|Su-003/Co-003 Prato|Su-003/Co-003/Sc-003 Tappeto erboso|Uso corretto Verde|Sc-003/Cn-002 Controllo utente Verde|Sc-003/Cn-001 Controllo ditta Verde|Sc-003/In-002 Intervento utente Verde|!Intervento ditta|!Impianto elettrico")>
    <InlineData("_ar.RTF", "Ck_ar|Ck_ar_co|Ck_ar_in|-Ck_ar_in_dit", "Su-004 Qualit\'e0 dell'aria|Su-004/Co-004 Ventilazione|Su-004/Co-004/Sc-004 Filtro aria|Uso corretto Aria|Sc-004/Cn-002 Controllo utente Aria|Sc-004/Cn-001 Controllo ditta Aria|Descrizione voce 4|Sc-004/In-002 Intervento utente Aria|Descrizione voce 5|!Intervento ditta|!Aree verdi")>
    Public Sub OgniStampaScriveIlSuoDocumentoConIDatiDelProgetto(ByVal suffisso As String, ByVal caselle As String, ByVal attesi As String)
        ProgettoConElementi()
        Dim stampe = ApriStampe()

        ' An empty list means Go finished without showing any message.
        Assert.Empty(Stampa(stampe, caselle.Split("|"c)))

        Dim testo = Documento(suffisso)
        ' Every document must carry the opera title set in ProgettoConElementi.
        Assert.Contains("Ampliamento scuola media", testo)
        For Each atteso In attesi.Split("|"c)
            ' Day counts match the seeded month counts at 30 days a month: 2 gives 60 giorni and 6
            ' gives 180 giorni.
            If atteso.StartsWith("!") Then Assert.DoesNotContain(atteso.Substring(1), testo) Else Assert.Contains(atteso, testo)
        Next
        ' solo il documento della sezione spuntata
        Assert.Single(IO.Directory.GetFiles(IO.Path.GetDirectoryName(NomeDataBase), "*.RTF"))
        stampe.TSPEsci.PerformClick()
        Principale().ChiudiProgetto()
    End Sub

    ''' <summary>
    ''' IDTabBot 17 is 9 + 7 + 1, the B_isdi voce of the second, structural scheda; with its
    ''' Procedura at 0, that scheda and all its voci must drop out of the end-of-life print while
    ''' scheda 1 stays.
    ''' </summary>
    <Fact>
    Public Sub FineVitaSoloLeSchedeRiciclabiliConLeLoroVoci()
        Dim file = ProgettoConElementi()
        ' la scheda strutturale non ha procedura di fine vita (0)
        Esegui(file, "update Tab_Bottoni set Procedura = 0 where IDTabBot = 17")
        Dim stampe = ApriStampe()

        Assert.Empty(Stampa(stampe, "Ck_fv", "Ck_fv_an", "Ck_fv_co", "Ck_fv_in"))

        Dim testo = Documento("_fv.RTF")
        Assert.Contains("Sc-001/An-001 Anomalia Generico", testo)
        ' The structural scheda's name and each of its voci must be missing.
        For Each voce In {"Pilastro in calcestruzzo", "Anomalia Strutturale", "Controllo ditta Strutturale", "Intervento utente Strutturale"}
            Assert.DoesNotContain(voce, testo)
        Next
        stampe.TSPEsci.PerformClick()
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub UnaVoceSenzaPeriodicitaStampaZeroGiorniInOgniStampa()
        Dim file = ProgettoConElementi()
        ' controlli e interventi senza periodicità, come arrivano da Importa
        Esegui(file, "update Tab_Bottoni set Periodicita = null where IDBottoni in ('B_cont', 'B_inma')")
        Dim stampe = ApriStampe()

        ' Controlli and interventi are the voci that carry a period, and each of the six documents
        ' below lists them.
        Assert.Empty(Stampa(stampe, "Ck_si", "Ck_sp", "Ck_mm", "Ck_mu", "Ck_av", "Ck_av_co", "Ck_av_in", "Ck_ar", "Ck_ar_co", "Ck_ar_in"))

        For Each suffisso In {"_pi.RTF", "_pp.RTF", "_mm.RTF", "_mu.RTF", "_av.RTF", "_ar.RTF"}
            ' A null period must appear as 0 giorni.
            Assert.Contains("0 giorni", Documento(suffisso))
        Next
        stampe.TSPEsci.PerformClick()
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub CostiNelPeriodoConIlTotaleEFineAnteriorAInizioRifiutata()
        Dim file = ProgettoConElementi()
        ' un controllo che scade dopo il periodo
        Esegui(file, "update Tab_Bottoni set Scadenza = '2025-03-01 00:00:00' where IDTabBot = 3")
        ' IDTabBot 3 is the Controllo utente voce of scheda 1 (0 + 2 + 1); moved past the period,
        ' it must be absent from the cost print.
        Dim stampe = ApriStampe()
        stampe.TSBDisattiva.PerformClick()
        stampe.Ck_Costi.Checked = True
        stampe.DTP_DI.Value = #1/1/2024#
        stampe.DTP_DF.Value = #12/31/2024#

        ' una data finale prima di quella iniziale è rifiutata e torna a oggi
        Dim testi = Messaggi(Sub() stampe.DTP_DF.Value = #12/1/2023#)
        ' Assigning the value is enough to trigger the check, so the message is collected around
        ' the assignment; the box then holds today's date, and the period end is set again below.
        Assert.Equal({"La Data finale deve essere maggiore di quella iniziale!"}, testi.ToArray())
        Assert.Equal(Date.Today, stampe.DTP_DF.Value.Date)
        stampe.DTP_DF.Value = #12/31/2024#

        Assert.Empty(Messaggi(Sub() stampe.TSBGo.PerformClick()))

        Dim testo = Documento("_costi.RTF")
        ' 100 ogni 12 mesi dal 10/01 al 31/12: 100 x 356 / 360
        Assert.Contains("Sc-001/Cn-001 Controllo ditta Generico", testo)
        ' The expected amount uses the current culture's N2 format, so separators match however
        ' the machine is set.
        Assert.Contains("Costo: " & (98.89).ToString("N2"), testo)
        Assert.Contains("Sc-004/In-002 Intervento utente Aria", testo)
        Assert.DoesNotContain("Controllo utente Generico", testo)
        Assert.DoesNotContain("Diagnostica", testo)
        ' The period line shows both dates in short date form followed by the grand total.
        Assert.Contains("Periodo: " & #1/1/2024#.ToShortDateString & " - " & #12/31/2024#.ToShortDateString & ", totale: " & (8108.89).ToString("N2"), testo)
        stampe.TSPEsci.PerformClick()
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub UnicoFileUnisceLeStampeInOrdineEFaIlPdf()
        ProgettoConElementi()
        Dim stampe = ApriStampe()
        stampe.TSBDisattiva.PerformClick()
        stampe.Ck_si.Checked = True
        stampe.Ck_gen.Checked = True
        stampe.Check_pdf.Checked = True
        ' Unico is already ticked after Disattiva, so the run merges the chosen prints into
        ' _tot.RTF.
        Assert.True(stampe.Check_unico.Checked)

        Assert.Empty(Messaggi(Sub() stampe.TSBGo.PerformClick()))

        Dim tot = Documento("_tot.RTF")
        ' A single \rtf1 header means the parts were merged into one RTF body.
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(tot, "\\rtf1").Count)
        Dim gen = tot.IndexOf("RELAZIONE GENERALE"), pi = tot.IndexOf("SOTTOPROGRAMMA DEGLI INTERVENTI")
        ' The general report must come before the intervention programme and neither may be
        ' missing.
        Assert.True(gen > 0 And pi > gen)
        ' A page break separates the two parts.
        Assert.Contains("\page", tot.Substring(gen, pi - gen))
        Assert.Contains("Sc-001/In-001 Intervento ditta Generico", tot)
        Assert.EndsWith("}", tot.TrimEnd())
        Dim pdf = MyPath & Opera_Stampa & "_tot.pdf"
        Assert.True(IO.File.Exists(pdf))
        Assert.StartsWith("%PDF", IO.File.ReadAllText(pdf))
        ' The status label names the merged file.
        Assert.Contains("_tot.RTF", stampe.Lab_InStampa.Text)

        ' di nuovo Go: i file già fatti si riuniscono senza rifarli
        IO.File.Delete(MyPath & Opera_Stampa & "_tot.RTF")
        ' _tot.RTF is deleted and _pi.RTF is overwritten with a short RTF whose text can only come
        ' from this file.
        IO.File.WriteAllText(MyPath & Opera_Stampa & "_pi.RTF", "{\rtf1 gi\'e0 stampato}")
        stampe.Check_unico.Checked = True
        ' DialogResult.Yes answers the question box, choosing to reuse the existing files.
        Dim testi = Messaggi(Sub() stampe.TSBGo.PerformClick(), DialogResult.Yes)
        Assert.Equal({"Vuoi utilizzare i file di stampa esistenti?"}, testi.ToArray())
        tot = Documento("_tot.RTF")
        Assert.Contains("RELAZIONE GENERALE", tot)
        ' The merged file holds the overwritten _pi.RTF text, so that print was reused and not run
        ' again.
        Assert.Contains("gi\'e0 stampato", tot)
        stampe.TSPEsci.PerformClick()
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub PianoStrutturaleStampaConIModelliNtcSoloISottosistemiStrutturali()
        ProgettoConElementi()
        Dim stampe = ApriStampe()
        Try
            ' Choosing Option2 sets flstampa_CDS and unticks the end-of-life, green-area and air
            ' sections.
            stampe.Option2.Checked = True
            Assert.True(flstampa_CDS)
            Assert.False(stampe.Ck_fv.Checked Or stampe.Ck_av.Checked Or stampe.Ck_ar.Checked)

            Assert.Empty(Stampa(stampe, "Ck_si", "Ck_gen"))

            Dim testo = Documento("_pi.RTF")
            Assert.Contains("SOTTOPROGRAMMA DEGLI INTERVENTI - PARTE STRUTTURALE DELL'OPERA", testo)
            ' Numbering restarts on the structural subset: Strutture portanti is Su-002 in the
            ' full plan but Su-001 here, and Pilastri goes from Co-002 to Co-001.
            Assert.Contains("Su-001 Strutture portanti", testo)
            Assert.Contains("Sc-001/In-001 Intervento ditta Strutturale", testo)
            Assert.DoesNotContain("Impianto elettrico", testo)
            testo = Documento("_gen.RTF")
            Assert.Contains("PARTE STRUTTURALE", testo)
            Assert.Contains("Co-001 Pilastri", testo)
            Assert.DoesNotContain("Quadro generale", testo)
        Finally
            ' The global flag is reset in Finally so a failing assertion cannot leave it set for
            ' tests that run later.
            flstampa_CDS = False
            stampe.TSPEsci.PerformClick()
            Principale().ChiudiProgetto()
        End Try
    End Sub

    <Fact>
    Public Sub LImmagineDellaSchedaArrivaNelDocumento()
        Dim file = ProgettoConElementi()
        ' A 40 by 20 pixel image with one red pixel, saved as PNG to a temporary file.
        Dim bmp As New Drawing.Bitmap(40, 20)
        bmp.SetPixel(3, 3, Drawing.Color.Red)
        Dim png = IO.Path.GetTempFileName()
        bmp.Save(png, Drawing.Imaging.ImageFormat.Png)
        ' l'immagine di due schede, messa con frmImmagine dall'Indice riaperto sul progetto
        Principale().ApriProgetto(file)
        ' The node keys refer to schede 1 and 4, the Generico and Aria schede; GbImmNode is set to
        ' the found node before each form loads the file, and Using disposes each form.
        For Each scheda In {"1 IDSche", "4 IDSche"}
            GbImmNode = MaintPro.My.MyProject.Forms.Indice.TVIndice.Nodes.Find(scheda, True).Single()
            Using immagine As New frmImmagine
                immagine.Show()
                immagine.CaricaFile(png)
            End Using
        Next
        Dim stampe = ApriStampe()

        ' The Ck_mm document and the Ck_ar document, with its Ck_ar_imm option, are both checked
        ' for the picture.
        Assert.Empty(Stampa(stampe, "Ck_mm", "Ck_ar", "Ck_ar_imm"))

        ' The expected picture data is the PNG file's bytes as lowercase hex with no separators.
        Dim esadecimale = BitConverter.ToString(IO.File.ReadAllBytes(png)).Replace("-", "").ToLower()
        For Each testo In {Documento("_mm.RTF"), Documento("_ar.RTF")}
            ' picwgoal600 and pichgoal300 are the 40 by 20 pixel size in twips at 15 twips per
            ' pixel; the hex may wrap over lines, so whitespace is stripped before comparing.
            Dim immagine = Text.RegularExpressions.Regex.Match(testo, "\{\\pict\\pngblip\\picw40\\pich20\\picwgoal600\\pichgoal300\s+([0-9a-f\s]+)\}")
            Assert.True(immagine.Success)
            Assert.Equal(esadecimale, Text.RegularExpressions.Regex.Replace(immagine.Groups(1).Value, "\s", ""))
        Next
        stampe.TSPEsci.PerformClick()
        Principale().ChiudiProgetto()
    End Sub

End Class
