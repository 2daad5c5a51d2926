Option Compare Text

Imports System.Data.SqlClient
Imports System.Text
Imports System.Globalization
Imports System.Xml

Partial Module Aplicacao
    '---------------------------------------------------------RECEBE FOCO E MOSTRA BROWSE
    Public Sub moShowBrowse(ByVal obGrade As DataGridView, ByVal sender As Windows.Forms.TextBox, ByVal xmlform As Xml.XmlNodeList, Optional ByVal nChangeWidth As Integer = 1, Optional ByVal NullValor As String = "Is Null", Optional ByVal nDesvia As Integer = 0)
        Dim dX As Integer = 0
        Dim dY As Integer = 0
        Dim nQtdLinha As Integer = 1

        ' Nodes of xmlform are indexed one below the text box's TabIndex. A box with TabIndex 3
        ' reads its brwleft, brwtop, browse and brwcodigo from node 2.
        Dim nTabIndex As Integer = sender.TabIndex - 1
        ' brwleft is empty, a control name, or a name followed by a signed offset such as
        ' "txNome+5". Empty places the grid at the sender's own position.
        Dim sBrowseXLeft As String = xmlform.Item(nTabIndex).Attributes("brwleft").InnerText.ToString     '+ ou -
        Dim sBrowseXLeftName As String = ""
        Dim StForm As Form = sender.Parent

        ' Height is reset from the grid's Tag on every call, so a shrink made below for a short
        ' list does not carry into the next browse.
        obGrade.Height = Val(obGrade.Tag)
        If sBrowseXLeft <> "" Then
        Else
            dX = sender.Location.X
            dY = sender.Location.Y
            sBrowseXLeftName = sender.Name
            GoTo Continua
        End If
        If sBrowseXLeft.IndexOf("-") > -1 Then ' se achou, pois -1 não achou
            dX = StForm.Controls.Item(sBrowseXLeft.Substring(0, sBrowseXLeft.IndexOf("-"))).Location.X
            ' Val reads the substring from the sign on, so "txCodigo-10" gives the X of txCodigo
            ' plus -10.
            dX = dX + Val(sBrowseXLeft.Substring(sBrowseXLeft.IndexOf("-")))
            sBrowseXLeftName = sBrowseXLeft.Substring(0, sBrowseXLeft.IndexOf("-"))
        ElseIf sBrowseXLeft.IndexOf("+") > -1 Then ' se achou, pois -1 não achou
            dX = StForm.Controls.Item(sBrowseXLeft.Substring(0, sBrowseXLeft.IndexOf("+"))).Location.X
            dX = dX + Val(sBrowseXLeft.Substring(sBrowseXLeft.IndexOf("+")))
            sBrowseXLeftName = sBrowseXLeft.Substring(0, sBrowseXLeft.IndexOf("+"))
        Else
            dX = StForm.Controls.Item(sBrowseXLeft).Location.X
            sBrowseXLeftName = sBrowseXLeft
        End If
