Imports System.Reflection
Imports MaintPro

''' <summary>
''' L'indice del progetto (Indice) come lo apre il programma dopo Progetto > Nuovo o Apri: un
''' test per lavoro, poi le regole su cui poggiano.
''' </summary>
Public Class IndiceTests

#Region "Aiuti"
    ''' <summary>
    ''' A function instead of a cached field: the My.Forms property hands back a new Indice once the
    ''' previous one has been disposed, so each call reaches the form that is current after a close
    ''' and reopen.
    ''' </summary>
    Private Function Ind() As Indice
        Return MaintPro.My.MyProject.Forms.Indice
    End Function

    ''' <summary>Un progetto nuovo con le righe date, riaperto perché l'indice le legga.</summary>
    Private Function ProgettoCon(ByVal ParamArray sql() As String) As String
        ' The rows are written into the closed file after it is created, and the project is then
        ' reopened through ApriProgetto so the index loads them. The reopen goes through Messaggi,
        ' like every call here that may show a message.
        Dim file = NuovoProgettoDiProva()
        Esegui(file, sql)
        Messaggi(Sub() Principale().ApriProgetto(file))
        Return file
    End Function

    ' Un subsistema (1), il suo componente (1) e una scheda (1), con la sua voce di Fine Vita (1)
    Private ReadOnly Base As String() = {
        "insert into Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) values (1, 'Strutture', 0, 1)",
        "insert into Componenti (IDFabbricato, IDSubsistema, nomecomponente, IDModello, idinserimento) values (1, 1, 'Pilastri', 8, 1)",
        "insert into Schede (IDFabbricato, IDComponente, nomeschede, idinserimento) values (1, 1, 'Pilastro in c.a.', 1)",
        "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo, Ditta, Procedura, Periodicita, Durata) values (1, 'B_isdi', 'Fine Vita', 0, 0, '0', 0)"}

    Private Function Nodo(ByVal tv As TreeView, ByVal chiave As String) As TreeNode
        ' Find searches every level by node Name, such as "1 IDSub" or "B_cont". A missing key
        ' makes the (0) index throw, so the test fails right there.
        Return tv.Nodes.Find(chiave, True)(0)
    End Function

    ''' <summary>Il clic (o il doppio clic) dell'utente su un nodo.</summary>
    Private Sub Clic(ByVal tv As TreeView, ByVal n As TreeNode, Optional ByVal doppio As Boolean = False)
        ' SelectedNode is set before the events are raised, because the form's handlers can read
        ' the selected node. The click events are raised through their protected On* methods,
        ' since the TreeView has no public way to fire them.
        tv.SelectedNode = n
        Evento(tv, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 1, 0, 0))
        If doppio Then Evento(tv, "OnNodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 2, 0, 0))
    End Sub

    Private Sub Evento(ByVal c As Object, ByVal metodo As String, ByVal e As EventArgs)
        Dim t As Type = c.GetType()
        ' Climbs from the runtime type to the nearest type that itself declares the non-public
        ' method; DeclaredOnly keeps each lookup to a single level. If no type declares it, t
        ' becomes Nothing and the loop throws.
        While t.GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly) Is Nothing
            t = t.BaseType
        End While
        t.GetMethod(metodo, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Invoke(c, {e})
    End Sub

    ''' <summary>Apre il pannello della scheda 1 e la voce (di tipo idBottoni) che vi aggiunge.</summary>
    Private Function NuovaVoce(ByVal idBottoni As String) As TreeNode
        ' A double click on scheda 1 opens its panel and fills TVCompoI. The group node is found
        ' by idBottoni and selected, TSPCompoAdd adds a voce to it, and the new voce is taken as
        ' the group's last child, then selected so its page shows.
        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDSche"), True)
        Dim gruppo = Nodo(Ind().TVCompoI, idBottoni)
        Clic(Ind().TVCompoI, gruppo)
        Ind().TSPCompoAdd.PerformClick()
        Dim voce = gruppo.Nodes(gruppo.Nodes.Count - 1)
        Clic(Ind().TVCompoI, voce)
        Return voce
    End Function

    ''' <summary>Apre una finestra modale con l'azione e, appena compare, ci lavora con dentro.</summary>
    Private Sub ConDialogo(Of T As Form)(ByVal apri As Action, ByVal dentro As Action(Of T))
        ' fatto makes dentro run only once. It is also the final proof that the dialog was found
        ' while apri was still waiting.
        Dim fatto As Boolean = False
        Dim visto As Boolean = False
        ' apri does not return while the modal form is open, so the work is done from timer ticks
        ' that run inside that modal loop.
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault()
                                   If f Is Nothing OrElse Not f.Visible OrElse fatto Then Exit Sub
                                   ' un giro ancora, perché la finestra finisca di caricarsi
                                   If Not visto Then
                                       visto = True
                                       Exit Sub
                                   End If
                                   ' fatto is set and the timer stopped before dentro runs, so a
                                   ' slow dentro cannot be entered again by a later tick.
                                   fatto = True
                                   timer.Stop()
                                   Try
                                       dentro(f)
                                   Finally
                                       ' Closing in Finally lets the modal call in apri return
                                       ' even when dentro throws; otherwise apri would never come
                                       ' back.
                                       f.Close()
                                   End Try
                               End Sub
        timer.Start()
        apri()
        ' The timer is disposed after apri, when the dialog has closed. If apri returned without
        ' the form ever showing, fatto is still False and the assertion fails.
        timer.Dispose()
        Assert.True(fatto)
    End Sub

    ''' <summary>
    ''' Scrive le coppie (descrizione, codice) nella griglia come l'utente: nella riga vuota in
    ''' fondo, Tab tra le due celle, Invio, poi un clic sulla riga vuota che segue.
    ''' </summary>
    Private Sub Scrivi(ByVal griglia As DataGridView, ByVal ParamArray valori() As String)
        ' ProcessDialogKey is protected on DataGridView; reflection lets the test send Tab and
        ' Enter as if typed.
        Dim tasto = GetType(DataGridView).GetMethod("ProcessDialogKey", BindingFlags.NonPublic Or BindingFlags.Instance)
        For n = 0 To valori.Length - 1
            ' Even positions start a new pair: the current cell moves to column index 1 of the
            ' last row, the empty row for new entries. For the pair "A vista", "AV": n=0 types "A
            ' vista" there and presses Tab; n=1 types "AV" into the cell Tab moved to and presses
            ' Enter.
            If n Mod 2 = 0 Then griglia.CurrentCell = griglia.Rows(griglia.RowCount - 1).Cells(1)
            ' BeginEdit(True) selects the cell's text, so setting EditingControl.Text replaces
            ' whatever the cell held.
            griglia.BeginEdit(True)
            griglia.EditingControl.Text = valori(n)
            tasto.Invoke(griglia, {If(n Mod 2 = 0, Keys.Tab, Keys.Enter)})
        Next
    End Sub
#End Region

#Region "Lavori (I1-I18)"
    <Fact>
    Public Sub I01_AprireIlProgettoMostraLOperaEIlSuoAlberoInOrdine()
        Dim file = NuovoProgettoDiProva()
        ' The index opens as an MDI child of the main window.
        Assert.Same(Principale(), Ind().MdiParent)
        Assert.Equal("- Nuova Opera -", Ind().TVIndice.Nodes(0).Text)
        Principale().ChiudiProgetto()
        ' The default opera title is already in the file after the project is closed.
        Assert.Equal("- Nuova Opera -", Valore(file, "select IDOpera from Fabbricati where IDFabbricato = 1"))

        ' 'Impianti' is inserted second but has idinserimento 0, against 1 for 'Strutture'. The
        ' expected order "Impianti", "Strutture" shows that children are sorted by idinserimento,
        ' not by row key.
        file = ProgettoCon(Base(0), Base(1), Base(2),
                           "insert into Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) values (1, 'Impianti', 0, 0)")
        Dim opera = Ind().TVIndice.Nodes(0)
        Assert.Equal({"Impianti", "Strutture"}, opera.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
        Assert.Equal("Pilastro in c.a.", Nodo(Ind().TVIndice, "1 IDComp").Nodes(0).Text)
        ' A node's Tag holds the name of the table it comes from.
        Assert.Equal("Schede", Nodo(Ind().TVIndice, "1 IDSche").Tag)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I03_IlFiltroMostraSoloISubsistemiDelTipo()
        ' 'Giardino' has Vuoto 2 and is the only subsystem shown with filter index 2; 'Strutture',
        ' with Vuoto 0, is hidden.
        Dim file = ProgettoCon(Base(0), "insert into Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) values (1, 'Giardino', 2, 2)")
        Ind().TSPFiltro.SelectedIndex = 2
        Assert.Equal("PROGETTO (Opere Verdi)", Ind().LabelIndice.Text)
        Assert.Equal({"Giardino"}, Ind().TVIndice.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())

        ' With filter index 1 no subsystem qualifies. The one message is shown and the label goes
        ' back to plain "PROGETTO".
        Dim testi = Messaggi(Sub() Ind().TSPFiltro.SelectedIndex = 1)
        Assert.Equal({"Il progetto non contiene elementi strutturali!"}, testi)
        Assert.Equal("PROGETTO", Ind().LabelIndice.Text)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I04_NuovaOpera()
        Dim file = NuovoProgettoDiProva()
        Ind().TSPAddOpera.PerformClick()
        ' The new opera becomes a second root node with key 2.
        Assert.Equal({"1 IDOpera", "2 IDOpera"}, Ind().TVIndice.Nodes.Cast(Of TreeNode).Select(Function(n) n.Name).ToArray())
        Principale().ChiudiProgetto()
        Assert.Equal("- Nuova Opera -", Valore(file, "select IDOpera from Fabbricati where IDFabbricato = 2"))
    End Sub

    <Fact>
    Public Sub I05_NuoviSubsistemaComponenteEScheda()
        Dim file = NuovoProgettoDiProva()
        Dim tv = Ind().TVIndice
        ' Each add needs its parent selected first: the opera for a subsystem, the subsystem for a
        ' component, the component for a scheda. In an empty project each new row gets key 1.
        Clic(tv, tv.Nodes(0))
        Ind().TSPAddSub.PerformClick()
        Clic(tv, Nodo(tv, "1 IDSub"))
        Ind().TSPAddCompo.PerformClick()
        Clic(tv, Nodo(tv, "1 IDComp"))
        Ind().TSPAddScheda.PerformClick()

        Assert.Equal("- Nuova Scheda -", Nodo(tv, "1 IDSche").Text)
        Assert.Equal("- Nuovo Componente -", Nodo(tv, "1 IDSche").Parent.Text)
        Assert.Equal("1|- Nuovo Sub Sistema -|1", Valore(file, "select IDFabbricato || '|' || nomesubsistema || '|' || idinserimento from Subsistemi"))
        ' A new component is stored with IDModello 8.
        Assert.Equal("1|1|- Nuovo Componente -|8", Valore(file, "select IDFabbricato || '|' || IDSubsistema || '|' || nomecomponente || '|' || IDModello from Componenti"))
        Assert.Equal("1|1|- Nuova Scheda -|1", Valore(file, "select IDFabbricato || '|' || IDComponente || '|' || nomeschede || '|' || idinserimento from Schede"))
        ' la scheda nuova ha la sua voce di Fine Vita
        Assert.Equal("Fine Vita", Valore(file, "select Titolo from Tab_Bottoni where IDSchede = 1 and IDBottoni = 'B_isdi'"))

        ' senza un subsistema scelto il componente non si aggiunge
        Clic(tv, tv.Nodes(0))
        ' With the opera selected instead of a subsystem, the component add is refused with one
        ' message.
        Assert.Equal({"Non è stato selezionato alcun Sub Sistema"}, Messaggi(Sub() Ind().TSPAddCompo.PerformClick()))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I06_CancellaLaSchedaScelta()
        ' Base is passed whole as the ParamArray.
        Dim file = ProgettoCon(Base)
        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDSche"))
        ' The deletion is confirmed with DialogResult.Yes passed to Messaggi. The one message
        ' names the scheda.
        Dim testi = Messaggi(Sub() Ind().TSPDel.PerformClick(), DialogResult.Yes)
        Assert.Single(testi)
        Assert.Contains("Pilastro in c.a.", testi(0))
        Assert.Empty(Ind().TVIndice.Nodes.Find("1 IDSche", True))
        ' The scheda's Fine Vita voce in Tab_Bottoni goes with it, so the sum of both counts is 0,
        ' while its component stays.
        Assert.Equal(0L, Valore(file, "select count(*) from Schede") + Valore(file, "select count(*) from Tab_Bottoni"))
        Assert.Equal(1L, Valore(file, "select count(*) from Componenti"))

        ' con No non si cancella niente
        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDComp"))
        ' With No as the answer, the component and its row stay.
        Messaggi(Sub() Ind().TSPDel.PerformClick(), DialogResult.No)
        Assert.Equal(1L, Valore(file, "select count(*) from Componenti"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I07_SuEGiuScambianoLOrdineNelDatabase()
        Dim file = ProgettoCon(Base(0), "insert into Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) values (1, 'Impianti', 0, 2)")
        Dim tv = Ind().TVIndice
        ' 'Impianti' (key 2, idinserimento 2) is moved up past 'Strutture' (key 1, idinserimento
        ' 1). The two idinserimento values are swapped in the file, so Impianti gets 1 and
        ' Strutture 2.
        Clic(tv, Nodo(tv, "2 IDSub"))
        Ind().TSPSu.PerformClick()
        Assert.Equal("Impianti", tv.Nodes(0).Nodes(0).Text)
        Assert.Equal(1L, Valore(file, "select idinserimento from Subsistemi where IDSubsistema = 2"))
        Assert.Equal(2L, Valore(file, "select idinserimento from Subsistemi where IDSubsistema = 1"))

        ' "2 IDSub" is still selected, so Giu moves it back and the values are swapped again.
        Ind().TSPGiu.PerformClick()
        Assert.Equal("Strutture", tv.Nodes(0).Nodes(0).Text)
        Assert.Equal(2L, Valore(file, "select idinserimento from Subsistemi where IDSubsistema = 2"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I08_EspandiComprimiESpunte()
        ProgettoCon(Base)
        Dim tv = Ind().TVIndice
        Ind().TSPComprimi.PerformClick()
        ' Comprimi collapses the root, and Espandi expands down to the component. TSPCheck toggles
        ' the checkboxes on and off.
        Assert.False(tv.Nodes(0).IsExpanded)
        Ind().TSPEsp.PerformClick()
        Assert.True(Nodo(tv, "1 IDComp").IsExpanded)
        Ind().TSPCheck.PerformClick()
        Assert.True(tv.CheckBoxes)
        Ind().TSPCheck.PerformClick()
        Assert.False(tv.CheckBoxes)
        ' l'albero disegna da sé i nodi (DrawNode): quello scelto su fondo verde chiaro
        tv.SelectedNode = Nodo(tv, "1 IDSub")
        Using bmp As New Drawing.Bitmap(tv.Width, tv.Height)
            tv.DrawToBitmap(bmp, New Drawing.Rectangle(0, 0, tv.Width, tv.Height))
            ' The row two pixels below the selected node's top edge is scanned across the whole
            ' width. Somewhere on it the LightGreen fill must appear.
            Assert.Contains(Drawing.Color.LightGreen.ToArgb(), Enumerable.Range(0, bmp.Width).Select(Function(x) bmp.GetPixel(x, tv.SelectedNode.Bounds.Top + 2).ToArgb()))
        End Using
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I09_CercaTestoSceglieIlNodoSuccessivo()
        ' Two schede begin with "Pilastro", so the search has more than one later match to step
        ' through.
        ProgettoCon(Base(0), Base(1), Base(2), "insert into Schede (IDFabbricato, IDComponente, nomeschede, idinserimento) values (1, 1, 'Pilastro in acciaio', 2)")
        Ind().TSPCerca.PerformClick()
        Dim cerca = Principale().MdiChildren.OfType(Of frmCercaTesto)().Single()
        Assert.Equal("Cerca testo in Progetto", cerca.Text)
        ' The search window is an MDI child of the main form and keeps the index as Fchiamante.
        Assert.Same(Ind(), cerca.Fchiamante)

        ' The upper-case "PILASTR" still matches, so the comparison ignores case.
        cerca.TBCerca.Text = "PILASTR"
        cerca.BTNTrova.PerformClick()
        ' The first hit is the component 'Pilastri'. Each further click moves to the next match,
        ' so the third reaches 'Pilastro in acciaio'.
        Assert.Equal("Pilastri", Ind().TVIndice.SelectedNode.Text)
        cerca.BTNTrova.PerformClick()
        cerca.BTNTrova.PerformClick()
        Assert.Equal("Pilastro in acciaio", Ind().TVIndice.SelectedNode.Text)
        ' GbNodePro is left on the node the last search found.
        Assert.Same(Nodo(Ind().TVIndice, "2 IDSche"), GbNodePro)

        cerca.TBCerca.Text = "trave"
        ' A text with no match gives the one "Testo non trovato!" message.
        Assert.Equal({"Testo non trovato!"}, Messaggi(Sub() cerca.BTNTrova.PerformClick()))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I10_IlDoppioClicApreIlPannelloEIlNomeCambiatoResta()
        Dim file = ProgettoCon(Base)
        Dim tv = Ind().TVIndice
        ' A double click opens the subsystem panel, with its title in TSLCar.
        Clic(tv, Nodo(tv, "1 IDSub"), True)
        Assert.Equal("SUBSISTEMA: Strutture", Ind().TSLCar.Text)
        Ind().TBTitolo.Text = "Strutture portanti"
        Ind().RTBOperaDes.Text = "Telaio in c.a."
        ' Losing focus on the title is what renames the node in the tree.
        Evento(Ind().TBTitolo, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("Strutture portanti", Nodo(tv, "1 IDSub").Text)
        ' TSPOperaEsci writes the panel's title and description to Subsistemi.
        Ind().TSPOperaEsci.PerformClick()
        Assert.Equal("Strutture portanti|Telaio in c.a.", Valore(file, "select nomesubsistema || '|' || descrizione from Subsistemi"))

        Clic(tv, Nodo(tv, "1 IDSche"), True)
        Assert.Equal("SCHEDA: Pilastro in c.a.", Ind().TSCompoLabel.Text)
        Ind().TBTitoloS.Text = "Pilastro"
        Ind().RTBSchedeUso.Text = "Non caricare oltre il previsto"
        ' For a scheda, the title's LostFocus renames the node.
        Evento(Ind().TBTitoloS, "OnLostFocus", EventArgs.Empty)
        ' Clicking another node in the index tree saves the scheda panel, including usocorretto.
        Clic(tv, Nodo(tv, "1 IDOpera"))
        Assert.Equal("Pilastro|Non caricare oltre il previsto", Valore(file, "select nomeschede || '|' || usocorretto from Schede"))
        Assert.Equal("Pilastro", Nodo(tv, "1 IDSche").Text)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I11_IlControlloConDittaProceduraECadenzaSiSalva()
        ' Tab_Ditte has the single row 3 and Tab_Controllo the single row 5. Index 0 of each combo
        ' is therefore that row, and Ditta 3 and Procedura 5 are what the file must hold.
        Dim file = ProgettoCon(Base.Concat({"insert into Tab_Ditte (ID, Descrizione) values (3, 'Edil Rossi')",
                                            "insert into Tab_Controllo (ID, Descrizione) values (5, 'Controllo a vista')"}).ToArray())
        Dim voce = NuovaVoce("B_cont")
        Dim i = Ind()
        Assert.True(i.TLPBot5.Visible)
        ' le righe fisse del pannello, ridotte con la form, lasciano posto alla descrizione
        Assert.True(i.RTBBot5Des.Height > 50)
        i.TBBot5Nome.Text = "Verifica fessure"
        i.RTBBot5Des.Text = "Controllo visivo"
        ' Cadence index 2 is stored as the text "Mesi". Period 6, duration 1 and cost "120" go
        ' into Periodicita, Durata and Costo.
        i.ComboBox5Cad.SelectedIndex = 2
        i.NumericUpDown5Per.Value = 6
        i.NumericUpDown5Dur.Value = 1
        i.TBBot5Euro.Text = "120"
        i.ComboBox5Ditta.SelectedIndex = 0
        ' Each combo's choice is committed on LostFocus, so that event is raised after each
        ' selection.
        Evento(i.ComboBox5Ditta, "OnLostFocus", EventArgs.Empty)
        i.ComboBox5Pro.SelectedIndex = 0
        Evento(i.ComboBox5Pro, "OnLostFocus", EventArgs.Empty)
        ' un'altra voce e poi di nuovo questa: i valori restano i suoi
        Clic(i.TVCompoI, Nodo(i.TVCompoI, "B_isdi").Nodes(0))
        Clic(i.TVCompoI, voce)
        Assert.Equal("Mesi", i.ComboBox5Cad.Text)
        Assert.Equal("Edil Rossi", i.ComboBox5Ditta.Text)
        ' Clicking the opera in the index tree saves the open voce before the file is read.
        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDOpera"))
        Assert.Equal("Verifica fessure|Controllo visivo|3|5|6|1|Mesi|120",
                     Valore(file, "select Titolo || '|' || Descrizione || '|' || Ditta || '|' || Procedura || '|' || Periodicita || '|' || Durata || '|' || Cadenza || '|' || Costo from Tab_Bottoni where IDBottoni = 'B_cont'"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I11_RequisitoConClasseEFineVitaConCodiceCER()
        Dim file = ProgettoCon(Base.Concat({"insert into Tab_CL_Requisiti (ID_Req, Descrizione) values (2, 'Sicurezza')"}).ToArray())
        Dim i = Ind()
        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDComp"), True)
        ' "4 IDBot" is the requirements group in the component's panel; requirements go to
        ' Des_componenti with bottone 'bot4'.
        Dim requisiti = Nodo(i.TVCompoI, "4 IDBot")
        Clic(i.TVCompoI, requisiti)
        i.TSPCompoAdd.PerformClick()
        Clic(i.TVCompoI, requisiti.Nodes(0))
        i.TBBot3Nome.Text = "Resistenza meccanica"
        i.RTBBot4Prest.Text = "Carichi di progetto"
        ' A click on CheckBBot3Man is stored as mm = 1.
        Evento(i.CheckBBot3Man, "OnClick", EventArgs.Empty)
        ' The class is chosen by its value "2", the key of the 'Sicurezza' row in
        ' Tab_CL_Requisiti, and takes effect on SelectionChangeCommitted.
        i.ComboBox3ClReq.SelectedValue = "2"
        Evento(i.ComboBox3ClReq, "OnSelectionChangeCommitted", EventArgs.Empty)
        Evento(i.TBBot3Nome, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("Resistenza meccanica", requisiti.Nodes(0).Text)

        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDSche"), True)
        Clic(i.TVCompoI, Nodo(i.TVCompoI, "B_isdi").Nodes(0))
        ' The Fine Vita voce shows page 7. Index 1 of ComboBox7Vita is stored as Procedura 1, and
        ' the CER code ends up in Periodicita.
        Assert.True(i.TLPBot7.Visible)
        i.ComboBox7Vita.SelectedIndex = 1
        Evento(i.ComboBox7Vita, "OnLostFocus", EventArgs.Empty)
        i.TBBot7CER.Text = "17 01 01"
        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDOpera"))
        Assert.Equal("Resistenza meccanica|Carichi di progetto|1|2", Valore(file, "select Titolo || '|' || prestazioni || '|' || mm || '|' || classe_req from Des_componenti where bottone = 'bot4'"))
        Assert.Equal("1|17 01 01", Valore(file, "select Procedura || '|' || Periodicita from Tab_Bottoni where IDBottoni = 'B_isdi'"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I12_RequisitiEAnomalieSiColleganoAlControllo()
        ' Row keys: Des_componenti 1 is 'Resistenza'. Tab_Bottoni 1 is the Fine Vita voce from
        ' Base and 2 the anomaly 'Fessure'; the new control added below gets the next key.
        Dim file = ProgettoCon(Base.Concat({
            "insert into Des_componenti (IDComponente, bottone, Titolo, classe_req) values ('1', 'bot4', 'Resistenza', 0)",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_anom', 'Fessure')"}).ToArray())
        Dim voce = NuovaVoce("B_cont")
        Dim i = Ind()
        ' BTNRight5 moves to the page that links requirements and anomalies to the control.
        i.BTNRight5.PerformClick()
        Assert.Equal("Resistenza", i.ComboBox6Req.Items(0).Value)
        i.ComboBox6Req.SelectedIndex = 0
        Evento(i.ComboBox6Req, "OnSelectionChangeCommitted", EventArgs.Empty)
        i.ComboBox6An.SelectedIndex = 0
        Evento(i.ComboBox6An, "OnSelectionChangeCommitted", EventArgs.Empty)
        ' Val takes the number at the start of the voce's node name, which is its Tab_Bottoni key.
        Dim controllo = Val(voce.Name)
        Assert.Equal(1L, Valore(file, "select count(*) from Tab_Con_RP where IDTabBot = " & controllo & " and KeyID = 1"))
        ' Linking the first anomaly writes KeyID 2, the key of 'Fessure' in Tab_Bottoni.
        Assert.Equal(1L, Valore(file, "select count(*) from Tab_Con_AN where IDTabBot = " & controllo & " and KeyID = 2"))

        ' il requisito va in stampa quando è spuntato
        i.ListView6Req.Items(0).Checked = True
        ' The check is saved on LostFocus, and fl_stampa reads back as True.
        Evento(i.ListView6Req, "OnLostFocus", EventArgs.Empty)
        Assert.Equal(True, Valore(file, "select fl_stampa from Tab_Con_RP"))

        i.ListView6An.Items(0).Selected = True
        ' Removing the selected anomaly link deletes its Tab_Con_AN row and the list item.
        i.BTN6DelAn.PerformClick()
        Assert.Equal(0L, Valore(file, "select count(*) from Tab_Con_AN"))
        Assert.Empty(i.ListView6An.Items)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I13_AggiungiECancellaUnaVoce()
        Dim file = ProgettoCon(Base)
        Dim voce = NuovaVoce("B_anom")
        Dim i = Ind()
        Assert.True(i.TLPBot1.Visible)
        i.TBBot1Nome.Text = "Fessure"
        ' Losing focus on the name renames the voce node.
        Evento(i.TBBot1Nome, "OnLostFocus", EventArgs.Empty)
        Assert.Equal("Fessure", voce.Text)
        ' Clicking the voce again is what brings the title into the file.
        Clic(i.TVCompoI, voce)
        Assert.Equal("Fessure", Valore(file, "select Titolo from Tab_Bottoni where IDBottoni = 'B_anom'"))

        Dim testi = Messaggi(Sub() i.TSPCompoDel.PerformClick(), DialogResult.Yes)
        Assert.Contains("Fessure", testi(0))
        ' The deleted voce node is removed from its tree, so its TreeView is Nothing.
        Assert.Null(voce.TreeView)
        ' The row is checked as gone only after the opera is clicked.
        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDOpera"))
        Assert.Equal(0L, Valore(file, "select count(*) from Tab_Bottoni where IDBottoni = 'B_anom'"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I14_LImmagineDellaSchedaSiCaricaESiToglie()
        Dim file = ProgettoCon(Base)
        Dim png = IO.Path.Combine(IO.Path.GetDirectoryName(file), "pilastro.png")
        ' A 16×8 PNG with one red pixel at (3, 2) is the image the panel loads, and the pixel is
        ' read back later.
        Using bmp As New Drawing.Bitmap(16, 8)
            bmp.SetPixel(3, 2, Drawing.Color.Red)
            bmp.Save(png, Drawing.Imaging.ImageFormat.Png)
        End Using
        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDSche"), True)
        Assert.True(Ind().TSPCompoImm.Visible)
        ' Empty means loading the image raised no message.
        Assert.Empty(Messaggi(Sub() ConDialogo(Of frmImmagine)(Sub() Ind().TSPCompoImm.PerformClick(), Sub(f) f.CaricaFile(png))))
        ' il campo, letto e riscritto con FilePut come fanno le stampe, ridà il file
        Dim cmd = Activator.CreateInstance(pconn.GetType().Assembly.GetType("System.Data.OleDb.OleDbCommand"), "select immagine from Schede", pconn)
        Dim copia = png & ".copia"
        FileOpen(1, copia, OpenMode.Binary)
        ' The field is written as a String with FilePut in Binary mode, the way the printouts do
        ' it, and the resulting bytes must equal the original PNG.
        FilePut(1, CStr(cmd.ExecuteScalar()))
        FileClose(1)
        Assert.Equal(IO.File.ReadAllBytes(png), IO.File.ReadAllBytes(copia))

        Dim rosso As Integer
        Assert.Empty(Messaggi(Sub() ConDialogo(Of frmImmagine)(Sub() Ind().TSPCompoImm.PerformClick(),
                                   Sub(f)
                                       ' The pixel is read before BTNRimuovi clears the picture,
                                       ' and checked once the dialog has closed.
                                       rosso = CType(f.PBImmagine.Image, Drawing.Bitmap).GetPixel(3, 2).ToArgb()
                                       f.BTNRimuovi.PerformClick()
                                       Assert.Null(f.PBImmagine.Image)
                                   End Sub)))
        Assert.Equal(Drawing.Color.Red.ToArgb(), rosso)
        ' After removal, the image field is DBNull.
        Assert.IsType(Of DBNull)(Valore(file, "select immagine from Schede"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I15_AlberoDelleVociEspandiComprimiESpunte()
        ProgettoCon(Base)
        Dim i = Ind()
        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDSche"), True)
        ' Comprimi and Espandi work the same way on the voci tree: the root collapses, then
        ' everything down to the Fine Vita group expands.
        i.TSPCompoComprimi.PerformClick()
        Assert.False(i.TVCompoI.Nodes(0).IsExpanded)
        i.TSPCompoEsp.PerformClick()
        Assert.True(Nodo(i.TVCompoI, "B_isdi").IsExpanded)
        i.TSPCompoCheck.PerformClick()
        Assert.True(i.TVCompoI.CheckBoxes)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I16_TabelleDitteControlliClassiEElencoCER()
        Dim file = ProgettoCon(Base)
        NuovaVoce("B_cont")
        Dim i = Ind()
        ' Two pairs typed into each table show up in the combos right after the dialog closes, in
        ' the order they were written.
        ConDialogo(Of frmDitte)(Sub() i.BTN5Ditte.PerformClick(), Sub(f) Scrivi(f.DGVDitte, "Edil Rossi", "ER", "Idro Bianchi", "IB"))
        Assert.Equal({"Edil Rossi", "Idro Bianchi"}, i.ComboBox5Ditta.Items.Cast(Of Object).Select(Function(v) v.Value).ToArray())
        ConDialogo(Of frmControlli)(Sub() i.BTN5An.PerformClick(), Sub(f) Scrivi(f.DGVControlli, "A vista", "AV", "Strumentale", "ST"))
        Assert.Equal({"A vista", "Strumentale"}, i.ComboBox5Pro.Items.Cast(Of Object).Select(Function(v) v.Value).ToArray())
        Assert.Equal("Edil Rossi ER,Idro Bianchi IB|A vista AV,Strumentale ST", Valore(file, "select (select group_concat(Descrizione || ' ' || Codice) from Tab_Ditte) || '|' || (select group_concat(Descrizione || ' ' || Codice) from Tab_Controllo)"))

        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDComp"), True)
        Clic(i.TVCompoI, Nodo(i.TVCompoI, "4 IDBot"))
        i.TSPCompoAdd.PerformClick()
        Clic(i.TVCompoI, Nodo(i.TVCompoI, "4 IDBot").Nodes(0))
        ConDialogo(Of frmCLRequisiti)(Sub() i.BTNReq.PerformClick(), Sub(f) Scrivi(f.DGVRequisiti, "Benessere", "B", "Fruibilità", "F"))
        ' The classes already held 'Non definita', which is listed last in the combo but comes
        ' first in the table. ifnull and trim turn its empty ClEsigenza into "Non definita" with
        ' no trailing space.
        Assert.Equal({"Benessere", "Fruibilità", "Non definita"}, i.ComboBox3ClReq.Items.Cast(Of Object).Select(Function(v) CStr(v.Value)).ToArray())
        Assert.Equal("Non definita,Benessere B,Fruibilità F", Valore(file, "select group_concat(trim(Descrizione || ' ' || ifnull(ClEsigenza, ''))) from Tab_CL_Requisiti"))

        ' l'elenco CER si apre col programma dei PDF (qui un sostituto di xdg-open che annota il file)
        Dim cartella = IO.Path.GetDirectoryName(file)
        ' A shell script named xdg-open writes its first argument to a file named aperto. It is
        ' made executable and put first on PATH, so the CER list is opened by it instead of a PDF
        ' viewer.
        IO.File.WriteAllText(IO.Path.Combine(cartella, "xdg-open"), "#!/bin/sh" & vbLf & "echo ""$1"" > " & cartella & "/aperto" & vbLf)
        Process.Start("chmod", "+x " & cartella & "/xdg-open").WaitForExit()
        Dim percorso = Environment.GetEnvironmentVariable("PATH")
        Environment.SetEnvironmentVariable("PATH", cartella & ":" & percorso)
        Try
            Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDSche"), True)
            Clic(i.TVCompoI, Nodo(i.TVCompoI, "B_isdi").Nodes(0))
            Assert.Empty(Messaggi(Sub() i.BTN7CER.PerformClick()))
            Dim attesa = Stopwatch.StartNew()
            ' The script runs as a separate process, so the test polls for its output for up to 5
            ' seconds.
            While Not IO.File.Exists(cartella & "/aperto") And attesa.ElapsedMilliseconds < 5000
                Threading.Thread.Sleep(50)
            End While
        Finally
            ' PATH is restored in Finally even when the click or the wait fails.
            Environment.SetEnvironmentVariable("PATH", percorso)
        End Try
        Assert.EndsWith("CODICI_CER.pdf", IO.File.ReadAllText(cartella & "/aperto").Trim())
        ' The path handed to the opener ends in CODICI_CER.pdf and names a file that exists.
        Assert.True(IO.File.Exists(IO.File.ReadAllText(cartella & "/aperto").Trim()))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I17_EsciSalvaQuelloCheStaNelPannello()
        Dim file = ProgettoCon(Base)
        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDOpera"), True)
        Assert.Equal("CORPO D'OPERA: - Nuova Opera -", Ind().TSLCar.Text)
        Ind().TBTitolo.Text = "Scuola media"
        Ind().RTBOperaDes.Text = "Edificio scolastico"
        ' TSPEsci saves the opera panel and closes the index, which leaves the main form with no
        ' MDI children.
        Ind().TSPEsci.PerformClick()
        Assert.Empty(Principale().MdiChildren)
        Assert.Equal("Scuola media|Edificio scolastico", Valore(file, "select IDOpera || '|' || descrizione from Fabbricati"))

        ' e lo rivede chi riapre il progetto
        Messaggi(Sub() Principale().ApriProgetto(file))
        ' After reopening, the root node shows the saved title.
        Assert.Equal("Scuola media", Ind().TVIndice.Nodes(0).Text)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub I18_IlTastoDestroApreIlMenuSullaCasellaCliccata()
        ProgettoCon(Base)
        Dim i = Ind()
        ' The private field myRTBcmenu of Indice holds the shared RtbContextMenu. Its private
        ' fields Casella and Menu are the last box clicked and the menu strip that is shown.
        Dim menu = GetType(Indice).GetField("myRTBcmenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(i)
        Dim casella = GetType(RenvevikContextMenu.RtbContextMenu).GetField("Casella", BindingFlags.NonPublic Or BindingFlags.Instance)
        Dim voci As ContextMenuStrip = GetType(RenvevikContextMenu.RtbContextMenu).GetField("Menu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(menu)
        For Each rtb In {i.RTBBot1Des, i.RTBBot2Luogo, i.RTBBot2Pro, i.RTBBot3Des, i.RTBBot4Liv, i.RTBBot4Norm,
                         i.RTBBot4Prest, i.RTBBot5Des, i.RTBBot7Des, i.RTBOperaDes, i.RTBSchedeDes, i.RTBSchedeUso}
            ' A right-button mouse-down on each RichTextBox must make that box the menu's Casella.
            Evento(rtb, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 4, 4, 0))
            Assert.Same(rtb, casella.GetValue(menu))
            ' The menu is closed before the next box is tried.
            voci.Close()
        Next
        Principale().ChiudiProgetto()
    End Sub
#End Region

#Region "Regole"
    <Fact>
    Public Sub OltreVentiElementiLInserimentoERifiutatoENonSalvato()
        ' Only the subsystem and component rows of Base are used, then 18 schede with
        ' idinserimento 1 to 18.
        Dim righe As New List(Of String)(Base.Take(2))
        For n = 1 To 18
            righe.Add("insert into Schede (IDFabbricato, IDComponente, nomeschede, idinserimento) values (1, 1, 'Scheda " & n & "', " & n & ")")
        Next
        Dim file = ProgettoCon(righe.ToArray())
        Assert.Equal(18, Nodo(Ind().TVIndice, "1 IDComp").Nodes.Count)

        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDComp"))
        ' Adding a scheda to the component and adding a subsystem to the opera are both refused,
        ' each with the same single message.
        Assert.Equal({"Sono stati inseriti già 20 elementi!"}, Messaggi(Sub() Ind().TSPAddScheda.PerformClick()))
        Clic(Ind().TVIndice, Nodo(Ind().TVIndice, "1 IDOpera"))
        Assert.Equal({"Sono stati inseriti già 20 elementi!"}, Messaggi(Sub() Ind().TSPAddSub.PerformClick()))
        Principale().ChiudiProgetto()
        ' After the project is closed, the file still holds 18 schede and 1 subsystem, so neither
        ' refused add was saved.
        Assert.Equal(18L, Valore(file, "select count(*) from Schede"))
        Assert.Equal(1L, Valore(file, "select count(*) from Subsistemi"))
    End Sub

    <Fact>
    Public Sub DopoLaSecondaPaginaUnAltraVoceSiApreSullaPrima()
        ' Each group holds two voci: 'Manuale' and 'Schemi' in bot3, 'Resistenza' and 'Durata' in
        ' bot4, 'Verifica' and 'Pulizia' as controls.
        ProgettoCon(Base.Concat({
            "insert into Des_componenti (IDComponente, bottone, Titolo) values ('1', 'bot3', 'Manuale'), ('1', 'bot3', 'Schemi'), ('1', 'bot4', 'Resistenza'), ('1', 'bot4', 'Durata')",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_cont', 'Verifica'), (1, 'B_cont', 'Pulizia')"}).ToArray())
        Dim i = Ind()
        ' For each group, the first voce is opened and moved to its second page, then the second
        ' voce is opened. Its first page must be the one visible. The group key is passed as the
        ' assertion message, to show which case failed.
        Dim prova = Sub(elemento As String, gruppo As String, avanti As Button, pagina As Control)
                        Clic(i.TVIndice, Nodo(i.TVIndice, elemento), True)
                        Clic(i.TVCompoI, Nodo(i.TVCompoI, gruppo).Nodes(0))
                        avanti.PerformClick()
                        Clic(i.TVCompoI, Nodo(i.TVCompoI, gruppo).Nodes(1))
                        Assert.True(pagina.Visible, gruppo)
                    End Sub
        prova("1 IDComp", "3 IDBot", i.BTNRight1, i.TLPBot1)
        prova("1 IDComp", "4 IDBot", i.BTNRight3, i.TLPBot3)
        prova("1 IDSche", "B_cont", i.BTNRight5, i.TLPBot5)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub CancellareUnSubsistemaTogliePureComponentiSchedeVociECollegamenti()
        ' Tab_Bottoni keys are 1 for the Fine Vita voce, 2 for 'Verifica' and 3 for 'Fessure'. The
        ' links join control 2 with requirement 1 and with anomaly 3, so every dependent row hangs
        ' off subsystem 1.
        Dim file = ProgettoCon(Base.Concat({
            "insert into Des_componenti (IDComponente, bottone, Titolo) values ('1', 'bot4', 'Resistenza')",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_cont', 'Verifica')",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_anom', 'Fessure')",
            "insert into Tab_Con_RP (IDTabBot, KeyID) values (2, 1)",
            "insert into Tab_Con_AN (IDTabBot, KeyID) values (2, 3)",
            "insert into Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) values (1, 'Impianti', 0, 2)"}).ToArray())
        ' Checkboxes are turned on so the deletion takes the checked nodes.
        Ind().TSPCheck.PerformClick()
        Nodo(Ind().TVIndice, "1 IDSub").Checked = True
        Nodo(Ind().TVIndice, "1 IDComp").Checked = True
        ' un solo messaggio: il componente spuntato va via col suo subsistema
        Assert.Single(Messaggi(Sub() Ind().TSPDel.PerformClick(), DialogResult.Yes))
        Assert.Equal({"Impianti"}, Ind().TVIndice.Nodes(0).Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray())
        ' Every table below the subsystem is empty afterwards, while the second subsystem
        ' 'Impianti' stays.
        For Each tabella In {"Componenti", "Schede", "Des_componenti", "Tab_Bottoni", "Tab_Con_RP", "Tab_Con_AN"}
            Assert.Equal(0L, Valore(file, "select count(*) from " & tabella))
        Next
        Assert.Equal("Impianti", Valore(file, "select nomesubsistema from Subsistemi"))
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub LeListeDelControlloSeparanoCollegatiDaCollegabili()
        ' Des_componenti keys 1 and 2 are the bot4 requirements and 3 a bot2 row. Tab_Bottoni keys
        ' 2 to 4 are 'Verifica', 'Fessure' and 'Distacchi'. Control 2 is linked to requirement 1,
        ' marked for print, and to anomaly 4.
        Dim file = ProgettoCon(Base.Concat({
            "insert into Des_componenti (IDComponente, bottone, Titolo) values ('1', 'bot4', 'Resistenza')",
            "insert into Des_componenti (IDComponente, bottone, Titolo) values ('1', 'bot4', 'Durabilità')",
            "insert into Des_componenti (IDComponente, bottone, Titolo) values ('1', 'bot2', 'Piano terra')",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_cont', 'Verifica')",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_anom', 'Fessure')",
            "insert into Tab_Bottoni (IDSchede, IDBottoni, Titolo) values (1, 'B_anom', 'Distacchi')",
            "insert into Tab_Con_RP (IDTabBot, KeyID, fl_stampa) values (2, 1, 1)",
            "insert into Tab_Con_AN (IDTabBot, KeyID) values (2, 4)"}).ToArray())
        Dim i = Ind()
        Clic(i.TVIndice, Nodo(i.TVIndice, "1 IDSche"), True)
        Clic(i.TVCompoI, Nodo(i.TVCompoI, "B_cont").Nodes(0))
        i.BTNRight5.PerformClick()
        ' Linked items fill the list views, and those still linkable fill the combos. The bot2 row
        ' is in neither. 'Resistenza' keeps its check because fl_stampa is 1.
        Assert.Equal({"Resistenza"}, i.ListView6Req.Items.Cast(Of ListViewItem).Select(Function(v) v.Text).ToArray())
        Assert.True(i.ListView6Req.Items(0).Checked)
        Assert.Equal({"Durabilità"}, i.ComboBox6Req.Items.Cast(Of Object).Select(Function(v) v.Value).ToArray())
        Assert.Equal({"Distacchi"}, i.ListView6An.Items.Cast(Of ListViewItem).Select(Function(v) v.Text).ToArray())
        Assert.Equal({"Fessure"}, i.ComboBox6An.Items.Cast(Of Object).Select(Function(v) v.Value).ToArray())

        ' tolto il collegamento, il requisito torna tra quelli collegabili
        i.ListView6Req.Items(0).Selected = True
        i.BTN6DelReq.PerformClick()
        Assert.Empty(i.ListView6Req.Items)
        ' With its link removed, 'Resistenza' returns to the combo beside 'Durabilità'.
        Assert.Equal(2, i.ComboBox6Req.Items.Count)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub LaSchedaCopiataDallArchivioPortaVociECollegamenti()
        Dim file = ProgettoCon(Base(0), Base(1))
        ' un archivio con la stessa scheda: un requisito del componente, un controllo e un'anomalia collegati
        Dim arc = IO.Path.Combine(IO.Path.GetDirectoryName(file), "archivio.arc")
        ' The archive starts as a copy of the program's template, with the path written using
        ' forward slashes.
        IO.File.Copy(AppPath.Replace("\", "/") & "Template/archivio.arc", arc)
        ' The archive rows use their own keys (7, 8, 9, 20, 30, 31), so after the copy the links
        ' must be rewritten to the project's keys.
        Esegui(arc, "insert into Subsistemi (IDSubsistema, nomesubsistema, Vuoto) values (7, 'Strutture', 0)",
                           "insert into Componenti (IDComponente, IDSubsistema, nomecomponente, IDModello) values (8, 7, 'Pilastri', 8)",
                           "insert into Schede (IDSchede, IDComponente, nomeschede, descrizione) values (9, 8, 'Pilastro in c.a.', 'Elemento verticale')",
                           "insert into Des_componenti (PrimaryKey, IDComponente, bottone, Titolo) values (20, '8', 'bot4', 'Resistenza')",
                           "insert into Tab_Bottoni (IDTabBot, IDSchede, IDBottoni, Titolo) values (30, 9, 'B_cont', 'Verifica')",
                           "insert into Tab_Bottoni (IDTabBot, IDSchede, IDBottoni, Titolo) values (31, 9, 'B_anom', 'Fessure')",
                           "insert into Tab_Con_RP (IDTabBot, KeyID, fl_stampa) values (30, 20, 1)",
                           "insert into Tab_Con_AN (IDTabBot, KeyID) values (30, 31)")
        ' il requisito è già nel componente del progetto
        Esegui(file, "insert into Des_componenti (IDComponente, bottone, Titolo) values ('1', 'bot4', 'Resistenza')")

        ' la scheda come Archivio la passa: nodo con le chiavi dell'archivio, CopyConn sull'archivio
        Dim scheda As New TreeNode("Pilastro in c.a.") With {.Name = "9 IDSche", .Tag = "Schede"}
        ' The nodes carry the archive's keys in their names and their table names in Tag, the same
        ' shape the index uses.
        Dim compo As New TreeNode("Pilastri") With {.Name = "8 IDComp", .Tag = "Componenti"}
        Dim subs As New TreeNode("Strutture") With {.Name = "7 IDSub", .Tag = "Subsistemi"}
        subs.Nodes.Add(compo)
        compo.Nodes.Add(scheda)
        Clic(Ind().TVIndice, Ind().TVIndice.Nodes(0))
        Dim archivio = aconn
        ' aconn is swapped for a connection to the test archive, and the previous one is put back
        ' in Finally. CopyConn and GbCopyNode tell InserisciNuovoElementoTVIndice where to copy
        ' from and which node to copy.
        aconn = Activator.CreateInstance(pconn.GetType(), ConnIndice & arc)
        aconn.Open()
        Try
            CopyConn = aconn
            GbCopyNode = scheda
            Ind().InserisciNuovoElementoTVIndice("Archivio")
        Finally
            aconn.Close()
            aconn = archivio
        End Try

        ' The scheda lands under the project's component 1, with the archive's description.
        Assert.Equal("Pilastro in c.a.", Nodo(Ind().TVIndice, "1 IDComp").Nodes(0).Text)
        Assert.Equal("1|Elemento verticale", Valore(file, "select IDComponente || '|' || descrizione from Schede"))
        Assert.Equal("Verifica,Fessure", Valore(file, "select group_concat(Titolo) from Tab_Bottoni"))
        ' The project had no Tab_Bottoni rows, so the copied 'Verifica' becomes key 1 and
        ' 'Fessure' key 2. The requirement link (30, 20) becomes (1, 1): control 1 and the
        ' project's own 'Resistenza', key 1, with fl_stampa kept.
        Assert.Equal("1|1|1", Valore(file, "select r.IDTabBot || '|' || r.KeyID || '|' || r.fl_stampa from Tab_Con_RP r"))
        ' The anomaly link (30, 31) becomes (1, 2).
        Assert.Equal("1|2", Valore(file, "select IDTabBot || '|' || KeyID from Tab_Con_AN"))
        Principale().ChiudiProgetto()
    End Sub
#End Region

End Class
