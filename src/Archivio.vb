' Declares the controls and private state of a Windows Forms window built from two TreeView
' controls, several tool strips and a set of TableLayoutPanel editors holding text, rich text,
' combo box, check box, date and numeric inputs. Every control field is declared WithEvents, so
' handlers written with Handles clauses elsewhere in the class stay attached whenever a field is
' assigned a new control. Data access state comes in five groups, each made of an
' OleDbDataAdapter, a DataTable, an OleDbCommandBuilder and a BindingSource, plus one DataRowView.
' String and Object fields keep identifiers and text, and Boolean fields keep flags; these start
' as Nothing, 0 or False until other code sets them. A user32 SetParent declaration is also
' exposed.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' ToolStripButton items such as TSPAddOpera are components rather than controls, so they have
    ''' no window handle of their own and are laid out by the strip that owns them.
    ''' </summary>
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    ''' <summary>
    ''' A SplitContainer exposes Panel1 and Panel2; setting Panel1Collapsed or Panel2Collapsed hides
    ''' one panel and gives the other the whole area.
    ''' </summary>
    Friend WithEvents SplitContOpera As System.Windows.Forms.SplitContainer
    ''' <summary>
    ''' TreeView nodes live in a Nodes collection of TreeNode objects; a node can belong to only one
    ''' tree at a time, so adding a node that is still in a tree raises ArgumentException unless it
    ''' is removed or cloned first.
    ''' </summary>
    Friend WithEvents TVArchivio As System.Windows.Forms.TreeView
    Friend WithEvents TLPOpera As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelOperaNome As System.Windows.Forms.Label
    Friend WithEvents LabelOperaDes As System.Windows.Forms.Label
    Friend WithEvents TBTitolo As System.Windows.Forms.TextBox
    Friend WithEvents ToolStripOperaDown As System.Windows.Forms.ToolStrip
    Friend WithEvents TSPOperaEsci As System.Windows.Forms.ToolStripButton
    Friend WithEvents TLPCompo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents SplitContCompo As System.Windows.Forms.SplitContainer
    Friend WithEvents ToolStripCompoDown As System.Windows.Forms.ToolStrip
    Friend WithEvents LabelCompoNome As System.Windows.Forms.Label
    Friend WithEvents TVCompoA As System.Windows.Forms.TreeView
    Friend WithEvents TLPArchivio As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelArchivio As System.Windows.Forms.Label
    Friend WithEvents TSLCar As System.Windows.Forms.Label
    Friend WithEvents TSCompoLabel As System.Windows.Forms.Label
    Friend WithEvents TLPBot1 As System.Windows.Forms.TableLayoutPanel
    ''' <summary>
    ''' RichTextBox Text returns plain text while Rtf returns the formatted markup, so storing only
    ''' Text loses any formatting the user applied.
    ''' </summary>
    Friend WithEvents RTBBot1Des As System.Windows.Forms.RichTextBox
    Friend WithEvents LabelBot1Titolo As System.Windows.Forms.Label
    Friend WithEvents LabelBot1Des As System.Windows.Forms.Label
    Friend WithEvents TBBot1Nome As System.Windows.Forms.TextBox
    Friend WithEvents BTNRight1 As System.Windows.Forms.Button
    Friend WithEvents SplitContBottoni As System.Windows.Forms.SplitContainer
    Friend WithEvents TLPBot2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents BTNLeft2 As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents RTBBot2Pro As System.Windows.Forms.RichTextBox
    Friend WithEvents RTBBot2Luogo As System.Windows.Forms.RichTextBox
    Friend WithEvents LabelBot1Nome As System.Windows.Forms.Label
    Friend WithEvents LabelBot2Nome As System.Windows.Forms.Label
    Friend WithEvents RTBOperaDes As System.Windows.Forms.RichTextBox
    Friend WithEvents TLPBot3 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelBot3Nome As System.Windows.Forms.Label
    Friend WithEvents LabelBot3Titolo As System.Windows.Forms.Label
    Friend WithEvents LabelBot3Des As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents ComboBox3ClReq As System.Windows.Forms.ComboBox
    Friend WithEvents BTNRight3 As System.Windows.Forms.Button
    Friend WithEvents BTNReq As System.Windows.Forms.Button
    Friend WithEvents CheckBBot3Man As System.Windows.Forms.CheckBox
    Friend WithEvents RTBBot3Des As System.Windows.Forms.RichTextBox
    Friend WithEvents TBBot3Nome As System.Windows.Forms.TextBox
    Friend WithEvents TLPBot4 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelBot4Nome As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents RTBBot4Prest As System.Windows.Forms.RichTextBox
    Friend WithEvents RTBBot4Liv As System.Windows.Forms.RichTextBox
    Friend WithEvents RTBBot4Norm As System.Windows.Forms.RichTextBox
    Friend WithEvents BTNLeft4 As System.Windows.Forms.Button
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents TLPSchede As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelSchedeNome As System.Windows.Forms.Label
    Friend WithEvents LabelSchedeDes As System.Windows.Forms.Label
    Friend WithEvents LabelSchedeUso As System.Windows.Forms.Label
    Friend WithEvents RTBSchedeDes As System.Windows.Forms.RichTextBox
    Friend WithEvents RTBSchedeUso As System.Windows.Forms.RichTextBox
    Friend WithEvents TBTitoloS As System.Windows.Forms.TextBox
    Friend WithEvents TSPCompoEsci As System.Windows.Forms.ToolStripButton
    Friend WithEvents TLPBot5 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelBot5Titolo As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Des As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Pro As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Ditta As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Costo As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Per As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Cad As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Dur As System.Windows.Forms.Label
    Friend WithEvents LabelBot5Sca As System.Windows.Forms.Label
    Friend WithEvents TBBot5Nome As System.Windows.Forms.TextBox
    Friend WithEvents TBBot5Euro As System.Windows.Forms.TextBox
    Friend WithEvents RTBBot5Des As System.Windows.Forms.RichTextBox
    Friend WithEvents ComboBox5Pro As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox5Ditta As System.Windows.Forms.ComboBox
    Friend WithEvents CheckBBot5Utente As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' DateTimePicker Value is a DateTime and can never be Nothing; an empty date can only be shown
    ''' by using ShowCheckBox and reading Checked.
    ''' </summary>
    Friend WithEvents DateTimePicker5 As System.Windows.Forms.DateTimePicker
    ''' <summary>
    ''' NumericUpDown Value is a Decimal kept between Minimum and Maximum; assigning a value outside
    ''' that range raises ArgumentOutOfRangeException.
    ''' </summary>
    Friend WithEvents NumericUpDown5Per As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown5Dur As System.Windows.Forms.NumericUpDown
    Friend WithEvents ComboBox5Cad As System.Windows.Forms.ComboBox
    Friend WithEvents BTN5Ditte As System.Windows.Forms.Button
    Friend WithEvents BTN5An As System.Windows.Forms.Button
    Friend WithEvents LabelBot5Nome As System.Windows.Forms.Label
    Friend WithEvents BTNRight5 As System.Windows.Forms.Button
    Friend WithEvents TLPBot6 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelBot6Nome As System.Windows.Forms.Label
    Friend WithEvents Label21 As System.Windows.Forms.Label
    Friend WithEvents Label22 As System.Windows.Forms.Label
    Friend WithEvents ListView6An As System.Windows.Forms.ListView
    Friend WithEvents ListView6Req As System.Windows.Forms.ListView
    Friend WithEvents ComboBox6Req As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox6An As System.Windows.Forms.ComboBox
    Friend WithEvents BTNLeft6 As System.Windows.Forms.Button
    Friend WithEvents BTN6DelReq As System.Windows.Forms.Button
    Friend WithEvents BTN6DelAn As System.Windows.Forms.Button
    ''' <summary>
    ''' ImageList1 to ImageList4 supply images by index or key to the TreeView, ListView and tool
    ''' strip items that reference them; an index past the end of the list shows no image.
    ''' </summary>
    Friend WithEvents ImageList1 As System.Windows.Forms.ImageList
    Friend WithEvents TBBot5Sca As System.Windows.Forms.TextBox
    Friend WithEvents TSPAddOpera As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPAddSub As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPAddCompo As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPAddScheda As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPToProg As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPDel As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPSu As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPGiu As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPEsp As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPComprimi As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPCheck As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPCerca As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPEsci As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPCompoAdd As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPCompoDel As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPCompoImm As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPCompoEsp As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPCompoComprimi As System.Windows.Forms.ToolStripButton
    Friend WithEvents TSPCompoCheck As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    ''' <summary>
    ''' One ToolTip component can serve every control on the form, because text is registered per
    ''' control through SetToolTip.
    ''' </summary>
    Friend WithEvents ToolTipArchivio As System.Windows.Forms.ToolTip
    Friend WithEvents Label5Euro As System.Windows.Forms.Label
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList3 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList4 As System.Windows.Forms.ImageList
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPCompoCopyM As System.Windows.Forms.ToolStripButton
    Friend WithEvents TLPBot7 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelBot7Titolo As System.Windows.Forms.Label
    Friend WithEvents LabelBot7Des As System.Windows.Forms.Label
    Friend WithEvents RTBBot7Des As System.Windows.Forms.RichTextBox
    Friend WithEvents LabelBot7Nome As System.Windows.Forms.Label
    Friend WithEvents ComboBox7Vita As System.Windows.Forms.ComboBox
    Friend WithEvents LabelBot7CER As System.Windows.Forms.Label
    Friend WithEvents TBBot7CER As System.Windows.Forms.TextBox
    Friend WithEvents TSPStrutt As System.Windows.Forms.ToolStripButton
    Friend WithEvents BTN7CER As System.Windows.Forms.Button
    ''' <summary>
    ''' A ToolStripComboBox hosts a real ComboBox inside the strip; its ComboBox property gives
    ''' access to that inner control.
    ''' </summary>
    Friend WithEvents TSPFiltro As ToolStripComboBox

#Region "      Dati interni"

    ''' <summary>
    ''' TreeNode reference that is Nothing until assigned; if the node is later removed from its
    ''' tree, the object survives but its TreeView property becomes Nothing.
    ''' </summary>
    Private NodX_OP As TreeNode
    ''' <summary>
    ''' Like NodX_OP, it holds a node object, not a copy, so changes made through it show in the
    ''' tree that contains the node.
    ''' </summary>
    Private NodeBotClick As TreeNode

#Region "  Dati del DB (Tabelle, Datarow, Bindingsource etc)..."

    '=**================================  TabSubsis
    Private SubsisDA As System.Data.OleDb.OleDbDataAdapter
    ''' <summary>
    ''' First of five groups with the same layout: an adapter's Fill loads rows into its DataTable,
    ''' the command builder derives insert, update and delete commands from the adapter's select
    ''' command, and the BindingSource is what bound controls read; edits reach the database only
    ''' through the adapter's Update.
    ''' </summary>
    Private SubsisTable As System.Data.DataTable
    ''' <summary>
    ''' A command builder can generate update and delete commands only if the select command targets
    ''' one table and returns a primary key or unique column; otherwise Update raises an exception.
    ''' </summary>
    Private SubsisCB As System.Data.OleDb.OleDbCommandBuilder
    ''' <summary>
    ''' A BindingSource's Position and Current decide which row bound controls show, and Current
    ''' returns a DataRowView when the source is a DataTable.
    ''' </summary>
    Private SubsisBS As System.Windows.Forms.BindingSource

    '=**================================ TabCompo
    Private CompoDA As System.Data.OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Same adapter, table, builder and binding source arrangement as the subsis group, applied to
    ''' the compo table.
    ''' </summary>
    Private CompoTable As System.Data.DataTable
    Private CompoCB As System.Data.OleDb.OleDbCommandBuilder
    Private CompoBS As System.Windows.Forms.BindingSource


    '=**================================ TabSchede
    Private SchedeDA As System.Data.OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Same arrangement again, for the schede table.
    ''' </summary>
    Private SchedeTable As System.Data.DataTable
    Private SchedeCB As System.Data.OleDb.OleDbCommandBuilder
    Private SchedeBS As System.Windows.Forms.BindingSource

    ''' ******************* Sottotabella

    '=**================================ TabCompoDes
    Private CompoDesDA As System.Data.OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Same arrangement, for the compodes table.
    ''' </summary>
    Private CompoDesTable As System.Data.DataTable
    Private CompoDesCB As System.Data.OleDb.OleDbCommandBuilder
    Private CompoDesBS As System.Windows.Forms.BindingSource


    '=**================================ TabBottoni
    Private TabBottoniDA As System.Data.OleDb.OleDbDataAdapter
    ''' <summary>
    ''' Same arrangement, for the bottoni table.
    ''' </summary>
    Private TabBottoniTable As System.Data.DataTable
    Private TabBottoniCB As System.Data.OleDb.OleDbCommandBuilder
    Private TabBottoniBS As System.Windows.Forms.BindingSource

    '=**================================ DataRowView
    Private TabRow As DataRowView


#End Region
#Region "  Gestione ImageList in funzione della Tooltip attiva."

#End Region
#Region "  Id da teletrasmettere con tasto addElemento."

    ''' <summary>
    ''' String identifier, Nothing until set; comparing it with "" in Visual Basic treats Nothing
    ''' and empty as equal.
    ''' </summary>
    Private id_subsistema As String
    ''' <summary>
    ''' With no As clause this field, like id_idsubsistema_arc, is typed Object, so it can hold a
    ''' number, a string or DBNull taken from a row.
    ''' </summary>
    Private id_idsubsistema
    Private id_idsubsistema_arc
    Private descrizione_sub_arc As String

    Private descrizione_compo_arc As String

    Private descrizione_sche_arc As String
    Private usocorretto_sche_arc As String
    Private immagine_sche_arc As String

    Private id_compo As String
    ''' <summary>
    ''' In a comma list sharing one As clause, both names get that type, so id_idcompo and
    ''' id_idcompo_arc are both Object.
    ''' </summary>
    Private id_idcompo, id_idcompo_arc As Object

    ''' <summary>
    ''' Integer field that starts at 0 until assigned.
    ''' </summary>
    Private id_idmodello As Integer
    Private id_scheda As String
    ''' <summary>
    ''' Both id_idscheda and id_idscheda_arc are Object for the same reason as id_idcompo.
    ''' </summary>
    Private id_idscheda, id_idscheda_arc As Object

#End Region
#Region "   Gestione tasti separati per il livello subsis"

    ''' <summary>
    ''' fl_addsub, fl_addcompo and fl_addscheda are separate Booleans, so more than one can be True
    ''' at once unless other code clears them.
    ''' </summary>
    Private fl_addsub As Boolean
    Private fl_addcompo As Boolean
    Private fl_addscheda As Boolean

#End Region
#Region "   Gestione tasto addOpera"

    ''' <summary>
    ''' Boolean flag that starts False.
    ''' </summary>
    Private fl_addop As Boolean

#End Region
#Region "   Gestione tasto eliminaProgr"

    ''' <summary>
    ''' Boolean flag that starts False.
    ''' </summary>
    Private fl_delpro As Boolean

#End Region
#Region "   Gestione tasto di Analisi Richieste Preventive"


    ''' <summary>
    ''' Boolean flag that starts False.
    ''' </summary>
    Private fl_Verde As Boolean

#End Region
#Region "   Gestione Checkbox Treeview"

#End Region

#End Region

    ''' <summary>
    ''' Declare statements are implicitly Shared; Win32 SetParent makes the window hWndChild a child
    ''' of the window nWndPArent, so a control or form Handle passed first is drawn inside the
    ''' second window, and the call returns the previous parent handle, or zero on failure.
    ''' </summary>
    Public Declare Auto Function SetParent Lib "user32" (ByVal hWndChild As IntPtr, ByVal nWndPArent As IntPtr) As Integer

End Class
