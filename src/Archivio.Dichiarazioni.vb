Imports System.Data.OleDb
Imports System.ComponentModel
Imports MaintPro.RenvevikContextMenu

Partial Public Class Archivio
    Inherits System.Windows.Forms.Form

#Region "Archivio Declarations"
    Dim flCopiaSchedaSingola As Boolean = False

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Dichiarazione di variabili globali 
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim CurrentImmageList As ImageList = New ImageList

#End Region


#Region "Declarations for Global"

    Dim myRTBcmenu As RtbContextMenu = New RtbContextMenu

    '''''''''''''''''''''''''''''''''''''''''''''''''
    ' Collezione di nodi con spunta verde
    '''''''''''''''''''''''''''''''''''''''''''''''''
    Dim CheckedNodes As New List(Of Windows.Forms.TreeNode)

    Dim flAnRp As Boolean = True
    Dim flStrutture_arc As Boolean = False
#End Region

    ''' <summary>
    ''' Code that touches designer controls must run after InitializeComponent.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' i pannelli si legano ogni volta a voci diverse: i legami tolti vanno spenti
        SpegniLegamiTolti(Me)
    End Sub

    ''' <summary>
    ''' La form è disegnata per uno schermo grande: sotto Mono le tabelle dei pannelli vanno
    ''' ridotte a parte (ScalaTabelle), come .NET fa da sé.
    ''' </summary>
    Protected Overrides Sub ScaleControl(ByVal factor As SizeF, ByVal specified As BoundsSpecified)
        MyBase.ScaleControl(factor, specified)
        If Type.GetType("Mono.Runtime") IsNot Nothing Then ScalaTabelle(Me, factor)
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes the base form release its resources even when disposing the components
        ' throws.
        Try
            ' When disposing is False the call comes from the finalizer, so managed components are
            ' left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
