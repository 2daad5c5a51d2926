' Declares the designer-managed half of a Windows Forms window with two DataGridView grids,
' several labels and AGEForms.AGEButton controls, along with private state and helper objects for
' the rest of the class. The constructor calls InitializeComponent. Dispose releases the
' designer's component container before the base form's own disposal.
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Pagar
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            ' The container is disposed only on an explicit Dispose call, not on the finalizer
            ' path, and is skipped when it is Nothing.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents lbClose As Label
    Friend WithEvents LineFocus As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents brVisoes As Label
    Friend WithEvents cmdTrocaPlano As AGEForms.AGEButton
    Friend WithEvents cmdabatimento As AGEForms.AGEButton
    Friend WithEvents cmdBaixarS As AGEForms.AGEButton
    Friend WithEvents cmdPago As AGEForms.AGEButton
    Friend WithEvents cmdPagadoria As AGEForms.AGEButton
    Friend WithEvents cmdComercial As AGEForms.AGEButton
    Friend WithEvents cmdAbater As AGEForms.AGEButton
    Friend WithEvents cmdGerar As AGEForms.AGEButton
    Friend WithEvents VisualFind As Label
    Friend WithEvents Gravar As AGEForms.AGEButton
    Friend WithEvents lbCancelado As Label
    Friend WithEvents cmdGravar As AGEForms.AGEButton
    Friend WithEvents lbTitulosRef As Label

    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private nRowItens As Integer = 1
    Private nRowChange As Integer
    Private xeCaller As XElement
    Private ModoInsert As Integer = 0
    Private ColorTip As Color = Color.Red
    ''' <summary>
    ''' This initializer reads Keyb.BoxText.ColorFore once per form instance, before the constructor
    ''' body runs.
    ''' </summary>
    Private ColorText As Color = Keyb.BoxText.ColorFore

    Private drAcesso As DataRow

    Private clsTables As New AGETables.PopTables
    Private clsGetTable As New AGETables.GetTables
    Private clsForm As New AGEForms.AGEForm
    Private clsCtrls As New AGEForms.FormControls
    Private clsKeyb As New AGEForms.KeyBoard
    Private clsCellType As New Keyb.DGCellType
    ''' <summary>
    ''' Unlike the helpers around it, clsAcesso is not created here and stays Nothing until
    ''' something assigns it.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    Private clsRotina As New QSQL.UserApl
    Private clsDGV As New AGEGrid.DGV
    Private clsValue As New AGEForms.AGEValue

    ''' <summary>
    ''' These four tables start as Nothing and must be assigned before any code uses them.
    ''' </summary>
    Private dtPlano As DataTable
    Private dtPagar As DataTable
    Private dtTitulos As DataTable
    Private TTAbate As DataTable

    Private TTipForm As New ToolTip

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
