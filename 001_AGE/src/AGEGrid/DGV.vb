Imports System.ComponentModel
Imports System.Xml.Linq
Imports AGEDeclares

Namespace AGEGrid
Public Class DGV
    Private clsKeyb As New AGEForms.KeyBoard
    ''' <summary>
    ''' Supplies query definitions to DGVGetCol and CellBrowse. GetFormQuery returns an array: the
    ''' first element is query text with ":name:" tokens, and the second is the comma-separated list
    ''' of names those tokens use. Both callers stop when the first element is empty.
    ''' </summary>
    Private clsTable As New AGETables.GetTables()
    ''' <summary>
    ''' Used by the replacers and query builders below to turn control and cell values into SQL
    ''' literals, through ReplaceCtrlString and SelectValue.
    ''' </summary>
    Private clsValue As New AGEForms.AGEValue()
    ''' <summary>
    ''' Fills grid columns of the current row, and of the rows after it when the lookup returns
    ''' several, from the query named by the column's get and getcodigo attributes. It returns False
    ''' without touching any cell when no query is defined, sqlSecurity rejects the query, no table
    ''' or no row comes back, or the extra rows cannot be added. Otherwise it returns True.
    ''' </summary>
    Function DGVGetCol(ByVal CurCell As DataGridViewCell, ByVal Elem As XElement) As Boolean
        DGVGetCol = True
        ' The form is identified by the grid's parent Name, so the grid must sit directly on the
        ' form that owns the query definitions.
        Dim Sr As String() = clsTable.GetFormQuery(CurCell.DataGridView.Parent.Name, Elem.@get, Elem.@getcodigo)
        If Sr(0) = "" Then
            DGVGetCol = False
            Exit Function
        End If
        Mula.var = ""
        ' Tokens are replaced from the current row's cells first and from the parent's controls
        ' second. A token already replaced from a cell is gone before the control pass, so a cell
        ' wins over a same-named control. EhWhere 1 turns "=Null" into " Is Null".
        Dim QR As String = ReplaceCellsString(CurCell.DataGridView.CurrentRow, Sr(0), Sr(1), 1)
        QR = clsValue.ReplaceCtrlString(CurCell.DataGridView.Parent.Controls, QR, Sr(1), 1, ":")
        ' Any positive result from sqlSecurity abandons the lookup and returns False.
        If AUTIOSQL.sqlSecurity(QR) > 0 Then
            DGVGetCol = False
            Exit Function
        End If
        Dim dtrows As DataTable = AUTIOSQL.RetDataTable(QR, Nothing, Nothing, 1, True, True)
        If dtrows Is Nothing OrElse dtrows.Rows.Count = 0 Then
            DGVGetCol = False
            Exit Function
        End If
        Dim cCampo As String
        Dim intCol As Integer

        ' Only the rows beyond the first need new grid rows: with 3 result rows, Rows.Add(2)
        ' appends two rows. If Rows.Add raises, as it does for a data-bound grid, the exception is
        ' caught and False is returned before any cell is written.
        If dtrows.Rows.Count > 1 Then
            Try
                CurCell.DataGridView.Rows.Add(dtrows.Rows.Count - 1)
            Catch ex As Exception
                ex = Nothing
                DGVGetCol = False
                Exit Function
            End Try
        End If
        cCampo = ""
        ' Holds a row index, starting at the current cell's row. Result row k goes to grid row
        ' RowIndex + k, so with the current row at 4 and 3 results, rows 4, 5 and 6 are filled.
        intCol = CurCell.RowIndex
            With CurCell.DataGridView
                For Each Row As DataRow In dtrows.Rows
                    For Each colItem As DataColumn In Row.Table.Columns
                        ' Result columns are matched to grid columns by name. A result column with
                        ' no grid column of that name is skipped, and grid columns absent from the
                        ' result keep their values.
                        cCampo = Row.Table.Columns.Item(colItem.Ordinal).ColumnName
                        If Not IsDBNull(Row.Item(colItem.Ordinal)) Then
                            If .Columns(cCampo) IsNot Nothing Then .Rows(intCol).Cells(cCampo).Value = Row.Item(colItem.Ordinal)
                        Else
                            If .Columns(cCampo) IsNot Nothing Then .Rows(intCol).Cells(cCampo).Value = DBNull.Value
                        End If
                    Next
                    intCol += 1
                Next
            End With
        dtrows.Clear()
        dtrows = Nothing
    End Function
    ''' <summary>
    ''' Rebuilds the layout of DGVCols from the column objects in Cols, matched by Name. Every
    ''' column of DGVCols is first hidden and sent to DisplayIndex Cols.Count - 1, so a column not
    ''' named in Cols ends up hidden behind the restored ones. Each column in Cols must have a
    ''' same-named column in DGVCols: Item returns Nothing for an unknown name, and the With block
    ''' then fails.
    ''' </summary>
    Sub ResetOfCols(ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal DGVCols As DataGridViewColumnCollection, ByVal nMov As Integer)
        Dim intCols As Integer = Cols.Count - 1
        For Each Col As DataGridViewColumn In DGVCols
            Col.Visible = False
            Col.DisplayIndex = intCols
        Next
        ' Display indexes are assigned in the order Cols enumerates. When Cols comes from
        ' SelectCols it is sorted by DisplayIndex, so columns are placed from left to right.
        For Each Col As DataGridViewColumn In Cols
            With DGVCols.Item(Col.Name)
                .DisplayIndex = Col.DisplayIndex
                .HeaderCell.Tag = Col.HeaderCell.Tag
                .SortMode = Col.SortMode
                .Width = Col.Width
                .HeaderCell.Style.Alignment = Col.HeaderCell.Style.Alignment
                .DefaultCellStyle.Alignment = Col.DefaultCellStyle.Alignment
                .DefaultCellStyle.Format = Col.DefaultCellStyle.Format
                .HeaderText = Col.HeaderText
                .Visible = Col.Visible
            End With
        Next
    End Sub
    ''' <summary>
    ''' Sets the attribute named by STag to nValue in the XML tag of each column in Cols. Every tag
    ''' must parse as XML and already carry that attribute; Attribute returns Nothing for a missing
    ''' one, and the assignment then fails.
    ''' </summary>
    Sub SetTagValue(ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal STag As String, ByVal nValue As String)
        Dim NewElem As XElement
        For Each Col As DataGridViewColumn In Cols
            ' The tag is a string, so the element is parsed, edited and serialized back. Editing
            ' the parsed element alone would leave the stored tag unchanged.
            NewElem = XElement.Parse(Col.HeaderCell.Tag)
            NewElem.Attribute(STag).Value = nValue
            Col.HeaderCell.Tag = NewElem.ToString
        Next
    End Sub
    ''' <summary>
    ''' Removes every "font" attribute so it is not carried into the tag string saved on the column
    ''' header. An element without one is left as it is.
    ''' </summary>
    Private Sub ElemDeleteAtrib(ByVal Ele As XElement)
        Ele.Attributes("font").Remove()
    End Sub
    ''' <summary>
    ''' Returns the columns whose tag attribute named by Tag contains any of the Arg strings,
    ''' ignoring case, ordered by DisplayIndex. With Tag "notify" and Arg "U", "T", a column tagged
    ''' notify='UT' or notify='T' is returned and one tagged notify='0' is not. Columns with no tag
    ''' are skipped, and a tag lacking the attribute makes the query throw.
    ''' </summary>
    Function SelectCols(ByVal obGrade As DataGridView, ByVal Tag As String, ByVal ParamArray Arg() As String) As IEnumerable(Of DataGridViewColumn)
        ' Only the column list is taken now. Filtering and ordering are deferred: tags are parsed
        ' and DisplayIndex is read each time the result is enumerated, so later tag or order
        ' changes alter what a caller sees.
        Return obGrade.Columns.OfType(Of DataGridViewColumn).ToList.Where(Function(Col) Not Col.HeaderCell.Tag Is Nothing AndAlso Arg.Any(Function(X) XElement.Parse(Col.HeaderCell.Tag).Attribute(Tag).Value.ToLower.Contains(X.ToLower))).OrderBy(Function(Col) Col.DisplayIndex)
    End Function
    ''' <summary>
    ''' Writes one total per column of Cols into the matching cell of RowTotal, computed over
    ''' dtGrade. The tag attribute named by colsum (notify by default) picks the kind: 1 sums the
    ''' column, 2 counts it, 3 counts distinct values, and any other number leaves the cell as it
    ''' is. The function always returns 1.
    ''' </summary>
    Function SumDGVDataSource(ByVal dtGrade As DataTable, ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal RowTotal As DataGridViewRow, Optional ByVal colsum As String = "notify") As Integer
        Dim curDouble As Decimal = 0D
        Dim curInteger As Integer = 0
        Dim nDec As Integer = 0
        Dim colDGV As XElement, colTag As String
        ' The view's RowFilter is read once and reused for every column, so totals follow the rows
        ' the grid's view shows.
        Dim StrFilter As String = dtGrade.DefaultView.RowFilter
        Dim StrWhere As String = ""
        For Each Col As DataGridViewColumn In Cols
            colDGV = XElement.Parse(Col.HeaderCell.Tag)
            colTag = Col.Name
            nDec = Val(colDGV.@decimal)
            ' A column's own where attribute narrows its total further. With RowFilter "Ativo=1"
            ' and where "Qtd>0", the filter becomes "Ativo=1 And Qtd>0". With no RowFilter, the
            ' where attribute is used alone.
            If colDGV.@where IsNot Nothing AndAlso colDGV.@where <> "" Then
                If StrFilter = "" Then
                    StrWhere = colDGV.@where
                Else
                    StrWhere = StrFilter & " And " & colDGV.@where
                End If
            Else
                StrWhere = StrFilter
            End If

            ' Val reads only a leading number, so "1" selects the sum, while a value such as "UT"
            ' gives 0 and matches no case. The attribute must exist on every tag in Cols.
            Select Case Val(colDGV.Attribute(colsum).Value.ToString)
                Case 1D
                    ' Compute returns DBNull when no row matches, and its text is empty. TryParse
                    ' then fails and sets curDouble to 0, so the total shows 0. The decimal
                    ' attribute sets the rounding: 10.125 with decimal='2' becomes 10.13, because
                    ' midpoints round away from zero.
                    Decimal.TryParse(dtGrade.Compute("Sum([" & colTag & "])", StrWhere).ToString, curDouble)
                    RowTotal.Cells(colTag).Value = Decimal.Round(curDouble, nDec, MidpointRounding.AwayFromZero)
                Case 2D
                    ' Count always yields a number, so a strict parse is used here.
                    curDouble = Decimal.Parse(CStr(dtGrade.Compute("Count([" & colTag & "])", StrWhere))).ToString
                    RowTotal.Cells(colTag).Value = Decimal.Round(curDouble, nDec, MidpointRounding.AwayFromZero)
                Case 3D
                    ' The distinct count ignores the where attribute. Without a RowFilter it reads
                    ' every row of the table. With one, it reads only the filtered view, and
                    ' ToTable(True, ...) already keeps one row per distinct value.
                    If dtGrade.DefaultView.RowFilter = "" Then
                        Dim MyDs2 As IEnumerable(Of Object) = (From P In dtGrade Select P.Field(Of Object)(colTag)).Distinct
                        RowTotal.Cells(colTag).Value = Decimal.Round(MyDs2.Count, 0, MidpointRounding.AwayFromZero)
                    Else
                        Dim MyDs2 As IEnumerable(Of DataRow) = dtGrade.DefaultView.ToTable(True, colTag).AsEnumerable.Distinct
                        RowTotal.Cells(colTag).Value = Decimal.Round(MyDs2.Count, 0, MidpointRounding.AwayFromZero)
                    End If
            End Select
        Next
        Return 1
    End Function
    ''' <summary>
    ''' Creates one grid column per child element of the column definition, in element order, and
    ''' stores each element, updated with format details, as that column's header tag. SElem may be
    ''' an XElement, a List(Of XElement), or a string handed to DGCodes.OpenXElement. Columns are
    ''' addressed by position cont, so the grid must start without columns. Returns True when at
    ''' least one element was read.
    ''' </summary>
    Function XmlDGV(ByVal obGrade As DataGridView, ByVal SElem As Object, ByVal Mov As Integer, ByVal NoSort As DataGridViewColumnSortMode, Optional ByVal UseNotify As Integer = 0) As Boolean
        Dim cont As Integer = 0
        Dim Result As Boolean = False
        Dim Elems As XElement
        Dim pNodes As Comercial.Nodes
        If TypeOf (SElem) Is XElement Then
            Elems = SElem
            ' SElem is cleared when an element is passed directly; the test further down uses this
            ' so that the mcve attribute is added only for definitions that arrived as a string.
            SElem = Nothing
        ElseIf TypeOf (SElem) Is List(Of XElement) Then
            Elems = SElem
            SElem = Nothing
        Else
            Elems = DGCodes.OpenXElement(CStr(SElem))
        End If
        If Elems Is Nothing Then Return Result
        Dim X As XAttribute
        pNodes = New Comercial.Nodes
        For Each ELe As XElement In Elems.Elements
            Result = True
            ' Width comes from the width attribute, or from notifybw when UseNotify is not 0.
            Dim dlargura As Decimal = IIf(UseNotify = 0, ELe.@width, Val(ELe.@notifybw))
            X = New XAttribute("mcve", "")
            With obGrade
                Select Case ELe.@vbtype.ToLower
                    Case "checkbox"
                        Dim myColumn As New DataGridViewCheckBoxColumn
                        myColumn.Name = ELe.@datafield
                        ' Check box columns get only their name here; caption, width and alignment
                        ' come from the shared block below.
                        .Columns.Add(myColumn)
                    Case Else
                        .Columns.Add(ELe.@datafield, ELe.@caption)
                        CType(.Columns.Item(cont), DataGridViewTextBoxColumn).MaxInputLength = Val(ELe.@tamanho)
                        ' The decimal count resolved by GetNodeDecimal for Mov replaces the
                        ' element's decimal attribute. The saved tag, and the rounding in
                        ' SumDGVDataSource that reads it, then use the resolved count.
                        Dim nDec As Decimal = pNodes.GetNodeDecimal(Mov, ELe.@decimal)
                        ELe.@decimal = nDec
                        Select Case ELe.@vbtype.ToLower
                            Case "double", "decimal", "number"
                                .Columns.Item(cont).ValueType = GetType(Decimal)
                                ' With nDec 2 the format is "N2". The unformat value '.' travels
                                ' in the tag and is handed to ClearString and SelectValue when the
                                ' displayed value is read back.
                                ELe.@formato = "N" & nDec
                                ELe.@unformat = "."
                            Case "integer"
                                .Columns.Item(cont).ValueType = GetType(Integer)
                                ' An integer column keeps a format given in the definition and
                                ' gets N0 only when none was set.
                                If ELe.@formato = "" Then
                                    ELe.@formato = "N0"
                                    ELe.@unformat = "."
                                End If
                            Case "float"
                                .Columns.Item(cont).ValueType = GetType(String)
                            Case "date"
                                .Columns.Item(cont).ValueType = GetType(Date)
                            Case "char"
                                .Columns.Item(cont).ValueType = GetType(Char)
                            Case "checkbox"
                                .Columns.Item(cont).ValueType = GetType(Boolean)
                            Case Else
                                .Columns.Item(cont).ValueType = GetType(String)
                        End Select
                        .Columns.Item(cont).DefaultCellStyle.Format = ELe.@formato
                End Select
                With .Columns.Item(cont)
                    .SortMode = NoSort
                    ' A column is shown only when its width is a positive whole number. 80 shows
                    ' it 80 wide, 0 hides it, and 80.5 hides it while still setting its width to
                    ' 80.
                    .Visible = dlargura - CInt(dlargura) = 0 And dlargura > 0
                    .Width = dlargura
                    .HeaderText = ELe.@caption
                    ' alinha '0', an empty value or a missing attribute aligns left; '1' aligns
                    ' right and '2' centers. Any other value keeps the default alignment.
                    Select Case ELe.@alinha
                        Case "0", ""
                            .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                        Case "1"
                            .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                        Case "2"
                            .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                            .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    End Select
                End With
                ' mcve holds "V " for a visible column and two spaces for a hidden one.
                If Not SElem Is Nothing Then
                    X.Value = IIf(.Columns(cont).Visible, "V", " ") & " "
                    ELe.Add(X)
                End If
                ' The tag attribute is blanked and font removed before the element is serialized
                ' into HeaderCell.Tag. Every other method here parses that tag back with
                ' XElement.Parse.
                ELe.@tag = ""
                ElemDeleteAtrib(ELe)
                .Columns.Item(cont).HeaderCell.Tag = ELe.ToString
            End With
            cont += 1
        Next
        Return Result
    End Function
    ''' <summary>
    ''' Applies a column definition to a grid whose columns already exist. Elements are matched to
    ''' columns by datafield, and elements with no such column are ignored. Always returns True.
    ''' </summary>
    Function FMTDataSource(ByVal obGrade As DataGridView, ByVal Elems As XElement, ByVal Mov As Integer, ByVal NoSort As DataGridViewColumnSortMode, Optional ByVal UseNotify As Integer = 0) As Boolean
        FMTDataSource = True
        Dim cont As Integer = 0
        Dim cont2 As Integer = -1
        ' Every column is hidden first and given a minimal tag, so a column absent from the
        ' definition stays hidden but its tag still parses; its notify='0' matches no total in
        ' SumDGVDataSource. The caption attribute holds the column index.
        For Each col As DataGridViewColumn In obGrade.Columns
            col.Visible = False
            col.HeaderCell.Tag = "<row caption='" & col.Index & "' datafield='" & col.Name & "' notify='0' notifybw='0' nullvalue='1' insert=''/> "
        Next
        Dim pNodes As New Comercial.Nodes
        For Each ELe As XElement In Elems.Elements
            If obGrade.Columns(ELe.@datafield) IsNot Nothing Then
                ' cont2 counts only matched elements, so display order follows the definition.
                ' Elements A, X and B, with no column X, give A DisplayIndex 0 and B DisplayIndex
                ' 1.
                cont2 += 1
                Dim dlargura As Decimal = IIf(UseNotify = 0, ELe.@width, Val(ELe.@notifybw))
                Dim X As XAttribute = New XAttribute("mcve", "")
                With obGrade
                    ' cont is the matched column's own index, not a running position as in XmlDGV.
                    cont = .Columns.Item(ELe.@datafield).Index
                    Select Case ELe.@vbtype.ToLower
                        ' Check box columns keep their existing caption and type; only the shared
                        ' settings below apply to them.
                        Case "checkbox"
                        Case Else
                            .Columns.Item(cont).HeaderText = ELe.@caption
                            CType(.Columns.Item(cont), DataGridViewTextBoxColumn).MaxInputLength = Val(ELe.@tamanho)
                            Dim nDec As Decimal = pNodes.GetNodeDecimal(Mov, ELe.@decimal)
                            ELe.@decimal = nDec
                            Select Case ELe.@vbtype.ToLower
                                Case "double", "decimal", "number"
                                    .Columns.Item(cont).ValueType = GetType(Decimal)
                                    ELe.@formato = "N" & nDec
                                    ELe.@unformat = "."
                                Case "integer"
                                    .Columns.Item(cont).ValueType = GetType(Integer)
                                    If ELe.@formato = "" Then
                                        ELe.@formato = "N0"
                                        ELe.@unformat = "."
                                    End If
                                Case "float"
                                    .Columns.Item(cont).ValueType = GetType(String)
                                Case "date"
                                    .Columns.Item(cont).ValueType = GetType(Date)
                                Case "char"
                                    .Columns.Item(cont).ValueType = GetType(Char)
                                Case "checkbox"
                                    .Columns.Item(cont).ValueType = GetType(Boolean)
                                Case Else
                                    .Columns.Item(cont).ValueType = GetType(String)
                            End Select
                            .Columns.Item(cont).DefaultCellStyle.Format = ELe.@formato
                    End Select
                    With .Columns.Item(cont)
                        .SortMode = NoSort
                        .Visible = (dlargura - CInt(dlargura) = 0 And dlargura > 0)
                        .Width = CInt(dlargura)
                        .HeaderText = ELe.@caption
                        .DisplayIndex = cont2
                        Select Case ELe.@alinha
                            Case "0", ""
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                            Case "1"
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            Case "2"
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        End Select
                    End With
                    X.Value = IIf(.Columns(cont).Visible, "V", " ") & " "
                    ' mcve is added only when missing, so the same definition can be applied
                    ' again. Adding a second attribute of that name to the element would throw.
                    If ELe.@mcve Is Nothing Then ELe.Add(X)
                    ELe.@tag = ""
                    ElemDeleteAtrib(ELe)
                    .Columns.Item(cont).HeaderCell.Tag = ELe.ToString
                End With
            End If
        Next
        Return FMTDataSource
    End Function
    ''' <summary>
    ''' Re-applies decimal counts to columns flagged in notify. A notify containing U takes
    ''' curDec.Unitario places; otherwise one containing T takes curDec.Total; other columns keep
    ''' their format. With curDec.Unitario at 3, a U column gets decimal 3 and format N3, and "UT"
    ''' takes Unitario because U is tested first. The tag and format are written to the same-named
    ''' column of DGVCols.
    ''' </summary>
    Sub OfColsFormat(ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal DGVCols As DataGridViewColumnCollection)
        Dim Elem As XElement
        For Each col As DataGridViewColumn In Cols
            Elem = XElement.Parse(col.HeaderCell.Tag)
            Select Case True
                Case Elem.@notify.Contains("U")
                    Elem.@decimal = curDec.Unitario
                    Elem.@formato = "N" & curDec.Unitario
                Case Elem.@notify.Contains("T")
                    Elem.@decimal = curDec.Total
                    Elem.@formato = "N" & curDec.Total
            End Select
            DGVCols.Item(col.Name).HeaderCell.Tag = Elem.ToString
            DGVCols.Item(col.Name).DefaultCellStyle.Format = Elem.@formato
        Next
    End Sub
    ''' <summary>
    ''' Creates or configures grid columns from form controls whose Tag holds the column's XML. Each
    ''' CheckBox, TextBox or Label becomes one column in the order given; other controls are
    ''' skipped. With AddCol 1 the columns are added. With any other value the grid must already
    ''' hold them at positions 0, 1, and so on, in the same order, since they are found by position.
    ''' Returns True whenever Ctrls is not empty.
    ''' </summary>
    Function CtrlsDGV(ByVal obGrade As DataGridView, ByVal Ctrls As IEnumerable(Of Control), ByVal NoSort As DataGridViewColumnSortMode, Optional ByVal AddCol As Integer = 1) As Boolean
        Dim cont As Integer = 0
        CtrlsDGV = False
        For Each ctl As Control In Ctrls
            CtrlsDGV = True
            Dim AddCond As Boolean = True
            Dim txtAlign As Integer = 0
            Dim Elem As XElement = XElement.Parse(ctl.Tag)
            ' Width comes from notifybw only, and the whole-number rule used in XmlDGV decides
            ' visibility.
            Dim dlargura As Decimal = Val(Elem.@notifybw)
            With obGrade
                ' Or-ing the three TypeOf tests gives True for accepted control kinds. Any other
                ' control falls to Case Else, adds no column and does not advance cont.
                Select Case TypeOf (ctl) Is CheckBox Or TypeOf (ctl) Is TextBox Or TypeOf (ctl) Is Label
                    Case True
                        Select Case True
                            Case TypeOf (ctl) Is CheckBox
                                Dim myColumn As New DataGridViewCheckBoxColumn
                                myColumn.Name = ctl.Name
                                If AddCol = 1 Then .Columns.Add(myColumn)
                                .Columns.Item(cont).ValueType = GetType(Boolean)
                                txtAlign = CInt(CType(ctl, CheckBox).CheckAlign)
                            Case TypeOf (ctl) Is TextBox
                                If AddCol = 1 Then .Columns.Add(ctl.Name, Elem.@caption)
                                CType(.Columns.Item(cont), DataGridViewTextBoxColumn).MaxInputLength = CType(ctl, TextBox).MaxLength
                                Dim nDec As Decimal = Elem.@decimal
                                txtAlign = CInt(CType(ctl, TextBox).TextAlign)
                                Select Case Elem.@vbtype.ToLower
                                    ' Unlike XmlDGV, float is treated here as a decimal number.
                                    Case "double", "decimal", "float", "number"
                                        .Columns.Item(cont).ValueType = GetType(Decimal)
                                        Elem.@formato = "N" & nDec
                                        Elem.@unformat = "."
                                    Case "integer"
                                        .Columns.Item(cont).ValueType = GetType(Integer)
                                        If Elem.@formato = "" Then
                                            Elem.@formato = "N0"
                                            Elem.@unformat = "."
                                        End If
                                    Case "date"
                                        .Columns.Item(cont).ValueType = GetType(Date)
                                    Case "char"
                                        .Columns.Item(cont).ValueType = GetType(Char)
                                    Case "checkbox"
                                        .Columns.Item(cont).ValueType = GetType(Boolean)
                                    Case Else
                                        .Columns.Item(cont).ValueType = GetType(String)
                                End Select
                                .Columns.Item(cont).DefaultCellStyle.Format = Elem.@formato
                            Case TypeOf (ctl) Is Label
                                If AddCol = 1 Then .Columns.Add(ctl.Name, Elem.@caption)
                                CType(.Columns.Item(cont), DataGridViewTextBoxColumn).MaxInputLength = 0
                                ' A Label at TopLeft (1) is mapped to 16 so it aligns left. Left
                                ' as 1, it would fall into the right-aligned case that serves a
                                ' TextBox's Right value.
                                txtAlign = If(CType(ctl, Label).TextAlign = ContentAlignment.TopLeft, 16, CInt(CType(ctl, Label).TextAlign))
                                .Columns.Item(cont).DefaultCellStyle.Format = Elem.@formato
                        End Select
                    Case Else
                        AddCond = False
                End Select
                If AddCond Then
                    With .Columns.Item(cont)
                        .SortMode = NoSort
                        .Visible = dlargura - CInt(dlargura) = 0 And dlargura > 0
                        .Width = dlargura
                        .HeaderText = Elem.@caption
                        'ALINHAMENTO: 	8 = Topcenter, 128 = bottomcenter, 32 = MiddleCenter                             16 = topJustify (Esq), 0 = topRight (Dir) 1=TopLeft (Esq)         64 = rightmiddleJustify (Dir) 1=Left
                        Select Case txtAlign
                            ' A TextBox gives HorizontalAlignment (Left 0, Right 1, Center 2),
                            ' while a CheckBox or Label gives ContentAlignment (MiddleLeft 16,
                            ' MiddleCenter 32, MiddleRight 64), so both kinds share these cases.
                            ' Values not listed, such as TopRight 4, keep the default alignment.
                            Case 16, 0
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                            Case 1, 64
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            Case 2, 32
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        End Select
                    End With
                    .Columns.Item(cont).HeaderCell.Tag = Elem.ToString
                    ' cont advances only for accepted controls, so it always equals the number of
                    ' columns produced so far.
                    cont += 1
                End If
            End With
        Next
    End Function
    ''' <summary>
    ''' Configures existing columns named after the controls. Every column is hidden first. Each
    ''' CheckBox or TextBox in Ctrls then shows and formats its column, and Labels and other
    ''' controls are skipped. A column named after each accepted control must exist.
    ''' </summary>
    Sub CtrlsDSource(ByVal obGrade As DataGridView, ByVal Ctrls As IEnumerable(Of Control), ByVal NoSort As DataGridViewColumnSortMode)
        Dim cont As Integer = 0
        For Each Col As DataGridViewColumn In obGrade.Columns
            Col.Visible = False
        Next
        For Each ctl As Control In Ctrls
            Dim AddCond As Boolean = True
            Dim txtAlign As Integer = 0
            Dim Elem As XElement = XElement.Parse(ctl.Tag)
            Dim ctlName As String = ctl.Name
            Dim dlargura As Decimal = Val(Elem.@notifybw)
            With obGrade
                ' Labels are not accepted here, unlike in CtrlsDGV.
                Select Case TypeOf (ctl) Is CheckBox Or TypeOf (ctl) Is TextBox
                    Case True
                        Select Case True
                            Case TypeOf (ctl) Is CheckBox
                                ' A check box column takes only its alignment plus the shared
                                ' settings below.
                                txtAlign = CInt(CType(ctl, CheckBox).CheckAlign)
                            Case TypeOf (ctl) Is TextBox
                                CType(.Columns.Item(ctlName), DataGridViewTextBoxColumn).MaxInputLength = CType(ctl, TextBox).MaxLength
                                Dim nDec As Decimal = Elem.@decimal
                                txtAlign = CInt(CType(ctl, TextBox).TextAlign)
                                Select Case Elem.@vbtype.ToLower
                                    Case "double", "decimal", "float", "number"
                                        .Columns.Item(ctlName).ValueType = GetType(Decimal)
                                        Elem.@formato = "N" & nDec
                                        Elem.@unformat = "."
                                    Case "integer"
                                        .Columns.Item(ctlName).ValueType = GetType(Integer)
                                        If Elem.@formato = "" Then
                                            Elem.@formato = "N0"
                                            Elem.@unformat = "."
                                        End If
                                    Case "date"
                                        .Columns.Item(ctlName).ValueType = GetType(Date)
                                    Case "char"
                                        .Columns.Item(ctlName).ValueType = GetType(Char)
                                    Case "checkbox"
                                        .Columns.Item(ctlName).ValueType = GetType(Boolean)
                                    Case Else
                                        .Columns.Item(ctlName).ValueType = GetType(String)
                                End Select
                                .Columns.Item(ctlName).DefaultCellStyle.Format = Elem.@formato
                        End Select
                    Case Else
                        AddCond = False
                End Select
                If AddCond Then
                    With .Columns.Item(ctlName)
                        .SortMode = NoSort
                        .Visible = dlargura - CInt(dlargura) = 0 And dlargura > 0
                        .Width = dlargura
                        .HeaderText = Elem.@caption
                        ' cont is the display position among accepted controls, so visible columns
                        ' follow the order of Ctrls.
                        .DisplayIndex = cont
                        'ALINHAMENTO: 	8 = Topcenter, 128 = bottomcenter, 32 = MiddleCenter                             16 = topJustify (Esq), 0 = topRight (Dir) 1=TopLeft (Esq)         64 = rightmiddleJustify (Dir) 1=Left
                        Select Case txtAlign
                            Case 16, 0
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                            Case 1, 64
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                            Case 2, 32
                                .HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                                .DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                        End Select
                    End With
                    .Columns.Item(ctlName).HeaderCell.Tag = Elem.ToString
                    cont += 1
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Decides whether an empty edit is allowed, and may replace it with the column's default. With
    ''' nullvalue '0', empty or missing, it returns whether EditValue is non-empty, so an empty cell
    ''' is rejected. With nullvalue '1' it accepts and sets EditValue: 'null' or 'empty' give "",
    ''' 'now' gives today's short date, and anything else gives the default text with trailing
    ''' apostrophes removed ("'ABC'" gives "'ABC"). Other nullvalue values accept without change.
    ''' </summary>
    Private Function NullOrEmpty(ByRef EditValue As String, ByVal Ele As XElement) As Boolean
        NullOrEmpty = True
        Dim nullvalue As String = Ele.@nullvalue
        If nullvalue = "0" OrElse nullvalue = "" Then
            NullOrEmpty = EditValue <> ""
        ElseIf nullvalue = "1" Then
            ' The caller passes EditingControl.Text ByRef, and VB copies the new value back into
            ' the property, so the default appears in the editor.
            Select Case Ele.@defaultvalue.ToLower
                Case "null", "empty"
                    EditValue = ""
                Case "now", "now()"
                    EditValue = Now.ToShortDateString
                Case Else
                    EditValue = Ele.@defaultvalue.TrimEnd("'")
            End Select
        End If
    End Function
    ''' <summary>
    ''' Checks an edited value against the column type and the previous value. It returns 0 to
    ''' reject, 1 to accept a changed value, and 2 to report the value unchanged, which makes the
    ''' caller skip callbacks. EditValue may be rewritten for dates.
    ''' </summary>
    Private Function VDCellValue(ByRef EditValue As String, ByVal OldValue As String, ByVal Ele As XElement) As Integer
        VDCellValue = 1
        Select Case Ele.@vbtype.ToLower
            ' Non-numeric text is rejected. Zero is rejected unless defaultvalue is exactly
            ' "0,00". "float" and "number" columns are not listed here and fall to the plain text
            ' comparison below.
            Case "double", "decimal", "integer"
                Dim oldDecimal As Decimal = 0D
                Decimal.TryParse(OldValue, oldDecimal)
                If Not IsNumeric(EditValue) Then
                    VDCellValue = 0
                ElseIf Convert.ToDecimal(EditValue) = 0D And Ele.@defaultvalue <> "0,00" Then
                    VDCellValue = 0
                ElseIf Convert.ToDecimal(EditValue) = oldDecimal Then
                    VDCellValue = 2
                End If
            Case "date"
                Dim Vl As String
                Try
                    ' The text, minus unformat characters, is passed through FormataDados. If the
                    ' result is a date, EditValue is rewritten in the column's format; otherwise
                    ' it is cleared and rejected. Any exception also rejects the value.
                    Vl = Aplicacao.FormataDados(EditValue.Replace(Ele.@unformat, ""), Ele.@formato, Ele.@vbtype, 0)
                    If IsDate(Vl) Then
                        Dim dt As Date = Vl
                        EditValue = dt.ToString(Ele.@formato)
                    Else
                        EditValue = ""
                        VDCellValue = 0
                    End If
                Catch ex As Exception
                    VDCellValue = 0
                End Try
            Case Else
                ' Other types compare text only: identical text returns 2 and anything else
                ' returns 1.
                If OldValue = EditValue Then VDCellValue = 2
        End Select
    End Function
    ''' <summary>
    ''' Runs the column's validation for the current cell on demand and moves to the next cell when
    ''' the value passes. Returns True when the value was rejected or an error occurred, so the
    ''' caller can keep focus in the cell.
    ''' </summary>
    Function CellTabEnter(ByVal curCell As DataGridViewCell, ByVal e As KeyEventArgs) As Boolean
        CellTabEnter = False
        Dim colIndex As Integer = -1
        Dim OldEle As XElement = Nothing
        Try
            With curCell.DataGridView
                colIndex = .CurrentCell.ColumnIndex
                OldEle = XElement.Parse(.Columns(colIndex).HeaderCell.Tag)
                ' The validating event arguments have no public constructor. The first non-public
                ' instance constructor is invoked with column index, row index and current value,
                ' which relies on that constructor taking those three values.
                Dim Constructor As Reflection.ConstructorInfo = GetType(DataGridViewCellValidatingEventArgs).GetConstructors(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)(0)
                Dim Args As DataGridViewCellValidatingEventArgs = Constructor.Invoke(New Object() {colIndex, .CurrentRow.Index, .CurrentCell.Value})
                ' curCell is passed as sender, so it must be a check box or text box cell for
                ' CellValidating to find its grid.
                CellValidating(curCell, Args)

                Dim Elem As XElement = XElement.Parse(.Columns(colIndex).HeaderCell.Tag)
                ExitCell(Elem, curCell, Args.Cancel)
                CellTabEnter = Args.Cancel
                ' The saved tag is put back, discarding any changes the callbacks wrote into the
                ' header tag during this pass.
                .Columns(colIndex).HeaderCell.Tag = OldEle.ToString
            End With
        Catch ex As Exception
            ' On any failure the tag is also restored, the error is shown, and True is returned as
            ' if the value were rejected.
            If OldEle IsNot Nothing Then curCell.DataGridView.Columns(colIndex).HeaderCell.Tag = OldEle.ToString
            CellTabEnter = True
            MessageBox.Show(ex.Message, "Validação de Dados", MessageBoxButtons.OK)
        End Try
    End Function
    ' Mono's EndEdit raises CellValidating again before it commits; .NET's does not come back here.
    Private Shared EndEditing As Boolean
    ''' <summary>
    ''' Validates an edited cell using its header tag. On success it commits the edit; on failure it
    ''' restores the previous text and keeps the user in the cell through e.Cancel. It does nothing
    ''' when Mula.key is Keys.Down, while EndEditing is set, or when no editor is open. It handles
    ''' three cases: empty text, unchanged text, and a changed value checked by VDCellValue.
    ''' </summary>
    Sub CellValidating(ByVal sender As Object, ByVal e As DataGridViewCellValidatingEventArgs)
        If Mula.key = Keys.Down Or EndEditing Then Exit Sub
        Dim objGrade As DataGridView
        Select Case True
            Case TypeOf (sender) Is DataGridView
                objGrade = CType(sender, DataGridView)
            Case TypeOf (sender) Is DataGridViewCheckBoxCell
                objGrade = CType(sender, DataGridViewCheckBoxCell).DataGridView
            Case Else
                ' Any other sender is cast to a text box cell, which throws for other types.
                objGrade = CType(sender, DataGridViewTextBoxCell).DataGridView
        End Select
        With objGrade
            If .EditingControl Is Nothing Then Exit Sub
            Dim intRow As Integer = e.RowIndex
            Dim Elem As XElement = XElement.Parse(.Columns(e.ColumnIndex).HeaderCell.Tag)
            ' OldValue is the displayed value with unformat characters removed. It matches the
            ' editor text that EditControl cleaned the same way, so an untouched cell compares
            ' equal below.
            Dim OldValue As String = Aplicacao.ClearString(CStr(.CurrentCell.FormattedValue), Elem.@unformat)
            Select Case True
                Case .EditingControl.Text = ""
                    ' With callfunctionx set, an empty cell is judged by that method of the parent
                    ' form. The method is found by name, ignoring case, among non-public instance
                    ' methods, and is called with the current cell and the tag element; a True
                    ' result accepts.
                    If Elem.@callfunctionx <> "" Then
                        Try
                            Dim KeyAnt As Integer = Mula.key
                            e.Cancel = Not objGrade.Parent.GetType().InvokeMember(Elem.@callfunctionx,
                                                                                Reflection.BindingFlags.IgnoreCase _
                                                                                Or Reflection.BindingFlags.Instance _
                                                                                Or Reflection.BindingFlags.NonPublic _
                                                                                Or Reflection.BindingFlags.InvokeMethod,
                                                                                Nothing, objGrade.Parent, New Object() {.CurrentCell, Elem})
                            ' When the callback leaves Mula.key at Enter, the element, which the
                            ' callback may have changed, is saved back to the header tag.
                            If Mula.key = Keys.Enter Then .Columns(.CurrentCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
                            If Not e.Cancel Then
                                ' After acceptance, a key of -1 set by the callback restores the
                                ' key held before the call, so Tab stays Tab. Any other key is
                                ' reset to 0.
                                Mula.key = IIf(Mula.key = -1, KeyAnt, 0)
                                Exit Sub
                            End If
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, "Validação de Dados", MessageBoxButtons.OK)
                            e.Cancel = True
                        End Try
                    Else
                        ' Without callfunctionx, NullOrEmpty decides, and it may put the column
                        ' default into the editor.
                        e.Cancel = Not NullOrEmpty(.EditingControl.Text, Elem)
                        If Not e.Cancel Then
                            Mula.key = 0
                            Exit Sub
                        End If
                    End If
                ' Unchanged text leaves without running VDCellValue or any callback.
                Case .EditingControl.Text = OldValue
                    Mula.key = IIf(.EditingControl.Text = "", 0, Mula.key)
                    Exit Sub
                Case Else
                    Select Case VDCellValue(.EditingControl.Text, OldValue, Elem)
                        Case 1
                            e.Cancel = False
                        Case 0
                            e.Cancel = True
                        Case 2
                            Exit Sub
                    End Select
            End Select
            ' Only a changed value accepted by VDCellValue reaches here with Cancel False, so
            ' callfunction never runs for an empty or unchanged cell. A False result from it
            ' rejects the value.
            If Not e.Cancel AndAlso Elem.@callfunction <> "" Then
                Try
                    e.Cancel = Not objGrade.Parent.GetType().InvokeMember(Elem.@callfunction,
                                                                        Reflection.BindingFlags.IgnoreCase _
                                                                        Or Reflection.BindingFlags.Instance _
                                                                        Or Reflection.BindingFlags.NonPublic _
                                                                        Or Reflection.BindingFlags.InvokeMethod,
                                                                        Nothing, objGrade.Parent, New Object() {.CurrentCell, Elem})
                    ' The element is saved back whether or not the callback accepted, unlike
                    ' callfunctionx, which saves only on Enter.
                    .Columns(.CurrentCell.ColumnIndex).HeaderCell.Tag = Elem.ToString
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Validação de Dados", MessageBoxButtons.OK)
                    e.Cancel = True
                End Try
            End If
            If Not e.Cancel Then
                ' The flag is set first so that any CellValidating raised from within EndEdit
                ' returns at once instead of validating again.
                EndEditing = True
                Try
                    .EndEdit()
                Finally
                    EndEditing = False
                End Try
            Else
                ' On rejection the previous text is restored and selected. The casts assume the
                ' editor is a TextBox.
                CType(.EditingControl, TextBox).ClearUndo()
                .EditingControl.Text = OldValue
                CType(.EditingControl, TextBox).SelectionLength = OldValue.Length
                .EditingControl.Focus()
            End If
        End With
    End Sub
    ''' <summary>
    ''' Moves focus after a value was accepted; with ecancel True it only resets shared state. The
    ''' target column is focusfound, or else the visible column after the current one, wrapping to
    ''' the first. When the target is the current column the row advances, and the row after the
    ''' last wraps to row 0. With 3 rows, one visible column and the cursor in row 2, rowoff is 3,
    ''' which equals RowCount, so row 0 is chosen.
    ''' </summary>
    Sub ExitCell(ByVal Elem As XElement, ByVal curcell As DataGridViewCell, ByVal ecancel As Boolean)
        Dim FocusTo As String = Elem.@focusfound
        If Not ecancel Then
            Dim ColNext As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(curcell.DataGridView).SkipWhile(Function(c) c.Index <> curcell.ColumnIndex).Skip(1).FirstOrDefault
            If ColNext Is Nothing Then ColNext = MeGrid.Grid.VisibleColumnsOf(curcell.DataGridView).FirstOrDefault
            If FocusTo = "" Then FocusTo = ColNext.Name.ToLower
            Dim rowoff As Integer = IIf(FocusTo.ToLower = curcell.OwningColumn.Name.ToLower, curcell.RowIndex + 1, curcell.RowIndex)
            If rowoff = curcell.DataGridView.RowCount Then
                ActiveCell(curcell.DataGridView, 0, ColNext.Name)
            Else
                ActiveCell(curcell.DataGridView, rowoff, FocusTo)
            End If
        End If
        ' These are set on both paths, whether or not the value was accepted.
        Mula.Sucesso = True
        Mula.key = 0
    End Sub
    ''' <summary>
    ''' Prepares the text editor when editing starts. It sets upper casing when the tag's ucase is
    ''' 'upper' and normal casing otherwise, and it cleans the editor text of unformat characters.
    ''' </summary>
    Sub EditControl(ByVal sender As Object, ByVal e As DataGridViewEditingControlShowingEventArgs)
        Dim Foco As Point = CType(sender, DataGridView).CurrentCellAddress
        Dim Elem As XElement = XElement.Parse(CType(sender, DataGridView).Columns(Foco.X).HeaderCell.Tag)
        If Elem.@ucase.ToLower = "upper" Then
            CType(e.Control, TextBox).CharacterCasing = CharacterCasing.Upper
        Else
            CType(e.Control, TextBox).CharacterCasing = CharacterCasing.Normal
        End If
        Dim dgc As DataGridViewCell = CType(sender, DataGridView).Rows(Foco.Y).Cells(Foco.X)
        ' Cells with no value are left alone. CellValidating cleans the displayed value the same
        ' way, so unchanged text still compares equal.
        If Not dgc.Value Is Nothing Then e.Control.Text = Aplicacao.ClearString(e.Control.Text, Elem.@unformat)
    End Sub
    ''' <summary>
    ''' Handles entry into a cell: it scrolls the cell into view and moves the highlight. When the
    ''' grid's tag sets notifybw to 1, it also loads the column's type, size, decimals and browse
    ''' flag into Keyb.Num and calls the column's prevalidated method on the parent form. Header-row
    ''' events (RowIndex -1) are ignored. The grid's Tag must parse as XML.
    ''' </summary>
    Sub CellEnter(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex < 0 Then Exit Sub
        With CType(sender, DataGridView)
            ' With cutOverflow True, the rectangle covers only the part on screen. Width 0 means
            ' the column is off screen, and a width different from the full one means it is cut,
            ' for example 40 of 100 pixels shown. Either case scrolls right by the column's full
            ' width.
            If CType(sender.GetColumnDisplayRectangle(e.ColumnIndex, True).Width = 0 Or Not sender.GetColumnDisplayRectangle(e.ColumnIndex, False).Width = sender.GetColumnDisplayRectangle(e.ColumnIndex, True).Width, Boolean) Then
                sender.HorizontalScrollingOffset = sender.HorizontalScrollingOffset + sender.Columns(e.ColumnIndex).Width
            End If
            ' SingleOrDefault expects at most one horizontal scroll bar among the grid's child
            ' controls. HS is used only when the first visible column is entered.
            Dim HS As HScrollBar = .Controls.OfType(Of HScrollBar).SingleOrDefault
            Dim FirstVisibleCol As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(sender).FirstOrDefault
            Dim FirstDisplayedCol As DataGridViewColumn = sender.Columns.GetFirstColumn(DataGridViewElementStates.Displayed, DataGridViewElementStates.None)
            Dim FirstColIndex As Integer = FirstVisibleCol.Index
            If FirstDisplayedCol IsNot Nothing Then FirstColIndex = FirstDisplayedCol.Index
            ' The cell of the first displayed column, or of the first visible column when none is
            ' displayed, gets the default selection colors back. The entered cell takes the
            ' alternating rows' selection colors as its highlight, which CellLeave undoes.
            .Rows.Item(e.RowIndex).Cells(FirstColIndex).Style.SelectionBackColor = .DefaultCellStyle.SelectionBackColor
            .Rows.Item(e.RowIndex).Cells(FirstColIndex).Style.SelectionForeColor = .DefaultCellStyle.SelectionForeColor

            .Rows.Item(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = .AlternatingRowsDefaultCellStyle.SelectionBackColor
            .Rows.Item(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionForeColor = .AlternatingRowsDefaultCellStyle.SelectionForeColor

            Dim ElemFicha As XElement = XElement.Parse(CType(.Tag, String))
            Dim NomeCol As String = CType(sender, DataGridView).Columns.Item(e.ColumnIndex).Name.ToLower
            ' Entering the first visible column scrolls fully left.
            If NomeCol = FirstVisibleCol.Name.ToLower Then .HorizontalScrollingOffset = HS.Minimum
            If Val(ElemFicha.@notifybw) = 1 Then
                Dim ElemCol As XElement = XElement.Parse(CType(sender, DataGridView).Columns.Item(e.ColumnIndex).HeaderCell.Tag)
                Keyb.Num.Tipo = ElemCol.@vbtype.ToLower
                Keyb.Num.Tam = Val(ElemCol.@tamanho)
                Keyb.Num.Dec = Val(ElemCol.@decimal)
                Keyb.Num.Brw = ElemCol.@browse <> ""
                If ElemCol.@prevalidated <> "" Then
                    Try
                        ' Exceptions from the callback are shown and not rethrown, so entering the
                        ' cell still completes.
                        sender.Parent.GetType().InvokeMember(ElemCol.@prevalidated,
                                                               Reflection.BindingFlags.IgnoreCase _
                                                               Or Reflection.BindingFlags.Instance _
                                                               Or Reflection.BindingFlags.NonPublic _
                                                               Or Reflection.BindingFlags.InvokeMethod,
                                                               Nothing, sender.Parent, New Object() {.CurrentRow.Cells(e.ColumnIndex), ElemCol})
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK)
                    End Try
                End If
            End If
        End With
    End Sub
    ''' <summary>
    ''' Restores the default selection colors on the cell being left, undoing the highlight set by
    ''' CellEnter.
    ''' </summary>
    Sub CellLeave(ByVal sender As DataGridView, ByVal e As DataGridViewCellEventArgs)
        With sender
            .Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionBackColor = .DefaultCellStyle.SelectionBackColor
            .Rows(e.RowIndex).Cells(e.ColumnIndex).Style.SelectionForeColor = .DefaultCellStyle.SelectionForeColor
        End With
    End Sub
    ''' <summary>
    ''' After normal painting, draws a border in the selection color inside each selected cell and
    ''' marks the paint handled. nH is 1 when column headers are shown and 0 otherwise, since -True
    ''' is 1 in VB.
    ''' </summary>
    Sub CellPainting(ByVal sender As DataGridView, ByVal e As DataGridViewCellPaintingEventArgs)
        Dim nH As Integer = Math.Abs(-sender.ColumnHeadersVisible)
        Dim PW As Integer = 1
        ' In row 0 without headers, the border starts one pixel lower and is one pixel shorter,
        ' keeping it off the grid's top edge; with headers, row 0 uses the offsets of every other
        ' row. For bounds at (10, 20), sized 100 by 22, in row 5, the rectangle is at (11, 21),
        ' sized 97 by 19.
        Dim PY As Integer = IIf(e.RowIndex = 0, 2 - nH, 1)
        Dim PH As Integer = 3
        Dim Ph1 As Integer = IIf(e.RowIndex = 0, 4 - nH, 3)
        Dim PenW As Integer = 2
        If (e.State And DataGridViewElementStates.Selected) = DataGridViewElementStates.Selected Then
            e.Paint(e.CellBounds, DataGridViewPaintParts.All)
            Using selectionBorderPen As New Pen(sender.DefaultCellStyle.SelectionBackColor, PenW)
                e.Graphics.DrawRectangle(selectionBorderPen, e.CellBounds.X + PW, e.CellBounds.Y + PY,
                                         e.CellBounds.Width - PH, e.CellBounds.Height - Ph1)
            End Using
            e.Handled = True
        End If
    End Sub
    ''' <summary>
    ''' On a double click in a data row, calls the parent form's method named by the column's
    ''' actioncol, passing the current cell and the tag element. Unlike the other callbacks, this
    ''' one also finds public methods, and its exceptions are not caught here.
    ''' </summary>
    Sub CellDoubleClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs)
        If e.RowIndex > -1 Then
            Dim Elem As XElement = XElement.Parse(DirectCast(sender, DataGridView).Columns(e.ColumnIndex).HeaderCell.Tag)
            If Elem.@actioncol <> "" Then
                Dim curcell As DataGridViewCell = CType(sender, DataGridView).CurrentCell
                sender.Parent.GetType().InvokeMember(Elem.@actioncol,
                                     Reflection.BindingFlags.IgnoreCase _
                                     Or Reflection.BindingFlags.Instance _
                                     Or Reflection.BindingFlags.Public _
                                     Or Reflection.BindingFlags.NonPublic _
                                     Or Reflection.BindingFlags.InvokeMethod,
                                     Nothing, sender.Parent, New Object() {curcell, Elem})
            End If
        End If
    End Sub
    ''' <summary>
    ''' Detaches every handler of one DataGridView event. Evento names the non-public static field
    ''' that holds the event's key, matched ignoring case. The key's combined delegate is read from
    ''' the control's non-public Events list and removed as a whole. A name matching no field leaves
    ''' keyCellClick Nothing, and the call fails.
    ''' </summary>
    Sub DGVRemoveEvent(ByVal DGV As DataGridView, ByVal Evento As String)
        Dim keyCellClick As Reflection.FieldInfo = GetType(DataGridView).GetField(Evento,
                                                 Reflection.BindingFlags.Static _
                                            Or Reflection.BindingFlags.IgnoreCase _
                                            Or Reflection.BindingFlags.NonPublic)
        Dim EvDoubleClick As Object = keyCellClick.GetValue(DGV)
        Dim EventPropert As Reflection.PropertyInfo = DGV.GetType().GetProperty(
                                "Events", Reflection.BindingFlags.Instance _
                                    Or Reflection.BindingFlags.NonPublic)
        Dim HandlerList As ComponentModel.EventHandlerList = EventPropert.GetValue(DGV, Nothing)
        HandlerList.RemoveHandler(EvDoubleClick, HandlerList.Item(EvDoubleClick))

    End Sub
    ''' <summary>
    ''' Commits a pending edit and moves the current cell to row RowFoco in column ColFoco. It then
    ''' focuses the grid and starts editing with the whole text selected, or selects the row when
    ''' the cell is read-only. A target column to the left of the current one is taken as a wrap to
    ''' the next row, overriding RowFoco. Any failure while moving the cell ends the method without
    ''' focusing.
    ''' </summary>
    Sub ActiveCell(ByVal ObGrade As DataGridView, ByVal RowFoco As Integer, ByVal ColFoco As String)
        With ObGrade
            If .IsCurrentCellDirty Then
                .EndEdit()
            End If
            Try
                If Not .CurrentCell Is Nothing Then
                    ' The row's Cells find a column whatever the case of its name; Mono's Columns(name) does not.
                    If .CurrentRow.Cells(ColFoco).ColumnIndex < .CurrentCell.ColumnIndex Then
                        ' From row 2, column 5, a target in column 1 moves to row 3, or to the
                        ' first visible row after it. If the last displayed row is 3 or less, that
                        ' last displayed row is used instead.
                        RowFoco = .CurrentRow.Index + 1
                        Dim nLastRow As Integer = .Rows.GetLastRow(DataGridViewElementStates.Displayed)
                        If nLastRow > RowFoco Then
                            If Not .Rows(RowFoco).Visible Then
                                Do While Not .Rows(RowFoco).Visible
                                    RowFoco += 1
                                Loop
                            End If
                        Else
                            RowFoco = nLastRow
                        End If
                        ' The scroll resets to the left, since the target lies in an earlier
                        ' column.
                        .HorizontalScrollingOffset = 0
                    End If

                End If
                .CurrentCell = .Rows(RowFoco).Cells(ColFoco)

            Catch ex As Exception
                ex = Nothing
                Exit Sub
            End Try
            .Focus()
            If Not .CurrentCell.ReadOnly Then
                If .EditingControl Is Nothing Then .BeginEdit(True)
                If Not TypeOf (.CurrentCell) Is DataGridViewCheckBoxCell Then
                    CType(.EditingControl, TextBox).SelectionStart = 0
                    CType(.EditingControl, TextBox).SelectionLength = CType(.EditingControl, TextBox).TextLength
                    .EditingControl.Focus()
                End If
            Else
                .Rows(RowFoco).Selected = True
            End If
        End With
    End Sub
    ''' <summary>
    ''' Copies the row's cells for Cols into dr, each under the tag's aliasins or else the grid
    ''' column's name. Returns "" on success. Otherwise it returns the message of the first failure,
    ''' which stops the copy with the earlier columns already written.
    ''' </summary>
    Function CellsDataRow(ByVal dgr As DataGridViewRow, ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal dr As DataRow) As String
        Dim MsgError As String = ""
        Dim ColumnX As String
        For Each Col As DataGridViewColumn In Cols
            Dim Elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
            ColumnX = IIf(Elem.@aliasins = "", Col.Name, Elem.@aliasins)
            Try
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        Dim Valor As String = CStr(dgr.Cells(Col.Index).EditedFormattedValue)
                        Dim DefaultValue As String = Elem.@defaultvalue
                        ' An empty displayed value takes the tag's defaultvalue. 'null' stores
                        ' DBNull, 'empty' an empty string, 'now' the current time in the column
                        ' format (dd/MM/yyyy gives today's date), and anything else the default
                        ' text as it is. A missing defaultvalue fails here and its message is
                        ' returned.
                        If Valor = "" Then
                            Select Case DefaultValue.ToLower
                                Case "null"
                                    dr(ColumnX) = DBNull.Value
                                Case "empty"
                                    dr(ColumnX) = ""
                                Case "now", "now()"
                                    dr(ColumnX) = Now.ToString(Col.DefaultCellStyle.Format)
                                Case Else
                                    dr(ColumnX) = DefaultValue
                            End Select
                        Else
                            ' A non-empty cell stores its raw Value, not the displayed text.
                            dr(ColumnX) = dgr.Cells(Col.Index).Value
                        End If
                    Case Else
                        ' Check box cells store 1 or 0, and a value that cannot be converted
                        ' stores 0.
                        Dim BoolValue As Integer = 0
                        Try
                            If Convert.ToBoolean(dgr.Cells(Col.Index).Value) Then BoolValue = 1
                        Catch ex As Exception
                            ex = Nothing
                        End Try
                        dr(ColumnX) = BoolValue
                End Select
            Catch ex As Exception
                MsgError = ex.Message
                Exit For
            End Try
        Next
        Return MsgError
    End Function
    ''' <summary>
    ''' Builds the SET list of an UPDATE from the row as "Col=value,Col=value", with names from
    ''' aliasins or the column. Text values go through SelectValue with the tag's datatype,
    ''' defaultvalue and unformat, using the apostrophe as quote; check boxes give 1 or 0. Audit 1
    ''' adds UserAlt and an Atualizado timestamp to the millisecond.
    ''' </summary>
    Function CellsSqlUpd(ByVal dgr As DataGridViewRow, ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal Audit As Integer) As String
        Dim VlrCol As String = ""
        Dim ColumnX As String
        Dim DefaultValue As String, Unfor As String
        Dim Retorno As String = ""
        Dim ClsVal As New AGEForms.AGEValue
        With dgr
            For Each Col As DataGridViewColumn In Cols
                Dim Elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
                ColumnX = IIf(Elem.@aliasins = "", Col.Name, Elem.@aliasins)
                Unfor = Elem.@unformat
                DefaultValue = Elem.@defaultvalue
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        ' DBNull cells reach SelectValue as blank text, together with the column
                        ' default.
                        Select Case IsDBNull(.Cells(Col.Index).Value)
                            Case True
                                VlrCol = ""
                            Case Else
                                VlrCol = .Cells(Col.Index).EditedFormattedValue.TrimStart(" ").TrimEnd(" ")
                            End Select
                            VlrCol = ClsVal.SelectValue(Elem.@datatype.ToLower, VlrCol, DefaultValue, Unfor, "'")
                    Case Else
                        Dim BoolValue As Integer = 0
                        Try
                            ' Check box state is read from EditedFormattedValue, so an uncommitted
                            ' tick counts.
                            If Convert.ToBoolean(.Cells(Col.Index).EditedFormattedValue) Then BoolValue = 1
                        Catch ex As Exception
                            ex = Nothing
                        End Try
                        VlrCol = BoolValue
                End Select
                Retorno &= ColumnX & "=" & VlrCol & ","
            Next
            If Audit = 1 Then Retorno &= "UserAlt=" & EPC.UserNr & ",Atualizado='" & Now.ToString("yyyyMMdd HH:mm:ss.fff") & "',"
        End With
        ' The trailing comma is removed. With no columns and Audit 0, the result is "".
        Return Retorno.TrimEnd(",")
    End Function
    ''' <summary>
    ''' Builds the "(columns) Values(values)" part of an INSERT, using the same naming and value
    ''' conversion as CellsSqlUpd. With columns Nome and Ativo and Audit 1, it reads
    ''' "(Nome,Ativo,UserCad,Cadastrado) Values(&lt;Nome
    ''' value&gt;,1,&lt;user&gt;,'&lt;timestamp&gt;')".
    ''' </summary>
    Function CellSqlIns(ByVal dgRow As DataGridViewRow, ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal Audit As Integer) As String
        Dim VlrCol As String = ""
        Dim ColumnX As String
        Dim DefaultValue As String, Unfor As String
        Dim cmpInserts As String = ""
        Dim valInserts As String = ""
        Dim ClsVal As New AGEForms.AGEValue()
        With dgRow
            For Each Col As DataGridViewColumn In Cols
                Dim Elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
                ColumnX = IIf(Elem.@aliasins = "", Col.Name, Elem.@aliasins)
                Unfor = Elem.@unformat
                DefaultValue = Elem.@defaultvalue
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        Select Case IsDBNull(dgRow.Cells(Col.Index).Value)
                            Case True
                                VlrCol = ""
                            Case Else
                                VlrCol = dgRow.Cells(Col.Index).EditedFormattedValue.ToString.TrimStart(" ").TrimEnd(" ")
                        End Select
                        VlrCol = ClsVal.SelectValue(Elem.@datatype.ToLower, VlrCol, DefaultValue, Unfor, "'")
                    Case Else
                        Dim BoolValue As Integer = 0
                        Try
                            If Convert.ToBoolean(dgRow.Cells(Col.Index).EditedFormattedValue) Then BoolValue = 1
                        Catch ex As Exception
                            ex = Nothing
                        End Try
                        VlrCol = CStr(BoolValue)
                End Select
                cmpInserts &= ColumnX & ","
                valInserts &= VlrCol & ","
            Next
            If Audit = 1 Then
                cmpInserts &= "UserCad,Cadastrado"
                valInserts &= EPC.UserNr & ",'" & Now.ToString("yyyyMMdd HH:mm:ss.fff") & "'"
            End If
        End With
        Return "(" & cmpInserts.TrimEnd(",") & ") Values(" & valInserts.TrimEnd(",") & ")"
    End Function
    ''' <summary>
    ''' Works like CellSqlIns but returns the column list and the value list as two separate
    ''' strings. Check boxes use the committed Value, and the audit date carries no time.
    ''' </summary>
    Function CellArrayIns(ByVal dgRow As DataGridViewRow, ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal Audit As Integer) As String()
        Dim VlrCol As String = ""
        Dim ColumnX As String
        Dim DefaultValue As String, Unfor As String
        Dim cmpInserts As String = ""
        Dim valInserts As String = ""
        Dim ClsVal As New AGEForms.AGEValue()
        With dgRow
            For Each Col As DataGridViewColumn In Cols
                Dim Elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
                ColumnX = IIf(Elem.@aliasins = "", Col.Name, Elem.@aliasins)
                Unfor = Elem.@unformat
                DefaultValue = Elem.@defaultvalue
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        Select Case IsDBNull(dgRow.Cells(Col.Index).Value)
                            Case True
                                VlrCol = ""
                            Case Else
                                VlrCol = dgRow.Cells(Col.Index).EditedFormattedValue.ToString.TrimStart(" ").TrimEnd(" ")
                        End Select
                        VlrCol = ClsVal.SelectValue(Elem.@datatype.ToLower, VlrCol, DefaultValue, Unfor, "'")
                    Case Else
                        Dim BoolValue As Integer = 0
                        Try
                            If Convert.ToBoolean(dgRow.Cells(Col.Index).Value) Then BoolValue = 1
                        Catch ex As Exception
                            ex = Nothing
                        End Try
                        VlrCol = BoolValue
                End Select
                cmpInserts &= ColumnX & ","
                valInserts &= VlrCol & ","
            Next
            If Audit = 1 Then
                cmpInserts &= "UserCad,Cadastrado"
                valInserts &= EPC.UserNr & ",'" & Now.ToString("yyyyMMdd") & "'"
            End If
        End With
        Return {cmpInserts.TrimEnd(","), valInserts.TrimEnd(",")}
    End Function
    ''' <summary>
    ''' Builds a WHERE condition by joining "Col=value" pairs with " And ", then rewrites "=Null" to
    ''' " Is Null", ignoring case, so "Codigo=5 And Obs=Null" becomes "Codigo=5 And Obs Is Null".
    ''' Returns "" when Cols is empty.
    ''' </summary>
    Function CellsSqlWhere(ByVal dgr As DataGridViewRow, ByVal Cols As IEnumerable(Of DataGridViewColumn)) As String
        Dim VlrCol As String = ""
        Dim ColumnX As String
        Dim DefaultValue As String, Unfor As String
        Dim Retorno As String = ""
        Dim ClsVal As New AGEForms.AGEValue
        With dgr
            For Each Col As DataGridViewColumn In Cols
                Dim Elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
                ColumnX = IIf(Elem.@aliasins = "", Col.Name, Elem.@aliasins)
                Unfor = Elem.@unformat
                DefaultValue = Elem.@defaultvalue
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        Select Case IsDBNull(.Cells(Col.Index).Value)
                            Case True
                                VlrCol = ""
                            Case Else
                                VlrCol = .Cells(Col.Index).EditedFormattedValue.TrimStart(" ").TrimEnd(" ")
                        End Select
                        VlrCol = ClsVal.SelectValue(Elem.@datatype.ToLower, VlrCol, DefaultValue, Unfor, "'")
                    Case Else
                        Dim BoolValue As Integer = 0
                        Try
                            If Convert.ToBoolean(.Cells(Col.Index).Value) Then BoolValue = 1
                        Catch ex As Exception
                            ex = Nothing
                        End Try
                        VlrCol = BoolValue
                End Select
                Retorno &= ColumnX & "=" & VlrCol & " And "
            Next
        End With
        Retorno = Text.RegularExpressions.Regex.Replace(Retorno, "=Null", " Is Null", Text.RegularExpressions.RegexOptions.IgnoreCase)
        If Retorno = "" Then
            Return ""
        Else
            ' The last " And " is removed by cutting its length, five characters.
            Return Retorno.Substring(0, Retorno.Length - " And ".Length)
        End If
    End Function
    ''' <summary>
    ''' Returns a comma list in which each entry is the value of the tag attribute named by tagTable
    ''' followed by the column's aliasins or name. A prefix "T." on column Codigo gives "T.Codigo".
    ''' Every tag must carry that attribute.
    ''' </summary>
    Function ColsSelect(ByVal Cols As IEnumerable(Of DataGridViewColumn), ByVal tagTable As String) As String
        Dim sB As New Text.StringBuilder("", 60)
        Dim ColumnX As String = ""
        For Each Col As DataGridViewColumn In Cols
            Dim Elem As XElement = XElement.Parse(Col.HeaderCell.Tag)
            ColumnX = IIf(Elem.@aliasins = "", Col.Name, Elem.@aliasins)
            sB.Append(Elem.Attribute(tagTable).Value.ToString & ColumnX & ",")
        Next
        If sB.Length > 0 Then Return sB.ToString.Substring(0, sB.Length - 1)
        Return ""
    End Function
    ''' <summary>
    ''' For each name in the comma list StrControls that is a grid column, replaces every
    ''' "&lt;Entre&gt;name&lt;Entre&gt;" token in StrOriginal with that cell's value from row Frm.
    ''' Text values go through SelectValue with the column tag, and check boxes become 1 or 0. Names
    ''' that are not grid columns are skipped. Matching ignores case, and EhWhere 1 rewrites "=Null"
    ''' to " Is Null".
    ''' </summary>
    Function ReplaceCellsString(ByVal Frm As DataGridViewRow, ByVal StrOriginal As String, ByVal StrControls As String, ByVal EhWhere As Integer, Optional ByVal Entre As String = ":") As String
        ' Names are not trimmed, so "a, b" looks for a column named " b".
        Dim ArgStr() As String = StrControls.Split(",")
        Dim tamAry As Integer = ArgStr.Length - 1
        For I As Integer = 0 To tamAry
            Dim cValue As String
            If Frm.DataGridView.Columns(ArgStr(I)) IsNot Nothing Then
                Dim ArgEnt As String = Entre & ArgStr(I) & Entre
                cValue = ""
                Dim Elem As XElement = XElement.Parse(Frm.DataGridView.Columns(ArgStr(I)).HeaderCell.Tag)
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        Dim Valor As String = CStr(Frm.Cells(ArgStr(I)).EditedFormattedValue)
                        Dim DefaultValue As String = Elem.@defaultvalue
                        Dim DataType As String = Elem.@datatype
                        Dim Unfor As String = Elem.@unformat
                        cValue = clsValue.SelectValue(DataType, Valor, DefaultValue, Unfor, "'")
                        ' The token is used as a regular-expression pattern, and every occurrence
                        ' in the text is replaced.
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case Else
                        Try
                            If Convert.ToBoolean(Frm.Cells(ArgStr(I)).Value) Then cValue = "1" Else cValue = "0"
                        Catch ex As Exception
                            cValue = "0"
                        End Try
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                End Select
            End If
        Next
        If EhWhere = 1 Then StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, "=Null", " Is Null", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return StrOriginal
    End Function
    ''' <summary>
    ''' Performs the same replacement for every cell of the row, building each token from the owning
    ''' column's name. A cell whose column tag cannot be parsed, such as one with no tag, is skipped
    ''' and its token is left in place.
    ''' </summary>
    Function ReplaceRowCells(ByVal dgr As DataGridViewRow, ByVal StrOriginal As String, ByVal EhWhere As Integer, Optional ByVal Entre As String = ":") As String
        For Each Cel As DataGridViewCell In dgr.Cells
            Dim ArgEnt As String = Entre & Cel.OwningColumn.Name & Entre
            Dim cValue As String = ""
            Try
                Dim Elem As XElement = XElement.Parse(dgr.DataGridView.Columns.Item(Cel.OwningColumn.Name).HeaderCell.Tag)
                Select Case True
                    Case Elem.@vbtype.ToLower <> "checkbox"
                        Dim Valor As String = CStr(Cel.EditedFormattedValue)
                        Dim DefaultValue As String = Elem.@defaultvalue
                        Dim DataType As String = Elem.@datatype
                        Dim Unfor As String = Elem.@unformat
                        cValue = clsValue.SelectValue(DataType, Valor, DefaultValue, Unfor, "'")
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case Else
                        Try
                            If Convert.ToBoolean(Cel.Value) Then cValue = "1" Else cValue = "0"
                        Catch ex As Exception
                            cValue = "0"
                        End Try
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                End Select
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
        If EhWhere = 1 Then StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, "=Null", " Is Null", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return StrOriginal
    End Function
    ''' <summary>
    ''' Like ReplaceCellsString, but the conversion is chosen from the column's ValueType rather
    ''' than its tag, always with an empty default. Numeric types use "decimal" with '.' as
    ''' unformat, Date uses '/', String and Char use none, and Boolean gives 1 or 0. Columns of any
    ''' other type leave their tokens unreplaced.
    ''' </summary>
    Function ReplaceRowCols(ByVal Frm As DataGridViewRow, ByVal StrOriginal As String, ByVal StrControls As String, ByVal EhWhere As Integer, Optional ByVal Entre As String = ":") As String
        Dim ArgStr() As String = StrControls.Split(",")
        Dim tamAry As Integer = ArgStr.Length - 1
        For I As Integer = 0 To tamAry
            If Frm.DataGridView.Columns(ArgStr(I)) IsNot Nothing Then
                Dim ArgEnt As String = Entre & ArgStr(I) & Entre
                Dim cValue As String = ""
                Dim dType As Type = Frm.DataGridView.Columns.Item(ArgStr(I)).ValueType
                Select Case True
                    Case dType Is GetType(Decimal), dType Is GetType(Double), dType Is GetType(Integer), dType Is GetType(Int16)
                        Dim Valor As String = CStr(Frm.Cells(ArgStr(I)).EditedFormattedValue)
                        Dim DefaultValue As String = ""
                        Dim DataType As String = "decimal"
                        Dim Unfor As String = "."
                        cValue = clsValue.SelectValue(DataType, Valor, DefaultValue, Unfor, "'")
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case dType Is GetType(String)
                        Dim Valor As String = CStr(Frm.Cells(ArgStr(I)).EditedFormattedValue)
                        Dim DefaultValue As String = ""
                        Dim DataType As String = "string"
                        Dim Unfor As String = ""
                        cValue = clsValue.SelectValue(DataType, Valor, DefaultValue, Unfor, "'")
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case dType Is GetType(Char)
                        Dim Valor As String = CStr(Frm.Cells(ArgStr(I)).EditedFormattedValue)
                        Dim DefaultValue As String = ""
                        Dim DataType As String = "char"
                        Dim Unfor As String = ""
                        cValue = clsValue.SelectValue(DataType, Valor, DefaultValue, Unfor, "'")
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case dType Is GetType(Date)
                        Dim Valor As String = CStr(Frm.Cells(ArgStr(I)).EditedFormattedValue)
                        Dim DefaultValue As String = ""
                        Dim DataType As String = "date"
                        Dim Unfor As String = "/"
                        cValue = clsValue.SelectValue(DataType, Valor, DefaultValue, Unfor, "'")
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case dType Is GetType(Boolean)
                        Try
                            If Convert.ToBoolean(Frm.Cells(ArgStr(I)).Value) Then cValue = "1" Else cValue = "0"
                        Catch ex As Exception
                            cValue = "0"
                        End Try
                        StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, ArgEnt, cValue, Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Case Else
                End Select
            End If
        Next
        If EhWhere = 1 Then StrOriginal = Text.RegularExpressions.Regex.Replace(StrOriginal, "=Null", " Is Null", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return StrOriginal
    End Function
    ''' <summary>
    ''' Opens the parent form's lookup grid "fgbrowse" just below the current cell and focuses it.
    ''' The grid is filled by the query named in the column's browse and brwcodigo attributes and
    ''' sized from the xmlbrowse attributes. Nothing happens when no query is defined, sqlSecurity
    ''' rejects the query, or no table comes back.
    ''' </summary>
    Sub CellBrowse(ByVal sender As DataGridView, ByVal e As EventArgs)
        Dim curCol As Integer = sender.CurrentCell.ColumnIndex
        Dim curRow As Integer = sender.CurrentCell.RowIndex
        Dim Elem As XElement = XElement.Parse(sender.Columns.Item(curCol).HeaderCell.Tag)
        Dim cellRect As Rectangle = sender.GetCellDisplayRectangle(curCol, curRow, False)
        Dim FgBrowse As DataGridView = sender.Parent.Controls("fgbrowse")
        With FgBrowse
            Dim EleBrw As XElement = XElement.Parse(.Tag)
            Dim Sr As String() = clsTable.GetFormQuery(sender.Parent.Name, Elem.@browse, Elem.@brwcodigo)
            If Sr(0) = "" Then Exit Sub
            ' Controls are replaced first here, the reverse of the order in DGVGetCol, so a
            ' control wins over a same-named cell.
            Dim S As String = clsValue.ReplaceCtrlString(sender.Parent.Controls, Sr(0), Sr(1), 1, ":")
            S = ReplaceCellsString(sender.CurrentRow, S, Sr(1), 1, ":")
            ' A quoted value followed by _% becomes a pattern ending in %. A template ":nome:_%"
            ' whose token became 'abc' reads 'abc'_%, which turns into 'abc%'. Doubled percent
            ' signs then collapse to one.
            S = Text.RegularExpressions.Regex.Replace(S, "'_%", "%'", Text.RegularExpressions.RegexOptions.IgnoreCase)
            S = Text.RegularExpressions.Regex.Replace(S, "%%", "%", Text.RegularExpressions.RegexOptions.IgnoreCase)
            If AUTIOSQL.sqlSecurity(S) > 0 Then Exit Sub
            Dim dTb As DataTable = AUTIOSQL.RetDataTable(S, Nothing, Nothing, 0, False, False)
            If dTb Is Nothing Then Exit Sub
            ' DataSource is cleared first so the rows and columns can be emptied; the new table
            ' then recreates the columns.
            .DataSource = Nothing
            .Rows.Clear()
            .Columns.Clear()
            .DataSource = dTb
            Dim ncols As Integer = dTb.Columns.Count
            ' xmlbrowse lists caption and width pairs, one pair per result column.
            ' "Código,60,Nome,200" titles two columns 60 and 200 pixels wide and makes the popup
            ' 260 wide.
            Dim ColsXml As String() = Elem.@xmlbrowse.Split(",")
            Dim tX As Integer = ColsXml.Length
            ' A short list is lengthened to ncols * 2 + 1 entries so the loop can index a pair for
            ' every column.
            If tX < ncols * 2 Then ReDim Preserve ColsXml(ncols * 2)
            Dim dx As Integer, cx As Integer, TA As Integer, CV As Integer
            ' The lookup grid's own xmlbrowse holds the popup's maximum height.
            Dim tam As Integer = EleBrw.@xmlbrowse
            Dim Top As Integer = sender.Top + cellRect.Y + cellRect.Height + 1
            Dim TurRw As Integer = dTb.Rows.Count + 1
            Dim VSB As VScrollBar = .Controls.OfType(Of VScrollBar).SingleOrDefault

            For Each Cols As DataGridViewColumn In .Columns
                dx += ColsXml(TA + 1)
                Cols.HeaderText = ColsXml(TA)
                If ColsXml(TA + 1) > 0 Then Cols.Width = ColsXml(TA + 1)
                ' Width 0 hides the column. cx and CV remember the last column with a positive
                ' width, for the scroll bar adjustment below.
                Cols.Visible = ColsXml(TA + 1) > 0
                If ColsXml(TA + 1) > 0 Then
                    cx = Cols.Index
                    CV = ColsXml(TA + 1)
                End If
                TA += 2
            Next
            ' Height is capped at the header plus all rows: a 23-pixel header and 5 rows of 22
            ' give 134.
            Dim AlturaBrw As Integer = .ColumnHeadersHeight + (.Rows.Count * .RowTemplate.Height) + 1
            If tam > AlturaBrw Then tam = AlturaBrw
            ' When the popup would pass the parent's bottom, it moves above the cell: Top minus
            ' its height, the cell height and 2.
            If Top < 0 Then
                Top = -tam + Top
            ElseIf Top + tam > sender.Parent.Height Then
                Top = Top - tam - cellRect.Height - 2
            End If
            .Location = New Point(sender.Left + cellRect.X + Elem.@brwleft, Top)
            .Size = New Size(dx, tam)
            ' The list is read-only: Mono begins an edit on a click on the current cell whatever its EditMode.
            .Visible = True : .ReadOnly = True
            ' -VSB.Visible is 1 when the vertical bar shows. With CV 200 and a 17-pixel bar the
            ' width becomes 214; without the bar it is 197.
            .Columns.Item(cx).Width = CV + (VSB.Width * -VSB.Visible) - 3

            ' The lookup grid's tag records the source column's type, the grid name, the current
            ' value and the focus targets.
            EleBrw.@browse = Elem.@vbtype
            EleBrw.@datafield = sender.Name
            EleBrw.@tag = If(sender.CurrentCell.Value Is Nothing, "", CStr(sender.CurrentCell.Value))
            EleBrw.@focusfoundbw = Elem.@focusfoundbw
            EleBrw.@focusnfoundbw = Elem.@focusnfoundbw
            .Tag = EleBrw.ToString
            .TabIndex = sender.TabIndex - 1
            .BringToFront()
            ' The last visible lookup column fills the remaining width.
            MeGrid.Grid.VisibleColumnsOf(FgBrowse).Last.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            .Enabled = True
            .Select()
            .Focus()
        End With
    End Sub
    ''' <summary>
    ''' Checks that every name in aCols is a column of cols. The first missing name is reported in a
    ''' message box and the function returns False; an empty array returns True.
    ''' </summary>
    Function ExistColumn(ByVal cols As DataGridViewColumnCollection, ByVal aCols As Array) As Boolean
        ExistColumn = True
        For Each Dado As Object In aCols
            Dim myColumn As DataGridViewColumn = cols.Item(Dado)
            If myColumn Is Nothing Then
                ExistColumn = False
                MessageBox.Show("Coluna.: " & CStr(Dado) & ", não definida na Grade.", "Validação de Dados", MessageBoxButtons.OK)
                Exit For
            End If
        Next
    End Function
End Class
End Namespace
