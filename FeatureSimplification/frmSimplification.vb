' Holds the designer-side declarations of the simplification form: its WinForms controls,
' including a tabbed options area and an error-metrics grid with FID and state columns, plus the
' form's private state. That state includes original and simplified edge layers, a doubly
' connected edge list, a point index, tolerance values, metric definitions and map graphics lists.
' The constructor builds the controls through InitializeComponent, and Dispose releases the
' component container before handing off to the base Form.
Imports System.Windows.Forms
Imports DotSpatial.Data
Imports TalneTro.Spatial
Imports DotSpatial.Controls
Imports DotSpatial.Symbology
Imports SpatialIndexing.twoDTree
Imports TalneTro.Feedback
Imports System.Data.OleDb
Imports TalneTro.Collections
Imports topology
Imports topology.modSegmentCollapse
Imports topology.Scale
Imports SpatialIndexing
Imports System.Drawing

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmSimplification
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Declared WithEvents so methods can attach to their events with Handles clauses. Each stays
    ''' Nothing until InitializeComponent assigns it.
    ''' </summary>
    Friend WithEvents checkShowOriginal As System.Windows.Forms.CheckBox
    Friend WithEvents radCollapse As System.Windows.Forms.RadioButton
    Friend WithEvents txtCircleSize As System.Windows.Forms.TextBox
    Friend WithEvents chkShowReferenceCircle As System.Windows.Forms.CheckBox
    Friend WithEvents lblCircleUnits As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents dgvErrorMetrics As System.Windows.Forms.DataGridView
    Friend WithEvents radTest As System.Windows.Forms.RadioButton
    Friend WithEvents panelErrorMetrics As System.Windows.Forms.Panel
    Friend WithEvents lblErrorMetrics As System.Windows.Forms.Label
    Friend WithEvents tabGroupLeft As System.Windows.Forms.TabControl
    Friend WithEvents tabScale As System.Windows.Forms.TabPage
    Friend WithEvents grpTargetScale As System.Windows.Forms.GroupBox
    Friend WithEvents grpCurrentScale As System.Windows.Forms.GroupBox
    Friend WithEvents tabOptions As System.Windows.Forms.TabPage
    Friend WithEvents panelErrorTitleBar As System.Windows.Forms.Panel
    Friend WithEvents btnForceErrorCalc As System.Windows.Forms.Button
    Friend WithEvents tabTargets As System.Windows.Forms.TabPage
    Friend WithEvents flowTargets As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents colFID As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents colState As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents lblAsteriskExplanation As System.Windows.Forms.Label

    ''' <summary>
    ''' Both layers have no initializer, so they are Nothing until assigned.
    ''' </summary>
    Private smplEdgeLayer As FeatureLayer
    Private origEdgeLayer As FeatureLayer

    Private polyDCEL As DoublyConnectedEdgeList
    Private origPolyFS As FeatureSet
    ''' <summary>
    ''' extentLayer and ptIndex are set to Nothing explicitly, while polyDCEL and origPolyFS are
    ''' Nothing by default.
    ''' </summary>
    Private extentLayer As IMapLayer = Nothing
    Private progTrack As ProgressTracker = New ProgressTracker(lblProgress, Nothing)
    Private ptIndex As twoDTree = Nothing
    Private maxTolerance As Double = 5000
    Private mapFuncExp As Double = 2
    Private handlingScroll As Boolean = False
    ''' <summary>
    ''' Created as an empty list rather than Nothing, so it can be counted or enumerated before any
    ''' values are added.
    ''' </summary>
    Private sortedToleranceVals As List(Of Double) = New List(Of Double)
    ''' <summary>
    ''' The arrays are declared without a size and stay Nothing until assigned or ReDim'd, so
    ''' indexing them earlier throws a NullReferenceException.
    ''' </summary>
    Private ST() As List(Of simpleTreeNode)
    Private nodeIDList() As List(Of Integer)
    Private simpState() As frmSimplification.eSimpState

    Private areaInflationList As List(Of Double)
    Private nullAreaFieldText As String = "<none>"

    Private isSimplifying As Boolean = False

    Private expensiveCalcVertexLimit As Integer = 500

    ''' <summary>
    ''' Named tuple elements are read as name, target, Function_ and alwaysComputed; the trailing underscore is
    ''' needed because Function is a reserved word in Visual Basic.
    ''' </summary>
    Private metrics As New List(Of (name As String, target As Integer, Function_ As metFunc, alwaysComputed As Boolean))
    ''' <summary>
    ''' Created empty, like metrics, so the lists can be added to without a null check.
    ''' </summary>
    Private metCols As New List(Of DataGridViewTextBoxColumn)
    Private metUDs As New List(Of NumericUpDown)

    ''' <summary>
    ''' Starts at eMouseMode.none.
    ''' </summary>
    Private mouseMode As eMouseMode = eMouseMode.none
    ''' <summary>
    ''' The graphics lists start empty, while the single nearest-node and nearest-segment graphics
    ''' start as Nothing.
    ''' </summary>
    Private expandableNodeGraphics As List(Of PointGraphic) = New List(Of PointGraphic)
    Private nearestNodeGraphic As PointGraphic = Nothing
    Private lastNodeXY As geoPoint
    Private collapsibleSegGraphics As List(Of LineGraphic) = New List(Of LineGraphic)
    Private nearestSegGraphic As LineGraphic = Nothing
    Private errorLocGraphics As List(Of PointGraphic) = New List(Of PointGraphic)
    Private mouseLocation As geoPoint
    Private startPoint As Drawing.Point


    Private isInResizing As Boolean
    Private resizeborderThickness As Integer = 5

    ''' <summary>
    ''' Starts as an empty list of constrained TINs.
    ''' </summary>
    Private origFeatTINs As List(Of cConstrainedTIN) = New List(Of cConstrainedTIN)

    ''' <summary>
    ''' InitializeComponent creates and assigns the WithEvents controls, so no control field can be
    ''' used before this call.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base Form is disposed even if disposing the component
        ' container throws.
        Try
            ' When disposing is False, the call comes from finalization, so managed components are
            ' left alone.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
