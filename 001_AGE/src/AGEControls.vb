Imports System.ComponentModel
Imports System.Globalization
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports LandeDor
Imports MeGrid
Imports Newtonsoft.Json.Linq
Imports DBSQL
Imports CtrlCtrl = System.Windows.Forms.Control
Imports CtrlCheck = Galdenix.Check
Imports Office = Microsoft.Office
Imports System.Runtime.InteropServices
''' <summary>
''' Shared helpers for forms whose controls keep XML settings in their Tag string. Tag attributes
''' such as kbtype, format, defaultvalue, aliasins and calcs drive how control text is validated,
''' focused, formatted into query text, JSON or SqlParameters, totalled, and exported.
''' </summary>
Public Class AGEControls
    ''' <summary>
    ''' Maps operator text to a DateTime comparison. ComparaData looks the key up exactly, so only
    ''' these five spellings work. Any other operator, such as "&lt;&gt;", raises
    ''' KeyNotFoundException.
    ''' </summary>
    Shared ReadOnly comparadores As Dictionary(Of String, Func(Of DateTime, DateTime, Boolean)) = New Dictionary(Of String, Func(Of DateTime, DateTime, Boolean)) From {
        {">", Function(d1, d2) d1 > d2},
        {">=", Function(d1, d2) d1 >= d2},
        {"<", Function(d1, d2) d1 < d2},
        {"<=", Function(d1, d2) d1 <= d2},
        {"=", Function(d1, d2) d1 = d2}
    }
    ''' <summary>
    ''' Runs the validators in dictionary order and stops at the first control whose delegate
    ''' returns False, so True comes back only when every validator passes or the dictionary is
    ''' empty. A failing control that is visible and enabled just gets focus. Otherwise its
    ''' container is looked up in parents and handed to the matching ActiveParent delegate in shows,
    ''' and focus is retried. The result is False in both cases.
    ''' </summary>
    Public Shared Function ValidaFormFunctions(validadores As Dictionary(Of IntPtr, ValidaControl),
                                               parents As Dictionary(Of IntPtr, IntPtr),
                                               shows As Dictionary(Of IntPtr, ActiveParent)) As Boolean

        For Each validation In validadores
            Dim qCtrl = validation.Value
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(validation.Key)
            If Not qCtrl(ctrl) Then
                ' Visible and Enabled are combined with a non-short-circuit And, so both
                ' properties are always read. A hidden or disabled control cannot take focus,
                ' hence the container path below.
                Dim visible As Boolean = ctrl.Visible And ctrl.Enabled
                If visible Then
                    ctrl.Focus()
                    Return False
                End If

                ' FirstOrDefault on a dictionary yields a default pair when the key is absent,
                ' whose Value is IntPtr.Zero. The Zero test therefore means "no registered
                ' parent".
                Dim parent As IntPtr = parents.FirstOrDefault(Function(x) x.Key = validation.Key).Value
                If parent <> IntPtr.Zero Then
                    ' An entry in shows keyed by the same parent handle is required here. Its
                    ' delegate receives the control built from that key, that is, the parent
                    ' container itself.
                    Dim btn = shows.FirstOrDefault(Function(x) x.Key = parent)
                    Dim active = btn.Value
                    active(CtrlCtrl.FromHandle(btn.Key))
                    ' The second check is needed because the delegate may or may not have made the
                    ' control reachable. Focus is only attempted when it now can succeed.
                    If ctrl.Visible And ctrl.Enabled Then
                        ctrl.Focus()
                    End If
                End If
                Return False
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' PartWith is a regular expression whose group 1 captures a control name. Every match is
    ''' replaced with that control's Text, found by a case-insensitive name comparison. Example:
    ''' pattern \[(\w+)\] on "id=[txtId]" with txtId.Text "7" gives "id=7". Names that match no
    ''' control are left in place.
    ''' </summary>
    Public Shared Sub ReplaceQueryPartWithControlValue(ByRef Qry As String,
                                                       PartWith As String,
                                                       Ctrls As IEnumerable(Of CtrlCtrl))
        Dim pattern As Regex = New Regex(PartWith)
        Dim matches = pattern.Matches(Qry)
        ' The match list is taken from the original text. Because String.Replace swaps every
        ' occurrence of the matched text, a placeholder repeated in the query is fully substituted
        ' on its first match, and later matches of it change nothing.
        For Each var As Match In matches
            Dim Ctrl = Ctrls.FirstOrDefault(Function(X) X.Name.ToLower = var.Groups(1).Value.ToLower)
            If Ctrl IsNot Nothing Then
                ' CInt(True) is -1 in Visual Basic, so Math.Abs turns a checked box into 1 and an
                ' unchecked one into 0 before the number is converted to text.
                If TypeOf Ctrl IsNot CtrlCheck Then
                    Qry = Qry.Replace(var.Value, Ctrl.Text)
                Else
                    Qry = Qry.Replace(var.Value, Math.Abs(CInt(CType(Ctrl, CtrlCheck).Checked)))
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Same substitution as ReplaceQueryPartWithControlValue, but the inserted text is shaped by
    ''' the control's Tag XML so it can sit inside SQL. Empty text becomes the defaultvalue
    ''' attribute or the bare word null. Numbers are written with a dot decimal separator. Dates and
    ''' times use the format attribute. Any other text has its single quotes doubled.
    ''' </summary>
    Public Shared Sub ReplacePartWithControlSqlValue(ByRef texto As String,
                                                     PartWith As String,
                                                     Ctrls As IEnumerable(Of CtrlCtrl))
        Dim pattern As Regex = New Regex(PartWith)
        Dim matches = pattern.Matches(texto)
        For Each var As Match In matches
            Dim Ctrl = Ctrls.FirstOrDefault(Function(X) X.Name.ToLower = var.Groups(1).Value.ToLower)
            If Ctrl IsNot Nothing Then
                If TypeOf Ctrl IsNot CtrlCheck Then
                    ' The Tag must hold an XML string. XElement.Parse throws on anything else, and
                    ' a Tag of Nothing throws on ToString.
                    Dim XE As XElement = New XElement(XElement.Parse(Ctrl.Tag.ToString))
                    Dim Value As String = Ctrl.Text
                    If Value = "" Then
                        If XE.Attribute("defaultvalue") IsNot Nothing Then
                            Value = XE.@defaultvalue
                        Else
                            Value = "null"
                        End If
                    Else
                        ' A missing kbtype attribute reads as Nothing and falls to Case Else, so
                        ' the value is treated as text.
                        Select Case XE.@kbtype
                            Case "Int32", "Int64", "Double", "Decimal", "Float", "Number"
                                ' CDec parses with the current culture and the output uses the
                                ' invariant one. Under a comma-decimal culture, "1.234,5" becomes
                                ' 1234.5 and is written as "1234.5".
                                Value = CDec(Value).ToString(CultureInfo.InvariantCulture)
                            Case "Date", "DateTime"
                                Value = CDate(Value).ToString(XE.@format, CultureInfo.InvariantCulture)
                            Case "Time"
                                Value = CDec(Value).ToString(XE.@format, CultureInfo.InvariantCulture)
                            Case Else
                                ' Doubling quotes keeps a text value literal inside a quoted SQL
                                ' string. Example: O'Neil becomes O''Neil. The surrounding quotes
                                ' are expected to come from the template text.
                                Value = Value.Replace("'", "''")
                        End Select
                    End If
                    texto = texto.Replace(var.Value, Value)
                Else
                    texto = texto.Replace(var.Value, Math.Abs(CInt(CType(Ctrl, CtrlCheck).Checked)))
                End If
            End If
        Next
    End Sub
    Public Shared Sub ReplaceQueryPartWithSqlParameter(ByRef Qry As String,
                                                       PartWith As String,
                                                       Pars As IEnumerable(Of SqlClient.SqlParameter))
        Dim pattern As Regex = New Regex(PartWith)
        Dim matches = pattern.Matches(Qry)
        For Each var As Match In matches
            Dim Par = Pars.FirstOrDefault(Function(X) X.ParameterName.TrimStart("@").ToLower = var.Groups(1).Value.ToLower)
            If Par IsNot Nothing Then
                Qry = Qry.Replace(var.Value, Par.Value)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Redirects focus through the focusfound attribute of the sender's Tag. A numeric value is
    ''' taken as a window handle. Any other value is a control name searched on the sender's form.
    ''' Once found, that handle is written back into the attribute, so later calls take the numeric
    ''' branch and skip the name search.
    ''' </summary>
    Private Shared Sub LocalizaControlFoco(sender As CtrlCtrl)
        Dim focus As String = OForm.XETag.Attribute(sender, "focusfound")
        If focus <> "" Then
            If IsNumeric(focus) Then
                ' Convert.ToInt32 requires the stored handle to fit in 32 bits. The handle read
                ' here is the one cached by the name branch below.
                Dim hcTarget = New IntPtr(Convert.ToInt32(focus))
                Dim cTarget As CtrlCtrl = CtrlCtrl.FromHandle(hcTarget)
                cTarget.Focus()
            Else
                Dim hcTarget = OForm.Funcs.FindControlByName(sender.FindForm, focus)
                If hcTarget <> IntPtr.Zero Then
                    Dim cTarget As CtrlCtrl = CtrlCtrl.FromHandle(hcTarget)
                    OForm.XETag.SetAttribute(sender, "focusfound", hcTarget.ToString)
                    cTarget.Focus()
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Focuses the sender when it can take focus; otherwise hands the job to the focusfound
    ''' redirection.
    ''' </summary>
    Public Shared Sub SetFocusFound(sender As CtrlCtrl)
        If sender.Enabled And sender.Visible Then
            sender.Focus()
        Else
            LocalizaControlFoco(sender)
        End If
    End Sub
    ''' <summary>
    ''' Focuses a control that may sit in a hidden panel. When the sender is hidden or disabled and
    ''' its direct parent is a Panel, shows maps the panel handle to a Galdenix.Button. The form's
    ''' handler named by that button's OnClick property is invoked by reflection to reveal the
    ''' panel, then focus is retried. A parent that is not a Panel goes straight to focusfound.
    ''' </summary>
    Public Shared Sub FocoControl(sender As CtrlCtrl,
                                  shows As Dictionary(Of IntPtr, IntPtr))
        Dim Visivel As Boolean = sender.Enabled And sender.Visible
        If Visivel Then
            sender.Focus()
        Else
            Dim Parent As CtrlCtrl = sender.Parent
            If TypeOf Parent Is Panel Then
                ' A panel missing from shows yields a Zero handle, FromHandle returns Nothing, and
                ' the resulting exception is reported by the Catch below.
                Dim PairShow = shows.FirstOrDefault(Function(X) X.Key = sender.Parent.Handle)
                Try
                    Dim btn As Galdenix.Button = CtrlCtrl.FromHandle(PairShow.Value)
                    Dim fm As Form = btn.FindForm
                    ' Only non-public instance methods are searched, ignoring case. The handler
                    ' must therefore be Private, Friend or Protected on the form and take exactly
                    ' one argument, the button. A Public handler is not found, and the failed
                    ' Invoke is shown in the message box.
                    Dim Action As MethodInfo = fm.GetType().GetMethod(btn.OnClick,
                                                                      BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
                    Action.Invoke(fm, {btn})
                    If sender.Visible And sender.Enabled Then
                        sender.Focus()
                    Else
                        LocalizaControlFoco(sender)
                    End If
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Dicionário Painéis", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try
            Else
                LocalizaControlFoco(sender)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Lays a thin border control along one side of an anchor control, choosing the side from the
    ''' notify attribute in the border's Tag. Only the position and the length along that side
    ''' change; the border's thickness is kept. Any notify value other than 1 to 4 leaves the
    ''' control where it was.
    ''' </summary>
    Public Shared Sub BorderGrid(Ancora As CtrlCtrl,
                                 Ctrl As CtrlCtrl)
        Dim x As XElement = New XElement(XElement.Parse(Ctrl.Tag))
        Select Case x.@notify
            Case "1" 'top
                Ctrl.Left = Ancora.Left
                Ctrl.Top = Ancora.Top
                Ctrl.Width = Ancora.Width
            Case "3" 'left
                Ctrl.Left = Ancora.Left
                Ctrl.Top = Ancora.Top
                Ctrl.Height = Ancora.Height
            Case "4" 'right
                ' The right border starts one pixel inside the anchor. Example: anchor Left 10 and
                ' Width 100 give a border Left of 109, over the anchor's last pixel column.
                Ctrl.Left = Ancora.Left + Ancora.Width - 1
                Ctrl.Top = Ancora.Top
                Ctrl.Height = Ancora.Height
            Case "2" 'down
                Ctrl.Left = Ancora.Left
                ' The bottom border sits just below the anchor. Example: anchor Top 40 and Height
                ' 20 put it at 60.
                Ctrl.Top = Ancora.Top + Ancora.Height
                Ctrl.Width = Ancora.Width
        End Select
    End Sub
    ''' <summary>
    ''' Adds a 22-pixel caption band and a 1-pixel top border, both docked to the top, and grows the
    ''' form by their combined 23 pixels. It then places 1-pixel side borders over that band. The
    ''' form must already contain a control named lbClose, which is moved up one pixel.
    ''' </summary>
    Public Shared Sub HeaderBrowse(F As Form,
                                   Header As String,
                                   ColorBorder As Color)
        Dim TopBorder = New Label With {.Name = "BTop",
                                        .Dock = DockStyle.Top,
                                        .Height = 1,
                                        .BackColor = ColorBorder}
        Dim headerLabel = New Label With {.Name = "Header",
                                          .Dock = DockStyle.Top,
                                          .Height = 22,
                                          .Padding = New Padding(2, 1, 1, 2),
                                          .TextAlign = ContentAlignment.MiddleLeft,
                                          .Text = Header}
        F.Controls.Add(headerLabel)
        ' The top border is added after the caption, so it is docked first and ends up above the
        ' caption band. Swapping these two calls swaps the two strips.
        F.Controls.Add(TopBorder)
        F.Controls("lbClose").Top -= 1
        ' 23 equals the caption height (22) plus the top border (1), so the original client area
        ' keeps its size below the new band.
        F.Height += 23
        Dim LeftBorder = New Label With {.Name = "BLeft",
                                         .Left = 1,
                                         .Top = 1,
                                         .Height = 23,
                                         .Width = 1,
                                         .BackColor = ColorBorder}
        ' F.Width - 2 places the right border one pixel in from the form's right edge, mirroring
        ' the left border at x = 1.
        Dim rightBorder = New Label With {.Name = "BRight",
                                         .Left = F.Width - 2,
                                         .Top = 1,
                                         .Height = 23,
                                         .Width = 1,
                                         .BackColor = ColorBorder}
        F.Controls.Add(LeftBorder)
        F.Controls.Add(rightBorder)
        ' BringToFront keeps the side borders drawn over the docked caption label, which spans the
        ' full width.
        F.Controls("BLeft").BringToFront()
        F.Controls("BRight").BringToFront()
    End Sub

    ''' <summary>
    ''' Drops this process's reference to a COM object through Marshal.ReleaseComObject. Any
    ''' exception, for instance from passing an object that is not a COM wrapper, is swallowed.
    ''' </summary>
    Private Shared Sub releaseObject(ByVal obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        End Try
    End Sub    'Faz a Limpeza do Objeto Com do Excel para a liberação de ERROS
    ''' <summary>
    ''' Turns a grid alignment into an Excel horizontal alignment value.
    ''' DataGridViewContentAlignment.NotSet is 0, so an unset alignment exports like MiddleLeft.
    ''' Every alignment other than MiddleLeft and MiddleRight, including TopRight or BottomLeft,
    ''' keeps the starting value.
    ''' </summary>
    Private Shared Function EnumGridExcel(e As Integer) As Integer
        Dim a As Integer = -4108 'xlCenter
        Select Case e
            Case 0, DataGridViewContentAlignment.MiddleLeft : a = -4131 'xlLeft
            Case Is = DataGridViewContentAlignment.MiddleRight : a = -4152 'xlRight
        End Select
        Return a

    End Function
    ''' <summary>
    ''' Writes one cell, choosing its handling from the type that OForm.Funcs.StringType detects in
    ''' the cell's formatted text rather than from the column type. A cell with empty formatted text
    ''' is skipped, leaving the sheet cell blank.
    ''' </summary>
    Private Shared Sub FormatGridExcel(ByVal C As DataGridViewCell, R As Office.Interop.Excel.Range)
        If String.IsNullOrEmpty(C.FormattedValue) = True Then Exit Sub
        Dim t As Type = OForm.Funcs.StringType(C.FormattedValue)
        Select Case t
            Case GetType(Decimal), GetType(Double)
                R.Value = C.Value
                ' The comma test runs on the raw value's ToString in the current culture. Under a
                ' comma-decimal culture, 12.5 gives "12,5" and two decimals are shown, while 12
                ' gives "12" and the integer format.
                If C.Value.ToString.Contains(",") Then
                    R.NumberFormat = "#,##0.00"
                Else
                    R.NumberFormat = "#,0"
                End If
            Case GetType(Integer)
                R.Value = C.Value
                R.NumberFormat = "#,0"
            Case GetType(Date)
                ' The three patterns pick a display format from the text's shape. "5/3/2020"-style
                ' text with day, month and four-digit year uses dd/MM/yyyy. Month and year alone
                ' uses MM/yyyy. A full date followed by hh:mm:ss adds the time. The formatted text
                ' itself is then written for Excel to interpret.
                Dim regex1 As Regex = New Regex("^\d{1,2}[-/]\d{1,2}[-/]\d{4}$")
                Dim regex2 As Regex = New Regex("^\d{1,2}[-/]\d{4}$")
                Dim regex3 As Regex = New Regex("^\d{1,2}/\d{1,2}/\d{4} \d{2}:\d{2}:\d{2}$")
                Select Case True
                    Case regex1.IsMatch(C.FormattedValue)
                        R.NumberFormat = "dd/MM/yyyy"
                    Case regex2.IsMatch(C.FormattedValue)
                        R.NumberFormat = "MM/yyyy"
                    Case regex3.IsMatch(C.FormattedValue)
                        R.NumberFormat = "dd/MM/yyyy HH:mm:ss"
                    Case Else
                        R.NumberFormat = "General"
                End Select
                R.Value = C.FormattedValue
            Case GetType(Boolean)
                ' Booleans are exported as the words Sim and Não rather than as Excel booleans.
                R.Value = IIf(CBool(C.FormattedValue), "Sim", "Não")
                R.NumberFormat = "General"
            Case Else
                R.Value = C.FormattedValue
                R.NumberFormat = "General"
        End Select
    End Sub
    ''' <summary>
    ''' Variant of FormatGridExcel that trusts the column's declared ValueType. Date formats come
    ''' from the column's XML through OGrid.XECol, and decimals always get two places. C.Value must
    ''' not be Nothing, since ToString is called on it directly; DBNull gives an empty string and
    ''' exits early.
    ''' </summary>
    Private Shared Sub FormatGridColExcel(ByVal C As DataGridViewCell, R As Office.Interop.Excel.Range)
        If String.IsNullOrEmpty(C.Value.ToString) = True Then Exit Sub
        Dim t As Type = C.OwningColumn.ValueType
        Select Case t
            Case GetType(Decimal), GetType(Double)
                R.Value = C.Value
                R.NumberFormat = "#,##0.00"
            Case GetType(Integer)
                R.Value = C.Value
                R.NumberFormat = "#,0"
            Case GetType(Date)
                R.NumberFormat = OGrid.XECol.Attribute(C.OwningColumn, "format")
                R.Value = C.FormattedValue
            Case GetType(Boolean)
                R.Value = IIf(CBool(C.Value), "Sim", "Não")
                R.NumberFormat = "General"
            Case Else
                R.Value = C.FormattedValue
                R.NumberFormat = "General"
        End Select
    End Sub
    ''' <summary>
    ''' Exports a header grid and a detail grid into a new Excel workbook, then leaves Excel
    ''' visible. Row 1 is a merged title colored from the HeaderColor element. Row 2 holds the
    ''' visible column captions. One row follows per header-grid row, then the detail rows as one
    ''' block. Column formats, borders, optional SpanCol merging and autofit are applied afterwards.
    ''' Both grids must share column names, because detail columns are looked up by the header
    ''' grid's names.
    ''' </summary>
    Public Shared Function GridHeaderDetailExcell(Header As DataGridView,
                                                  Detail As DataGridView,
                                                  ByVal dt As DataTable,
                                                  xe As XElement,
                                                  HeaderText As String) As Boolean
        'Comandos Excel utilizados para gerar a Planilha do GRID
        Dim col As Integer
        'variável de instância do referência do Excel
        Dim xlApp As New Office.Interop.Excel.Application
        Dim xlBooks As Office.Interop.Excel.Workbook = xlApp.Workbooks.Add
        Dim xlSheet As Office.Interop.Excel.Worksheet = xlBooks.Sheets(1)
        xlSheet.Name = xe.Attribute("worksheet").Value
        xlApp.DisplayAlerts = False
        xlApp.Calculation = CType(0, Office.Interop.Excel.XlCalculation)
        Dim xlDest As Office.Interop.Excel.Range
        ' countRow starts at the caption row (2) and is advanced before each header-grid row.
        ' After that loop it marks the last header row, which places the detail block and bounds
        ' the borders.
        Dim countRow As Integer = 2
        'Apagando a Planilha antes de exportar os dados
        xlSheet.Range(xlSheet.Rows.Address).Clear()

        'Define a Posição incial do Foco no Excel
        xlSheet.Range("$A$1").Select()

        ' Only visible header columns are exported, in on-screen DisplayIndex order. The same list
        ' drives captions, header rows, detail columns and formats, so every sheet column lines up
        ' with it.
        Dim Cols = (From key As DataGridViewColumn In Header.Columns.Cast(Of DataGridViewColumn)() Where key.Visible Order By key.DisplayIndex Select key).ToList

        xlSheet.Range("$A$1").Value = HeaderText
        Dim HeaderColor As XElement = New XElement(xe.Element("HeaderColor"))
        'Cor de Fundo
        xlSheet.Range("$A$1").Interior.Color = Drawing.ColorTranslator.ToOle(Drawing.ColorTranslator.FromHtml(HeaderColor.@BackColor))
        'Cor do Texto
        xlSheet.Range("$A$1").Font.Color = Drawing.ColorTranslator.ToOle(Drawing.ColorTranslator.FromHtml(HeaderColor.@ForeColor))

        ' The title is merged across as many columns as are exported. Example: five visible
        ' columns give $A$1:E1.
        xlDest = CType(xlSheet.Cells(1, Cols.Count), Office.Interop.Excel.Range)

        xlSheet.Range(String.Format("$A$1:{0}", xlDest.AddressLocal)).MergeCells = True

        col = 1
        'looping para obter os nomes de colunas
        For Each dc As DataGridViewColumn In Cols
            xlDest = CType(xlSheet.Cells(countRow, col), Office.Interop.Excel.Range)
            xlDest.Value = dc.HeaderText
            xlDest.HorizontalAlignment = EnumGridExcel(dc.HeaderCell.Style.Alignment)
            ' A column's own header color wins. Color.Empty means none was set, so the grid's
            ' default header color is used instead.
            If dc.HeaderCell.Style.BackColor <> System.Drawing.Color.Empty Then
                xlDest.Interior.Color = Drawing.ColorTranslator.ToOle(dc.HeaderCell.Style.BackColor)
            Else
                xlDest.Interior.Color = Drawing.ColorTranslator.ToOle(Header.ColumnHeadersDefaultCellStyle.BackColor)
            End If
            xlDest.Font.Color = Drawing.ColorTranslator.ToOle(dc.HeaderCell.Style.ForeColor)
            col += 1
        Next


        ' SC records whether a SpanCol element exists. It switches header-row coloring to copy the
        ' cell above and later turns on block merging.
        Dim SC As Integer = 0
        If xe.Element("SpanCol") IsNot Nothing Then
            SC = 1
        End If

        'looping para obter os registros
        For Each dgvRow As DataGridViewRow In Header.Rows
            countRow += 1
            ' col restarts at 0 and is incremented before use, so the first exported column is
            ' sheet column 1. Cells whose value is Nothing are skipped but still advance col,
            ' keeping columns aligned.
            col = 0
            'loop para capturar cada Cell do registro
            For Each dc As DataGridViewColumn In Cols
                Dim CellHead As DataGridViewCell = dgvRow.Cells(dc.Name)
                col += 1
                If CellHead.Value IsNot Nothing Then
                    xlDest = CType(xlSheet.Cells(countRow, col), Office.Interop.Excel.Range)
                    FormatGridExcel(CellHead, xlDest)
                    xlDest.HorizontalAlignment = EnumGridExcel(dc.DefaultCellStyle.Alignment)
                    If SC = 0 Then
                        If dgvRow.DefaultCellStyle.BackColor <> System.Drawing.Color.Empty Then
                            xlDest.Interior.Color = Drawing.ColorTranslator.ToOle(dgvRow.DefaultCellStyle.BackColor)
                        Else
                            xlDest.Interior.Color = Drawing.ColorTranslator.ToOle(Detail.DefaultCellStyle.BackColor)
                        End If
                        xlDest.Font.Color = Drawing.ColorTranslator.ToOle(dgvRow.DefaultCellStyle.ForeColor)
                    Else
                        ' In span mode each cell takes the fill and font color of the cell
                        ' directly above it. The first header-grid row therefore inherits the
                        ' caption row's colors, and later rows inherit from it in turn.
                        xlDest.Interior.Color = xlDest.Offset(-1).Interior.Color
                        xlDest.Font.Color = xlDest.Offset(-1).Font.Color
                    End If
                End If
            Next
        Next

        ' RowCount includes hidden rows. The array's upper bounds make it RowCount+1 rows by
        ' Cols.Count columns, with one row per detail row and one extra. idx only advances on
        ' visible rows, so with 10 rows of which 3 are hidden, array rows 7 to 10 stay Nothing and
        ' are written as empty cells.
        Dim countTotal As Integer = Detail.RowCount
        Dim DataDetail(countTotal, Cols.Count - 1)
        Dim idx As Integer = 0
        For Each dgvrow As DataGridViewRow In Detail.Rows
            If Not dgvrow.Visible Then Continue For
            ' Each exported row is selected and scrolled into view while its values are read, then
            ' deselected. Afterwards the grid is returned to its first row.
            dgvrow.Selected = True
            Detail.FirstDisplayedScrollingRowIndex = dgvrow.Index
            col = 0
            For Each dc As DataGridViewColumn In Cols
                ' Checkbox columns are written as Sim, Não, or an empty string when the cell has
                ' no value. Every other column passes its raw Value, so Excel receives numbers and
                ' dates as typed values.
                If TypeOf dc Is DataGridViewCheckBoxColumn Then
                    If dgvrow.Cells(dc.Name).Value Is Nothing Then
                        DataDetail(idx, col) = ""
                    ElseIf CBool(dgvrow.Cells(dc.Name).FormattedValue) Then
                        DataDetail(idx, col) = "Sim"
                    Else
                        DataDetail(idx, col) = "Não"
                    End If
                Else
                    DataDetail(idx, col) = dgvrow.Cells(dc.Name).Value
                End If

                col += 1
            Next
            dgvrow.Selected = False
            idx += 1
        Next
        If Detail.RowCount > 0 Then
            Detail.Rows(0).Selected = True
            Detail.FirstDisplayedScrollingRowIndex = 0
        End If
        'Export the table to an Excel range
        Dim startCell As Office.Interop.Excel.Range = xlSheet.Cells(countRow + 1, 1)
        ' The target range spans countTotal+1 rows, matching the array's row count exactly, so the
        ' whole detail block is written by the single Value assignment below rather than cell by
        ' cell.
        Dim EndCell As Office.Interop.Excel.Range = xlSheet.Cells(countTotal + countRow + 1, Cols.Count)
        Dim writeRange As Office.Interop.Excel.Range = xlSheet.Range(startCell, EndCell)
        writeRange.WrapText = False
        writeRange.RowHeight = 15
        writeRange.VerticalAlignment = Office.Interop.Excel.XlVAlign.xlVAlignTop
        writeRange.Value = DataDetail

        ' These masks are cut to the number of decimals to build a grouped number format. Example:
        ' decimal="3" gives "#,###0.000". A decimal count above ten exceeds the masks' length.
        Dim aFormat As String = "##########"
        Dim cFormat As String = "0000000000"
        col = 1
        For Each cDet As DataGridViewColumn In Cols
            Dim Cell = xlSheet.Range(xlSheet.Cells(countRow + 1, col), xlSheet.Cells(countTotal + countRow + 1, col))
            Dim cDG = Detail.Columns(cDet.Name)
            Cell.HorizontalAlignment = EnumGridExcel(cDG.DefaultCellStyle.Alignment)
            ' A detail column's header Tag XML takes priority for the format. Without a Tag, the
            ' header grid column's .NET format string is used, where N2, N3 and N4 map to 2, 3 or
            ' 4 decimal places and N0 maps to an integer format.
            If cDG.HeaderCell.Tag IsNot Nothing Then
                Dim cDGX = New XElement(XElement.Parse(cDG.HeaderCell.Tag.ToString))
                Select Case cDGX.@kbtype
                    Case "Decimal"
                        Cell.NumberFormat = String.Format("#,{0}0.{1}", aFormat.Substring(0, cDGX.@decimal), cFormat.Substring(0, cDGX.@decimal))
                    Case "Int32"
                        Cell.NumberFormat = "#,0"
                    Case "Date", "DateTime"
                        Cell.NumberFormat = cDGX.@format
                    Case Else
                        If cDGX.@format = "" Then
                            Cell.NumberFormat = "General"
                        Else
                            Cell.NumberFormat = cDGX.@format
                        End If
                End Select
            Else
                Select Case cDet.DefaultCellStyle.Format
                    Case "N2", "N3", "N4"
                        ' Last returns the digit as a Char. Its string form becomes the substring
                        ' length, so "N2" gives "#,##0.00".
                        Dim j = cDet.DefaultCellStyle.Format.Last
                        Cell.NumberFormat = String.Format("#,{0}0.{1}", aFormat.Substring(0, j.ToString), cFormat.Substring(0, j.ToString))
                    Case "N0"
                        Cell.NumberFormat = "#,0"
                    Case Else
                        Cell.NumberFormat = "General"
                End Select
            End If
            col += 1
        Next
        If Detail.RowCount > 0 Then
            Detail.Rows(0).Selected = True
            Detail.FirstDisplayedScrollingRowIndex = 0
        End If


        ' The border range ends at countRow, the last header-grid row. Borders therefore cover the
        ' title, captions and header rows but not the detail block, and take the detail grid's
        ' line color.
        xlDest = CType(xlSheet.Cells(countRow, Cols.Count), Office.Interop.Excel.Range)
        xlSheet.Range(String.Format("$A$1:{0}", xlDest.AddressLocal)).Borders.Color = Drawing.ColorTranslator.ToOle(Detail.GridColor)

        If SC > 0 Then
            ' CellCol and CellRow give the first cell to merge; for example, "A" and "2" address
            ' A2.
            Dim xSpan As XElement = New XElement(xe.Element("SpanCol"))
            xlDest = xlSheet.Range(String.Format("{0}{1}", xSpan.@CellCol,
                                                           xSpan.@CellRow))
            Dim Column As Integer = xlDest.Column
            Dim Row As Integer = xlDest.Row
            ' EndColumn is the column count from that cell to the last filled cell on its right,
            ' minus one. Example: A2 through E2 is 5 columns, so EndColumn is 4, and a ColSpan of
            ' 2 merges A2:B2 and C2:D2.
            Dim EndColumn As Integer = xlSheet.Range(String.Format("{0}:{1}",
                                                                   xlDest.AddressLocal,
                                                                   xlDest.End(Office.Interop.Excel.XlDirection.xlToRight).AddressLocal)).Columns.Count() - 1
            Dim ColSpan As Integer = xSpan.@ColSpan
            For Colunas = Column To EndColumn Step ColSpan
                xlDest = xlSheet.Cells(Row, Colunas)
                xlDest = xlSheet.Range(String.Format("{0}:{1}",
                                                     xlDest.AddressLocal, xlDest.Offset(, ColSpan - 1).AddressLocal))

                xlDest.MergeCells = True
            Next
        End If
        'Size the range in the worksheet to fit the table
        xlSheet.Cells.EntireColumn.AutoFit()
        'Mostre o aplicativo se você quiser continuar a trabalhar com ele
        xlApp.Visible = True

        xlSheet.Activate()

        ' Releasing the wrappers only drops this process's references. The workbook remains open
        ' in the Excel window made visible above.
        releaseObject(xlSheet)
        releaseObject(xlBooks)
        releaseObject(xlApp)
        Return True
    End Function
    ''' <summary>
    ''' Locates or opens a workbook and worksheet named by the folder, workbook and worksheet
    ''' attributes, returning them through the ByRef arguments. The result is 1 when the workbook
    ''' was already open in a running Excel, 2 when it was opened from disk, and 0 on any failure or
    ''' when the file does not exist. folder is joined to the workbook name without a separator, so
    ''' it must end in one.
    ''' </summary>
    Private Shared Function ExcelInit(xe As XElement,
                                      ByRef xlApp As Office.Interop.Excel.Application,
                                      ByRef xlbook As Office.Interop.Excel.Workbook,
                                      ByRef xlsheet As Office.Interop.Excel.Worksheet) As Integer

        Dim retorno As Integer = 0

        Dim folder As String = xe.Attribute("folder").Value.ToString
        Dim wk As String = xe.Attribute("workbook").Value.ToString
        Dim ws As String = xe.Attribute("worksheet").Value.ToString

        ' The loop body runs only when at least one EXCEL process exists. It attaches to the
        ' registered running Excel instance and searches its open workbooks by exact name.
        For Each p As Process In Process.GetProcessesByName("EXCEL")
            xlApp = Runtime.InteropServices.Marshal.GetActiveObject("EXCEL.Application")
            xlApp.DisplayAlerts = False 'Não Apresenta Alerta de nada
            For Each b As Office.Interop.Excel.Workbook In xlApp.Workbooks
                If b.Name = wk Then
                    xlbook = b
                    Exit For
                End If
            Next
            If xlbook IsNot Nothing Then
                Try
                    xlsheet = xlbook.Worksheets(ws)
                    ' Assigning to the function name sets the return value, which Exit Function
                    ' below then returns. A worksheet that cannot be fetched is reported and
                    ' returns 0.
                    ExcelInit = 1
                Catch ex As Exception
                    MessageBox.Show(String.Format("{0} - {1}, não liberado para edição.{2}{3}", wk, ws, Chr(13), ex.Message), "Excel")
                    ExcelInit = retorno
                End Try
                Exit Function
            End If
        Next

        If xlbook Is Nothing Then
            If xlApp Is Nothing Then
                ' An Excel instance obtained in the search above is reused. A new one is started
                ' only when none was attached.
                xlApp = New Office.Interop.Excel.Application
            End If
            xlApp.DisplayAlerts = False 'Não Apresenta Alerta de nada

            If IO.File.Exists(folder + wk) Then
                Try
                    xlbook = xlApp.Workbooks.Open(folder + wk)
                    xlsheet = xlbook.Worksheets(ws)
                    retorno = 2
                Catch ex As Exception
                    ' After a failed open, any partly obtained worksheet and workbook are released
                    ' and cleared, so the caller sees Nothing together with a result of 0.
                    If xlsheet IsNot Nothing Then Marshal.ReleaseComObject(xlsheet)
                    If xlbook IsNot Nothing Then Marshal.ReleaseComObject(xlbook)
                    xlsheet = Nothing
                    xlbook = Nothing
                    MessageBox.Show(String.Format("{0} - {1}, não encontrado.{2}{3}", wk, ws, Chr(13), ex.Message), "Excel")
                End Try
            End If
        End If

        Return retorno
    End Function
    ''' <summary>
    ''' Appends one SqlParameter per control, named "@" plus the control name or, with UseAlias, the
    ''' aliasins attribute when present. The control's exact type is compared, so only CtrlCheck and
    ''' TextBox themselves produce parameters. Subclasses and all other controls are skipped.
    ''' TextBox values are converted to the .NET type named in the Tag.
    ''' </summary>
    Public Shared Sub CtrlsToParameters(CT As IEnumerable(Of CtrlCtrl),
                                        Pars As List(Of SqlClient.SqlParameter),
                                        Optional UseAlias As Boolean = False)
        For Each Ctrl As CtrlCtrl In CT

            Dim ObjValue As Object = New Object
            Dim strParDataType As String = "String"
            Dim dbNullable As Boolean = False
            Dim Campo As String = Ctrl.Name
            Dim agdc = New XElement(XElement.Parse(Ctrl.Tag))
            If UseAlias Then
                ' Prefixing "" turns a missing attribute (Nothing) into an empty string, so only a
                ' non-empty aliasins replaces the control name.
                If "" & agdc.@aliasins <> "" Then
                    Campo = agdc.@aliasins
                End If
            End If

            Select Case Ctrl.GetType
                Case GetType(CtrlCheck)
                    ObjValue = CType(Ctrl, CtrlCheck).Checked
                    Pars.Add(New SqlClient.SqlParameter("@" & Campo, ObjValue))
                    Continue For
                Case GetType(TextBox)
                    ' An empty box falls back to defaultvalue. When that attribute is missing too,
                    ' ObjValue becomes Nothing, which Visual Basic compares equal to "", so the
                    ' control takes the empty-value branch below.
                    ObjValue = IIf(Ctrl.Text = "", agdc.@defaultvalue, Ctrl.Text)
                    ' ToTitleCase capitalises the first letter and lowercases the rest of a
                    ' mixed-case word. Thus "int32" becomes System.Int32 and "DateTime" becomes
                    ' System.Datetime, which is why both spellings are accepted further down.
                    strParDataType = "System." & Globalization.CultureInfo.CurrentCulture.TextInfo.ToTitleCase(agdc.@vbtype)
                    ' For Int16, each character listed in unformat is stripped from the text, and
                    ' the target type comes from the datatype attribute as written. Example:
                    ' unformat "./-" turns "12.345-6" into "123456".
                    If agdc.@vbtype = "Int16" Then
                        For Each Letra As Char In agdc.@unformat
                            ObjValue = ObjValue.Replace(Letra, "")
                        Next
                        strParDataType = "System." & agdc.@datatype
                    End If
                    ' Val reads a leading number, so nullvalue "1" makes the field nullable, while
                    ' a missing attribute gives Val("") = 0 and False.
                    dbNullable = CBool(Val(agdc.@nullvalue))
                Case Else
                    Continue For
            End Select

            If Not ObjValue = "" Then
                Select Case strParDataType
                    Case "System.Date"
                        Dim dt As Date
                        Select Case ObjValue.ToString.ToLower
                            Case "now"
                                ' The keyword now yields today's date. Going through
                                ' ToShortDateString and back to Date drops the time, so the
                                ' parameter holds midnight of that day.
                                dt = Now.ToShortDateString
                            Case Else
                                dt = CDate(ObjValue).ToShortDateString
                        End Select
                        Pars.Add(New SqlClient.SqlParameter("@" & Campo, dt))
                    Case "System.Time"
                        Dim dt As Date
                        Select Case ObjValue.ToString.ToLower
                            Case "now"
                                ' The "HH:mm" text converted back to Date keeps only hours and
                                ' minutes. The TimeSpan built from it therefore has zero seconds;
                                ' for example, 14:35:50 is sent as 14:35:00.
                                dt = Now.ToString("HH:mm")
                            Case Else
                                dt = CDate(ObjValue).ToString("HH:mm")
                        End Select
                        Dim time = New TimeSpan(dt.Hour, dt.Minute, dt.Second)
                        Pars.Add(New SqlClient.SqlParameter("@" & Campo, time))
                    Case "System.DateTime", "System.Datetime"
                        If ObjValue = "now" Then
                            ObjValue = Now.ToShortDateString & " " & Now.ToShortTimeString
                        End If
                        ' The round trip through "dd/MM/yyyy HH:mm" drops seconds, and parsing it
                        ' back with CDate relies on the current culture reading day before month.
                        Dim dt As Date = CDate(CDate(ObjValue).ToString("dd/MM/yyyy HH:mm"))
                        Pars.Add(New SqlClient.SqlParameter("@" & Campo, dt))
                    Case Else
                        ' Type.GetType resolves core type names such as System.Int32 or
                        ' System.Decimal. A name it cannot resolve returns Nothing, and then no
                        ' parameter at all is added for the control.
                        Dim Rt As Type = Type.GetType(strParDataType)
                        If Rt IsNot Nothing Then
                            Dim objvalor = Convert.ChangeType(ObjValue, Rt)
                            Pars.Add(New SqlClient.SqlParameter("@" & Campo, objvalor))
                        End If
                End Select
            Else
                ' For an empty value, text types get DBNull only when nullvalue allows it and ""
                ' otherwise. Boolean gets False, and every other type gets DBNull.
                Select Case strParDataType
                    Case "System.String", "System.Char"
                        If dbNullable Then
                            Pars.Add(New SqlClient.SqlParameter("@" & Campo, DBNull.Value))
                        Else
                            Pars.Add(New SqlClient.SqlParameter("@" & Campo, ""))
                        End If
                    Case "System.Boolean"
                        Pars.Add(New SqlClient.SqlParameter("@" & Campo, False))
                    Case Else
                        Pars.Add(New SqlClient.SqlParameter("@" & Campo, DBNull.Value))
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Builds parameters for a comma-separated list of names. Controls anywhere on the row's form
    ''' are matched first. Remaining names that are columns of the row become temporary TextBoxes
    ''' carrying the column header's Tag and the cell's formatted text, so the same Tag-driven
    ''' conversion applies. Names found nowhere get DBNull. Names are split on commas only, so
    ''' surrounding spaces stay part of the name.
    ''' </summary>
    Public Shared Function StringDataColParameters(Comps As String,
                                                   dgr As DataGridViewRow) As List(Of SqlClient.SqlParameter)
        Dim ListaCtrls As New List(Of CtrlCtrl)
        Dim ListComps As String() = Comps.Split(",")
        '********************************************************
        'Verifica existencia de Controle na Forma com o nome
        'do campo do DataSet
        Dim ctrl As CtrlCtrl
        Dim F As Form = dgr.DataGridView.FindForm
        For Each Campo In ListComps
            ctrl = F.Controls.Find(Campo, True).FirstOrDefault
            If ctrl IsNot Nothing Then
                ListaCtrls.Add(ctrl)
                ' For Each keeps walking the original array, so every name is still visited. The
                ' reassigned copy records only the names left for the next pass. IsNot compares
                ' string references, which removes exactly the Split element just matched.
                ListComps = ListComps.Where(Function(w) w IsNot Campo).ToArray
            End If
        Next
        '********************************************************

        'Looping do que sobrou como nome das tabelas
        For Each strCampo In ListComps
            If Not dgr.DataGridView.Columns.Contains(strCampo) Then Continue For
            Dim x As New TextBox With {.Name = strCampo,
                                       .Tag = dgr.Cells(strCampo).OwningColumn.HeaderCell.Tag,
                                       .Text = dgr.Cells(strCampo).FormattedValue}
            ListaCtrls.Add(x)
            ListComps = ListComps.Where(Function(w) w IsNot strCampo).ToArray
        Next


        Dim Pars As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ListaCtrls, Pars, False)
        'Looping para o que sobrou de não localizado
        For Each strCampo In ListComps
            Pars.Add(New SqlClient.SqlParameter("@" & strCampo, DBNull.Value))
        Next

        Return Pars
    End Function
    ''' <summary>
    ''' Same as StringDataColParameters with the priority reversed. Row columns are taken first and
    ''' form controls only for names the row lacks, so a name present in both resolves to the cell
    ''' value.
    ''' </summary>
    Public Shared Function StringColCtrlParameters(Comps As String,
                                                   dgr As DataGridViewRow) As List(Of SqlClient.SqlParameter)
        Dim ListaCtrls As New List(Of CtrlCtrl)
        Dim ListComps As String() = Comps.Split(",")
        '********************************************************
        'Verifica existencia de Controle na Forma com o nome
        'do campo do DataSet
        Dim ctrl As CtrlCtrl
        Dim F As Form = dgr.DataGridView.FindForm
        'Looping do que sobrou como nome das tabelas
        For Each strCampo In ListComps
            If Not dgr.DataGridView.Columns.Contains(strCampo) Then Continue For
            Dim x As New TextBox With {.Name = strCampo,
                                       .Tag = dgr.Cells(strCampo).OwningColumn.HeaderCell.Tag,
                                       .Text = dgr.Cells(strCampo).FormattedValue}
            ListaCtrls.Add(x)
            ListComps = ListComps.Where(Function(w) w IsNot strCampo).ToArray
        Next

        For Each Campo In ListComps
            ctrl = F.Controls.Find(Campo, True).FirstOrDefault
            If ctrl IsNot Nothing Then
                ListaCtrls.Add(ctrl)
                ListComps = ListComps.Where(Function(w) w IsNot Campo).ToArray
            End If
        Next
        '********************************************************


        Dim Pars As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ListaCtrls, Pars, False)
        'Looping para o que sobrou de não localizado
        For Each strCampo In ListComps
            Pars.Add(New SqlClient.SqlParameter("@" & strCampo, DBNull.Value))
        Next
        Return Pars
    End Function
    ''' <summary>
    ''' Totals each given column over the DataTable rows that pass its DefaultView RowFilter. The
    ''' column header's Tag supplies calcs (the kind of total) and decimal (rounding places). With a
    ''' RowTotal row the total is written to that row's cell. Otherwise it is shown in the column
    ''' header as "Caption (total)".
    ''' </summary>
    Public Shared Function SumDGVDS(dtGrade As DataTable,
                                    Cols As IEnumerable(Of DataGridViewColumn),
                                    RowTotal As DataGridViewRow) As Integer

        Dim Result As Decimal = 0D, Casas As Integer
        Dim Soma As String = "", Revisao As Integer = 0
        Dim CampoName As String = ""
        Dim qryExistVazio As String = dtGrade.DefaultView.RowFilter
        '*********************************************
        For Each column As DataGridViewColumn In Cols
            Dim xTag As XElement = XElement.Parse(column.HeaderCell.Tag)
            CampoName = column.Name
            Casas = Val(xTag.@decimal)

            Select Case Val(xTag.@calcs)
                Case 1 'Somatória
                    ' Compute returns DBNull when no row qualifies. TryParse then fails and leaves
                    ' Result at 0, so an empty view totals 0.
                    Decimal.TryParse(dtGrade.Compute("Sum([" & CampoName & "])", qryExistVazio).ToString, Result)

                    ' Rounding is half away from zero: 2.345 with 2 places gives 2.35. Assigning
                    ' the Decimal to a String uses the current culture, and FormatNumber then adds
                    ' group separators for header display.
                    Soma = Decimal.Round(Result, Casas, MidpointRounding.AwayFromZero)
                    If RowTotal Is Nothing Then
                        Soma = FormatNumber(Soma, Casas)
                    End If
                Case 2 'Contador
                    ' Count skips null values, so only rows with a value in the column are
                    ' counted.
                    Result = Decimal.Parse(CStr(dtGrade.Compute("Count([" & CampoName & "])", qryExistVazio))).ToString
                    Soma = ("" & Decimal.Round(Result, Casas, MidpointRounding.AwayFromZero))
                    If RowTotal Is Nothing Then
                        Soma = FormatNumber(Soma, Casas)
                    End If
                Case 3 'Contador Distintos
                    ' Without a filter, distinct values are counted over all rows, with every null
                    ' value counted as one. With a filter, ToTable(True, ...) builds a table of
                    ' the distinct values seen in the filtered view, and its row count is used.
                    If dtGrade.DefaultView.RowFilter = "" Then
                        Soma = ("" & Decimal.Round(dtGrade.AsEnumerable.[Select](Function(row) row.Field(Of Object)(CampoName)).Distinct.Count, 0, MidpointRounding.AwayFromZero))
                    Else
                        Soma = ("" & Decimal.Round(dtGrade.DefaultView.ToTable(True, CampoName).AsEnumerable.Distinct.Count, 0, MidpointRounding.AwayFromZero))
                    End If
                    If RowTotal Is Nothing Then
                        Soma = FormatNumber(Soma, Casas)
                    End If
                Case 4 'Tempo (Def Minutos)
                    ' The column must hold TimeSpan values. The sum is shown as whole hours and
                    ' two-digit minutes, so 26 hours 5 minutes reads "26:05".
                    Dim ts = CType(dtGrade.Compute("Sum([" & CampoName & "])", qryExistVazio), TimeSpan)
                    Soma = Int(ts.TotalHours) & ":" & ts.Minutes.ToString("00")
                Case 5 'Tempo (String)
                    Dim tempo As TimeSpan = New TimeSpan(0, 0, 0)
                    Dim aux As TimeSpan = New TimeSpan(0, 0, 0)

                    ' Text durations are parsed as hours before the first colon and minutes from
                    ' the last two characters. "125:07" adds 125 h 7 min, and "1:45" plus "0:30"
                    ' totals "2:15". Values without a colon are skipped. Looping over DefaultView
                    ' keeps the filter applied.
                    For Each Row As DataRowView In dtGrade.DefaultView
                        Dim ValorCampo As String = Row.Item(CampoName).ToString()
                        Dim Pos As Integer = ValorCampo.IndexOf(":")
                        If Pos < 0 Then Continue For
                        Dim Hora As Decimal = CDec(ValorCampo.Substring(0, Pos))
                        Dim Minutos As Decimal = CDec(ValorCampo.Substring(ValorCampo.Length - 2))

                        aux = New TimeSpan(Convert.ToInt32(Hora), Convert.ToInt32(Minutos), 0)
                        tempo = tempo + aux
                    Next

                    Soma = Int(tempo.TotalHours) & ":" & tempo.Minutes.ToString("00")

                Case 6 'Contador Itens Marcados
                    ' Counts only rows where the column equals 1, on top of any existing filter.
                    ' Example: a filter "Qtd>0" becomes "Qtd>0 And Col=1".
                    Dim qryMarcados As String = IIf(qryExistVazio = "", CampoName & "=1",
                                        qryExistVazio & " And " & CampoName & "=1")

                    Result = Decimal.Parse(dtGrade.Compute("Count([" & CampoName & "])", qryMarcados).ToString)
                    Soma = ("" & Decimal.Round(Result, Casas, MidpointRounding.AwayFromZero))
                    If RowTotal Is Nothing Then
                        Soma = FormatNumber(Soma, Casas)
                    End If
            End Select

            If RowTotal IsNot Nothing Then
                RowTotal.Cells(CampoName).Value = Soma
            Else
                If Soma <> "0" And Soma <> "" Then
                    ' Everything from the first "(" onwards is treated as the previous total and
                    ' replaced. A caption must therefore not contain "(" itself. A total of "0" or
                    ' an empty one leaves the bare caption.
                    Dim cTitulo As String() = column.HeaderText.Split("(")
                    column.HeaderText = cTitulo(0).TrimEnd(" "c) & " (" & Soma & ")"
                Else
                    Dim cTitulo As String() = column.HeaderText.Split("(")
                    column.HeaderText = cTitulo(0).TrimEnd(" "c)
                End If
            End If

        Next column
        Return Revisao
    End Function

    ''' <summary>
    ''' Adds a title and styles the first title in the collection. The chart must have no titles
    ''' beforehand for the new one to be the styled one. Alignment is a numeric ContentAlignment
    ''' value.
    ''' </summary>
    Public Shared Function ChartTitle(xe As XElement,
                                      C As DataVisualization.Charting.Chart) As Boolean
        C.Titles.Add(xe.@Value)
        C.Titles(0).BackColor = Drawing.ColorTranslator.FromHtml(xe.@BackColor)
        C.Titles(0).ForeColor = Drawing.ColorTranslator.FromHtml(xe.@ForeColor)
        C.Titles(0).Alignment = Convert.ToInt32(xe.@Alignment)
        Return True
    End Function
    ''' <summary>
    ''' Adds a legend named by the Name attribute and styles the first legend, so it expects a chart
    ''' without legends. Dock and LegendStyle are numeric enum values.
    ''' </summary>
    Public Shared Function ChartLegend(xe As XElement,
                                       C As DataVisualization.Charting.Chart) As Boolean
        C.Legends.Add(xe.@Name)
        C.Legends(0).BackColor = Drawing.ColorTranslator.FromHtml(xe.@BackColor)
        C.Legends(0).Docking = Convert.ToInt32(xe.@Dock)
        C.Legends(0).LegendStyle = Convert.ToInt32(xe.@LegendStyle)
        C.Legends(0).Enabled = Convert.ToBoolean(xe.@Enabled)
        Return True
    End Function
    ''' <summary>
    ''' Applies series settings from XML attributes. ChartType, MarkerStyle and HatchStyle are
    ''' numeric enum values. Convert gives 0 or False for a missing attribute, and
    ''' ColorTranslator.FromHtml gives Color.Empty for a missing color.
    ''' </summary>
    Public Shared Sub XESetSerie(xe As XElement,
                                 S As DataVisualization.Charting.Series)

        S.ChartType = Convert.ToInt32(xe.@ChartType)
        S.Legend = xe.@Legend
        S.LegendText = xe.@LegendText
        S.IsVisibleInLegend = Convert.ToBoolean(xe.@LegendVisible)
        S.Color = Drawing.ColorTranslator.FromHtml(xe.@Color)
        S.Label = xe.@Label
        S.ToolTip = xe.@ToolTip
        S.MarkerStyle = Convert.ToInt32(xe.@MarkerStyle)
        S.BackHatchStyle = Convert.ToInt32(xe.@HatchStyle)

    End Sub
    ''' <summary>
    ''' Fills a chart from child elements, each naming a Source method on the chart's form, found as
    ''' a non-public instance method ignoring case. A non-empty Series attribute adds and styles
    ''' that series and calls the method with its bindings and the series. An empty one calls the
    ''' method with the element and the whole chart. Every child needs a Series attribute, even if
    ''' empty.
    ''' </summary>
    Public Shared Function ChartSeries(xe As XElement,
                                       C As DataVisualization.Charting.Chart) As Boolean
        Dim F As Form = C.FindForm
        For Each xs As XElement In xe.Elements
            Dim readfunc As MethodInfo = F.GetType().GetMethod(xs.@Source, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase)
            If xs.Attribute("Series").Value <> "" Then
                C.Series.Add(xs.@Series)
                XESetSerie(xs, C.Series(xs.@Series))
                ' A source taking String() gets the Bindings element's attribute values (SerieXY, Table...).
                Dim bind As Object = If(readfunc.GetParameters()(0).ParameterType Is GetType(String()), xs.Element("Bindings").Attributes.Select(Function(a) a.Value).ToArray, xs.Element("Bindings"))
                readfunc.Invoke(F, {bind, C.Series(xs.@Series)})
                If xs.Element("Paleta") IsNot Nothing Then
                    Dim Paleta = XEArrayColor(xs.Element("Paleta"))
                    ' Palette colors repeat over the points in order. With 3 colors and 5 points,
                    ' the points get colors 0, 1, 2, 0, 1.
                    For i = 0 To C.Series(xs.@Series).Points.Count - 1
                        C.Series(xs.@Series).Points(i).Color = Paleta(i Mod Paleta.Length)
                    Next
                End If
            Else
                readfunc.Invoke(F, {xs, C})
            End If
        Next

        Return True
    End Function
    ''' <summary>
    ''' Splits the element text on commas and converts each piece with ColorTranslator.FromHtml,
    ''' keeping the listed order. Entries may be HTML color names or #RRGGBB values.
    ''' </summary>
    Public Shared Function XEArrayColor(xe As XElement) As Color()
        Dim lista = xe.Value.Split(",")
        Dim Retorno(lista.Count - 1) As Color
        For i = 0 To lista.Count - 1
            Retorno(i) = Drawing.ColorTranslator.FromHtml(lista(i))
        Next
        Return Retorno
    End Function
    ''' <summary>
    ''' Creates one chart area and configures only the first area in the collection. Each Do While
    ''' ... Exit Do block runs at most once and acts as a conditional on whether the child element
    ''' exists. An Area3DStyle element turns on 3D.
    ''' </summary>
    Public Shared Function ChartChartAreas(xe As XElement,
                                           C As DataVisualization.Charting.Chart) As Boolean
        C.ChartAreas.Add(0)
        C.ChartAreas(0).BackColor = Drawing.ColorTranslator.FromHtml(xe.@BackColor)
        C.ChartAreas(0).BorderColor = Drawing.ColorTranslator.FromHtml(xe.@BorderColor)
        C.ChartAreas(0).BorderWidth = Convert.ToInt32(xe.@BorderWidth)
        C.ChartAreas(0).BorderDashStyle = Convert.ToInt32(xe.@BorderDashStyle)
        Do While xe.Element("Area3DStyle") IsNot Nothing
            Dim x As XElement = xe.Element("Area3DStyle")
            C.ChartAreas(0).Area3DStyle.Enable3D = True
            C.ChartAreas(0).Area3DStyle.Perspective = Convert.ToInt32(x.@Perspective)
            C.ChartAreas(0).Area3DStyle.IsClustered = Convert.ToBoolean(x.@IsClustered)
            Exit Do
        Loop
        Do While xe.Element("AxisY") IsNot Nothing
            Dim x As XElement = xe.Element("AxisY")
            C.ChartAreas(0).AxisY.Title = x.@Title
            C.ChartAreas(0).AxisY.TitleForeColor = Drawing.ColorTranslator.FromHtml(x.@TitleForeColor)
            C.ChartAreas(0).AxisY.LineColor = Drawing.ColorTranslator.FromHtml(x.@LineColor)
            ' Convert.ToInt32 yields 0 when Interval is absent, which sets the axis interval to 0.
            C.ChartAreas(0).AxisY.Interval = Convert.ToInt32(x.@Interval)
            Do While x.Element("LabelStyle") IsNot Nothing
                Dim xy As XElement = x.Element("LabelStyle")
                C.ChartAreas(0).AxisY.LabelStyle.Format = xy.@Format
                C.ChartAreas(0).AxisY.LabelStyle.ForeColor = Drawing.ColorTranslator.FromHtml(xy.@ForeColor)
                C.ChartAreas(0).AxisY.LabelStyle.Enabled = Convert.ToBoolean(xy.@Visible)
                C.ChartAreas(0).AxisY.LabelStyle.IsStaggered = Convert.ToBoolean(xy.@IsStaggered)
                Exit Do
            Loop
            Do While x.Element("MajorGrid") IsNot Nothing
                Dim xy As XElement = x.Element("MajorGrid")
                C.ChartAreas(0).AxisY.MajorGrid.Enabled = Convert.ToBoolean(xy.@Enabled)
                C.ChartAreas(0).AxisY.MajorGrid.LineDashStyle = Convert.ToInt32(xy.@LineDashStyle)
                C.ChartAreas(0).AxisY.MajorGrid.LineColor = Drawing.ColorTranslator.FromHtml(xy.@LineColor)
                Exit Do
            Loop
            Exit Do
        Loop
        Do While xe.Element("AxisX") IsNot Nothing
            Dim x As XElement = xe.Element("AxisX")
            C.ChartAreas(0).AxisX.Title = x.@Title
            C.ChartAreas(0).AxisX.TitleForeColor = Drawing.ColorTranslator.FromHtml(x.@TitleForeColor)
            C.ChartAreas(0).AxisX.LineColor = Drawing.ColorTranslator.FromHtml(x.@LineColor)
            C.ChartAreas(0).AxisX.Interval = Convert.ToInt32(x.@Interval)
            Do While x.Element("LabelStyle") IsNot Nothing
                Dim xy As XElement = x.Element("LabelStyle")
                C.ChartAreas(0).AxisX.LabelStyle.Format = xy.@Format
                C.ChartAreas(0).AxisX.LabelStyle.ForeColor = Drawing.ColorTranslator.FromHtml(xy.@ForeColor)
                C.ChartAreas(0).AxisX.LabelStyle.Enabled = Convert.ToBoolean(xy.@Visible)
                C.ChartAreas(0).AxisX.LabelStyle.IsStaggered = Convert.ToBoolean(xy.@IsStaggered)
                Exit Do
            Loop
            Do While x.Element("MajorGrid") IsNot Nothing
                Dim xy As XElement = x.Element("MajorGrid")
                C.ChartAreas(0).AxisX.MajorGrid.Enabled = Convert.ToBoolean(xy.@Enabled)
                C.ChartAreas(0).AxisX.MajorGrid.LineDashStyle = Convert.ToInt32(xy.@LineDashStyle)
                C.ChartAreas(0).AxisX.MajorGrid.LineColor = Drawing.ColorTranslator.FromHtml(xy.@LineColor)
                Exit Do
            Loop
            Exit Do
        Loop
        Return True
    End Function
    Public Shared Function QryInsert(Table As String,
                                     Ctrls As IEnumerable(Of IntPtr)) As String
        Dim cmpList As New List(Of String)
        Dim valueList As New List(Of String)
        For Each handl In Ctrls
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(handl)
            Dim Value As String = OForm.XETag.AliasIns(ctrl)
            cmpList.Add(Value)
            valueList.Add($"@{ctrl.Name}")
        Next

        Dim Pt1 = $"Insert Into {Table}({String.Join(",", cmpList)}) Values("
        Dim Pt2 = $"{String.Join(",", valueList)})"
        Return $"{Pt1}{Pt2}"
    End Function
    Public Shared Function QryInsertParts(Table As String,
                                          Ctrls As IEnumerable(Of IntPtr)) As (String, String)
        Dim cmpList As New List(Of String)
        Dim valueList As New List(Of String)
        For Each handl In Ctrls
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(handl)
            Dim Value As String = OForm.XETag.AliasIns(ctrl)
            cmpList.Add(Value)
            valueList.Add($"@{ctrl.Name}")
        Next

        Dim Pt1 = $"Insert Into {Table}({String.Join(",", cmpList)}"
        Dim Pt2 = $") Values({String.Join(",", valueList)}"
        Return (Pt1, Pt2)
    End Function
    Public Shared Function QryUpdate(Table As String,
                                     Ctrls As IEnumerable(Of IntPtr),
                                     Wheres As IEnumerable(Of IntPtr)) As String
        Dim cmpList As New List(Of String)
        Dim wherelist As New List(Of String)
        For Each handl In Ctrls
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(handl)
            Dim Value As String = OForm.XETag.AliasIns(ctrl)
            cmpList.Add($"{Value}=@{ctrl.Name}")
        Next
        For Each handl In Wheres
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(handl)
            Dim Value As String = OForm.XETag.AliasIns(ctrl)
            wherelist.Add($"{Value}=@{ctrl.Name}")
        Next
        Dim sUpdate As String = $"Update {Table} Set {String.Join(",", cmpList)}"
        Dim sWhere As String = $"{String.Join(" And ", wherelist)}"
        Return $"{sUpdate} Where {sWhere}"
    End Function
    ''' <summary>
    ''' Returns the Set part and the Where part separately; the second starts with " Where ". A
    ''' caller can append more Set pairs to the first part before joining them.
    ''' </summary>
    Public Shared Function QryUpdateParts(Table As String,
                                          Ctrls As IEnumerable(Of IntPtr),
                                          Wheres As IEnumerable(Of IntPtr)) As (String, String)
        Dim cmpList As New List(Of String)
        Dim wherelist As New List(Of String)
        For Each handl In Ctrls
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(handl)
            Dim Value As String = OForm.XETag.AliasIns(ctrl)
            cmpList.Add($"{Value}=@{ctrl.Name}")
        Next
        For Each handl In Wheres
            Dim ctrl As CtrlCtrl = CtrlCtrl.FromHandle(handl)
            Dim Value As String = OForm.XETag.AliasIns(ctrl)
            wherelist.Add($"{Value}=@{ctrl.Name}")
        Next
        Dim sUpdate As String = $"Update {Table} Set {String.Join(",", cmpList)}"
        Dim sWhere As String = $"{String.Join(" And ", wherelist)}"
        Return (sUpdate, $" Where {sWhere}")
    End Function
    ''' <summary>
    ''' Reads each non-empty control in TabIndex order through OForm.Funcs.ReadTable and reports
    ''' every failed read. Reading continues after a failure. The returned flag is the result of the
    ''' last control read, or True when every control is empty.
    ''' </summary>
    Public Shared Function GetKeysControls(Ctrls As IEnumerable(Of CtrlCtrl)) As Boolean
        Dim retorno As Boolean = True
        For Each CT In Ctrls.OrderBy(Function(X) X.TabIndex)
            If CT.Text <> "" Then
                retorno = OForm.Funcs.ReadTable(CT)
                If Not retorno Then
                    MessageBox.Show($"{OForm.XETag.Caption(CT)} {CT.Text}, falhou leitura")
                End If
            End If
        Next
        Return retorno
    End Function
    ''' <summary>
    ''' Casts both arguments to DateTime and applies the operator looked up in comparadores. For
    ''' example, "&gt;=" returns d1 &gt;= d2.
    ''' </summary>
    Public Shared Function ComparaData(data1 As Object, data2 As Object, operador As String) As Boolean
        Return comparadores(operador)(CType(data1, DateTime), CType(data2, DateTime))
    End Function

    ''' <summary>
    ''' With more than one monitor, the called form is centred on the second entry of
    ''' Screen.AllScreens. With one monitor, it goes to the top-right of the primary working area
    ''' and the calling form to its bottom-left. The calling form only moves in the single-monitor
    ''' case.
    ''' </summary>
    Public Shared Sub PositionForm(Chamador As IntPtr,
                                   Chamado As IntPtr)
        Dim Form1 As Form = CtrlCtrl.FromHandle(Chamador)
        Dim Form_acima As Form = CtrlCtrl.FromHandle(Chamado)
        Dim quantidadeMonitores As Integer = Screen.AllScreens.Length
        If quantidadeMonitores > 1 Then
            Dim ScreenSecundaria As Screen = Screen.AllScreens(1)
            ' The half-size offsets come from / and are converted to Integer with banker's
            ' rounding. Example: a 1920-wide screen and an 801-wide form give 559.5, which becomes
            ' 560.
            Form_acima.Location = ScreenSecundaria.Bounds.Location +
                                  New Point((ScreenSecundaria.Bounds.Size.Width - Form_acima.Width) / 2, (ScreenSecundaria.Bounds.Size.Height - Form_acima.Height) / 2)

        Else
            Dim telaX As Integer = Screen.PrimaryScreen.WorkingArea.Size.Width
            Form_acima.Location = New Point(telaX - Form_acima.Width, 0)

            Dim telaY As Integer = Screen.PrimaryScreen.WorkingArea.Size.Height
            Form1.Location = New Point(0, telaY - (Form1.Height))
        End If

    End Sub

    ''' <summary>
    ''' Builds parameters for comma-separated names. Controls inside obControl are matched first.
    ''' Remaining names take their value from the first row in Rows whose table has that column; the
    ''' name is then dropped, so later rows cannot override it. Names found nowhere, including all
    ''' non-control names when Rows is empty, become DBNull.
    ''' </summary>
    Public Shared Function StringDataRowParameters(obControl As CtrlCtrl,
                                                   Qry As String,
                                                   Rows As List(Of DataRow)) As List(Of SqlClient.SqlParameter)
        Dim ListaCtrls As New List(Of CtrlCtrl)
        Dim ListComps As String() = Qry.Split(",")
        '********************************************************
        'Verifica existencia de Controle na Forma com o nome
        'do campo do DataSet
        Dim ctrl As CtrlCtrl
        For Each Campo In ListComps
            ctrl = obControl.Controls.Find(Campo, True).FirstOrDefault
            If ctrl IsNot Nothing Then
                ListaCtrls.Add(ctrl)
                ListComps = ListComps.Where(Function(w) w IsNot Campo).ToArray
            End If
        Next
        '********************************************************
        Dim Pars As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ListaCtrls, Pars, False)

        'Looping de Cada DataRow passado a função
        For Each dr As DataRow In Rows
            'Looping do que sobrou como nome das tabelas
            For Each strCampo In ListComps
                'Se o campo existir na tabela
                If dr.Table.Columns.Contains(strCampo) Then
                    Pars.Add(New SqlClient.SqlParameter("@" & strCampo, dr.Item(strCampo)))
                    ListComps = ListComps.Where(Function(w) w IsNot strCampo).ToArray
                End If
            Next
        Next

        'Looping para o que sobrou de não localizado
        For Each strCampo In ListComps
            Pars.Add(New SqlClient.SqlParameter("@" & strCampo, DBNull.Value))
        Next

        Return Pars
    End Function
    ''' <summary>
    ''' Prepares a control before its form closes, comparing exact types. A TextBox loses the
    ''' OForm.Funcs validation handlers and is returned. A grid's editing textbox has the pending
    ''' edit discarded, and Nothing is returned. Every other control also returns Nothing.
    ''' </summary>
    Public Shared Function CheckExitForm(obControl As CtrlCtrl) As CtrlCtrl
        If obControl Is Nothing Then
            Return Nothing
        End If

        Select Case obControl.GetType
            Case GetType(TextBox)
                Dim atrControl = CType(obControl, TextBox)
                RemoveHandler atrControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler atrControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return obControl
            Case GetType(DataGridViewTextBoxEditingControl)
                ' The editing control's grid must be a Grid, since the direct cast fails for a
                ' plain DataGridView.
                Dim G As Grid = CType(CType(obControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView, Grid)
                If G.CurrentCell IsNot Nothing Then
                    If G.CurrentCell.IsInEditMode Then
                        ' CancelEdit restores the cell's value before EndEdit leaves edit mode, so
                        ' the typed text is discarded rather than committed.
                        G.CancelEdit()
                        G.EndEdit()
                    End If
                End If
        End Select

        Return Nothing
    End Function
    ''' <summary>
    ''' Treats each attribute value as a control name and searches the whole form recursively.
    ''' Results keep the attribute order, and names without a control are silently skipped.
    ''' </summary>
    Public Shared Function GetControlsFromAttributes(form As Form,
                                                     xElement As XElement) As List(Of CtrlCtrl)
        Dim ctrls As New List(Of CtrlCtrl)
        For Each xAtrib As XAttribute In xElement.Attributes
            Dim Champo As String = xAtrib.Value
            Dim ctrl As CtrlCtrl = form.Controls.Find(Champo, True).FirstOrDefault
            If ctrl IsNot Nothing Then
                ctrls.Add(ctrl)
            End If
        Next
        Return ctrls
    End Function

    Public Shared Sub IterateJsonForm(token As JToken,
                                      form As Form)
        If TypeOf token Is JProperty Then
            Dim prop = CType(token, JProperty)
            If prop.Value.ToString.StartsWith("@") Then
                Dim campo As String = prop.Value.ToString.Substring(1)
                ' Names without a matching control leave the "@name" text in place.
                Dim Ctrl As CtrlCtrl = form.Controls.Find(campo, True).FirstOrDefault
                If Ctrl IsNot Nothing Then
                    Dim Value As String = Ctrl.Text
                    Dim XE As XElement = New XElement(XElement.Parse(Ctrl.Tag))
                    If Value <> "" Then
                        Select Case XE.@kbtype
                            Case "Int32", "Int64", "Double", "Decimal", "Float", "Number"
                                Value = CDec(Value).ToString(XE.@format, CultureInfo.InvariantCulture)
                            Case "Date", "DateTime"
                                Value = CDate(Value).ToString("yyyy-MM-ddTHH:mm:ss",
                                                              CultureInfo.InvariantCulture)
                            Case "Time"
                                Value = CDec(Value).ToString(XE.@format, CultureInfo.InvariantCulture)
                        End Select
                    Else
                        If XE.Attribute("defaultvalue") IsNot Nothing Then
                            Value = XE.@defaultvalue
                        Else
                            Value = "null"
                        End If
                    End If
                    ' The assigned value is a String, so the JSON receives a string value. The
                    ' empty-control fallback is the text "null", not a JSON null.
                    prop.Value = Value
                End If
            End If
            ' Recursing into the property's value reaches nested objects and arrays. A value
            ' replaced just above is now a plain JValue and needs no further work.
            IterateJsonForm(prop.Value, form)
        ElseIf TypeOf token Is JObject Then
            For Each child In CType(token, JObject).Properties()
                IterateJsonForm(child, form)
            Next
        ElseIf TypeOf token Is JArray Then
            For Each child In CType(token, JArray)
                IterateJsonForm(child, form)
            Next
        End If
    End Sub

End Class
