Namespace RenvevikContextMenu

    ''' <summary>
    ''' Menu contestuale comune ai RichTextBox: al clic destro compare sulla casella cliccata e
    ''' agisce su quella.
    ''' </summary>
    Public Class RtbContextMenu
        ''' <summary>
        ''' One menu serves every RichTextBox that calls Display. Its items act on whichever box was
        ''' stored in Casella.
        ''' </summary>
        Private ReadOnly Menu As New ContextMenuStrip
        Private Casella As RichTextBox

        Public Sub New()
            ' The lambdas read Casella when an item is clicked, not when they are built. Item
            ' names are the keys Display uses to enable items.
            Menu.Items.Add("Annulla", Nothing, Sub() Casella.Undo()).Name = "Annulla"
            Menu.Items.Add(New ToolStripSeparator)
            Menu.Items.Add("Taglia", Nothing, Sub() Casella.Cut()).Name = "Taglia"
            Menu.Items.Add("Copia", Nothing, Sub() Casella.Copy()).Name = "Copia"
            Menu.Items.Add("Incolla", Nothing, Sub() Casella.Paste()).Name = "Incolla"
            Menu.Items.Add("Elimina", Nothing, Sub() Casella.SelectedText = "").Name = "Elimina"
            Menu.Items.Add(New ToolStripSeparator)
            Menu.Items.Add("Seleziona tutto", Nothing, Sub() Casella.SelectAll()).Name = "Seleziona"
        End Sub

        ''' <summary>Mostra il menu sulla casella, se il clic è col tasto destro.</summary>
        Public Sub Display(ByVal rtb As RichTextBox, ByVal e As MouseEventArgs)
            If e.Button <> MouseButtons.Right Then Exit Sub
            ' Set before Show, so the items act on the box just right-clicked.
            Casella = rtb
            Dim selezione As Boolean = rtb.SelectionLength > 0
            Menu.Items("Annulla").Enabled = rtb.CanUndo
            ' Cut and Delete need a selection and an editable box, while Copy needs only a
            ' selection. Select All is never disabled.
            Menu.Items("Taglia").Enabled = selezione And Not rtb.ReadOnly
            Menu.Items("Copia").Enabled = selezione
            Menu.Items("Incolla").Enabled = Not rtb.ReadOnly
            Menu.Items("Elimina").Enabled = selezione And Not rtb.ReadOnly
            Menu.Show(rtb, e.Location)
        End Sub
    End Class

End Namespace
