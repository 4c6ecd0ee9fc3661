Imports System.Data.OleDb

Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    '---------------------------------------------------
    '  Creazione tabelle in lavoro, per stampa RELAZIONE GENERALE
    '---------------------------------------------------
    Private Sub Crea_Tabella_GEN()
        ' Fills the work tables read by the printed reports and merges the finished reports into
        ' one file. Crea_Tabella_GEN empties the general-report tables, then fills them from
        ' Fabbricati, Subsistemi, Componenti and Schede. Crea_Tabella_Costi writes one row per
        ' check or intervention due before CostiDataFin to Stampa_Temp, then a single
        ' period-and-total row to Stampa_Costi. StampaTotale joins the RTF files named in nome_gen
        ' through nome_quar and can then open them or convert them to PDF. All three share the
        ' pconn connection and the STcmd field, and Stampa_relazioni calls Crea_Tabella_GEN before
        ' any report and StampaTotale after them.
        Dim Fabbricati As New DataTable

        'Pulizia delle tabelle della relazione generale
        For Each Tabella As String In {"STAMPA_GEN", "STAMPA_SOG", "STAMPA_ELENCO", "STAMPA_TESTATA"}
            ' Table names come from the fixed list above. Emptying them first stops rows from an
            ' earlier run from piling up.
            STcmd = New OleDbCommand("Delete * from " & Tabella, pconn)
            STcmd.ExecuteNonQuery()
        Next

        ' Loaded once and reused by the loops below. ORDER BY IDFabbricato sets the row order in
        ' STAMPA_SOG and STAMPA_GEN.
        Dim Com_Fabbricati As New OleDbDataAdapter("select * from Fabbricati order by IDFabbricato", pconn)
        Com_Fabbricati.Fill(Fabbricati)

        'testata: titolo dell'opera e studio
        STcmd = New OleDbCommand("INSERT INTO STAMPA_TESTATA ([Topera],[Studio],[Data]) select Topera, Studio, ? from Fabbricati where IDFabbricato = ?", pconn)
        ' OleDb matches parameters by position, so @Data must be added before @IDFabbricato to
        ' fill the two ? in that order. If no row has IDFabbricato = Opera, no header row is
        ' written.
        STcmd.Parameters.AddWithValue("@Data", Date.Today.ToShortDateString)
        STcmd.Parameters.AddWithValue("@IDFabbricato", Opera)
        STcmd.ExecuteNonQuery()

        'soggetti: lo studio che redige il piano
        For Each Fabbricato As DataRow In Fabbricati.Rows
            ' DBNull.ToString gives "", so a missing Studio writes no 'reda' row.
            If Fabbricato("Studio").ToString <> "" Then
                STcmd = New OleDbCommand("INSERT INTO STAMPA_SOG ([soggetto],[Nominativo],[Indirizzo]) VALUES ('reda',?,'')", pconn)
                STcmd.Parameters.AddWithValue("@Nominativo", Fabbricato("Studio"))
                STcmd.ExecuteNonQuery()
            End If
        Next

        'pagine: localizzazione, consistenza e dati generali di ogni opera (l'unità è l'opera)
        For Each Pagina As String() In New String()() {New String() {"P_loca", "Città", "citta", "Indirizzo", "via", "Provincia", "prov"},
                                                        New String() {"P_cons", "Fabbricato", "IDOpera", "Descrizione", "descrizione"},
                                                        New String() {"P_dage", "Data di costruzione", "datacostru", "Data di ristrutturazione", "dataristru"}}
            ' The counter restarts for each page but runs across buildings. For example, two
            ' buildings each with city and address give P_loca rows 1 to 4.
            Dim ndom As Integer = 0
            For Each Fabbricato As DataRow In Fabbricati.Rows
                ' Each page array holds its id at index 0, then title and column pairs. For
                ' P_loca, UBound is 6, so i takes 1, 3 and 5 and reads columns 2, 4 and 6.
                For i As Integer = 1 To UBound(Pagina) Step 2
                    Dim Valore As Object = Fabbricato(Pagina(i + 1))
                    ' A date becomes short-date text. An empty or null value adds no row.
                    If TypeOf Valore Is Date Then Valore = CDate(Valore).ToShortDateString
                    If Valore.ToString <> "" Then
                        ndom += 1
                        STcmd = New OleDbCommand("INSERT INTO STAMPA_GEN ([IDPagina],[ndom],[idunita],[Titolo],[Descrizione]) VALUES (?,?,?,?,?)", pconn)
                        STcmd.Parameters.AddWithValue("@IDPagina", Pagina(0))
                        STcmd.Parameters.AddWithValue("@ndom", ndom)
                        ' Prefixing "" turns a null IDOpera into an empty string.
                        STcmd.Parameters.AddWithValue("@idunita", "" & Fabbricato("IDOpera"))
                        STcmd.Parameters.AddWithValue("@Titolo", Pagina(i))
                        STcmd.Parameters.AddWithValue("@Descrizione", Valore)
                        STcmd.ExecuteNonQuery()
                    End If
                Next
            Next
        Next

        'elenco delle opere, dei sottosistemi, dei componenti e delle schede da stampare
        For Each Pagina As String() In New String()() {New String() {"opera", "select IDFabbricato as Codice, IDOpera as Nome, IDFabbricato, '' as CSub, '' as CComp from Fabbricati order by IDFabbricato"},
                                                        New String() {"sub", "select Codice, NomeSubsistema as Nome, IDFabbricato, Codice as CSub, '' as CComp from Subsistemi where fl_st=true order by Codice"},
                                                        New String() {"comp", "select c.Codice, c.NomeComponente as Nome, s.IDFabbricato, s.Codice as CSub, c.Codice as CComp from Subsistemi s, Componenti c " &
                                      "where c.IDSubsistema = s.IDSubsistema and s.fl_st=true and c.fl_st=true order by c.Codice"},
                                                        New String() {"sche", "select h.Codice, h.NomeSchede as Nome, s.IDFabbricato, s.Codice as CSub, c.Codice as CComp from Subsistemi s, Componenti c, Schede h " &
                                      "where c.IDSubsistema = s.IDSubsistema and h.IDComponente = c.IDComponente and s.fl_st=true and c.fl_st=true and h.fl_st=true order by h.Codice"}}
            ' Ordine restarts for each level and follows each query's ORDER BY. A subsystem needs
            ' fl_st, while components and sheets also need every parent level flagged.
            Dim Ordine As Integer = 0
            Dim Elenco As OleDbDataReader = New OleDbCommand(Pagina(1), pconn).ExecuteReader
            While Elenco.Read
                Ordine += 1
                STcmd = New OleDbCommand("INSERT INTO STAMPA_ELENCO ([Tipo],[Ordine],[IDFabbricato],[CSub],[CComp],[Codice],[Nome]) VALUES (?,?,?,?,?,?,?)", pconn)
                STcmd.Parameters.AddWithValue("@Tipo", Pagina(0))
                STcmd.Parameters.AddWithValue("@Ordine", Ordine)
                STcmd.Parameters.AddWithValue("@IDFabbricato", Elenco("IDFabbricato"))
                STcmd.Parameters.AddWithValue("@CSub", Elenco("CSub"))
                STcmd.Parameters.AddWithValue("@CComp", Elenco("CComp"))
                STcmd.Parameters.AddWithValue("@Codice", Elenco("Codice"))
                STcmd.Parameters.AddWithValue("@Nome", Elenco("Nome"))
                STcmd.ExecuteNonQuery()
            End While
            ' Each reader is closed before the next level's query runs.
            Elenco.Close()
        Next

    End Sub

    '---------------------------------------------------
    '  Creazione tabella in lavoro, per stampa dei COSTI di manutenzione nel periodo
    '---------------------------------------------------
    Private Sub Crea_Tabella_Costi()
        Dim COM_Costi As String

        'Pulizie della tabella di lavoro
        PulisciTabelle()
        ' The total written at the end starts from 0 on each call.
        CostoMan = 0

        'controlli e interventi delle schede da stampare
        COM_Costi = "select s.Codice as nsub, s.NomeSubsistema, c.Codice as ncompo, c.NomeComponente, h.Codice as nsche, h.NomeSchede, b.* " &
                    "from Subsistemi s, Componenti c, Schede h, Tab_Bottoni b where c.IDSubsistema = s.IDSubsistema and h.IDComponente = c.IDComponente " &
                    "and b.IDSchede = h.IDSchede and s.fl_st=true and c.fl_st=true and h.fl_st=true and (b.IDBottoni='B_cont' or b.IDBottoni='B_inma') order by b.Titolo"
        ' Reads only checks (B_cont) and interventions (B_inma), from sheets whose subsystem,
        ' component and sheet are all flagged, sorted by Titolo.
        Dim Costi_Bt As OleDbDataReader = New OleDbCommand(COM_Costi, pconn).ExecuteReader

        While Costi_Bt.Read
            Dim Cadenza As String = "" & Costi_Bt("Cadenza")
            Dim Data_Scadenza As Date = Date.Today
            ' An empty Scadenza keeps today as the due date.
            If Costi_Bt("Scadenza").ToString <> "" Then Data_Scadenza = Costi_Bt("Scadenza")
            ' Solo le scadenze prima della fine del periodo hanno un costo (CalcolaCosto)
            If Data_Scadenza < CostiDataFin Then
                Try
                    ' Val("" & x) turns null into 0 and reads leading digits only, so "12 mesi"
                    ' gives 12.
                    Dim Costo As String = CalcolaCosto(Cadenza, ControllaCadenza(Cadenza), Val("" & Costi_Bt("Periodicita")), Val("" & Costi_Bt("Durata")), Data_Scadenza, Val("" & Costi_Bt("Costo")))
                    STcmd = New OleDbCommand("INSERT INTO Stampa_Temp ([nsubsistema],[nomesubsistema],[ncompo],[nomecomponente],[nscheda],[NomeScheda],[IDBottoni],[NBottone],[titolo],[descrizione],[Procedura],[Ditta],[Cadenza],[durata],[Scadenza],[Costo]) " &
                                             "VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", pconn)
                    With STcmd.Parameters
                        .AddWithValue("@nsubsistema", Costi_Bt("nsub"))
                        .AddWithValue("@nomesubsistema", Costi_Bt("NomeSubsistema"))
                        .AddWithValue("@ncompo", Costi_Bt("ncompo"))
                        .AddWithValue("@nomecomponente", Costi_Bt("NomeComponente"))
                        .AddWithValue("@nscheda", Costi_Bt("nsche"))
                        .AddWithValue("@NomeScheda", Costi_Bt("NomeSchede"))
                        .AddWithValue("@IDBottoni", Costi_Bt("IDBottoni"))
                        ' Builds a reference from sheet code and button code, e.g. 3 and 5 give
                        ' "3/5".
                        .AddWithValue("@NBottone", Costi_Bt("nsche") & "/" & Costi_Bt("Codice"))
                        .AddWithValue("@titolo", Costi_Bt("Titolo"))
                        .AddWithValue("@descrizione", Costi_Bt("Descrizione"))
                        ' Procedura and Ditta are stored as names looked up from their ids.
                        .AddWithValue("@Procedura", "" & TrovaNome("Tab_Controllo", Val("" & Costi_Bt("Procedura"))))
                        .AddWithValue("@Ditta", "" & TrovaNome("Tab_Ditte", Val("" & Costi_Bt("Ditta"))))
                        ' Trim drops the space when one part is empty. Periodicita 6 with Cadenza
                        ' "mesi" gives "6 mesi", and an empty Periodicita gives just "mesi".
                        .AddWithValue("@Cadenza", Trim("" & Costi_Bt("Periodicita") & " " & Cadenza))
                        .AddWithValue("@durata", Costi_Bt("Durata"))
                        .AddWithValue("@Scadenza", Data_Scadenza)
                        .AddWithValue("@Costo", Costo)
                    End With
                    STcmd.ExecuteNonQuery()
                Catch ex As Exception
                    ' A failing row shows its message and the loop goes on to the next row.
                    MsgBox(ex.Message)
                End Try
            End If
            ' Stop is checked after each row. The rows written so far stay, and the total row
            ' below is still inserted.
            If Com_Esci_C = True Then Exit While
        End While
        Costi_Bt.Close()

        'periodo e totale
        STcmd = New OleDbCommand("INSERT INTO Stampa_Costi ([DataIniziale],[DataFinale],[Totale]) VALUES (?,?,?)", pconn)
        ' Both dates and the total are stored as text in current-culture format. N2 gives two
        ' decimals, e.g. 1234.5 becomes "1,234.50" or "1.234,50".
        STcmd.Parameters.AddWithValue("@DataIniziale", CostiDataIn.ToShortDateString)
        STcmd.Parameters.AddWithValue("@DataFinale", CostiDataFin.ToShortDateString)
        STcmd.Parameters.AddWithValue("@Totale", CostoMan.ToString("N2"))
        STcmd.ExecuteNonQuery()

    End Sub

    '---------------------------------------------------
    '  Stampa in unico file: unisce le relazioni generate, nell'ordine di stampa, in
    '  Opera_Stampa_tot.RTF; poi l'anteprima o il PDF
    '---------------------------------------------------
    Private Sub StampaTotale()
        ' The merged file sits in MyPath, next to the single reports.
        Dim NomeTot As String = MyPath & Opera_Stampa & "_tot.RTF"
        Dim Testo As String = ""
        ' Code page 1252 is used both to read and to write, so characters outside ASCII come back
        ' unchanged.
        Dim Codifica As System.Text.Encoding = System.Text.Encoding.GetEncoding(1252)

        Try
            ' The merge order is fixed here. Names never set and files that no longer exist are
            ' skipped.
            For Each Nome As String In {nome_gen, nome_cost, nome_sint, nome_scon, nome_spre, nome_man, nome_uso, nome_fivi, nome_arve, nome_quar}
                If Nome <> vbNullString AndAlso EsisteFile(Nome) Then
                    ' ogni documento senza la "}" finale
                    Dim Documento As String = System.IO.File.ReadAllText(Nome, Codifica).TrimEnd()
                    ' Cutting at the last } leaves the outer RTF group open, so later documents
                    ' join inside it. The single } added when writing closes it.
                    Documento = MyLeft(Documento, Documento.LastIndexOf("}"))
                    ' The first document keeps its header. Each later one is cut after its first
                    ' line feed, and a "\page" break is put before it. With no line feed, IndexOf
                    ' gives -1, so the whole text is kept.
                    If Testo = "" Then
                        Testo = Documento
                    Else
                        ' i modelli hanno la stessa intestazione nella prima riga: dal secondo si prende il resto
                        Testo = Testo & "\page " & Documento.Substring(Documento.IndexOf(vbLf) + 1)
                    End If
                End If
            Next
            ' When nothing was merged, no file is written and no preview or PDF follows.
            If Testo = "" Then Exit Sub
            System.IO.File.WriteAllText(NomeTot, Testo & "}", Codifica)

            ' Shows the first three characters of the path, such as a drive root, followed by the
            ' file name.
            Lab_InStampa.Text = MyLeft(NomeTot, 3) & " ... \" & Opera_Stampa & "_tot.RTF"
            ProgressBarStampe.Visible = False

            ' Preview and PDF are independent, so both run when both boxes are ticked.
            If Check_preview.Checked = True Then Apri_WordProcessor(NomeTot)
            If Check_pdf.Checked = True Then
                ' il PDF accanto al file unico, scritto da LibreOffice senza interfaccia
                Dim FileTot As String = Replace(NomeTot, "\", "/")
                ' con un profilo a parte, perché non passi a un LibreOffice già aperto (che non lo scriverebbe)
                Dim Profilo As String = "-env:UserInstallation=file://" & Replace(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "MaintPro_pdf"), "\", "/")
                ' LibreOffice writes the PDF under the same base name into the folder of the
                ' merged file. The separate profile lives in the temp folder.
                Dim Conversione As New ProcessStartInfo("libreoffice", Profilo & " --headless --convert-to pdf --outdir """ & System.IO.Path.GetDirectoryName(FileTot) & """ """ & FileTot & """")
                Conversione.UseShellExecute = False
                ' WaitForExit blocks the form until conversion ends. If the program cannot start,
                ' the exception reaches the message below.
                Process.Start(Conversione).WaitForExit()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try

    End Sub

End Class