Continua:
        Dim sBrowseTop As String = xmlform.Item(nTabIndex).Attributes("brwtop").InnerText.ToString    '+ ou - numero
        If sBrowseXLeftName = "" Then Exit Sub
        If sBrowseTop.IndexOf("+") > -1 Then ' se achou, pois -1 não achou
            ' For "+N" the grid goes under the sender: a box at Y 40 with height 20 and brwtop
            ' "+2" gives top 62.
            sBrowseTop = sBrowseTop.Substring(sBrowseTop.IndexOf("+") + 1, sBrowseTop.Length - sBrowseTop.IndexOf("+") - 1)
            dY = sender.Location.Y + sender.Size.Height + Val(sBrowseTop)
        ElseIf sBrowseTop.IndexOf("-") > -1 Then ' se achou, pois -1 não achou
            ' For "-N" the grid sits above the anchor control and ends N pixels over it: anchor Y
            ' 200, grid height 150 and "-4" give 200 - 150 - 4 = 46.
            dY = StForm.Controls.Item(sBrowseXLeftName).Location.Y - obGrade.Height + Val(sBrowseTop)
        Else
            ' Without a sign, brwtop is an absolute top.
            dY = Val(sBrowseTop)
        End If
        ' The grid takes the next TabIndex so that tabbing from the box reaches it.
        obGrade.TabIndex = sender.TabIndex + 1

        ' Without brwcodigo nothing is loaded, and the grid is neither moved nor shown.
        If xmlform.Item(nTabIndex).Attributes("brwcodigo").InnerText = "" Then
        Else
            obGrade.DataSource = Nothing
            obGrade.Columns.Clear()
            '---------------------------------
            Dim sSql As String = ""
            ' A browse attribute without "select " is the Consulta name of a stored query. It is
            ' fetched from FormQuery with brwcodigo, lowercased, as Numero.
            Dim xPos As Integer = InStr(xmlform.Item(nTabIndex).Attributes("browse").InnerText.ToLower, "select ", CompareMethod.Text)
            If xPos > 0 Then
            Else
                ' Single quotes are doubled so both names can sit inside the SQL literals.
                Dim rsAL As DataTable = RetDataTable("Select Query,Componentes From FormQuery Where Consulta='" & xmlform.Item(nTabIndex).Attributes("browse").InnerText.Replace("'", "''") & "' And Numero='" & xmlform.Item(nTabIndex).Attributes("brwcodigo").InnerText.ToLower.Replace("'", "''") & "'", Nothing, Nothing, 0, False, False)
                If Not rsAL Is Nothing Then
                    ' The query is cut at its first semicolon and written back into the node, with
                    ' Componentes written into brwcodigo. Later calls then find "select " and skip
                    ' the lookup.
                    xPos = rsAL.Rows(0).Item(0).ToString.IndexOf(";")
                    If xPos > -1 Then
                        xmlform.Item(nTabIndex).Attributes("browse").Value = rsAL.Rows(0).Item(0).ToString.Substring(0, xPos)
                    Else
                        xmlform.Item(nTabIndex).Attributes("browse").Value = rsAL.Rows(0).Item(0)
                    End If
                    xmlform.Item(nTabIndex).Attributes("brwcodigo").Value = rsAL.Rows(0).Item(1)
                    rsAL.Clear()
                End If
            End If
            '-------------------------------------------------------------------------
            If nDesvia = 0 Then
                ' nDesvia picks which of the two routines builds the final query. An empty result
                ' from either ends the call with the grid cleared but not shown.
                sSql = XSQLReplace(StForm, xmlform.Item(nTabIndex).Attributes("browse").InnerText, xmlform.Item(nTabIndex).Attributes("brwcodigo").InnerText)
            Else
                sSql = MeWhereReplace(StForm, xmlform.Item(nTabIndex).Attributes("browse").InnerText, xmlform.Item(nTabIndex).Attributes("brwcodigo").InnerText)
            End If
            If sSql = "" Then Exit Sub
            sSql = SQLLike(sSql)
            ' The query runs only if sqlSecurity returns 0 and the connection check passes.
            If sqlSecurity(sSql) <> 0 Then Exit Sub
            If Not CheckBDConect() Then Exit Sub
            '-------------------------------------------------------------
            Dim SQLCommand As SqlClient.SqlCommand = New SqlCommand(sSql, ETL.[Global].SQLConnect)
            Dim SQLDataAdapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SQLCommand)
            Dim rs As DataSet = New DataSet()

            If Not rsreader Is Nothing Then
                If Not rsreader.IsClosed Then rsreader.Close()
            End If

            Try
                SQLDataAdapter.Fill(rs)
            Catch ex As Exception
                ' A failed Fill ends the call silently, leaving the grid emptied by the earlier
                ' clear and not repositioned.
                ex = Nothing
                Exit Sub
            Finally
                SQLDataAdapter.Dispose()
                SQLCommand.Dispose()
            End Try

            ' The position is applied only once the query has succeeded.
            obGrade.Left = dX
            obGrade.Top = dY

            With obGrade
                ' No table or no rows skips straight to the end. The grid has been moved but is
                ' not bound, shown or focused here.
                If Not rs.Tables.Count > 0 Then GoTo Continua2
                If rs.Tables(0).Rows.Count = 0 Then GoTo Continua2
                '--------------------------------------------------------------
                .DataSource = Nothing
                .Rows.Clear()
                .Columns.Clear()
                .DataSource = rs.Tables(0)
                ' XDGInitColumnsBrowse returns the index of the column that is narrowed for the
                ' scroll bar below.
                Dim nw As Integer = XDGInitColumnsBrowse(obGrade, xmlform, 1, nChangeWidth)
                Dim nSumWidth As Integer = 1
                ' A list shorter than the grid shrinks it when brwtop has a sign. For example, 3
                ' rows of 22 px against a height of 150 give (3 + 1) * 22 + 4 = 92, the extra row
                ' making room for the header. nSumWidth = 0 then skips the scroll-bar narrowing.
                If (rs.Tables(0).Rows.Count * .RowTemplate.Height) < .Height Then
                    If xmlform.Item(nTabIndex).Attributes("brwtop").InnerText.IndexOf("-") > -1 Or xmlform.Item(nTabIndex).Attributes("brwtop").InnerText.IndexOf("+") > -1 Then
                        .Height = (rs.Tables(0).Rows.Count + 1) * .RowTemplate.Height + 4
                        nSumWidth = 0
                    End If
                End If
                If xmlform.Item(nTabIndex).Attributes("brwtop").InnerText.IndexOf("-") > -1 Then
                    ' Top is recomputed with the new height so a "-N" grid still ends N pixels
                    ' above the anchor. sBrowseTop still holds the signed text here, since only
                    ' the "+" branch stripped its sign.
                    obGrade.Top = StForm.Controls.Item(sBrowseXLeftName).Location.Y + Val(sBrowseTop) - obGrade.Height
                End If
                .BringToFront()
                .Visible = True
                .Focus()

                Dim VScroll As VScrollBar
                ' The grid's own vertical scroll bar is found among its child controls.
                VScroll = .Controls.OfType(Of VScrollBar).SingleOrDefault()
                If VScroll.Visible And nSumWidth = 1 Then
                    ' With the scroll bar shown and no shrink, column nw gives up the bar's width
                    ' plus one pixel.
                    .Columns(nw).Width = .Columns(nw).Width - (VScroll.Width + 1)
                Else
                    Dim lastColumn As DataGridViewColumn = .Columns.GetLastColumn(DataGridViewElementStates.Displayed, DataGridViewElementStates.None)
                    ' Row 0 exists here because an empty result already jumped to Continua2.
                    Dim lastColumnDisplayRect As Rectangle = .GetCellDisplayRectangle(lastColumn.Index, 0, False)
                    ' Extend the last column to the left edge of the vertical scroll bar
                    lastColumn.Width -= (.Width - lastColumnDisplayRect.Right) + 1
                End If
            End With
            '--------------------------------------------------------------------------------------
