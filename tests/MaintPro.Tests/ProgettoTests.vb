Imports System.Reflection
Imports MaintPro

Public Class ProgettoTests

    ''' <summary>
    ''' Creating a project sets the shared globals (file name, connection, print name, opera 1,
    ''' folder path with a trailing separator, window title) and fills the template rows that later
    ''' tests rely on, such as model 8 and the single Fabbricati row.
    ''' </summary>
    <Fact>
    Public Sub NuovoCreaUnProgettoColloSchemaEIDatiFissiDelModello()
        Dim file = NuovoProgettoDiProva()

        Assert.Equal(file, NomeDataBase)
        ' Same checks reference identity, so both globals must hold the one connection object.
        Assert.Same(pconn, MyConn)
        Assert.Equal("prova", Opera_Stampa)
        Assert.Equal(1, Opera)
        Assert.EndsWith(IO.Path.DirectorySeparatorChar, MyPath)
        Assert.Contains(file, Principale().Text)
        Assert.Equal("B_isdi", Valore(file, "select bottone6 from Modelli where PrimaryKey = 8"))
        ' Counts are compared with Long values because count(*) comes back as a 64-bit integer,
        ' and a boxed Integer 6 would not equal it.
        Assert.Equal(6L, Valore(file, "select count(*) from Bottoni"))
        Assert.Equal(1L, Valore(file, "select count(*) from Tab_CL_Requisiti where ID_Req = 1"))
        Assert.Equal(1L, Valore(file, "select count(*) from Fabbricati"))
        Principale().ChiudiProgetto()
    End Sub

    ''' <summary>
    ''' A file that exists but is not a database and a path that does not exist must fail the same
    ''' way: one message, no connection left open, general menu disabled.
    ''' </summary>
    <Fact>
    Public Sub ApriRifiutaUnFileMancanteOCheNonEUnProgetto()
        Dim file = NuovoProgettoDiProva()
        Dim nonProgetto = IO.Path.Combine(IO.Path.GetDirectoryName(file), "testo.mnp")
        IO.File.WriteAllText(nonProgetto, "non sono un database, solo testo qualunque che SQLite rifiuta")

        For Each sbagliato In {nonProgetto, IO.Path.Combine(IO.Path.GetDirectoryName(file), "manca.mnp")}
            ' Starting at True makes the Assert.False below prove that ApriProgetto really
            ' returned False.
            Dim esito As Boolean = True
            Dim testi = Messaggi(Sub() esito = Principale().ApriProgetto(sbagliato))
            Assert.False(esito)
            Assert.Single(testi)
            Assert.StartsWith("Impossibile aprire il progetto", testi(0))
            Assert.Null(pconn)
            Assert.False(Principale().MenuGenerale.Enabled)
        Next
        ' Opening the real project afterwards shows that the failed attempts leave nothing that
        ' blocks a normal open.
        Assert.True(Principale().ApriProgetto(file))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub DatiGeneraliSalvanoIDatiDellOperaUnaDataScrittaEUnaVuota()
        Dim file = NuovoProgettoDiProva()
        ' l'opera che l'Indice ha creato aprendo il progetto nuovo, con l'ID 2 come dopo averne cancellata una
        Principale().ChiudiProgetto()
        ' The project is closed first so the edit goes straight to the file; dates are written as
        ' text in 'yyyy-mm-dd hh:mm:ss' form.
        Esegui(file, "update Fabbricati set IDFabbricato = 2, IDOpera = 'Scuola', datacostru = '2001-02-03 00:00:00', dataristru = '2005-06-07 00:00:00' where IDFabbricato = 1")
        Principale().ApriProgetto(file)

        Principale().MenuGenerale.PerformClick()
        ' Single fails if the menu opened no general form or more than one.
        Dim generale = Principale().MdiChildren.OfType(Of frmGenerale)().Single()
        generale.RTBOpera.Text = "Ampliamento scuola media"
        generale.TBCitta.Text = "Brescia"
        generale.TBProvincia.Text = "BS"
        ' la data come la chiede la casella (gg/mm/aaaa), sul sistema italiano del programma
        generale.TBCos.Text = "15/03/1987"
        generale.TBRis.Text = ""
        ' The exit button saves; values are read back only after a close and reopen, so they come
        ' from the file and not from the still open form.
        generale.TSButtonEsci.PerformClick()

        Principale().ChiudiProgetto()
        Principale().ApriProgetto(file)
        Principale().MenuGenerale.PerformClick()
        generale = Principale().MdiChildren.OfType(Of frmGenerale)().Single()
        Assert.Equal("Ampliamento scuola media", generale.RTBOpera.Text)
        Assert.Equal("Brescia", generale.TBCitta.Text)
        Assert.Equal("BS", generale.TBProvincia.Text)
        Principale().ChiudiProgetto()
        ' An empty date box is stored as a database null; the query needs no filter because the
        ' file holds one Fabbricati row.
        Assert.IsType(Of DBNull)(Valore(file, "select dataristru from Fabbricati"))
        ' VB date literals are month/day, so #3/15/1987# is the day typed above as 15/03/1987.
        Assert.Equal(#3/15/1987#, CDate(Valore(file, "select datacostru from Fabbricati")))
    End Sub

    <Fact>
    Public Sub IlMenuDelTastoDestroAgisceSullaCasellaCliccata()
        Dim menu As New RenvevikContextMenu.RtbContextMenu()
        Dim casella As New RichTextBox With {.Text = "muro portante"}
        Dim altra As New RichTextBox With {.Text = "intatta"}
        ' The popup strip sits in a private field named Menu, read through reflection so its items
        ' can be clicked directly.
        Dim voci As ContextMenuStrip = GetType(RenvevikContextMenu.RtbContextMenu).GetField("Menu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(menu)

        ' A left click must not open the menu.
        menu.Display(casella, New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.False(voci.Visible)
        ' Selects the first five characters, "muro " with its space, which Elimina removes to
        ' leave "portante".
        casella.Select(0, 5)
        ' Right-clicking altra and then casella checks that the menu acts on the box clicked last.
        menu.Display(altra, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        menu.Display(casella, New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.Equal({"Annulla", "Taglia", "Copia", "Incolla", "Elimina", "Seleziona tutto"},
                     voci.Items.OfType(Of ToolStripMenuItem)().Select(Function(v) v.Text).ToArray())
        voci.Items("Elimina").PerformClick()
        Assert.Equal("portante", casella.Text)
        ' Items are looked up by name: "Seleziona" is the name of the item whose text is
        ' "Seleziona tutto".
        voci.Items("Seleziona").PerformClick()
        Assert.Equal("portante", casella.SelectedText)
        Assert.Equal("intatta", altra.Text)
        voci.Close()
    End Sub

    <Fact>
    Public Sub IlJetSqlDelCodicePassaDalSostitutoDiOleDb()
        Dim file = NuovoProgettoDiProva()
        ' Le istruzioni come le manda il codice (frmStampe.13, Indice.5): "Delete * from", un numero
        ' attaccato ad "and", "" come testo vuoto, True/False, "?" legati per posizione.
        Dim esegui = Function(sql As String, valori As Object()) As Object
                         ' The command type is taken from the assembly that defines pconn's type
                         ' and built through reflection, so the calls on cmd are late-bound; every
                         ' parameter gets the same name and only its position ties it to a "?".
                         Dim cmd = Activator.CreateInstance(pconn.GetType().Assembly.GetType("System.Data.OleDb.OleDbCommand"), sql, pconn)
                         For Each v In valori
                             cmd.Parameters.AddWithValue("@x", v)
                         Next
                         Return cmd.ExecuteNonQuery()
                     End Function
        ' One row is seeded in each table so every later statement must report exactly one
        ' affected row.
        esegui("INSERT INTO Subsistemi ([IDFabbricato], [nomesubsistema], [Codice], [fl_st]) VALUES (?,?,?,?)", {1, "Strutture", "Su-01", True})
        esegui("INSERT INTO Tab_Con_RP ([IDTabBot], [KeyID], [fl_stampa]) VALUES (?,?,?)", {12, 7, Nothing})
        esegui("INSERT INTO Stampa_RP_Schede ([IDTabBot], [KeyID]) VALUES (?,?)", {3, 4})

        ' The concatenation yields UPDATE Subsistemi SET Codice = "" , fl_st = False WHERE
        ' IDsubsistema=1; with a double-quoted empty string and the word False.
        Assert.Equal(1, esegui("UPDATE Subsistemi SET Codice = " & Chr(34) & Chr(34) & " , fl_st = " & False & " WHERE IDsubsistema=" & 1 & ";", {}))
        ' Built as "... IDTabBot = 12and KeyID = 7", with no space before and.
        Assert.Equal(1, esegui("DELETE FROM Tab_Con_RP WHERE IDTabBot = " & 12 & "and KeyID = " & 7, {}))
        Assert.Equal(1, esegui("Delete * from Stampa_RP_Schede", {}))
        Assert.Equal("", Valore(file, "select Codice from Subsistemi"))
        Assert.Equal(False, Valore(file, "select fl_st from Subsistemi"))
        ' Both tables must end empty, so the two counts added together must give zero.
        Assert.Equal(0L, Valore(file, "select count(*) from Tab_Con_RP") + Valore(file, "select count(*) from Stampa_RP_Schede"))
        Principale().ChiudiProgetto()
    End Sub

End Class
