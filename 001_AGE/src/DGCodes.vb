Imports System.Linq
Imports System.Xml
Imports System.Xml.Linq
Imports System.Windows.Forms
Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Drawing
Imports System.Text

''' <summary>
''' Applies XML field nodes, keyed by attributes such as datafield, datatype and width, to
''' DataGridView columns and form controls, copies values between grids, rows, controls and
''' DataRows, totals columns, and turns rows or controls into SQL fragments. Node SQL is filled from
''' a row by DGSQLReplace and run for pop-up look-ups or related values; moInsertSql executes
''' statements and logs failures through AGESaveLog. Column setup comes first: XDGChangeFormatSource
''' and DGxmlChangeColumns put the node index in HeaderCell.Tag, and XDGChangeFormatSource puts
''' decimals or unformat text in the column Tag for SumRows and DGSQLReplace. A missing node
''' attribute reads as Nothing and fails outside Try blocks.
''' </summary>
Module DGCodes
    Dim clsForm As New AGE.AGEForms.AGEForm
    ''' <summary>
    ''' Prepares the grid's editing TextBox when a cell enters edit mode, using the cell's node.
    ''' Numeric and date types lose every occurrence of the unformat text. Strings go through
    ''' Aplicacao.ClearString only when unformat is set, and then always get their CharacterCasing,
    ''' Normal included. The grid reuses one editing control for many cells, so an Upper setting
    ''' would otherwise carry over to the next string cell. The control must be a TextBox or the
    ''' casts throw.
    ''' </summary>
    Sub DGEditControlShow(ctrl As Control, Node As XmlNode)
        Select Case Node.Attributes("vbtype").InnerText.ToLower
            Case "decimal", "double", "integer", "date"
                ' String.Replace removes the whole unformat substring, not single characters: with
                ' unformat "." the text 1.234,50 becomes 1234,50. String.Replace rejects an empty
                ' search string, so these types need a non-empty unformat. XDGChangeFormatSource
                ' writes "." into numeric and integer nodes that have none.
                CType(ctrl, TextBox).Text = CType(ctrl, TextBox).Text.Replace(Node.Attributes("unformat").InnerText.ToString, "")
            Case "string"
                Dim sNoUnform As String = ""
                sNoUnform = Node.Attributes("unformat").InnerText.ToString
                If sNoUnform <> "" Then
                    CType(ctrl, TextBox).Text = Aplicacao.ClearString(CType(ctrl, TextBox).Text, sNoUnform)
                End If

                Select Case Node.Attributes("ucase").InnerText.ToString.ToLower
                    Case "upper"
                        CType(ctrl, TextBox).CharacterCasing = CharacterCasing.Upper
                    Case Else
                        CType(ctrl, TextBox).CharacterCasing = CharacterCasing.Normal
                End Select
        End Select
    End Sub
    ''' <summary>
    ''' Runs after a look-up list is left. It first performs the node's focusnfoundbw action, then
    ''' moves focus as focusfoundbw says. The control's Parent is taken as the form, so the control
    ''' must sit directly on it. The named controls are also looked up only among the form's direct
    ''' children.
    ''' </summary>
    Sub DGExitBrowseForm(ByVal obControl As Control, ByVal Node As XmlNode)
        ' The focusfoundbw name is saved here and written back at the end. Whatever the callback
        ' below does to that attribute, the node leaves with the value it came in with.
        Dim sNome As String = Node.Attributes("focusfoundbw").InnerText
        Dim Frm As Form = obControl.Parent
        ' The value get means no action is taken. An empty value also goes straight to the focus
        ' step.
        If (Node.Attributes("focusnfoundbw").InnerText.ToString.ToLower <> "get") Then
            If (Node.Attributes("focusnfoundbw").InnerText.ToString <> "") Then
                ' A control named CallFunctions takes precedence: the action name is only written
                ' to its Text, and no method is invoked here. Without that control, the name is
                ' invoked on the form by reflection.
                If Frm.Controls.Item("CallFunctions") IsNot Nothing Then
                    Frm.Controls.Item("CallFunctions").Text = Node.Attributes("focusnfoundbw").InnerText
                Else
                    Try
                        ' Reflection finds only non-public instance methods, because the Public
                        ' flag is absent. It matches the name ignoring case and passes obControl
                        ' as the single argument. The target must therefore be a Private, Friend
                        ' or Protected method of the form taking one Control-compatible parameter.
                        ' A missing method or an exception inside it is caught and shown in the
                        ' message box, and the focus step still runs.
                        Frm.GetType.InvokeMember(Node.Attributes("focusnfoundbw").InnerText,
                       Reflection.BindingFlags.InvokeMethod Or
                       Reflection.BindingFlags.NonPublic Or
                       Reflection.BindingFlags.Instance Or
                       Reflection.BindingFlags.IgnoreCase,
                       Nothing, Frm, New Object() {obControl})
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                    End Try
                End If
            End If
        End If

        If (Node.Attributes("focusfoundbw").InnerText.ToString <> "") Then
            ' An enabled target gets focus directly. A disabled one cannot, so focus moves to the
            ' next tab stop after it, wrapping round the form.
            If Frm.Controls(Node.Attributes("focusfoundbw").InnerText).Enabled Then
                Frm.Controls(Node.Attributes("focusfoundbw").InnerText).Focus()
            Else
                Frm.SelectNextControl(Frm.Controls(Node.Attributes("focusfoundbw").InnerText), True, True, False, True)
            End If
        Else
            ' From the active control: a look-up list that made the pick sits right after the field
            ' in the tab order (TabIndex + 1), so the next control after the field would be the list.
            Frm.SelectNextControl(Frm.ActiveControl, True, True, False, True)
        End If
        Node.Attributes("focusfoundbw").Value = sNome
    End Sub
    ''' <summary>
    ''' Puts a cell's previous text back into its editing TextBox. The undo buffer is emptied before
    ''' the restore. The selection length is then stretched to the whole text length.
    ''' </summary>
    Sub DGResetCol(Ctrl As Control, oldValue As String)
        With CType(Ctrl, TextBox)
            .ClearUndo()
            .Text = oldValue
            .SelectionLength = .TextLength
        End With
    End Sub
    ''' <summary>
    ''' Copies a grid row into a DataRow by matching each cell's column Name to a DataRow column
    ''' name. A cell whose assignment fails is skipped silently: no column of that name, a value the
    ''' column type rejects, or a read-only column. The copy is then partial rather than aborted.
    ''' </summary>
    Sub GradeToTable(ByVal dg As DataGridViewRow, ByVal dr As DataRow)
        Dim col As DataGridViewCell
        For Each col In dg.Cells
            Try
                dr(col.OwningColumn.Name) = col.Value
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Refits the rightmost displayed column to its configured width less the vertical scrollbar
    ''' width, so the columns fit whether or not the scrollbar shows. The node is found through the
    ''' index stored in HeaderCell.Tag by DGxmlChangeColumns or XDGChangeFormatSource. Example: node
    ''' width 120 with a visible 17-pixel scrollbar gives 103. Returns the column index, or 0 when
    ''' no column is displayed.
    ''' </summary>
    Function DGResetLastCol(ByVal xml As Xml.XmlNodeList, ByVal obgrade As DataGridView) As Integer
        Dim nCol = 0
        Dim DgColumns As DataGridViewColumnCollection = obgrade.Columns
        Dim dgcol As DataGridViewColumn = DgColumns.GetLastColumn(DataGridViewElementStates.Displayed, DataGridViewElementStates.None)
        If dgcol IsNot Nothing Then
            Dim nWidthScroll = DGVScroolVisible(obgrade)
            Dim elem As XmlNode = Nothing : elem = xml(Val(dgcol.HeaderCell.Tag))
            obgrade.Columns(dgcol.Index).Width = elem.Attributes("width").Value - nWidthScroll
            nCol = dgcol.Index
            dgcol = Nothing
        End If
        Return nCol
    End Function

    ''' <summary>
    ''' Returns the first node whose datafield equals Arg ignoring case, or Nothing when none does
    ''' or the list is empty. Every node in the list must have a datafield attribute.
    ''' </summary>
    Function xmlfindNodeList(ByVal xml As XmlNodeList, ByVal Arg As String) As XmlNode
        For Each col As XmlNode In xml
            If col.Attributes("datafield").InnerText.ToLower = Arg.ToLower Then
                Return col
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Type-ahead search for string columns. A letter or digit key moves the current cell to the
    ''' next row below whose displayed text in this column starts with that character, ignoring
    ''' case. When no such row follows, it wraps to the first match from the top. KeyData includes
    ''' modifier bits, so only unmodified keys pass the range tests; Shift+A leaves the grid
    ''' unchanged. Every path returns 1.
    ''' </summary>
    Public Function DGFindKey(ByVal obGrade As DataGridView, ByVal e As KeyEventArgs) As Integer
        If obGrade.CurrentCell Is Nothing Then Return 1
        Dim nCol As Integer = obGrade.CurrentCell.ColumnIndex
        If obGrade.Columns(nCol).ValueType Is GetType(String) Then
            If (e.KeyData >= Keys.A And e.KeyData <= Keys.Z) Or (e.KeyData >= Keys.NumPad0 And e.KeyData <= Keys.NumPad9) Or (e.KeyData >= Keys.D0 And e.KeyData <= Keys.D9) Then
                ' Converts the key to its character. Letters and top-row digits share their codes
                ' with Keys, so Keys.A (65) gives "A". NumPad keys are offset from the digit
                ' codes, so NumPad7 becomes "0" plus 7, which is "7".
                Dim sKey As String = If(e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9, Chr(CInt(e.KeyCode) - CInt(Keys.NumPad0) + AscW("0"c)), Chr(e.KeyCode))
                Dim rows = (From r As DataGridViewRow In obGrade.Rows
                           Where r.Index > obGrade.CurrentRow.Index And r.Cells(nCol).FormattedValue.ToString.StartsWith(sKey, True, CultureInfo.InvariantCulture)
                           Select r).ToList
                If rows.Count > 0 Then
                    Dim match As DataGridViewCell = rows.First.Cells(nCol)
                    obGrade.CurrentCell = match
                Else
                    rows = (From r As DataGridViewRow In obGrade.Rows
                           Where r.Cells(nCol).FormattedValue.ToString.StartsWith(sKey, True, CultureInfo.InvariantCulture)
                           Select r).ToList
                    If rows.Count > 0 Then
                        Dim match As DataGridViewCell = rows.First.Cells(nCol)
                        obGrade.CurrentCell = match
                    End If
                End If
                rows.Clear()
                rows = Nothing
            End If
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Returns the cell in column nCol of the first row whose own Style.ForeColor equals colColor,
    ''' or Nothing. Only the cell's Style is compared, so colours set through row or column
    ''' DefaultCellStyle are not seen. Color equality in .NET also compares the colour's name, so a
    ''' named colour does not match an identical ARGB value.
    ''' </summary>
    Function DGFindColColor(ByVal obGrade As DataGridView, ByVal nCol As Integer, colColor As Color) As DataGridViewCell
        Dim rows = (From r As DataGridViewRow In obGrade.Rows
                   Where r.Cells(nCol).Style.ForeColor = colColor Select r).ToList
        If rows.Count > 0 Then
            Dim match As DataGridViewCell = rows.First.Cells(nCol)
            rows.Clear() : rows = Nothing
            Return match
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Blanks a grid laid out as header or total rows followed by data rows. Rows 0 to RowTotal are
    ''' reset first. Data rows are then reset from nRowDados onward until the first row whose
    ''' nColExit cell is empty, which marks the end of used rows. In each cleared row, cells from
    ''' column nCol to the last get an empty string and no tooltip. RowTotal defaults to 0, so row 0
    ''' is cleared unless -1 is passed.
    ''' </summary>
    Sub ClearDGV(ByVal Grade As DataGridView, ByVal nRowDados As Integer, ByVal nCol As Integer, ByVal nColExit As Integer, Optional ByVal RowTotal As Integer = 0, Optional ByVal ro As Integer = -1)
        With Grade
            Dim nColFim As Integer = .Columns.Count - 1
            Dim nLinhas As Integer = .Rows.Count - 1
            Dim nCont As Integer = 0
            Dim y As Integer = 0
            ' The row template's colours are the baseline, so per-row colours set elsewhere are
            ' undone on every cleared row.
            Dim oldBackColor As Color = .RowTemplate.DefaultCellStyle.BackColor
            Dim oldForecolor As Color = .RowTemplate.DefaultCellStyle.ForeColor
            .ClearSelection()
            If RowTotal > -1 Then
                For y = 0 To RowTotal
                    .Rows(y).DefaultCellStyle.BackColor = oldBackColor
                    .Rows(y).DefaultCellStyle.ForeColor = oldForecolor
                    For nCont = nCol To nColFim
                        .Item(nCont, y).Value = ""
                        .Item(nCont, y).ToolTipText = ""
                    Next
                Next
            End If
            ' Example: with nRowDados 2, rows 2 and 3 filled and row 4 empty in column nColExit,
            ' only rows 2 and 3 are cleared. A cell value of Nothing counts as empty and stops the
            ' loop.
            For y = nRowDados To nLinhas
                If String.IsNullOrEmpty(.Rows(y).Cells(nColExit).Value) Then
                    Exit For
                End If
                .Rows(y).DefaultCellStyle.BackColor = oldBackColor
                .Rows(y).DefaultCellStyle.ForeColor = oldForecolor
                For nCont = nCol To nColFim
                    .Item(nCont, y).Value = ""
                    .Item(nCont, y).ToolTipText = ""
                Next
            Next
            ' The first data row is selected afterwards only when at least one row exists after
            ' it.
            If nLinhas > nRowDados Then .Rows(nRowDados).Selected = True
        End With
    End Sub
    ''' <summary>
    ''' Builds the column list and VALUES list of an INSERT from grid row nRow. It uses, in list
    ''' order, the nodes whose nCompCol attribute equals nCompValor or nCompValor.key, both ignoring
    ''' case. Each node adds its aliasins name (datafield when there is no alias) and a literal
    ''' shaped by datatype. With nParte 0 the result reads (a,b) Values (1,'x'); otherwise the two
    ''' lists come back separated by a tab.
    ''' </summary>
    Function DGSQLInsert(ByVal Grade As DataGridView, ByVal elemList As XmlNodeList, ByVal nCompCol As String, ByVal nCompValor As String, ByVal nRow As Integer, Optional ByVal ForeignKeyF As String = "", Optional ByVal ForeignKeyV As String = "", Optional ByVal nParte As Integer = 0) As String
        Dim sExit As String = "", dData As String = "", sCol As String = "", sValor As String = "", nDecimal As Integer
        ' A foreign key column and value, when given, lead both lists; the comma is added here, so
        ' the caller passes them without one. At least one matching node or a foreign key is
        ' needed, or the final Left gets a length of -1 and throws.
        Dim sCamposValor As String = IIf(ForeignKeyF = "", "", ForeignKeyF & ",")
        Dim sCamposValores As String = IIf(ForeignKeyV = "", "", ForeignKeyV & ",")
        Dim attCol As XmlAttribute
        Dim elems = From A As XmlNode In elemList
                    Where A.Attributes(nCompCol).InnerText.ToLower = nCompValor.ToLower Or A.Attributes(nCompCol).InnerText.ToLower = nCompValor.ToLower & ".key"
                    Select A 'select XmlNode
        With Grade
            For Each elem As XmlNode In elems
                sValor = ""
                sCol = elem.Attributes("datafield").Value.ToString
                attCol = elem.Attributes.GetNamedItem("aliasins")
                If attCol IsNot Nothing Then sValor = attCol.Value.ToString
                sValor = IIf(sValor = "", sCol, sValor)
                sCamposValor &= sValor & ","
                Select Case elem.Attributes("datatype").InnerText.ToLower
                    Case "5", "double", "decimal", "integer"
                        ' Numeric rules: typed text goes through Aplicacao.DBNumber, and an empty
                        ' cell takes the node defaultvalue. Without a default, it becomes a zero
                        ' with the node's decimal places, or Null when nullvalue is 1; decimal 3
                        ' gives 0.000. A cell whose Value is Nothing skips the zero rule and gets
                        ' the default or Null. The decimal attribute may not exceed 10, the length
                        ' of the zero string.
                        If .Rows(nRow).Cells(sCol).Value IsNot Nothing Then
                            If Not String.IsNullOrEmpty(CType(.Rows(nRow).Cells(sCol).EditedFormattedValue, String)) Then
                                sCamposValores &= Aplicacao.DBNumber(.Rows(nRow).Cells(sCol).EditedFormattedValue) & ","
                            Else
                                If elem.Attributes("defaultvalue").InnerText <> "" Then
                                    sCamposValores &= Aplicacao.DBNumber(elem.Attributes("defaultvalue").InnerText) & ","
                                Else
                                    If elem.Attributes("nullvalue").InnerText <> "1" Then
                                        nDecimal = Val(elem.Attributes("decimal").InnerText)
                                        If nDecimal > 0 Then
                                            sCamposValores &= "0." & "0000000000".Substring(0, nDecimal) & ","
                                        Else
                                            sCamposValores &= "0" & ","
                                        End If
                                    Else
                                        sCamposValores &= "Null" & ","
                                    End If
                                End If
                            End If
                        Else
                            If elem.Attributes("defaultvalue").InnerText <> "" Then
                                sCamposValores &= Aplicacao.DBNumber(elem.Attributes("defaultvalue").InnerText) & ","
                            Else
                                sCamposValores &= "Null" & ","
                            End If
                        End If
                    Case "7", "date"
                        ' Date text must read exactly dd/MM/yyyy and is written as a quoted
                        ' yyyyMMdd literal; any other shape makes ParseExact throw. Empty text and
                        ' DBNull give Null.
                        If Not IsDBNull(.Rows(nRow).Cells(sCol).Value) Then
                            If Not String.IsNullOrEmpty(CType(.Rows(nRow).Cells(sCol).Value, String)) Then
                                dData = Date.ParseExact(CType(.Rows(nRow).Cells(sCol).Value, String), "dd/MM/yyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd")
                                sCamposValores &= "'" & dData & "',"
                                dData = ""
                            Else
                                sCamposValores &= "Null" & ","
                            End If
                        Else
                            sCamposValores &= "Null" & ","
                        End If
                    Case "checkbox"
                        Try
                            ' Convert.ToBoolean accepts Boolean values and the strings True and
                            ' False, while Nothing gives False. Anything it cannot convert is
                            ' written as 0 by the Catch.
                            If Convert.ToBoolean(.Rows(nRow).Cells(sCol).Value) Then
                                sCamposValores &= "1" & ","
                            Else
                                sCamposValores &= "0" & ","
                            End If
                        Catch ex As Exception
                            sCamposValores &= "0" & ","
                            ex = Nothing
                        End Try
                    Case "0"
                        ' Type 0 maps a flag text to a bit: s in either case gives 1, and empty or
                        ' any other text gives 0.
                        sCamposValores &= (IIf(.Rows(nRow).Cells(sCol).Value = "", 0, IIf(LCase(.Rows(nRow).Cells(sCol).Value) = "s", 1, 0))) & ","
                    Case Else
                        ' Other types become quoted text from the formatted value, with each
                        ' single quote doubled. Empty text uses the quoted defaultvalue, or Null
                        ' when the default is the word null, so an empty default gives ''.
                        If Not IsDBNull(.Rows(nRow).Cells(sCol).Value) Then
                            If Not String.IsNullOrEmpty(CType(.Rows(nRow).Cells(sCol).Value, String)) Then
                                sCamposValores &= "'" & Replace(.Rows(nRow).Cells(sCol).FormattedValue, "'", "''") & "',"
                            Else
                                If elem.Attributes("defaultvalue").InnerText.ToLower = "null" Then
                                    sCamposValores &= "Null" & ","
                                Else
                                    sCamposValores &= "'" & elem.Attributes("defaultvalue").InnerText & "',"
                                End If
                            End If
                        Else
                            If elem.Attributes("defaultvalue").InnerText.ToLower = "null" Then
                                sCamposValores &= "Null" & ","
                            Else
                                sCamposValores &= "'" & elem.Attributes("defaultvalue").InnerText & "',"
                            End If
                        End If
                End Select
            Next
        End With
        If nParte = 0 Then
            sExit = "(" & Left(sCamposValor, Len(sCamposValor) - 1) & ") Values (" & Left(sCamposValores, Len(sCamposValores) - 1) & ")"
        Else
            sExit = Left(sCamposValor, Len(sCamposValor) - 1) & vbTab & Left(sCamposValores, Len(sCamposValores) - 1)
        End If
        sCamposValor = ""
        sCamposValores = ""
        Return sExit
    End Function

    ''' <summary>
    ''' Builds the SET list (col=value,col=value) of an UPDATE from grid row nRow. It uses the nodes
    ''' whose nGradeCols attribute equals nValor ignoring case; unlike DGSQLInsert, .key nodes are
    ''' not matched. Values follow the DGSQLInsert type rules with two differences: the numeric
    ''' branch reads the formatted value, and empty text in the default branch always becomes ''.
    ''' The grid row itself is changed before it is read.
    ''' </summary>
    Function DGSQLUpdate(ByVal Grade As DataGridView, ByVal elemList As XmlNodeList, ByVal nGradeCols As String, ByVal nValor As String, ByVal nRow As Integer) As String
        Dim elems As IEnumerable(Of XmlNode)
        Dim sUpdate As String = "", dData As String = "", sCol As String = "", vbType As String = "", sAlias As String = ""
        Dim attCol As XmlAttribute
        Dim sValor As String = ""

        elems = From A As XmlNode In elemList
                Where A.Attributes(nGradeCols).InnerText.ToLower = nValor.ToLower Select A 'select XmlNode

        With Grade
            For Each elem As XmlNode In elems
                sAlias = ""
                sCol = elem.Attributes("datafield").Value.ToString
                attCol = elem.Attributes.GetNamedItem("aliasins")
                If attCol IsNot Nothing Then sAlias = attCol.Value.ToString
                sAlias = IIf(sAlias = "", sCol, sAlias)
                ' Side effect on the grid: a cell with no value receives the node default, or an
                ' empty string when the default is empty or ''. A string cell showing '' is
                ' emptied.
                If (.Rows(nRow).Cells(sCol).Value Is Nothing) Then
                    If (elem.Attributes("defaultvalue").InnerText = "" Or elem.Attributes("defaultvalue").InnerText = "''") Then
                        .Rows(nRow).Cells(sCol).Value = ""
                    Else
                        .Rows(nRow).Cells(sCol).Value = elem.Attributes("defaultvalue").InnerText
                    End If
                Else
                    If elem.Attributes("datatype").InnerText.ToLower = "string" Then
                        If .Rows(nRow).Cells(sCol).FormattedValue = "''" Then
                            .Rows(nRow).Cells(sCol).Value = ""
                        End If
                    End If
                End If
                Select Case elem.Attributes("datatype").InnerText.ToLower
                    Case "5", "double", "integer", "system.decimal", "decimal"
                        ' Example: decimal 2, an empty cell and no default give col=0.00; with
                        ' nullvalue 1 the result is col=Null instead.
                        If Not String.IsNullOrEmpty(CType(.Rows(nRow).Cells(sCol).Value.ToString, String)) Then
                            sUpdate &= sAlias & "=" & Aplicacao.DBNumber(.Rows(nRow).Cells(sCol).FormattedValue) & ","
                        Else
                            If elem.Attributes("defaultvalue").InnerText <> "" Then
                                sUpdate &= sAlias & "=" & Aplicacao.DBNumber(elem.Attributes("defaultvalue").InnerText) & ","
                            Else
                                If elem.Attributes("nullvalue").InnerText <> "1" Then
                                    Dim nDecimal = Val(elem.Attributes("decimal").InnerText)
                                    If nDecimal > 0 Then
                                        sUpdate &= sAlias & "=0." & "0000000000".Substring(0, nDecimal) & ","
                                    Else
                                        sUpdate &= sAlias & "=0" & ","
                                    End If
                                Else
                                    sUpdate &= sAlias & "=Null" & ","
                                End If
                            End If
                        End If
                    Case "7", "date"
                        If Not IsDBNull(.Rows(nRow).Cells(sCol).Value) Then
                            If Not String.IsNullOrEmpty(CType(.Rows(nRow).Cells(sCol).Value, String)) Then
                                ' Unlike the insert builder, the value first passes through
                                ' Aplicacao.FormataDados with the dd/MM/yyyy pattern, and only
                                ' then goes to the exact parse.
                                dData = Aplicacao.FormataDados(.Rows(nRow).Cells(sCol).Value, "dd/MM/yyyy", "date", 0)
                                dData = Date.ParseExact(dData, "dd/MM/yyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd")
                                sUpdate &= sAlias & "='" & dData & "',"
                                dData = ""
                            Else
                                sUpdate &= sAlias & "=Null" & ","
                            End If
                        Else
                            sUpdate &= sAlias & "=Null" & ","
                        End If
                    Case "checkbox"
                        Try
                            If Convert.ToBoolean(.Rows(nRow).Cells(sCol).Value) Then
                                sUpdate &= sAlias & "=1" & ","
                            Else
                                sUpdate &= sAlias & "=0" & ","
                            End If
                        Catch ex As Exception
                            sUpdate &= sAlias & "=0" & ","
                            ex = Nothing
                        End Try
                    Case "0"
                        sUpdate &= sAlias & "=" & (IIf(.Rows(nRow).Cells(sCol).Value = "", 0, IIf(LCase(.Rows(nRow).Cells(sCol).Value) = "s", 1, 0))) & ","
                    Case Else
                        If Not IsDBNull(.Rows(nRow).Cells(sCol).Value) Then
                            If Not String.IsNullOrEmpty(CType(.Rows(nRow).Cells(sCol).Value, String)) Then
                                sUpdate &= sAlias & "='" & Replace(.Rows(nRow).Cells(sCol).FormattedValue, "'", "''") & "',"
                            Else
                                sUpdate &= sAlias & "='',"
                            End If
                        Else
                            sUpdate &= sAlias & "='',"
                        End If
                End Select
            Next
        End With
        ' The trailing comma is dropped. With no matching node, the list is empty, Left gets a
        ' length of -1 and throws.
        DGSQLUpdate = Left(sUpdate, Len(sUpdate) - 1)
        sUpdate = ""
    End Function
    ''' <summary>
    ''' Row-based INSERT builder for a node list the caller has already chosen: no table filter is
    ''' applied and every node becomes a column. Each value is trimmed of spaces. Empty text with
    ''' the defaultvalue null becomes Null before any type rule. Returns (cols) Values (vals).
    ''' </summary>
    Function XDGSQLInsert(ByVal dgRow As Windows.Forms.DataGridViewRow, ByVal Nodes As List(Of XmlNode), Optional ByVal ForeignKeyF As String = "", Optional ByVal ForeignKeyV As String = "",
                         Optional ByVal Audit As Integer = 0) As String
        Dim sExit As String, dData As String = "", nCol As String = "", sValor As String = ""
        ' Unlike DGSQLInsert, the foreign key lists are used as given, so the caller includes the
        ' trailing comma, for example "Fk," and "15,".
        Dim sCampos As String = ForeignKeyF
        Dim sCamposValor As String = ForeignKeyV
        Dim vbType As String = "", nDecimal As Integer = 0
        Dim attCol As XmlAttribute, movCol As String = ""
        With dgRow
            For Each elem As XmlNode In Nodes
                movCol = ""
                nCol = elem.Attributes("datafield").Value.ToString
                attCol = elem.Attributes.GetNamedItem("aliasins")
                If attCol IsNot Nothing Then movCol = attCol.Value.ToString
                movCol = IIf(movCol = "", nCol, movCol)
                Select Case True
                    Case .Cells(nCol).Value Is Nothing
                        sValor = ""
                    Case IsDBNull(.Cells(nCol).Value)
                        sValor = ""
                    Case Else
                        sValor = .Cells(nCol).EditedFormattedValue.ToString.TrimStart(" ").TrimEnd(" ")
                End Select
                If sValor = "" And elem.Attributes("defaultvalue").InnerText.ToLower = "null" Then
                    sValor = "Null"
                Else
                    Select Case elem.Attributes("datatype").InnerText.ToLower
                        ' Numeric types, keyconta included: empty text takes the default through
                        ' DBNumber, or a plain 0. There is no decimal padding and no Null here.
                        Case "double", "decimal", "integer", "keyconta"
                            If sValor = "" Then
                                If elem.Attributes("defaultvalue").InnerText <> "" Then
                                    sValor = Aplicacao.DBNumber(elem.Attributes("defaultvalue").InnerText)
                                Else
                                    sValor = "0"
                                End If
                            Else
                                sValor = Aplicacao.DBNumber(sValor)
                            End If
                        Case "date"
                            If sValor <> "" Then
                                dData = Date.ParseExact(sValor, "dd/MM/yyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd")
                                sValor = "'" & dData & "'"
                                dData = ""
                            Else
                                sValor = "Null"
                            End If
                        ' The value is already text here, so only True or False in any case
                        ' convert. A cell holding 1 fails the conversion and becomes 0.
                        Case "checkbox"
                            Try
                                If Convert.ToBoolean(sValor) Then
                                    sValor = "1"
                                Else
                                    sValor = "0"
                                End If
                            Catch ex As Exception
                                sValor = "0"
                                ex = Nothing
                            End Try
                        Case Else
                            If sValor <> "" Then
                                ' Text passes through Aplicacao.ClearString with the node's
                                ' unformat text before quoting. Empty text takes a quoted
                                ' defaultvalue, or '' when there is no default.
                                sValor = Aplicacao.ClearString(sValor, elem.Attributes("unformat").InnerText)
                                sValor = "'" & sValor.Replace("'", "''") & "'"
                            Else
                                If elem.Attributes("defaultvalue").InnerText <> "" Then
                                    sValor = "'" & elem.Attributes("defaultvalue").InnerText & "'"
                                Else
                                    sValor = "''"
                                End If
                            End If
                    End Select
                End If
                sCampos &= movCol & ","
                sCamposValor &= sValor & ","
                sValor = ""
            Next
        End With
        ' Audit 1 appends the creating user number and the current date. The date text comes from
        ' Aplicacao.FormataDados with the yyyyMMdd pattern.
        If Audit = 1 Then
            sCampos &= "UserCad,Cadastrado,"
            sCamposValor &= AGEDeclares.EPC.UserNr & ",'" & Aplicacao.FormataDados(Now.ToLongDateString, "yyyyMMdd", "date", 0) & "',"
        End If
        sExit = "(" & Left(sCampos, Len(sCampos) - 1) & ") Values (" & Left(sCamposValor, Len(sCamposValor) - 1) & ")"
        sCampos = ""
        sCamposValor = ""
        Return sExit
    End Function
    ''' <summary>
    ''' Re-applies configured widths and visibility. A pending cell edit is committed first, then
    ''' every column is hidden. Each node whose datafield names a column then sets its width, and
    ''' the column shows only when the width is a whole number. A zero width is bumped to 0.01 so it
    ''' counts as fractional and stays hidden. Example: width 80 shows the column; 80.5 or 80.7
    ''' hides it.
    ''' </summary>
    Sub DGChangeColWidth(ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList, Optional ByVal nCurRow As Integer = 0,
                         Optional ByVal ColExit As Integer = 0, Optional ByVal ChangeLastCol As Integer = 0)
        Dim nCount As Integer, nCol As Integer
        Dim sCol As String = ""
        Dim nColFim As Integer = obGrade.Columns.Count - 1
        If obGrade.IsCurrentCellDirty Then obGrade.CommitEdit(DataGridViewDataErrorContexts.Commit)
        For nCount = 0 To nColFim
            obGrade.Columns(nCount).Visible = False
        Next
        nColFim = elemList.Count - 1
        Dim nwidh As Double = 0
        For nCount = 0 To nColFim
            sCol = elemList(nCount).Attributes("datafield").InnerText
            If obGrade.Columns.Item(sCol) IsNot Nothing Then
                nwidh = Convert.ToDouble(CType(elemList(nCount).Attributes("width").InnerText, Decimal))
                If nwidh = 0 Then nwidh += 0.01
                obGrade.Columns.Item(sCol).Width = nwidh
                obGrade.Columns.Item(sCol).Visible = ((nwidh - CInt(nwidh)) = 0)
            End If
        Next
        obGrade.Refresh()
    End Sub

    ''' <summary>
    ''' Rebuilds column order, captions, lock state and width from the node list. All columns are
    ''' hidden and pushed to the last display position. Each node with a matching column then takes
    ''' the next display position in list order. HeaderCell.Tag receives the node's position in the
    ''' list, counting nodes without a column, so DGResetLastCol can find the node again. Returns 0
    ''' for a Nothing list, otherwise 1.
    ''' </summary>
    Function DGxmlChangeColumns(ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList) As Integer
        Dim nCount As Integer, nCol As Integer
        Dim nRet As Integer = 0
        Dim nColFim, nPos As Integer
        Dim nWidth As Double = 0, nFim As Double = 0
        Dim sCol As String = ""
        If elemList Is Nothing Then Return 0
        nColFim = obGrade.Columns.Count - 1
        ' The pending edit is committed, the selection cleared and the edit cancelled, so no cell
        ' edit stays open while columns are hidden and reordered.
        If obGrade.IsCurrentCellDirty Then obGrade.CommitEdit(DataGridViewDataErrorContexts.Commit)
        obGrade.ClearSelection()
        obGrade.CancelEdit()
        For Each col As DataGridViewColumn In obGrade.Columns
            col.Visible = False
            col.DisplayIndex = nColFim
        Next
        sCol = ""
        nPos = 0
        For Each elem As XmlNode In elemList
            sCol = elem.Attributes("datafield").InnerText
            If obGrade.Columns.Item(sCol) IsNot Nothing Then
                obGrade.Columns.Item(sCol).DisplayIndex = nPos
                obGrade.Columns.Item(sCol).HeaderCell.Tag = nCount
                obGrade.Columns.Item(sCol).HeaderText = elem.Attributes("caption").InnerText
                ' A lock value other than 0 makes the column read-only. An empty lock gives Val 0
                ' and leaves the column editable.
                obGrade.Columns.Item(sCol).ReadOnly = (Val(elem.Attributes("lock").InnerText) <> 0)
                nWidth = Convert.ToDouble(CType(elemList(nCount).Attributes("width").InnerText, Decimal))
                If nWidth = 0 Then nWidth += 0.01
                obGrade.Columns.Item(sCol).Width = nWidth
                ' Same width rule as DGChangeColWidth: whole numbers show the column, while
                ' fractions and zero (made 0.01) hide it.
                obGrade.Columns.Item(sCol).Visible = ((nWidth - CInt(nWidth)) = 0)
                nPos += 1
            End If
            nCount += 1
        Next
        obGrade.Refresh()
        nRet = 1
        Return nRet
    End Function

    ''' <summary>
    ''' Sets width, visibility and editability per node. Apagar hides all columns first. The
    ''' comma-separated names in vCols are then forced visible, though the node loop can still hide
    ''' them. A positive notifybw replaces the width, and a column whose final width differs from
    ''' its width attribute becomes read-only. Example: width 100 with notifybw 60 gives a visible
    ''' read-only column 60 wide; with an empty notifybw, an editable column 100 wide.
    ''' </summary>
    Function DGxmlChangeVisible(ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList, Optional ByVal Apagar As Boolean = True, Optional ByVal vCols As String = "") As Integer
        Dim nRet As Integer = 0, nCount As Integer
        Dim nColFim, nPos As Integer
        Dim nWidth As Double = 0
        Dim sCol As String = ""
        If elemList Is Nothing Then Return 0
        If obGrade.IsCurrentCellDirty Then obGrade.CommitEdit(DataGridViewDataErrorContexts.Commit)
        obGrade.ClearSelection()
        If Apagar Then
            For Each col As DataGridViewColumn In obGrade.Columns
                col.Visible = False
            Next
        End If
        If vCols <> "" Then
            Dim arCol() As String = vCols.Split(",")
            Dim nNumCol As Integer = arCol.Count - 1
            For nPos = 0 To nNumCol
                obGrade.Columns(arCol(nPos)).Visible = True
            Next
        End If
        sCol = ""
        For Each elem As XmlNode In elemList
            sCol = elem.Attributes("datafield").InnerText
            Try
                nWidth = Convert.ToDouble(CType(elem.Attributes("width").InnerText, Decimal))
                ' Decimal.TryParse writes into an Integer here. When there is no number, nCount
                ' stays 0 and the width attribute is used.
                nCount = 0 : Decimal.TryParse(elem.Attributes("notifybw").InnerText, nCount)
                If nCount > 0 Then
                    nWidth = nCount
                End If
                If nWidth = 0 Then nWidth += 0.01
                obGrade.Columns.Item(sCol).Width = nWidth
                obGrade.Columns.Item(sCol).Visible = ((nWidth - CInt(nWidth)) = 0)
                obGrade.Columns.Item(sCol).ReadOnly = ((Convert.ToDouble(CType(elem.Attributes("width").InnerText, Decimal)) - nWidth) <> 0)
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
        nRet = 1
        Return nRet
    End Function

    ''' <summary>
    ''' Visibility-only variant. After the optional hide-all and vCols steps, a node's column is
    ''' shown when its width converts to a positive integer, and hidden otherwise. Example: 0.4
    ''' converts to 0 and hides; 0.6 converts to 1 and shows. Missing columns and bad widths are
    ''' ignored.
    ''' </summary>
    Sub DGVisibleListCols(ByVal obGrade As DataGridView, ByVal Nodes As XmlNodeList, Optional ByVal Apagar As Boolean = True, Optional ByVal vCols As String = "")
        Dim sCol As String = ""
        Dim nPos As Integer
        If obGrade.IsCurrentCellDirty Then obGrade.CommitEdit(DataGridViewDataErrorContexts.Commit)
        obGrade.ClearSelection()
        If Apagar Then
            For Each col As DataGridViewColumn In obGrade.Columns
                col.Visible = False
            Next
        End If
        If vCols <> "" Then
            Dim arCol() As String = vCols.Split(",")
            Dim nNumCol As Integer = arCol.Count - 1
            For nPos = 0 To nNumCol
                obGrade.Columns.Item(arCol(nPos)).Visible = True
            Next
        End If
        sCol = ""
        For Each elem As XmlNode In Nodes
            sCol = elem.Attributes("datafield").InnerText
            Try
                Dim nVisible As Integer = Convert.ToInt32(CType(elem.Attributes("width").InnerText, Decimal))
                obGrade.Columns.Item(sCol).Visible = (nVisible > 0)
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Shows exactly the node columns plus the names in aCols, hiding every other column. Every
    ''' name must exist in the collection.
    ''' </summary>
    Sub DGNodesVisible(ByVal obGrade As DataGridViewColumnCollection, ByVal Nodes As XmlNodeList, ByVal aCols As Array)
        Dim i As Integer
        For Each col As DataGridViewColumn In obGrade
            col.Visible = False
        Next

        For Each elem As XmlNode In Nodes
            obGrade.Item(elem.Attributes("datafield").InnerText).Visible = True
        Next
        i = aCols.Length - 1
        For m As Integer = 0 To i
            obGrade.Item(aCols(m)).Visible = True
        Next
    End Sub

    ''' <summary>
    ''' Copies a grid row into same-named controls of Frm. TextBox and Label get the cell's
    ''' formatted text; CheckBox gets Checked from the raw value, which must convert to Boolean.
    ''' Controls(name) searches only Frm's direct children, so fields inside panels or group boxes
    ''' are not reached.
    ''' </summary>
    Sub DGRowToControls(ByVal Frm As Control, ByVal dgRow As Windows.Forms.DataGridViewRow)
        Dim Col As String = ""
        With dgRow
            For Each cel As DataGridViewCell In .Cells
                Col = cel.DataGridView.Columns(cel.ColumnIndex).Name
                If Frm.Controls(Col) IsNot Nothing Then
                    Select Case True
                        Case TypeOf Frm.Controls(Col) Is TextBox
                            Dim txtBox As TextBox = Frm.Controls(Col)
                            txtBox.Text = cel.FormattedValue
                        Case TypeOf Frm.Controls(Col) Is Label
                            Dim lblControl As Label = Frm.Controls(Col)
                            lblControl.Text = cel.FormattedValue
                        Case TypeOf Frm.Controls(Col) Is CheckBox
                            Dim chBox As CheckBox = Frm.Controls(Col)
                            chBox.Checked = cel.Value
                    End Select
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' Same copy, driven by the grid's columns and a row index. Only TextBox and CheckBox are
    ''' handled; labels are left alone.
    ''' </summary>
    Public Sub XDGGradeToControls(ByVal Frm As Control, ByVal obGrade As DataGridView, ByVal nRow As Integer)
        Dim sField As String = ""
        For Each col As DataGridViewColumn In obGrade.Columns
            sField = col.Name
            If Frm.Controls(sField) IsNot Nothing Then
                Select Case True
                    Case TypeOf Frm.Controls(sField) Is TextBox
                        Frm.Controls(sField).Text = obGrade.Rows(nRow).Cells(sField).FormattedValue.ToString
                    Case TypeOf Frm.Controls(sField) Is CheckBox
                        Dim chBox As CheckBox = Frm.Controls(sField)
                        chBox.Checked = obGrade.Rows(nRow).Cells(sField).Value
                End Select
            End If
        Next
    End Sub

    ''' <summary>
    ''' Copies row nRow of obGrade into row nRowCall of obGradeCall by column name. Columns the
    ''' target lacks, and values it refuses, are skipped silently.
    ''' </summary>
    Sub DGGradeToGrade(ByVal obGradeCall As DataGridView, ByVal obGrade As DataGridView, ByVal nRowCall As Integer, ByVal nRow As Integer)
        Dim Col As String = ""
        For Each col1 As DataGridViewColumn In obGrade.Columns
            Col = col1.Name
            Try
                obGradeCall.Rows(nRowCall).Cells(Col).Value = obGrade.Rows(nRow).Cells(Col).Value
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Row-to-row form of DGGradeToGrade: column names come from the source row's grid, and each
    ''' failed assignment is ignored.
    ''' </summary>
    Sub DGRowToDGRow(ByVal obGradeCall As DataGridViewRow, ByVal obGrade As DataGridViewRow)
        Dim Col As String = ""
        For Each col1 As DataGridViewCell In obGrade.Cells
            Col = col1.DataGridView.Columns(col1.ColumnIndex).Name
            Try
                obGradeCall.Cells(Col).Value = obGrade.Cells(Col).Value
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Writes totals into row nRow from the rows below it, one column per node whose colsum
    ''' attribute (notify by default) is positive. Code 1 sums numeric values, 2 counts non-empty
    ''' cells, and any other positive code writes 0. Each result is rounded half away from zero to
    ''' the decimals in the column Tag set by XDGChangeFormatSource; a sum of 2.345 with Tag 2 is
    ''' written as 2.35. Returns 0.
    ''' </summary>
    Function SumRows(ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList, ByVal nRow As Integer, Optional ByVal nCol As Integer = 0,
        Optional ByVal colsum As String = "notify") As Integer
        Dim nDecimal As Integer
        Dim nVal, nCont As Decimal
        For Each elem As Xml.XmlNode In elemList
            Dim nOperat As Integer = Val(elem.Attributes(colsum).Value.ToString)
            If nOperat > 0 Then
                Dim sCol As String = elem.Attributes("datafield").Value.ToString
                If obGrade.Columns.Item(sCol) IsNot Nothing Then
                    nVal = 0 : nCont = 0
                    ' Only rows after nRow are read, so the total row must sit above the data
                    ' rows.
                    For linadd As Integer = nRow + 1 To obGrade.Rows.Count - 1
                        Select Case nOperat
                            Case 1
                                ' Non-numeric text, empty text included, adds nothing to the sum.
                                If IsNumeric(obGrade.Rows(linadd).Cells(sCol).EditedFormattedValue) Then
                                    nVal += CType(obGrade.Rows(linadd).Cells(sCol).EditedFormattedValue, Decimal)
                                Else
                                    nVal += 0
                                End If
                            Case 2
                                If (Not obGrade.Rows(linadd).Cells(sCol).EditedFormattedValue = "") Then
                                    nCont += 1
                                End If
                        End Select
                    Next
                    If nOperat <> 1 Then
                        nVal = nCont
                    End If
                    nDecimal = Val(obGrade.Columns.Item(sCol).Tag)
                    obGrade.Rows(nRow).Cells(sCol).Value = Decimal.Round(nVal, nDecimal, MidpointRounding.AwayFromZero)
                End If
            End If
        Next

        ' Second pass: when nCol is positive and node nCol has code 1, every grid column from
        ' index nCol to the last is summed too. Each column is rounded by its own Tag decimals,
        ' and a result is written only when it is not zero. nCol serves both as the node position
        ' tested and as the first column index summed.
        If nCol > 0 Then
            If Val(elemList(nCol).Attributes(colsum).Value.ToString) = 1 Then
                Dim ncoltot As Integer = obGrade.ColumnCount - 1
                Dim nValTotal As Decimal = 0
                For t As Integer = nCol To ncoltot
                    nValTotal = 0
                    For linadd As Integer = nRow + 1 To obGrade.Rows.Count - 1
                        If Not String.IsNullOrEmpty(CType(obGrade.Rows(linadd).Cells(t).EditedFormattedValue.ToString, String)) Then
                            nValTotal += CType(obGrade.Rows(linadd).Cells(t).EditedFormattedValue, Decimal)
                        End If
                    Next
                    nDecimal = Val(obGrade.Columns.Item(t).Tag)
                    If nValTotal <> 0 Then
                        obGrade.Rows(nRow).Cells(t).Value = Decimal.Round(nValTotal, nDecimal, MidpointRounding.AwayFromZero)
                    End If
                Next
            End If
        End If
        obGrade.Refresh()
        Return 0
    End Function

    ''' <summary>
    ''' Fills total row nRowTotal for every node; colsum codes are not used to pick the columns.
    ''' Each cell is first set to DBNull, then rows nRowDados to nRows inclusive are added up. When
    ''' the node's notify text contains no 1, empty text included, the row count is written instead.
    ''' Example: rows 3 to 7 with notify 2 give 5, whatever the cells hold. Text that does not parse
    ''' as Decimal counts as 0. Returns True.
    ''' </summary>
    Function XSumRows(ByVal obGrade As DataGridView, ByVal Nodes As XmlNodeList, ByVal nRowTotal As Integer, ByVal nRowDados As Integer, ByVal nRows As Integer) As Boolean
        Dim nDecimal As Integer
        Dim nTotalRow As Decimal, nTotal As Decimal
        Dim nQtdeRows As Integer = 0, nCont As Integer = 0

        For Each node As XmlNode In Nodes
            Dim sField As String = node.Attributes("datafield").Value.ToString
            nTotalRow = 0 : nQtdeRows = 0 : nCont = 0
            obGrade.Rows(nRowTotal).Cells(sField).Value = DBNull.Value
            For linadd As Integer = nRowDados To nRows
                Decimal.TryParse(obGrade.Rows(linadd).Cells(sField).EditedFormattedValue, nTotal)
                nTotalRow += nTotal
                nTotal = 0
                nQtdeRows += 1
            Next
            If Not node.Attributes("notify").InnerText.Contains("1") Then
                nTotalRow = nQtdeRows
            End If
            nDecimal = Val(obGrade.Columns.Item(sField).Tag)
            obGrade.Rows(nRowTotal).Cells(sField).Value = Decimal.Round(nTotalRow, nDecimal, MidpointRounding.AwayFromZero)
        Next
        Return True
    End Function

    ''' <summary>
    ''' Computes totals through DataTable.Compute on the table behind the grid, and writes them into
    ''' row nRow. The colsum code picks the operation: 1 sums numeric datatypes only, 2 counts, and
    ''' 3 counts distinct values minus qNulls. Each result is rounded to the column Tag decimals,
    ''' distinct counts to 0. The return value is 0.
    ''' </summary>
    Function SumRowsDG(ByVal dtGrade As DataTable, ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList, ByVal nRow As Integer,
                       Optional ByVal colsum As String = "notify", Optional ByVal qNulls As Integer = 0, Optional ByVal sWhere As String = "") As Integer
        Dim nRet As Integer = 0, nCount As Integer
        Dim nDecimal As Integer
        Dim nVal As Decimal = 0
        Dim sField As String = ""
        ' The view's RowFilter and sWhere are combined, so totals follow the filtered view.
        ' Example: RowFilter X=1 and sWhere Y>0 give X=1 And Y>0; with no RowFilter, sWhere is
        ' used alone.
        sWhere = IIf(dtGrade.DefaultView.RowFilter = "", sWhere, dtGrade.DefaultView.RowFilter & IIf(sWhere = "", "", " And " & sWhere))
        For Each elem As XmlNode In elemList
            sField = elem.Attributes("datafield").Value
            nDecimal = Val(obGrade.Columns(sField).Tag)

            Select Case Val(elem.Attributes(colsum).Value)
                Case 1
                    Select Case elem.Attributes("datatype").InnerText.ToLower
                        Case "double", "decimal", "number", "integer"
                            Decimal.TryParse(dtGrade.Compute("Sum([" & sField & "])", sWhere).ToString, nVal)
                            obGrade.Rows(nRow).Cells(sField).Value = Decimal.Round(nVal, nDecimal, MidpointRounding.AwayFromZero)
                        Case Else
                    End Select
                Case 2
                    ' The Count result is turned into text and parsed back to Decimal, so it can
                    ' be rounded like the sums.
                    nVal = CType(Decimal.Parse(CType(dtGrade.Compute("Count([" & sField & "])", sWhere), String)).ToString, Decimal)
                    obGrade.Rows(nRow).Cells(sField).Value = Decimal.Round(nVal, nDecimal, MidpointRounding.AwayFromZero)
                Case 3
                    ' Without a RowFilter, every row's value is collected and Distinct applied;
                    ' DBNull counts as one value, which qNulls lets the caller subtract. With a
                    ' RowFilter, ToTable(True, field) already returns distinct rows of the
                    ' filtered view, and Distinct over DataRow references leaves that count
                    ' unchanged. sWhere plays no part here.
                    If dtGrade.DefaultView.RowFilter = "" Then
                        Dim lstDtView As IEnumerable(Of Object) = From row In dtGrade Select row.Field(Of Object)(sField)
                        lstDtView = lstDtView.Distinct()
                        obGrade.Rows(nRow).Cells(sField).Value = Decimal.Round(lstDtView.Count - qNulls, 0, MidpointRounding.AwayFromZero)
                    Else
                        Dim myView As DataView = dtGrade.DefaultView
                        Dim lstDtView = myView.ToTable(True, {sField})
                        Dim lstDtFinal As IEnumerable(Of DataRow) = From row In lstDtView
                        lstDtFinal = lstDtFinal.Distinct()
                        obGrade.Rows(nRow).Cells(sField).Value = Decimal.Round(lstDtFinal.Count - qNulls, 0, MidpointRounding.AwayFromZero)
                    End If

            End Select
        Next
        Return nCount
    End Function

    ''' <summary>
    ''' Takes row RowOrigem's contribution off total row RowDestino for every node with a positive
    ''' colsum code. Code 1 subtracts the origin cell's value; any other code subtracts 1, undoing
    ''' one counted row. Example: a total of 10 with an origin of 3 gives 7, and a count of 5
    ''' becomes 4. The destination must hold a number, and the result is not rounded. Returns 0.
    ''' </summary>
    Function SubRow(ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList, ByVal RowOrigem As Integer, ByVal RowDestino As Integer,
        Optional ByVal colsum As String = "notify") As Integer
        Dim nRet As Integer = 0
        Dim nWidth As Double = 0
        Dim sCol As String = ""
        For Each elem As XmlNode In elemList
            If Val(elem.Attributes(colsum).Value.ToString) > 0 Then
                sCol = elem.Attributes("datafield").Value.ToString
                If obGrade.Columns.Item(sCol) IsNot Nothing Then
                    nWidth = 1
                    If Val(elem.Attributes(colsum).Value.ToString) = 1 Then
                        nWidth = obGrade.Rows(RowOrigem).Cells(sCol).EditedFormattedValue
                    End If
                    obGrade.Rows(RowDestino).Cells(sCol).Value -= nWidth
                End If
            End If
        Next
        Return nRet
    End Function
    ''' <summary>
    ''' Opens the pop-up look-up grid obBrowse for column node nCol of obGrade, row nRow. It
    ''' resolves the node's browse SQL, fills the placeholders and runs the query. It then sizes
    ''' columns from the brwleft and brwtop lists and places the pop-up by the anchor cell. Returns
    ''' 1 when done, or when the node has no brwcodigo and nothing is shown. Returns 0 when the SQL
    ''' ends empty, the query fails or it returns no rows.
    ''' </summary>
    Function DGBrwColumn(ByVal obBrowse As DataGridView, ByVal obGrade As DataGridView, ByVal xmlGrade As XmlNodeList, ByVal nCol As Integer, ByVal nRow As Integer, ByVal nColg As Integer,
                         Optional ByVal fixRow As Integer = 0, Optional ByVal nDesvia As Integer = 0, Optional ByVal dr As DataRow = Nothing) As Integer
        Dim nRet As Integer = 0
        Dim rect As Rectangle
        ' The pop-up takes the tab position just before the grid.
        obBrowse.TabIndex = obGrade.TabIndex - 1
        With obGrade
            ' A numeric left attribute anchors the pop-up at column nColg. Text names the anchor
            ' column, and empty text also falls back to nColg.
            Dim sLeft As String = xmlGrade(nCol).Attributes("left").InnerText.ToString
            If IsNumeric(sLeft) Then
                rect = obGrade.GetCellDisplayRectangle(obGrade.Rows(nRow).Cells(nColg).ColumnIndex, nRow, True)
            Else
                rect = obGrade.GetCellDisplayRectangle(obGrade.Rows(nRow).Cells(IIf(sLeft = "", nColg, sLeft)).ColumnIndex, nRow, True)
            End If

            If xmlGrade(nCol).Attributes("brwcodigo").InnerText.ToString <> "" Then
                obBrowse.DataSource = Nothing : obBrowse.Columns.Clear()
                Dim sBrw As String = ""
                ' InStr with text compare ignores case, so any browse text containing select
                ' followed by a space is taken as SQL. This branch fills placeholders from the
                ' grid's current row.
                If InStr(xmlGrade(nCol).Attributes("browse").InnerText.ToLower, "Select ", CompareMethod.Text) > 0 Then
                    sBrw = xmlGrade(nCol).Attributes("browse").InnerText
                    sBrw = DGSQLReplace(obGrade.Rows(.CurrentRow.Index), sBrw)
                    sBrw = AUTIOSQL.SqlTableReplace(dr, sBrw, "")
                    sBrw = AUTIOSQL.XSQLReplace(.Parent, sBrw, xmlGrade(nCol).Attributes("brwcodigo").InnerText)
                Else
                    ' Otherwise browse and brwcodigo are keys into the FormQuery table. The Query
                    ' text up to its first semicolon replaces the browse attribute, and
                    ' Componentes replaces brwcodigo. The node stays changed, so later calls find
                    ' SQL and skip this look-up. Placeholders here come from row nRow. An empty
                    ' result throws on Rows(0); a Nothing result leaves sBrw empty, and 0 is
                    ' returned.
                    Dim nIndex As Integer = 0
                    Dim dtbrw As New DataTable
                    dtbrw = AUTIOSQL.RetDataTable("Select Query, Componentes From FormQuery Where Consulta='" & xmlGrade(nCol).Attributes("browse").InnerText & "' And Numero='" & xmlGrade(nCol).Attributes("brwcodigo").InnerText.ToLower & "'", Nothing, Nothing, 0, False, False)
                    If dtbrw IsNot Nothing Then
                        nIndex = dtbrw.Rows(0)(0).ToString.IndexOf(";")
                        If nIndex > -1 Then
                            xmlGrade(nCol).Attributes("browse").Value = dtbrw.Rows(0)(0).ToString.Substring(0, nIndex)
                        Else
                            xmlGrade(nCol).Attributes("browse").Value = dtbrw.Rows(0)(0)
                        End If
                        xmlGrade(nCol).Attributes("brwcodigo").Value = dtbrw.Rows(0)(1)
                        dtbrw.Clear()
                        sBrw = DGSQLReplace(obGrade.Rows(nRow), xmlGrade(nCol).Attributes("browse").InnerText)
                        sBrw = AUTIOSQL.SqlTableReplace(dr, sBrw, "")
                        sBrw = AUTIOSQL.XSQLReplace(.Parent, sBrw, xmlGrade(nCol).Attributes("brwcodigo").InnerText)
                    End If
                End If
                If sBrw = "" Then Return 0
                sBrw = AUTIOSQL.SQLLike(sBrw)
                ' The query runs on ETL.[Global].SQLConnect; Fill opens a closed connection and
                ' closes it again. Any failure returns 0 without a message.
                Dim cmd As New SqlCommand(sBrw, ETL.[Global].SQLConnect)
                Dim ad As New SqlDataAdapter(cmd)
                Dim ds As New DataSet
                Try
                    ad.Fill(ds)
                Catch ex As Exception
                    ex = Nothing
                    Return 0
                Finally
                    ad.Dispose()
                    cmd.Dispose()
                End Try
                If ds.Tables(0).Rows.Count = 0 Then
                    ds.Clear()
                    ds = Nothing
                    Return 0
                End If
                With obBrowse
                    ' Pending window messages are processed before the rebind. The row template
                    ' then takes the grid's row height.
                    Application.DoEvents()
                    .RowTemplate.Height = 0
                    .RowTemplate.Height = obGrade.RowTemplate.Height
                    .DataSource = ds.Tables(0)
                    Dim nwidth As Integer = 0, i As Integer = 0, nwidcol As Integer = 0, nlastcol As Integer = 0
                    Dim nHeight As Integer = 0
                    ' brwleft holds one width per result column and brwtop one caption, both
                    ' comma-separated and in query column order; fewer entries than columns throws
                    ' on the index. xmlbrowse gives the fixed left position used when fixRow is
                    ' not 0.
                    Dim brwLeft() As String = xmlGrade(nCol).Attributes("brwleft").InnerText.Split(",")
                    Dim brwHead() As String = xmlGrade(nCol).Attributes("brwtop").InnerText.Split(",")

                    Dim nBrwPos As Integer = Val(xmlGrade(nCol).Attributes("xmlbrowse").InnerText)

                    ' A width of 0 hides the column. Each shown column adds its width plus 1 to
                    ' the pop-up width, and the last shown column is remembered so it can give
                    ' room to the scrollbar.
                    For i = 0 To .Columns.Count - 1
                        If Val(brwLeft(i)) = 0 Then
                            .Columns(i).Visible = False
                        Else
                            nlastcol = i
                            nwidth += Val(brwLeft(i)) + 1
                        End If
                        .Columns.Item(i).Width = Val(brwLeft(i))
                        .Columns.Item(i).HeaderText = brwHead(i)

                        ' Alignment copies that of a same-named grid column. Otherwise numbers go
                        ' right, dates centre and everything else left.
                        If obGrade.Columns(.Columns(i).Name) IsNot Nothing Then
                            .Columns(i).HeaderCell.Style.Alignment = obGrade.Columns(.Columns(i).Name).HeaderCell.Style.Alignment
                            .Columns(i).DefaultCellStyle.Alignment = obGrade.Columns(.Columns(i).Name).DefaultCellStyle.Alignment
                        Else
                            Select Case ds.Tables(0).Columns(.Columns(i).Name).DataType
                                Case GetType(System.Decimal), GetType(System.Double), GetType(Integer)
                                    .Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                                Case GetType(System.DateTime), GetType(DateTime)
                                    .Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                                Case Else
                                    .Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                            End Select
                        End If
                    Next
                    ' After the loop, i equals the column count. One extra brwleft entry beyond
                    ' the columns is added to the width as padding; without it, 1 pixel is added.
                    ' Example: 3 columns with brwleft 60,0,120 give 61+121+1 = 183; with
                    ' 60,0,120,20 the width is 182+20 = 202.
                    If (brwLeft.Count - 1) = i Then
                        .Width = nwidth + Val(brwLeft(i))
                        nwidth += Val(brwLeft(i))
                    Else
                        .Width = nwidth + 1
                        nwidth += 1
                    End If
                    ' Under 12 rows, the pop-up is just tall enough for its rows plus the grid's
                    ' header height and 2 pixels: 5 rows of 22 with a 24 header give 136. From 12
                    ' rows on, the height stored in the pop-up's Tag is used.
                    If .Rows.Count < 12 Then
                        .Height = .RowTemplate.Height * .Rows.Count + obGrade.ColumnHeadersHeight + 2
                    Else
                        .Height = Val(.Tag)
                    End If
                    ' Left follows the anchor cell, but is pulled back so the right edge stays
                    ' inside the grid width.
                    .Left = rect.X + obGrade.Left
                    If .Left + nwidth > obGrade.Width Then obBrowse.Left = obGrade.Width - nwidth - 1

                    ' fixRow 0 drops the pop-up below the cell when it fits in the parent, counted
                    ' from the grid top, and otherwise puts it above the cell. fixRow 2 pins it at
                    ' x = xmlbrowse, under the grid's header, with the grid's height. Other values
                    ' pin it at x = xmlbrowse, level with the grid top.
                    Select Case fixRow
                        Case 0
                            If rect.Y + rect.Height + obBrowse.Height < obBrowse.Parent.Height - obGrade.Top Then
                                obBrowse.Top = rect.Y + rect.Height + obGrade.Top + 1
                            Else
                                obBrowse.Top = rect.Y + obGrade.Top - obBrowse.Height - 1
                            End If
                        Case 2
                            obBrowse.Location = New Point(nBrwPos, obGrade.Top + obGrade.ColumnHeadersHeight + 1)
                            obBrowse.Size = New Point(nwidth, obGrade.Height)
                        Case Else
                            obBrowse.Location = New Point(nBrwPos, obGrade.Top)
                    End Select
                    .Enabled = True
                    .Visible = True
                    ' Once the pop-up is shown, the last visible column gives up the vertical
                    ' scrollbar width when the scrollbar is visible. It gives up one more pixel
                    ' when it is column 0. This keeps the columns inside the width computed above.
                    nwidth = DGVScroolVisible(obBrowse)
                    Dim vWidth As Integer = brwLeft(nlastcol)
                    obBrowse.Columns(nlastcol).Width = vWidth - nwidth - IIf(nlastcol = 0, 1, 0)
                    .Focus()
                    .Refresh()
                End With
            End If
            nRet = 1
        End With
        Return nRet
    End Function

    ''' <summary>
    ''' Row-based pop-up look-up: the node's browse SQL is resolved, filled from the row and run.
    ''' The pop-up borrows widths and captions from the same-named columns of the row's grid. Here
    ''' brwleft names the anchor column, not a width list. Returns 0 when browse, brwcodigo or
    ''' brwleft is empty, or when no table comes back; otherwise 1.
    ''' </summary>
    Function XDGBrwColumn(ByVal obBrowse As DataGridView, ByVal obGrade As DataGridViewRow, ByVal Node As XmlNode,
                          Optional ByVal dr As DataRow = Nothing) As Integer
        If Node.Attributes("browse").InnerText = "" Or Node.Attributes("brwcodigo").InnerText.ToString = "" _
            Or Node.Attributes("brwleft").InnerText.ToString = "" Then Return 0
        Dim nIdx As Integer = Node.Attributes("browse").InnerText.ToLower.IndexOf("select ")
        ' Text without select is first passed to Aplicacao.xmlsetconsulta with the attribute names
        ' browse and brwcodigo. The attribute is read again afterwards.
        If nIdx = -1 Then Aplicacao.xmlsetconsulta(Node, "browse", "brwcodigo")
        Dim sBrw As String = Node.Attributes("browse").InnerText
        If sBrw = "" Then Return 0
        sBrw = DGSQLReplace(obGrade, sBrw)
        sBrw = AUTIOSQL.SqlTableReplace(dr, sBrw, "")
        ' Placeholders are filled in this order: grid row values, DataRow values, then
        ' Aplicacao.MeWhereReplace with the form and brwcodigo.
        sBrw = Aplicacao.MeWhereReplace(obGrade.DataGridView.Parent, sBrw, Node.Attributes("brwcodigo").InnerText)
        sBrw = AUTIOSQL.SQLLike(sBrw)
        Dim dt As DataTable = AUTIOSQL.RetDataTable(sBrw, Nothing, Nothing, 0, False, False)
        If dt Is Nothing Then Return 0
        With obBrowse
            .TabIndex = obGrade.DataGridView.TabIndex - 1
            .DataSource = Nothing : .Columns.Clear()
            .RowTemplate.Height = 0
            .RowTemplate.Height = obGrade.DataGridView.RowTemplate.Height
            .DataSource = dt
            Dim nIdxLeft As Integer = 0, nWidth As Integer = 0, nIdxFim As Integer = 0, nIdxVisi As Integer = 0, nLiberaDir = 0
            Dim sCol As String = ""
            ' Per column, a grid column of the same name supplies width and caption, and a width
            ' under 10 counts as hidden. A result column with no grid counterpart makes the lookup
            ' fail. The Catch then gives it its preferred width plus 2 and a caption with
            ' underscores turned to spaces. The Finally block applies width, alignment by data
            ' type and visibility either way.
            For nColTotal As Integer = 0 To .Columns.Count - 1
                sCol = .Columns(nColTotal).Name
                nWidth = 0
                Try
                    nWidth = obGrade.DataGridView.Columns.Item(sCol).Width
                    If nWidth < 10 Then nWidth = 0
                    .Columns(nColTotal).HeaderText = obGrade.DataGridView.Columns.Item(sCol).HeaderText
                Catch ex As Exception
                    nWidth = .Columns(nColTotal).GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True) + 2
                    .Columns(nColTotal).HeaderText = sCol.Replace("_", " ")
                    ex = Nothing
                Finally
                    nIdxLeft += nWidth
                    .Columns(nColTotal).Width = nWidth
                    Select Case dt.Columns(sCol).DataType
                        Case GetType(System.Decimal), GetType(System.Double), GetType(Integer)
                            .Columns(nColTotal).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        Case GetType(System.DateTime), GetType(DateTime)
                            .Columns(nColTotal).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        Case Else
                            .Columns(nColTotal).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    End Select
                    If nWidth > 0 Then
                        nIdxVisi = nColTotal
                    Else
                        .Columns(nColTotal).Visible = False
                    End If
                End Try
            Next
            For nColTotal As Integer = 0 To .Columns.Count - 1
                .Columns(nColTotal).HeaderCell.Style.Alignment = .Columns(nColTotal).DefaultCellStyle.Alignment
            Next
            ' The pop-up width is the sum of all column widths, hidden columns counting 0.
            .Width = nIdxLeft : nIdxLeft = 0
            ' The pop-up's Tag is the maximum height. Taller content uses the Tag height and
            ' leaves nIdxFim non-zero, which later widens the pop-up by the scrollbar width.
            ' Shorter content gets its exact height plus 2, and only 2 extra pixels of width.
            ' Example: 8 rows of 22 plus a 24 header give 200; with Tag 150 the height is 150 and
            ' the scrollbar width is added.
            nIdxFim = Val(.Tag)
            Dim vHeight As Integer = .RowTemplate.Height * .Rows.Count + obGrade.DataGridView.ColumnHeadersHeight
            If vHeight >= nIdxFim Then
                .Height = nIdxFim
            Else
                .Height = vHeight + 2
                nIdxFim = 0
            End If
            Dim vs As VScrollBar = .Controls.OfType(Of VScrollBar)().SingleOrDefault()
            Dim nWidthColV As Integer = vs.Width
            Dim oBrowse As DataGridView = obBrowse
            If nIdxFim = 0 Then
                oBrowse.Width += 2
            Else
                oBrowse.Width += nWidthColV + 2
            End If
            .Columns(nIdxVisi).Width -= 1
            Dim nLeft As Integer = obGrade.DataGridView.Columns(Node.Attributes("brwleft").InnerText).Index
            Dim rect As Rectangle = obGrade.DataGridView.GetCellDisplayRectangle(nLeft, obGrade.Index, True)
            ' The pop-up sits 1 pixel left of the anchor cell, or 2 when the cell starts at the
            ' grid's left edge, and is pulled back inside the parent's width. Vertically, it goes
            ' below the cell when it fits and above it otherwise.
            Dim nMovLeft As Integer = IIf(rect.X < 2, 2, 1)
            .Left = rect.X + obGrade.DataGridView.Left - nMovLeft
            If .Left + .Width > obBrowse.Parent.Width Then
                .Left = obBrowse.Parent.Width - .Width - 1
            End If
            If rect.Y + rect.Height + .Height < .Parent.Height - obGrade.DataGridView.Top Then
                .Top = rect.Y + rect.Height + obGrade.DataGridView.Top + 1
            Else
                .Top = rect.Y + obGrade.DataGridView.Top - .Height - 1
            End If
            .Enabled = True
            .Visible = True
            .BringToFront()
            .Focus()
            .Refresh()
        End With
        Return 1
    End Function
    ''' <summary>
    ''' Fetches related values for column node nCol after an entry in row nRow. When the node's get
    ''' text holds no select, it is looked up in FormQuery, cut at the first ;; and cached on the
    ''' node. The SQL is then filled with table, form and row values and run. Returns False when
    ''' rows were found and copied, and True otherwise: no getcodigo, empty or refused SQL, or an
    ''' empty result.
    ''' </summary>
    Function DGGetColumn(ByVal obGrade As DataGridView, ByVal xmlGrade As XmlNodeList, ByVal nCol As Integer, ByVal nRow As Integer, ByVal vtClear() As String,
                         Optional ByVal drTable As DataRow = Nothing, Optional ByVal nDesvia As Integer = 0) As Boolean
        Dim breturn As Boolean = True
        AGEDeclares.Mula.var = ""
        With obGrade
            If xmlGrade(nCol).Attributes("getcodigo").InnerText.ToString <> "" Then
                Dim sCodGet As String = ""
                If Not (xmlGrade(nCol).Attributes("get").InnerText.ToLower.IndexOf("select ") > -1) Then
                    Dim dtbrw As New DataTable
                    dtbrw = AUTIOSQL.RetDataTable("Select Query,Componentes From FormQuery Where Consulta='" & xmlGrade(nCol).Attributes("get").InnerText & "' And Numero='" & xmlGrade(nCol).Attributes("getcodigo").InnerText.ToLower & "'", Nothing, Nothing, 0, False, False)
                    If dtbrw IsNot Nothing Then
                        Dim nIdx As Integer = dtbrw.Rows(0)(0).ToString.IndexOf(";;")
                        If nIdx > -1 Then
                            xmlGrade(nCol).Attributes("get").Value = dtbrw.Rows(0)(0).ToString.Substring(0, nIdx)
                        Else
                            xmlGrade(nCol).Attributes("get").Value = dtbrw.Rows(0)(0)
                        End If
                        xmlGrade(nCol).Attributes("getcodigo").Value = dtbrw.Rows(0)(1)
                        dtbrw.Clear()
                    End If
                End If
                sCodGet = AUTIOSQL.SqlTableReplace(drTable, xmlGrade(nCol).Attributes("get").InnerText, "")
                sCodGet = Aplicacao.MeWhereReplace(obGrade.Parent, sCodGet, xmlGrade(nCol).Attributes("getcodigo").InnerText)
                sCodGet = DGSQLReplace(obGrade.Rows(nRow), sCodGet)
                If sCodGet = "" Then Return True
                ' A positive AUTIOSQL.sqlSecurity result stops here with True, before the query
                ' runs.
                If AUTIOSQL.sqlSecurity(sCodGet) > 0 Then Return True
                sCodGet = AUTIOSQL.SQLLike(sCodGet)
                Dim dtgets As DataTable = AUTIOSQL.RetDataTable(sCodGet, Nothing, Nothing, 1, True, True)
                If Not dtgets Is Nothing AndAlso dtgets.Rows.Count > 0 Then
                    ' Rows.Add(n) appends n rows at the end of the grid, while the copy below
                    ' starts at nRow and moves down one row per result. The two line up when nRow
                    ' is the last data row. Example: 3 result rows add 2 grid rows and fill nRow,
                    ' nRow+1 and nRow+2. A grid that refuses Rows.Add, such as a data-bound one,
                    ' ends the call with True.
                    If dtgets.Rows.Count > 1 Then
                        Try
                            obGrade.Rows.Add(dtgets.Rows.Count - 1)
                        Catch ex As Exception
                            ex = Nothing
                            Return True
                        End Try
                    End If
                    Dim sCol As String = ""
                    ' Only result columns with a same-named grid column are written, and DBNull
                    ' stays DBNull.
                    For Each row As DataRow In dtgets.Rows
                        For Each col As DataColumn In row.Table.Columns
                            sCol = row.Table.Columns(col.Ordinal).ColumnName
                            If Not IsDBNull(row(col.Ordinal)) Then
                                If (obGrade.Columns.Item(sCol)) IsNot Nothing Then
                                    obGrade.Rows(nRow).Cells(sCol).Value = row(col.Ordinal)
                                End If
                            Else
                                If (obGrade.Columns.Item(sCol)) IsNot Nothing Then
                                    obGrade.Rows(nRow).Cells(sCol).Value = DBNull.Value
                                End If
                            End If
                        Next
                        nRow += 1
                    Next
                    breturn = False
                    dtgets.Clear() : dtgets = Nothing
                Else
                    ' With no result, the vtClear columns that exist in the grid are set to DBNull
                    ' in row nRow, so values from an earlier match do not stay behind.
                    If vtClear.Length > 0 Then
                        Dim nValid As Integer = vtClear.Length - 1
                        For i As Integer = 0 To nValid
                            If Not (obGrade.Columns.Item(vtClear(i))) Is Nothing Then
                                obGrade.Rows(nRow).Cells(vtClear(i)).Value = DBNull.Value
                            End If
                        Next
                    End If
                    breturn = True
                End If
            End If
            Return breturn
        End With
    End Function

    ''' <summary>
    ''' Row-based fetch. When the get text holds no select, it is resolved through
    ''' Aplicacao.xmlsetconsulta. The SQL is filled from the DataRow, the row and the form, and
    ''' same-named result columns are copied into the row. Every result row writes into the same
    ''' grid row, so with several rows the last one's values remain. Returns True only when rows
    ''' came back; empty or refused SQL returns False without touching the row.
    ''' </summary>
    Function XDGGetColumn(ByVal obGrade As DataGridViewRow, ByVal Node As XmlNode, Optional ByVal drTable As DataRow = Nothing,
                          Optional ByVal nClear As Integer = 1) As Boolean
        Dim breturn As Boolean = False
        Dim sCodGet As String = ""
        If Not (Node.Attributes("get").InnerText.ToLower.IndexOf("select ") > -1) Then Aplicacao.xmlsetconsulta(Node, "get", "getcodigo")
        sCodGet = AUTIOSQL.SqlTableReplace(drTable, Node.Attributes("get").InnerText, "")
        sCodGet = DGSQLReplace(obGrade, sCodGet)
        sCodGet = Aplicacao.MeWhereReplace(obGrade.DataGridView.Parent, sCodGet, Node.Attributes("getcodigo").InnerText)
        If sCodGet = "" Or AUTIOSQL.sqlSecurity(sCodGet) > 0 Then Return breturn
        Dim dtgets As DataTable = AUTIOSQL.RetDataTable(sCodGet, Nothing, Nothing, 1, False, False)
        If dtgets.Rows.Count > 0 Then
            Dim sCol As String = ""
            For Each row As DataRow In dtgets.Rows
                For Each col As DataColumn In row.Table.Columns
                    sCol = row.Table.Columns(col.Ordinal).ColumnName
                    If obGrade.DataGridView.Columns.Contains(sCol) Then
                        If Not IsDBNull(row(col.Ordinal)) Then
                            obGrade.Cells(sCol).Value = row(col.Ordinal)
                        Else
                            obGrade.Cells(sCol).Value = DBNull.Value
                        End If
                    End If
                Next
            Next
            breturn = True
        Else
            ' With nClear 1, an empty result sets to DBNull every row cell whose column appears in
            ' the query's result schema. Any other nClear leaves the row as it was.
            If nClear = 1 Then
                For Each col As DataColumn In dtgets.Columns
                    Dim sCol As String = col.ColumnName
                    If obGrade.DataGridView.Columns.Contains(sCol) Then
                        obGrade.Cells(sCol).Value = DBNull.Value
                    End If
                Next
                breturn = False
            Else
                breturn = False
            End If
        End If
        Return breturn
    End Function

    ''' <summary>
    ''' Returns False at the first cell whose formatted value is empty, unless that cell's column
    ''' name appears in ColsEmpty, compared ignoring case. Example: ColsEmpty {"Obs"} lets an empty
    ''' Obs column pass, while any other empty cell fails the row.
    ''' </summary>
    Function DGRowComplete(ByVal dgrow As DataGridViewRow, Optional ByVal ColsEmpty As Array = Nothing) As Boolean
        Dim ret As Boolean = True
        Dim nCont As Integer = 0
        Dim nChk As Integer = 0
        For Each dgCol As DataGridViewCell In dgrow.Cells
            If String.IsNullOrEmpty(dgCol.FormattedValue) Then
                If Not ColsEmpty Is Nothing Then
                    For nCont = 0 To ColsEmpty.Length - 1
                        If dgrow.DataGridView.Columns(dgCol.ColumnIndex).Name.ToLower = ColsEmpty(nCont).ToString.ToLower Then
                            nChk = 1
                        End If
                    Next
                    If nChk = 0 Then
                        ret = False
                        Exit For
                    Else
                        nChk = 0
                    End If
                Else
                    ret = False
                    Exit For
                End If
            End If
        Next
        Return ret
    End Function

    ''' <summary>
    ''' True when every cell from index nIni onward has empty edited text. The loop stops at the
    ''' first non-empty cell.
    ''' </summary>
    Function DGRowClean(ByVal obRow As DataGridViewRow, ByVal nIni As Integer) As Boolean
        Dim Ret As Boolean = True
        For nCont As Integer = nIni To obRow.Cells.Count - 1
            If Not String.IsNullOrEmpty(obRow.Cells(nCont).EditedFormattedValue) Then
                Ret = False
                Exit For
            End If
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Puts an empty string in cells nIni to nFim. nFim 0 means the last cell, so a call cannot
    ''' stop at cell 0. The result is always True.
    ''' </summary>
    Function DGRowClear(ByVal obRow As DataGridViewRow, ByVal nIni As Integer, Optional nFim As Integer = 0) As Boolean
        Dim Ret As Boolean = True
        If nFim = 0 Then nFim = obRow.Cells.Count - 1
        For nCont As Integer = nIni To nFim
            obRow.Cells(nCont).Value = ""
        Next
        Return Ret
    End Function
    ''' <summary>
    ''' Loads XML\&lt;name&gt;.xml under the application's start folder and returns its elements
    ''' with tag sElem (row by default), in document order. On any load error, a message box shows
    ''' the reason and Nothing comes back. The returned list stays tied to its document, which it
    ''' keeps alive after the local reference is cleared.
    ''' </summary>
    Function OpenCursorGrade(ByVal xmlNome As String, Optional ByVal sElem As String = "row") As Xml.XmlNodeList

        Dim doc As New XmlDocument
        OpenCursorGrade = Nothing
        Dim xmlDir As String = Application.StartupPath & "\XML\" & xmlNome & ".xml"
        Try
            doc.Load(xmlDir)
            OpenCursorGrade = doc.GetElementsByTagName(sElem)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "XML Configuração", MessageBoxButtons.OK, MessageBoxIcon.None)
            ex = Nothing
        Finally
            doc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same file rule, returning the whole XmlDocument, or Nothing after a message box.
    ''' </summary>
    Function OpenXMLDoc(ByVal xmlNome As String) As Xml.XmlDocument

        Dim doc As New XmlDocument
        OpenXMLDoc = Nothing
        Dim xmlDir As String = Application.StartupPath & "\XML\" & xmlNome & ".xml"
        Try
            doc.Load(xmlDir)
            OpenXMLDoc = doc
        Catch ex As Exception
            MessageBox.Show(ex.Message, "XML Configuração", MessageBoxButtons.OK, MessageBoxIcon.None)
            ex = Nothing
        Finally
            doc = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same file rule, returning only the root element, or Nothing after a message box.
    ''' </summary>
    Function OpenXMLElement(ByVal xmlNome As String) As Xml.XmlElement

        Dim doc As New XmlDocument
        OpenXMLElement = Nothing
        Dim xmlDir As String = Application.StartupPath & "\XML\" & xmlNome & ".xml"
        Try
            doc.Load(xmlDir)
            OpenXMLElement = doc.DocumentElement
        Catch ex As Exception
            MessageBox.Show(ex.Message, "XML Configuração", MessageBoxButtons.OK, MessageBoxIcon.None)
            ex = Nothing
        Finally
            doc = Nothing
        End Try
    End Function

    ''' <summary>
    ''' LINQ to XML variant. After a load error and its message box, the function ends without a
    ''' Return and so yields Nothing.
    ''' </summary>
    Function OpenXElement(ByVal xmlNome As String) As XElement
        Dim obXml As XElement
        Dim xmlDir As String = Application.StartupPath & "\XML\" & xmlNome & ".xml"

        Try
            obXml = XElement.Load(xmlDir)
            Return obXml
        Catch ex As Exception
            MessageBox.Show(ex.Message, "XML Configuração", MessageBoxButtons.OK, MessageBoxIcon.None)
            ex = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Executes a non-query statement on ETL.[Global].SQLConnect and returns the affected row
    ''' count. It returns 0 when the connection check fails or execution throws.
    ''' AGEDeclares.Mula.var is emptied at the start; on failure it receives the error text, which
    ''' also goes to AGESaveLog with the statement. A message there separates a failed run from one
    ''' that touched no rows.
    ''' </summary>
    Function moInsertSql(ByVal Sql As String, Optional ByVal Transaction As SqlTransaction = Nothing, Optional ByVal Pars As List(Of SqlParameter) = Nothing) As Integer
        Dim Cmd As SqlCommand
        moInsertSql = 0
        AGEDeclares.Mula.var = ""
        If AUTIOSQL.CheckBDConect = False Then Return moInsertSql
        ' The :StringAudit: token, matched in any case, becomes AUTIOSQL.StringAudit(0) when the
        ' statement starts with insert after leading spaces. Any other statement gets
        ' StringAudit(1).
        If InStr(1, LCase(Sql), ":stringaudit:", vbTextCompare) > 0 Then
            If Left(LTrim(LCase(Sql)), 7) = "insert " Then
                Sql = Replace(Sql, ":StringAudit:", AUTIOSQL.StringAudit(0), , , vbTextCompare)
            Else
                Sql = Replace(Sql, ":StringAudit:", AUTIOSQL.StringAudit(1), , , vbTextCompare)
            End If
        End If
        Cmd = ETL.[Global].SQLConnect.CreateCommand
        Cmd.CommandText = Sql
        If Transaction IsNot Nothing Then Cmd.Transaction = Transaction
        ' Parameters are attached only when a list is given, since the new command starts with
        ' none.
        If Not Pars Is Nothing And Cmd.Parameters.Count = 0 Then Cmd.Parameters.AddRange(Pars.ToArray)
        Try
            moInsertSql = Cmd.ExecuteNonQuery
        Catch ex As Exception
            moInsertSql = 0
            AGEDeclares.Mula.var = ex.Message.ToString
            AGESaveLog("moInsertSql", AGEDeclares.Mula.var, Sql)
            ex = Nothing
        Finally
            ' Clearing releases the parameters from this command. An SqlParameter can belong to
            ' only one parameter collection, and the caller's list may be used again.
            Cmd.Parameters.Clear()
            Cmd.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Appends one error entry to AGELog.xml in the start folder. The file's first row element is a
    ''' blank template. Its attributes are filled, a deep copy is appended to the root, and the
    ''' template is blanked again before saving. The file thus keeps one empty row followed by the
    ''' entries in call order.
    ''' </summary>
    Sub AGESaveLog(ByVal SLocal As String, ByVal Message As String, Optional ByVal Sql As String = "")
        Dim strXml As String, xmlDoc As XmlDocument
        Try
            strXml = Application.StartupPath & "\AGELog.xml"
            xmlDoc = New XmlDocument()
            xmlDoc.Load(strXml)
            Dim rowList As XmlNodeList = xmlDoc.GetElementsByTagName("row")
            ' Update the attributes of the first row element.
            Dim rowElem As XmlNode
            rowElem = rowList(0)
            rowElem.Attributes("usuario").Value = AGEDeclares.EPC.User
            rowElem.Attributes("form").Value = SLocal
            rowElem.Attributes("erro").Value = Message
            rowElem.Attributes("extensao").Value = Sql
            rowElem.Attributes("data").Value = Now.ToShortDateString
            rowElem.Attributes("hora").Value = Now.ToShortTimeString
            ' Import the element to be added.
            Dim nodeElem As XmlNode = xmlDoc.ImportNode(rowElem, True)
            xmlDoc.DocumentElement.AppendChild(nodeElem)
            ' Values are cleared by position, so every attribute of the template is emptied, not
            ' only the six filled above.
            Dim nCount As Integer = rowList(0).Attributes.Count - 1
            For nLimpa = 0 To nCount
                rowList(0).Attributes(nLimpa).Value = ""
            Next
            xmlDoc.Save(Application.StartupPath & "\AGELog.xml")
        Catch ex As Exception
            ' When the file is missing or cannot be read or written, a new document with a blank
            ' template is built, and the entry is added the same way and saved over the file.
            ' Earlier entries in an unreadable file are lost. Failures of this second attempt are
            ' ignored, so logging raises nothing to the caller.
            ex = Nothing
            Try
                Dim strXmlChk As String
                strXmlChk = "<xml>" & ControlChars.Cr & "<row usuario=""" & """ form=""" & """ erro=""" & """ extensao=""" & """ data=""" & """ hora=""" & """/>" & ControlChars.Cr & "</xml>"
                Dim xmlDocChk As XmlDocument = New XmlDocument()
                xmlDocChk.LoadXml(strXmlChk)
                Dim rowList As XmlNodeList = xmlDocChk.GetElementsByTagName("row")
                ' Update the attributes of the first row element.
                Dim rowElem As XmlNode
                rowElem = rowList(0)
                rowElem.Attributes("usuario").Value = AGEDeclares.EPC.User
                rowElem.Attributes("form").Value = SLocal
                rowElem.Attributes("erro").Value = Message
                rowElem.Attributes("extensao").Value = Sql
                rowElem.Attributes("data").Value = Now.ToShortDateString
                rowElem.Attributes("hora").Value = Now.ToShortTimeString
                ' Import the element to be added.
                Dim nodeElem As XmlNode = xmlDocChk.ImportNode(rowElem, True)
                xmlDocChk.DocumentElement.AppendChild(nodeElem)
                Dim nCount As Integer = rowList(0).Attributes.Count - 1
                For nLimpa = 0 To nCount
                    rowList(0).Attributes(nLimpa).Value = ""
                Next
                xmlDocChk.Save(Application.StartupPath & "\AGELog.xml")
            Catch e As Exception
                e = Nothing
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Same template-row pattern as AGESaveLog, recording a search text and its fields in
    ''' AGEPesquisa.xml.
    ''' </summary>
    Sub AGESavePesquisas(ByVal SLocal As String, ByVal Pesquisa As String, ByVal Campos As String)
        Dim strXml As String, xmlDoc As XmlDocument
        Try
            strXml = Application.StartupPath & "\AGEPesquisa.xml"
            xmlDoc = New XmlDocument()
            xmlDoc.Load(strXml)
            Dim rowList As XmlNodeList = xmlDoc.GetElementsByTagName("row")
            ' Update the attributes of the first row element.
            Dim rowElem As XmlNode
            rowElem = rowList(0)
            rowElem.Attributes("usuario").Value = AGEDeclares.EPC.User
            rowElem.Attributes("form").Value = SLocal
            rowElem.Attributes("pesquisa").Value = Pesquisa
            rowElem.Attributes("campos").Value = Campos
            rowElem.Attributes("data").Value = Now.ToShortDateString
            rowElem.Attributes("hora").Value = Now.ToShortTimeString
            ' Import the element to be added.
            Dim nodeElem As XmlNode = xmlDoc.ImportNode(rowElem, True)
            xmlDoc.DocumentElement.AppendChild(nodeElem)
            Dim nCount As Integer = rowList(0).Attributes.Count - 1
            For nLimpa = 0 To nCount
                rowList(0).Attributes(nLimpa).Value = ""
            Next
            xmlDoc.Save(Application.StartupPath & "\AGEPesquisa.xml")
        Catch ex As Exception
            ex = Nothing
            Try
                Dim strXmlChk As String
                strXmlChk = "<xml>" & ControlChars.Cr & "<row usuario=""" & """ form=""" & """ pesquisa=""" & """ campos=""" & """ data=""" & """ hora=""" & """/>" & ControlChars.Cr & "</xml>"
                Dim xmlDocChk As XmlDocument = New XmlDocument()
                xmlDocChk.LoadXml(strXmlChk)
                Dim rowList As XmlNodeList = xmlDocChk.GetElementsByTagName("row")
                ' Update the attributes of the first row element.
                Dim rowElem As XmlNode
                rowElem = rowList(0)
                rowElem.Attributes("usuario").Value = AGEDeclares.EPC.User
                rowElem.Attributes("form").Value = SLocal
                rowElem.Attributes("pesquisa").Value = Pesquisa
                rowElem.Attributes("campos").Value = Campos
                rowElem.Attributes("data").Value = Now.ToShortDateString
                rowElem.Attributes("hora").Value = Now.ToShortTimeString
                ' Import the element to be added.
                Dim nodeElem As XmlNode = xmlDocChk.ImportNode(rowElem, True)
                xmlDocChk.DocumentElement.AppendChild(nodeElem)
                Dim nCount As Integer = rowList(0).Attributes.Count - 1
                For nLimpa = 0 To nCount
                    rowList(0).Attributes(nLimpa).Value = ""
                Next
                xmlDocChk.Save(Application.StartupPath & "\AGEPesquisa.xml")
            Catch e As Exception
                e = Nothing
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Builds INSERT column and value lists from form controls. Nodes whose sTag attribute (insert
    ''' by default) equals sTable or sTable.key are read in list order. Each is read from the
    ''' control named by its datafield among the form's direct children. Returns a two-element
    ''' array, columns first, without trailing commas.
    ''' </summary>
    Function moSqlInsert(ByVal Frms As Form, ByVal elemList As XmlNodeList, ByVal sTable As String, ByVal Ini As Integer, ByVal Fim As Integer,
                        Optional ByVal sTag As String = "insert", Optional ByVal Audit As Integer = 0) As String()
        Dim sCol As String = "", sValor As String
        Dim sSqlStr As New StringBuilder("", 250)
        Dim sSqlCmp As New StringBuilder("", 250)
        Dim dRet(-1) As String
        Dim dData As Date, nCont As Integer, nDecimal As Integer, szTemp As Integer = 0
        Dim attCol As XmlAttribute
        Dim movCol As String = ""
        Dim elems = From T As XmlNode In elemList
                    Where T.Attributes(sTag).InnerText.ToLower = sTable.ToLower Or T.Attributes(sTag).InnerText.ToLower = sTable.ToLower & ".key"
                    Select T

        For Each elem As Xml.XmlNode In elems
            movCol = ""
            sCol = elem.Attributes("datafield").Value.ToString
            attCol = elem.Attributes.GetNamedItem("aliasins")
            If attCol IsNot Nothing Then movCol = attCol.Value.ToString
            movCol = IIf(movCol = "", sCol, movCol)

            ' Text is read before the type switch, so every selected node needs a same-named
            ' control, even a type that ignores the text.
            sValor = Frms.Controls(sCol).Text
            Select Case elem.Attributes("datatype").Value.ToString.ToLower
                Case "checkbox"
                    sSqlCmp.Append(movCol & ",")
                    ' A checked box converts to -1 in Visual Basic, so Math.Abs makes it 1;
                    ' unchecked stays 0.
                    sSqlStr.Append(CType(Math.Abs(CType(CType(Frms.Controls(sCol), CheckBox).Checked, Integer)), String) & ",")
                Case "listbox"
                    sSqlCmp.Append(movCol & ",")
                    ' A list box stores its SelectedIndex, which is -1 when nothing is selected.
                    sSqlStr.Append(CType(CType(Frms.Controls(sCol), ListBox).SelectedIndex, String) & ",")
                ' box nodes add neither a column nor a value.
                Case "box"
                Case Else
                    sSqlCmp.Append(movCol & ",")
                    sSqlStr.Append(moSetControl(elem, sValor, "''") & ",")
            End Select
            sValor = ""
        Next
        elems.ToList.Clear() : elems = Nothing
        If Audit = 1 Then
            sSqlCmp.Append("UserCad,Cadastrado" & ",")
            ' Audit 1 adds the creating user number and today's date as a quoted yyyyMMdd literal.
            sSqlStr.Append(AGEDeclares.EPC.UserNr & ",'" & Now.ToString("yyyyMMdd") & "',")
        End If
        dRet = {sSqlCmp.ToString.Substring(0, sSqlCmp.Length - 1), sSqlStr.ToString.Substring(0, sSqlStr.Length - 1)}
        Return dRet
    End Function
    ''' <summary>
    ''' Builds the two parts of an UPDATE from form controls. Element 0 is the SET list, from nodes
    ''' whose sTag attribute equals sTable exactly. Element 1 is the WHERE condition, from nodes
    ''' tagged sTable.key and joined by And. Only TextBox, CheckBox and ListBox controls contribute,
    ''' formatted as in moSqlInsert. Example: nodes a and b with key id give a='x',b=1 and id=5.
    ''' </summary>
    Function moSqlUpdate(ByVal Frms As Form, ByVal elemList As XmlNodeList, ByVal sTable As String,
                         ByVal Ini As Integer, ByVal Fim As Integer, Optional ByVal sTag As String = "insert", Optional ByVal Audit As Integer = 0) As String()
        Dim sCol As String = "", sValor As String
        Dim sSqlStr As New StringBuilder("", 250)
        Dim sSqlCmp As New StringBuilder("", 250)
        Dim dRet(-1) As String
        Dim dData As Date, nCont As Integer, nDecimal As Integer, szTemp As Integer = 0 : nCont = Ini
        Dim AuxCmp As String = ""
        Dim AuxVal As String = ""
        Dim attCol As XmlAttribute
        Dim elems = From T As XmlNode In elemList
                    Where T.Attributes(sTag).InnerText.ToLower = sTable.ToLower
                    Select T

        For Each elem As Xml.XmlNode In elems
            AuxCmp = "" : AuxVal = ""
            sCol = elem.Attributes("datafield").Value.ToString
            attCol = elem.Attributes.GetNamedItem("aliasins")
            If attCol IsNot Nothing Then AuxCmp = attCol.Value.ToString
            AuxCmp = IIf(AuxCmp = "", sCol, AuxCmp)
            AuxVal = Frms.Controls(sCol).Text
            Select Case True
                Case TypeOf Frms.Controls(sCol) Is TextBox
                    sSqlStr.Append(AuxCmp & "=" & moSetControl(elem, AuxVal, "''") & ",")
                Case TypeOf Frms.Controls(sCol) Is CheckBox
                    sSqlStr.Append(AuxCmp & "=" & CType(Math.Abs(CType(CType(Frms.Controls(sCol), CheckBox).Checked, Integer)), String) & ",")
                Case TypeOf Frms.Controls(sCol) Is ListBox
                    sSqlStr.Append(AuxCmp & "=" & CType(CType(Frms.Controls(sCol), ListBox).SelectedIndex, String) & ",")
            End Select
        Next
        If Audit = 1 Then
            sSqlStr.Append("Atualizado=" & "'" & Now.ToString("yyyyMMdd") & "'" & ",")
            sSqlStr.Append("UserAlt=" & AGEDeclares.EPC.UserNr & ",")
        End If
        elems.ToList.Clear() : elems = Nothing
        elems = From T As XmlNode In elemList
                Where T.Attributes(sTag).InnerText.ToLower = sTable.ToLower & ".key"
                Select T

        For Each elem As Xml.XmlNode In elems
            AuxCmp = "" : AuxVal = ""
            sCol = elem.Attributes("datafield").Value.ToString
            attCol = elem.Attributes.GetNamedItem("aliasins")
            If attCol IsNot Nothing Then AuxCmp = attCol.Value.ToString
            AuxCmp = IIf(AuxCmp = "", sCol, AuxCmp)
            AuxVal = Frms.Controls(sCol).Text
            Select Case True
                Case TypeOf Frms.Controls(sCol) Is TextBox
                    sSqlCmp.Append(AuxCmp & "=" & moSetControl(elem, AuxVal, "''") & " And ")
                Case TypeOf Frms.Controls(sCol) Is CheckBox
                    sSqlCmp.Append(AuxCmp & "=" & CType(Math.Abs(CType(CType(Frms.Controls(sCol), CheckBox).Checked, Integer)), String) & " And ")
                Case TypeOf Frms.Controls(sCol) Is ListBox
                    sSqlCmp.Append(AuxCmp & "=" & CType(CType(Frms.Controls(sCol), ListBox).SelectedIndex, String) & " And ")
            End Select
        Next
        ' A key whose value came out as the text Is Null, for example from a defaultvalue of that
        ' text, becomes col Is Null rather than col=Is Null.
        sSqlCmp = sSqlCmp.Replace("=Is Null", " Is Null")
        elems.ToList.Clear() : elems = Nothing
        ' The trailing " And " is five characters long, and with no key nodes the condition stays
        ' empty. The SET part needs at least one entry, or Substring gets -1 and throws.
        If sSqlCmp.Length > 0 Then
            dRet = {sSqlStr.ToString.Substring(0, sSqlStr.Length - 1), sSqlCmp.ToString.Substring(0, sSqlCmp.Length - 5)}
        Else
            dRet = {sSqlStr.ToString.Substring(0, sSqlStr.Length - 1), sSqlCmp.ToString}
        End If
        Return dRet
    End Function

    ''' <summary>
    ''' Returns only a condition string, such as a=1 And b='x'. It is built from the nodes whose
    ''' sTag attribute equals sTable exactly, with no .key suffix, and whose controls are TextBox,
    ''' CheckBox or ListBox. At least one such control is needed, since five characters are cut off
    ''' the end.
    ''' </summary>
    Function moSqlUpdateKey(ByVal Frms As Form, ByVal elemList As XmlNodeList, ByVal sTable As String, Optional ByVal sTag As String = "insert") As String
        Dim sCol As String = "", sValor As String
        Dim sSqlStr As New StringBuilder("", 250)
        Dim sSqlCmp As New StringBuilder("", 250)
        Dim dRet(-1) As String
        Dim dData As Date, nCont As Integer, nDecimal As Integer, szTemp As Integer = 0
        Dim AuxCmp As String = ""
        Dim AuxVal As String = ""
        Dim attCol As XmlAttribute
        Dim elems = From T As XmlNode In elemList
                    Where T.Attributes(sTag).InnerText.ToLower = sTable.ToLower
                    Select T
        Dim sRet As String = ""
        For Each elem As Xml.XmlNode In elems
            AuxCmp = "" : AuxVal = ""
            sCol = elem.Attributes("datafield").Value.ToString
            attCol = elem.Attributes.GetNamedItem("aliasins")
            If attCol IsNot Nothing Then AuxCmp = attCol.Value.ToString
            AuxCmp = IIf(AuxCmp = "", sCol, AuxCmp)
            AuxVal = Frms.Controls(sCol).Text
            Select Case True
                Case TypeOf Frms.Controls(sCol) Is TextBox
                    sSqlCmp.Append(AuxCmp & "=" & moSetControl(elem, AuxVal, "''") & " And ")
                Case TypeOf Frms.Controls(sCol) Is CheckBox
                    sSqlCmp.Append(AuxCmp & "=" & CType(Math.Abs(CType(CType(Frms.Controls(sCol), CheckBox).Checked, Integer)), String) & " And ")
                Case TypeOf Frms.Controls(sCol) Is ListBox
                    sSqlCmp.Append(AuxCmp & "=" & CType(CType(Frms.Controls(sCol), ListBox).SelectedIndex, String) & " And ")
            End Select
        Next
        elems.ToList.Clear() : elems = Nothing
        sRet = sSqlCmp.ToString.Substring(0, sSqlCmp.Length - 5)
        Return sRet
    End Function
    ''' <summary>
    ''' Builds INSERT column and value lists from a schema table instead of XML nodes; each schema
    ''' row must supply Column_name, Data_Type and Is_NullAble. A column with a same-named control
    ''' on the form takes its value from that control. A column without one is included only when
    ''' Is_NullAble is no, with a default for its type. Returns columns first, then values.
    ''' </summary>
    Public Function SHSqlInsert(ByVal Frms As Form, ByVal dtschema As DataTable) As String()
        Dim dRet(-1) As String
        Dim sSqlStr As New StringBuilder("", 250)
        Dim sSqlCmp As New StringBuilder("", 250)
        Dim sValor As String = ""
        Dim sCol As String = ""
        For Each row As DataRow In dtschema.Rows
            sCol = row("Column_name").ToString
            If Frms.Controls(sCol) IsNot Nothing Then
                ' The switch compares exact types, so controls derived from TextBox, CheckBox or
                ' ListBox match none of these cases.
                Select Case Frms.Controls(sCol).GetType
                    Case GetType(TextBox)
                        sValor = Frms.Controls(sCol).Text
                        ' nvarchar text is quoted with quotes doubled, and decimal, float and int
                        ' go through DBNumber. Date text is converted with the current culture and
                        ' written as quoted yyyyMMdd, or Null when empty. Other data types keep
                        ' the control text unquoted.
                        Select Case row("Data_Type").ToString.ToLower
                            Case "nvarchar"
                                sValor = "'" & Replace(sValor, "'", "''") & "'"
                            Case "decimal", "float"
                                sValor = Aplicacao.DBNumber(sValor)
                            Case "int"
                                sValor = Aplicacao.DBNumber(sValor)
                            Case "date"
                                If sValor <> "" Then
                                    sValor = "'" & CType(sValor, Date).ToString("yyyyMMdd") & "'"
                                Else
                                    sValor = "Null"
                                End If
                        End Select
                    Case GetType(CheckBox)
                        sValor = CType(Math.Abs(CType(CType(Frms.Controls(sCol), CheckBox).Checked, Integer)), String)
                    Case GetType(ListBox)
                        sValor = CType(CType(Frms.Controls(sCol), ListBox).SelectedIndex, String)
                End Select
                sSqlStr.Append(sValor & ",")
                sSqlCmp.Append(sCol & ",")
            Else
                ' Missing non-nullable columns get 0, 0.0, '' or today's date according to type.
                ' Nullable ones are left out of the statement, so the database applies its own
                ' default or Null.
                If row("Is_NullAble").ToString.ToLower = "no" Then
                    Select Case row("Data_Type").ToString.ToLower
                        Case "int"
                            sValor = "0"
                        Case "decimal", "float"
                            sValor = "0.0"
                        Case "nvarchar"
                            sValor = "''"
                        Case "date"
                            sValor = "'" & Now.ToString("yyyyMMdd") & "'"
                    End Select
                    sSqlStr.Append(sValor & ",")
                    sSqlCmp.Append(sCol & ",")
                End If
            End If
        Next
        dRet = {sSqlCmp.ToString.Substring(0, sSqlCmp.Length - 1), sSqlStr.ToString.Substring(0, sSqlStr.Length - 1)}
        Return dRet
    End Function

    ''' <summary>
    ''' Turns a control's text into an SQL literal by the node's datatype. String text is trimmed,
    ''' passed through Aplicacao.ClearString with the unformat text and quoted with quotes doubled.
    ''' Numbers pass through ClearString and get dots for commas. Dates and datetimes are parsed
    ''' day-first without separators and written year-first. Empty numbers and dates give the
    ''' defaultvalue or Null, and empty strings ''.
    ''' </summary>
    Function moSetControl(ByVal rowNode As XmlNode, ByVal sValue As String, Optional ByVal sNull As String = "Null") As String
        Dim sRet As String = ""
        Dim sDefault As String = rowNode.Attributes("defaultvalue").Value.ToString
        Select Case rowNode.Attributes("datatype").Value.ToString.ToLower
            Case "string"
                ' Text that is already '' passes through unchanged instead of being quoted again.
                If sValue = "''" Then
                    sRet = "''"
                Else
                    If sValue <> "" Then
                        sValue = sValue.TrimStart(" ").TrimEnd(" ")
                        sRet = "'" & Replace(Aplicacao.ClearString(sValue, rowNode.Attributes("unformat").Value.ToString), "'", "''") & "'"
                    Else
                        sRet = "''"
                    End If
                End If
            Case "double", "decimal", "long", "float", "integer"
                If sValue <> "" Then
                    ' Every comma becomes a dot after ClearString: if ClearString leaves 1234,56,
                    ' the literal is 1234.56.
                    sRet = Replace(Aplicacao.ClearString(sValue, rowNode.Attributes("unformat").Value.ToString), ",", ".")
                Else
                    sRet = IIf(sDefault = "", "Null", sDefault)
                End If
            Case "date"
                If sValue <> "" Then
                    ' now is replaced by today's short date text. After ClearString the text must
                    ' read exactly ddMMyyyy, or ParseExact throws.
                    If sValue = "now" Then
                        sValue = Now.ToShortDateString
                    End If
                    sRet = "'" & Date.ParseExact(Aplicacao.ClearString(sValue, rowNode.Attributes("unformat").Value.ToString), "ddMMyyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString & "'"
                Else
                    sRet = IIf(sDefault = "", "Null", sDefault)
                End If
            ' datetime needs ddMMyyyy HHmmss after ClearString and is written as yyyyMMdd
            ' HH:mm:ss. now takes the current time, which is handed to ClearString as Now.
            Case "datetime"
                If sValue <> "" Then
                    If sValue = "now" Then
                        sRet = "'" & Date.ParseExact(Aplicacao.ClearString(Now, rowNode.Attributes("unformat").Value.ToString), "ddMMyyyy HHmmss", CultureInfo.InvariantCulture).ToString("yyyyMMdd HH:mm:ss").ToString & "'"
                    Else
                        sRet = "'" & Date.ParseExact(Aplicacao.ClearString(sValue, rowNode.Attributes("unformat").Value.ToString), "ddMMyyyy HHmmss", CultureInfo.InvariantCulture).ToString("yyyyMMdd HH:mm:ss").ToString & "'"
                    End If
                Else
                    sRet = IIf(sDefault = "", "Null", sDefault)
                End If
            ' Other datatypes are quoted after ClearString without trimming, so empty text gives
            ' ''.
            Case Else
                sRet = "'" & Replace(Aplicacao.ClearString(sValue, rowNode.Attributes("unformat").Value.ToString), "'", "''") & "'"
        End Select
        Return sRet
    End Function
    ' Verifica, Trata e seta controle.
    Public Function moNullValue(ByVal frm As Form, ByVal elemList As XmlNodeList, ByVal ini As Integer, ByVal Fim As Integer, Optional ByVal msg As Boolean = True, Optional ByVal validar As Boolean = True) As IntPtr 'Handle
        ' Walks nodes ini to Fim, first filling or correcting each control's text, then enforcing
        ' required fields. The first required TextBox left empty stops the loop, after a message
        ' box when msg is set. Its window handle, or that of the control chosen for focus, is
        ' returned. IntPtr.Zero means every field passed.
        Dim sField As String = ""
        moNullValue = Nothing
        For nfiles As Integer = ini To Fim
            Dim elem As XmlNode = elemList(nfiles)
            sField = elem.Attributes("datafield").Value.ToString
            ' Correction, first matching branch only. An empty control with a defaultvalue gets
            ' that value, though date types get today's date instead. Otherwise a minvalue
            ' attribute raises a lower number to the minimum, so 3 with minvalue 5 becomes 5.
            ' Otherwise a lone comma in a number is cleared, and a date failing IsDate after
            ' Aplicacao.FormataDados is emptied. A field with a default is never checked against
            ' minvalue.
            If Not String.IsNullOrEmpty(elem.Attributes("defaultvalue").Value) And frm.Controls(sField).Text = "" Then
                Select Case elem.Attributes("vbtype").InnerText.ToLower
                    Case "integer", "double", "decimal"
                        frm.Controls(sField).Text = elem.Attributes("defaultvalue").Value.ToString
                    Case "date"
                        frm.Controls(sField).Text = Now.ToShortDateString
                    Case Else
                        frm.Controls(sField).Text = elem.Attributes("defaultvalue").Value.ToString
                End Select
            ElseIf (Not elem.Attributes.GetNamedItem("minvalue") Is Nothing) Then
                If Not String.IsNullOrEmpty(elem.Attributes("minvalue").Value) And frm.Controls(sField).Text <> "" Then
                    Select Case elem.Attributes("vbtype").InnerText.ToLower
                        Case "integer", "double", "decimal"
                            If CType(frm.Controls(sField).Text, Decimal) < CType(elem.Attributes("minvalue").Value, Decimal) Then
                                frm.Controls(sField).Text = elem.Attributes("minvalue").Value.ToString
                            End If
                    End Select
                End If
            ElseIf Not frm.Controls(sField).Text = "" Then
                Select Case elem.Attributes("vbtype").InnerText.ToLower
                    Case "integer", "double", "decimal"
                        If frm.Controls(sField).Text = "," Then frm.Controls(sField).Text = ""
                    Case "date"
                        Dim tDate As String = Aplicacao.FormataDados(Aplicacao.ClearString(frm.Controls(sField).Text, elem.Attributes("unformat").InnerText), elem.Attributes("formato").InnerText, elem.Attributes("vbtype").InnerText, 0)
                        If Not IsDate(tDate) Then
                            frm.Controls(sField).Text = ""
                        End If
                End Select
            End If
            ' nullvalue 0, which Val also gives for an empty attribute, makes a field required
            ' unless its datatype is form. Only TextBox controls are checked. A field holding just
            ' the text '' is emptied whether required or not.
            If elem.Attributes("datatype").Value <> "form" And Val(elem.Attributes("nullvalue").Value.ToString) = 0 Then
                If TypeOf frm.Controls(sField) Is TextBox Then
                    If frm.Controls(sField).Text = "" Then
                        If msg Then
                            If elem.Attributes("caption").Value.ToString <> "" Then
                                MessageBox.Show("Necessário informar.: " & elem.Attributes("caption").Value.ToString, "Validação de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
                            Else
                                MessageBox.Show("Necessário informar.: " & elem.Attributes("datafield").Value.ToString, "Validação de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
                            End If
                        End If
                        ' A hidden required field cannot take focus. With focusfound set, focus
                        ' goes to the field named there or to the next tab-order control after the
                        ' hidden one, whichever has the lower TabIndex.
                        If frm.Controls(sField).Visible = False And elem.Attributes("focusfound").InnerText <> "" Then
                            Dim oControl As Control = frm.GetNextControl(frm.Controls(sField), True)
                            sField = elem.Attributes("focusfound").InnerText
                            If oControl.TabIndex < frm.Controls(sField).TabIndex Then
                                sField = oControl.Name
                            End If
                        End If
                        moNullValue = frm.Controls(sField).Handle
                        Exit For
                    ElseIf frm.Controls(sField).Text = "''" Then
                        frm.Controls(sField).Text = ""
                    End If

                End If
            ElseIf frm.Controls(sField).Text = "''" Then
                frm.Controls(sField).Text = ""
            End If
        Next
        Return moNullValue
    End Function
    ''' <summary>
    ''' Empties the controls for nodes ini to Fim, where Fim -1 means the last node: TextBox text
    ''' and Tag, CheckBox check, ListBox selection. Other control types, and nodes without a
    ''' same-named control, fall through every case. Always returns True.
    ''' </summary>
    Public Function moClearControls(ByVal frm As Form, ByVal Nodes As XmlNodeList, ByVal ini As Integer, ByVal Fim As Integer) As Boolean
        Dim sField As String = ""
        If Fim = -1 Then Fim = Nodes.Count - 1
        For nfiles As Integer = ini To Fim
            sField = Nodes(nfiles).Attributes("datafield").InnerText
            Select Case True
                Case TypeOf frm.Controls(sField) Is TextBox
                    Dim txtBox As TextBox = frm.Controls(sField)
                    txtBox.Text = ""
                    txtBox.Tag = ""
                Case TypeOf frm.Controls(sField) Is CheckBox
                    Dim chBox As CheckBox = frm.Controls(sField)
                    chBox.Checked = False
                Case TypeOf frm.Controls(sField) Is ListBox
                    Dim UfBox As ListBox = frm.Controls(sField)
                    UfBox.SelectedIndex = -1
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' Enables or disables the controls for nodes ini to Fim according to TF, matching the exact
    ''' types TextBox, CheckBox and CButtonLib.CButton. A text box whose node has a browse query
    ''' also shows or hides the control named lb plus the field name, which must then exist. Always
    ''' returns True.
    ''' </summary>
    Public Function moEnableControls(ByVal frm As Form, ByVal Nodes As XmlNodeList, ByVal ini As Integer, ByVal Fim As Integer, ByVal TF As Boolean) As Boolean
        Dim sField As String = ""
        For nfiles As Integer = ini To Fim
            sField = Nodes(nfiles).Attributes("datafield").InnerText
            Select Case frm.Controls(sField).GetType
                Case GetType(TextBox)
                    frm.Controls(sField).Enabled = TF
                    If Nodes(nfiles).Attributes("browse").InnerText <> "" Then
                        frm.Controls("lb" & sField).Visible = TF
                    End If
                Case GetType(CheckBox), GetType(CButtonLib.CButton)
                    frm.Controls(sField).Enabled = TF
            End Select
        Next
        Return True
    End Function
    ''' <summary>
    ''' An empty first entry clears every cell of the row to an empty string; otherwise only the
    ''' listed columns that exist in the grid are cleared. The array must have at least one element.
    ''' </summary>
    Public Sub DGClearColumns(ByVal rowGrade As DataGridViewRow, ByVal arColumns() As String)
        If arColumns(0) = "" Then
            For Each obCol As DataGridViewCell In rowGrade.Cells
                If Not (obCol Is Nothing) Then
                    obCol.Value = ""
                End If
            Next
        Else
            For i As Integer = 0 To arColumns.Length - 1
                If Not (rowGrade.DataGridView.Columns.Item(arColumns(i))) Is Nothing Then
                    rowGrade.Cells.Item(arColumns(i)).Value = ""
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Main column setup from nodes: binds each column to the same-named data field and sets sort
    ''' mode, order, tooltip, format, value type, decimals, alignment, input length, caption, width
    ''' and visibility. With nAddCol 1 the columns are created here. With 0, existing columns are
    ''' hidden and moved to the end first, and only node columns are shown again. Returns the index
    ''' of the last node whose column ended visible, or 0.
    ''' </summary>
    Public Function XDGChangeFormatSource(ByVal obGrade As DataGridView, ByVal Nodes As XmlNodeList, Optional ByVal nCurRow As Integer = 0,
                    Optional ByVal Mov As Integer = 1, Optional ByVal ChangeWidth As Integer = 0, Optional ByVal nAddCol As Integer = 0,
                    Optional ByVal noLoadQuery As Integer = 0, Optional ByVal NoSort As Integer = 0, Optional ByVal useNotify As Integer = 0) As Integer
        Dim nCount As Integer, nCol As Integer, nDecimal As Integer = 0
        Dim nRet As Integer = 0, nIni As Integer = 0, nPos As Integer = 0
        Dim nColFim, nPos2 As Integer
        Dim nSort As Integer
        Dim nWidth As Double = 0
        Dim sCol As String = ""
        nColFim = Nodes.Count - 1
        nPos2 = obGrade.Columns.Count - 1
        If nAddCol = 0 Then
            For nCount = 0 To nPos2
                obGrade.Columns(nCount).Visible = False
                obGrade.Columns(nCount).DisplayIndex = nPos2
            Next
        End If
        sCol = ""
        ' NoSort is read as a DataGridViewColumnSortMode value (0 NotSortable, 1 Automatic, 2
        ' Programmatic) and kept in nSort. Checkbox columns are always made not sortable; the rest
        ' get the caller's mode.
        nSort = NoSort : nPos = 0
        For nCount = 0 To nColFim
            sCol = Nodes(nCount).Attributes("datafield").InnerText
            If nAddCol = 1 Then
                Select Case Nodes(nCount).Attributes("vbtype").InnerText.ToLower
                    Case "checkbox"
                        Dim dgChk As New DataGridViewCheckBoxColumn
                        With dgChk
                            .Name = sCol
                        End With
                        obGrade.Columns.Add(dgChk)
                    Case Else
                        obGrade.Columns.Add(sCol, Nodes(nCount).Attributes("caption").InnerText)
                End Select
            End If
            Select Case Nodes(nCount).Attributes("vbtype").InnerText.ToLower
                Case "checkbox"
                    NoSort = 0
                Case Else
                    NoSort = nSort
            End Select
            If obGrade.Columns.Item(sCol) IsNot Nothing Then
                obGrade.Columns.Item(sCol).DataPropertyName = Nodes(nCount).Attributes("datafield").InnerText.ToString
                obGrade.Columns.Item(sCol).SortMode = NoSort
                obGrade.Columns.Item(sCol).DisplayIndex = nPos
                ' HeaderCell.Tag holds the node index for DGResetLastCol. The column Tag is reset
                ' here and refilled below with decimals or unformat text.
                obGrade.Columns.Item(sCol).HeaderCell.Tag = nCount
                obGrade.Columns.Item(sCol).Tag = ""
                nPos += 1
                If (Not Nodes(nCount).Attributes.GetNamedItem("ttcol") Is Nothing) Then
                    If Nodes(nCount).Attributes("ttcol").InnerText.ToString <> "" Then
                        obGrade.Columns.Item(sCol).ToolTipText = Nodes(nCount).Attributes("ttcol").InnerText
                    End If
                End If
                obGrade.Columns.Item(sCol).DefaultCellStyle.Format = Nodes(nCount).Attributes("formato").InnerText.ToString
                ' Named decimal categories come from AGEDeclares: Mov 1 picks SDec and any other
                ' Mov picks EDec, while edec.unitario and sdec.unitario force one side. decfator
                ' is 9. The resolved number is written back into the node's decimal attribute, so
                ' later calls with the same nodes read a plain number and no longer depend on Mov.
                Select Case Nodes(nCount).Attributes("decimal").InnerText.ToLower
                    Case "unitario"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Unitario, AGEDeclares.EDec.Unitario)
                    Case "edec.unitario"
                        nDecimal = AGEDeclares.EDec.Unitario
                    Case "sdec.unitario"
                        nDecimal = AGEDeclares.SDec.Unitario
                    Case "desconto"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Desconto, AGEDeclares.EDec.Desconto)
                    Case "comissao"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Comissao, AGEDeclares.EDec.Comissao)
                    Case "frete"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Frete, AGEDeclares.EDec.Frete)
                    Case "tributo"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Tributo, AGEDeclares.EDec.Tributo)
                    Case "qtde"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Qtde, AGEDeclares.EDec.Qtde)
                    Case "peso"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Peso, AGEDeclares.EDec.Peso)
                    Case "total"
                        nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Total, AGEDeclares.EDec.Total)
                    Case "decfator"
                        nDecimal = 9
                    Case Else
                        nDecimal = Val(Nodes(nCount).Attributes("decimal").InnerText.ToString)
                End Select
                Nodes(nCount).Attributes("decimal").Value = nDecimal
                Select Case Nodes(nCount).Attributes("vbtype").InnerText.ToLower
                    Case "double", "decimal", "number", "5"
                        obGrade.Columns.Item(sCol).ValueType = GetType(Decimal)
                        ' An empty unformat becomes . on numeric nodes, giving DGEditControlShow a
                        ' non-empty text to strip.
                        If Nodes(nCount).Attributes("unformat").InnerText = "" Then Nodes(nCount).Attributes("unformat").Value = "."
                        If nDecimal > 0 Then
                            ' Example: 2 decimals give the format #,##0.00. With 0 decimals the
                            ' formato attribute is used, or #,0 when it is empty. The decimals
                            ' also go into the column Tag for rounding in SumRows and SumRowsDG.
                            obGrade.Columns.Item(sCol).DefaultCellStyle.Format = "#," & Left("####################", nDecimal) & "0." & Left("0000000000", nDecimal)
                        Else
                            If String.IsNullOrEmpty(Nodes(nCount).Attributes("formato").InnerText) Then
                                obGrade.Columns.Item(sCol).DefaultCellStyle.Format = "#,0"
                            Else
                                obGrade.Columns.Item(sCol).DefaultCellStyle.Format = Nodes(nCount).Attributes("formato").InnerText.ToString
                            End If
                        End If
                        obGrade.Columns.Item(sCol).Tag = nDecimal
                    Case "integer"
                        obGrade.Columns.Item(sCol).ValueType = GetType(Integer)
                        If Nodes(nCount).Attributes("unformat").InnerText = "" Then Nodes(nCount).Attributes("unformat").Value = "."
                        If String.IsNullOrEmpty(Nodes(nCount).Attributes("formato").InnerText) Then
                            obGrade.Columns.Item(sCol).DefaultCellStyle.Format = "#,0"
                        Else
                            obGrade.Columns.Item(sCol).DefaultCellStyle.Format = Nodes(nCount).Attributes("formato").InnerText.ToString
                        End If
                        ' Integer columns keep the unformat text in Tag. DGSQLReplace and
                        ' DGSQLReplaceWhere consult it when they turn the cell into a placeholder
                        ' value.
                        obGrade.Columns.Item(sCol).Tag = Nodes(nCount).Attributes("unformat").InnerText.ToString
                    Case "date", "7"
                        obGrade.Columns.Item(sCol).ValueType = GetType(Date)
                        obGrade.Columns.Item(sCol).DefaultCellStyle.Format = Nodes(nCount).Attributes("formato").InnerText.ToString
                        obGrade.Columns.Item(sCol).Tag = Nodes(nCount).Attributes("unformat").InnerText.ToString
                    Case "char"
                        obGrade.Columns.Item(sCol).ValueType = GetType(Char)
                    Case "checkbox"
                    Case Else
                        Try
                            obGrade.Columns.Item(sCol).ValueType = GetType(String)
                            If Not String.IsNullOrEmpty(Nodes(nCount).Attributes("formato").InnerText) Then
                                obGrade.Columns.Item(sCol).DefaultCellStyle.Format = Nodes(nCount).Attributes("formato").InnerText.ToString
                                obGrade.Columns.Item(sCol).Tag = Nodes(nCount).Attributes("unformat").InnerText.ToString
                            End If
                        Catch ex As Exception
                            ex = Nothing
                        End Try
                End Select
                ' > or 1 aligns header and cells right, ^ or 2 centres them, and anything else
                ' aligns left.
                Select Case Nodes(nCount).Attributes("alinha").InnerText
                    Case ">", "1"
                        obGrade.Columns.Item(sCol).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                        obGrade.Columns.Item(sCol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case "^", "2"
                        obGrade.Columns.Item(sCol).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        obGrade.Columns.Item(sCol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    Case Else
                        obGrade.Columns.Item(sCol).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                        obGrade.Columns.Item(sCol).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                End Select
                Select Case Nodes(nCount).Attributes("datatype").InnerText.ToLower
                    Case "double", "decimal", "integer", "date", "string"
                        ' For these datatypes the cast requires a text box column. tamanho sets
                        ' the maximum typed length.
                        CType(obGrade.Columns.Item(sCol), DataGridViewTextBoxColumn).MaxInputLength = Nodes(nCount).Attributes("tamanho").InnerText
                End Select
                obGrade.Columns.Item(sCol).HeaderText = Nodes(nCount).Attributes("caption").InnerText
                ' useNotify 1 takes the width from notifybw through Val, otherwise from width. The
                ' column hides when the width is 0, or when its fractional part is positive after
                ' CInt rounding. So 80 shows at 80 and 80.3 hides, since 80.3-80 > 0. 80.7 rounds
                ' to 81, gives a negative difference and shows 81 wide.
                If useNotify = 1 Then nWidth = Val(Nodes(nCount).Attributes("notifybw").InnerText) Else nWidth = Convert.ToDouble(CType(Nodes(nCount).Attributes("width").InnerText, Decimal))
                Dim sVisible As Boolean = (nWidth = 0) Or (nWidth - CInt(nWidth) > 0)
                obGrade.Columns.Item(sCol).Visible = Not sVisible
                obGrade.Columns.Item(sCol).Width = nWidth
                If obGrade.Columns.Item(sCol).Visible Then nRet = nCount
            End If
        Next
        Return nRet
    End Function

    ''' <summary>
    ''' Returns the width of the grid's vertical scrollbar when it is visible, otherwise 0. The
    ''' scrollbar is found among the grid's child controls, and SingleOrDefault requires at most
    ''' one.
    ''' </summary>
    Function DGVScroolVisible(ByVal obGrade As DataGridView) As Integer
        Dim vs As VScrollBar = obGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        If Not vs.Visible Then
            Return 0
        End If
        Return vs.Width
    End Function

    ''' <summary>
    ''' Prepares a grid bound to a query result for browsing: every column becomes read-only,
    ''' unfrozen, automatically sortable, bound by its own name and fixed in width. A column with a
    ''' same-named TextBox or CheckBox on the grid's parent is formatted from the node at that
    ''' control's TabIndex minus 1. The node list must therefore follow the form's tab order with
    ''' that offset. Returns the index of the last visible column.
    ''' </summary>
    Function XDGInitColumnsBrowse(ByVal obGrade As DataGridView, ByVal elemList As XmlNodeList, Optional ByVal Mov As Integer = 1,
                     Optional ByVal nChangeWidth As Integer = 1) As Integer
        Dim nCount As Integer, nCol As Integer, nDecimal As Integer = 0
        Dim nRet As Integer = 0, nIni As Integer = 0, nPos As Integer = 0
        Dim nColFim, vWidthScroll As Integer
        Dim nWidth As Integer = 0
        Dim sCol As String = "", sTemp1 As String
        Dim vs As VScrollBar = obGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        nPos = 0
        nColFim = obGrade.Columns.Count - 1
        With obGrade
            For nCount = 0 To nColFim
                .Columns(nCount).ReadOnly = True
                .Columns(nCount).Frozen = False
                .Columns(nCount).SortMode = DataGridViewColumnSortMode.Automatic
                .Columns(nCount).DataPropertyName = .Columns(nCount).Name
                .Columns(nCount).AutoSizeMode = DataGridViewAutoSizeColumnMode.None
                If .Parent.Controls(.Columns(nCount).Name) IsNot Nothing Then
                    If TypeOf .Parent.Controls(.Columns(nCount).Name) Is TextBox Then
                        nPos = CType(.Parent.Controls(.Columns(nCount).Name), TextBox).TabIndex - 1
                    ElseIf TypeOf .Parent.Controls(.Columns(nCount).Name) Is CheckBox Then
                        nPos = CType(.Parent.Controls(.Columns(nCount).Name), CheckBox).TabIndex - 1
                    End If
                    Select Case elemList(nPos).Attributes("decimal").InnerText.ToLower
                        Case "unitario"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Unitario, AGEDeclares.EDec.Unitario)
                        Case "desconto"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Desconto, AGEDeclares.EDec.Desconto)
                        Case "comissao"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Comissao, AGEDeclares.EDec.Comissao)
                        Case "frete"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Frete, AGEDeclares.EDec.Frete)
                        Case "tributo"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Tributo, AGEDeclares.EDec.Tributo)
                        Case "qtde"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Qtde, AGEDeclares.EDec.Qtde)
                        Case "peso"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Peso, AGEDeclares.EDec.Peso)
                        Case "total"
                            nDecimal = IIf(Mov = 1, AGEDeclares.SDec.Total, AGEDeclares.EDec.Total)
                        Case Else
                            nDecimal = Val(elemList(nPos).Attributes("decimal").InnerText.ToString)
                    End Select
                    Select Case elemList(nPos).Attributes("datatype").InnerText.ToLower
                        Case "double", "decimal", "integer", "5"
                            .Columns(nCount).ValueType = GetType(Decimal)
                            If nDecimal > 0 Then
                                .Columns(nCount).DefaultCellStyle.Format = "#," & Left("##########", nDecimal) & "0." & Left("0000000000", nDecimal)
                            Else
                                If String.IsNullOrEmpty(elemList(nPos).Attributes("formato").InnerText) Then
                                    .Columns(nCount).DefaultCellStyle.Format = "#,0"
                                Else
                                    .Columns(nCount).DefaultCellStyle.Format = elemList(nPos).Attributes("formato").InnerText.ToString
                                End If
                            End If
                        Case "7", "date"
                            .Columns(nCount).ValueType = GetType(DateTime)
                        Case "-1"
                            .Columns(nCount).ValueType = GetType(Boolean)
                        Case Else
                            obGrade.Columns(nCount).ValueType = GetType(String)
                            obGrade.Columns(nCount).DefaultCellStyle.Format = elemList(nPos).Attributes("formato").InnerText.ToString
                    End Select
                    ' notifybw holds the width, optionally followed by a comma and a fraction that
                    ' sets alignment. After Aplicacao.ClearString with V, the leading digits and
                    ' commas are kept and parsed with the current culture. Where the comma is the
                    ' decimal mark, 120,1 gives a fraction of .1 and right alignment, 120,2 or
                    ' 120,02 centre, and anything else left.
                    sTemp1 = elemList(nPos).Attributes("notifybw").InnerText
                    Dim sTemp2, sPoints As String : sTemp2 = "0"
                    Dim sOper As Integer = 0
                    sTemp1 = Aplicacao.ClearString(sTemp1, "V")
                    For Each chn As Char In sTemp1
                        If "0123456789,".IndexOf(chn) > -1 Then
                            sTemp2 &= chn
                        Else
                            Exit For
                        End If
                    Next
                    Dim nWAdd As Double = Math.Round((CType(sTemp2, Double) - CType(sTemp2, Integer)), 2)
                    If nWAdd = 1 / 10 OrElse nWAdd = 1 / 100 Then
                        .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                        .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    ElseIf nWAdd = 2 / 10 OrElse nWAdd = 2 / 100 Then
                        .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    Else
                        .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                        .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    End If

                    ' Val stops at the comma, so 120,1 gives a width of 120. A width of 0 hides
                    ' the column.
                    nWidth = Val(elemList(nPos).Attributes("notifybw").InnerText)
                    obGrade.Columns.Item(nCount).HeaderText = elemList(nPos).Attributes("caption").InnerText
                    obGrade.Columns.Item(nCount).Visible = nWidth > 0
                    obGrade.Columns.Item(nCount).Width = nWidth
                    If obGrade.Columns.Item(nCount).Visible Then nRet = nCount
                Else
                    ' Columns without a control: nChangeWidth 1 sizes them to their content plus
                    ' 2, turns underscores in the caption into spaces and aligns them by value
                    ' type. Boolean columns stay editable as check boxes. Otherwise these columns
                    ' are hidden.
                    If nChangeWidth = 1 Then
                        .Columns(nCount).HeaderText = .Columns(nCount).HeaderText.Replace("_", " ")
                        .Columns(nCount).Width = .Columns(nCount).GetPreferredWidth(DataGridViewAutoSizeColumnMode.AllCells, True) + 2
                        Select Case .Columns(nCount).ValueType
                            Case GetType(Decimal), GetType(Double), GetType(Integer)
                                .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            Case GetType(DateTime)
                                .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                            Case GetType(Boolean)
                                .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                                obGrade.Columns.Item(nCount).ReadOnly = False
                            Case Else
                                .Columns(nCount).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                .Columns(nCount).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                        End Select
                        nIni += 1
                        nRet = nCount
                    Else
                        .Columns(nCount).Visible = False
                    End If
                    Continue For
                End If
            Next
            ' The grid's width becomes the sum of the visible column widths, plus 2 when it has a
            ' border.
            Dim nW As Integer = IIf(.BorderStyle = BorderStyle.None, 0, 2)
            .Width = .Columns.GetColumnsWidth(DataGridViewElementStates.Visible) + nW
        End With
        Return nRet
    End Function

    ''' <summary>
    ''' Fills :Column: placeholders in Sql from a grid row, for cells from colIni onward, matching
    ''' names ignoring case. Values follow the cell's ValueType: numbers go through
    ''' Aplicacao.DBNumber, dd/MM/yyyy dates become quoted yyyyMMdd, and text is quoted with quotes
    ''' doubled. Empty numbers remove the placeholder, empty dates become Null and empty text ''.
    ''' Placeholders naming no column stay in the text.
    ''' </summary>
    Function DGSQLReplace(ByVal Row As DataGridViewRow, ByVal Sql As String, Optional ByVal colIni As Integer = 0) As String
        Dim Col As String = "", sValor As String = "", sTemp As String = "", sDecimal As String = ""
        For casas As Integer = colIni To Row.Cells.Count - 1
            Col = Row.Cells(casas).OwningColumn.Name
            Select Case Row.Cells(casas).ValueType
                Case GetType(Integer)
                    If Not String.IsNullOrEmpty(Row.Cells(casas).EditedFormattedValue) Then
                        ' Integer columns carry the unformat text in Tag. When that text is -,
                        ' every dash is taken out of the value before DBNumber.
                        sDecimal = Row.Cells(casas).DataGridView.Columns(casas).Tag
                        If (sDecimal <> "-") Then
                            Sql = Replace(Sql, ":" & Col & ":", Aplicacao.DBNumber(Row.Cells(casas).EditedFormattedValue), , , vbTextCompare)
                        Else
                            Sql = Replace(Sql, ":" & Col & ":", Aplicacao.DBNumber(Row.Cells(casas).EditedFormattedValue.ToString.Replace(sDecimal, "")), , , vbTextCompare)
                        End If
                    Else
                        Sql = Replace(Sql, ":" & Col & ":", "", , , vbTextCompare)
                    End If
                Case GetType(Decimal), GetType(Double), GetType(SByte)
                    If Not String.IsNullOrEmpty(Row.Cells(casas).EditedFormattedValue) Then
                        Sql = Replace(Sql, ":" & Col & ":", Aplicacao.DBNumber(Row.Cells(casas).EditedFormattedValue), , , vbTextCompare)
                    Else
                        Sql = Replace(Sql, ":" & Col & ":", "", , , vbTextCompare)
                    End If
                Case GetType(Date)
                    If Not String.IsNullOrEmpty(Row.Cells(casas).EditedFormattedValue) Then
                        sTemp = Date.ParseExact(Row.Cells(casas).EditedFormattedValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMdd")
                        Sql = Replace(Sql, ":" & Col & ":", "'" & sTemp & "'", , , vbTextCompare)
                        sTemp = ""
                    Else
                        Sql = Replace(Sql, ":" & Col & ":", "Null", , , vbTextCompare)
                    End If
                Case GetType(Char)
                    If Not String.IsNullOrEmpty(Row.Cells(casas).EditedFormattedValue) Then
                        sTemp = Row.Cells(casas).EditedFormattedValue.ToString
                        ' A placeholder already written inside quotes, ':Col:', is replaced as a
                        ' whole first, so it yields 'value' rather than ''value''. Example: the
                        ' text A'B gives 'A''B' for both ':Col:' and :Col:.
                        Sql = Replace(Sql, "':" & Col & ":'", "'" & Replace(sTemp, "'", "''") & "'", , , vbTextCompare)
                        Sql = Replace(Sql, ":" & Col & ":", "'" & Replace(sTemp, "'", "''") & "'", , , vbTextCompare)
                        sTemp = ""
                    Else
                        Sql = Replace(Sql, ":" & Col & ":", "", , , vbTextCompare)
                    End If
                Case Else
                    If Not String.IsNullOrEmpty(Row.Cells(casas).EditedFormattedValue) Then
                        sTemp = Row.Cells(casas).EditedFormattedValue
                        ' A Tag of Nothing compares equal to an empty string in Visual Basic. Only
                        ' columns with unformat text in Tag therefore go through
                        ' Aplicacao.ClearString.
                        If Not Row.Cells(casas).DataGridView.Columns(casas).Tag = "" Then
                            sTemp = Aplicacao.ClearString(sTemp, Row.Cells(casas).DataGridView.Columns(casas).Tag)
                        End If
                        Sql = Replace(Sql, "':" & Col & ":'", "'" & Replace(sTemp, "'", "''") & "'", , , vbTextCompare)
                        Sql = Replace(Sql, ":" & Col & ":", "'" & Replace(sTemp, "'", "''") & "'", , , vbTextCompare)
                    Else
                        Sql = Replace(Sql, "':" & Col & ":'", "''", , , vbTextCompare)
                        Sql = Replace(Sql, ":" & Col & ":", "''", , , vbTextCompare)
                    End If
            End Select
        Next
        Return Sql
    End Function
    ''' <summary>
    ''' Fills placeholders only for the columns listed in sWhere. The list is comma-separated and
    ''' used as given, so a space after a comma makes a name that matches no column. Each listed
    ''' column must have a Tag, since its ToString is taken; XDGChangeFormatSource gives configured
    ''' columns at least an empty one. Integer values lose every occurrence of the Tag text before
    ''' DBNumber, and text values go through Aplicacao.ClearString with it.
    ''' </summary>
    Function DGSQLReplaceWhere(ByVal Row As Windows.Forms.DataGridViewRow, ByVal Sql As String, ByVal sWhere As String) As String
        Dim sCol As String = ""
        Dim sValor As String = ""
        Dim sTemp As String = ""
        Dim sDecimal As String = ""
        Dim sCampos() As String = sWhere.Split(",")
        For nCont As Integer = 0 To sCampos.Length - 1
            sCol = sCampos(nCont)
            If Row.DataGridView.Columns.Item(sCol) IsNot Nothing Then
                With Row.Cells(sCol)
                    sDecimal = Row.DataGridView.Columns(sCol).Tag.ToString
                    Select Case .ValueType
                        Case GetType(Integer)
                            Sql = Replace(Sql, ":" & sCol & ":", Aplicacao.DBNumber(.EditedFormattedValue.ToString.Replace(sDecimal, "")), , , vbTextCompare)
                        Case GetType(Decimal), GetType(Double), GetType(SByte)
                            Sql = Replace(Sql, ":" & sCol & ":", Aplicacao.DBNumber(.EditedFormattedValue), , , vbTextCompare)
                        Case GetType(Date)
                            If Not String.IsNullOrEmpty(.EditedFormattedValue) Then
                                sTemp = Date.ParseExact(.EditedFormattedValue, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture).ToString("yyyyMMdd")
                                Sql = Replace(Sql, ":" & sCol & ":", "'" & sTemp & "'", , , vbTextCompare)
                                sTemp = ""
                            Else
                                Sql = Replace(Sql, ":" & sCol & ":", "Null", , , vbTextCompare)
                            End If
                        Case GetType(Char)
                            Sql = Replace(Sql, ":" & sCol & ":", "'" & Replace(.EditedFormattedValue.ToString, "'", "''") & "'", , , vbTextCompare)
                        Case Else
                            Sql = Replace(Sql, ":" & sCol & ":", "'" & Replace(Aplicacao.ClearString(.EditedFormattedValue, sDecimal), "'", "''") & "'", , , vbTextCompare)
                    End Select
                End With
            End If
        Next
        ' Every =Null, in any case, turns into Is Null, so an empty date placeholder written as
        ' Col=:Col: becomes Col Is Null. This applies to the whole statement, not only to the
        ' filled placeholders.
        Sql = Replace(Sql, "=Null", " Is Null", , , vbTextCompare)
        Return Sql
    End Function
End Module
