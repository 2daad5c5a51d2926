Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Linq
Imports System.Xml
Imports System.Globalization
Imports AGE.AGEForms
Imports System.Security.Cryptography
Imports ETL.Global

Module AUTIOSQL

    Private clsForm As AGEForm = New AGEForm()

    Public Function RetDataTable(
      ByVal sql As String,
      Optional ByVal Transaction As SqlClient.SqlTransaction = Nothing,
      Optional ByVal DEACON As SqlClient.SqlConnection = Nothing,
      Optional ByVal Init As Integer = 0,
      Optional ByVal Editavel As Boolean = False,
      Optional ByVal AtribNull As Boolean = False) As DataTable

        Mula.var = ""

        ' InStr gives the 1-based position of a match or 0, so the sum is nonzero as soon as any
        ' of the three words occurs anywhere in the text, in any letter case, including inside
        ' quoted literals. Only "delete" is checked with a trailing space.
        Dim reSql As Integer = InStr(sql, "update", CompareMethod.Text)
        reSql += InStr(sql, "insert", CompareMethod.Text) 'Condição para gravação no banco de dados
        reSql += InStr(sql, "delete ", CompareMethod.Text)

        ' A write statement or empty text returns Nothing before the connection is touched, so
        ' callers must test for Nothing before using the table.
        If reSql <> 0 Or sql = "" Then Return Nothing : Exit Function
        ' CheckBDConect may show a Yes/No prompt. Declining, or a failed reconnect, makes this
        ' method return Nothing with no further message.
        If Not CheckBDConect() Then Return Nothing : Exit Function

        Dim Ds As New DataTable
        Dim cmd As SqlCommand

        cmd = New SqlCommand
        With cmd
            .CommandText = sql
            ' The caller's connection wins when supplied; otherwise the module-level SQLConnect is
            ' used. A supplied Transaction must belong to that same connection, or ExecuteReader
            ' throws and the Catch branch runs.
            .Connection = CType(IIf(DEACON Is Nothing, SQLConnect, DEACON), SqlConnection)
            .Transaction = CType(IIf(Transaction IsNot Nothing, Transaction, Nothing), SqlTransaction)
        End With

        Try

            ' CommandBehavior.Default leaves the connection open when the reader is disposed,
            ' which the shared SQLConnect relies on for later calls.
            Using dr As SqlDataReader = cmd.ExecuteReader(CommandBehavior.Default)
                If dr.HasRows Then
                    ' Load brings the rows in as Unchanged. The loop below clears any ReadOnly
                    ' flags Load set, so callers can edit every column of the returned table.
                    Ds.Load(dr, LoadOption.OverwriteChanges)
                    For Each c As DataColumn In Ds.Columns
                        ' AtribNull can only relax the rule: True forces AllowDBNull on, while
                        ' False keeps whatever Load decided for that column.
                        c.AllowDBNull = CType(IIf(AtribNull, AtribNull, c.AllowDBNull), Boolean)
                        c.ReadOnly = False
                    Next
                Else
                    ' With Init = 1 an empty result still yields a table with typed columns, built
                    ' from the reader's schema so callers can add rows to it. Any other Init value
                    ' turns an empty result into Nothing.
                    If Init = 1 Then
                        Dim Sch As DataTable = dr.GetSchemaTable
                        If Sch IsNot Nothing Then
                            For Each row As DataRow In Sch.Rows
                                Dim newCol As New DataColumn
                                newCol.ColumnName = row("ColumnName").ToString()
                                newCol.DataType = CType(row("DataType"), Type)
                                newCol.Unique = Convert.ToBoolean(row("IsUnique"))
                                ' Each schema row describes one result column. AtribNull overrides
                                ' the schema's nullability only towards True.
                                newCol.AllowDBNull = CBool(IIf(AtribNull, AtribNull, Convert.ToBoolean(row("AllowDBNull"))))
                                ' Editavel = True makes every rebuilt column writable; otherwise
                                ' the schema's IsReadOnly flag is kept, so identity or computed
                                ' columns stay locked.
                                newCol.ReadOnly = CBool(IIf(Editavel, False, Convert.ToBoolean(row("IsReadOnly"))))
                                Ds.Columns.Add(newCol)
                            Next
                        Else
                            Ds = Nothing
                        End If
                    Else
                        Ds = Nothing
                    End If
                End If
            End Using

        Catch Ex As Exception
            ' Outside a transaction the error is shown to the user. Inside one it is only stored
            ' in Mula.var, so the caller can roll back and report it itself. In both cases the
            ' method returns Nothing.
            If Transaction Is Nothing Then
                MessageBox.Show(Ex.Message, "Pesquisa de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
            Else
                Mula.var = Ex.Message
            End If
            Ex = Nothing
            Ds = Nothing
        Finally
            ' Runs on every path. Only the command is disposed; the connection stays open for
            ' reuse.
            If cmd IsNot Nothing Then CType(cmd, IDisposable).Dispose()
        End Try

        Return Ds

    End Function

    ''' <summary>
    ''' Returns True at once when SQLConnect is Open. Any other state prompts the user, and Open is
    ''' tried a single time. Open throws on a connection that is not Closed (for example
    ''' Connecting), and that error is shown and yields False.
    ''' </summary>
    Public Function CheckBDConect() As Boolean

        If SQLConnect.State <> ConnectionState.Open Then
            If MessageBox.Show("Conexão não estabelecida." & Chr(13) & "Deseja tentar nova Conexão?", "Banco de Dados", MessageBoxButtons.YesNo, MessageBoxIcon.None) = Windows.Forms.DialogResult.Yes Then

                Try
                    SQLConnect.Open()
                    Return True
                Catch ex As Exception
                    MessageBox.Show(ex.Message, "Conexão Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
                    ex = Nothing
                    Return False
                End Try

            Else
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' The result is a sum of match positions, so only zero versus nonzero means anything. For
    ''' example, "delete from T" gives 1 and "select 1" gives 0. Each word must be followed by a
    ''' space to count, and the text is lowercased and compared case-insensitively.
    ''' </summary>
    Public Function sqlSecurity(ByVal argSql As String) As Integer

        Dim reSql As Integer = InStr(argSql.ToLower, "update ", CompareMethod.Text)
        reSql += InStr(argSql.ToLower, "insert ", CompareMethod.Text) 'Condição para gravação no banco de dados
        reSql += InStr(argSql.ToLower, "delete ", CompareMethod.Text)

        Return reSql

    End Function

    ''' <summary>
    ''' Numbers that parse under the invariant culture are returned untouched, so "12.5", "-3" and
    ''' "1E3" stay unquoted. Anything else becomes a quoted literal with its quotes doubled, so
    ''' "12,5" becomes '12,5'. Callers swap commas for dots before calling.
    ''' </summary>
    Private Function NumeroSql(ByVal valor As String) As String
        Dim num As Decimal
        If Decimal.TryParse(valor, NumberStyles.Float, CultureInfo.InvariantCulture, num) Then Return valor
        Return "'" & Replace(valor, "'", "''", , , CompareMethod.Text) & "'"
    End Function

    ''' <summary>
    ''' Returns a two-element array {column list, value list}, both comma-joined, for the same nodes
    ''' in the same order. Each node needs datafield, defaultvalue and datatype attributes, plus
    ''' unformat for string, numeric and datetime types. aliasins is optional and renames the
    ''' column. The control is looked up by datafield among the form's direct children only, so a
    ''' missing or nested control raises an exception here.
    ''' </summary>
    Public Function FormSqlInsert(ByVal Frms As Form, ByVal Nodes As List(Of XmlNode), Optional ByVal Audit As Integer = 0) As String()

        Dim Saida As New Text.StringBuilder("", 250)
        Dim SaidV As New Text.StringBuilder("", 250)

        Dim strctrl As String = ""
        Dim strqry As String = ""
        Dim strval As String = ""
        Dim strdef As String = ""

        Dim attrAlias As XmlAttribute = Nothing

        For Each node As XmlNode In Nodes

            strqry = ""
            strctrl = node.Attributes("datafield").Value.ToString
            attrAlias = node.Attributes.GetNamedItem("aliasins")
            If attrAlias IsNot Nothing Then strqry = attrAlias.Value.ToString()
            ' An absent or empty aliasins falls back to the datafield name, so the SQL column and
            ' the control name can differ only through aliasins.
            strqry = CType(IIf(strqry = "", strctrl, strqry), String)
            strval = Frms.Controls.Item(strctrl).Text

            ' Only spaces are trimmed; tabs and line breaks typed into the control are kept.
            strval = strval.TrimStart(" ").TrimEnd(" ")
            ' The default is lowercased once here, so keywords like "null", "empty" and "now"
            ' match in any case. A literal default is also emitted in lowercase.
            strdef = node.Attributes("defaultvalue").Value.ToString.ToLower

            Select Case node.Attributes("datatype").Value.ToString.ToLower

                Case "string"
' Any pair of single quotes typed by the user is dropped first, so an entry of just '' counts as
' empty and falls through to the default handling.
GLB1:               strval = strval.Replace("''", "")
                    Select Case strval <> ""
                        Case True
                            ' ClearString removes the mask characters named by unformat, then
                            ' quotes are doubled: O'Neil becomes 'O''Neil'.
                            strval = "'" & Replace(ClearString(strval, node.Attributes("unformat").Value.ToString), "'", "''", , , CompareMethod.Text) & "'"
                        Case Else
                            ' For empty text: "null" emits Null, "empty" or no default emits '',
                            ' and any other default is wrapped in quotes as given.
                            Select Case strdef
                                Case "null"
                                    strval = "Null"
                                Case "empty"
                                    strval = "''"
                                Case Else
                                    Select Case strdef <> ""
                                        Case True
                                            strval = "'" & strdef & "'"
                                        Case Else
                                            strval = "''"
                                    End Select
                            End Select
                    End Select
                ' Any datatype not listed in this Select keeps the trimmed control text unquoted,
                ' exactly as typed.
                Case "double", "decimal", "long", "float", "integer", "number", "keyconta"
GLB2:               Select Case strval <> ""
                        Case True
                            ' The decimal comma becomes a dot before NumeroSql, so "12,50" is
                            ' emitted as 12.50. If the unformatted text still holds a dot, for
                            ' example "1.234,56" becoming "1.234.56", it fails to parse and is
                            ' emitted quoted.
                            strval = NumeroSql(Replace(ClearString(strval, node.Attributes("unformat").Value.ToString), ",", ".", , , CompareMethod.Text))
                        Case Else
                            ' An empty number with no default, or with "null", emits Null. Any
                            ' other default is emitted raw and unquoted, so it must already be a
                            ' valid SQL number.
                            Select Case strdef = "null" Or strdef = ""
                                Case True
                                    strval = "Null"
                                Case Else
                                    Select Case strdef <> ""
                                        Case True
                                            strval = strdef
                                    End Select
                            End Select
                    End Select
                Case "date"
GLB3:               Select Case strval <> ""
                        Case True
                            ' Filled dates go through FormataDados to yyyyMMdd. An empty date uses
                            ' today's date only when the default is "now", and Null otherwise.
                            ' Exit Select leaves only this inner Select.
                            strval = "'" + FormataDados(strval, "yyyyMMdd", "date", 0) + "'"
                            Exit Select
                        Case Else
                            Select Case strdef = "now"
                                Case True
                                    strval = "'" + Now.ToString("yyyyMMdd") + "'"
                                Case Else
                                    strval = "Null"
                            End Select
                    End Select
                Case "datetime"
