' Handles the user-interface events for this form's tree views and rich text boxes. TVArchivio is
' custom-painted so that the selected node gets its own highlight, and its root nodes switch image
' indexes when any node expands or collapses. Check changes in both TVArchivio and TVCompoA go to
' the shared CheckNodes helper along with the node's new checked state. Mouse presses on each rich
' text box are sent to the single myRTBcmenu object, together with the box that was pressed.
Imports System.IO, System.Threading, Microsoft.VisualBasic.FileIO.FileSystem
Imports MaintPro.RenvevikContextMenu

Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Selection is tested as a bit flag because e.State can combine several TreeNodeStates at
    ''' once. The rectangle is filled first and the text is drawn with Color.Empty as its back
    ''' color, so the fill alone provides the background in both branches.
    ''' </summary>
    Private Sub TVArchivio_DrawNode(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawTreeNodeEventArgs) Handles TVArchivio.DrawNode
        If (e.State And TreeNodeStates.Selected) <> 0 Then
            e.Graphics.FillRectangle(Brushes.LightGreen, e.Bounds)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, e.Node.NodeFont, e.Bounds, Color.Black, Color.Empty, TextFormatFlags.VerticalCenter)
        Else
            e.Graphics.FillRectangle(SystemBrushes.Window, e.Bounds)
            TextRenderer.DrawText(e.Graphics, e.Node.Text, e.Node.NodeFont, e.Bounds, SystemColors.WindowText, Color.Empty, TextFormatFlags.VerticalCenter)
        End If
    End Sub
    ''' <summary>
    ''' Sets image index 1 on every root node of TVArchivio, whichever node was expanded, because
    ''' e.Node is not consulted. Child nodes keep their own indexes.
    ''' </summary>
    Private Sub TVArchivio_AfterExpand(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TVArchivio.AfterExpand
        With TVArchivio
            For n As Integer = 0 To .Nodes.Count - 1
                .Nodes(n).ImageIndex = 1
            Next
        End With
    End Sub
    ''' <summary>
    ''' Counterpart of AfterExpand: every root node gets image index 2 after any collapse.
    ''' </summary>
    Private Sub TVArchivio_AfterCollapse(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles TVArchivio.AfterCollapse
        With TVArchivio
            For n As Integer = 0 To .Nodes.Count - 1
                .Nodes(n).ImageIndex = 2
            Next
        End With
    End Sub
    ''' <summary>
    ''' Passes the node and its new Checked value to CheckNodes. TVCompoA uses the same helper, so
    ''' changing CheckNodes affects both trees.
    ''' </summary>
    Private Sub TVArchivio_AfterCheck(ByVal sender As System.Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TVArchivio.AfterCheck
        CheckNodes(e.Node, e.Node.Checked)
    End Sub
    Private Sub TVCompoA_AfterCheck(sender As Object, e As TreeViewEventArgs) Handles TVCompoA.AfterCheck
        CheckNodes(e.Node, e.Node.Checked)
    End Sub
    ''' <summary>
    ''' Each MouseDown handler from here on passes its own rich text box and the mouse arguments to
    ''' the one shared myRTBcmenu. A new field that needs the same menu needs one more handler like
    ''' these.
    ''' </summary>
    Private Sub RTBBot1Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot1Des.MouseDown
        myRTBcmenu.Display(RTBBot1Des, e)
    End Sub
    Private Sub RTBBot2Luogo_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot2Luogo.MouseDown
        myRTBcmenu.Display(RTBBot2Luogo, e)
    End Sub
    Private Sub RTBBot2Pro_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot2Pro.MouseDown
        myRTBcmenu.Display(RTBBot2Pro, e)
    End Sub
    Private Sub RTBBot3Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot3Des.MouseDown
        myRTBcmenu.Display(RTBBot3Des, e)
    End Sub
    Private Sub RTBBot4Liv_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot4Liv.MouseDown
        myRTBcmenu.Display(RTBBot4Liv, e)
    End Sub
    Private Sub RTBBot4Norm_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot4Norm.MouseDown
        myRTBcmenu.Display(RTBBot4Norm, e)
    End Sub
    Private Sub RTBBot4Prest_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot4Prest.MouseDown
        myRTBcmenu.Display(RTBBot4Prest, e)
    End Sub
    Private Sub RTBBot5Des_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBBot5Des.MouseDown
        myRTBcmenu.Display(RTBBot5Des, e)
    End Sub
    Private Sub RTBOperaDes_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBOperaDes.MouseDown
        myRTBcmenu.Display(RTBOperaDes, e)
    End Sub
    Private Sub RTBSchedeDes_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBSchedeDes.MouseDown
        myRTBcmenu.Display(RTBSchedeDes, e)
    End Sub
    ''' <summary>
    ''' Like the others, this handler names the box explicitly instead of using sender, so the
    ''' argument must be kept in step with the Handles clause.
    ''' </summary>
    Private Sub RTBSchedeUso_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RTBSchedeUso.MouseDown
        myRTBcmenu.Display(RTBSchedeUso, e)
    End Sub

End Class