Continua2:
        End If
    End Sub
    '---------------------------------------------------------RECEBE FOCO E MOSTRA BROWSE
    Public Sub ShowBrowse(ByVal obGrade As DataGridView, ByVal sender As Windows.Forms.Control, ByVal Node As XmlNode, Optional ByVal TagBrowse As String = "browse", Optional ByVal TagCodigo As String = "brwcodigo", Optional ByVal SElem As String = "")
        Dim sSql As String
        '--------------------------------------------------------------
        Dim dX As Integer = Val(Node.Attributes("brwleft").InnerText)
        Dim dY As Integer = Val(Node.Attributes("brwtop").InnerText)
        '-------------------------
        Dim nPosX As Integer = sender.Location.X + dX
        Dim nPosY As Integer = sender.Location.Y + dY
        ' For a button with a negative brwtop, the base is the button's bottom, and the grid is
        ' later raised by its own height. A button at Y 300, 25 high, with brwtop -5 gets a grid
        ' whose bottom is at 320.
        If dY < 0 Then
            If TypeOf sender Is AGEForms.AGEButton Then
                nPosY += sender.Height
            End If
        End If
        '-------------------------------------
        Dim xPos As Integer = Node.Attributes(TagBrowse).InnerText.ToLower.IndexOf("select ")
        If xPos = -1 Then
            ' A browse without "select " is resolved by xmlsetconsulta, which fills the node's
            ' browse attribute; its result is not checked here.
            xmlsetconsulta(Node, TagBrowse, TagCodigo)
        End If
        '-------------------------
        Dim Form As New AGEForms.AGEForm
        sSql = ""
        ' A numeric SElem is the number of rows the grid may show, 12 by default, and then counts
        ' as empty. So "8" allows 8 rows and still uses SelectCtrlString.
        Dim nBrLin As Integer = 12
        If OForm.Funcs.IsNumeric(SElem) Then
            nBrLin = Val(SElem)
            SElem = ""
        End If
        Select Case SElem
            Case ""
                sSql = Form.SelectCtrlString(sender.Parent.Controls, Node.Attributes(TagBrowse).InnerText, Node.Attributes(TagCodigo).InnerText, 1, ":")
            ' Any other non-empty SElem switches to AGEValue.ReplaceCtrlString; the SElem text
            ' itself is not passed on.
            Case Else
                Dim V As New AGEForms.AGEValue
                sSql = V.ReplaceCtrlString(sender.Parent.Controls, Node.Attributes(TagBrowse).InnerText, Node.Attributes(TagCodigo).InnerText, 1, ":")
        End Select
        '----------------------------------------------------------
        sSql = SQLLike(sSql)
        ' Select Case True takes the first true case. So sqlSecurity only runs on a non-empty
        ' query, and the connection is checked last.
        Select Case True
            Case sSql = "" : Exit Sub
            Case sqlSecurity(sSql) <> 0 : Exit Sub
            Case Not CheckBDConect() : Exit Sub
        End Select
        Dim tbBanco As DataTable = RetDataTable(sSql, Nothing, Nothing, 0, False, False)
        ' When RetDataTable returns Nothing, the sender's text is cleared and no grid is shown.
        If tbBanco Is Nothing Then sender.Text = "" : Exit Sub
        '--------------------------------------------------------------------
        With obGrade
            .Left = nPosX
            .Top = nPosY
            .TabIndex = sender.TabIndex + 1
            .DataSource = Nothing
            .Columns.Clear()
            .DataSource = tbBanco
            ' Mono binds the columns again when the grid is shown: shown first, so the layout
            ' below stays.
            .Visible = True
            ' xmlbrowse holds header,width pairs in column order. "Código,60,Nome,200" gives
            ' column 0 titled Código and 60 wide, column 1 Nome and 200 wide, and a grid width of
            ' 3 + 60 + 200 = 263.
            Dim sarrbrowse() As String = Node.Attributes("xmlbrowse").InnerText.Split(",")
            Dim count As Integer = sarrbrowse.Length
            count -= 1
            Dim j As Integer = 0
            Dim browsesize As Integer = 3
            Dim sProx As String = sender.Name
            ' A single entry with no width ends the call here, after binding, with no sizing or
            ' focus.
            If count = 0 Then Exit Sub
            Try
                ' Columns beyond the listed pairs keep their defaults. An odd item count or a
                ' width that is not a number throws inside the loop, and the Catch unbinds the
                ' grid and ends the call.
                For i As Integer = 0 To count Step 2
                    .Columns(j).HeaderText = sarrbrowse(i)
                    ' Width 0 means hidden; a column cannot be narrower than its MinimumWidth.
                    If CInt(sarrbrowse(i + 1)) > 0 Then .Columns(j).Width = sarrbrowse(i + 1)
                    .Columns(j).Visible = CInt(sarrbrowse(i + 1)) > 0
                    browsesize = browsesize + CInt(sarrbrowse(i + 1))
                    sProx = IIf(CInt(sarrbrowse(i + 1)) > 0, .Columns(j).Name, sProx)
                    j += 1
                Next
            Catch ex As Exception
                .DataSource = Nothing
                ex = Nothing  ' para não dar erro de variavel
                Exit Sub
            End Try
            .Width = browsesize
            ' +++++++++++++++++++++++++++++++++++++++++++++++++++
            For Each element As DataColumn In tbBanco.Columns
                Select Case element.DataType
                    Case GetType(String)
                        .Columns(element.ColumnName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                    Case GetType(Double), GetType(Decimal)
                        .Columns(element.ColumnName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case GetType(Date)
                        .Columns(element.ColumnName).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                End Select
            Next element
            Dim Add As Integer = 1
            ' Height is capped at nBrLin rows plus the header, and shrinks to the real rows plus 2
            ' px when there are fewer. With 22 px rows, a 25 px header and 12 rows the cap is 289,
            ' while 5 rows give 22 * 5 + 25 + 2 = 137.
            Dim alt As Integer = (.RowTemplate.Height * nBrLin) + .ColumnHeadersHeight
            .Height = alt + 0
            .Invalidate()
            Dim altb As Integer = .Rows.GetRowsHeight(DataGridViewElementStates.Visible)
            altb += .ColumnHeadersHeight
            If altb < alt Then
                .Height = altb + 2
                .Invalidate()
                Add = 0
            End If
            ' A negative brwtop puts the grid's bottom at nPosY, using the final height.
            If dY < 0 Then obGrade.Top = nPosY - obGrade.Height
            .BringToFront()
            .Visible = True
            .Focus()
            Dim lastColumn As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(obGrade).LastOrDefault
            ' The last visible column fills the space left, so the columns span the grid's width.
            lastColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            '-----------------------------------------------------------------------------
        End With
    End Sub
    '--------------------------------------------------RETIRA TELA DE FORM ATIVO
    Public Sub ExitForm(ByVal hw As IntPtr)
        Dim nUserID As Integer = 0
        MenuBotoes(0, 0, 0, 0, 0, 0)
        Dim nLST As Integer = tbForms.Rows.Count - 1
        ' tbForms keeps the open forms' window handles in column 0, in list order. The first one's
        ' window text is cleared before the search.
        Dim hWOld As IntPtr = tbForms.Rows(0).Item(0)
        SetWindowText(hWOld, "")
        For Each rows As DataRow In tbForms.Rows
            Dim hWND As IntPtr = rows.Item(0)
            ' Closing a form moves focus to the next form in the list, or to the previous one when
            ' it is the last. With A, B, C, closing B focuses C, closing C focuses B, and closing
            ' A when it is alone focuses nothing.
            If hWND = hw Then
                Dim ncOntnu As Integer = rows.Table.Rows.IndexOf(rows)
                If ncOntnu < nLST Then
                    hWOld = tbForms.Rows(ncOntnu + 1).Item(0)
                    ' Exit For right after Delete keeps the For Each from going on over the
                    ' changed rows.
                    tbForms.Rows(ncOntnu).Delete()
                    PutFocus(hWOld)
                    Exit For
                ElseIf ncOntnu = nLST Then
                    If ncOntnu > 0 Then hWOld = tbForms.Rows(ncOntnu - 1).Item(0)
                    tbForms.Rows(ncOntnu).Delete()
                    If ncOntnu > 0 Then PutFocus(hWOld)
                    Exit For
                End If
            End If
        Next
        Mula.key = 0
        ' The MDI logo comes back when Application.OpenForms counts one form or none.
        If Application.OpenForms.Count <= 1 Then
            AGEMDI.Controls.Item("dkMDI").Controls.Item("lbLogotipo").Visible = True
        End If

    End Sub

    '---------------------------------------------------------------------
    Public Function RetiraEspecial(ByVal sArg As String) As String
        ' & is escaped first so the entities added below are not escaped again: "a<b" becomes
        ' "a&lt;b", not "a&amp;lt;b".
        sArg = Replace(sArg, "&", "&amp;")
        sArg = Replace(sArg, Chr(34), "&quot;")     '    " = '&quot;'
        sArg = Replace(sArg, Chr(60), "&lt;")       '    < = '&lt
        sArg = Replace(sArg, Chr(62), "&gt;")       '    > = '&gt'
        Return sArg
    End Function

    '---------------------------------------------------------------------
    Public Function RecuperaEspecial(ByVal sArg As String) As String
        ' Each fixed two-character sequence becomes one accented letter; any other text passes
        ' through unchanged.
        sArg = Replace(sArg, "Ã§", "ç")
        sArg = Replace(sArg, "Ã£", "ã")
        sArg = Replace(sArg, "ã©", "é")
        sArg = Replace(sArg, "ã‡", "ç")
        sArg = Replace(sArg, "Ãƒ", "ã")
        sArg = sArg.Replace("Ãº", "ú")
        Return sArg
    End Function

    '-----------------------------------------------------------------------------------------
    Public Function RemoveAcentos(ByVal Arg As String) As String
        Dim sString As String = Arg
        Dim sStringNew As String = ""
        Dim nLoop As Integer
        Dim charNewN As Char
        ' FormKD splits accented letters into a base letter and combining marks, and also maps
        ' compatibility forms, such as a ligature into its letters. Every category but
        ' NonSpacingMark is copied, so only the marks are dropped and "ação" becomes "acao".
        Dim stFormD As String = sString.Normalize(NormalizationForm.FormKD)
        Dim sbn As New StringBuilder()
        For nLoop = 0 To stFormD.Length - 1
            charNewN = Char.Parse(stFormD.Substring(nLoop, 1))
            Select Case CharUnicodeInfo.GetUnicodeCategory(charNewN)
                Case UnicodeCategory.LowercaseLetter, UnicodeCategory.UppercaseLetter
                    sbn.Append(charNewN)
                Case UnicodeCategory.CurrencySymbol, UnicodeCategory.DashPunctuation, UnicodeCategory.DecimalDigitNumber
                    sbn.Append(charNewN)
                Case UnicodeCategory.OtherPunctuation, UnicodeCategory.SpaceSeparator
                    sbn.Append(charNewN)
                Case UnicodeCategory.OtherSymbol, UnicodeCategory.EnclosingMark
                    sbn.Append(charNewN)
                Case UnicodeCategory.MathSymbol
                    sbn.Append(charNewN)
                Case UnicodeCategory.NonSpacingMark      ' Não copia acentos.
                Case Else
                    sbn.Append(charNewN)
            End Select
        Next
        sString = sbn.ToString
        ' Normalize with no argument recomposes what is left to FormC.
        sString = sString.Normalize()
        sStringNew = sString
        RemoveAcentos = sStringNew
    End Function
    '------------------------------------------------------------------------------------------
    Public Function SetColsFindNum(ByVal Check As CheckedListBox) As String()
        Dim sWHEREc As String = ","
        Dim sWHEREs As String = ","
        Dim Cont As Integer = 0
        ' Each checked item is a DataRowView: column 1 gives the value for the condition, and
        ' column 0 gives the text for display.
        For Each Col As DataRowView In Check.CheckedItems
            sWHEREc = sWHEREc & Col.Row(1) & ","
            sWHEREs = sWHEREs & Col.Row(0) & ", "
            Cont += 1
        Next
        sWHEREc = sWHEREc.TrimStart(",").TrimEnd(",")
        sWHEREs = sWHEREs.TrimStart(",").TrimEnd(" ").TrimEnd(",")
        ' Checked rows (A, 3) and (B, 5) give "In(3,5)" and "A, B". One row (A, 3) gives "=3", and
        ' none gives two empty strings. The values are joined unquoted.
        Select Case True
            Case Cont = 1 : sWHEREc = "=" & sWHEREc
            Case Cont > 1 : sWHEREc = "In(" & sWHEREc & ")"
            Case Else : sWHEREc = ""
        End Select
        Return {sWHEREc, sWHEREs}
    End Function

End Module
