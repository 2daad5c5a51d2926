Namespace AGEForms
Partial Public Class AGEForm
    ''' <summary>
    ''' Blanks the controls that share a name with a column. Columns with no matching child control
    ''' are skipped. Select Case compares exact runtime types, so only plain TextBox, Label and
    ''' CheckBox controls are reset, and controls derived from them keep their content.
    ''' </summary>
    Sub DTColsClearCtrls(Container As Control.ControlCollection, dt As DataColumnCollection)
        Dim ctr As Control

        For Each cl As DataColumn In dt
            ' The ControlCollection string indexer ignores case and returns Nothing when no direct
            ' child has that name.
            ctr = Container.Item(cl.ColumnName)
            If ctr IsNot Nothing Then
                Select Case ctr.GetType
                    Case GetType(TextBox)
                        DirectCast(ctr, TextBox).Text = ""
                    Case GetType(Label)
                        DirectCast(ctr, Label).Text = ""
                    Case GetType(CheckBox)
                        DirectCast(ctr, CheckBox).Checked = False
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the text boxes whose XML Tag has an attribute named by Tag containing any Arg
    ''' string, ordered by TabIndex. The test is a case-sensitive substring match, so the value
    ''' "abc" matches Arg "b". An empty Arg array matches nothing. Every TextBox must carry
    ''' well-formed XML with that attribute, or enumerating the result throws.
    ''' </summary>
    Function SelectTexts(Ctrls As Control.ControlCollection, Tag As String, ParamArray Arg() As String) As IEnumerable(Of Control)
        ' ToList runs when the query is built and fixes which controls are included. The filter
        ' runs later, on enumeration, so Tag is read then. AndAlso keeps the Tags of non-TextBox
        ' controls from being parsed.
        Return From c1 As Control In Ctrls.OfType(Of Control)().ToList()
               Where TypeOf c1 Is TextBox AndAlso
           Arg.Any(Function(X) XElement.Parse(CType(c1.Tag, String)).Attribute(Tag).Value.Contains(X))
               Order By c1.TabIndex
    End Function
    ''' <summary>
    ''' Applies the same attribute filter to any control type, limited to TabIndex above 0. Controls
    ''' at TabIndex 0 are dropped before their Tag is parsed, so they need no XML.
    ''' </summary>
    Function SelectCtrls(Ctrls As Control.ControlCollection, Tag As String, ParamArray Arg() As String) As IEnumerable(Of Control)
        Return From c1 As Control In Ctrls.OfType(Of Control)().ToList()
               Where c1.TabIndex > 0 AndAlso
           Arg.Any(Function(X) XElement.Parse(CType(c1.Tag, String)).Attribute(Tag).Value.Contains(X))
               Order By c1.TabIndex
    End Function
    ''' <summary>
    ''' Returns the controls whose TabIndex lies in an inclusive range and whose attribute does not
    ''' contain Arg. Each bound is either a number or a control name, so "3" and a control at
    ''' TabIndex 7 select 3 through 7. Every string contains "", so an empty Arg excludes the whole
    ''' range.
    ''' </summary>
    Function SelectControls(Ctrls As Control.ControlCollection, CTIni As String, CTFim As String, Tag As String, Arg As String) As IEnumerable(Of Control)
        Dim iTabIdxI As Integer
        ' IsNumeric accepts decimals, and CInt rounds to even, so "2.5" becomes 2.
        If IsNumeric(CTIni) Then
            iTabIdxI = CInt(CTIni)
        Else
            ' A bound that is neither numeric nor a child's name gives Nothing here, and reading
            ' TabIndex then throws.
            iTabIdxI = Ctrls.Item(CTIni).TabIndex
        End If
        Dim iTabIdxF As Integer
        If IsNumeric(CTFim) Then
            iTabIdxF = CInt(CTFim)
        Else
            iTabIdxF = Ctrls.Item(CTFim).TabIndex
        End If
        ' And binds tighter than AndAlso, so the Tag is parsed only for controls inside the range.
        Return From c1 As Control In Ctrls.OfType(Of Control)().ToList()
               Where c1.TabIndex >= iTabIdxI And c1.TabIndex <= iTabIdxF AndAlso
           Not XElement.Parse(CType(c1.Tag, String)).Attribute(Tag).Value.Contains(Arg)
               Order By c1.TabIndex
    End Function
    ''' <summary>
    ''' Builds the comma-separated "column=value" list of an update, in control order. Text boxes
    ''' and labels go through AGEValue.SelectValue with the datatype, defaultvalue and unformat Tag
    ''' attributes. Audit 1 appends Atualizado with the date and UserAlt; Audit 2 adds the time to
    ''' the millisecond. A checked chkA and an unchecked chkB with Audit 0 give "chkA=1,chkB=0".
    ''' </summary>
    Function ControlsUpdate(Ctrls As IEnumerable(Of Control), Optional Audit As Integer = 0) As String
        Dim s As String = ""
        Dim Dados As String = ""
        Dim dtUp As String = ""
        Dim agevl As New AGEValue

        For Each Ctr As Control In Ctrls
            ' A Tag that is Nothing or is not XML throws and aborts the whole list.
            Dim xEl As XElement = XElement.Parse(Ctr.Tag.ToString)
            Select Case Ctr.GetType
                Case GetType(TextBox)
                    s = agevl.SelectValue(xEl.@datatype, CType(Ctr, TextBox).Text, xEl.@defaultvalue, xEl.@unformat)
                Case GetType(Label)
                    s = agevl.SelectValue(xEl.@datatype, CType(Ctr, Label).Text, xEl.@defaultvalue, xEl.@unformat)
                Case GetType(CheckBox)
                    ' CInt(True) is -1 in Visual Basic, so Math.Abs yields 1 for checked and 0 for
                    ' unchecked.
                    s = Math.Abs(CInt(CType(Ctr, CheckBox).Checked))
                Case GetType(Galdenix.Check)
                    s = Math.Abs(CInt(CType(Ctr, Galdenix.Check).Checked))
                Case Else

            End Select
            ' A missing attribute gives Nothing, which equals "" in Visual Basic, so a missing or
            ' an empty alias both fall back to Name.
            Dados = IIf(xEl.@aliasins = "", Ctr.Name, xEl.@aliasins)
            dtUp &= "" & Dados & "=" & s & ","
        Next

        If Audit = 1 Then
            dtUp &= "Atualizado='" & Now.ToString("yyyyMMdd") & "',UserAlt=" & EPC.UserNr & ","
        ElseIf Audit = 2 Then
            dtUp &= "Atualizado='" & Now.ToString("yyyyMMdd HH:mm:ss.fff") & "',UserAlt=" & EPC.UserNr & ","
        End If

        Return dtUp.TrimEnd(","c)
    End Function
    ''' <summary>
    ''' Joins the "column=value" pairs with " And ", converting each value as ControlsUpdate does. A
    ''' UseCtrl other than 0 always uses Name. At least one control is needed: with none, Substring
    ''' gets a negative length and throws.
    ''' </summary>
    Function ControlsWhere(Ctrls As IEnumerable(Of Control), Optional UseCtrl As Integer = 0) As String
        Dim s As String = ""
        Dim Dados As String = ""
        Dim sWhere As String = ""
        Dim agevl As New AGEValue

        For Each Ctr As Control In Ctrls
            Dim xEl As XElement = XElement.Parse(Ctr.Tag.ToString)
            Select Case Ctr.GetType
                Case GetType(TextBox)
                    s = agevl.SelectValue(xEl.@datatype, CType(Ctr, TextBox).Text, xEl.@defaultvalue, xEl.@unformat)
                Case GetType(Label)
                    s = agevl.SelectValue(xEl.@datatype, CType(Ctr, Label).Text, xEl.@defaultvalue, xEl.@unformat)
                Case GetType(CheckBox)
                    s = Math.Abs(CInt(CType(Ctr, CheckBox).Checked))
                Case GetType(Galdenix.Check)
                    s = Math.Abs(CInt(CType(Ctr, Galdenix.Check).Checked))
                Case Else

            End Select
            If UseCtrl = 0 Then
                Dados = IIf(xEl.@aliasins = "", Ctr.Name, xEl.@aliasins)
            Else
                Dados = Ctr.Name
            End If
            sWhere &= "" & Dados & "=" & s & " And "
        Next

        ' Every "=Null" is rewritten to " Is Null", ignoring case, so a checked chkA and a Null
        ' field give "chkA=1 And txtB Is Null".
        sWhere = System.Text.RegularExpressions.Regex.Replace(sWhere, "=Null", " Is Null", System.Text.RegularExpressions.RegexOptions.IgnoreCase)

        Return sWhere.Substring(0, sWhere.Length - " And ".Length)
    End Function
    ''' <summary>
    ''' Returns the column list and the value list, built in the same order so that entry i of each
    ''' belongs together. Audit 1 or 2 adds Cadastrado and UserCad.
    ''' </summary>
    Function ControlsInsert(Ctrls As IEnumerable(Of Control), Optional Audit As Integer = 0) As String()
        Dim s As String = ""
        Dim Dados As String = ""
        Dim dtIn As String = ""
        Dim dtInV As String = ""
        Dim agevl As New AGEValue

        For Each Ctr As Control In Ctrls
            Dim xEl As XElement = XElement.Parse(Ctr.Tag.ToString)
            Select Case Ctr.GetType
                Case GetType(TextBox)
                    s = agevl.SelectValue(xEl.@datatype, CType(Ctr, TextBox).Text, xEl.@defaultvalue, xEl.@unformat)
                Case GetType(Label)
                    s = agevl.SelectValue(xEl.@datatype, CType(Ctr, Label).Text, xEl.@defaultvalue, xEl.@unformat)
                Case GetType(CheckBox)
                    s = Math.Abs(CInt(CType(Ctr, CheckBox).Checked))
                Case GetType(Galdenix.Check)
                    s = Math.Abs(CInt(CType(Ctr, Galdenix.Check).Checked))
                Case Else

            End Select
            Dados = IIf(xEl.@aliasins = "", Ctr.Name, xEl.@aliasins)
            dtIn &= Dados & ","
            dtInV &= s & ","
        Next

        If Audit = 1 Then
            dtIn &= "Cadastrado,UserCad,"
            dtInV &= "'" & Now.ToString("yyyyMMdd") & "'," & EPC.UserNr & ","
        ElseIf Audit = 2 Then
            dtIn &= "Cadastrado,UserCad,"
            ' In a custom format "/" becomes the culture's date separator, so this text varies
            ' with the current culture.
            dtInV &= "'" & Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & "'," & EPC.UserNr & ","
        End If

        Return {dtIn.TrimEnd(","c), dtInV.TrimEnd(","c)}
    End Function
    ''' <summary>
    ''' Fills a template by replacing each Entre+name+Entre, for every name in StrControls, with
    ''' that control's value. Text box metadata comes from AutoCompleteCustomSource and
    ''' AccessibleName, not from an XML Tag. With a checked chkX, "Ativo=:chkX:" becomes "Ativo=1".
    ''' </summary>
    Function SelectCtrlString(Frm As Control.ControlCollection, StrOriginal As String, StrControls As String, EhWhere As Integer, Optional Entre As String = ":") As String
        Dim acs As New AGEClass.ACSource
        Dim ValueCtrl As New AGEValue()

        ' Names are not trimmed, so "a, b" looks for a control named " b".
        Dim ctrsArray() As String = StrControls.Split(CChar(","))
        Dim ctrcout As Integer = ctrsArray.Length - 1
        For i As Integer = 0 To ctrcout
            ' The placeholder is used as a case-insensitive regular expression, so metacharacters
            ' in Entre or in a name act as pattern syntax.
            Dim defs As String = Entre & ctrsArray(i) & Entre
            Dim ResString As String = ""
            Try
                Select Case True
                    ' A name with no matching control gives Nothing, which fails every TypeOf test
                    ' and falls to Case Else, so its placeholder becomes "".
                    Case TypeOf Frm.Item(ctrsArray(i)) Is TextBox
                        With DirectCast(Frm.Item(ctrsArray(i)), TextBox)
                            Dim defValue = .AutoCompleteCustomSource(acs.DefaltValue).ToString
                            Dim dataType As String = (.AutoCompleteCustomSource(acs.DataType).ToLower)
                            Dim unf As String = .AccessibleName
                            ResString = ValueCtrl.SelectValue(dataType, .Text, defValue, unf)
                        End With
                    Case TypeOf Frm.Item(ctrsArray(i)) Is Label
                        With DirectCast(Frm.Item(ctrsArray(i)), Label)
                            If .Tag IsNot Nothing Then
                                Dim defValue = ""
                                Dim dataType As String = .Tag.ToString.ToLower
                                Dim unf As String = .AccessibleName
                                ResString = ValueCtrl.SelectValue(dataType, .Text, defValue, unf)
                            Else
                                ResString = .Text
                            End If
                        End With
                    Case TypeOf Frm.Item(ctrsArray(i)) Is CheckBox
                        Dim chk As CheckBox = DirectCast(Frm.Item(ctrsArray(i)), CheckBox)
                        ResString = Math.Abs(CInt(chk.Checked))
                    Case Else

                End Select
                ' An exception skips only this control's replacement and leaves its placeholder in
                ' the text.
                StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, defs, ResString, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
            Catch ex As Exception

            End Try
        Next
        If EhWhere = 1 Then
            StrOriginal = System.Text.RegularExpressions.Regex.Replace(StrOriginal, "=Null", " Is Null", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        End If

        Return StrOriginal
    End Function
    ''' <summary>
    ''' Builds the "column=value" list for one grid row, one XML node per field. Each node needs
    ''' unformat, defaultvalue and datafield attributes, and text cells also need datatype. The cell
    ''' is looked up by datafield, while aliasins, when present, names the column. Audit 1 appends
    ''' UserAlt and Atualizado to the second.
    ''' </summary>
    Function DGVSQLUpdate(dgRow As DataGridViewRow, Nodes As Xml.XmlNodeList, Audit As Integer) As String
        Dim sCol, sAlias As String
        Dim sDados As String = ""
        Dim sDef, unf As String
        Dim StrSql As String = ""
        Dim agevl As New AGEValue
        With dgRow
            For Each nd As Xml.XmlNode In Nodes
                sAlias = ""
                unf = nd.Attributes("unformat").Value.ToString
                sDef = nd.Attributes("defaultvalue").Value.ToString
                sCol = nd.Attributes("datafield").Value.ToString
                Dim attr As Xml.XmlAttribute = DirectCast(nd.Attributes.GetNamedItem("aliasins"), Xml.XmlAttribute)
                If attr IsNot Nothing Then
                    sAlias = attr.Value.ToString
                End If
                sAlias = IIf(sAlias = "", sCol, sAlias)
                Select Case .Cells(sCol).GetType
                    Case GetType(DataGridViewTextBoxCell)
                        ' Nothing (a new cell) and DBNull both become "", so SelectValue applies
                        ' the node's default.
                        If .Cells.Item(sCol).Value Is Nothing Then
                            sDados = ""
                        ElseIf IsDBNull(.Cells.Item(sCol).Value) Then
                            sDados = ""
                        Else
                            ' Only spaces are trimmed. This reads the stored Value, while
                            ' DGVSQLInsert reads the displayed text.
                            sDados = .Cells.Item(sCol).Value.ToString.TrimStart(CChar(" ")).TrimEnd(CChar(" "))
                        End If
                        Dim dataType As String = (nd.Attributes("datatype").InnerText.ToLower)
                        sDados = agevl.SelectValue(dataType, sDados, sDef, unf)
                    Case GetType(DataGridViewCheckBoxCell)
                        ' EditedFormattedValue reflects an edit not yet committed, so a box just
                        ' clicked is read as it is shown.
                        sDados = .Cells.Item(sCol).EditedFormattedValue
                        ' CBool accepts "True", "False" and numeric strings, so an empty value is
                        ' turned into 0, which means unchecked.
                        If sDados = "" Then sDados = 0
                        sDados = Math.Abs(CInt(CBool(sDados)))
                    Case Else

                End Select
                StrSql &= sAlias & "=" & sDados & ","
            Next
            If Audit = 1 Then
                StrSql &= "UserAlt=" & EPC.UserNr & ",Atualizado='" & Now.ToString("yyyyMMdd HH:mm:ss") & "',"
            End If
        End With

        Return StrSql.TrimEnd(","c)
    End Function
    ''' <summary>
    ''' Builds "(columns) Values(values)" for one grid row under DGVSQLUpdate's rules, with the FKF
    ''' and FKV lists placed first. FKF "IdPai", FKV "12" and one node aliased Nome give
    ''' "(IdPai,Nome) Values(12,v)".
    ''' </summary>
    Function DGVSQLInsert(dgRow As DataGridViewRow, Nodes As Xml.XmlNodeList, FKF As String, FKV As String, Audit As Integer) As String
        Dim sCol, sAlias As String
        Dim sDados As String = ""
        Dim sDef, unf As String
        ' One trailing comma is normalised, so callers may include it or not. An empty string adds
        ' nothing.
        Dim StrSqlF As String = IIf(FKF <> "", FKF.TrimEnd(","c) & ",", "")
        Dim StrSqlV As String = IIf(FKV <> "", FKV.TrimEnd(","c) & ",", "")
        Dim agevl As New AGEValue

        With dgRow
            For Each nd As Xml.XmlNode In Nodes
                sAlias = ""
                unf = nd.Attributes("unformat").Value.ToString
                sDef = nd.Attributes("defaultvalue").Value.ToString
                sCol = nd.Attributes("datafield").Value.ToString
                Dim attr As Xml.XmlAttribute = DirectCast(nd.Attributes.GetNamedItem("aliasins"), Xml.XmlAttribute)
                If attr IsNot Nothing Then
                    sAlias = attr.Value.ToString
                End If
                sAlias = IIf(sAlias = "", sCol, sAlias)
                Select Case .Cells(sCol).GetType
                    Case GetType(DataGridViewTextBoxCell)
                        If .Cells.Item(sCol).Value Is Nothing Then
                            sDados = ""
                        ElseIf IsDBNull(.Cells.Item(sCol).Value) Then
                            sDados = ""
                        Else
                            sDados = .Cells.Item(sCol).EditedFormattedValue.ToString.TrimStart(CChar(" ")).TrimEnd(CChar(" "))
                        End If
                        Dim dataType As String = (nd.Attributes("datatype").InnerText.ToLower)
                        sDados = agevl.SelectValue(dataType, sDados, sDef, unf)
                    Case GetType(DataGridViewCheckBoxCell)
                        sDados = .Cells.Item(sCol).EditedFormattedValue
                        If sDados = "" Then sDados = 0
                        sDados = Math.Abs(CInt(CBool(sDados)))
                    Case Else

                End Select
                StrSqlF &= sAlias & ","
                StrSqlV &= sDados & ","
            Next
        End With

        ' UserCad and Cadastrado are appended in the same order as their values, so the two lists
        ' stay aligned.
        If Audit = 1 Then
            StrSqlF &= "UserCad,Cadastrado"
            StrSqlV &= EPC.UserNr & ",'" & Now.ToString("yyyyMMdd HH:mm:ss") & "'"
        End If

        Return "(" & StrSqlF.TrimEnd(","c) & ") Values(" & StrSqlV.TrimEnd(","c) & ")"
    End Function
    ''' <summary>
    ''' Converts control text to the value stored for a data type. Type names are matched
    ''' case-sensitively, and unknown names take the string branch. When the value is empty, sDef is
    ''' lowered, so it must not be Nothing there.
    ''' </summary>
    Private Function SelectDTValue(sType As String, sValue As String, sDef As String, ufmt As String) As String
        Select Case sType
            Case "double", "long", "decimal", "number", "integer"
                ' Every occurrence of the unformat string is removed: "1.234" with unformat "."
                ' gives "1234". The result is not otherwise checked as a number.
                If Not String.IsNullOrEmpty(ufmt) Then sValue = sValue.Replace(ufmt, "")
                Select Case True
                    ' An empty value becomes "Null" for a null default, the default if one is
                    ' given, and "0" otherwise.
                    Case sValue <> ""

                    Case sDef.ToLower = "null"
                        sValue = "Null"
                    Case sDef <> ""
                        sValue = sDef
                    Case Else
                        sValue = "0"
                End Select
            Case "float"
                If sValue <> "" Then
                    ' Group separators are not allowed, so "1,234.5" throws FormatException.
                    ' Parsing uses the current culture.
                    Dim sDc As Decimal = Decimal.Parse(sValue, System.Globalization.NumberStyles.AllowLeadingSign Or System.Globalization.NumberStyles.AllowDecimalPoint Or System.Globalization.NumberStyles.AllowExponent)
                    ' The decimal is turned back into text, parsed under AGEDeclares.CultureUser,
                    ' then written using AGEDeclares.CultureBD.
                    sValue = Convert.ToString(Decimal.Parse(sDc, AGEDeclares.CultureUser), AGEDeclares.CultureBD)
                ElseIf sDef.ToLower = "null" Then
                    sValue = "Null"
                ElseIf sDef <> "" Then
                    sValue = sDef
                Else
                    sValue = "0"
                End If
            Case "date"

                Select Case True
                    Case sValue <> ""

                    ' Only the default "now" counts, giving today's short date. Any other default
                    ' yields "Null".
                    Case sDef.ToLower = "now"
                        sValue = Now.ToShortDateString()
                    Case Else
                        sValue = "Null"
                End Select
            Case "char"
                If sValue = "" Then sValue = sDef
            Case Else
                ' Spaces are trimmed before Aplicacao.ClearString runs, and the default rules then
                ' see the cleaned text.
                sValue = sValue.TrimStart(CChar(" ")).TrimEnd(CChar(" "))
                sValue = Aplicacao.ClearString(sValue, ufmt)
                Select Case True
                    Case sValue <> ""

                    Case sDef.ToLower = "null"
                        sValue = "Null"
                    Case sDef.ToLower = "empty"
                        sValue = ""
                    Case sDef <> ""
                        sValue = sDef
                End Select
        End Select
        Return sValue
    End Function
    ''' <summary>
    ''' Copies form values into a DataRow by column name, reading text box metadata as
    ''' SelectCtrlString does. It returns "" on success. The first exception stops the loop, keeps
    ''' the columns already set and returns the exception's message.
    ''' </summary>
    Function CtrlsDR(Frm As Control.ControlCollection, dr As DataRow) As String
        Dim ResS As String = ""
        Dim df As String = ""
        Dim acs As New AGEClass.ACSource
        Try
            For Each col As DataColumn In dr.Table.Columns

                Select Case True
                    Case TypeOf Frm.Item(col.ColumnName) Is TextBox
                        With DirectCast(Frm.Item(col.ColumnName), TextBox)
                            Dim defValue = .AutoCompleteCustomSource(acs.DefaltValue).ToString
                            Dim dataType As String = (.AutoCompleteCustomSource(acs.DataType).ToLower)
                            Dim unf As String = .AccessibleName
                            df = SelectDTValue(dataType, .Text, defValue, unf)
                            ' Only this branch maps "Null" to DBNull. The row converts other
                            ' strings to the column type, or throws.
                            dr(col.ColumnName) = IIf(df = "Null", DBNull.Value, df)
                        End With
                    Case TypeOf Frm.Item(col.ColumnName) Is Label
                        With DirectCast(Frm.Item(col.ColumnName), Label)
                            Dim unf As String = .AccessibleName
                            If .Tag IsNot Nothing Then
                                Dim defValue = ""
                                Dim dataType As String = .Tag.ToString.ToLower
                                df = SelectDTValue(dataType, .Text, defValue, unf)
                            Else
                                df = SelectDTValue("string", .Text, "", unf)
                            End If
                            ' A label's "Null" result is stored as text, not as DBNull.
                            dr(col.ColumnName) = df
                        End With
                    Case TypeOf Frm.Item(col.ColumnName) Is CheckBox
                        Dim chk As CheckBox = DirectCast(Frm.Item(col.ColumnName), CheckBox)
                        df = Math.Abs(CInt(chk.Checked))
                        ' Boolean columns get True or False. Other columns get "0" or "1", which
                        ' the row converts.
                        Select Case col.DataType
                            Case GetType(Boolean)
                                dr(col.ColumnName) = CBool(df)
                            Case Else
                                dr(col.ColumnName) = df
                        End Select

                    Case Else

                End Select
            Next
        Catch ex As Exception
            ResS = ex.Message
        End Try
        Return ResS
    End Function
    ''' <summary>
    ''' Copies the given controls into a DataRow, taking the field, type, default and unformat from
    ''' each XML Tag. The datatype attribute is passed without lowering, so its case must match the
    ''' names SelectDTValue expects. It returns "" or the message of the exception that stopped it.
    ''' </summary>
    Function OfCtrlsDR(Ctrls As IEnumerable(Of Control), dr As DataRow) As String
        Dim ResS As String = ""
        Dim df As String = ""
        Dim nField As String
        Dim defValue As String = ""
        Dim unfValue As String
        Try
            For Each Ctr As Control In Ctrls
                Dim xEl As XElement = XElement.Parse(CType(Ctr.Tag, String))
                nField = IIf(xEl.@aliasins = "", Ctr.Name, xEl.@aliasins)
                unfValue = xEl.@unformat
                defValue = xEl.@defaultvalue
                Select Case True
                    Case TypeOf Ctr Is TextBox
                        With DirectCast(Ctr, TextBox)
                            df = SelectDTValue(xEl.@datatype, .Text, defValue, unfValue)
                            dr(nField) = IIf(df = "Null", DBNull.Value, df)
                        End With
                    Case TypeOf Ctr Is Label
                        With DirectCast(Ctr, Label)
                            df = SelectDTValue(xEl.@datatype, .Text, defValue, unfValue)
                            dr(nField) = IIf(df = "Null", DBNull.Value, df)
                        End With
                    Case TypeOf Ctr Is CheckBox
                        Dim chk As CheckBox = DirectCast(Ctr, CheckBox)
                        df = Math.Abs(CInt(chk.Checked))
                        Select Case dr.Table.Columns(nField).DataType
                            Case GetType(Boolean)
                                dr(nField) = CBool(df)
                            Case Else
                                dr(nField) = df
                        End Select
                    Case Else

                End Select
            Next
        Catch ex As Exception
            ResS = ex.Message
        End Try
        Return ResS
    End Function
    ''' <summary>
    ''' Writes each control's raw Text or Checked into the grid cell with the same Name, with no
    ''' conversion or alias. Every Tag must still parse as XML.
    ''' </summary>
    Function OfCtrlsDGR(Ctrls As IEnumerable(Of Control), dr As DataGridViewRow) As String
        Dim ResS As String = ""
        Dim df As String = ""
        Dim nField As String
        Dim defValue As String = ""
        Dim unfValue As String
        Try
            For Each Ctr As Control In Ctrls
                Dim xEl As XElement = XElement.Parse(CType(Ctr.Tag, String))
                nField = Ctr.Name
                unfValue = xEl.@unformat
                defValue = xEl.@defaultvalue
                Select Case True
                    Case TypeOf Ctr Is TextBox
                        With DirectCast(Ctr, TextBox)
                            dr.Cells(nField).Value = .Text
                        End With
                    Case TypeOf Ctr Is Label
                        With DirectCast(Ctr, Label)
                            dr.Cells(nField).Value = .Text
                        End With
                    Case TypeOf Ctr Is CheckBox
                        Dim chk As CheckBox = DirectCast(Ctr, CheckBox)
                        dr.Cells(nField).Value = chk.Checked

                    Case Else

                End Select
            Next
        Catch ex As Exception
            ResS = ex.Message
        End Try
        Return ResS
    End Function
    ''' <summary>
    ''' Shows the row's fields in the controls, formatting each through FormataDados with the
    ''' formato and vbtype attributes. Text boxes also pass MaxLength.
    ''' </summary>
    Function DROfCtrls(Ctrls As IEnumerable(Of Control), dr As DataRow) As String
        Dim ResS As String = ""
        Dim nField As String
        Try
            For Each Ctr As Control In Ctrls
                Dim xEl As XElement = XElement.Parse(CType(Ctr.Tag, String))
                nField = IIf(xEl.@aliasins = "", Ctr.Name, xEl.@aliasins)
                Select Case True
                    Case TypeOf Ctr Is TextBox
                        With DirectCast(Ctr, TextBox)
                            .Text = FormataDados(dr(nField).ToString, xEl.@formato, xEl.@vbtype, .MaxLength)
                        End With
                    Case TypeOf Ctr Is Label
                        With DirectCast(Ctr, Label)
                            .Text = FormataDados(dr(nField).ToString, xEl.@formato, xEl.@vbtype)
                        End With
                    Case TypeOf Ctr Is CheckBox
                        With DirectCast(Ctr, CheckBox)
                            ' Val reads the leading number, so "1" or "-1" checks the box and "0"
                            ' or "" leaves it unchecked.
                            .Checked = IIf(Math.Abs(Val(dr(nField).ToString)) = 0, False, True)
                        End With
                    Case Else

                End Select
            Next
        Catch ex As Exception
            ResS = ex.Message
        End Try
        Return ResS
    End Function
    ''' <summary>
    ''' Loads a row into the form's direct children, matched by column name and read by ordinal.
    ''' Every matched control needs an XML Tag, which is parsed before its type is checked. Nothing
    ''' here catches exceptions.
    ''' </summary>
    Sub DRCtrls(Frm As Control.ControlCollection, dr As DataRow)
        Dim nField As String
        Dim nOrd As Integer
        For Each col As DataColumn In dr.Table.Columns
            nField = col.ColumnName
            nOrd = col.Ordinal
            If Frm.Item(nField) IsNot Nothing Then
                ' xEl is a parsed copy of the Tag; changes reach the control only when serialized
                ' back into Tag.
                Dim xEl As XElement = XElement.Parse(Frm.Item(nField).Tag.ToString)
                Select Case True
                    Case TypeOf Frm.Item(nField) Is TextBox
                        With DirectCast(Frm.Item(nField), TextBox)
                            .Text = Aplicacao.FormataDados(dr(nOrd).ToString, xEl.@formato, xEl.@vbtype, .MaxLength)
                            ' The value read is the field's accepted one ('tag'): a validation Mono runs on a field
                            ' the focus only passed by (ContratoVenda's emission date) finds it unchanged.
                            xEl.SetAttributeValue("tag", .Text) : .Tag = xEl.ToString
                        End With
                    Case TypeOf Frm.Item(col.ColumnName) Is Label
                        With DirectCast(Frm.Item(nField), Label)
                            .Text = FormataDados(dr(nOrd).ToString, xEl.@formato, xEl.@datatype)
                        End With
                    Case TypeOf Frm.Item(col.ColumnName) Is CheckBox
                        With DirectCast(Frm.Item(nField), CheckBox)

                            ' Val would read "True" as 0, so Boolean columns are converted
                            ' directly. A DBNull makes Convert.ToBoolean throw.
                            If dr.Table.Columns(nField).DataType = GetType(Boolean) Then
                                .Checked = Convert.ToBoolean(dr(nOrd))
                            Else
                                .Checked = IIf(Math.Abs(Val(dr(nOrd).ToString)) = 0, False, True)
                            End If
                        End With
                    Case TypeOf Frm.Item(col.ColumnName) Is Galdenix.Check
                        With DirectCast(Frm.Item(nField), Galdenix.Check)
                            .Checked = IIf(Math.Abs(Val(dr(nOrd).ToString)) = 0, False, True)
                        End With
                    Case Else

                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Does what DTColsClearCtrls does, over any sequence, matching names without regard to case.
    ''' SingleOrDefault throws if two controls share a name apart from case.
    ''' </summary>
    Sub DCClearCtrls(Ctrls As IEnumerable(Of Control), dt As DataColumnCollection)

        For Each cl As DataColumn In dt
            Dim ctr = (From X As Control In Ctrls
                      Where X.Name.ToLower = cl.ColumnName.ToLower
                      ).SingleOrDefault

            If ctr IsNot Nothing Then
                Select Case ctr.GetType
                    Case GetType(TextBox)
                        DirectCast(ctr, TextBox).Text = ""
                    Case GetType(Label)
                        DirectCast(ctr, Label).Text = ""
                    Case GetType(CheckBox)
                        DirectCast(ctr, CheckBox).Checked = False
                End Select
            End If
        Next
    End Sub
    ''' <summary>
    ''' Loads an image from the Recursos folder beside the executable and sets the ByRef Size to its
    ''' dimensions. If the file is missing, a message box appears, Nothing is returned and Size is
    ''' left unchanged.
    ''' </summary>
    Function FormImage(SImage As String, ByRef Size As Size) As Image
        Dim file As String = IO.Path.Combine(Application.StartupPath, "Recursos", SImage)
        If IO.File.Exists(file) Then
            ' Image.FromFile keeps the file open until the image is disposed, so the caller owns
            ' and must dispose it.
            Dim ima As Image = Image.FromFile(file)
            Size.Width = ima.Width
            Size.Height = ima.Height
            Return ima
        Else
            MessageBox.Show("Não encontrada Imagem.: " & SImage, "Catálogo de Imagem",
                             MessageBoxButtons.OK, MessageBoxIcon.None)
            Return Nothing
        End If
    End Function
End Class
End Namespace
