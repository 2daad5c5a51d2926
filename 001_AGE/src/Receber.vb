' Declares the Receber form's controls and working state: a grid, labels and action buttons, with
' fields for row counters, colors, access data, tables and helper objects. The constructor builds
' the controls, and Dispose releases the component container before the base form is disposed.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Xml.Linq
Imports AGE.AGEForms
Imports AGE.AGEGrid
Imports AGE.AGETables
Imports AGE.QSQL
Imports AGEClass
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Receber
    Inherits System.Windows.Forms.Form

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' WithEvents lets methods with Handles clauses bind to these controls' events; reassigning a
    ''' field moves those bindings to the new control.
    ''' </summary>
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents brVisoes As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents cmdComercial As AGEForms.AGEButton
    Friend WithEvents cmdCobranca As AGEForms.AGEButton
    Friend WithEvents cmdRecebimento As AGEForms.AGEButton
    Friend WithEvents cmdBaixarS As AGEForms.AGEButton
    Friend WithEvents cmdabatimento As AGEForms.AGEButton
    Friend WithEvents cmdcleargrade As AGEForms.AGEButton
    Friend WithEvents cmdTrocaPlano As AGEForms.AGEButton
    Friend WithEvents cmdGerar As AGEForms.AGEButton
    Friend WithEvents cmdAbater As AGEForms.AGEButton
    Friend WithEvents lbCancelado As Label
    Friend WithEvents cmdGravar As AGEForms.AGEButton
    Friend WithEvents lbTitulosRef As Label

    Private isMouseDown As Boolean = False
    Private mouseOffset As Point
    Private nRowItens As Integer = 1
    Private nRowChange As Integer
    Private ModoInsert As Integer = 0
    Private ColorTip As Color = Color.Red
    ''' <summary>
    ''' Field initializers run before the constructor body, so this color is read from Keyb.BoxText
    ''' when the form is created, not when it is shown.
    ''' </summary>
    Private ColorText As Color = Keyb.BoxText.ColorFore
    Private drAcesso As DataRow
    Private HwndCall As IntPtr

    Private xeCaller As XElement 'Dados do Solicitante
    Private clsTables As New PopTables
    Private clsGetTable As New GetTables

    Private clsForm As New AGEForm
    Private clsCtrls As New FormControls
    Private clsKeyb As New KeyBoard
    Private clsCellType As New Keyb.DGCellType

    Private clsAcesso As Acessocls 'Classe de Acessos
    Private clsRotina As New UserApl 'Classe de rotina

    Private clsDGV As New DGV
    Private clsValue As New AGEValue

    Private dtPlano As DataTable
    Private dtReceber As DataTable
    Private dtTitulos As DataTable
    Private TTAbate As DataTable
    Private TTipForm As New ToolTip

    ''' <summary>
    ''' InitializeComponent must run here so the WithEvents controls exist before any handler or
    ''' caller touches them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' On the finalizer path (disposing False) managed objects are left alone, and
            ' components stays Nothing if no component was ever added.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' The Finally block makes the base form dispose even if releasing the components
            ' throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