GLB4:               Select Case strval <> ""
                        Case True
                            ' After unformat strips the separators, the text must read as
                            ' day-month-year digits, a space, and hour-minute-second digits, and
                            ' it is rewritten as yyyyMMdd HH:mm:ss. Any other shape makes
                            ' ParseExact throw a FormatException out of this method.
                            strval = "'" & Date.ParseExact(ClearString(strval, node.Attributes("unformat").Value.ToString()), "ddMMyyyy HHmmss", CultureInfo.InvariantCulture).ToString("yyyyMMdd HH:mm:ss") & "'"
                        Case Else
                            strval = "Null"
                    End Select
                Case "checkbox"
                    ' CInt(True) is -1 in VB, so Abs turns a checked box into "1" and an unchecked
                    ' box into "0".
                    strval = CStr(System.Math.Abs(CInt(CType(Frms.Controls.Item(strctrl), CheckBox).Checked)))
                Case "listbox"
                    ' Stores the position, not the value, and -1 when nothing is selected.
                    strval = CStr(CType(Frms.Controls.Item(strctrl), ListBox).SelectedIndex)
            End Select

            ' Both builders end with a trailing comma, which is cut off when the array is built.
            SaidV.Append(strqry & ",")
            Saida.Append(strval & ",")

            strval = ""

        Next

        ' Audit = 1 adds the creating user and a millisecond timestamp as two extra columns. Both
        ' lists grow together, so columns and values stay aligned.
        If Audit = 1 Then
            SaidV.Append("UserCad,Cadastrado,")
            Saida.Append(EPC.UserNr & ",'" & Now.ToString("yyyyMMdd HH:mm:ss.fff") & "',")
        End If

        ' Substring(0, Length - 1) needs at least one entry. Nodes must be non-empty unless Audit
        ' = 1, or this line throws.
        Dim saidas As String() = {SaidV.ToString.Substring(0, SaidV.Length - 1), Saida.ToString.Substring(0, Saida.Length - 1)}

        SaidV = Nothing
        Saida = Nothing

        Return saidas
    End Function

    ''' <summary>
    ''' Returns {SET list "col=val,...", WHERE text "key=val And ..."}. The value rules follow
    ''' FormSqlInsert, with two differences: a non-keyword string default is always quoted, and
    ''' dates are read with CDate in the current culture instead of FormataDados. NodesKey controls
    ''' are read from the same form and rendered with the same rules as the set list.
    ''' </summary>
    Public Function FormSqlUpdate(ByVal Frms As Form, ByVal Nodes As List(Of XmlNode), ByVal NodesKey As List(Of XmlNode), Optional ByVal Audit As Integer = 0) As String()

        Dim Saida As New Text.StringBuilder("", 250)
        Dim SaidV As New Text.StringBuilder("", 250)

        Dim strctrl As String = ""
        Dim strqry As String = ""
        Dim strval As String = ""

        Dim attrAlias As XmlAttribute = Nothing

        For Each node As XmlNode In Nodes

            strqry = ""
            strctrl = node.Attributes("datafield").Value.ToString
            attrAlias = node.Attributes.GetNamedItem("aliasins")
            If attrAlias IsNot Nothing Then strqry = attrAlias.Value.ToString()
            strqry = CType(IIf(strqry = "", strctrl, strqry), String)
            strval = Frms.Controls.Item(strctrl).Text

            strval = strval.TrimStart(" ").TrimEnd(" ")
            Dim strdef As String = node.Attributes("defaultvalue").Value.ToString.ToLower
            Dim strdtype As String = node.Attributes("datatype").Value.ToString.ToLower

            Select Case strdtype

                Case "string"
STR2:               strval = strval.Replace("''", "")
                    Select Case strval <> ""
                        Case True
                            strval = "'" & Replace(ClearString(strval, node.Attributes("unformat").Value.ToString), "'", "''", , , CompareMethod.Text) & "'"
                        Case Else
                            Select Case strdef
                                Case "null"
                                    strval = "Null"
                                Case "empty"
                                    strval = "''"
                                Case Else
                                    ' A string default of "" also lands here and yields '', which
                                    ' matches the insert path.
                                    strval = "'" & strdef & "'"
                            End Select
                    End Select
                Case "double", "decimal", "long", "float", "integer", "number", "keyconta"
NUM2:               Select Case strval <> ""
                        Case True
                            strval = NumeroSql(Replace(ClearString(strval, node.Attributes("unformat").Value.ToString), ",", ".", , , CompareMethod.Text))
                        Case Else
                            Select Case strdef = "null" Or strdef = ""
                                Case True
                                    strval = "Null"
                                Case Else
                                    Select Case strdef <> ""
                                        Case True
                                            strval = strdef
                                    End Select
                            End Select
                    End Select
                Case "date"
DAT2:               Select Case strval <> ""
                        Case True
                            ' CDate follows the current culture and throws InvalidCastException
                            ' for text that is not a date, for example a half-typed mask.
                            strval = "'" + CDate(strval).ToString("yyyyMMdd") + "'"
                            Exit Select
                        Case Else
                            Select Case strdef = "now"
                                Case True
                                    strval = "'" + Now.ToString("yyyyMMdd") + "'"
                                Case Else
                                    strval = "Null"
                            End Select
                    End Select
                Case "datetime"
DDT2:               Select Case strval <> ""
                        Case True
                            strval = "'" & Date.ParseExact(ClearString(strval, node.Attributes("unformat").Value.ToString()), "ddMMyyyy HHmmss", CultureInfo.InvariantCulture).ToString("yyyyMMdd HH:mm:ss") & "'"
                        Case Else
                            strval = "Null"
                    End Select
                Case "checkbox"
                    strval = CStr(Math.Abs(CInt(CType(Frms.Controls.Item(strctrl), CheckBox).Checked)))
                Case "listbox"
                    strval = CStr(CType(Frms.Controls.Item(strctrl), ListBox).SelectedIndex)
            End Select

            ' Each field becomes one "col=value," pair; the last comma is removed when the array
            ' is built.
            SaidV.Append(strqry & "=" & strval & ",")
            strval = ""

        Next

        ' Audit = 1 stamps the update time (to the second) and EPC.UserNr into the SET list.
        If Audit = 1 Then SaidV.Append("Atualizado='" & Now.ToString("yyyyMMdd HH:mm:ss") & "',UserAlt=" & EPC.UserNr & ",")

        For Each node As XmlNode In NodesKey

            strqry = ""
            strctrl = node.Attributes("datafield").Value.ToString
            attrAlias = node.Attributes.GetNamedItem("aliasins")
            If attrAlias IsNot Nothing Then strqry = attrAlias.Value.ToString()
            strqry = CType(IIf(strqry = "", strctrl, strqry), String)

            strval = Frms.Controls.Item(strctrl).Text

            strval = strval.TrimStart(" ").TrimEnd(" ")
            Dim strdef As String = node.Attributes("defaultvalue").Value.ToString.ToLower
            Dim strdtype As String = node.Attributes("datatype").Value.ToString.ToLower

            Select Case strdtype

                Case "string"
STR3:               strval = strval.Replace("''", "")
                    Select Case strval <> ""
                        Case True
                            strval = "'" & Replace(ClearString(strval, node.Attributes("unformat").Value.ToString), "'", "''", , , CompareMethod.Text) & "'"
                        Case Else
                            Select Case strdef
                                Case "null"
                                    strval = "Null"
                                Case "empty"
                                    strval = "''"
                                Case Else
                                    strval = "'" & strdef & "'"
                            End Select
                    End Select
                Case "double", "decimal", "long", "float", "integer", "number", "keyconta"
NUM3:               Select Case strval <> ""
                        Case True
                            strval = NumeroSql(Replace(ClearString(strval, node.Attributes("unformat").Value.ToString), ",", ".", , , CompareMethod.Text))
                        Case Else
                            Select Case strdef = "null" Or strdef = ""
                                Case True
                                    strval = "Null"
                                Case Else
                                    Select Case strdef <> ""
                                        Case True
                                            strval = strdef
                                    End Select
                            End Select
                    End Select
                Case "date"
DAT3:               Select Case strval <> ""
                        Case True
                            strval = "'" + CDate(strval).ToString("yyyyMMdd").ToString + "'"
                        Case Else
                            Select Case strdef = "now"
                                Case True
                                    strval = "'" + Now.ToString("yyyyMMdd") + "'"
                                Case Else
                                    strval = "Null"
                            End Select
                    End Select
                Case "datetime"
