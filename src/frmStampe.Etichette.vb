' Gives the print form its look and hover feedback, and checks a database condition for a given
' tab sheet. Labels show tooltips built from form fields when the mouse hovers over them. The
' headers of two tab controls are drawn by this code, so the selected tab stands out. The selected
' tab decides whether Lab_InStampa is visible. Hovering over that label shows a hand cursor only
' for a certain combination of check boxes, and MouseLeave puts the normal cursor back.
Imports System.Data.OleDb
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

	''' <summary>
	''' Hovering shows "Apri: " plus nome_gen as it is at that moment, so the text follows later
	''' changes to the field.
	''' </summary>
	Private Sub Lab_gen_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_gen.MouseHover
		' Because the ToolTip is Static, it is built on the first hover and the same instance is
		' reused on every later hover of this label.
		Static toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_gen, "Apri: " + nome_gen)

	End Sub
	''' <summary>
	''' A new ToolTip is built on each hover, unlike the Static one above, and it shows "Apri: "
	''' plus nome_cost as it is when hovered.
	''' </summary>
	Private Sub Lab_Costi_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_Costi.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_Costi, "Apri: " + nome_cost)

	End Sub
	''' <summary>
	''' Same pattern as Lab_Costi, with nome_sint as the tooltip text.
	''' </summary>
	Private Sub Lab_si_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_si.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_si, "Apri: " + nome_sint)

	End Sub
	Private Sub Lab_sc_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_sc.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_sc, "Apri: " + nome_scon)

	End Sub
	Private Sub Lab_sp_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_sp.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_sp, "Apri: " + nome_spre)

	End Sub
	Private Sub Lab_mm_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_mm.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_mm, "Apri: " + nome_man)

	End Sub
	Private Sub Lab_mu_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_mu.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_mu, "Apri: " + nome_uso)

	End Sub
	Private Sub Lab_FV_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_FV.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_FV, "Apri: " + nome_fivi)

	End Sub
	Private Sub Lab_AV_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_AV.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_AV, "Apri: " + nome_arve)

	End Sub
	''' <summary>
	''' Same per-hover pattern, with nome_quar as the text for Lab_AR.
	''' </summary>
	Private Sub Lab_AR_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_AR.MouseHover
		Dim toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Set up the ToolTip text for the object.
		toolTip1.SetToolTip(Lab_AR, "Apri: " + nome_quar)

	End Sub

	''' <summary>
	''' Returns True if at least one Tab_Bottoni row with IDBottoni 'B_isdi' for this sheet has
	''' Procedura 1 or 2. It returns False when no rows match. For example, rows with Procedura 0
	''' and 2 give True.
	''' </summary>
	Private Function VerificaScheda(ByVal nscheda As Integer) As Boolean
		VerificaScheda = False
		Dim sSQL = "select * from Tab_Bottoni where IDBottoni='B_isdi' and IDSchede = ?"
		Dim cm As New OleDbCommand(sSQL, ModuleMaint.pconn)
		' OleDb binds parameters by position, not by name, so this single value fills the only "?"
		' in the query.
		cm.Parameters.AddWithValue("?", nscheda)
		Dim rs As OleDbDataReader = cm.ExecuteReader()
		Dim procedura As Integer
		While rs.Read()
			' CInt throws InvalidCastException if the Procedura field is DBNull.
			procedura = CInt(rs("Procedura"))
			' Nothing ever sets the result back to False, so one matching row is enough, even if
			' later rows don't match.
			If procedura = 1 Or procedura = 2 Then VerificaScheda = True
		End While
		rs.Close()
	End Function
	''' <summary>
	''' Draws each header of TabControl. The selected tab gets a blue fill with white bold text; the
	''' other tabs get a white fill with blue text.
	''' </summary>
	Private Sub TabControl_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles TabControl.DrawItem
		Dim tp As TabPage = Me.TabControl.TabPages(e.Index)
		Dim rect As Rectangle = Me.TabControl.GetTabRect(e.Index)
		' Grows the rectangle by 2 pixels on each side, so the fill also covers the default tab
		' edge. For example, 80x20 at (10,5) becomes 84x24 at (8,3).
		rect.Inflate(2, 2)
		Dim bkBrush As New SolidBrush(Color.White)
		Dim focusBrush As New SolidBrush(Color.FromArgb(46, 96, 206))
		Dim textBrush As New SolidBrush(Color.White)
		Dim sf As New StringFormat
		sf.Alignment = StringAlignment.Center
		sf.LineAlignment = StringAlignment.Center

		' The result is nonzero only when the Selected flag is part of the item state.
		If Convert.ToBoolean((e.State And DrawItemState.Selected)) Then
			Dim selFont As New Font(e.Font.Name, e.Font.Size, FontStyle.Bold)
			e.Graphics.FillRectangle(focusBrush, rect)
			e.Graphics.DrawString(tp.Text, selFont, textBrush, rect, sf)
			' The bold font is created for each draw, so it is disposed of right after use.
			selFont.Dispose()
		Else
			' textBrush is white, so here it serves as the background of the tabs that are not
			' selected.
			e.Graphics.FillRectangle(textBrush, rect)
			e.Graphics.DrawString(tp.Text, e.Font, focusBrush, rect, sf)
		End If
		bkBrush.Dispose()
		focusBrush.Dispose()
		textBrush.Dispose()
	End Sub
	''' <summary>
	''' Draws TabControl1 headers as text only, with no fill. The selected tab is dark blue bold;
	''' the others are the lighter blue in the normal font.
	''' </summary>
	Private Sub TabControl1_DrawItem(ByVal sender As Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles TabControl1.DrawItem

		Dim tp As TabPage = Me.TabControl1.TabPages(e.Index)
		Dim rect As Rectangle = Me.TabControl1.GetTabRect(e.Index)
		rect.Inflate(2, 2)
		Dim focusBrush As New SolidBrush(Color.FromArgb(46, 96, 206))
		Dim textBrush As New SolidBrush(Color.DarkBlue)
		Dim sf As New StringFormat
		sf.Alignment = StringAlignment.Center
		sf.LineAlignment = StringAlignment.Center

		If Convert.ToBoolean((e.State And DrawItemState.Selected)) Then
			Dim selFont As New Font(e.Font.Name, e.Font.Size, FontStyle.Bold)
			e.Graphics.DrawString(tp.Text, selFont, textBrush, rect, sf)
			selFont.Dispose()
		Else
			e.Graphics.DrawString(tp.Text, e.Font, focusBrush, rect, sf)
		End If

		focusBrush.Dispose()
		textBrush.Dispose()
	End Sub
	''' <summary>
	''' Applies Fill docking to TLPStampe again on every resize. Any exception is caught and
	''' ignored.
	''' </summary>
	Private Sub frmStampe_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

		Try
			TLPStampe.Dock = DockStyle.Fill
		Catch ex As Exception

		End Try

	End Sub

	''' <summary>
	''' Lab_InStampa is visible only while TabPage0 is the selected tab of TabControl.
	''' </summary>
	Private Sub TabControl_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabControl.SelectedIndexChanged
		If TabControl.SelectedTab Is TabPage0 Then
			Lab_InStampa.Visible = True
		Else
			Lab_InStampa.Visible = False
		End If
	End Sub


	''' <summary>
	''' The Static ToolTip persists across hovers, and its text is replaced each time according to
	''' the check boxes.
	''' </summary>
	Private Sub Lab_InStampa_MouseHover(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_InStampa.MouseHover
		Static toolTip1 As New ToolTip With {
			.AutoPopDelay = 5000,
			.InitialDelay = 500,
			.ReshowDelay = 0,
			.UseAnimation = False,
			.ShowAlways = True
		}
		' Only the case of single output with no preview and no PDF gets the hand cursor and a
		' tooltip with the path of the combined RTF file.
		If Check_unico.Checked = True And Check_preview.Checked = False And Check_pdf.Checked = False Then
			Lab_InStampa.Cursor = Cursors.Hand
			' Set up the ToolTip text for the object.
			toolTip1.SetToolTip(Lab_InStampa, "Apri: " + MyPath + Opera_Stampa + "_tot.RTF")
		Else
			' Clearing the text means no tooltip is shown in the other check box combinations.
			toolTip1.SetToolTip(Lab_InStampa, "")
		End If

	End Sub

	''' <summary>
	''' Undoes the hand cursor that the hover handler may have set.
	''' </summary>
	Private Sub Lab_InStampa_MouseLeave(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Lab_InStampa.MouseLeave
		Lab_InStampa.Cursor = Cursors.Default
	End Sub

End Class
