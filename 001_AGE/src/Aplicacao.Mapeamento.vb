' Copies field values between form controls and DataRow columns, in both directions, driven by XML
' nodes whose attributes (datafield, aliasins, vbtype, unformat, defaultvalue, nullvalue, formato,
' tamanho) describe each field. NodesControlsDTRow reads controls into a row, and
' NodesDTRowControls writes a row back into the controls. The dtrow helpers copy values by
' matching column names, either into another row or into a grid row. xmlsetconsulta and
' Arraysetconsulta fetch a query and its component list from the FormQuery table through
' AUTIOSQL.RetDataTable. KeyContas screens key presses in a TextBox.
Imports System.Xml
Imports AGE.AGEDev
Imports FragButton
Imports FragsCheck
Imports FragsComps
Imports CButtonLib

Partial Module Aplicacao
    ''' <summary>
    ''' Each node names a control by datafield and a column by aliasins, falling back to datafield
    ''' when aliasins is empty. For example, datafield "CPF" with aliasins "" reads control "CPF"
    ''' into column "CPF".
    ''' </summary>
    Public Function NodesControlsDTRow(ByVal Frm As Form, ByVal Nodes As XmlNodeList, ByVal drRow As DataRow) As Boolean
        Dim stColumName As String = ""
        Dim stColumAlias As String = ""
        Dim stDefaultValue As String = ""
        Dim bRet As Boolean = True
        For Each xN As XmlNode In Nodes
            Try
                ' Only trailing single quotes are removed, so "5'" becomes "5".
                stDefaultValue = xN.Attributes("defaultvalue").InnerText.TrimEnd("'"c)
                stColumName = xN.Attributes("datafield").InnerText
                stColumAlias = IIf(xN.Attributes("aliasins").InnerText = "", stColumName, xN.Attributes("aliasins").InnerText)

                Select Case xN.Attributes("vbtype").InnerText.ToLower
                    Case "checkbox"
                        ' In VB, CInt(True) is -1 and CInt(False) is 0, so Math.Abs stores 1 or 0.
                        drRow(stColumAlias) = Math.Abs(CInt(DirectCast(Frm.Controls(stColumName), CheckBox).Checked))
                    Case "string", "char"

                        If xN.Attributes("unformat").InnerText <> "" Then
                            drRow(stColumAlias) = ClearString(Frm.Controls(stColumName).Text, xN.Attributes("unformat").InnerText)
                        Else
                            drRow(stColumAlias) = Frm.Controls(stColumName).Text
                        End If
                    Case Else
                        ' The first true case wins. Non-empty text beats any default. For empty
                        ' text the checks run in order: now, null, empty, a literal default, then
                        ' nullvalue "1". If none matches, the column keeps its current value.
                        Select Case True
                            Case Frm.Controls(stColumName).Text <> ""
                                Dim ipos As Integer = Frm.Controls(stColumName).Text.IndexOf("-")
                                ' IndexOf gives -1 when there is no hyphen and 0 when the text
                                ' starts with one, so "-5" is stored whole. "12-3" with unformat
                                ' "-" is stored as "123".
                                If ipos < 1 Then
                                    drRow(stColumAlias) = Frm.Controls(stColumName).Text
                                Else
                                    If xN.Attributes("unformat").InnerText <> "" Then drRow(stColumAlias) = Frm.Controls(stColumName).Text.Replace(xN.Attributes("unformat").InnerText, "") Else drRow(stColumAlias) = Frm.Controls(stColumName).Text
                                End If

                            Case stDefaultValue.ToLower = "now"
                                ' The date is written as text in the current culture's short date
                                ' format.
                                drRow(stColumAlias) = Now.ToShortDateString
                            Case stDefaultValue.ToLower = "null"
                                drRow(stColumAlias) = DBNull.Value
                            Case stDefaultValue.ToLower = "empty"
                                drRow(stColumAlias) = ""
                            Case stDefaultValue <> ""
                                drRow(stColumAlias) = stDefaultValue
                            Case xN.Attributes("nullvalue").InnerText = "1"
                                drRow(stColumAlias) = DBNull.Value
                        End Select
                End Select
            Catch ex As Exception
                ' Any failure for a node, such as a missing attribute, a missing control or a
                ' failed conversion, skips only that node. The loop goes on, and the function
                ' returns False.
                bRet = False
                ex = Nothing
            End Try
        Next
        Return bRet

    End Function
    ''' <summary>
    ''' This is the reverse of NodesControlsDTRow. A failure on any node is swallowed and that
    ''' control is left as it was. bRet is never changed, so the result is True.
    ''' </summary>
    Public Function NodesDTRowControls(ByVal Container As Control.ControlCollection, ByVal Nodes As XmlNodeList, ByVal drRow As DataRow) As Boolean
        Dim stColumName As String
        Dim stColumAlias As String
        Dim bRet As Boolean = True
        For Each xsubNode As XmlNode In Nodes
            Try
                stColumName = xsubNode.Attributes("datafield").InnerText
                stColumAlias = IIf(xsubNode.Attributes("aliasins").InnerText = "", stColumName, xsubNode.Attributes("aliasins").InnerText)
                Select Case xsubNode.Attributes("vbtype").InnerText.ToLower
                    Case "checkbox"
                        ' Here the control is addressed by the data field and the column by the alias.
                        DirectCast(Container.Item(stColumName), CheckBox).Checked = CBool(drRow(stColumAlias))
                    Case Else
                        ' tamanho must parse as an Integer. Otherwise the conversion throws and
                        ' this node is skipped.
                        Container.Item(stColumName).Text = FormataDados(drRow(stColumAlias).ToString, xsubNode.Attributes("formato").InnerText, xsubNode.Attributes("vbtype").InnerText, CType(xsubNode.Attributes("tamanho").InnerText, Integer))
                End Select
            Catch ex As Exception
                ex = Nothing
            End Try
        Next
        Return bRet

    End Function
    ''' <summary>
    ''' Only columns whose names exist in both tables are copied. With boRet False, the destination
    ''' is still filled but Nothing is returned.
    ''' </summary>
    Public Function dtrowTodtrow(ByVal dtOrigem As DataRow, ByVal dtDestino As DataRow, Optional ByVal boRet As Boolean = True) As DataRow
        For Each tcolumn As DataColumn In dtOrigem.Table.Columns
            If dtDestino.Table.Columns.Contains(tcolumn.ColumnName) Then
                dtDestino(tcolumn.ColumnName) = dtOrigem(tcolumn.ColumnName)
            End If
        Next
        Return IIf(boRet, dtDestino, Nothing)
    End Function
    ''' <summary>
    ''' The grid row must belong to a DataGridView. A DataGridView column indexer returns Nothing
    ''' for an unknown name, so table columns without a matching grid column are skipped.
    ''' </summary>
    Public Sub dtrowTodgrow(ByVal dtOrigem As DataRow, ByVal dgDestino As DataGridViewRow)
        For Each tcolumn As DataColumn In dtOrigem.Table.Columns
            If dgDestino.DataGridView.Columns(tcolumn.ColumnName) IsNot Nothing Then
                dgDestino.Cells(tcolumn.ColumnName).Value = dtOrigem(tcolumn.ColumnName)
            End If
        Next

    End Sub
    ''' <summary>
    ''' The lookup keys are the values of the tagget and tagcodigo attributes, with the code
    ''' lowercased and quotes doubled. On success those same attributes are overwritten with Query
    ''' and Componentes. A non-null result is expected to hold at least one row.
    ''' </summary>
    Public Function xmlsetconsulta(ByVal xmlForm As XmlNode, Optional tagget As String = "get", Optional tagcodigo As String = "getcodigo") As Boolean
        Dim i As Integer = 0
        Dim dtQuery As New DataTable
        dtQuery = AUTIOSQL.RetDataTable("Select Query, Componentes From FormQuery Where Consulta='" & xmlForm.Attributes(tagget).InnerText.Replace("'", "''") & "' And Numero='" & xmlForm.Attributes(tagcodigo).InnerText.ToLower.Replace("'", "''") & "'", Nothing, Nothing, 0, False, False)
        If dtQuery IsNot Nothing Then
            xmlForm.Attributes(tagget).Value = dtQuery.Rows(0).Item(0)
            xmlForm.Attributes(tagcodigo).Value = dtQuery.Rows(0).Item(1).ToString
            dtQuery.Clear()
            dtQuery = Nothing
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' This is the same lookup from plain strings. Nothing is treated as "", and the code is not
    ''' lowercased. When the query returns Nothing, the result is a pair of empty strings.
    ''' </summary>
    Public Function Arraysetconsulta(Con As String, Num As String) As String()
        Dim i As Integer = 0
        Dim dtQuery As New DataTable
        dtQuery = AUTIOSQL.RetDataTable("Select Query, Componentes From FormQuery Where Consulta='" & If(Con, "").Replace("'", "''") & "' And Numero='" & If(Num, "").Replace("'", "''") & "'", Nothing, Nothing, 0, False, False)
        If dtQuery IsNot Nothing Then
            Return {dtQuery.Rows(0).Item(0).ToString, dtQuery.Rows(0).Item(1).ToString}
        Else
            Return {"", ""}
        End If
    End Function

    ''' <summary>
    ''' Returns False for Back, Delete, digit keys from either row or keypad, and Left/Right. It
    ''' returns True for every other key.
    ''' </summary>
    Public Function KeyContas(ByVal sender As System.Object, ByVal e As KeyEventArgs) As Boolean
        Dim vPosCursor As Integer = DirectCast(sender, TextBox).SelectionStart
        Select Case True
            Case e.KeyCode = Keys.Back
                Return False
            Case e.KeyCode = Keys.Delete
                Return False
            ' A period or a key with no code at the start of the text gives True.
            Case e.KeyCode = Keys.OemPeriod Or e.KeyCode = Keys.None
                Select Case True
                    Case vPosCursor > 0
                        Select Case True
                            ' Substring takes everything from the character before the cursor to
                            ' the end. It equals "." only when that character is a period and the
                            ' cursor sits at the end, which gives True.
                            Case sender.text.ToString.Substring(vPosCursor - 1) = "."
                                Return True
                            Case Else
                                Return False
                        End Select
                    Case Else
                        Return True
                End Select
            Case (e.KeyCode >= Keys.NumPad0 And e.KeyCode <= Keys.NumPad9)
                Return False
            Case e.KeyCode >= Keys.D0 And e.KeyCode <= Keys.D9
                Return False
            Case e.KeyCode = Keys.Left Or e.KeyCode = Keys.Right
                Return False
            Case Else
                Return True
        End Select
    End Function
End Module
