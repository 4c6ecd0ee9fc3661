' A partial Windows Forms class that declares the window's controls and the private state its code
' works with. The controls include tool strips, split containers, tree views, table layout panels,
' labels, text and rich text boxes, combo boxes, buttons and image lists. Six groups of fields
' each pair an OleDbDataAdapter, a DataTable, an OleDbCommandBuilder and a BindingSource. In each
' group, the adapter fills the table, the binding source exposes the table to bound controls, and
' the builder gives the adapter the commands it needs to write changes back. The remaining fields
' are tree node references, identifier and text values, and Boolean and Integer flags.
Imports System.Data.OleDb
Imports System.ComponentModel


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Indice
    Inherits System.Windows.Forms.Form

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods of this class handle these controls' events through Handles clauses.
    ''' Friend access makes the controls reachable from any code in the same assembly.
    ''' </summary>
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents SplitContOpera As System.Windows.Forms.SplitContainer
    Friend WithEvents TVIndice As System.Windows.Forms.TreeView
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
    Friend WithEvents TVCompoI As System.Windows.Forms.TreeView
    Friend WithEvents TLPIndice As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelIndice As System.Windows.Forms.Label
    Friend WithEvents TSLCar As System.Windows.Forms.Label
    Friend WithEvents TSCompoLabel As System.Windows.Forms.Label
    Friend WithEvents TLPBot1 As System.Windows.Forms.TableLayoutPanel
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
    Friend WithEvents RTBOperaDes As System.Windows.Forms.RichTextBox
    Friend WithEvents ToolTipIndice As System.Windows.Forms.ToolTip
    Friend WithEvents Label5Euro As System.Windows.Forms.Label
    Friend WithEvents TSPStrutt_on As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPStrutt_off As System.Windows.Forms.ToolStripButton
    ''' <summary>
    ''' Three separate ImageList components, each holding its own set of images.
    ''' </summary>
    Friend WithEvents ImageList2 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList3 As System.Windows.Forms.ImageList
    Friend WithEvents ImageList4 As System.Windows.Forms.ImageList
    Friend WithEvents TLPBot7 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents LabelBot7Titolo As System.Windows.Forms.Label
    Friend WithEvents LabelBot7Des As System.Windows.Forms.Label
    Friend WithEvents RTBBot7Des As System.Windows.Forms.RichTextBox
    Friend WithEvents LabelBot7Nome As System.Windows.Forms.Label
    Friend WithEvents ComboBox7Vita As System.Windows.Forms.ComboBox
    Friend WithEvents LabelBot7CER As System.Windows.Forms.Label
    Friend WithEvents TBBot7CER As System.Windows.Forms.TextBox
    Friend WithEvents BTN7CER As System.Windows.Forms.Button
    ''' <summary>
    ''' A combo box hosted on a tool strip; its item list and selection are reached through the
    ''' ToolStripComboBox members.
    ''' </summary>
    Friend WithEvents TSPFiltro As System.Windows.Forms.ToolStripComboBox

    ''' <summary>
    ''' Both TreeNode references are Nothing until code assigns them, so any use must first check
    ''' that a node was stored.
    ''' </summary>
    Private NodX_OP As TreeNode
    Private NodeBotClick As TreeNode
    ''' <summary>
    ''' Created together with each form instance, so every open form has its own instance rather
    ''' than a shared one.
    ''' </summary>
    Private myRTBcmenu As RenvevikContextMenu.RtbContextMenu = New RenvevikContextMenu.RtbContextMenu()

    'Dichirazione Dataset DatagridView
    Private OperaDA As OleDbDataAdapter
    ''' <summary>
    ''' These three fields complete the group with OperaDA. An OleDbCommandBuilder builds the
    ''' insert, update and delete commands from the adapter's select command, which must return a
    ''' primary key or unique column. Pending edits made through the BindingSource must be ended
    ''' before the adapter's Update writes them to the database.
    ''' </summary>
    Private OperaTable As DataTable
    Private OperaCB As OleDbCommandBuilder
    Private OperaBS As BindingSource

    ''' <summary>
    ''' Same adapter, table, builder and binding source pattern as the Opera group, applied to a
    ''' separate query.
    ''' </summary>
    Private SubsisDA As OleDbDataAdapter
    Private SubsisTable As DataTable
    Private SubsisCB As OleDbCommandBuilder
    Private SubsisBS As BindingSource

    ''' <summary>
    ''' Third group of the same pattern; its table and binding source are independent of the other
    ''' groups.
    ''' </summary>
    Private CompoDA As OleDbDataAdapter
    Private CompoTable As DataTable
    Private CompoCB As OleDbCommandBuilder
    Private CompoBS As BindingSource

    ''' <summary>
    ''' Fourth group; calling Update on each adapter writes only the changes in its own table.
    ''' </summary>
    Private SchedeDA As OleDbDataAdapter
    Private SchedeTable As DataTable
    Private SchedeCB As OleDbCommandBuilder
    Private SchedeBS As BindingSource

    ''' <summary>
    ''' Fifth group, with the same rules on the builder's key requirement and on ending edits before
    ''' Update.
    ''' </summary>
    Private CompoDesDA As OleDbDataAdapter
    Private CompoDesTable As DataTable
    Private CompoDesCB As OleDbCommandBuilder
    Private CompoDesBS As BindingSource

    ''' <summary>
    ''' Sixth group, following the same adapter, table, builder and binding source pattern.
    ''' </summary>
    Private TabBottoniDA As OleDbDataAdapter
    Private TabBottoniTable As DataTable
    Private TabBottoniCB As OleDbCommandBuilder
    Private TabBottoniBS As BindingSource


    ''' <summary>
    ''' A DataRowView is what BindingSource.Current returns when the source is a DataTable. Its Row
    ''' property gives the underlying DataRow.
    ''' </summary>
    Private TabRow As DataRowView

    ''' <summary>
    ''' Holds a reference to an ImageList and is Nothing until assigned.
    ''' </summary>
    Private CurrentImmageList As ImageList

    ''' <summary>
    ''' Each identifier pairs a String with an Object. The Object type can hold DBNull.Value taken
    ''' straight from a DataRow field, which a String or Integer field could not hold.
    ''' </summary>
    Private id_subsistema As String
    Private id_idsubsistema As Object

    ''' <summary>
    ''' These Object and String fields have the same types as the identifier and description values
    ''' above and are kept separately from them.
    ''' </summary>
    Private id_idsubsistema_arc As Object
    Private descrizione_sub_arc As String

    Private descrizione_compo_arc As String
    Private descrizione_sche_arc As String

    Private struttura_vuoto_arc As String

    Private usocorretto_sche_arc As String
    Private immagine_sche_arc As String


    ''' <summary>
    ''' Same String and Object pairing as id_subsistema and id_idsubsistema.
    ''' </summary>
    Private id_compo As String
    Private id_idcompo As Object

    ''' <summary>
    ''' Object typed, so it can also hold DBNull.Value.
    ''' </summary>
    Private id_idcompo_arc As Object


    ''' <summary>
    ''' An Integer, so it starts at 0 and cannot hold DBNull.
    ''' </summary>
    Private id_idmodello As Integer


    ''' <summary>
    ''' Follows the same String, Object and second-Object layout as the other identifier groups.
    ''' </summary>
    Private id_scheda As String
    Private id_idscheda As Object
    Private id_idscheda_arc As Object

    ''' <summary>
    ''' All Boolean flags start as False when the form is created.
    ''' </summary>
    Private fl_addsub As Boolean
    Private fl_addcompo As Boolean
    Private fl_addscheda As Boolean
    Private fl_addop As Boolean
    Private fl_delpro As Boolean
    Private flStrutture As Boolean
    Private flAnRp As Boolean


    ''' <summary>
    ''' An Integer flag that starts at 0, so it can hold more than two states, unlike the Boolean
    ''' flags.
    ''' </summary>
    Private flVuoto As Integer
    Private fl_Verde As Boolean
End Class
