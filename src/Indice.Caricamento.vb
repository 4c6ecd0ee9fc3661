' Loads the index form and fills its tree. On load it picks icon sets by screen scale, hides the
' secondary panels, and sizes the form to half its MDI parent. It then runs the database and check
' routines and selects the first filter entry. The tree-filling routines rebuild TVIndice from
' OperaTable with one root per building, narrowing the shared SubsisBS binding source and the
' SubsisTable view to that building's subsystems before subnodes are added. Both fill routines
' read CurrentImmageList, which only the load handler sets, and AddNodeI_Progetto creates each
' root and returns its index for the subnode step.
Imports System.Data.OleDb

Imports System.Math
Imports System.Data.SqlClient

Partial Public Class Indice
    Inherits System.Windows.Forms.Form

#Region "Variabili globali"
#End Region

    Private Sub Indice_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.SuspendLayout()

        ' A scale factor above 2 switches to the 40x40 toolbar icons and the larger image lists;
        ' otherwise the smaller lists are used.
        If ScaleForm(Me) > 2 Then
            '***definisce i sottomenu bloccati
            ToolStrip1.ImageScalingSize = New Size(40, 40)
            ToolStripCompoDown.ImageScalingSize = New Size(40, 40)
            ToolStripOperaDown.ImageScalingSize = New Size(40, 40)

            '***definisce i bottoni prescrizioni in basso a dx

            CurrentImmageList = ImageList3

            ' Only controls placed directly on the form are visited, so buttons inside panels keep
            ' their own image lists.
            For Each MyControl In Me.Controls
                If TypeOf MyControl Is Button Then
                    MyControl.imagelist = ImageList4
                End If
            Next
        Else
            '***definisce i bottoni prescrizioni in basso a dx

            CurrentImmageList = ImageList1

            For Each MyControl In Me.Controls
                If TypeOf MyControl Is Button Then
                    MyControl.imagelist = ImageList2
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
        ' MdiParent is read here, so the form has to be shown as an MDI child.
        Me.Width = CInt(MdiParent.Width / 2)

        With SplitContOpera
            .Dock = DockStyle.Fill
            .TabIndex = 1
            .SplitterWidth = 4
            .Orientation = Orientation.Vertical
            .Panel1.Controls.Add(TLPIndice)
            ' With Panel2 collapsed, TLPIndice takes almost the whole width, leaving 20 pixels of
            ' margin.
            .SplitterDistance = Me.Width - 20

            .Panel2Collapsed = True
        End With

        TLPIndice.Dock = DockStyle.Fill


        ToolTipIndice.SetToolTip(BTN5Ditte, "Apri Ditte")
        ToolTipIndice.SetToolTip(BTNReq, "Apri Classe Requisiti")
        ToolTipIndice.SetToolTip(BTN5An, "Apri Controlli")
        ToolTipIndice.SetToolTip(BTN7CER, "Codici CER")

        ToolTipIndice.SetToolTip(CheckBBot3Man, "Inserisce il Requisito nel Programma delle Prestazioni")

        ' Layout resumes before the database routines run, so the form is fully arranged by the
        ' time they execute.
        Me.ResumeLayout()

        ApriDatabase()

        VerificaIDInserimento()

        VerificaModelli()

        AggiungiFineVita()

        ' Selecting the first filter entry is the last step, after all the setup calls above.
        TSPFiltro.SelectedIndex = 0



    End Sub

    'riempie al TreeIndice con edifici>subsistemi>elementi
    Private Sub RiempiTreeViewIndice()
        Dim c As Integer
        Dim IDfabbrc As Integer
        With TVIndice
            .SuspendLayout()
            .Dock = DockStyle.Fill
            .ImageList = CurrentImmageList
            .ImageIndex = 0
            .SelectedImageIndex = 1
            .AllowDrop = True
            .DrawMode = TreeViewDrawMode.OwnerDrawText
            ' Clearing the nodes makes each call a full rebuild rather than an append.
            .Nodes.Clear()

            .BeginUpdate()

            'riempitreviewIndice by contratto 
            If fl_Cds Then
                InserisciInTVIndiceDaCDS()
            Else
                'Inserisce l'opera/fabbricato (Id opera=0, fabbricato=1 ecc..)
                If OperaTable.Rows.Count = 0 Then
                    AddOpera()
                Else

                    For Each rOpera In OperaTable.Rows
                        IDfabbrc = rOpera("IDFabbricato")

                        ' For example, IDFabbricato 3 with flVuoto 2 gives "idfabbricato = '3' and
                        ' Vuoto=2", while 0 applies no Vuoto condition; any other value leaves the
                        ' filter from the previous row in place.
                        Select Case flVuoto
                            Case 0
                                SubsisBS.Filter = "idfabbricato = '" & IDfabbrc & "'"
                            Case 1
                                SubsisBS.Filter = "idfabbricato = '" & IDfabbrc & "' and Vuoto=1"
                            Case 2
                                SubsisBS.Filter = "idfabbricato = '" & IDfabbrc & "' and Vuoto=2"
                            Case 3
                                SubsisBS.Filter = "idfabbricato = '" & IDfabbrc & "' and Vuoto=3"
                        End Select

                        SubsisBS.Sort = "idinserimento"

                        ' The same filter is copied to the table's default view so that both views
                        ' expose the same subsystems to the subnode step.
                        SubsisTable.DefaultView.RowFilter = SubsisBS.Filter

                        ' The return value is the index of the new node.
                        c = AddNodeI_Progetto(rOpera("IDFabbricato"), rOpera("IDOpera"))

                        ' Add subnodes so we can see the expand buttons.
                        VisualizzaIndiceProgetto(c)
                    Next
                End If
            End If

            .EndUpdate()

            .ExpandAll()

            ' The first root is selected after ExpandAll, so the whole tree is open when selection
            ' happens.
            .SelectedNode = .Nodes.Item(0)


            .ResumeLayout()

        End With

    End Sub

    Private Sub RiempiTreeViewIndiceStrutture()
        Dim c As Integer
        Dim IDfabbrc As Integer
        Me.SuspendLayout()

        With TVIndice
            .SuspendLayout()
            .Dock = DockStyle.Fill
            ' Unlike RiempiTreeViewIndice, this routine also sets StateImageList to the current
            ' set.
            .StateImageList = CurrentImmageList
            .ImageList = CurrentImmageList

            .ImageIndex = 0
            .SelectedImageIndex = 1
            .AllowDrop = True
            .DrawMode = TreeViewDrawMode.OwnerDrawText
            .Nodes.Clear()

            .BeginUpdate()

            'Inserisce l'opera/fabbricato (Id opera=0, fabbricato=1 ecc..)

            If OperaTable.Rows.Count = 0 Then
                AddOpera()
            Else
                For Each rOpera In OperaTable.Rows

                    IDfabbrc = rOpera("IDFabbricato")
                    ' Only subsystems with Vuoto=1 are kept here, whatever flVuoto holds.
                    SubsisBS.Filter = "idfabbricato = '" & IDfabbrc & "' and Vuoto=1"

                    SubsisBS.Sort = "idinserimento"
                    SubsisTable.DefaultView.RowFilter = SubsisBS.Filter

                    ' A building gets a root only if at least one subsystem matches, so buildings
                    ' without structural items are left out.
                    If SubsisBS.Count <> 0 Then

                        ' The return value is the index of the new node.
                        c = AddNodeI_Progetto(rOpera("IDFabbricato"), rOpera("IDOpera"))

                        ' Add subnodes so we can see the expand buttons.
                        VisualizzaIndiceProgetto(c)
                    End If
                Next
            End If

            .EndUpdate()

            .ExpandAll()

            ' When no building qualifies, the structural view is switched off by calling the
            ' toggle's click handler directly after setting flStrutture.
            If .Nodes.Count = 0 Then
                MessageBox.Show("Il progetto non contiene elementi strutturali!", "MaintPro", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                flStrutture = True
                TSPStrutt_off_Click(TSPStrutt_off, New System.EventArgs)
            Else
                .SelectedNode = .Nodes.Item(0)

            End If
            .ResumeLayout()

        End With

        Me.ResumeLayout()

    End Sub

    Private Function AddNodeI_Progetto(ByVal id_op As Integer, ByVal op_des As String) As Integer
        Dim c As Integer
        '*************************************************
        'Inserisce l'opera/fabbricato (Id opera=0, fabbricato=1 ecc..)
        Dim vKey As String
        ' For example, id_op 5 gives the key "5 IDOpera".
        vKey = id_op & " IDOpera"

        With TVIndice
            ' Add the new node.
            Dim NewNode As TreeNode
            ' Image 1 is shown normally and image 2 when the node is selected; the node text is
            ' the value passed as op_des, which callers take from the IDOpera column.
            NewNode = .Nodes.Add(vKey, op_des, 1, 2)

            NewNode.Tag = "Opera"
            NewNode.Expand()
            ' The returned index is the node's position among the root nodes, which
            ' VisualizzaIndiceProgetto receives.
            c = NewNode.Index

            Return c
        End With

    End Function

End Class