DDT3:               Select Case strval <> ""
                        Case True
                            strval = "'" & Date.ParseExact(ClearString(strval, node.Attributes("unformat").Value.ToString()), "ddMMyyyy HHmmss", CultureInfo.InvariantCulture).ToString("yyyyMMdd HH:mm:ss") & "'"
                        Case Else
                            strval = "Null"
                    End Select
                Case "checkbox"
                    strval = CStr(Math.Abs(CInt(CType(Frms.Controls.Item(strctrl), CheckBox).Checked)))
                Case "listbox"
                    strval = CStr(CType(Frms.Controls.Item(strctrl), ListBox).SelectedIndex)
            End Select

            ' "= Null" never matches in SQL, so a Null key is written with "Is Null". For example,
            ' two keys give "Codigo=5 And Filial Is Null".
            Select Case strval = "Null"
                Case True
                    Saida.Append(strqry & " Is " & strval & " And ")
                Case Else
                    Saida.Append(strqry & "=" & strval & " And ")
            End Select

            strval = ""

        Next

        Dim saidas As String()

        ' Five characters cut the trailing " And ". With no key nodes the WHERE element is an
        ' empty string, while the SET element still needs at least one field or audit pair.
        If Saida.Length > 0 Then
            saidas = {SaidV.ToString.Substring(0, SaidV.Length - 1), Saida.ToString.Substring(0, Saida.Length - 5)}
        Else
            saidas = {SaidV.ToString.Substring(0, CType(SaidV.Length - 1, Integer)), Saida.ToString}
        End If

        SaidV = Nothing
        Saida = Nothing

        Return saidas
    End Function

    ''' <summary>
    ''' Builds a comma-separated select list of table prefix + separator + column. For example,
    ''' tbalias "c", tbSep "." and datafield Nome give "c.Nome", and a non-empty aliasins replaces
    ''' the column part. Unlike the insert and update builders, every node must carry both aliasins
    ''' and the tagTable attribute, since they are read with the indexer.
    ''' </summary>
    Public Function FormSelect(ByVal Nodes As List(Of XmlNode), Optional ByVal tagTable As String = "tbalias", Optional ByVal tbSep As String = "") As String

        Dim Saida As New Text.StringBuilder("", 60)
        Dim str As String = ""
        Dim ali As String = ""

        For Each node As XmlNode In Nodes
            ali = ""
            str = node.Attributes("datafield").Value.ToString
            ali = node.Attributes("aliasins").Value.ToString()
            str = CType(node.Attributes(tagTable).Value.ToString + tbSep & IIf(ali = "", str, ali), String)
            Saida.Append(str & ",")
        Next

        Dim strsaida As String
        If Saida.Length > 0 Then
            strsaida = Saida.ToString.Substring(0, Saida.Length - 1)
        Else
            strsaida = ""
        End If

        Saida = Nothing

        Return strsaida

    End Function

    ''' <summary>
    ''' Same result as FormSelect but over an XmlNodeList. An empty tagTable drops the prefix and
    ''' separator, leaving just the column or alias names.
    ''' </summary>
    Public Function NodesSelect(ByVal Nodes As XmlNodeList, Optional ByVal tagTable As String = "tbalias", Optional ByVal tbSep As String = "") As String

        Dim Saida As New Text.StringBuilder("", 60)
        Dim str As String = ""
        Dim ali As String = ""

        For Each node As XmlNode In Nodes
            ali = ""
            str = node.Attributes("datafield").Value.ToString
            ali = node.Attributes("aliasins").Value.ToString()
            If tagTable <> "" Then
                str = CType(node.Attributes(tagTable).Value.ToString + tbSep & IIf(ali = "", str, ali), String)
            Else
                str = CType(IIf(ali = "", str, ali), String)
            End If

            Saida.Append(str & ",")
        Next

        Dim strsaida As String
        If Saida.Length > 0 Then
            ' TrimEnd removes every trailing comma, not just the one added by the loop.
            strsaida = Saida.ToString.TrimEnd(",")
        Else
            strsaida = ""
        End If

        Saida = Nothing

        Return strsaida

    End Function

    ''' <summary>
    ''' All three checks must pass. The interface and network-availability tests run first, then a
    ''' DNS lookup of My.Settings.HostInternet. Success means the name resolved; the host itself is
    ''' never contacted. bomsg decides whether each failure is also shown in a message box.
    ''' </summary>
    Public Function WebConnection(Optional ByVal bomsg As Boolean = False) As Boolean

        If System.Net.NetworkInformation.NetworkInterface.GetIsNetworkAvailable Then

            If My.Computer.Network.IsAvailable Then

                Try
                    Dim iPHostEntry As System.Net.IPHostEntry = System.Net.Dns.GetHostEntry(My.Settings.HostInternet)
                    Return True
                Catch ex As Exception
                    If bomsg Then MessageBox.Show(ex.Message, "Conexão Internet", MessageBoxButtons.OK, MessageBoxIcon.None)
                    ex = Nothing
                    Return False
                End Try

            Else
                If bomsg Then MessageBox.Show("Sem Acesso", "Conexão Internet", MessageBoxButtons.OK, MessageBoxIcon.None)
                Return False
            End If

        Else
            If bomsg Then MessageBox.Show("Sem Acesso", "Conexão Internet", MessageBoxButtons.OK, MessageBoxIcon.None)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Runs a stored delete script fetched by Nome/Numero from FormQuery, after replacing :parg:
    ''' and :pargdel:. The script is split into lines by CRLF. An optional first line containing
    ''' "update" is an after-delete statement. Then come pairs of a check query and its block
    ''' message. The delete statement sits third from the end, followed by its success and failure
    ''' messages. Returns 1 only when the delete affected rows, and 0 when blocked, failed, or the
    ''' script is missing.
    ''' </summary>
    Public Function SQLDelete(ByVal Container As Object, ByVal Nome As String, ByVal Numero As String, ByVal pArg As String, ByVal pArgDel As String) As Integer

        Dim Ret As Integer = 0
        Dim cGrv As SqlCommand
        Dim DL As Long

        Dim wId As String = ""
        Dim gupdate As Integer = 0
        Dim bqry As Integer = 0
        Dim I As Integer = 0

        Dim sql As String = GETDBQuery(Nome, Numero)

        If sql = "" Then Exit Function
        sql = Replace(sql, ":parg:", pArg, , , CompareMethod.Text)
        ' With no separate delete argument, :pargdel: receives the same value as :parg:.
        If pArgDel = "" Then pArgDel = pArg
        sql = Replace(sql, ":pargdel:", pArgDel, , , CompareMethod.Text)

        Dim cmds() As String = Split(sql, vbCrLf, , CompareMethod.Text)
        Dim tb As Integer = UBound(cmds)
        ' A script ending in CRLF leaves an empty last element, which is excluded from the index
        ' range.
        If cmds(tb) = "" Then tb = tb - 1
        cGrv = SQLConnect.CreateCommand()

        gupdate = 0
        ' An update line only counts when it is first; the loop then starts at the first check
        ' line. Step 2 skips each message line that follows a check.
        If InStr(1, cmds(0), "update", CompareMethod.Text) > 0 Then gupdate = 1

        For I = gupdate To tb Step 2
            If cmds(I) = "" Or InStr(1, cmds(I), "delete", CompareMethod.Text) > 0 Then
                cmds(tb - 2) = Replace(cmds(tb - 2), ":pargdel:", pArgDel, , , CompareMethod.Text)
                cGrv = SQLConnect.CreateCommand()
                cGrv.CommandText = cmds(tb - 2)
                Try
                    ' A failing delete is swallowed and treated as zero rows, so the user sees the
                    ' failure message instead of the exception.
                    DL = cGrv.ExecuteNonQuery()
                Catch ex As Exception
                    ex = Nothing
                    DL = 0
                Finally
                    cGrv.Dispose()
                End Try

                If DL > 0 Then
                    Ret = 1
                    MsgBox(cmds(I + 1), MsgBoxStyle.Information, "EXCLUSÃO")
                Else
                    MsgBox(cmds(I + 2), MsgBoxStyle.Information, "EXCLUSÃO")
                End If
                Exit For

            ElseIf GETSQLX(Container, cmds(I), 0, 0, 0) Then

                If rsreader IsNot Nothing Then
                    For A As Integer = 0 To rsreader.FieldCount - 1
                        ' Each :ColumnName: marker in the message line is replaced by that
                        ' column's value from the blocking row, in any letter case.
                        cmds(I + 1) = Replace(cmds(I + 1), ":" & rsreader.GetName(A).ToString & ":", rsreader(A).ToString, , , CompareMethod.Text)
                    Next
                    rsreader.Close()
                    ' bqry = 1 marks the delete as blocked, which also stops the update line from
                    ' running afterwards.
                    bqry = 1
                    MsgBox(cmds(I + 1), MsgBoxStyle.Information, "EXCLUSÃO BLOQUEADA")
                    Exit For
                End If

            End If

        Next

        ' The update line runs after the delete, and only when no check blocked it. It also runs
        ' when the delete itself affected no rows. Its errors are shown to the user.
        If bqry = 0 And gupdate = 1 Then

            cmds(0) = Replace(cmds(0), ":pargdel:", pArgDel, , , CompareMethod.Text)
            cGrv = SQLConnect.CreateCommand()
            cGrv.CommandText = cmds(0)
            Try
                DL = cGrv.ExecuteNonQuery()
            Catch ex As Exception
                MessageBox.Show(ex.Message, "EXCLUSÃO", MessageBoxButtons.OK, MessageBoxIcon.None)
                ex = Nothing
                DL = 0
            Finally
                cGrv.Dispose()
            End Try

        End If

        Return Ret

    End Function

    ''' <summary>
    ''' Same script layout and flow as SQLDelete. Here the FormQuery row is fetched with its
    ''' component list, and control values are substituted through XSQLReplace before the argument
    ''' markers. Returns the row count of the last statement executed: the update count when the
    ''' update line runs, otherwise the delete count. It returns 0 when blocked, failed, or not
    ''' found, and update errors are not shown.
    ''' </summary>
    Public Function XSQLDelete(ByVal Container As Object, ByVal Nome As String, ByVal Numero As String, ByVal pArg As String, ByVal pArgDel As String) As Integer

        Dim DL As Integer = 0
        Dim cGrv As SqlCommand
        Dim gupdate As Integer = 0
        Dim bqry As Integer = 0
        Dim wId As String = ""
        Dim I As Integer

        Dim sql As String = GETDBQuery(Nome, Numero, 1)
        If sql = "" Then Exit Function

        ' GETDBQuery returns "Query;:where:Componentes;", so the split yields the query (ending in
        ' ";") and the component list. All semicolons are stripped from the list before
        ' XSQLReplace reads it as comma-separated names.
        Dim wheras() As String = Split(sql, ":where:")

        sql = wheras(0)
        ' XSQLReplace takes a Control, so Container must be a control whose direct children are
        ' the named fields, or the late-bound conversion fails.
        sql = XSQLReplace(Container, sql, Replace(wheras(1), ";", ""))

        sql = Replace(sql, ":parg:", pArg, , , CompareMethod.Text)
        ' Removes the ";" that GETDBQuery appended after the query text.
        If sql.Last = ";" Then sql = sql.Substring(0, sql.Length - 1)
        wheras = Nothing

        If pArgDel = "" Then pArgDel = pArg
        sql = Replace(sql, ":pargdel:", pArgDel, , , CompareMethod.Text)

        Dim cmds() As String = Split(sql, vbCrLf, , CompareMethod.Text)
        Dim tb As Integer = UBound(cmds)
        If cmds(tb) = "" Then tb = tb - 1
        cGrv = SQLConnect.CreateCommand()

        gupdate = 0
        If InStr(1, cmds(0), "update", CompareMethod.Text) > 0 Then gupdate = 1

        For I = gupdate To tb Step 2
            If cmds(I) = "" Or InStr(1, cmds(I), "delete", CompareMethod.Text) > 0 Then

                cmds(tb - 2) = Replace(cmds(tb - 2), ":pargdel:", pArgDel, , , CompareMethod.Text)

                cGrv = SQLConnect.CreateCommand()
                cGrv.CommandText = cmds(tb - 2)
                Try
                    DL = cGrv.ExecuteNonQuery()
                Catch ex As Exception
                    ex = Nothing
                    DL = 0
                Finally
                    cGrv.Dispose()
                End Try

                If DL > 0 Then
                    MsgBox(cmds(I + 1), MsgBoxStyle.Information, "EXCLUSÃO")
                Else
                    MsgBox(cmds(I + 2), MsgBoxStyle.Information, "EXCLUSÃO")
                End If
                Exit For

            ElseIf GETSQLX(Container, cmds(I), 0, 0, 0) Then

                If rsreader IsNot Nothing Then
                    For A As Integer = 0 To rsreader.FieldCount - 1
                        cmds(I + 1) = Replace(cmds(I + 1), ":" & rsreader.GetName(A).ToString & ":", rsreader(A).ToString, , , CompareMethod.Text)
                    Next
                    rsreader.Close()
                    bqry = 1
                    MsgBox(cmds(I + 1), MsgBoxStyle.Information, "EXCLUSÃO BLOQUEADA")
                    Exit For
                End If

            End If

        Next

        If bqry = 0 And gupdate = 1 Then

            cmds(0) = Replace(cmds(0), ":pargdel:", pArgDel, , , CompareMethod.Text)

            cGrv = SQLConnect.CreateCommand()
            cGrv.CommandText = cmds(0)
            Try
                DL = cGrv.ExecuteNonQuery()
            Catch ex As Exception
                ex = Nothing
                DL = 0
            Finally
                cGrv.Dispose()
            End Try

        End If

        Return DL

    End Function

    ''' <summary>
    ''' Rewrites the "_%" marker that query templates put after a LIKE value. For example, Nome Like
    ''' 'ANA'_% becomes Nome Like 'ANA%'. When the text already holds a leading wildcard, as in Nome
    ''' Like '%ANA'_%, the marker is dropped and the result is Nome Like '%ANA'. An empty field
    ''' rendered as Is Null_% becomes '%'.
    ''' </summary>
    Public Function SQLLike(ByVal sql As String) As String

        sql = Replace(sql, "Is Null_%", "'%'", , , CompareMethod.Text)
        ' This test looks at the whole statement, so one leading wildcard anywhere changes how
        ' every '_% in it is rewritten.
        If InStr(1, sql, "'%") > 0 Then
            sql = Replace(sql, ("'_%"), ("'"), , , CompareMethod.Text)
        Else
            sql = Replace(sql, ("'_%"), ("%'"))
        End If
        sql = Replace(sql, "Null_%", "'%'", , , CompareMethod.Text)
        sql = Replace(sql, ("_%"), ("'%'"))
        ' Collapses doubled wildcards produced when a value already ended in % before the marker
        ' was expanded.
        sql = Replace(sql, ("%%"), ("%"))

        Return sql

    End Function

    ''' <summary>
    ''' Runs a query into the module-level rsreader and returns 1 when it has rows, or 0 when it has
    ''' none, the connection is closed, or the query failed. nClear = 1 clears the container's
    ''' matching controls on an empty result. nDisplay = 1 copies the first row into controls with
    ''' matching names. nClose = 1 reads and closes. nClose = 2 leaves the reader unread for the
    ''' caller to loop. Any other value leaves it open on the first row, to be closed with
    ''' closersreader.
    ''' </summary>
    Public Function GETSQLX(ByVal Container As Object, ByVal sql As String, ByVal nClear As Integer, ByVal nDisplay As Integer, ByVal nClose As Integer, Optional ByVal Transaction As SqlClient.SqlTransaction = Nothing) As Integer

        If SQLConnect.State = ConnectionState.Closed Then
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0 : Exit Function
        End If

        ' Every query passed here goes through SQLLike, so any literal "_%" in it is rewritten as
        ' well.
        sql = SQLLike(sql)

        Dim cGrv As SqlClient.SqlCommand
        Dim dt As SqlDataAdapter

        cGrv = New SqlClient.SqlCommand(sql, SQLConnect)

        If Transaction IsNot Nothing Then cGrv.Transaction = Transaction

        dt = New SqlDataAdapter(cGrv)

        Dim TF As Integer = 0
        Cursor.Current = Cursors.WaitCursor

        ' The shared reader from an earlier call is closed first, because a connection without
        ' multiple active result sets rejects a new reader while one is open.
        If rsreader IsNot Nothing Then If Not rsreader.IsClosed Then rsreader.Close()

        Try

            rsreader = cGrv.ExecuteReader()

            If Not rsreader.HasRows Then
                ' ClearReaderControls reads field names from the still-open empty reader, so it
                ' must run before the close below.
                If nClear = 1 Then ClearReaderControls(Container)
                rsreader.Close()
                rsreader = Nothing
            Else
                If nClose <> 2 Then

                    rsreader.Read()

                    If nDisplay = 1 Then MoveReaderToControls(Container)
                    If nClose = 1 Then rsreader.Close() : rsreader = Nothing
                End If
                TF = 1
            End If
            Cursor.Current = Cursors.Default

        Catch ex As Exception
            Cursor.Current = Cursors.Default
            ' Errors show the offending SQL and then the full exception, and the method returns 0.
            MsgBox(sql, MsgBoxStyle.Information, "ERRO LEITURA BANCO DE DADOS")
            MsgBox(ex.ToString)
        End Try

        Return TF

    End Function

    ''' <summary>
    ''' The first six characters after leading spaces choose the mode. delete, update and insert
    ''' return the affected row count as a number. Anything else returns the first row's fields
    ''' joined by tabs, for example "Ana" &amp; Chr(9) &amp; "30". With no row, retPadrao "0;0"
    ''' gives "0" &amp; Chr(9) &amp; "0", and no retPadrao gives "". Errors return "" and leave the
    ''' message in Mula.var.
    ''' </summary>
    Public Function EXECSQL(ByVal sql As String, Optional ByVal Transaction As SqlClient.SqlTransaction = Nothing, Optional ByVal retPadrao As String = "") As Object

        sql = sql.TrimStart(" ")

        Dim cGrv As SqlClient.SqlCommand = New SqlClient.SqlCommand(sql, SQLConnect)
        Dim dt As SqlDataAdapter = New SqlDataAdapter(cGrv)

        Dim DL As Integer = 0
        EXECSQL = ""
        Mula.var = ""

        Try

            If Transaction IsNot Nothing Then cGrv.Transaction = Transaction

            ' Statements shorter than six characters make Substring throw, which ends in the Catch
            ' with "" as result.
            If sql.Substring(0, 6).ToLower = "delete" Then
                DL = cGrv.ExecuteNonQuery()
                EXECSQL = DL
            ElseIf sql.Substring(0, 6).ToLower = "update" Then
                DL = cGrv.ExecuteNonQuery()
                EXECSQL = DL
            ElseIf sql.Substring(0, 6).ToLower = "insert" Then

                DL = cGrv.ExecuteNonQuery()
                EXECSQL = DL

            Else

                Dim Ret As String = ""
                Dim rs As SqlDataReader = cGrv.ExecuteReader()

                If rs.HasRows Then
                    rs.Read()

                    For A As Integer = 0 To rs.FieldCount - 1
                        Ret &= rs(A).ToString & Chr(9)
                    Next
                    ' Drops the trailing tab after the last field.
                    Ret = Ret.Substring(0, Ret.Length - 1)
                    EXECSQL = Ret : Ret = ""
                ElseIf retPadrao <> "" Then

                    Dim aRet() As String = retPadrao.Split(";")

                    For A As Integer = 0 To aRet.Count - 1
                        Ret &= aRet(A) & Chr(9)
                    Next
                    Ret = Ret.Substring(0, Ret.Length - 1)

                    EXECSQL = Ret : Ret = ""

                    aRet = Nothing
                End If

                rs.Close()
                rs = Nothing

            End If

        Catch ex As Exception
            Mula.var = ex.Message.ToString
            EXECSQL = ""
        Finally
            cGrv.Dispose()
        End Try

        Return EXECSQL

    End Function

    ''' <summary>
    ''' Copies form values into dtRow. TextBox, CheckBox and ListBox controls map to columns by
    ''' name. Then cells of dgRow are copied for grid columns whose node has a non-empty "from" and
    ''' a positive "notify". The row is changed in place, so boRet = False still updates it and just
    ''' returns Nothing.
    ''' </summary>
    Public Function FormToDataRow(ByVal dtRow As DataRow, ByVal Frm As Form, ByVal xmlform As XmlNodeList, ByVal dgRow As DataGridViewRow, ByVal Nodes As XmlNodeList, Optional ByVal boRet As Boolean = True) As DataRow

        Dim strf As String = ""
        Dim stre As String = ""
        Dim nrE As Integer = 0
        Dim nrC As Integer = xmlform.Count

        For Each ct As Control In Frm.Controls

            If TypeOf ct Is TextBox Or TypeOf ct Is CheckBox Or TypeOf ct Is ListBox Then

                stre = ct.Name
                ' A control's TabIndex is its link to the XML description: TabIndex n pairs with
                ' xmlform(n - 1). For example, a box with TabIndex 3 uses the third node.
                nrE = ct.TabIndex - 1

                If (nrE > -1) And (nrE < nrC) Then

                    If xmlform(nrE).Attributes.GetNamedItem("aliasins") IsNot Nothing Then
                        ' The alias replaces the column name only when the paired node's datafield
                        ' equals the control name (ignoring case) and aliasins is non-empty.
                        If stre.ToLower = xmlform(nrE).Attributes("datafield").InnerText.ToLower And xmlform(nrE).Attributes("aliasins").InnerText <> "" Then
                            stre = xmlform(nrE).Attributes("aliasins").InnerText
                        End If
                    End If

                End If

                If dtRow.Table.Columns.Contains(stre) Then

                    If TypeOf ct Is TextBox Then

                        Dim StrTipo As Type = dtRow.Table.Columns(stre).DataType
                        If StrTipo Is GetType(Double) _
                             OrElse StrTipo Is GetType(Decimal) _
                             OrElse StrTipo Is GetType(Integer) _
                             OrElse StrTipo Is GetType(Short) Then

                            If ct.Text <> "" Then
                                ' Dots are removed as thousand separators before the string is
                                ' stored, so "1.234,56" is stored as "1234,56" and converted by
                                ' the DataRow to the column type.
                                dtRow(stre) = ct.Text.Replace(".", "")
                            ElseIf ct.TabIndex > 0 Then
                                ' The default lookup indexes xmlform by TabIndex - 1 directly, so
                                ' an empty numeric or text box needs a TabIndex no larger than
                                ' xmlform.Count.
                                If xmlform(ct.TabIndex - 1).Attributes("defaultvalue").InnerText = "" Then
                                    ' AllowDBNull is switched on before storing DBNull; otherwise
                                    ' the assignment would throw on a non-nullable column.
                                    dtRow.Table.Columns(stre).AllowDBNull = True
                                    dtRow(stre) = DBNull.Value
                                Else
                                    dtRow(stre) = xmlform(ct.TabIndex - 1).Attributes("defaultvalue").InnerText
                                End If
                            Else
                                dtRow.Table.Columns(stre).AllowDBNull = True
                                dtRow(stre) = DBNull.Value
                            End If

                        ElseIf StrTipo Is GetType(DateTime) Then
                            If ct.Text <> "" Then
                                dtRow(stre) = ct.Text
                            Else
                                dtRow.Table.Columns(stre).AllowDBNull = True
                                dtRow(stre) = DBNull.Value
                            End If
                        Else
                            If ct.Text <> "" Then
                                dtRow(stre) = ct.Text
                            ElseIf ct.TabIndex > 0 Then
                                If xmlform(ct.TabIndex - 1).Attributes("defaultvalue").InnerText = "" Then
                                    dtRow.Table.Columns(stre).AllowDBNull = True
                                    dtRow(stre) = DBNull.Value
                                Else
                                    Select Case xmlform(ct.TabIndex - 1).Attributes("defaultvalue").InnerText.ToLower
                                        Case "empty", "", "''"
                                            dtRow(stre) = ""
                                        Case Else
                                            dtRow(stre) = xmlform(ct.TabIndex - 1).Attributes("defaultvalue").InnerText
                                    End Select
                                End If
                            Else
                                dtRow.Table.Columns(stre).AllowDBNull = True
                                dtRow(stre) = DBNull.Value
                            End If
                        End If

                    ElseIf TypeOf ct Is CheckBox Then

                        ' Checked becomes 1 and unchecked 0, since CInt(True) is -1.
                        dtRow(stre) = Math.Abs(CInt(CType(ct, CheckBox).Checked))

                    ElseIf TypeOf ct Is ListBox Then

                        ' The ListBox must be data-bound for SelectedValue to carry a value;
                        ' otherwise the column gets DBNull.
                        If CType(ct, ListBox).SelectedValue IsNot Nothing Then
                            dtRow(stre) = CType(ct, ListBox).SelectedValue
                        Else
                            dtRow.Table.Columns(stre).AllowDBNull = True
                            dtRow(stre) = DBNull.Value
                        End If

                    End If

                End If
            End If

        Next

        If dgRow IsNot Nothing Then

            Dim wnodesL As Integer = Nodes.Count - 1

            For Each cl As DataGridViewCell In dgRow.Cells
                ' Only grid columns whose index is below the node count are considered, but the
                ' node itself is picked by the number stored in the header cell's Tag.
                If cl.ColumnIndex <= wnodesL Then
                    stre = cl.DataGridView.Columns(cl.ColumnIndex).Name
                    nrE = Val(cl.DataGridView.Columns(cl.ColumnIndex).HeaderCell.Tag)

                    With Nodes(nrE)
                        If .Attributes("from") IsNot Nothing Then
                            If .Attributes("from").InnerText <> "" Then

                                If .Attributes("aliasins").InnerText <> "" Then
                                    stre = .Attributes("aliasins").InnerText
                                End If

                                If Val(.Attributes("notify").InnerText) > 0 Then
                                    If dtRow.Table.Columns.Contains(stre) Then

                                        Dim StrTipo As Type = dtRow.Table.Columns(stre).DataType

                                        If StrTipo Is GetType(Double) _
                                            OrElse StrTipo Is GetType(Decimal) _
                                            OrElse StrTipo Is GetType(Integer) _
                                            OrElse StrTipo Is GetType(Short) Then

                                            If Not (cl.FormattedValue = "") Then

                                                dtRow(stre) = CType(cl.FormattedValue.ToString().Replace(".", ""), String)

                                            Else
                                                dtRow.Table.Columns(stre).AllowDBNull = True
                                                dtRow(stre) = DBNull.Value
                                            End If

                                        ElseIf StrTipo Is GetType(DateTime) Then
                                            If Not (cl.FormattedValue = "") Then
                                                dtRow(stre) = cl.FormattedValue
                                            Else
                                                dtRow.Table.Columns(stre).AllowDBNull = True
                                                dtRow(stre) = DBNull.Value
                                            End If
                                        Else
                                            If Not (cl.FormattedValue = "") Then
                                                dtRow(stre) = cl.FormattedValue
                                            Else
                                                ' An empty cell becomes DBNull when the node has no
                                                ' default, and "" for "empty" or "''". Any other
                                                ' default leaves the column as it was.
                                                Select Case .Attributes("defaultvalue").InnerText
                                                    Case ""
                                                        dtRow.Table.Columns(stre).AllowDBNull = True
                                                        dtRow(stre) = DBNull.Value
                                                    Case "empty", "''"
                                                        dtRow(stre) = ""
                                                End Select
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End With

                End If
            Next

        End If

        Return CType(IIf(boRet, dtRow, Nothing), DataRow)

    End Function

    ''' <summary>
    ''' Closes the shared reader left open by GETSQLX (nClose 0 or 2) and resets it, so the next
    ''' query can open a new one.
    ''' </summary>
    Public Sub closersreader()

        If rsreader IsNot Nothing Then
            If Not rsreader.IsClosed Then rsreader.Close()
            rsreader = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Fetches the stored script for Nome/Numero from FormQuery using parameters; Nothing arguments
    ''' are sent as "". Only the first row counts, and "" means no row was found. retWhere = 1
    ''' returns "Query;:where:Componentes;", the shape XSQLDelete splits on. The shared rsreader
    ''' must be closed beforehand on a connection without multiple active result sets, or
    ''' ExecuteReader throws out of this method.
    ''' </summary>
    Public Function GETDBQuery(ByVal Nome As String, ByVal Numero As String, Optional ByVal retWhere As Integer = 0, Optional ByVal Transaction As SqlClient.SqlTransaction = Nothing) As String

        Dim sql As String = "Select Query,Componentes From FormQuery where Consulta = @Nome And Numero = @Numero"
        Dim cGrv As SqlCommand
        Dim rs As SqlDataReader

        cGrv = New SqlCommand(sql, SQLConnect)
        cGrv.Parameters.AddWithValue("@Nome", If(Nome, ""))
        cGrv.Parameters.AddWithValue("@Numero", If(Numero, ""))

        If Transaction IsNot Nothing Then cGrv.Transaction = Transaction

        rs = cGrv.ExecuteReader()

        Dim strout As String = ""

        If rs.HasRows Then

            rs.Read()
            If retWhere = 1 Then
                strout = rs(0).ToString & ";:where:" & rs(1).ToString & ";"
            Else
                strout = rs(0).ToString
            End If

        End If

        rs.Close()

        cGrv.Dispose()

        Return strout

    End Function

    ''' <summary>
    ''' Returns the stored query text up to its first ";". ctrEntidade receives the text after
    ''' strTag, or after ":ctrls:" when strTag is empty or "mula", up to the next ";" with CR/LF
    ''' removed. wheEntidade receives the Componentes column. With strTag "mula", Mula.var keeps
    ''' everything after the first ";" without line breaks or leading spaces.
    ''' </summary>
    Public Function GETDBQueryx(ByVal Nome As String, ByVal Numero As String, ByRef ctrEntidade As String, ByRef wheEntidade As String, Optional ByVal strTag As String = "", Optional ByVal Transaction As SqlClient.SqlTransaction = Nothing) As String

        Dim ret As String = ""
        Mula.var = ""
        Dim rets As String = ""
        Dim sql As String = "Select Query,Componentes From FormQuery where Consulta = '" & Replace(Nome, "'", "''") & "' And Numero = '" & Replace(Numero, "'", "''") & "'"
        ' RetDataTable clears Mula.var again before querying. On failure in a transaction, it
        ' leaves the error message there instead.
        Dim DT As DataTable = RetDataTable(sql, Transaction)
        Dim Ini As Integer = 0

        If DT IsNot Nothing Then

            If DT.Rows.Count > 0 Then
                rets = DT.Rows(0).Item(0)
                ctrEntidade = ""
                wheEntidade = ""

                If strTag <> "" And strTag.ToLower <> "mula" Then
                    Ini = InStr(1, rets, strTag, CompareMethod.Text)
                    If Ini > 0 Then
                        Ini = CType(Ini + Len(strTag), Integer)
                        ' The tagged value must end with a ";" somewhere after the tag. For
                        ' example, "Select ...;:ctrls:txtA,txtB;" gives "txtA,txtB".
                        ctrEntidade = Mid(rets, Ini, InStr(Ini, rets, ";") - Ini)
                        ctrEntidade = Replace(Replace(ctrEntidade, vbCr, ""), vbLf, "")
                    End If
                Else
                    Ini = InStr(1, rets, ":ctrls:", CompareMethod.Text)
                    If Ini > 0 Then
                        Ini = CType(Ini + Len(":ctrls:"), Integer)
                        ctrEntidade = Mid(rets, Ini, InStr(Ini, rets, ";") - Ini)
                        ctrEntidade = Replace(Replace(ctrEntidade, vbCr, ""), vbLf, "")
                    End If
                End If

                If Not IsDBNull(DT.Rows(0).Item(1)) Then wheEntidade = DT.Rows(0).Item(1)

                Ini = InStr(1, rets, ";", CompareMethod.Text)
                If Ini > 0 Then

                    If Ini < rets.Length Then
                        ' Ini is the 1-based position of the first ";", so Substring(Ini) starts
                        ' just after it, and Substring(0, Ini - 1) keeps everything before it.
                        If strTag.ToLower = "mula" Then Mula.var = rets.Substring(Ini, rets.Length - Ini).Replace(vbLf, "").Replace(vbCr, "").TrimStart(" ")
                        rets = rets.Substring(0, CType(Ini - 1, Integer))
                    Else
                        rets = rets.Substring(0, CType(Ini - 1, Integer))
                    End If

                End If

                DT.Clear()
            End If
        End If

        DT = Nothing

        ret = rets
        Return ret

    End Function

    ''' <summary>
    ''' Fills controls from the current row of the shared rsreader, which must already be positioned
    ''' on a row, as GETSQLX does before calling it. Each column from nIni on goes to the control of
    ''' the same name in Frm.Controls. A column with no such control raises inside the Try and is
    ''' skipped silently.
    ''' </summary>
    Public Sub MoveReaderToControls(ByVal Frm As Object, Optional ByVal nIni As Integer = 0)

        Dim A As Integer

        For A = nIni To rsreader.FieldCount - 1

            Try

                Select Case True

                    Case TypeOf Frm.Controls(rsreader.GetName(A)) Is TextBox

                        With CType(Frm.Controls(rsreader.GetName(A)), TextBox)
                            ' A non-empty AccessibleName is used as formatting metadata.
                            ' FormataDados gets the raw value, AccessibleDescription as the
                            ' format, and AccessibleName as the kind.
                            If .AccessibleName Is Nothing Then
                                .Text = rsreader(A).ToString
                            ElseIf .AccessibleName = "" Then
                                .Text = rsreader(A).ToString
                            Else
                                .Text = FormataDados(rsreader(A).ToString, .AccessibleDescription, .AccessibleName, 0)
                            End If
                        End With

                    Case TypeOf Frm.Controls(rsreader.GetName(A)) Is CheckBox

                        With CType(Frm.Controls(rsreader.GetName(A)), CheckBox)
                            ' Val reads the leading number, so "1" checks the box, while "0" or
                            ' text without leading digits leaves it unchecked.
                            .Checked = CBool(Val(rsreader(A).ToString))
                        End With

                    Case TypeOf Frm.Controls(rsreader.GetName(A)) Is ListBox

                        With CType(Frm.Controls(rsreader.GetName(A)), ListBox)

                            If .DisplayMember = "" Then
                                .Text = rsreader(A).ToString
                            ' With DisplayMember "getname", the items must be ComboEstru objects,
                            ' and the first whose getId equals the column value is selected.
                            ElseIf .DisplayMember.ToLower = "getname" Then
                                For W As Integer = 0 To .Items.Count

                                    Dim Icm = CType(.Items(W), ComboEstru)

                                    If Icm.getId = rsreader(A).ToString Then
                                        .SelectedIndex = W
                                        Exit For
                                    End If
                                Next
                            Else
                                ' Any other DisplayMember means the list is data-bound, so
                                ' selection goes through SelectedValue.
                                .SelectedValue = rsreader(A).ToString
                            End If
                        End With

                    Case Else
                        Frm.Controls(rsreader.GetName(A)).Text = rsreader(A).ToString

                End Select

            Catch ex As Exception
            End Try

        Next

        Frm = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing on every path.
    ''' </summary>
    Public Function retTBLite() As DataTable

        Dim DSlite As New DataSet

        Try
            Return Nothing
        Catch ex As Exception
            ex = Nothing
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds a detached row shaped like an SQL Server table, read through GetSchema("Columns").
    ''' The restrictions are catalog = current database and table = Table, with owner and column
    ''' left open. float and decimal map to Decimal, int to Integer, date to Date, and everything
    ''' else to String. The row is not added to its table. Editavel = True sets every column
    ''' ReadOnly.
    ''' </summary>
    Public Function CreateDTRowSchema(ByVal Table As String, ByVal Editavel As Boolean) As DataRow

        Dim dbRestrictions(3) As String
        Dim dbc As String = SQLConnect.Database.ToString
        dbRestrictions(0) = dbc
        dbRestrictions(2) = Table

        Dim dtColum As DataTable = SQLConnect.GetSchema("Columns", dbRestrictions)
        Dim dtTable As New DataTable

        For Each dcr As DataRow In dtColum.Rows

            Dim newCol As New DataColumn
            newCol.ColumnName = dcr("COLUMN_NAME").ToString

            Select Case dcr("DATA_TYPE").ToString.ToLower
                Case "float", "decimal"
                    newCol.DataType = GetType(Decimal)
                Case "int"
                    newCol.DataType = GetType(Integer)
                Case "nvarchar"
                    newCol.DataType = GetType(String)
                Case "date"
                    newCol.DataType = GetType(Date)
                Case Else
                    newCol.DataType = GetType(String)
            End Select

            Select Case dcr("IS_NULLABLE").ToString.ToLower
                Case "no"
                    newCol.AllowDBNull = False
                Case Else
                    newCol.AllowDBNull = True
            End Select

            ' COLUMN_DEFAULT is the server's default expression text as stored in the schema, or
            ' DBNull when none is set.
            newCol.DefaultValue = dcr("COLUMN_DEFAULT")
            newCol.ReadOnly = Editavel

            dtTable.Columns.Add(newCol)

        Next

        Return dtTable.NewRow

    End Function

    ''' <summary>
    ''' Uses the open rsreader only for its field names. The matching control's Text and Tag are
    ''' emptied, or a CheckBox is unchecked. Names with no matching control are skipped through the
    ''' swallowed exception.
    ''' </summary>
    Public Sub ClearReaderControls(ByVal Frm As Object)

        Dim A As Integer

        For A = 0 To rsreader.FieldCount - 1

            Try
                Select Case Not (TypeOf Frm.Controls(rsreader.GetName(A)) Is CheckBox)
                    Case True
                        Frm.Controls(rsreader.GetName(A)).Text = ""
                        Frm.Controls(rsreader.GetName(A)).Tag = ""
                    Case Else
                        With CType(Frm.Controls(rsreader.GetName(A)), CheckBox)
                            .Checked = False
                        End With
                End Select
            Catch ex As Exception
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Replaces each :ControlName: marker in sql with a literal built from that control's current
    ''' value. whr lists the controls, separated by commas, as "name" or "name.modifier", where
    ''' stringin and numberin turn comma-separated input into lists. Names not found among
    ''' pContainer's direct children are skipped, and their markers stay in the text.
    ''' </summary>
    Public Function XSQLReplace(pContainer As Control, ByVal sql As String, ByVal whr As String) As String

        Dim Saida As String

        Dim wrs() As String = Split(whr, ",", , CompareMethod.Text)
        Dim wcon As Control
        Dim whrd() As String
        Dim retorno As String = ""
        Dim clss As New ACSource

        ' An empty list returns the statement unchanged before any control is touched.
        If whr = "" Then Return sql : Exit Function

        Dim nSize As Integer = wrs.Length - 1

        For nI As Integer = 0 To nSize

            whrd = wrs(nI).Split(".")

            If pContainer.Controls.Item(whrd(0)) IsNot Nothing Then
                wcon = pContainer.Controls.Item(whrd(0))
                retorno = wcon.Text

                Select Case True

                    Case TypeOf wcon Is TextBox

                        retorno = ClearString(retorno, CType(wcon, TextBox).AccessibleName)

                        ' The TextBox's AutoCompleteCustomSource doubles as a metadata list, read
                        ' at the positions given by ACSource: data type, default value and null
                        ' flag.
                        Select Case CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.DataType).ToLower

                            Case "integer", "double", "long", "decimal", "number"

                                If retorno <> "" Then
                                    Select Case CType(whrd.Length - 1, Integer) > 0
                                        Case True
                                            Select Case whrd(1).ToLower
                                                Case "stringin"
                                                    ' stringin quotes each comma-separated item: A,B'C
                                                    ' becomes 'A','B''C'.
                                                    retorno = "'" & Replace(Replace(retorno, "'", "''"), ",", "','") & "'"
                                                Case "numberin"
                                                    ' numberin strips quotes and renders each item
                                                    ' through NumeroSql: 1,2,x becomes 1,2,'x'.
                                                    retorno = String.Join(",", Replace(retorno, "'", "").Split(","c).Select(Function(p) NumeroSql(p)))
                                            End Select
                                        Case Else
                                            If IsNumeric(retorno) Then
                                                ' A plain number is parsed with CultureUser and
                                                ' written with CultureBD, converting the user's
                                                ' separators to the database's.
                                                retorno = Convert.ToString(Decimal.Parse(retorno, CultureUser), CultureBD)
                                            Else
                                                retorno = "'" & Replace(retorno, "'", "''", , , CompareMethod.Text) & "'"
                                            End If
                                    End Select
                                Else
                                    ' An empty numeric box uses its default unquoted, else "Is
                                    ' Null" when the null flag is "1", else 0.
                                    If CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.DefaltValue).ToString <> "" Then
                                        retorno = CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.DefaltValue).ToString
                                    ElseIf CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.NullValue).ToString = "1" Then
                                        retorno = "Is Null"
                                    Else
                                        retorno = "0"
                                    End If
                                End If

                            Case "date"

                                If retorno.Length >= 8 Then
                                    ' Expects day, month and year digits as the first eight
                                    ' characters after unformatting, and reorders them into a
                                    ' quoted yyyyMMdd. Anything shorter becomes Null.
                                    retorno = "'" & retorno.Substring(4, 4) & retorno.Substring(2, 2) & retorno.Substring(0, 2) & "'"
                                Else
                                    retorno = "Null"
                                End If

                            Case Else

                                If retorno <> "" Then
                                    Select Case CType(whrd.Length - 1, Integer) > 0
                                        Case True
                                            Select Case whrd(1).ToLower
                                                Case "stringin"
                                                    retorno = "'" & Replace(Replace(retorno, "'", "''"), ",", "','") & "'"
                                                Case "numberin"
                                                    retorno = String.Join(",", Replace(retorno, "'", "").Split(","c).Select(Function(p) NumeroSql(p)))
                                            End Select
                                        Case Else
                                            retorno = "'" & Replace(retorno, "'", "''", , , CompareMethod.Text) & "'"
                                    End Select
                                Else
                                    ' An empty text box uses its default in quotes, else ''; both
                                    ' null-flag branches give ''.
                                    If CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.DefaltValue).ToString <> "" Then
                                        retorno = "'" & CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.DefaltValue).ToString & "'"
                                    ElseIf CType(wcon, TextBox).AutoCompleteCustomSource.Item(clss.NullValue).ToString = "1" Then
                                        retorno = "''"
                                    Else
                                        retorno = "''"
                                    End If
                                End If

                        End Select

                        sql = Replace(sql, ":" + wcon.Name + ":", retorno, , , CompareMethod.Text)

                    Case TypeOf wcon Is CheckBox

                        sql = Replace(sql, ":" + wcon.Name + ":", CStr(Math.Abs(CInt(CType(wcon, CheckBox).Checked))), , , CompareMethod.Text)

                    Case TypeOf wcon Is Label

                        sql = Replace(sql, ":" + wcon.Name + ":", "'" & Replace(CType(wcon, Label).Text, "'", "''") & "'", , , CompareMethod.Text)

                    Case TypeOf wcon Is ComboBox

                        If CType(wcon, ComboBox).ValueMember.ToString <> "" Then
                            ' With a ValueMember the selected value is treated as a number,
                            ' emitted unquoted with comma turned into dot; without one it is
                            ' quoted as text.
                            retorno = Replace(CType(CType(wcon, ComboBox).SelectedValue, String), ",", ".", , , CompareMethod.Text)
                        Else
                            retorno = "'" & Replace(CType(CType(wcon, ComboBox).SelectedValue, String), "'", "''", , , CompareMethod.Text) & "'"
                        End If

                        sql = Replace(sql, ":" + wcon.Name + ":", retorno, , , CompareMethod.Text)

                    Case TypeOf wcon Is ListBox

                        If CType(wcon, ListBox).ValueMember.ToString <> "" Then
                            retorno = Replace(CType(CType(wcon, ListBox).SelectedValue, String), ",", ".", , , CompareMethod.Text)
                        Else
                            retorno = "'" & Replace(CType(CType(wcon, ListBox).SelectedValue, String), "'", "''", , , CompareMethod.Text) & "'"
                        End If

                        sql = Replace(sql, ":" + wcon.Name + ":", retorno, , , CompareMethod.Text)

                End Select

            End If

        Next

        ' Pairs with the "Is Null" produced for empty nullable numbers, so "Cod=:txtCod:" becomes
        ' "Cod Is Null". Only the exact "=Is Null" with no space before it is fixed.
        sql = Replace(sql, "=Is Null", " Is Null", , , CompareMethod.Text)

        Saida = sql
        retorno = ""

        Return Saida

    End Function

    ''' <summary>
    ''' For each node whose :datafield: marker appears in Sql, the control's value is rendered by
    ''' datatype. double, integer and decimal drop dots, turn commas into dots and pass through
    ''' NumeroSql, so 1.234,5 becomes 1234.5. date is parsed as ddMMyyyy after removing "/" and
    ''' emitted as quoted yyyyMMdd. Everything else is quoted. Empty numbers and dates become Null.
    ''' </summary>
    Public Function SQLNodeListReplace(Frm As Form, elemList As Xml.XmlNodeList, Sql As String) As String

        Dim nm As String = ""
        Dim Rps As String = ""

        For Each nd As Xml.XmlNode In elemList
            nm = nd.Attributes("datafield").InnerText
            If InStr(Sql, ":" & nm & ":", CompareMethod.Text) > 0 Then

                Select Case Frm.Controls(nm).GetType

                    Case GetType(TextBox)
                        Rps = Frm.Controls(nm).Text
                    Case GetType(CheckBox)
                        ' CStr of a Boolean gives "True" or "False", which is then quoted like
                        ' text unless the node's datatype is numeric.
                        Rps = CStr(CType(Frm.Controls(nm), CheckBox).Checked)
                    Case Else
                        Rps = Frm.Controls(nm).Text

                End Select

                If nd.Attributes("unformat").InnerText <> "" Then Rps = ClearString(Rps, nd.Attributes("unformat").InnerText)

                Select Case nd.Attributes("datatype").InnerText.ToLower
                    Case "double", "integer", "decimal"
                        If Rps = "" Then
                            Rps = "Null"
                        Else
                            Rps = NumeroSql(Rps.Replace(".", "").Replace(",", "."))
                        End If
                    Case "date"
                        If Rps = "" Then
                            Rps = "Null"
                        Else
                            Rps = "'" & Date.ParseExact(ClearString(Rps, "/"), "ddMMyyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString & "'"
                        End If
                    Case Else
                        Rps = "'" & Replace(Rps, "'", "''", , , CompareMethod.Text) & "'"
                End Select

                Sql = Replace(Sql, ":" & nm & ":", Rps, , , CompareMethod.Text)

            End If
        Next

        ' An audit marker becomes the insert value pair when the statement starts with "insert "
        ' (space included), and the update SET pair otherwise.
        If InStr(1, LCase(Sql), ":stringaudit:", CompareMethod.Text) > 0 Then
            If Left(LTrim(LCase(Sql)), 7) = "insert " Then
                Sql = Replace(Sql, ":StringAudit:", StringAudit(0), , , CompareMethod.Text)
            Else
                Sql = Replace(Sql, ":StringAudit:", StringAudit(1), , , CompareMethod.Text)
            End If
        End If

        Return Sql

    End Function

    ''' <summary>
    ''' Builds an INSERT for every column of the row, in column order. Numbers drop dots and turn
    ''' commas into dots, so their ToString must use a comma as decimal separator. Dates keep only
    ''' yyyyMMdd. Empty values, DBNull included since its ToString is "", become Null on nullable
    ''' columns, and 0 or '' otherwise. A text value of exactly '' is passed through as an
    ''' already-quoted literal.
    ''' </summary>
    Public Function TableToSqlInsert(ByVal dtRow As DataRow, ByVal Table As String) As String

        Dim col As String = ""
        Dim vls As String = ""
        Dim strfld As String = ""
        Dim strval As String = ""

        Dim dCols As DataColumnCollection = dtRow.Table.Columns

        For Each dcol As DataColumn In dCols

            col = dcol.ColumnName
            strval = dtRow(dcol.Ordinal).ToString

            strval = strval.TrimStart(" ").TrimEnd(" ")
            strfld &= col & ","

            Select Case dcol.DataType

                Case GetType(Decimal), GetType(Double)
                    If strval = "" Then
                        strval = CStr(IIf(dcol.AllowDBNull, "Null", "0"))
                    Else
                        strval = strval.Replace(".", "").Replace(",", ".")
                    End If
                Case GetType(Short), GetType(Integer)
                    If strval = "" Then
                        strval = CStr(IIf(dcol.AllowDBNull, "Null", "0"))
                    Else
                        strval = strval.Replace(".", "").Replace(",", ".")
                    End If
                Case GetType(Date)

                    If strval = "" Then
                        strval = "Null"
                    Else
                        ' CType parses the row's date text back with the current culture, which is
                        ' the same culture that produced it.
                        Dim strDate As Date = CType(strval, Date)
                        strval = "'" + strDate.ToString("yyyyMMdd") + "'"
                    End If

                Case Else

                    If strval = "" Then
                        strval = CStr(IIf(dcol.AllowDBNull, "Null", "''"))
                    ElseIf strval <> "''" Then
                        strval = "'" & strval.Replace("'", "''") & "'"
                    End If

            End Select

            vls &= strval & ","
        Next

        strfld = strfld.TrimEnd(","c)
        vls = vls.TrimEnd(","c)

        TableToSqlInsert = "Insert Into " & Table & "(" & strfld & ") Values(" & vls & ")"

        vls = ""
        strfld = ""

    End Function

    ''' <summary>
    ''' Builds an UPDATE that sets every column and filters on aKeys. A non-midnight time is kept to
    ''' milliseconds, comparing ToShortTimeString against both "00:00" and "00:00:00" to cover
    ''' culture formats. Key values are typed by their runtime value, so a DBNull key follows the
    ''' text branch. For example, keys Cod = 5 and a nullable Filial holding DBNull give "Cod=5 And
    ''' Filial Is Null".
    ''' </summary>
    Public Function TableToSqlEdit(ByVal dtRow As DataRow, ByVal Table As String, ByVal aKeys() As String) As String

        Dim col As String = ""
        Dim qry As String = ""
        Dim val As String = ""

        For Each dcol As DataColumn In dtRow.Table.Columns

            col = dcol.ColumnName
            val = dtRow(dcol.Ordinal).ToString

            val = val.TrimStart(" ").TrimEnd(" ")

            Select Case dcol.DataType

                Case GetType(Decimal), GetType(Double)
                    If val = "" Then
                        val = CStr(IIf(dcol.AllowDBNull, "Null", "0"))
                    Else
                        val = val.Replace(".", "").Replace(",", ".")
                    End If
                Case GetType(Short), GetType(Integer)
                    If val = "" Then
                        val = CStr(IIf(dcol.AllowDBNull, "Null", "0"))
                    Else
                        val = val.Replace(".", "").Replace(",", ".")
                    End If
                Case GetType(Date)

                    If val = "" Then
                        val = "Null"
                    Else
                        Dim strDate As Date = CType(val, Date)
                        If strDate.ToShortTimeString <> "00:00" And strDate.ToShortTimeString <> "00:00:00" Then
                            val = "'" + strDate.ToString("yyyyMMdd HH:mm:ss.fff") + "'"
                        Else
                            val = "'" + strDate.ToString("yyyyMMdd") + "'"
                        End If
                    End If

                Case Else

                    If val = "" Then
                        val = CStr(IIf(dcol.AllowDBNull, "Null", "''"))
                    ElseIf val <> "''" Then
                        val = "'" & val.Replace("'", "''") & "'"
                    End If

            End Select

            qry &= col & "=" & val & ","
        Next

        qry = qry.TrimEnd(","c) & " Where "
        'Monta Where

        If aKeys.Length > 0 Then

            For Each key As String In aKeys

                Dim Alw As Boolean = dtRow.Table.Columns(key).AllowDBNull
                Dim sOpr As String = "="
                col = key
                val = dtRow(key).ToString

                Dim TVal As Type = dtRow(key).GetType

                If TVal Is GetType(Decimal) OrElse TVal Is GetType(Double) OrElse TVal Is GetType(Short) OrElse TVal Is GetType(Integer) Then
                    Select Case True
                        Case (val = "" And Alw)
                            val = "Is Null"
                            ' The operator becomes a space so the pair reads "key Is Null" instead
                            ' of "key=Is Null".
                            sOpr = " "
                        Case (val = "")
                            val = "0"
                        Case Else
                            val = val.Replace(".", "").Replace(",", ".")
                    End Select
                ElseIf TVal Is GetType(Date) Then
                    Select Case True
                        Case val <> ""
                            Dim strDate As Date = CType(val, Date)
                            val = "'" + strDate.ToString("yyyyMMdd") + "'"
                        Case Else
                            If IsDBNull(dtRow(key)) Then
                                val = "Is Null"
                                sOpr = " "
                            Else
                                val = "''"
                                sOpr = "="
                            End If
                    End Select
                Else
                    Select Case True
                        Case val = "" And Alw
                            val = "Is Null"
                            sOpr = " "
                        Case Else
                            val = "'" & val.Replace("'", "''") & "'"
                    End Select
                End If

                qry &= key & sOpr & val & " And "

            Next

            ' Cuts the trailing " And " (five characters).
            qry = qry.Substring(0, qry.Length - 5)

        End If

        TableToSqlEdit = "UPDate " & Table & " Set " & qry.ToString

    End Function

    ''' <summary>
    ''' Like TableToSqlEdit, but SET covers only aFields, and key values are always compared with
    ''' "=". With no keys, only the trailing comma is removed and no Where is added. Field types
    ''' come from the column definitions, while key types come from the values themselves.
    ''' </summary>
    Public Function TableArraySqlEdit(ByVal dtRow As DataRow, ByVal Table As String, ByVal aFields() As String, ByVal aKeys() As String) As String

        Dim col As String = ""
        Dim qry As String = ""
        Dim val As String = ""
        Dim alteracao As String = ""

        Dim AlterData As Boolean = False

        With dtRow

            For i As Integer = 0 To aFields.Length - 1

                col = aFields(i)
                val = .Item(col).ToString

                Select Case .Table.Columns.Item(col).DataType
                    Case GetType(Decimal), GetType(Double)
                        If val = "" Then
                            If .Table.Columns.Item(col).AllowDBNull Then
                                val = "Null"
                            Else
                                val = "0"
                            End If
                        Else
                            val = val.Replace(".", "").Replace(",", ".")
                        End If
                    Case GetType(Short), GetType(Integer)
                        If val = "" Then
                            val = CStr(IIf(.Table.Columns.Item(col).AllowDBNull, "Null", "0"))
                        Else
                            val = val.Replace(".", "").Replace(",", ".")
                        End If

                    Case GetType(Date)

                        If val = "" Then
                            val = "Null"
                        Else
                            Dim strDate As Date = CType(val, Date)
                            val = "'" + strDate.ToString("yyyyMMdd") + "'"
                        End If

                    Case GetType(DBNull)
                        val = "Null"
                    Case Else
                        val = "'" & Replace(val, "'", "''", , , CompareMethod.Text) & "'"
                End Select

                qry &= col & "=" & val & ","

            Next

            'Monta Where

            If aKeys.Length > 0 Then

                qry = qry.Substring(0, qry.Length - 1) & " Where "

                For i As Integer = 0 To aKeys.Length - 1

                    col = aKeys(i)
                    val = .Item(col).ToString

                    Select Case .Item(col).GetType
                        Case GetType(Decimal), GetType(Double), GetType(Short), GetType(Integer)
                            If val = "" Then
                                val = "0"
                            Else
                                val = val.Replace(".", "").Replace(",", ".")
                            End If

                        Case GetType(Date)

                            If val = "" Then
                                val = "Null"
                            Else
                                Dim strDate As Date = CType(val, Date)
                                val = "'" + strDate.ToString("yyyyMMdd") + "'"
                            End If

                        Case GetType(DBNull)
                            val = "Null"
                        Case Else
                            val = "'" & Replace(val, "'", "''", , , CompareMethod.Text) & "'"
                    End Select

                    qry &= col & "=" & val & " And "
                Next

                qry = qry.Substring(0, qry.Length - 5)

            Else

                qry = qry.Substring(0, qry.Length - 1)

            End If

            alteracao = "UPDate " & Table & " Set " & qry.ToString

        End With

        TableArraySqlEdit = alteracao

        alteracao = ""
        qry = ""

    End Function

    ''' <summary>
    ''' Replaces each :Column: marker in Sql with the row's value as a literal, then expands
    ''' :StringAudit:. Except lists columns to leave alone, wrapped in commas on both sides, such as
    ''' ",Obs,Data,". That lookup is case-sensitive, while marker matching ignores case. A Nothing
    ''' row returns Sql untouched, audit marker included.
    ''' </summary>
    Public Function SqlTableReplace(ByVal dtRow As System.Data.DataRow, ByVal Sql As String, Optional ByVal Except As String = "") As String

        Dim col As String = ""
        Dim val As String = ""

        If dtRow Is Nothing Then Return Sql
        With dtRow

            For Each dcol As DataColumn In dtRow.Table.Columns

                col = dcol.ColumnName
                If InStr(Except, "," + col + ",") > 0 Then Continue For

                If InStr(Sql, ":" + col + ":", CompareMethod.Text) > 0 Then

                    val = dtRow(col).ToString

                    Select Case dtRow(col).GetType
                        Case GetType(Decimal), GetType(Double), GetType(Integer), GetType(Short)
                            If val = "" Then
                                val = "Null"
                            Else
                                val = val.Replace(".", "").Replace(",", ".")
                            End If

                        Case GetType(Date)

                            Select Case True
                                Case val = ""
                                    val = "Null"
                                ' The date's ToString is cut at its first space to drop the time.
                                ' Slashes are then removed, and the rest must read as ddMMyyyy, so
                                ' this expects a current culture that prints dates as dd/MM/yyyy.
                                Case val.IndexOf(" ") > 0
                                    Dim Idx As Integer = val.IndexOf(" ")
                                    val = val.Substring(0, Idx)
                                    val = "'" + Date.ParseExact(ClearString(val, "/"), "ddMMyyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString + "'"
                                Case Else
                                    val = "'" + Date.ParseExact(ClearString(val, "/"), "ddMMyyyy", CultureInfo.InvariantCulture).ToString("yyyyMMdd").ToString + "'"
                            End Select

                        Case GetType(DBNull)
                            val = "Null"
                        Case Else
                            val = "'" & Replace(val, "'", "''", , , CompareMethod.Text) & "'"
                    End Select

                    Sql = Replace(Sql, ":" + col + ":", val, , , CompareMethod.Text)
                End If
            Next

            If InStr(1, LCase(Sql), ":stringaudit:", CompareMethod.Text) > 0 Then
                If Left(LTrim(LCase(Sql)), 7) = "insert " Then
                    Sql = Replace(Sql, ":StringAudit:", StringAudit(0), , , CompareMethod.Text)
                Else
                    Sql = Replace(Sql, ":StringAudit:", StringAudit(1), , , CompareMethod.Text)
                End If
            End If

        End With

        Return Sql

    End Function

    ''' <summary>
    ''' 0 gives a value pair "'timestamp',user" for insert column lists. 2 gives a SET pair with a
    ''' millisecond timestamp. Any other value gives a SET pair with the date only. In the
    ''' "yyyy/MM/dd" formats, .NET replaces "/" with the current culture's date separator.
    ''' </summary>
    Public Function StringAudit(ByVal nAcao As Integer) As String

        Select Case nAcao
            Case 0 'Insert
                StringAudit = "'" & Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & "'," & EPC.UserNr
            Case 2 'Update
                StringAudit = "Atualizado ='" & Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & "',UserAlt=" & EPC.UserNr
            Case Else 'Update
                StringAudit = "Atualizado ='" & Now.ToString("yyyyMMdd") & "',UserAlt=" & EPC.UserNr
        End Select

    End Function

    ''' <summary>
    ''' Fills a DataSet table named sDisplay from SQL and binds the list to it. Height is set to
    ''' show Itens rows, and Index is selected, with -1 clearing the selection. Mula.var reads
    ''' "close" while the binding runs and gets its previous value back afterwards, so code reading
    ''' it during the bind sees "close".
    ''' </summary>
    Public Function InitListBox(ByVal SQL As String, ByRef Combo As ListBox, ByVal sDisplay As String, ByVal sMember As String, ByVal Itens As Integer, Optional ByVal Index As Integer = -1) As DataSet

        Dim cGrv As New SqlClient.SqlCommand(SQL, SQLConnect)
        Dim dt As New SqlDataAdapter(cGrv)
        Dim Ds As New DataSet
        Dim lastval As String = Mula.var
        Mula.var = "close"

        With Combo
            dt.Fill(Ds, sDisplay)
            .DataSource = Ds.Tables(0)
            .DisplayMember = sDisplay
            .ValueMember = sMember
            .Height = .ItemHeight * Itens
            .SelectedIndex = Index
        End With

        Mula.var = lastval
        lastval = ""

        Return Ds

    End Function

    ''' <summary>
    ''' Derives a numeric code from up to ten characters of strCode, padded with spaces, and from
    ''' nUser's text. Each position i adds the character code and a two-character slice of Separator
    ''' read with Val, starting at 1, 4, 7 and so on. Odd positions also add one digit of nUser's
    ''' text plus 1. The sum for each position is weighted by potencias(i), which uses entries 1
    ''' through 10.
    ''' </summary>
    Public Function CodUser(ByVal strCode As String, ByVal nUser As Double) As Double

        Dim Idx As Integer
        Dim Lnth As Integer
        Dim C As Integer
        Dim Separator As String
        Dim stringNser As String
        Dim Ret As Double
        Dim oTAsc As Long

        Dim potencias() As Integer = {0, 2, 4, 8, 16, 32, 64, 128, 256, 512, 1024}

        Separator = "69.83-84,82=65+84/69-71"
        stringNser = CType(nUser, String)

        If Len(stringNser) > 10 Then
            stringNser = Left(stringNser, 10)
        ElseIf Len(stringNser) <= 10 Then
            ' Short user numbers are lengthened by appending the numbers from 10 down to their
            ' length. For example, 123 becomes "123109876543", whose digits at positions 1, 3, 5,
            ' 7 and 9 are 1, 3, 0, 8 and 6.
            For Idx = 10 To Len(stringNser) Step -1
                stringNser = stringNser & Idx
            Next
        End If

        oTAsc = 0
        C = 1
        Lnth = Len(strCode)

        If Lnth > 10 Then
            Lnth = 10
        Else
            strCode = strCode & New String(" ", 10 - Len(strCode))
            Lnth = 10
        End If

        For Idx = 1 To Lnth

            Ret = Asc(Mid(strCode, Idx, 1)) 'Código ASC do caracter
            Ret = Ret + Val(Mid(Separator, C, 2))
            C = C + 3

            If Idx Mod 2 = 1 Then
                Ret = Ret + Val(Mid(stringNser, Idx, 1)) + 1 'Soma numérica (Serve Para incrementar a idéia do resultado Final do código)
            End If

            oTAsc = oTAsc + (CType(Ret * potencias(Idx), Double))  'Ritmo ASCII

        Next Idx

        stringNser = ""
        Separator = ""

        Return oTAsc ' Funcao geradora do codigo de acesso ao sistema

    End Function

    ''' <summary>
    ''' Encrypts Mensagem and returns base64, or "" for an empty message. Mula.var must hold two hex
    ''' strings separated by ";" just before the call, and it is cleared here, so each call consumes
    ''' it. Each hex pair becomes one character and then one ASCII byte. The two byte arrays become
    ''' key and IV and must have lengths Rijndael accepts; otherwise the exception leaves this
    ''' method.
    ''' </summary>
    Public Function Codpwds(ByVal Mensagem As String) As String

        Dim strout As String = ""
        If Mensagem = "" Then Return strout : Exit Function

        Dim st As String = ""
        Dim stv As String = ""
        Dim StrA() As String = Mula.var.Split(";")
        Mula.var = ""

        For I As Integer = 0 To StrA(0).Length - 1 Step 2
            st += ChrW(CInt("&H" + StrA(0).Substring(I, 2)))
        Next

        Dim KeyM() As Byte = System.Text.Encoding.ASCII.GetBytes(st)
        st = ""


        For I As Integer = 0 To StrA(1).Length - 1 Step 2
            stv += ChrW(CInt("&H" + StrA(1).Substring(I, 2)))
        Next

        Dim IVM() As Byte = System.Text.Encoding.ASCII.GetBytes(stv)
        stv = ""

        StrA = Nothing
        Dim encrypted() As Byte = Nothing

        Using rijndael As New RijndaelManaged()
            Try
                rijndael.Key = IVM
                rijndael.IV = KeyM
                ' Create the streams for encryption.
                Using msEncrypt As New MemoryStream()
                    Using csEncrypt As New CryptoStream(msEncrypt, rijndael.CreateEncryptor(), CryptoStreamMode.Write)
                        ' StreamWriter over a stream writes UTF-8 without a byte order mark.
                        ' Disposing it also closes the CryptoStream, which writes the final padded
                        ' block.
                        Using swEncrypt As New StreamWriter(csEncrypt)

                            'Write all data to the stream.
                            swEncrypt.Write(Mensagem)
                        End Using
                        ' ToArray is taken after the writer's Using ends, so the output includes
                        ' the last block. MemoryStream still allows ToArray after being closed.
                        encrypted = msEncrypt.ToArray()
                    End Using
                End Using
            Finally
                ' Clear the RijndaelManaged object.
                If rijndael IsNot Nothing Then
                    rijndael.Clear()
                End If
            End Try

        End Using

        If encrypted IsNot Nothing Then
            strout = Convert.ToBase64String(encrypted)
        Else
            strout = String.Empty
        End If

        Return strout

    End Function

    ''' <summary>
    ''' Reverses Codpwds with the same Mula.var key material, which it also consumes. Bad base64, a
    ''' wrong key or bad padding all end in the Catch and return "".
    ''' </summary>
    Public Function DeCodpwds(ByVal Mensagem As String) As String

        Dim strout As String = ""
        If Mensagem = "" Then Return strout : Exit Function

        Dim st As String = ""
        Dim stv As String = ""
        Dim StrA() As String = Mula.var.Split(";")

        Mula.var = ""

        For I As Integer = 0 To StrA(0).Length - 1 Step 2
            st += ChrW(CInt("&H" + StrA(0).Substring(I, 2)))
        Next

        Dim KeyM() As Byte = System.Text.Encoding.ASCII.GetBytes(st)
        st = ""

        For I As Integer = 0 To StrA(1).Length - 1 Step 2
            stv += ChrW(CInt("&H" + StrA(1).Substring(I, 2)))
        Next

        Dim IVM() As Byte = System.Text.Encoding.ASCII.GetBytes(stv)
        stv = ""
        StrA = Nothing

        Dim roundtrip As String = ""

        ' Create an RijndaelManaged object 
        ' with the specified key and IV.
        Using rijndael As New RijndaelManaged()
            Try

                rijndael.Key = IVM
                rijndael.IV = KeyM

                ' Create the streams used for decryption.
                Using msDecrypt As New MemoryStream(Convert.FromBase64String(Mensagem))
                    Using csDecrypt As New CryptoStream(msDecrypt, rijndael.CreateDecryptor(), CryptoStreamMode.Read)
                        Using srDecrypt As New StreamReader(csDecrypt)

                            ' Read the decrypted bytes from the decrypting stream
                            ' and place them in a string.
                            roundtrip = srDecrypt.ReadToEnd()
                        End Using
                    End Using
                End Using

            Catch ex As Exception
                ex = Nothing
                roundtrip = ""
            Finally
                ' Clear the RijndaelManaged object.
                If rijndael IsNot Nothing Then
                    rijndael.Clear()
                End If
            End Try
        End Using

        DeCodpwds = roundtrip

    End Function

    ''' <summary>
    ''' Reads Personalizacao for a PersonalNr and point-of-sale number using the shared rsreader.
    ''' Each row overwrites the result, so the last row wins. retPadrao is returned when there are
    ''' no rows or the query fails; a failure also shows the exception.
    ''' </summary>
    Public Function GETPersonal(ByVal PersonalNr As Double, Optional ByVal Conn As Integer = 0, Optional ByVal nPVenda As Integer = 0, Optional ByVal retPadrao As String = "") As String

        Dim cGrv As SqlCommand
        Dim strout As String = retPadrao

        cGrv = SQLConnect.CreateCommand()
        cGrv.CommandText = "Select Personalizacao From Personal where PersonalNr = " & PersonalNr & " And PVendaNr=" & nPVenda

        Try
            ' The shared reader is replaced without being closed first, so any earlier reader must
            ' already be closed through closersreader.
            rsreader = cGrv.ExecuteReader()
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MsgBox(ex.ToString, MsgBoxStyle.Information, "ERRO LEITURA DBLOCAL")
            Return strout
        End Try

        While rsreader.Read()

            strout = rsreader(0).ToString

        End While

        rsreader.Close()
        rsreader = Nothing

        Return strout

    End Function

    ''' <summary>
    ''' Builds an empty typed table from column nodes. When no nodes are passed, they are loaded
    ''' from XML\GradeName.xml under the startup folder as elements named TagName. A load failure or
    ''' zero nodes returns Nothing. Datatype names are matched case-sensitively here and also accept
    ''' the codes "5" and "7". Any error on a node shows it and returns Nothing.
    ''' </summary>
    Public Function InitDataTable(ByVal GradeName As String, ByVal Mov As Integer, Optional ByVal Nodes As XmlNodeList = Nothing, Optional ByVal TagName As String = "z:row") As DataTable

        Dim path As String = System.Windows.Forms.Application.StartupPath + "\XML\" + GradeName + ".xml"
        Dim StrC As String = ""

        Dim xmlDoc As New XmlDocument
        Dim AttrExpr, AttrLock As XmlAttribute

        If Nodes Is Nothing Then
            Try
                xmlDoc.Load(path)
                Nodes = xmlDoc.GetElementsByTagName(TagName)
                If Nodes.Count = 0 Then Return Nothing : Exit Function
            Catch ex As Exception
                ex = Nothing : Return Nothing : Exit Function
            End Try
        End If

        Dim DataT As New DataTable

        For Each Node As XmlNode In Nodes

            StrC = Node.Attributes("datafield").InnerText
            Try
                Select Case Node.Attributes("datatype").InnerText
                    Case "double", "decimal", "number", "5"
                        DataT.Columns.Add(StrC, Type.[GetType]("System.Decimal"))
                    Case "integer", "keyconta"
                        DataT.Columns.Add(StrC, Type.[GetType]("System.Int32"))
                    Case "date", "7"
                        DataT.Columns.Add(StrC, Type.[GetType]("System.DateTime"))
                    Case "checkbox"
                        DataT.Columns.Add(StrC, Type.[GetType]("System.Boolean"))
                    Case Else
                        DataT.Columns.Add(StrC, Type.[GetType]("System.String"))
                End Select

                ' A nullvalue of 0, or one that does not start with a number, makes the column
                ' non-nullable.
                DataT.Columns.Item(StrC).AllowDBNull = Val(Node.Attributes("nullvalue").Value) <> 0

                Select Case Node.Attributes("defaultvalue").InnerText.ToLower
                    Case ""
                    Case "empty"
                        DataT.Columns.Item(StrC).DefaultValue = ""
                    Case Else
                        ' The default text is converted to the column type by the DataColumn, so
                        ' it must be valid for that type.
                        DataT.Columns.Item(StrC).DefaultValue = Node.Attributes("defaultvalue").Value
                End Select

                AttrLock = CType(Node.Attributes.GetNamedItem("lockcol"), XmlAttribute)
                If AttrLock IsNot Nothing Then
                    ' lockcol must be text that converts to Boolean, such as "True", "False" or a
                    ' number.
                    DataT.Columns.Item(StrC).[ReadOnly] = CType(AttrLock.Value, Boolean)
                End If

                DataT.Columns.Item(StrC).Caption = Node.Attributes("caption").InnerText

                AttrExpr = CType(Node.Attributes.GetNamedItem("expressao"), XmlAttribute)
                If AttrExpr IsNot Nothing Then
                    ' An expressao attribute turns the column into a computed column, which is
                    ' read-only by nature.
                    DataT.Columns.Item(StrC).Expression = AttrExpr.InnerText
                End If

            Catch ex As Exception
                MsgBox(ex.ToString)
                ex = Nothing
                DataT = Nothing
                Exit For
            End Try

        Next

        InitDataTable = DataT

    End Function

    ''' <summary>
    ''' Like InitDataTable, but takes a node list, lowercases datatypes and makes every column
    ''' nullable. String columns get MaxLength from tamanho. The default "now" stores today's date
    ''' as current-culture short date text. After an error the table is set to Nothing, so the
    ''' result is Nothing.
    ''' </summary>
    Public Function DTNodeList(ByVal Cols As List(Of XmlNode)) As DataTable

        Dim DataT As New DataTable
        Dim Strc As String = ""

        For Each Node As XmlNode In Cols

            Strc = Node.Attributes("datafield").InnerText

            Try
                Select Case Node.Attributes("datatype").InnerText.ToLower
                    Case "double", "decimal", "number"
                        DataT.Columns.Add(Strc, Type.[GetType]("System.Decimal"))
                    Case "integer", "keyconta"
                        DataT.Columns.Add(Strc, Type.[GetType]("System.Int32"))
                    Case "date"
                        DataT.Columns.Add(Strc, Type.[GetType]("System.DateTime"))
                    Case "checkbox"
                        DataT.Columns.Add(Strc, Type.[GetType]("System.Boolean"))
                    Case Else
                        DataT.Columns.Add(Strc, Type.[GetType]("System.String"))
                        DataT.Columns.Item(Strc).MaxLength = CType(Val(Node.Attributes("tamanho").InnerText), Integer)
                End Select

                DataT.Columns.Item(Strc).AllowDBNull = True

                Select Case Node.Attributes("defaultvalue").InnerText.ToLower
                    Case ""
                    Case "null"
                        DataT.Columns.Item(Strc).DefaultValue = DBNull.Value
                    Case "empty"
                        DataT.Columns.Item(Strc).DefaultValue = ""
                    Case "now"
                        DataT.Columns.Item(Strc).DefaultValue = Now.ToShortDateString
                    Case Else
                        DataT.Columns.Item(Strc).DefaultValue = Node.Attributes("defaultvalue").InnerText
                End Select

                DataT.Columns.Item(Strc).Caption = Node.Attributes("caption").InnerText

                Dim AttrExpr As XmlAttribute = CType(Node.Attributes.GetNamedItem("expressao"), XmlAttribute)

                If AttrExpr IsNot Nothing Then
                    If AttrExpr.InnerText <> "" Then
                        DataT.Columns.Item(Strc).Expression = AttrExpr.InnerText
                    End If
                End If

            Catch ex As Exception
                MsgBox(ex.ToString)
                ex = Nothing
                DataT = Nothing
            End Try

        Next

        Return DataT

    End Function

    ''' <summary>
    ''' Loads built-in decimal places first, then overwrites them from the first row of Decimais.
    ''' Since RetDataTable returns Nothing for an empty table, the built-in values remain when
    ''' Decimais has no rows. Total and Unitario have separate S and E columns, while the other
    ''' settings share one column each.
    ''' </summary>
    Public Sub SetDecimais()

        SDec.Total = 2
        SDec.Unitario = 2
        SDec.Qtde = 0
        SDec.Comissao = 2
        SDec.Desconto = 2
        SDec.Frete = 2
        SDec.Peso = 2
        SDec.Tributo = 2

        EDec.Total = 2
        EDec.Unitario = 2
        EDec.Qtde = 0
        EDec.Comissao = 0
        EDec.Desconto = 2
        EDec.Frete = 2
        EDec.Peso = 2
        EDec.Tributo = 2

        Dim dt As DataTable = RetDataTable("Select * From Decimais")

        If dt IsNot Nothing Then

            With dt

                SDec.Total = .Rows(0).Item("STotal")
                SDec.Unitario = .Rows(0).Item("SUnitario")
                SDec.Desconto = .Rows(0).Item("Desconto")
                SDec.Comissao = .Rows(0).Item("Comissao")
                SDec.Frete = .Rows(0).Item("Frete")
                SDec.Tributo = .Rows(0).Item("Tributo")
                SDec.Qtde = .Rows(0).Item("Qtde")
                SDec.Peso = .Rows(0).Item("Peso")

                EDec.Total = .Rows(0).Item("ETotal")
                EDec.Unitario = .Rows(0).Item("EUnitario")
                EDec.Desconto = .Rows(0).Item("Desconto")
                EDec.Comissao = .Rows(0).Item("Comissao")
                EDec.Frete = .Rows(0).Item("Frete")
                EDec.Tributo = .Rows(0).Item("Tributo")
                EDec.Qtde = .Rows(0).Item("Qtde")
                EDec.Peso = .Rows(0).Item("Peso")

            End With

            dt = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Mov 1 or 2 takes the counts from drDecimal's ST/SU columns. Mov 0 or 3 copies EDec, and any
    ''' other Mov copies SDec.
    ''' </summary>
    Public Sub SetCurDecimal(ByVal Mov As Integer)

        Select Case Mov

            Case 1, 2
                curDec.Total = drDecimal.Item("ST")
                curDec.Desconto = drDecimal.Item("D")
                curDec.Comissao = drDecimal.Item("C")
                curDec.Frete = drDecimal.Item("F")
                curDec.Tributo = drDecimal.Item("T")
                curDec.Qtde = drDecimal.Item("Q")
                curDec.Peso = drDecimal.Item("P")
                curDec.Unitario = drDecimal.Item("SU")

            Case 0, 3

                curDec.Total = EDec.Total
                curDec.Desconto = EDec.Desconto
                curDec.Comissao = EDec.Comissao
                curDec.Frete = EDec.Frete
                curDec.Tributo = EDec.Tributo
                curDec.Qtde = EDec.Qtde
                curDec.Peso = EDec.Peso
                curDec.Unitario = EDec.Unitario

            Case Else

                curDec.Total = SDec.Total
                curDec.Desconto = SDec.Desconto
                curDec.Comissao = SDec.Comissao
                curDec.Frete = SDec.Frete
                curDec.Tributo = SDec.Tributo
                curDec.Qtde = SDec.Qtde
                curDec.Peso = SDec.Peso
                curDec.Unitario = SDec.Unitario

        End Select

    End Sub

    ''' <summary>
    ''' Like SetCurDecimal, but Mov 0 or 3 reads drDecimal's ET/EU columns instead of EDec. Any
    ''' other Mov leaves curDec unchanged.
    ''' </summary>
    Public Sub CurDecimal(ByVal Mov As Integer)

        Select Case Mov

            Case 1, 2
                curDec.Total = drDecimal.Item("ST")
                curDec.Desconto = drDecimal.Item("D")
                curDec.Comissao = drDecimal.Item("C")
                curDec.Frete = drDecimal.Item("F")
                curDec.Tributo = drDecimal.Item("T")
                curDec.Qtde = drDecimal.Item("Q")
                curDec.Peso = drDecimal.Item("P")
                curDec.Unitario = drDecimal.Item("SU")

            Case 0, 3

                curDec.Total = drDecimal.Item("ET")
                curDec.Desconto = drDecimal.Item("D")
                curDec.Comissao = drDecimal.Item("C")
                curDec.Frete = drDecimal.Item("F")
                curDec.Tributo = drDecimal.Item("T")
                curDec.Qtde = drDecimal.Item("Q")
                curDec.Peso = drDecimal.Item("P")
                curDec.Unitario = drDecimal.Item("EU")

        End Select

    End Sub

    ''' <summary>
    ''' Calls the spContadores procedure and returns its counter as text, with the series placed in
    ''' pSerie. Failures return a message starting with "Não foi possível" and log it through
    ''' AGESaveLog, so callers must tell a counter from a message by its content. pContar is passed
    ''' as given.
    ''' </summary>
    Public Function Contadores(ByVal PVenda As Double, ByVal pDoc As String, ByRef pSerie As Integer, Optional ByVal pContar As Integer = 1, Optional ByVal Transaction As SqlClient.SqlTransaction = Nothing) As String

        Dim cmd As New SqlClient.SqlCommand("spContadores", SQLConnect)

        If Transaction IsNot Nothing Then
            Try
                cmd.Transaction = Transaction
            Catch ex As Exception
                Contadores = "Não foi possível obter bloqueio para Contadores"
                AGESaveLog("Contadores", ex.Message, Contadores & " - " & pDoc)
                Exit Function
            End Try
        End If

        Try

            With cmd
                .CommandType = CommandType.StoredProcedure

                ' For value types, Len returns the storage size, so the Double parameter gets size
                ' 8 and the string parameter gets its character count.
                .Parameters.Add("@pPVendaNr", SqlDbType.Float, Len(PVenda), 1).Value = PVenda
                .Parameters.Add("@pDoc", SqlDbType.NVarChar, Len(pDoc), 1).Value = pDoc

                .Parameters.Add("@pSerie", SqlDbType.SmallInt)
                .Parameters("@pSerie").Direction = ParameterDirection.Output

                .Parameters.Add("@pContador", SqlDbType.Float)
                .Parameters("@pContador").Direction = ParameterDirection.Output
                .Parameters.Add("@pContar", SqlDbType.SmallInt, Len(pContar), 1).Value = pContar

                .ExecuteNonQuery()

                ' An empty counter output is treated as failure and pSerie is left as it was.
                If .Parameters("@pContador").Value.ToString <> "" Then
                    Contadores = .Parameters("@pContador").Value.ToString
                    pSerie = .Parameters("@pSerie").Value

                Else
                    Contadores = "Não foi possível contar " & pDoc
                    AGESaveLog("Contadores", PVenda & " - " & pDoc, Contadores)
                End If

            End With

        Catch ex As Exception
            Contadores = "Não foi possível Contar " & pDoc
            AGESaveLog("Contadores", ex.Message, Contadores)
        End Try

        cmd.Cancel()
        cmd.Dispose()

    End Function

    ''' <summary>
    ''' Fills empty numeric columns of dtRow from the nodes. The default is used, with any ''
    ''' removed, when one exists. Otherwise 0 is stored when the column is non-nullable or the
    ''' node's nullvalue is "0", and in any other case the column keeps its empty value. Non-numeric
    ''' columns are never touched.
    ''' </summary>
    Public Sub XMLDicXDatarow(ByVal Nodes As List(Of XmlNode), ByVal dtRow As DataRow)

        Dim txtF As String = ""
        Dim txtV As String = ""
        Dim vlrc As String = ""
        Dim Nullv As String = ""

        For Each n As XmlNode In Nodes

            Nullv = n.Attributes("nullvalue").InnerText
            txtF = n.Attributes("datafield").Value
            vlrc = dtRow(txtF).ToString

            If vlrc = "" Then

                txtV = n.Attributes("defaultvalue").InnerText.Replace("''", "")

                Select Case dtRow.Table.Columns(txtF).DataType

                    Case GetType(Decimal), GetType(Double), GetType(Short), GetType(Integer)
                        Select Case True
                            Case txtV <> ""
                                dtRow(txtF) = txtV
                            Case Not dtRow.Table.Columns(txtF).AllowDBNull
                                dtRow(txtF) = 0
                            Case Nullv = "0"
                                dtRow(txtF) = 0
                        End Select

                End Select

            End If

        Next

    End Sub

End Module
