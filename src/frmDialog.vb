' Windows Forms dialog for an Excel add-in that declares the designer-placed controls, a large set
' of controls created in code and held in fields, and the working arrays and setting values the
' form uses. The Excel application, active sheet and active workbook are read from
' Globals.ThisAddIn when the form is instantiated. Every method on the form therefore sees those
' objects as they were at construction, not whichever sheet is active later. The constructor only
' runs InitializeComponent, and all other state starts as Nothing, False or zero until other
' members fill it.
Imports Microsoft.Office.Interop
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class frmDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally makes sure the base Form still releases its handle and child controls even
        ' if disposing the components container throws.
        Try
            ' components stays Nothing when the designer added no non-visual components, and on
            ' finalizer calls (disposing False) managed objects must not be touched.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Designer controls are grouped by numeric suffix: each of 1 to 4 has a type combo box and
    ''' factor, name and low text boxes, and 1 to 3 also have a high text box.
    ''' </summary>
    Friend WithEvents txtLow4 As System.Windows.Forms.TextBox
    Friend WithEvents txtName4 As System.Windows.Forms.TextBox
    Friend WithEvents txtFactor4 As System.Windows.Forms.TextBox
    Friend WithEvents cbType4 As System.Windows.Forms.ComboBox
    Friend WithEvents txtHigh3 As System.Windows.Forms.TextBox
    Friend WithEvents txtLow3 As System.Windows.Forms.TextBox
    Friend WithEvents txtName3 As System.Windows.Forms.TextBox
    Friend WithEvents txtFactor3 As System.Windows.Forms.TextBox
    Friend WithEvents cbType3 As System.Windows.Forms.ComboBox
    Friend WithEvents txtHigh2 As System.Windows.Forms.TextBox
    Friend WithEvents txtLow2 As System.Windows.Forms.TextBox
    Friend WithEvents txtName2 As System.Windows.Forms.TextBox
    Friend WithEvents txtFactor2 As System.Windows.Forms.TextBox
    Friend WithEvents cbType2 As System.Windows.Forms.ComboBox
    Friend WithEvents txtHigh1 As System.Windows.Forms.TextBox
    Friend WithEvents txtLow1 As System.Windows.Forms.TextBox
    Friend WithEvents txtName1 As System.Windows.Forms.TextBox
    Friend WithEvents txtFactor1 As System.Windows.Forms.TextBox
    Friend WithEvents cbType1 As System.Windows.Forms.ComboBox
    Friend WithEvents vsTable As System.Windows.Forms.VScrollBar
    Friend WithEvents feTerms As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents lbSelected As System.Windows.Forms.ListBox
    Friend WithEvents lbAvailable As System.Windows.Forms.ListBox
    Friend WithEvents pbIcon As System.Windows.Forms.PictureBox

    ''' <summary>
    ''' Instance field initializers run before the constructor body, so these three references are
    ''' read once per form instance. If the active sheet is not a worksheet, the conversion to
    ''' Excel.Worksheet raises an error while the form is being created.
    ''' </summary>
    Dim oExcel As Object = Globals.ThisAddIn.Application
    Dim aWS As Excel.Worksheet = Globals.ThisAddIn.Application.ActiveSheet
    Dim aWB As Excel.Workbook = Globals.ThisAddIn.Application.ActiveWorkbook
    ''' <summary>
    ''' These arrays are declared without bounds, so they are Nothing until a ReDim or assignment,
    ''' and code that reads one first must check for Nothing.
    ''' </summary>
    Private ColumnArray() As String
    Dim DOETable(,) As String
    Dim TAva() As String
    Dim TSel() As String
    Dim emptyarray() As String
    Dim tTypeIndex As String
    Dim tFactor As String
    Dim tDesignIndex As String
    Dim tReplicate As String
    Dim tCenter As String
    Dim tBlock As String
    ''' <summary>
    ''' Boolean fields start as False, Double fields as zero and the String fields as Nothing until
    ''' set.
    ''' </summary>
    Dim tRandomize As Boolean
    Dim tRun As String
    Dim tBlock2 As Boolean
    Dim Defarray(,) As String
    Dim sArray() As Double
    Dim currentsel As Double

    ' define the new control variables
    Private tab1 As New TabControl
    Private tab2 As New TabControl

    Private lbCol As New ListBox
    Private lblc1 As New Label
    ''' <summary>
    ''' txtc1 is the only Public control in this set, so code outside the form can read or change it
    ''' directly.
    ''' </summary>
    Public txtc1 As New TextBox
    Private lblc2 As New Label
    Private txtc2 As New TextBox
    Private lblc3 As New Label
    Private txtc3 As New TextBox
    Private lblc4 As New Label
    Private txtc4 As New TextBox
    Private lblc5 As New Label
    Private txtc5 As New TextBox
    Private lblc6 As New Label
    Private txtc6 As New TextBox
    Private lblc7 As New Label
    Private txtc7 As New TextBox
    Private lblc8 As New Label
    Private txtc8 As New TextBox
    Private lblc9 As New Label
    Private txtc9 As New TextBox
    Private lblc10 As New Label
    Private txtc10 As New TextBox
    Private lblc11 As New Label
    Private txtc11 As New TextBox
    Private lblc12 As New Label
    Private txtc12 As New TextBox
    Private lblcm1 As New Label
    Private txtcm1 As New TextBox
    Private lblcm2 As New Label
    Private txtcm2 As New TextBox
    Private lblcm3 As New Label
    Private txtcm3 As New TextBox

    Private lblp1 As New Label
    Private lblp2 As New Label
    Private lblp3 As New Label
    Private lblp4 As New Label
    Private lblp5 As New Label
    Private lblp6 As New Label
    Private txtp1 As New TextBox
    Private txtp2 As New TextBox
    Private txtp3 As New TextBox
    Private txtp4 As New TextBox
    Private txtp5 As New TextBox
    Private txtp6 As New TextBox

    Private lblp7 As New Label
    Private txtp7 As New TextBox
    Private lblp8 As New Label
    Private txtp8 As New TextBox
    Private lblp9 As New Label
    Private txtp9 As New TextBox
    Private lblp10 As New Label
    Private txtp10 As New TextBox
    Private lblp11 As New Label
    Private txtp11 As New TextBox
    Private lblp12 As New Label
    Private txtp12 As New TextBox
    Private lbl0 As New Label
    Private lbl1 As New Label

    Private lblcb1 As New Label
    Private cb1 As New ComboBox
    Private lblcb2 As New Label
    Private cb2 As New ComboBox
    Private lblcb3 As New Label
    Private cb3 As New ComboBox
    Private lblcb4 As New Label
    Private cb4 As New ComboBox
    Private lblcb5 As New Label
    Private cb5 As New ComboBox
    Private lblcb6 As New Label
    Private cb6 As New ComboBox
    Private cb7 As New ComboBox
    Private cb8 As New ComboBox
    Private cb9 As New ComboBox
    Private cb10 As New ComboBox
    Private cb11 As New ComboBox

    Private lblcb12 As New Label
    Private cb12 As New ComboBox

    Private lblck1 As New Label
    Private ck1 As New CheckBox
    Private lblck2 As New Label
    Private ck2 As New CheckBox
    Private lblck3 As New Label
    Private ck3 As New CheckBox
    Private lblck4 As New Label
    Private ck4 As New CheckBox
    Private lblck5 As New Label
    Private ck5 As New CheckBox
    Private lblck6 As New Label
    Private ck6 As New CheckBox
    Private lblck7 As New Label
    Private ck7 As New CheckBox
    Private lblck8 As New Label
    Private ck8 As New CheckBox
    Private lblck9 As New Label
    Private ck9 As New CheckBox
    Private lblck10 As New Label
    Private ck10 As New CheckBox

    Private butSubmit As New Button
    Private butCancel As New Button
    Private butHelp As New Button
    Private but1 As New Button
    Private but2 As New Button
    Private but3 As New Button
    Private but4 As New Button
    Private but5 As New Button
    Private but6 As New Button

    Private formName As String
    Dim TestExampleNo As Integer

    ''' <summary>
    ''' singleControl starts as Nothing and typeControl as zero until assigned.
    ''' </summary>
    Private singleControl As TextBox
    Private typeControl As Integer

    ''' <summary>
    ''' InitializeComponent must run first so the designer controls exist before any code touches
    ''' them. The field initializers above have already run by this point.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
