Imports System.Reflection
Imports MaintPro

''' <summary>
''' L'archivio come lo apre il programma (Archivio dal menu), su una copia dell'archivio che il
''' programma porta con sé: Strutture > Pilastri > Pilastro, con le voci e i legami.
''' </summary>
Public Class ArchivioTests

    ''' <summary>
    ''' The seed builds one full branch with fixed keys that the tests look up directly. Subsystem 1
    ''' 'Strutture' (Vuoto 1) holds component 1 'Pilastri', which holds sheet 1 'Pilastro';
    ''' subsystem 2 'Impianti' (Vuoto 0) stays empty. The sheet's Tab_Bottoni rows are 1 = anomaly
    ''' 'Fessure', 2 = check 'Verifica' and 3 = 'Fine Vita'. Row 2 is linked to Des_componenti key 1
    ''' ('Resistenza') through Tab_Con_RP with fl_stampa 1, and to Tab_Bottoni row 1 through
    ''' Tab_Con_AN. Archive rows use IDFabbricato 0.
    ''' </summary>
    Private Const RAMO As String =
        "INSERT INTO Subsistemi (IDSubsistema, IDFabbricato, nomesubsistema, descrizione, Vuoto, idinserimento) VALUES (1,0,'Strutture','Parti portanti',1,1),(2,0,'Impianti','',0,2);" &
        "INSERT INTO Componenti (IDComponente, IDSubsistema, nomecomponente, IDModello, descrizione, idinserimento) VALUES (1,1,'Pilastri',8,'In c.a.',1);" &
        "INSERT INTO Des_componenti (PrimaryKey, IDComponente, bottone, Titolo, descrizione, classe_req) VALUES (1,'1','bot4','Resistenza','Regge i carichi',1),(2,'1','bot2','Piano terra','',0);" &
        "INSERT INTO Schede (IDSchede, IDComponente, nomeschede, descrizione, usocorretto, immagine, idinserimento) VALUES (1,1,'Pilastro','Scheda del pilastro','Non forare','',1);" &
        "INSERT INTO Tab_Bottoni (IDTabBot, IDSchede, IDBottoni, Titolo, Descrizione, Ditta, Procedura, Periodicita, Durata) VALUES " &
        "(1,1,'B_anom','Fessure','',0,0,0,0),(2,1,'B_cont','Verifica','',0,0,12,1),(3,1,'B_isdi','Fine Vita','',0,0,0,0);" &
        "INSERT INTO Tab_Con_RP (IDTabBot, KeyID, fl_stampa) VALUES (2,1,1);" &
        "INSERT INTO Tab_Con_AN (IDTabBot, KeyID) VALUES (2,1);" &
        "INSERT INTO Tab_Ditte (ID, Descrizione) VALUES (1,'Impresa edile');" &
        "INSERT INTO Tab_Controllo (ID, Descrizione) VALUES (1,'Controllo a vista');" &
        "INSERT INTO Tab_CL_Requisiti (ID_Req, Descrizione) VALUES (2,'Sicurezza');"

    ''' <summary>
    ''' Path of this test's private copy of the archive. Esegui, Conta and the direct Valore calls
    ''' read this file, not the form's connection, so the assertions see what was actually written
    ''' to disk.
    ''' </summary>
    Private Archivio As String

    ''' <summary>Copia l'archivio del programma (con il ramo di prova) e vi sposta aconn.</summary>
    Private Sub ArchivioDiProva(Optional ByVal sql As String = RAMO)
        Principale()
        ' A GUID in the name gives every test its own file, so tests never see each other's
        ' changes. Nothing here deletes the copy afterwards.
        Archivio = IO.Path.Combine(IO.Path.GetTempPath(), "archivio-" & Guid.NewGuid().ToString("N") & ".arc")
        ' The template is copied, never opened in place. The concatenation relies on AppPath
        ' ending with a separator. File.Copy would throw on an existing target, which the unique
        ' name avoids.
        IO.File.Copy(AppPath.Replace("\", "/") & "Template/archivio.arc", Archivio)
        ' The seed SQL runs on the file before any connection to it is opened. An empty string
        ' leaves the bare template, which the tests for new elements and for the element limit
        ' rely on.
        If sql <> "" Then Esegui(sql)
        ' The new connection is created by reflection with the runtime type of aconn, so the test
        ' needs no provider reference. Its connection string is ConnIndice followed by the copy's
        ' path.
        Dim conn = Activator.CreateInstance(aconn.GetType(), ConnIndice & Archivio)
        conn.Open()
        ' The new connection is opened before the old one is closed. If Open throws, aconn is left
        ' as it was and still open.
        aconn.Close()
        ' From here on, any program code that reads aconn works on the test copy rather than on
        ' the program's own archive.
        aconn = conn
    End Sub

    ''' <summary>
    ''' When file is Nothing the archive copy is the target. The project test passes its own .mnp
    ''' path to seed a project instead.
    ''' </summary>
    Private Sub Esegui(ByVal sql As String, Optional ByVal file As String = Nothing)
        Aiuti.Esegui(If(file, Archivio), sql)
    End Sub

    Private Function Conta(ByVal sql As String) As Long
        ' Callers pass a table name, optionally followed by a where clause. For example,
        ' Conta("Tab_Con_RP where fl_stampa = 1") runs "select count(*) from Tab_Con_RP where
        ' fl_stampa = 1".
        Return Valore(Archivio, "select count(*) from " & sql)
    End Function

    ''' <summary>Archivio dal menu del programma.</summary>
    Private Function Apri() As MaintPro.Archivio
        ' The form is opened through the real menu item, so it goes through the same startup code
        ' a user triggers.
        Principale().MenuArchivio.PerformClick()
        ' The most recent Archivio child is taken. Last() throws if the click produced no Archivio
        ' window, which fails the test at once.
        Return Principale().MdiChildren.OfType(Of MaintPro.Archivio)().Last()
    End Function

    Private Function Nodo(ByVal tv As TreeView, ByVal testo As String) As TreeNode
        ' Searches the whole tree, not just the top level, so callers can name a node at any
        ' depth.
        Return Trova(tv.Nodes, testo)
    End Function

    Private Function Trova(ByVal nodi As TreeNodeCollection, ByVal testo As String) As TreeNode
        ' Depth-first, in pre-order: a parent is tested before its children. When two nodes share
        ' a text, the one met first wins.
        For Each n As TreeNode In nodi
            If n.Text = testo Then Return n
            Dim f = Trova(n.Nodes, testo)
            If f IsNot Nothing Then Return f
        Next
        ' Returning Nothing instead of throwing lets tests prove a deletion with Assert.Null.
        Return Nothing
    End Function

    Private Function TestiDi(ByVal nodi As TreeNodeCollection) As String()
        ' Only direct children are listed, in display order, so Assert.Equal on the array also
        ' checks ordering, as the move up and down test needs.
        Return nodi.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ''' <summary>Alza l'evento del controllo come fa Windows Forms (OnXxx).</summary>
    Private Sub Evento(ByVal controllo As Object, ByVal nome As String, Optional ByVal args As EventArgs = Nothing)
        ' Nothing is replaced by EventArgs.Empty, so the lookup below always has a concrete
        ' argument type.
        args = If(args, EventArgs.Empty)
        ' GetMethod matches on the exact runtime type of args, so the name must be an OnXxx
        ' overload taking that type; OnNodeMouseClick, for instance, needs
        ' TreeNodeMouseClickEventArgs. NonPublic finds the protected handlers a control inherits.
        ' If nothing matches, GetMethod returns Nothing and the Invoke call throws.
        controllo.GetType().GetMethod(nome, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {args.GetType()}, Nothing).Invoke(controllo, {args})
    End Sub

    Private Sub Clic(ByVal n As TreeNode)
        ' The selection is set before the event fires, as a real click would leave it, so handlers
        ' see the clicked node whether they read SelectedNode or the event's node.
        n.TreeView.SelectedNode = n
        ' A left button with a click count of 1. The coordinates are 0,0 because the node is
        ' passed directly.
        Evento(n.TreeView, "OnNodeMouseClick", New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 1, 0, 0))
    End Sub

    Private Sub DoppioClic(ByVal n As TreeNode)
        ' A real double click is preceded by a single click, so the form receives both handlers in
        ' that order.
        Clic(n)
        ' Same event arguments as the click, but with a click count of 2.
        Evento(n.TreeView, "OnNodeMouseDoubleClick", New TreeNodeMouseClickEventArgs(n, MouseButtons.Left, 2, 0, 0))
    End Sub

    ''' <summary>
    ''' Chiude l'archivio dopo aver lasciato passare i messaggi a video: senza il ciclo dei messaggi
    ''' del programma, i disegni in sospeso arriverebbero dopo, a finestra già distrutta.
    ''' </summary>
    Private Sub Chiudi(ByVal arc As MaintPro.Archivio)
        Application.DoEvents()
        ' Closing the form is itself a save point: some tests check the database only after
        ' Chiudi.
        arc.Close()
    End Sub

    ''' <summary>
    ''' Esegue l'azione; la finestra di tipo T che compare riceve il lavoro e viene chiusa.
    ''' Restituisce se la finestra è comparsa.
    ''' </summary>
    Private Function Finestra(Of T As Form)(ByVal azione As Action, ByVal lavoro As Action(Of T)) As Boolean
        ' Reports whether a window of type T showed up while azione ran. It is set only inside the
        ' Tick handler.
        Dim vista As Boolean = False
        ' A Windows Forms timer ticks on the UI thread, and only while messages are pumped. It
        ' therefore fires during a modal ShowDialog started by azione, polling every 50 ms.
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   ' Only a visible form counts, so a T that has been created but
                                   ' not yet shown is skipped until a later tick.
                                   Dim f = Application.OpenForms.OfType(Of T)().FirstOrDefault(Function(x) x.Visible)
                                   If f Is Nothing Then Exit Sub
                                   ' The timer stops before lavoro runs, so the work is done once
                                   ' per call. While lavoro pumps messages, a running timer could
                                   ' otherwise re-enter the handler on the same window.
                                   timer.Stop()
                                   vista = True
                                   lavoro(f)
                                   ' Closing the window ends its modal loop, which lets azione
                                   ' return.
                                   f.Close()
                               End Sub
        ' Started before azione, because a modal window blocks the call until it is closed.
        timer.Start()
        Try
            ' If the window never opens, azione simply returns and vista stays False. A window
            ' shown modelessly and found only after azione returns is never seen, because the
            ' timer is disposed first.
            azione()
        Finally
            ' The timer is disposed in Finally, so a throwing azione does not leave it ticking
            ' into the next test.
            timer.Dispose()
        End Try
        Return vista
    End Function

    ''' <summary>Apre l'archivio con la scheda Pilastro aperta nel pannello.</summary>
    Private Function ApriScheda() As MaintPro.Archivio
        Dim arc = Apri()
        ' Double-clicking the sheet fills TVCompoA with its entries (Anomalie, Verifica, Fine Vita
        ' and so on), which the entry tests then click.
        DoppioClic(Nodo(arc.TVArchivio, "Pilastro"))
        Return arc
    End Function

    ' ----- I lavori dell'archivio (A1–A23)

    <Fact>
    Public Sub ApreLArchivioDalMenuConIlSuoAlbero()
        ' The default seed gives a root with both subsystems in idinserimento order, and Pilastro
        ' three levels down.
        ArchivioDiProva()
        Dim arc = Apri()
        Assert.Same(Principale(), arc.MdiParent)
        ' ControllaVersioneArchivio reports the version of the template copy. Compare the
        ' downgrade test, where it reports the lowered value.
        Assert.Equal("2024", ControllaVersioneArchivio())
        Dim radice = arc.TVArchivio.Nodes(0)
        Assert.Equal("Archivio", radice.Text)
        Assert.Equal({"Strutture", "Impianti"}, TestiDi(radice.Nodes))
        Assert.Equal("Pilastro", radice.Nodes(0).Nodes(0).Nodes(0).Text)
        ' A sheet node carries its table name Schede in Tag. This is how it is told apart from
        ' subsystem and component nodes at other depths.
        Assert.Equal("Schede", radice.Nodes(0).Nodes(0).Nodes(0).Tag)
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub IlFiltroMostraSoloIlTipoScelto()
        ' In the seed, the two subsystems differ in Vuoto: 1 for Strutture, 0 for Impianti. Filter
        ' 1 keeps only Strutture and labels the title, filter 2 matches neither, and filter 0
        ' brings both back.
        ArchivioDiProva()
        Dim arc = Apri()
        arc.TSPFiltro.SelectedIndex = 1
        Assert.Equal("ARCHIVIO (Opere Strutturali)", arc.LabelArchivio.Text)
        Assert.Equal({"Strutture"}, TestiDi(arc.TVArchivio.Nodes(0).Nodes))
        arc.TSPFiltro.SelectedIndex = 2
        Assert.Empty(arc.TVArchivio.Nodes(0).Nodes)
        arc.TSPFiltro.SelectedIndex = 0
        Assert.Equal({"Strutture", "Impianti"}, TestiDi(arc.TVArchivio.Nodes(0).Nodes))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub EspandeComprimeESpuntaIlRamo()
        ' Pilastri sits two levels below the root, so its being expanded shows that TSPEsp reaches
        ' nested nodes, not just the root.
        ArchivioDiProva()
        Dim arc = Apri()
        arc.TSPEsp.PerformClick()
        Assert.True(Nodo(arc.TVArchivio, "Pilastri").IsExpanded)
        arc.TSPComprimi.PerformClick()
        Assert.False(arc.TVArchivio.Nodes(0).IsExpanded)
        ' Switching check mode on enables the copy-to-project button. Checking Strutture then
        ' cascades down to Pilastro, two levels below it; switching check mode off disables the
        ' button again.
        arc.TSPCheck.PerformClick()
        Assert.True(arc.TVArchivio.CheckBoxes)
        Assert.True(arc.TSPToProg.Enabled)
        Nodo(arc.TVArchivio, "Strutture").Checked = True
        Assert.True(Nodo(arc.TVArchivio, "Pilastro").Checked)
        arc.TSPCheck.PerformClick()
        Assert.False(arc.TVArchivio.CheckBoxes)
        Assert.False(arc.TSPToProg.Enabled)
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub IlDoppioClicApreIlPannelloELeModificheSiSalvano()
        ' A subsystem opens TLPOpera in the right panel. Editing its title updates the tree as
        ' soon as focus is lost, but the database is checked only after TSPOperaEsci, which also
        ' collapses the panel.
        ArchivioDiProva()
        Dim arc = Apri()
        Dim strutture = Nodo(arc.TVArchivio, "Strutture")
        DoppioClic(strutture)
        Assert.False(arc.SplitContOpera.Panel2Collapsed)
        Assert.True(arc.SplitContOpera.Panel2.Controls.Contains(arc.TLPOpera))
        Assert.Equal("Strutture", arc.TBTitolo.Text)
        Assert.Equal("Parti portanti", arc.RTBOperaDes.Text)
        arc.TBTitolo.Text = "Strutture portanti"
        Evento(arc.TBTitolo, "OnLostFocus")
        Assert.Equal("Strutture portanti", strutture.Text)
        arc.TSPOperaEsci.PerformClick()
        Assert.True(arc.SplitContOpera.Panel2Collapsed)
        Assert.Equal("Strutture portanti", Valore(Archivio, "select nomesubsistema from Subsistemi where IDSubsistema = 1"))

        ' A sheet opens TLPSchede in the component split instead, with the image button visible.
        ' The renamed title appears at once as the first node of TVCompoA.
        DoppioClic(Nodo(arc.TVArchivio, "Pilastro"))
        Assert.True(arc.SplitContCompo.Panel2.Controls.Contains(arc.TLPSchede))
        Assert.Equal("Non forare", arc.RTBSchedeUso.Text)
        Assert.True(arc.TSPCompoImm.Visible)
        arc.TBTitoloS.Text = "Pilastro quadrato"
        Evento(arc.TBTitoloS, "OnLostFocus")
        Assert.Equal("Pilastro quadrato", arc.TVCompoA.Nodes(0).Text)
        Chiudi(arc)
        ' The sheet name was never saved explicitly; it reaches the database only because Chiudi
        ' closed the form.
        Assert.Equal("Pilastro quadrato", Valore(Archivio, "select nomeschede from Schede where IDSchede = 1"))
    End Sub

    <Fact>
    Public Sub AggiungeSubsistemaComponenteESchedaNuovi()
        ' Starts from the bare template. Each new node is selected before the next add, so the
        ' component goes under the new subsystem and the sheet under the new component.
        ArchivioDiProva("")
        Dim arc = Apri()
        Dim testi = Messaggi(Sub()
                                 Clic(arc.TVArchivio.Nodes(0))
                                 arc.TSPAddSub.PerformClick()
                                 Clic(Nodo(arc.TVArchivio, "- Nuovo Sub Sistema -"))
                                 arc.TSPAddCompo.PerformClick()
                                 Clic(Nodo(arc.TVArchivio, "- Nuovo Componente -"))
                                 arc.TSPAddScheda.PerformClick()
                             End Sub)
        ' Messaggi wraps all six steps, so an empty result means no message box appeared at any
        ' point.
        Assert.Empty(testi)
        Assert.Equal("- Nuova Scheda -", Nodo(arc.TVArchivio, "- Nuovo Componente -").Nodes(0).Text)
        ' A new subsystem gets IDFabbricato 0, like the archive rows in the seed, and a new
        ' component gets IDModello 8, like Pilastri.
        Assert.Equal(0L, Valore(Archivio, "select IDFabbricato from Subsistemi where nomesubsistema = '- Nuovo Sub Sistema -'"))
        Assert.Equal(8L, Valore(Archivio, "select IDModello from Componenti where nomecomponente = '- Nuovo Componente -'"))
        ' la scheda nuova ha la sua riga di Fine Vita, come ogni scheda dell'archivio
        Assert.Equal("Fine Vita", Valore(Archivio, "select b.Titolo from Tab_Bottoni b join Schede s on b.IDSchede = s.IDSchede where b.IDBottoni = 'B_isdi' and s.nomeschede = '- Nuova Scheda -'"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub EliminaLElementoSceltoOQuelliSpuntati()
        ' A single selected node is deleted after a Yes answer. The one confirmation text names
        ' the element, and the seed's only sheet is removed from the table.
        ArchivioDiProva()
        Dim arc = Apri()
        Clic(Nodo(arc.TVArchivio, "Pilastro"))
        Dim testi = Messaggi(Sub() arc.TSPDel.PerformClick(), DialogResult.Yes)
        Assert.Single(testi)
        Assert.Contains("Pilastro", testi(0))
        Assert.Null(Nodo(arc.TVArchivio, "Pilastro"))
        Assert.Equal(0L, Conta("Schede"))

        ' In check mode the checked nodes are deleted instead. Answering No changes nothing, so
        ' the count stays at 2; answering Yes removes exactly one.
        arc.TSPCheck.PerformClick()
        Nodo(arc.TVArchivio, "Impianti").Checked = True
        Messaggi(Sub() arc.TSPDel.PerformClick(), DialogResult.No)
        Assert.Equal(2L, Conta("Subsistemi"))
        Messaggi(Sub() arc.TSPDel.PerformClick(), DialogResult.Yes)
        ' The sum checks that exactly one of the two named subsystems survives, and the tree
        ' assertion below says which one.
        Assert.Equal(1L, Conta("Subsistemi where nomesubsistema = 'Strutture'") + Conta("Subsistemi where nomesubsistema = 'Impianti'"))
        Assert.Equal({"Strutture"}, TestiDi(arc.TVArchivio.Nodes(0).Nodes))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub SpostaSuEGiu()
        ArchivioDiProva()
        Dim arc = Apri()
        ' Order is stored in idinserimento. Moving Impianti up swaps the values, 2 becoming 1 and
        ' 1 becoming 2, and TSPGiu with the same node still selected swaps them back.
        Clic(Nodo(arc.TVArchivio, "Impianti"))
        arc.TSPSu.PerformClick()
        Assert.Equal({"Impianti", "Strutture"}, TestiDi(arc.TVArchivio.Nodes(0).Nodes))
        Assert.Equal(1L, Valore(Archivio, "select idinserimento from Subsistemi where IDSubsistema = 2"))
        Assert.Equal(2L, Valore(Archivio, "select idinserimento from Subsistemi where IDSubsistema = 1"))
        arc.TSPGiu.PerformClick()
        Assert.Equal({"Strutture", "Impianti"}, TestiDi(arc.TVArchivio.Nodes(0).Nodes))
        Assert.Equal(2L, Valore(Archivio, "select idinserimento from Subsistemi where IDSubsistema = 2"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub IlClicSuUnaVoceApreIlSuoPannello()
        ' Group nodes such as Anomalie enable adding. A leaf opens a page for its kind: anomaly in
        ' TLPBot1, check in TLPBot5, end-of-life in TLPBot7, with deletion disabled for the last.
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Clic(Nodo(arc.TVCompoA, "Anomalie"))
        Assert.True(arc.TSPCompoAdd.Enabled)
        Clic(Nodo(arc.TVCompoA, "Fessure"))
        Assert.True(arc.SplitContCompo.Panel2.Controls.Contains(arc.TLPBot1))
        Assert.Equal("Fessure", arc.TBBot1Nome.Text)
        Assert.True(arc.TSPCompoDel.Enabled)
        Clic(Nodo(arc.TVCompoA, "Verifica"))
        Assert.True(arc.SplitContBottoni.Panel1.Controls.Contains(arc.TLPBot5))
        Assert.Equal("Verifica", arc.TBBot5Nome.Text)
        Assert.True(arc.ComboBox5Pro.Visible)
        ' The group node and its single row are both titled 'Fine Vita'. The pre-order search
        ' returns the group first, hence Nodes(0) to reach the row.
        Clic(Nodo(arc.TVCompoA, "Fine Vita").Nodes(0))
        Assert.True(arc.SplitContCompo.Panel2.Controls.Contains(arc.TLPBot7))
        Assert.False(arc.TSPCompoDel.Enabled)

        ' A component shows its Des_componenti rows instead. The seed gives Resistenza classe_req
        ' 1, which displays as the template's 'Non definita' rather than the seeded ID 2.
        DoppioClic(Nodo(arc.TVArchivio, "Pilastri"))
        Clic(Nodo(arc.TVCompoA, "Resistenza"))
        Assert.True(arc.SplitContBottoni.Panel1.Controls.Contains(arc.TLPBot3))
        Assert.Equal("Regge i carichi", arc.RTBBot3Des.Text)
        Assert.Equal("Non definita", arc.ComboBox3ClReq.Text)
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub ModificaUnAnomalia()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Dim fessure = Nodo(arc.TVCompoA, "Fessure")
        ' The title is committed on LostFocus, which updates both the tree node and the page
        ' label. The description is set without a focus event, yet TSPCompoEsci still writes both
        ' to row 1.
        Clic(fessure)
        arc.TBBot1Nome.Text = "Fessure larghe"
        Evento(arc.TBBot1Nome, "OnLostFocus")
        arc.RTBBot1Des.Text = "Oltre 1 mm"
        Assert.Equal("Fessure larghe", fessure.Text)
        Assert.Equal("Fessure larghe", arc.LabelBot1Nome.Text)
        arc.TSPCompoEsci.PerformClick()
        Assert.Equal("Oltre 1 mm", Valore(Archivio, "select Descrizione from Tab_Bottoni where IDTabBot = 1"))
        Assert.Equal("Fessure larghe", Valore(Archivio, "select Titolo from Tab_Bottoni where IDTabBot = 1"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub ModificaUnRequisito()
        ArchivioDiProva()
        Dim arc = Apri()
        DoppioClic(Nodo(arc.TVArchivio, "Pilastri"))
        Clic(Nodo(arc.TVCompoA, "Resistenza"))
        ' BTNRight3 opens the second page in Panel2 and BTNLeft4 collapses it again. The edits on
        ' both pages are written on TSPCompoEsci.
        arc.BTNRight3.PerformClick()
        Assert.False(arc.SplitContBottoni.Panel2Collapsed)
        arc.RTBBot4Prest.Text = "Carico di esercizio"
        arc.RTBBot4Norm.Text = "NTC 2018"
        arc.CheckBBot3Man.Checked = True
        arc.ComboBox3ClReq.SelectedValue = "2"
        ' Setting SelectedValue in code does not raise SelectionChangeCommitted in Windows Forms,
        ' so the event is raised by hand to make the form store class 2 ('Sicurezza' from the
        ' seed).
        Evento(arc.ComboBox3ClReq, "OnSelectionChangeCommitted")
        arc.BTNLeft4.PerformClick()
        Assert.True(arc.SplitContBottoni.Panel2Collapsed)
        arc.TSPCompoEsci.PerformClick()
        Assert.Equal("Carico di esercizio", Valore(Archivio, "select prestazioni from Des_componenti where PrimaryKey = 1"))
        Assert.Equal("NTC 2018", Valore(Archivio, "select normativa from Des_componenti where PrimaryKey = 1"))
        Assert.Equal(2L, Valore(Archivio, "select classe_req from Des_componenti where PrimaryKey = 1"))
        Assert.Equal(True, Valore(Archivio, "select mm from Des_componenti where PrimaryKey = 1"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub ModificaUnControllo()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Clic(Nodo(arc.TVCompoA, "Verifica"))
        arc.TBBot5Euro.Text = "1234.5"
        Evento(arc.TBBot5Euro, "OnLostFocus")
        ' The expected text goes through the same conversion and format as the form, so the test
        ' passes under any culture's separators.
        Assert.Equal(Convert.ToSingle("1234.5").ToString("##,##0.00"), arc.TBBot5Euro.Text)
        arc.ComboBox5Ditta.SelectedValue = "1"
        Evento(arc.ComboBox5Ditta, "OnLostFocus")
        arc.ComboBox5Pro.SelectedValue = "1"
        Evento(arc.ComboBox5Pro, "OnLostFocus")
        ' Firm and procedure are written on each combo's LostFocus, before any exit, since these
        ' queries run first.
        Assert.Equal(1L, Valore(Archivio, "select Ditta from Tab_Bottoni where IDTabBot = 2"))
        Assert.Equal(1L, Valore(Archivio, "select Procedura from Tab_Bottoni where IDTabBot = 2"))
        ' The fifth cadence, 'A guasto', disables the duration field. The cadence text itself is
        ' stored only on TSPCompoEsci.
        arc.ComboBox5Cad.SelectedIndex = 4
        Assert.Equal("A guasto", arc.ComboBox5Cad.Text)
        Assert.False(arc.NumericUpDown5Dur.Enabled)
        arc.TSPCompoEsci.PerformClick()
        Assert.Equal("A guasto", Valore(Archivio, "select Cadenza from Tab_Bottoni where IDTabBot = 2"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub LegaRequisitiEAnomalieAUnControllo()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Clic(Nodo(arc.TVCompoA, "Verifica"))
        ' The second page lists the seeded links to row 2. The requirement shows as checked
        ' because its fl_stampa is 1.
        arc.BTNRight5.PerformClick()
        Assert.Equal({"Resistenza"}, arc.ListView6Req.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
        Assert.True(arc.ListView6Req.Items(0).Checked)
        Assert.Equal({"Fessure"}, arc.ListView6An.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())

        arc.ListView6Req.Items(0).Selected = True
        ' Each delete button removes the selected link row immediately, so both link tables are
        ' empty without any exit.
        arc.BTN6DelReq.PerformClick()
        arc.ListView6An.Items(0).Selected = True
        arc.BTN6DelAn.PerformClick()
        Assert.Equal(0L, Conta("Tab_Con_RP") + Conta("Tab_Con_AN"))
        Assert.Empty(arc.ListView6Req.Items)

        ' Re-linking through the combos inserts new rows: a requirement link starts with fl_stampa
        ' 0, and ticking it then losing focus writes 1.
        arc.ComboBox6Req.SelectedIndex = 0
        Evento(arc.ComboBox6Req, "OnSelectionChangeCommitted")
        arc.ComboBox6An.SelectedIndex = 0
        Evento(arc.ComboBox6An, "OnSelectionChangeCommitted")
        Assert.Equal(1L, Conta("Tab_Con_RP where IDTabBot = 2 and KeyID = 1 and fl_stampa = 0"))
        Assert.Equal(1L, Conta("Tab_Con_AN where IDTabBot = 2 and KeyID = 1"))
        arc.ListView6Req.Items(0).Checked = True
        Evento(arc.ListView6Req, "OnLostFocus")
        Assert.Equal(1L, Conta("Tab_Con_RP where fl_stampa = 1"))
        arc.BTNLeft6.PerformClick()
        Assert.True(arc.SplitContBottoni.Panel2Collapsed)
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub FineVitaSalvaRiciclabilitaECodiceCER()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Clic(Nodo(arc.TVCompoA, "Fine Vita").Nodes(0))
        ' Both values are written on the combo's LostFocus. The choice goes to Procedura and the
        ' waste code to Periodicita of row 3.
        arc.ComboBox7Vita.SelectedValue = "2"
        arc.TBBot7CER.Text = "17 01 01"
        Evento(arc.ComboBox7Vita, "OnLostFocus")
        Assert.Equal(2L, Valore(Archivio, "select Procedura from Tab_Bottoni where IDTabBot = 3"))
        Assert.Equal("17 01 01", Valore(Archivio, "select Periodicita from Tab_Bottoni where IDTabBot = 3"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub AggiungeUnaVoceAlGruppoScelto()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Dim anomalie = Nodo(arc.TVCompoA, "Anomalie")
        Clic(anomalie)
        ' Adding under a group appends a node titled 'Titolo' and a second B_anom row for sheet 1.
        ' The same works for a component group, giving a second bot2 row.
        arc.TSPCompoAdd.PerformClick()
        Assert.Equal({"Fessure", "Titolo"}, TestiDi(anomalie.Nodes))
        Assert.Equal(2L, Conta("Tab_Bottoni where IDSchede = 1 and IDBottoni = 'B_anom'"))

        DoppioClic(Nodo(arc.TVArchivio, "Pilastri"))
        Dim ubicazione = Nodo(arc.TVCompoA, "Ubicazione")
        Clic(ubicazione)
        arc.TSPCompoAdd.PerformClick()
        Assert.Equal(2, ubicazione.Nodes.Count)
        Assert.Equal(2L, Conta("Des_componenti where IDComponente = '1' and bottone = 'bot2'"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub EliminaUnaVoceConISuoiLegami()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        ' Deleting Verifica also drops the link rows that pointed at it, leaving both link tables
        ' empty. Deletion is then disabled because nothing is selected.
        Clic(Nodo(arc.TVCompoA, "Verifica"))
        Dim testi = Messaggi(Sub() arc.TSPCompoDel.PerformClick(), DialogResult.Yes)
        Assert.Contains("Verifica", testi.Single())
        Assert.Null(Nodo(arc.TVCompoA, "Verifica"))
        Assert.False(arc.TSPCompoDel.Enabled)
        arc.TSPCompoEsci.PerformClick()
        Assert.Equal(0L, Conta("Tab_Bottoni where IDTabBot = 2") + Conta("Tab_Con_RP") + Conta("Tab_Con_AN"))

        DoppioClic(Nodo(arc.TVArchivio, "Pilastri"))
        ' In check mode, the checked Ubicazione group removes its bot2 row, leaving only
        ' Resistenza in Des_componenti.
        arc.TSPCompoCheck.PerformClick()
        Nodo(arc.TVCompoA, "Ubicazione").Checked = True
        Messaggi(Sub() arc.TSPCompoDel.PerformClick(), DialogResult.Yes)
        arc.TSPCompoEsci.PerformClick()
        Assert.Equal(0L, Conta("Des_componenti where bottone = 'bot2'"))
        Assert.Equal(1L, Conta("Des_componenti"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub EspandeComprimeESpuntaLeVoci()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        ' The same collapse, expand and check cascade as in the archive tree, applied to the
        ' entries tree.
        arc.TSPCompoComprimi.PerformClick()
        Assert.False(arc.TVCompoA.Nodes(0).IsExpanded)
        arc.TSPCompoEsp.PerformClick()
        Assert.True(Nodo(arc.TVCompoA, "Anomalie").IsExpanded)
        arc.TSPCompoCheck.PerformClick()
        Assert.True(arc.TVCompoA.CheckBoxes)
        Nodo(arc.TVCompoA, "Anomalie").Checked = True
        Assert.True(Nodo(arc.TVCompoA, "Fessure").Checked)
        arc.TSPCompoCheck.PerformClick()
        Assert.False(arc.TVCompoA.CheckBoxes)
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub IlClicSullAlberoChiudeIlPannelloESalva()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        ' The description is left uncommitted. Clicking another archive node closes the panel,
        ' empties it and still saves the text.
        arc.RTBSchedeDes.Text = "Pilastro 30x30"
        Clic(Nodo(arc.TVArchivio, "Impianti"))
        Assert.True(arc.SplitContOpera.Panel2Collapsed)
        Assert.Empty(arc.SplitContOpera.Panel2.Controls)
        Assert.Equal("Pilastro 30x30", Valore(Archivio, "select descrizione from Schede where IDSchede = 1"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub IlTastoDestroSulleCaselleApreIlMenuDelTesto()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Clic(Nodo(arc.TVCompoA, "Fessure"))
        ' The context menu is reached by reflection through two non-public fields: myRTBcmenu on
        ' the form, then Menu on that object.
        Dim menu = GetType(MaintPro.Archivio).GetField("myRTBcmenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(arc)
        Dim voci As ContextMenuStrip = menu.GetType().GetField("Menu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(menu)
        ' A right mouse down on the rich text box is enough to show the menu.
        Evento(arc.RTBBot1Des, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
        Assert.True(voci.Visible)
        ' The menu is closed so that it does not stay open after the form is gone.
        voci.Close()
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub EsciSalvaEChiude()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        arc.RTBSchedeUso.Text = "Non forare né tagliare"
        ' TSPEsci saves the pending usage text, then disposes the form and removes it from the MDI
        ' children.
        arc.TSPEsci.PerformClick()
        Assert.True(arc.IsDisposed)
        Assert.Empty(Principale().MdiChildren.OfType(Of MaintPro.Archivio)())
        Assert.Equal("Non forare né tagliare", Valore(Archivio, "select usocorretto from Schede where IDSchede = 1"))
    End Sub

    <Fact>
    Public Sub CopiaNelProgettoGliElementiSpuntatiSottoLOperaScelta()
        ' The apostrophe in the renamed subsystem checks that names are quoted correctly when
        ' copied into the project.
        ArchivioDiProva(RAMO & "UPDATE Subsistemi SET nomesubsistema = 'Impianti d''aria' WHERE IDSubsistema = 2;")
        ' un progetto che ha già un ramo, così le chiavi nuove non sono quelle dell'archivio
        Dim progetto = IO.Path.Combine(IO.Path.GetTempPath(), "progetto-" & Guid.NewGuid().ToString("N") & ".mnp")
        ' The project starts from the program's default.set template, on a separate copy.
        IO.File.Copy(AppPath.Replace("\", "/") & "Template/default.set", progetto)
        ' Each seeded project table already holds a key-1 row, so copied rows get key 2. Strutture
        ' becomes subsystem 2 under building 1, Pilastri component 2 under subsystem 2, and
        ' Pilastro sheet 2 under component 2.
        Esegui("INSERT INTO Fabbricati (IDFabbricato, IDOpera) VALUES (1,'Scuola');" &
               "INSERT INTO Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) VALUES (1,'Esistente',0,1);" &
               "INSERT INTO Componenti (IDFabbricato, IDSubsistema, nomecomponente, IDModello, idinserimento) VALUES (1,1,'Vecchio',8,1);" &
               "INSERT INTO Schede (IDFabbricato, IDComponente, nomeschede, idinserimento) VALUES (1,1,'Vecchia',1);" &
               "INSERT INTO Des_componenti (IDComponente, bottone, Titolo) VALUES ('1','bot4','Vecchio'),('1','bot2','Vecchio');" &
               "INSERT INTO Tab_Bottoni (IDSchede, IDBottoni, Titolo) VALUES (1,'B_anom','Vecchia'),(1,'B_cont','Vecchio');", progetto)
        Principale().ApriProgetto(progetto)
        Dim indice = MaintPro.My.MyProject.Forms.Indice
        ' Selecting the building in the project index tells the copy where the new elements go.
        Clic(Nodo(indice.TVIndice, "Scuola"))

        Dim arc = Apri()
        arc.TSPCheck.PerformClick()
        Nodo(arc.TVArchivio, "Strutture").Checked = True
        Nodo(arc.TVArchivio, "Impianti d'aria").Checked = True
        Dim testi = Messaggi(Sub() arc.TSPToProg.PerformClick())
        Assert.Empty(testi)

        ' Under Scuola, the existing subsystem is index 0, so the copied Strutture is index 1,
        ' with Pilastro two levels below it.
        Assert.Equal("Pilastro", Nodo(indice.TVIndice, "Scuola").Nodes(1).Nodes(0).Nodes(0).Text)
        Assert.Equal("2/1/Parti portanti", Valore(progetto, "select IDSubsistema || '/' || IDFabbricato || '/' || descrizione from Subsistemi where nomesubsistema = 'Strutture'"))
        Assert.Equal("2/2/8/In c.a.", Valore(progetto, "select IDComponente || '/' || IDSubsistema || '/' || IDModello || '/' || descrizione from Componenti where nomecomponente = 'Pilastri'"))
        Assert.Equal("2/2/Non forare", Valore(progetto, "select IDSchede || '/' || IDComponente || '/' || usocorretto from Schede where nomeschede = 'Pilastro'"))
        ' IDComponente is compared as the text '2', matching how the seed stores it. Both entries
        ' moved to the new component.
        Assert.Equal("bot2/Piano terra;bot4/Resistenza", Valore(progetto, "select group_concat(x, ';') from (select bottone || '/' || Titolo as x from Des_componenti where IDComponente = '2' order by bottone)"))
        Assert.Equal("B_anom/Fessure;B_cont/Verifica;B_isdi/Fine Vita", Valore(progetto, "select group_concat(x, ';') from (select IDBottoni || '/' || Titolo as x from Tab_Bottoni where IDSchede = 2 order by IDBottoni)"))
        ' i legami puntano alle righe nuove del progetto
        Assert.Equal("Verifica-Resistenza", Valore(progetto, "select b.Titolo || '-' || d.Titolo from Tab_Con_RP l join Tab_Bottoni b on b.IDTabBot = l.IDTabBot join Des_componenti d on d.PrimaryKey = l.KeyID"))
        Assert.Equal("Verifica-Fessure", Valore(progetto, "select b.Titolo || '-' || a.Titolo from Tab_Con_AN l join Tab_Bottoni b on b.IDTabBot = l.IDTabBot join Tab_Bottoni a on a.IDTabBot = l.KeyID"))
        ' il nome con l'apostrofo si salva com'è
        Assert.Equal(1L, Valore(progetto, "select count(*) from Subsistemi where nomesubsistema = 'Impianti d''aria'"))
        ' Closing the project after the archive leaves no project open for the next test.
        Chiudi(arc)
        Principale().ChiudiProgetto()
    End Sub

    <Fact>
    Public Sub CercaUnTestoNellAlbero()
        ArchivioDiProva()
        Dim arc = Apri()
        ' Search opens as an MDI child that keeps a reference to the calling form. A lowercase
        ' query finds 'Pilastro', selects it and stores it in GbNodeArc.
        arc.TSPCerca.PerformClick()
        Dim cerca = Principale().MdiChildren.OfType(Of frmCercaTesto)().Single()
        Assert.Equal("Cerca testo in Archivio", cerca.Text)
        Assert.Same(arc, cerca.Fchiamante)
        cerca.TBCerca.Text = "pilastro"
        cerca.BTNTrova.PerformClick()
        Assert.Equal("Pilastro", arc.TVArchivio.SelectedNode.Text)
        Assert.Same(arc.TVArchivio.SelectedNode, GbNodeArc)
        cerca.Close()
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub LImmagineDellaSchedaStaNellArchivio()
        ArchivioDiProva()
        ' A real 4×3 PNG is written so that the stored length can be compared with the file's byte
        ' length.
        Dim png = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".png")
        Using bmp As New Drawing.Bitmap(4, 3)
            bmp.Save(png, Drawing.Imaging.ImageFormat.Png)
        End Using
        Dim arc = ApriScheda()
        Dim suArchivio As Boolean
        Dim vista = Finestra(Of frmImmagine)(Sub() arc.TSPCompoImm.PerformClick(),
                                             Sub(f)
                                                 ' Read while the image window is open, to show that
                                                 ' MyConn points at the archive during the edit.
                                                 suArchivio = MyConn Is aconn
                                                 f.CaricaFile(png)
                                             End Sub)
        Assert.True(vista)
        Assert.True(suArchivio)
        ' After the window closes, MyConn points back at the project connection.
        Assert.Same(pconn, MyConn)
        ' Equal lengths show that the image is stored in the sheet row as the file's raw bytes.
        Assert.Equal(CLng(New IO.FileInfo(png).Length), Valore(Archivio, "select length(immagine) from Schede where IDSchede = 1"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub LeTabelleDiSupportoSonoQuelleDellArchivio()
        ArchivioDiProva()
        Dim arc = ApriScheda()
        Clic(Nodo(arc.TVCompoA, "Verifica"))
        Dim letti As New List(Of String)
        ' Each support window is opened modally by its button. Rinomina records which connection
        ' it uses and its first description, then renames that row.
        Assert.True(Finestra(Of frmDitte)(Sub() arc.BTN5Ditte.PerformClick(), Sub(f) letti.Add(Rinomina(f.DGVDitte))))
        Assert.True(Finestra(Of frmControlli)(Sub() arc.BTN5An.PerformClick(), Sub(f) letti.Add(Rinomina(f.DGVControlli))))
        DoppioClic(Nodo(arc.TVArchivio, "Pilastri"))
        Clic(Nodo(arc.TVCompoA, "Resistenza"))
        Assert.True(Finestra(Of frmCLRequisiti)(Sub() arc.BTNReq.PerformClick(), Sub(f) letti.Add(Rinomina(f.DGVRequisiti))))
        ' Each entry reads 'True', meaning the window was working on the archive connection,
        ' followed by the first row's description.
        Assert.Equal({"True Impresa edile", "True Controllo a vista", "True Non definita"}, letti)
        Assert.Same(pconn, MyConn)
        ' The renamed descriptions end up in the archive copy, and MyConn has returned to the
        ' project connection.
        Assert.Equal("Impresa edile (archivio)", Valore(Archivio, "select Descrizione from Tab_Ditte where ID = 1"))
        Assert.Equal("Controllo a vista (archivio)", Valore(Archivio, "select Descrizione from Tab_Controllo where ID = 1"))
        Assert.Equal("Non definita (archivio)", Valore(Archivio, "select Descrizione from Tab_CL_Requisiti where ID_Req = 1"))
        Chiudi(arc)
    End Sub

    ''' <summary>
    ''' Dice se la finestra lavora sull'archivio e che descrizione ha la prima riga, poi la cambia.
    ''' </summary>
    Private Function Rinomina(ByVal griglia As DataGridView) As String
        ' Assumes the grid has at least one row and a column named Descrizione.
        Dim cella = griglia.Rows(0).Cells("Descrizione")
        ' Concatenating a Boolean with & gives 'True' or 'False', so the result reads like 'True
        ' Impresa edile'.
        Dim letto As String = (MyConn Is aconn) & " " & cella.Value
        cella.Value = cella.Value & " (archivio)"
        Return letto
    End Function

    ' ----- Le regole

    <Fact>
    Public Sub LaVersioneDimostrativaTieneVentiElementi()
        ' Twenty-five subsystems are seeded, without the default branch.
        Dim sql As String = ""
        For i = 1 To 25
            sql &= "INSERT INTO Subsistemi (IDFabbricato, nomesubsistema, Vuoto, idinserimento) VALUES (0,'Sub " & i & "',0," & i & ");"
        Next
        ArchivioDiProva(sql)
        Dim arc As MaintPro.Archivio = Nothing
        Dim testi = Messaggi(Sub() arc = Apri())
        ' Opening shows one message and loads only 20 of them. The limit hides rows rather than
        ' deleting them, since the count stays at 25.
        Assert.Equal({"Sono stati inseriti già 20 elementi!"}, testi)
        Assert.Equal(20, arc.TVArchivio.Nodes(0).Nodes.Count)
        Clic(arc.TVArchivio.Nodes(0))
        ' Adding is refused with the same message, and no row is inserted.
        testi = Messaggi(Sub() arc.TSPAddSub.PerformClick())
        Assert.Equal({"Sono stati inseriti già 20 elementi!"}, testi)
        Assert.Equal(25L, Conta("Subsistemi"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub DopoLaSecondaPaginaUnAltraVoceSiApreSullaPrima()
        ' Extra rows give each kind a second item: a second bot3, a second bot4 and a second
        ' B_cont.
        ArchivioDiProva(RAMO & "INSERT INTO Des_componenti (IDComponente, bottone, Titolo) VALUES ('1','bot3','Manuale'),('1','bot3','Schemi'),('1','bot4','Durata');" &
                        "INSERT INTO Tab_Bottoni (IDSchede, IDBottoni, Titolo) VALUES (1,'B_cont','Pulizia');")
        Dim arc = Apri()
        ' Opens an item, moves to its second page, then clicks another item of the same kind. The
        ' first page must be visible again; seconda is the assertion message.
        Dim prova = Sub(elemento As String, prima As String, avanti As Button, seconda As String, pagina As Control)
                        DoppioClic(Nodo(arc.TVArchivio, elemento))
                        Clic(Nodo(arc.TVCompoA, prima))
                        avanti.PerformClick()
                        Clic(Nodo(arc.TVCompoA, seconda))
                        Assert.True(pagina.Visible, seconda)
                    End Sub
        prova("Pilastri", "Manuale", arc.BTNRight1, "Schemi", arc.TLPBot1)
        prova("Pilastri", "Resistenza", arc.BTNRight3, "Durata", arc.TLPBot3)
        prova("Pilastro", "Verifica", arc.BTNRight5, "Pulizia", arc.TLPBot5)
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub EliminareUnSubsistemaPortaViaTuttoIlSuoContenuto()
        ArchivioDiProva()
        Dim arc = Apri()
        ' Deleting a subsystem removes everything the seed placed under it, down to both link
        ' tables, while Impianti stays.
        Clic(Nodo(arc.TVArchivio, "Strutture"))
        Messaggi(Sub() arc.TSPDel.PerformClick(), DialogResult.Yes)
        For Each tabella In {"Componenti", "Schede", "Des_componenti", "Tab_Bottoni", "Tab_Con_RP", "Tab_Con_AN"}
            Assert.Equal(0L, Conta(tabella))
        Next
        Assert.Equal({"Impianti"}, TestiDi(arc.TVArchivio.Nodes(0).Nodes))
        Assert.Equal(1L, Conta("Subsistemi"))
        Chiudi(arc)
    End Sub

    <Fact>
    Public Sub UnArchivioDiVersioneVecchiaVieneAggiornatoAllApertura()
        ' The archive is downgraded: the version is lowered, model bottone6 is set to 'Null' and
        ' every B_isdi row is removed.
        ArchivioDiProva(RAMO & "UPDATE Versione SET Versione = '2020'; UPDATE Modelli SET bottone6 = 'Null'; DELETE FROM Tab_Bottoni WHERE IDBottoni = 'B_isdi';")
        Dim arc = Apri()
        ' The version row is not rewritten, but the model is repaired and the end-of-life row of
        ' sheet 1 is re-created.
        Assert.Equal("2020", ControllaVersioneArchivio())
        Assert.Equal("B_isdi", Valore(Archivio, "select bottone6 from Modelli where PrimaryKey = 8"))
        Assert.Equal("Fine Vita", Valore(Archivio, "select Titolo from Tab_Bottoni where IDSchede = 1 and IDBottoni = 'B_isdi'"))
        Chiudi(arc)
    End Sub

End Class
