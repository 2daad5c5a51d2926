' Declares the control and state fields of a Windows Forms form that inherits Form and is marked
' as designer-generated. It has two DataGridView grids, text boxes, check boxes, labels and a set
' of AGEButton command buttons. It also holds helper objects from the AGEClass, AGEForms, AGEGrid
' and AGETables libraries. The constructor builds the controls, and Dispose releases the component
' container before the base form.
Imports AGEClass
Imports LandeDor
Imports Microsoft.ReportViewer.WinForms
Imports Microsoft.VisualBasic.FileIO
Imports FAST.FAST
Imports FAST.FSBoleto
Imports System.Data.SqlClient
Imports System.Security
Imports System.ServiceModel.Security.Tokens
Imports System.Xml
Imports AGE.User

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets handler methods attach to these controls through Handles clauses.
    ''' </summary>
    Friend WithEvents VisualFind As Label
    Friend WithEvents ContaContabil As TextBox
    Friend WithEvents CDC As TextBox
    Friend WithEvents FormaPagto As TextBox
    Friend WithEvents lbClose As Label
    Friend WithEvents LineFocus As Label
    Friend WithEvents FormaPagtoNr As TextBox
    Friend WithEvents Movimentos As TextBox
    Friend WithEvents ContaContabilNr As TextBox
    Friend WithEvents CDCNr As TextBox
    Friend WithEvents sqlComp As TextBox
    Friend WithEvents sqlBanco As TextBox
    Friend WithEvents vlReceber As TextBox
    Friend WithEvents EMail As TextBox
    Friend WithEvents PWD As TextBox
    Friend WithEvents pDTEmissao As CheckBox
    Friend WithEvents pDTVencimento As CheckBox
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents lbCaption As Label
    Friend WithEvents dgHeader As DataGridView
    Friend WithEvents cmdOrderUp As AGEForms.AGEButton
    Friend WithEvents cmdExportar As AGEForms.AGEButton
    Friend WithEvents cmdPrint As AGEForms.AGEButton
    Friend WithEvents cmdOperador As AGEForms.AGEButton
    Friend WithEvents cmdOrder As AGEForms.AGEButton
    Friend WithEvents cmdFiltro As AGEForms.AGEButton
    Friend WithEvents cmdAReceber As AGEForms.AGEButton
    Friend WithEvents cmdRecebido As AGEForms.AGEButton
    Friend WithEvents cmdGeral As AGEForms.AGEButton
    Friend WithEvents cmdCancelado As AGEForms.AGEButton
    Friend WithEvents cmdReceber As AGEForms.AGEButton
    Friend WithEvents cmdAcordo As AGEForms.AGEButton
    Friend WithEvents cmdBaixarS As AGEForms.AGEButton
    Friend WithEvents cmdProtestar As AGEForms.AGEButton
    Friend WithEvents cmdReport As AGEForms.AGEButton
    Friend WithEvents prnBoleto As AGEForms.AGEButton
    Friend WithEvents prnEmail As AGEForms.AGEButton
    Friend WithEvents prnCnab As AGEForms.AGEButton
    Friend WithEvents cmdCancelaBoleto As AGEForms.AGEButton
    Friend WithEvents lbVBar As Label
    Friend WithEvents lbVbarx As Label

    ''' <summary>
    ''' Flag and point offset kept between mouse events.
    ''' </summary>
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    Private nRowChange As Integer
    Private wHeader As Integer
    ''' <summary>
    ''' Both start at zero and keep that value until other form code assigns them.
    ''' </summary>
    Dim nRowHeader As Integer = 0
    Dim nRowHeightMin As Integer = 0
    Dim pathExcel As String = ""
    Dim curVisao As String = ""
    Dim PastaBoleto As String = ""
    Dim nPesquisa As String = ""

    ''' <summary>
    ''' Both tables stay Nothing until assigned, so code that reads them must run after they are
    ''' set.
    ''' </summary>
    Dim dtPesquisa As DataTable
    Dim dtConta As DataTable

    '/* Criação do XML de Grades */
    Private xmlGrade As XElement

    Dim TTForm As ToolTip


    ''' <summary>
    ''' Only declared here, so it stays Nothing until an instance is created, unlike the helpers
    ''' below.
    ''' </summary>
    Dim clsPesquisa As AGEClass.AGEPCobranca

    ''' <summary>
    ''' Each of these helpers is created once for each form instance, when the form object is
    ''' constructed.
    ''' </summary>
    Dim clsQuery As New AGEClass.AGEQuery

    Dim clsCtrls As New AGEForms.FormControls

    Dim clsForm As New AGEForms.AGEForm

    Dim clsDGV As New AGEGrid.DGV

    Dim clsGetTable As New AGETables.GetTables

    Dim clsKeyb As New AGEForms.KeyBoard

    ''' <summary>
    ''' Stored as text, not as a number, with a starting value of "0".
    ''' </summary>
    Dim nPrazoBaixa As String = "0"

    Dim strSacador As String = ""

    ''' <summary>
    ''' Starts at -1 rather than zero.
    ''' </summary>
    Dim nFormaBoleto As Integer = -1

    ''' <summary>
    ''' InitializeComponent must run before any control field above is used, since those fields stay
    ''' Nothing until it assigns them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the components
        ' throws.
        Try
            ' Managed components are released only on an explicit dispose, and only when the
            ' container was created.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
