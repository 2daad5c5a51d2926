Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Xml

Partial Module Aplicacao

    ''' <summary>
    ''' TECLAS CONTROLADAS PELO SISTEMA (Home,End,Back,Seta Direita, Seta Esquerda, Shit+Seta,Delete)
    ''' </summary>
    ''' <param name="keyData">Descreve o valor da tecla digitada</param>
    ''' <returns>Verdadeiro se o tecla for permitida</returns>
    Public Function ExtendKeys(ByVal keyData As System.Windows.Forms.Keys) As Boolean

        ' Keys values combine a key code with modifier bits, so each Case matches one exact
        ' combination. The same key with any other modifier falls through to False.
        Select Case keyData
            '"Ctrl + Shift"
            Case 196624
                Return True
                'Teclas Back, Shift + Tab, Shift
            Case 8, 65545, 65552
                Return True
                'Teclas Home End Esq
            Case 35, 36, 37, 39, 46
                Return True
                'Shift + Seta Left p/ Mover para Esquerda
            Case 65573
                Return True
                'Shift + Seta Direita
            Case 65575
                Return True
                'Shift + End
            Case 65571
                Return True
                'Shift + Home
            Case 65572
                Return True
                'Ctrl + Shift
            Case 196625
                Return True
                'Ctrl + Shift + Tab
            Case 196617
                Return True
                'Ctrl
            Case 131089
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Looks up the box's value with the node's get query and copies the first row into same-named
    ''' controls. A callback named by callfunction can then accept or reject it. Returns True only
    ''' when a row was found and the callback, if any, left Mula.Sucesso True.
    ''' </summary>
    Function XmlGetControls(ByVal sControl As System.Windows.Forms.TextBox, ByVal Node As System.Xml.XmlNode,
                            Optional ByVal nClose As Integer = 1, Optional ByVal Transaction As System.Data.SqlClient.SqlTransaction = Nothing,
                            Optional tagGet As String = "get", Optional tagCodigo As String = "getcodigo") As Boolean

        Dim Retorno As Boolean = False

        ' Without a connection it returns False and leaves the box unchanged.
        If CheckBDConect() = False Then
            Exit Function
        End If

        ' If the node's get query cannot be set up, the box is cleared and False is returned.
        If SetGetNode(Node, tagGet, tagCodigo) = False Then
            sControl.Text = ""
            Exit Function
        End If

        ' SelectCtrlString always receives the get and getcodigo attributes with the box's sibling
        ' controls, whatever tag names were given to SetGetNode.
        Dim StrGet As String = clsForm.SelectCtrlString(sControl.Parent.Controls, Node.Attributes("get").InnerText, Node.Attributes("getcodigo").InnerText, 1, ":")
        If sqlSecurity(StrGet) <> 0 Then
            Exit Function
        End If

        Dim StrAlias As String = ""

        ' dtTeclado is shared module state, set for this lookup and released before returning.
        dtTeclado = New DataTable
        dtTeclado = RetDataTable(StrGet, Transaction, Nothing, 1, True, True)
        If Not dtTeclado Is Nothing AndAlso dtTeclado.Rows.Count > 0 Then
            Retorno = True
            ' Tag records the text that found a row. Text and Tag are both cleared below when the
            ' callback rejects it.
            sControl.Tag = sControl.Text
            dtxRowToControls(sControl.Parent, dtTeclado.Rows(0))

            If Node.Attributes("callfunction").InnerText.ToString <> "" Then
                ' Mula.Sucesso is set True first, so the callback only has to set it False to
                ' reject the row.
                Mula.Sucesso = True
                ' A form with a CallFunctions control is handed the function name through that
                ' control's Text. Otherwise the name is invoked by reflection as a non-public
                ' instance method, in any case, with the box as its one argument.
                If Not sControl.Parent.Controls("CallFunctions") Is Nothing Then
                    sControl.Parent.Controls("CallFunctions").Text = Node.Attributes("callfunction").InnerText
                Else
                    Try
                        sControl.Parent.[GetType]().InvokeMember(Node.Attributes("callfunction").InnerText, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod, Nothing, sControl.Parent, New Object() {sControl})
                    Catch ex As Exception
                        ' A failing reflective call is reported and counts as a rejection.
                        MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                        Mula.Sucesso = False
                    End Try
                End If
                Retorno = Mula.Sucesso
                If Mula.Sucesso = False Then
                    sControl.Text = ""
                    sControl.Tag = ""

                End If
            End If
        Else
            Mula.Sucesso = False

            ' callfunctionx is optional and checked with GetNamedItem, while callfunction above
            ' must exist on the node.
            If Not Node.Attributes.GetNamedItem("callfunctionx") Is Nothing Then
                StrAlias = Node.Attributes("callfunctionx").InnerText.ToString
            End If

            If StrAlias <> "" Then

                If Not sControl.Parent.Controls.Item("CallFunctions") Is Nothing Then
                    sControl.Parent.Controls.Item("CallFunctions").Text = StrAlias
                Else
                    Try
                        sControl.Parent.[GetType]().InvokeMember(StrAlias, Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.InvokeMethod, Nothing, sControl.Parent, New Object() {sControl})
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, "Chamadas de Funções", MessageBoxButtons.OK, MessageBoxIcon.None)
                    End Try
                End If
            End If

            ' When nothing was found and no callfunctionx callback set Mula.Sucesso True, the
            ' controls after the box are cleared. A Nothing table skips this.
            If Mula.Sucesso = False And dtTeclado Is Nothing = False Then
                Dim nTabIndex As Integer = sControl.TabIndex

                ' If focusnfound names this box, clearing starts right after it; otherwise one
                ' more TabIndex is skipped. So a box at TabIndex 4 clears from 5 in the first case
                ' or from 6 in the second.
                If Node.Attributes("focusnfound").InnerText.ToLower <> sControl.Name.ToLower Then
                    nTabIndex = nTabIndex + 1
                End If

                Dim clsControls = From Ctr In sControl.Parent.Controls.OfType(Of Control)().ToList
                                  Where Ctr.TabIndex > nTabIndex
                                  Order By Ctr.TabIndex

                ' The controls, sorted by TabIndex, and the query's columns go to DCClearCtrls.
                clsForm.DCClearCtrls(clsControls, dtTeclado.Columns)


            End If

        End If
        dtTeclado = Nothing
        StrAlias = ""

        Return Retorno
    End Function


    ''' <summary>
    ''' Runs the node's get query without callbacks and returns its table. It returns Nothing when
    ''' there is no connection, the node setup fails, sqlSecurity rejects the query, RetDataTable
    ''' gives none, or nret is 0 after rows were found.
    ''' </summary>
    Function xmlControlGet(ByVal sControl As System.Windows.Forms.TextBox, ByVal Node As System.Xml.XmlNode, Optional nDisplay As Integer = 0, Optional nret As Integer = 1, Optional nEstru As Integer = 0,
    Optional ByVal Transaction As System.Data.SqlClient.SqlTransaction = Nothing) As DataTable

        If CheckBDConect() = False Then
            Return Nothing
        End If

        If SetGetNode(Node, "get", "getcodigo") = False Then
            Return Nothing
        End If

        Dim StrGet As String = clsForm.SelectCtrlString(sControl.Parent.Controls, Node.Attributes("get").InnerText, Node.Attributes("getcodigo").InnerText, 1, ":")

        Dim dtControls As DataTable = New DataTable

        If sqlSecurity(StrGet) = 0 Then

            dtControls = RetDataTable(StrGet, Transaction, Nothing, nEstru, True, True)

            If Not dtControls Is Nothing Then
                If dtControls.Rows.Count > 0 Then
                    sControl.Tag = sControl.Text
                    ' nDisplay = 1 copies the first row into same-named controls. nret = 0 then
                    ' drops the table, for calls made only to fill the form.
                    If nDisplay = 1 Then
                        dtxRowToControls(sControl.Parent, dtControls.Rows(0))
                    End If
                    If nret = 0 Then
                        dtControls.Clear()
                        dtControls = Nothing
                    End If
                Else
                    ' With no rows and nDisplay = 1, the empty table's columns name the controls
                    ' to clear.
                    If Not dtControls Is Nothing And nDisplay = 1 Then
                        clsForm.DTColsClearCtrls(sControl.Parent.Controls, dtControls.Columns)
                    End If
                End If
            End If
        Else
            dtControls = Nothing
        End If

        Return dtControls
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function DIMDTtoList(Of t)(ByVal node As XmlNode) As List(Of t)
        'Mapear DTable atraves de Reflection 
        Dim lista As New List(Of t)()

        ' A browse attribute without "select " is resolved first. If xmlsetconsulta fails the
        ' result is Nothing, while a query rejected by sqlSecurity or returning Nothing gives an
        ' empty list.
        If InStr(node.Attributes("browse").InnerText.ToLower, "select ", CompareMethod.Text) = 0 Then
            If Not xmlsetconsulta(node, "browse", "brwcodigo") Then
                Return Nothing
            End If
        End If

        Dim ActSql As String = node.Attributes("browse").InnerText

        Dim dt As DataTable = New DataTable
        'Begin SQL Securty Consult 
        If sqlSecurity(ActSql) = 0 Then
            dt = RetDataTable(ActSql, Nothing, Nothing, 0, False, False)

            If Not dt Is Nothing Then
                For Each dr As DataRow In dt.Rows
                    ' Each row becomes a new t through GetItem.
                    lista.Add(GetItem(Of t)(dr))
                Next
            End If
            dt = Nothing
        Else
            Return lista
        End If
        'End SQL Securty Consult 

        Return lista
    End Function

    Private Function GetItem(Of t)(ByVal dr As DataRow) As t
        Dim temp As Type = GetType(t)
        ' Activator.CreateInstance(Of t) needs a public parameterless constructor on t.
        Dim obj As t = Activator.CreateInstance(Of t)()
        For Each column As DataColumn In dr.Table.Columns
            For Each pro As Reflection.PropertyInfo In temp.GetProperties()
                ' Columns match properties by name, ignoring case. DBNull leaves the property at
                ' its default, and columns without a property are skipped. SetValue does no
                ' conversion, so a column type that does not fit the property throws.
                If pro.Name.ToLower = column.ColumnName.ToLower AndAlso Not IsDBNull(dr(column.ColumnName)) Then
                    pro.SetValue(obj, dr(column.ColumnName), Nothing)
                End If
            Next
        Next
        Return obj
    End Function

    Public Sub ShowListBrowse(ByVal valor As String, ByVal node As XmlNode, ByVal obgrade As DataGridView)

        Dim fieldData As Object
        Dim nColumn As Integer
        Dim mTab() As String


        With obgrade


            ' An unbound or empty grid is left as it is.
            If .Rows.Count = 0 Then
                Exit Sub
            End If

            fieldData = node.Attributes("datafield").InnerText

            Dim NumeroColunas As Double = Val(.Tag)

            Try
                ' Mono binds the columns again when the grid is shown: shown first, so the layout
                ' below stays.
                .Visible = True
                ' All columns are hidden first; only the datafield column is made visible again.
                For nColumn = 0 To .Columns.Count - 1
                    .Columns(nColumn).Visible = False
                Next

                mTab = node.Attributes("xmlbrowse").InnerText.Split(","c)
                ' When the grid has no column named by datafield, fieldData becomes 0 and the
                ' first column is shown.
                If .Columns.Item(fieldData) Is Nothing Then fieldData = 0

                ' Only the first pair of xmlbrowse is read. Its header titles the column, and its
                ' width sizes the grid, with the column 2 px narrower.
                .Columns.Item(fieldData).Width = CInt(mTab(1)) - 2

                ' Height is capped at 12 rows plus the header; a shorter list gets exactly its
                ' rows' height plus the header.
                Dim Heigth As Integer = (.RowTemplate.Height * 12) + .ColumnHeadersHeight
                Dim SumHeight As Integer = .Rows.GetRowsHeight(DataGridViewElementStates.Visible)
                SumHeight = SumHeight + .ColumnHeadersHeight

                If SumHeight < Heigth Then
                    .Height = (SumHeight - 0)
                Else
                    .Height = Heigth
                End If

                .Columns.Item(fieldData).HeaderText = mTab(0)
                .Columns.Item(fieldData).Visible = True
                .Width = mTab(1)


                ' The position comes from the node's own left, top and height attributes, not from
                ' the control. Top 100, height 20 and brwtop 5 give top 125. Brwtop -3 gives 117
                ' minus the grid's height, so the grid ends at that point.
                Dim nTopDiff As Integer = CInt(node.Attributes("brwtop").Value)

                If nTopDiff >= 0 Then
                    .Top = (CInt(node.Attributes("top").Value) + CInt(node.Attributes("height").Value) + CInt(node.Attributes("brwtop").Value))
                Else
                    .Top = (CInt(node.Attributes("top").Value) + CInt(node.Attributes("height").Value) + CInt(node.Attributes("brwtop").Value)) - obgrade.Height
                End If
                .Left = (CInt(node.Attributes("left").Value) + CInt(node.Attributes("brwleft").Value))

                'Auto Redimencionamento Conforme o Container
                Dim lc As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(obgrade).LastOrDefault
                lc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

                .BringToFront()
                .Visible = True
                .Focus()

                Dim nRowChange As Integer = 0
                Dim dgRow As DataGridViewCell

                If valor <> "" Then
                    Try
                        ' valor becomes a prefix pattern with one trailing *: "ab" and "ab**" both
                        ' give "ab*". Other Like wildcards typed in valor, such as ? or #, also
                        ' act as wildcards.
                        valor = valor.TrimEnd("*"c) & "*"


                        ' The first row whose column text matches becomes current. A cell holding
                        ' Nothing throws, and the inner Catch keeps row 0.
                        Dim drws = (From r As DataGridViewRow In .Rows.Cast(Of Object)()
                                    Where CompareStrings(r.Cells(fieldData).Value.ToString, valor)).ToList

                        If drws.Count > 0 Then
                            dgRow = drws.First.Cells(fieldData)
                            nRowChange = dgRow.RowIndex

                        End If
                        drws.Clear()
                        drws = Nothing

                    Catch ex As Exception
                        ex = Nothing
                    End Try
                End If

                ' With no match nRowChange stays 0, so the first row is selected.
                .CurrentCell = obgrade.Item(.Columns.Item(fieldData).Index, nRowChange)

            Catch ex As Exception
                MessageBox.Show(ex.Message, "Browse " & fieldData, MessageBoxButtons.OK, MessageBoxIcon.None)
                ex = Nothing
            End Try

        End With

    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Sub dtColsClearControls(ByVal Container As Form, ByVal dt As DataTable, Optional ByVal AfterTab As Integer = 1)

        ' Controls are found by column name and by exact type, so a class derived from TextBox,
        ' Label or CheckBox is skipped. Text boxes are cleared only from TabIndex AfterTab up;
        ' labels and check boxes always are.
        For Each cColuna As DataColumn In dt.Columns
            If Not Container.Controls.Item(cColuna.ColumnName) Is Nothing Then
                Select Case Container.Controls.Item(cColuna.ColumnName).GetType
                    Case GetType(System.Windows.Forms.TextBox)
                        If CType(Container.Controls.Item(cColuna.ColumnName), TextBox).TabIndex >= AfterTab Then
                            CType(Container.Controls.Item(cColuna.ColumnName), TextBox).Text = ""
                            CType(Container.Controls.Item(cColuna.ColumnName), TextBox).Tag = ""
                        End If
                    Case GetType(System.Windows.Forms.Label)
                        CType(Container.Controls.Item(cColuna.ColumnName), Label).Text = ""
                    Case GetType(System.Windows.Forms.CheckBox)
                        CType(Container.Controls.Item(cColuna.ColumnName), CheckBox).Checked = False
                End Select
            End If
        Next

    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Function dtColsReset(ByVal dtOrigem As DataTable, ByVal dtDestino As DataRow) As DataRow

        ' Every column of dtDestino's table that also exists in dtOrigem is set to DBNull, and the
        ' same row is returned. A column that does not allow DBNull throws here.
        For Each coluna As DataColumn In dtOrigem.Columns
            If Not dtDestino.Table.Columns.Item(coluna.ColumnName) Is Nothing Then
                dtDestino.Item(coluna.ColumnName) = DBNull.Value
            End If
        Next

        Return dtDestino

    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub dtxRowToControls(ByVal Container As Form, ByVal dtRow As DataRow)

        Dim strCPS_Alias As String
        Dim StrPic As String = ""

        ' Each column fills the control of the same name, matched by exact type; other control
        ' types are ignored.
        For Each Cols As DataColumn In dtRow.Table.Columns


            strCPS_Alias = Cols.ColumnName

            If Not Container.Controls.Item(strCPS_Alias) Is Nothing Then
                StrPic = ""


                Select Case Container.Controls.Item(strCPS_Alias).GetType()

                    Case GetType(System.Windows.Forms.TextBox)

                        With CType(Container.Controls(strCPS_Alias), TextBox)

                            ' The picture string is kept in the box's AutoCompleteCustomSource at
                            ' index clsCSource.DataType. It is read before the null check, so that
                            ' entry must exist on every bound text box.
                            StrPic = .AutoCompleteCustomSource.Item(clsCSource.DataType)

                            If Not IsDBNull(dtRow.Item(Cols.Ordinal)) Then
                                ' An empty AccessibleDescription means the value is shown as it
                                ' is. Otherwise FormataDados formats it with that description, the
                                ' picture and MaxLength.
                                If .AccessibleDescription = "" Then
                                    .Text = dtRow.Item(Cols.Ordinal)
                                Else
                                    .Text = FormataDados(dtRow.Item(Cols.Ordinal).ToString, .AccessibleDescription, StrPic, .MaxLength)
                                End If
                            Else
                                .Text = ""
                            End If
                        End With

                    Case GetType(System.Windows.Forms.Label)

                        With CType(Container.Controls(strCPS_Alias), Label)

                            ' Labels keep their picture in Tag, which must not be Nothing, and
                            ' pass MinimumSize.Width where text boxes pass MaxLength.
                            StrPic = .Tag.ToString

                            If Not IsDBNull(dtRow.Item(Cols.Ordinal)) Then
                                If .AccessibleDescription = "" Then
                                    .Text = dtRow.Item(Cols.Ordinal)
                                Else
                                    .Text = FormataDados(dtRow.Item(Cols.Ordinal).ToString, .AccessibleDescription, StrPic, .MinimumSize.Width)
                                End If
                            Else
                                .Text = ""
                            End If
                        End With
                    Case GetType(System.Windows.Forms.CheckBox)
                        If Not IsDBNull(dtRow.Item(Cols.Ordinal)) Then
                            CType(Container.Controls(strCPS_Alias), CheckBox).Checked = CBool(dtRow.Item(Cols.Ordinal))
                        Else
                            CType(Container.Controls(strCPS_Alias), CheckBox).Checked = False
                        End If
                    Case GetType(System.Windows.Forms.ListBox)
                        If Not IsDBNull(dtRow.Item(Cols.Ordinal)) Then
                            ' A list box is set by SelectedValue; DBNull clears the selection
                            ' instead.
                            CType(Container.Controls(strCPS_Alias), ListBox).SelectedValue = dtRow.Item(Cols.Ordinal)
                        Else
                            CType(Container.Controls(strCPS_Alias), ListBox).SelectedIndex = -1
                        End If
                    Case Else

                End Select

            End If

        Next


    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Function NodesDGRowDTrow(ByVal dgOrigem As DataGridViewRow, ByVal dtDestino As DataRow, ByVal Nodes As XmlNodeList,
    Optional ByVal boRet As Boolean = True) As DataRow
        'convertendo de datagridviewrow para datatablerow via nodes 

        Dim StrAlias As String = ""
        Dim StrField As String = ""

        Dim objAtributo As XmlAttribute

        For Each itensNodes As XmlNode In Nodes

            StrAlias = ""
            ' Each node copies the grid column named by datafield into the row column named by
            ' aliasins, or by datafield when aliasins is absent or empty. For example, datafield
            ' Cep with aliasins CepCli fills CepCli. Nodes whose column is missing on either side
            ' are skipped.
            StrField = itensNodes.Attributes("datafield").Value.ToString

            objAtributo = itensNodes.Attributes.GetNamedItem("aliasins")
            If Not objAtributo Is Nothing Then StrAlias = objAtributo.Value.ToString
            StrAlias = IIf(StrAlias = "", StrField, StrAlias)

            'conversão de datagridviewrow para datatablerow
            If Not dtDestino.Table.Columns.Item(StrAlias) Is Nothing Then

                If Not dgOrigem.DataGridView.Columns.Item(StrField) Is Nothing Then
                    Select Case itensNodes.Attributes("datatype").InnerText.ToLower

                        Case "string", "char"
                            ' String and char values pass through ClearString with the node's
                            ' unformat attribute; other types are copied unchanged.
                            dtDestino.Item(StrAlias) = ClearString(dgOrigem.Cells(StrField).Value, itensNodes.Attributes("unformat").InnerText)
                        Case Else
                            dtDestino.Item(StrAlias) = dgOrigem.Cells(StrField).Value
                    End Select
                End If
            End If

        Next

        ' boRet = False returns Nothing, though the row has still been filled.
        Return IIf(boRet = True, dtDestino, Nothing)

    End Function
    ''' <summary>
    ''' Like, ignoring case: "abc*" matches "ABCDE".
    ''' </summary>
    Private Function CompareStrings(Texto As String, Padrao As String) As Boolean
        ' Uppercasing both sides makes the match case-insensitive whatever Option Compare is in
        ' force.
        Return Texto.ToUpper Like Padrao.ToUpper
    End Function

End Module
