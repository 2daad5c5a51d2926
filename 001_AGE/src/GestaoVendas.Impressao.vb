Imports Frags.Forms.Tools
Imports Frags.Forms.Methods
Imports Frags.Forms
Imports Galdenix
Imports MeGrid
Imports Newtonsoft.Json.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports System.IO
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Data.SqlTypes
Imports System.Reflection
Imports System.Xml.Linq
Imports System.Drawing
Imports AGEControls
Imports AGEDeclares.Mula
Imports ACBrLib.Core
Imports ACBrLib.Eventos
Imports System.Security.Permissions
Imports DBSQL

Partial Public Class GestaoVendas
    Inherits Form


#Region "Fields Grid"

    ''' <summary>
    ''' Draws one merged header over clsPesquisa.colspan columns of dgHeader. With a colspan below 2
    ''' there is nothing to merge, so the default painting stays.
    ''' </summary>
    Private Sub HeaderCellPaint(sender As Object, e As DataGridViewCellPaintingEventArgs)
        If clsPesquisa.colspan < 2 Then
            Exit Sub
        End If

        With dgHeader
            ' Only columns to the right of the fixed column are merged. Each of them repaints the
            ' whole span from its own cell.
            If e.ColumnIndex > .Columns(clsPesquisa.fixedcol).Index Then
                ' Trailing underscores are trimmed to find the base column of the span: "Total_"
                ' and "Total__" both lead to "Total". Its header text and back colour are drawn
                ' for every copy.
                Dim ColName As String = .Columns(e.ColumnIndex).Name.TrimEnd("_"c)
                Dim ColIndex As Integer = .Columns(ColName).Index
                Dim ColWidth As Integer

                Try
                    'scroll header ao sair da coluna de origem/// 
                    Dim dg = .GetColumnDisplayRectangle(e.ColumnIndex, True)

                    Select Case dg.Width
                        Case = .GetColumnDisplayRectangle(e.ColumnIndex, False).Width 'coluna displayed

                        Case Else
                            Select Case .Columns(ColName).Displayed
                                Case False
                                    Select Case keyDirection
                                        Case Keys.Right
                                            .HorizontalScrollingOffset += dg.Width
                                        Case Keys.Left
                                            .HorizontalScrollingOffset -= dg.Width
                                    End Select
                            End Select
                    End Select

                    ' Row index -1 is the header row. The span starts at the base column's header,
                    ' but its width comes from the cell being painted.
                    Dim rec As Rectangle = .GetCellDisplayRectangle(ColIndex, -1, True)
                    ColWidth = .GetCellDisplayRectangle(e.ColumnIndex, -1, True).Width

                    rec.X += 0
                    rec.Y += 1
                    rec.Height -= 2
                    ' Example: cells 80 pixels wide with colspan 3 give a span of 80 * 3 - 1 = 239
                    ' pixels.
                    rec.Width = ColWidth * clsPesquisa.colspan - 1

                    ' This rectangle is one pixel wider and is filled with the grid colour first.
                    ' Filling the back colour over it leaves a one-pixel grid line on the right
                    ' edge.
                    Dim cRecModificado As New Rectangle(rec.X, rec.Top, rec.Width + 1, rec.Height)

                    Using brGrid As New SolidBrush(.GridColor), brBack As New SolidBrush(.Columns(ColIndex).HeaderCell.Style.BackColor)
                        e.Graphics.FillRectangle(brGrid, cRecModificado)
                        e.Graphics.FillRectangle(brBack, rec)
                    End Using

                    rec.Y += 1

                    ' The text is centred both ways and wraps inside the whole span.
                    Dim TextFlags As TextFormatFlags = TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak

                    TextRenderer.DrawText(e.Graphics, .Columns(ColIndex).HeaderText, .ColumnHeadersDefaultCellStyle.Font, rec, .Columns(e.ColumnIndex).HeaderCell.Style.ForeColor, TextFlags)

                Catch ex As Exception
                    Exit Sub
                End Try
            End If
        End With
    End Sub

    ''' <summary>
    ''' calls holds method names separated by commas. Each name is looked up on this form, ignoring
    ''' case, among non-public instance methods only. It is run with no arguments and its result is
    ''' read as a Boolean. For "A,B", B runs only if A returned True.
    ''' </summary>
    Private Function CallMetodos(calls As String) As Boolean
        CallMetodos = True

        Dim mtdNames As String() = calls.Split(","c)

        Try
            For Each nf As String In mtdNames
                Dim mi As MethodInfo = Me.GetType.GetMethod(nf,
                    BindingFlags.IgnoreCase Or
                    BindingFlags.Instance Or
                    BindingFlags.NonPublic Or
                    BindingFlags.InvokeMethod)

                ' A name that is not found, or a method that needs arguments, raises an error
                ' here. That error makes the whole result False.
                CallMetodos = CBool(mi.Invoke(Me, New Object() {}))

                If CallMetodos = False Then
                    Exit For
                End If
            Next

        Catch ex As Exception
            CallMetodos = False
        End Try
    End Function

    ''' <summary>
    ''' Makes dgHeader's container exactly as tall as the header plus all rows, plus one pixel.
    ''' </summary>
    Private Sub AjustedgHeader()
        'ajuste de altura do dgHeader
        Dim iHeight As Integer = dgHeader.ColumnHeadersHeight
        For Each row As DataGridViewRow In dgHeader.Rows
            iHeight += row.Height
        Next
        dgHeader.Parent.Height = iHeight + 1

        If Not clsPesquisa.colresize = "" Then
            ' A WColResize of 0 means no width is stored yet. The grid column's width is stored
            ' once, before ResizeCol narrows it. Later calls then start from that width and do not
            ' shrink the column again.
            If WColResize = 0 Then
                WColResize = FGrade.Columns(clsPesquisa.colresize).Width
            End If

            ResizeCol()
        End If
    End Sub

    Private Sub ResizeCol()
        ' Visible converts to 1 or 0, so the scroll bar's width counts only while the bar is
        ' shown.
        Dim VScrollBar As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        Dim ScrollBarWidth As Integer = VScrollBar.Width * Convert.ToInt32(VScrollBar.Visible)

        ' Example: with WColResize = 200 and a visible 17-pixel bar, the column becomes 183 pixels
        ' wide. Once the bar hides, it is 200 again.
        FGrade.Columns(clsPesquisa.colresize).Width = WColResize - ScrollBarWidth

        Dim BorderHeader As Control
        BorderHeader = Me.Controls.Find("BorderHeader", True).FirstOrDefault

        ' The header column copies the grid column's width, so the merged header stays lined up
        ' with the data below.
        dgHeader.Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width

        If ScrollBarWidth = 0 Then
        Else
            ' BorderHeader takes the scroll bar's width to fill the header area above the bar. It
            ' and the side lines swap visibility as the bar appears or hides.
            BorderHeader.Width = Math.Abs(ScrollBarWidth) - 0
        End If

        BorderHeader.Visible = VScrollBar.Visible
        dgHeader.Parent.Controls("LineLeft").Visible = Not VScrollBar.Visible
        dgHeader.Parent.Controls("LineRight").Visible = Not VScrollBar.Visible
    End Sub
