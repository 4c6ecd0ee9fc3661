' Holds the designer-generated half of a Windows Forms dialog, together with the form-level state
' that its event code works on. A tab control carries five pages, each laid out with a
' TableLayoutPanel of labels, check boxes, radio buttons and two date pickers. A toolstrip button
' sits alongside them. The form also keeps strings used as file names, an RtfTagProducer from
' DLLRTF1, one shared OleDbCommand, and six groups of adapter, DataTable, command builder and
' BindingSource, one group per table. The constructor must run InitializeComponent before any
' control field is used, because until then every control field is Nothing.
Imports System.Runtime.InteropServices
Imports DLLRTF1
Imports System.Data.OleDb


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmStampe
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Try/Finally makes sure MyBase.Dispose still runs and releases the window handle even if
        ' disposing the component container throws.
        Try
            ' The container is disposed only on an explicit Dispose call (disposing = True), not
            ' from finalization. A form that never had non-visual components added leaves
            ' components as Nothing.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The base call is made with the same flag so that the Form's own cleanup follows the
            ' same managed-or-not path.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Because these controls are declared WithEvents, Handles clauses can bind to them, and
    ''' assigning a new instance moves those handlers onto that instance.
    ''' </summary>
    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage4 As System.Windows.Forms.TabPage
    Friend WithEvents TLPScelta As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lbl_stampe As System.Windows.Forms.Label
    Friend WithEvents Option1 As System.Windows.Forms.RadioButton
    Friend WithEvents Option2 As System.Windows.Forms.RadioButton
    Friend WithEvents Check_unico As System.Windows.Forms.CheckBox
    Friend WithEvents Check_preview As System.Windows.Forms.CheckBox
    Friend WithEvents Check_pdf As System.Windows.Forms.CheckBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents TabPage5 As System.Windows.Forms.TabPage
    Friend WithEvents TLPGenerale As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Ck_gen As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_Costi As System.Windows.Forms.CheckBox
    Friend WithEvents Lab_gen As System.Windows.Forms.Label
    Friend WithEvents Lab_Costi As System.Windows.Forms.Label
    Friend WithEvents DTP_DI As System.Windows.Forms.DateTimePicker
    Friend WithEvents DTP_DF As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label_DI As System.Windows.Forms.Label
    Friend WithEvents Label_DF As System.Windows.Forms.Label
    Friend WithEvents TabPage6 As System.Windows.Forms.TabPage
    Friend WithEvents TLPProg As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Ck_pm As System.Windows.Forms.CheckBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Ck_sp As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_sc_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_sc As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_si_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_si As System.Windows.Forms.CheckBox
    Friend WithEvents Lab_si As System.Windows.Forms.Label
    Friend WithEvents Lab_sc As System.Windows.Forms.Label
    Friend WithEvents Lab_sp As System.Windows.Forms.Label
    Friend WithEvents Ck_sp_rq_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_sp_rq_pre As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_sp_rq_nor As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_sp_co_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_sp_co As System.Windows.Forms.CheckBox
    Friend WithEvents TabPage7 As System.Windows.Forms.TabPage
    Friend WithEvents TLPManMan As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Ck_mm As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_rq_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_in_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_rq_nor As System.Windows.Forms.CheckBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Ck_mm_co As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_in_ut As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_in_dit As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_an_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_imm As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_co_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_co_ut As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mm_co_dit As System.Windows.Forms.CheckBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Lab_mm As System.Windows.Forms.Label
    Friend WithEvents TabPage8 As System.Windows.Forms.TabPage
    Friend WithEvents TLPManUso As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents Ck_mu As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mu_des As System.Windows.Forms.CheckBox
    Friend WithEvents Ck_mu_imm As System.Windows.Forms.CheckBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Lab_mu As System.Windows.Forms.Label
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TSPEsci As System.Windows.Forms.ToolStripButton

    Dim Nomefile As String
    Dim NomefileIN As String
    ''' <summary>
    ''' Starts as Nothing, so it has to be assigned before any member of it is called.
    ''' </summary>
    Dim OggettoRTFTag As DLLRTF1.RtfTagProducer
    Dim fl_stampa As String
    Dim ctr_stampe As Integer
    Dim nome_gen As String
    Dim nome_sint As String
    Dim nome_scon As String
    Dim nome_spre As String
    Dim nome_man As String
    Dim nome_uso As String
    Dim nome_fivi As String
    Dim nome_cost As String
    Dim nome_arve As String
    Dim nome_quar As String
    ''' <summary>
    ''' A two-dimensional string array with no bounds yet; it has to be ReDim'd before any element
    ''' is written.
    ''' </summary>
    Dim ANA(,) As String
    Dim Com_Esci_C As Boolean
    Dim CostiDataIn As Date
    Dim CostiDataFin As Date
    ''' <summary>
    ''' Declared without an As clause, so it is typed Object and takes whatever value is later
    ''' stored in it.
    ''' </summary>
    Dim DeltaCosti

    ''' <summary>
    ''' A single command object kept at form level, so every use shares its CommandText, Connection
    ''' and Parameters unless they are reset each time.
    ''' </summary>
    Dim STcmd As New OleDbCommand

    ''' <summary>
    ''' Each table uses the same four-field pattern: the adapter fills the DataTable, the
    ''' BindingSource exposes it to controls, and the command builder is tied to the adapter. The
    ''' adapter field itself starts as Nothing.
    ''' </summary>
    Dim OperaDA As OleDbDataAdapter
    Dim OperaTable As New DataTable
    Dim OperaCB As New OleDbCommandBuilder(OperaDA)
    Dim OperaBS As New BindingSource

    Dim SubsisDA As OleDbDataAdapter
    Dim SubsisTable As New DataTable
    Dim SubsisCB As New OleDbCommandBuilder(SubsisDA)
    Dim SubsisBS As New BindingSource

    Dim CompoDA As OleDbDataAdapter
    Dim CompoTable As New DataTable
    Dim CompoCB As New OleDbCommandBuilder(CompoDA)
    Dim CompoBS As New BindingSource

    Dim SchedeDA As OleDbDataAdapter
    Dim SchedeTable As New DataTable
    Dim SchedeCB As New OleDbCommandBuilder(SchedeDA)
    Dim SchedeBS As New BindingSource

    Dim CompoDesDA As OleDbDataAdapter
    Dim CompoDesTable As New DataTable
    Dim CompoDesCB As New OleDbCommandBuilder(CompoDesDA)
    Dim CompoDesBS As New BindingSource

    Dim TabBottoniDA As OleDbDataAdapter
    Dim TabBottoniTable As New DataTable
    Dim TabBottoniCB As New OleDbCommandBuilder(TabBottoniDA)
    Dim TabBottoniBS As New BindingSource

    ''' <summary>
    ''' An opaque RGB value of red 46, green 96 and blue 206, kept for use as a form colour.
    ''' </summary>
    Dim MyColor As Color = Color.FromArgb(46, 96, 206)

    Dim fl_open As Boolean

    Dim CostoMan As Double

    ''' <summary>
    ''' Field initializers run when the form object is constructed, before the constructor body.
    ''' These values therefore describe the primary screen at that moment, not when the form is
    ''' shown or if the display changes.
    ''' </summary>
    Dim MyWidth As Integer = Screen.PrimaryScreen.Bounds.Width
    Dim MyHeight As Integer = Screen.PrimaryScreen.Bounds.Height
    ''' <summary>
    ''' BitsPerPixel reports the primary screen's colour depth, for example 32.
    ''' </summary>
    Dim DPIxPX As Integer = Screen.PrimaryScreen.BitsPerPixel

    ''' <summary>
    ''' InitializeComponent creates and lays out the controls declared above. Code placed after it
    ''' can rely on those fields being set.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
