' Sets up the archive form and fills its tree from bound data. On load it picks icon sizes and
' image lists from the ScaleForm factor, hides the secondary panels, and docks TLPArchivio in the
' first panel of SplitContOpera. It then calls ApriDatabase, and the model routines only when
' ControllaVersioneArchivio does not return "2024". RiempiTreeViewArchivio builds a root node, one
' node per SubsisBS row, and component nodes from CompoBS filtered by subsystem. ControlloChiave
' is checked after each insertion and can stop the build early.
Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

    Private Sub Archivio_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.SuspendLayout()
        'ridimensiona se schermo altisssima ris sette tre (4k)
        If ScaleForm(Me) > 2.0 Then
            ToolStrip1.ImageScalingSize = New Size(40, 40)
            ToolStripCompoDown.ImageScalingSize = New Size(40, 40)
            ToolStripOperaDown.ImageScalingSize = New Size(40, 40)
            CurrentImmageList = Me.ImageList3
            ' Me.Controls holds only direct children, so buttons nested inside panels are not
            ' reached; ctrl is untyped, so imagelist is set by late binding.
            For Each ctrl In Me.Controls
                If TypeOf ctrl Is Button Then
                    ctrl.imagelist = Me.ImageList4
                End If
            Next
        Else
            CurrentImmageList = Me.ImageList1
            For Each ctrl In Me.Controls
                If TypeOf ctrl Is Button Then
                    ctrl.imagelist = Me.ImageList2
                End If
            Next
        End If

        TLPOpera.Visible = False
        TLPCompo.Visible = False
        TLPSchede.Visible = False
        TLPBot1.Visible = False
        TLPBot2.Visible = False
        TLPBot3.Visible = False
        TLPBot4.Visible = False
        TLPBot5.Visible = False
        TLPBot6.Visible = False
        TLPBot7.Visible = False
        SplitContCompo.Visible = False
        SplitContBottoni.Visible = False
        TSPToProg.Enabled = False
        ' MdiParent must already be set or this line fails; with a 1600-pixel parent, Width is 800
        ' and the splitter sits at 780.
        Width = MdiParent.Width / 2
        With SplitContOpera
            .Dock = DockStyle.Fill
            .TabIndex = 1
            .SplitterWidth = 4
            .Orientation = Orientation.Vertical
            .Panel1.Controls.Add(TLPArchivio)
            .SplitterDistance = Width - 20
            .Panel2Collapsed = True
        End With
        TLPArchivio.Dock = DockStyle.Fill

        ToolTipArchivio.SetToolTip(BTN5Ditte, "Apri Ditte")
        ToolTipArchivio.SetToolTip(BTNReq, "Apri Classe Requisiti")
        ToolTipArchivio.SetToolTip(BTN5An, "Apri Controlli")
        ToolTipArchivio.SetToolTip(BTN7CER, "Codici CER")

        Me.ResumeLayout()
        ApriDatabase()

        ' Both calls come after ApriDatabase and run only when the returned version differs from
        ' "2024".
        If ControllaVersioneArchivio() <> "2024" Then
            VerificaModelli()
            AggiungiFineVita()
        End If

        TSPFiltro.SelectedIndex = 0
    End Sub

    Private Sub RiempiTreeViewArchivio()
        ' The marquee bar stays visible for the whole build and is hidden at the end, or on the
        ' early exit in VisualizzaIndiceArchivio.
        With MDIMaint.TSProgressBar
            .Style = ProgressBarStyle.Marquee
            .MarqueeAnimationSpeed = 30
            .Visible = True
        End With
        With TVArchivio
            .SuspendLayout()
            .Dock = DockStyle.Fill
            .ImageList = CurrentImmageList
            .ImageIndex = 0
            .SelectedImageIndex = 1
            .AllowDrop = True
            .DrawMode = TreeViewDrawMode.OwnerDrawText
            .Nodes.Clear()
            .BeginUpdate()
            VisualizzaIndiceArchivio(AddNodeI_Archivio())
            .EndUpdate()
            ' Nodes(0) is always the root added by AddNodeI_Archivio, since the tree was cleared
            ' just before.
            .SelectedNode = .Nodes(0)
            .ResumeLayout()
        End With
        MDIMaint.TSProgressBar.Visible = False
    End Sub

    Private Function AddNodeI_Archivio() As Integer

        ' The tree was just cleared, so the returned index is 0.
        Dim nodedb As TreeNode = TVArchivio.Nodes.Add("0", "Archivio", 1, 1)
        nodedb.Tag = "Archivio"
        nodedb.Expand()
        Dim n_fab As Integer = nodedb.Index

        Return n_fab

    End Function

    Private Sub VisualizzaIndiceArchivio(ByVal n_fab As Int32)
        Dim subnode As TreeNode = Nothing
        Dim i_imageindex As Int32
        'Visualizzazione Nodi 
        If SubsisBS.Count <> 0 Then
            SubsisBS.MoveFirst()
            'inserisce Subsistemi
            For Each itemSS In SubsisBS
                ' A Vuoto value outside 0 to 3 keeps the previous row's image index, or 0 on the
                ' first row.
                Select Case itemSS("Vuoto")
                    Case 0 : i_imageindex = 3 'subsistemi
                    Case 1 : i_imageindex = 15 'vuoto
                    Case 2 : i_imageindex = 13 'informazioni
                    Case 3 : i_imageindex = 14 'disattivati
                End Select
                ' Keys are built as the id plus a suffix; for example, id 7 gives "7 IDSub".
                subnode = TVArchivio.Nodes(n_fab).Nodes.Add(itemSS("IDSubsistema") & " IDSub", itemSS("nomesubsistema").ToString, i_imageindex, i_imageindex)
                subnode.Tag = "Subsistemi"
                GetCompoProgetto(subnode, itemSS("IDSubsistema"))
                'Condiziona l'aggiunta degli elementi
                If ControlloChiave(TVArchivio) = True Then
                    MsgBox("Sono stati inseriti già 20 elementi!", MsgBoxStyle.Exclamation, "Attenzione")
                    MDIMaint.TSProgressBar.Visible = False
                    TVArchivio.ExpandAll()
                    Exit Sub
                End If
            Next
            ' This is reached only after the loop ends, and it expands the root node.
            subnode.Parent.Expand()
        End If
    End Sub

    Private Function GetCompoProgetto(ByRef subnode, ByVal idSS) As Boolean
        Dim CompoOK As Boolean = False
        ' Each call replaces the shared filter, so only this subsystem's components are listed.
        CompoBS.Filter = "idsubsistema = '" & idSS & "'"
        CompoBS.Sort = "idinserimento"
        CompoTable.DefaultView.RowFilter = CompoBS.Filter
        ' Returns False when the subsystem has no components.
        If CompoBS.Count = 0 Then Return CompoOK
        CompoBS.MoveFirst()

        For Each itemC In CompoBS
            Dim componenti = subnode.Nodes.Add(itemC("IDComponente") & " IDComp", itemC("nomecomponente").ToString, 4, 4)
            componenti.Tag = "Componenti"
            GetSchedaProgetto(componenti, itemC("IDComponente"))
            ' The caller ignores this False and calls ControlloChiave again itself, which shows
            ' the message.
            If ControlloChiave(TVArchivio) = True Then
                CompoOK = False
                Return CompoOK
            End If
        Next

        CompoOK = True
        CompoBS.Filter = ""
        Return CompoOK
    End Function

End Class