#End Region

#Region " CHECKBOXS "

    ''' <summary>
    ''' The Dialog panel's Tag gives projeto and agrupa values. The checks that SelectCtrls picks by
    ''' relation for those values are unchecked and disabled on every click, so unchecking the
    ''' sender leaves them off.
    ''' </summary>
    Private Sub CheckVisao(sender As Galdenix.Check)
        With CType(Controls("Dialog"), Panel)
            Dim xe As XElement = XElement.Parse(.Tag.ToString)

            Dim ctrls = OForm.Controls.SelectCtrls(.Controls.OfType(Of Galdenix.Check), "relation", False, {xe.@projeto, xe.@agrupa})

            For Each chx As Galdenix.Check In ctrls
                chx.Checked = False
                chx.Enabled = False
            Next

            If sender.Checked Then
                Dim relation As String = OForm.XETag.[Attribute](sender, "relation")
                ' Any other checked box with a different relation is unchecked. Only one relation
                ' group stays checked at a time.
                Dim lstToCheck = (From CheckX In .Controls.OfType(Of Galdenix.Check)() Where CheckX.Checked Where OForm.XETag.[Attribute](CheckX, "relation") <> relation).ToList()
                For Each chx As Galdenix.Check In lstToCheck
                    chx.Checked = False
                Next

                Dim notify As String = OForm.XETag.[Attribute](sender, "notify")
                ' The notify attribute lists relation values separated by ':'. The checks of those
                ' relations are enabled again.
                Dim ctrls_ As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(.Controls.OfType(Of Galdenix.Check), "relation", False, notify.Split(":"c))
                For Each chx As Galdenix.Check In ctrls_
                    chx.Enabled = sender.Checked
                Next

                Dim afterclick As String = OForm.XETag.[Attribute](sender, "afterclick")
                If Not afterclick = "" Then
                    ' afterclick names a non-public instance method. It must take no arguments and
                    ' return Boolean, or CreateDelegate fails. Its result is not used.
                    Dim mi As MethodInfo = Me.GetType.GetMethod(afterclick, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic)

                    Dim _delegate As Func(Of Boolean)
                    _delegate = DirectCast([Delegate].CreateDelegate(GetType(Func(Of Boolean)), Me, mi), Func(Of Boolean))
                    Dim _do = _delegate.Invoke()

                End If
            End If

            ' Buttons whose relation contains ".ba" are usable only while the clicked check is on.
            Dim lstBtnBase = (From btn In .Controls.OfType(Of Galdenix.Button) Where OForm.XETag.[Attribute](btn, "relation").Contains(".ba")).ToList()
            For Each btn As Galdenix.Button In lstBtnBase
                btn.Enabled = sender.Checked
            Next
        End With
    End Sub

    ''' <summary>
    ''' Keeps checked boxes to one relation, like CheckVisao, but changes nothing else.
    ''' </summary>
    Private Sub CheckRelations(sender As Galdenix.Check)
        With CType(Controls("Dialog"), Panel)
            If sender.Checked Then
                Dim relation As String = OForm.XETag.[Attribute](sender, "relation")
                Dim lstToCheck = (From CheckX In .Controls.OfType(Of Galdenix.Check)() Where CheckX.Checked Where OForm.XETag.[Attribute](CheckX, "relation") <> relation).ToList()
                For Each chx As Galdenix.Check In lstToCheck
                    chx.Checked = False
                Next
            End If
        End With
    End Sub

