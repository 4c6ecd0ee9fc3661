Public Class frmCercaTesto

    ' Form che ha aperto la ricerca (Indice o Archivio)
    Public Fchiamante As Form

    ''' <summary>
    ''' L'albero in cui cercare: TVCerca_I se la ricerca è stata aperta dall'Indice,
    ''' altrimenti TVCerca_A dell'Archivio.
    ''' </summary>
    Private Function AlberoCerca() As TreeView
        If TVCerca_I IsNot Nothing AndAlso TVCerca_I.FindForm() Is Fchiamante Then
            Return TVCerca_I
        End If
        Return TVCerca_A
    End Function

    ' Tutti i nodi dell'albero, nell'ordine in cui si vedono
    Private Sub ElencaNodi(ByVal nodi As TreeNodeCollection, ByVal lista As List(Of TreeNode))
        For Each nodo As TreeNode In nodi
            lista.Add(nodo)
            ElencaNodi(nodo.Nodes, lista)
        Next
    End Sub

    ''' <summary>
    ''' Cerca, dopo il nodo scelto e ripartendo dall'inizio, il primo nodo che contiene il testo;
    ''' lo sceglie e lo rende visibile.
    ''' </summary>
    Private Sub BTNTrova_Click(sender As Object, e As EventArgs) Handles BTNTrova.Click
        Dim albero As TreeView = AlberoCerca()
        If albero Is Nothing Or TBCerca.Text = "" Then Exit Sub

        Dim lista As New List(Of TreeNode)
        ElencaNodi(albero.Nodes, lista)
        Dim inizio As Integer = lista.IndexOf(albero.SelectedNode) + 1
        For n As Integer = 0 To lista.Count - 1
            Dim nodo As TreeNode = lista((inizio + n) Mod lista.Count)
            If InStr(nodo.Text, TBCerca.Text, CompareMethod.Text) > 0 Then
                albero.SelectedNode = nodo
                nodo.EnsureVisible()
                ' I comandi dell'Indice e dell'Archivio lavorano sul nodo globale
                If albero Is TVCerca_I Then
                    GbNodePro = nodo
                Else
                    GbNodeArc = nodo
                End If
                Exit Sub
            End If
        Next
        MsgBox("Testo non trovato!", MsgBoxStyle.Information, Me.Text)
    End Sub

    Private Sub BTNChiudi_Click(sender As Object, e As EventArgs) Handles BTNChiudi.Click
        Me.Close()
    End Sub

End Class