#End Region

#Region " VISOES DATAGRID "

    ''' <summary>
    ''' Checks the date range against the chosen grouping. With no grouping checked it returns True
    ''' and does no date checks.
    ''' </summary>
    Private Function VDIntervalos(sender As Galdenix.Button) As Boolean
        Dim IDatas As Control = Controls("Dialog").Controls("Pesquisas")

        Dim lstAgrupadores As List(Of Galdenix.Check) = New List(Of Galdenix.Check)
        lstAgrupadores.Add(DirectCast(IDatas.Controls("agDia"), Galdenix.Check))
        lstAgrupadores.Add(DirectCast(IDatas.Controls("agSemana"), Galdenix.Check))
        lstAgrupadores.Add(DirectCast(IDatas.Controls("agMes"), Galdenix.Check))
        lstAgrupadores.Add(DirectCast(IDatas.Controls("agAno"), Galdenix.Check))

        Dim lstCheck = lstAgrupadores
        Dim NoChecked As Boolean = lstCheck.All(Function(x) x.Checked = False)

        VDIntervalos = False
        Dim Focus = FGrade.Handle

        ' Cases are tested in order, so empty dates and a reversed range are reported before any
        ' limit. If more than one grouping is checked, Dia is checked before Semana, and Semana
        ' before Mes. Ano alone falls to Case Else and has no limit.
        Select Case True
            Case NoChecked
                VDIntervalos = True
            Case IDatas.Controls("De").Text = ""
                MessageBox.Show("Necessário informar período inicial", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Focus = IDatas.Controls("De").Handle
            Case IDatas.Controls("Ate").Text = ""
                MessageBox.Show("Necessário informar período final", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Focus = IDatas.Controls("Ate").Handle
            Case DateDiff("d", CDate(IDatas.Controls("De").Text), CDate(IDatas.Controls("Ate").Text)) < 0
                MessageBox.Show("Data Final dever maior ou igual a inicial.", Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                Focus = IDatas.Controls("De").Handle
            Case CType(IDatas.Controls("agDia"), Galdenix.Check).Checked
                ' Example: 1 Jan to 30 Jun of a non-leap year is 180 days and passes. 1 Jan to 1
                ' Jul is 181 days and is refused.
                If DateDiff("d", CDate(IDatas.Controls("De").Text), CDate(IDatas.Controls("Ate").Text)) > 180 Then
                    MessageBox.Show("Limite de dias = 180", Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Focus = IDatas.Controls("De").Handle
                Else
                    VDIntervalos = True
                End If
            Case CType(IDatas.Controls("agSemana"), Galdenix.Check).Checked
                If DateDiff("ww", CDate(IDatas.Controls("De").Text), CDate(IDatas.Controls("Ate").Text)) > 48 Then
                    MessageBox.Show("Limite de semanas = 48", Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Focus = IDatas.Controls("De").Handle
                Else
                    VDIntervalos = True
                End If
            Case CType(IDatas.Controls("agMes"), Galdenix.Check).Checked
                If DateDiff("m", CDate(IDatas.Controls("De").Text), CDate(IDatas.Controls("ate").Text)) > 60 Then
                    MessageBox.Show("Limite de meses = 60", Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Focus = IDatas.Controls("De").Handle
                Else
                    VDIntervalos = True
                End If
            Case Else
                VDIntervalos = True
        End Select
        ' Focus stays on the grid unless a case moved it to the date field at fault.
        Control.FromHandle(Focus).Focus()
    End Function

    ''' <summary>
    ''' Lists the reports stored in Relatorio for this form's name and the nPesquisa path, with
    ''' Nothing read as an empty path, sorted by description.
    ''' </summary>
    Private Function ShowReport(sender As Galdenix.Button) As Boolean
        Dim dt As New DataTable
        Dim sqlCmd = "Select Descricao,Report,Params From Relatorio Where Form=@Form And Path=@Path Order By Descricao"
        Using dta As New SqlDataAdapter(sqlCmd, ETL.Global.SQLConnect)
            dta.SelectCommand.Parameters.AddWithValue("@Form", Name)
            dta.SelectCommand.Parameters.AddWithValue("@Path", If(nPesquisa, ""))
            dta.Fill(dt)
        End Using

        If dt.Rows.Count = 0 Then
            ' No report for this form means nothing to pick, and True lets the caller go on.
            Return True
        End If

        Dim xeGrid As New XElement(XElement.Parse(DirectCast(Controls("GridStyle"), Control).Tag))

        Using OBrowse As New ETL.ETLBrowse
            OBrowse.ShowInTaskbar = False
            OBrowse.ShowBrowse(sender, xeGrid, dt)
        End Using

        dt.Clear()
        dt.Dispose()

        Dim xe As New XElement(XElement.Parse(Tag.ToString))
        ' The choice is read from the form's own Tag.
        ShowReport = xe.Attribute("choice").Value = "true"
    End Function

    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        Cursor = Cursors.WaitCursor

        'convert report newparam
        Mula.argReport = String.Format("{0}{1}{2}{3}{4}", dgr.Cells("Report").FormattedValue, vbTab, dgr.Cells("Params").FormattedValue, vbTab, Controls("Result").Controls("Tools").Controls("HGrade").Text)
        ' "grid" makes the report take its values from the grid row first; the form's Tag comes
        ' back afterwards, as ShowReport reads the list's choice there.
        Dim FormTag = Tag
        Tag = "grid"
        FReport.MontarReport(Controls, FGrade.CurrentRow, "", 1, "")
        Tag = FormTag

        FReport.Dispose()
        Cursor = Cursors.Default
        Return True
    End Function

    Private Function ExportExcel(sender As Galdenix.Button) As Boolean
        ' The worksheet name comes from the wks attribute of the current view. The folder comes
        ' from pathExcel. The workbook name and header colours are fixed in the XML.
        Dim wks As String = OForm.XETag.[Attribute](curVisao, "wks")

        Dim strxeExcel As String = String.Format("<Excel workbook='GestaoVenda.xlsx' worksheet='{0}' folder='{1}' >" & vbCrLf &
                               "<HeaderColor BackColor='#EBEDEF' ForeColor='#02735E' />" & vbCrLf &
                               "</Excel>", wks, pathExcel)
        xeExcel = New XElement(XElement.Parse(strxeExcel))

        If Not xeExcel Is Nothing Then
            Cursor = Cursors.WaitCursor

            GridHeaderDetailExcell(dgHeader, FGrade, dtPesquisa, xeExcel, HGrade.Text)

            Cursor = Cursors.Default
        End If
    End Function

    Private Function EscEtiqueta(sender As Control, dgr As DataGridViewRow) As Boolean
        ' The Query cell holds a query name and number split by ';'. Example: "Etq;2" passes "Etq"
        ' and "2" to GetQuery.
        Dim aQuery As String() = dgr.Cells("Query").FormattedValue.ToString.Split(";"c)
        Dim RQuery = DBSQL.Funcs.GetQuery(Name, aQuery(0), aQuery(1))

        If RQuery(0) = "" Then Return False

        ' Values are put into the SQL text by plain text replacement. @EtiquetaNr takes this row's
        ' label number. Each field named in RQuery(1) then takes the selected grid row's value.
        RQuery(0) = RQuery(0).Replace("@EtiquetaNr", dgr.Cells("EtiquetaNr").Value)

        Dim fields As String() = RQuery(1).Split(","c)
        For Each field In fields
            RQuery(0) = RQuery(0).Replace(String.Format("@{0}", field), FGrade.SelectedRows(0).Cells(field).Value)
        Next

        ' This one-row table holds the label number and the final query. CargaETQ copies that row
        ' into a form's EtiquetaNr and Query controls.
        dtEtiqueta = New DataTable
        dtEtiqueta.Columns.Add("EtiquetaNr", GetType(String))
        dtEtiqueta.Columns.Add("Query", GetType(String))
        dtEtiqueta.Rows.Add(dgr.Cells("EtiquetaNr").FormattedValue, RQuery(0))

        PrintETQ.ShowDialog(Me)
        Return True
    End Function

    Private Function CargaETQ(F As Form) As Boolean
        F.Controls("EtiquetaNr").Text = dtEtiqueta.Rows(0)("EtiquetaNr")
        F.Controls("Query").Text = dtEtiqueta.Rows(0)("Query")
        Return True
    End Function

    ''' <summary>
    ''' Needs exactly one selected grid row. With none or several it returns False and shows
    ''' nothing.
    ''' </summary>
    Private Function ShowEtiqueta(sender As Galdenix.Button) As Boolean
        If FGrade.SelectedRows.Count <> 1 Then
            Return False
        End If

        Controls("ETQVenda").Text = FGrade.SelectedRows(0).Cells("ETQVenda").FormattedValue

        If Controls("ETQVenda").Text = "" Then
            ' An empty ETQVenda becomes "%". GetTable finds parameter controls by name, so this
            ' control's text can feed the Browse query run by ShowDTBrowse.
            Controls("ETQVenda").Text = "%"
        End If

        Return ShowDTBrowse(sender)
    End Function

#End Region

End Class
