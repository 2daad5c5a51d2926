' Builds DataTable schemas from XML metadata kept in each form control's Tag or each grid column's
' header Tag, and writes table rows back out as XML. Each Tag must hold an "expression" element
' whose attributes set the column type, nullability, default value, read-only flag, caption and
' computed expression. The two schema builders apply the same rules, except that "double" becomes
' Decimal for controls but Double for grid columns. The shared writer works the other way, turning
' rows into an indented XML string with one "row" element per row and one attribute per non-null
' value.
Imports System.Xml

Namespace AGETables
Public Class InitTables
    Public Function DTInit(ByVal Ctrls As IEnumerable(Of Control)) As DataTable
        Dim DT As New DataTable
        Dim ExpElement As XElement
        Dim ControlName As String
        For Each Ctrl As Control In Ctrls
            ' The Tag must be well-formed XML with "expression" as its root, or Element returns
            ' Nothing and the first attribute read fails inside the Try. A parse error here is
            ' outside the Try and reaches the caller.
            ExpElement = XDocument.Parse(Ctrl.Tag).Element("expression")
            ControlName = Ctrl.Name
            Try
                ' A missing datatype attribute makes ToLower throw, so the attribute is required;
                ' any value not listed falls through to a String column.
                Select Case (ExpElement.@datatype.ToLower())
                    Case "double", "decimal", "number"
                        DT.Columns.Add(ControlName, GetType(Decimal))
                    Case "integer", "keyconta"
                        DT.Columns.Add(ControlName, GetType(Integer))
                    Case "date"
                        DT.Columns.Add(ControlName, GetType(DateTime))
                    Case "checkbox"
                        DT.Columns.Add(ControlName, GetType(Boolean))
                    Case Else
                        DT.Columns.Add(ControlName, GetType(String))
                End Select
                ' Val reads the attribute as a number, so "1" gives AllowDBNull False and "0"
                ' allows DBNull.
                DT.Columns(ControlName).AllowDBNull = Not CBool(Val(ExpElement.@nullvalue))
                ' The DefaultValue setter converts the text to the column type, so for example
                ' "abc" on an Integer column throws and ends in the Catch.
                Select Case ExpElement.@defaultvalue.ToLower()
                    Case ""
                    Case "null"
                        DT.Columns(ControlName).DefaultValue = DBNull.Value
                    Case "empty"
                        DT.Columns(ControlName).DefaultValue = ""
                    Case "now"
                        DT.Columns(ControlName).DefaultValue = Now.ToShortDateString
                    Case Else
                        DT.Columns(ControlName).DefaultValue = ExpElement.@defaultvalue
                End Select
                ' The attribute text is converted to Boolean, so only values such as "true" or
                ' "false" convert without throwing.
                If ExpElement.@lockcol IsNot Nothing Then DT.Columns(ControlName).ReadOnly = ExpElement.@lockcol
                DT.Columns(ControlName).Caption = ExpElement.@caption
                ' Set last, after the column exists. Any column the expression names should
                ' already have been added by an earlier control.
                If ExpElement.@expressao IsNot Nothing Then DT.Columns(ControlName).Expression = ExpElement.@expressao
            Catch ex As Exception
                MsgBox(ex.ToString)
                ' Throws away the partly built table, so the caller gets Nothing rather than a
                ' table with missing columns.
                DT = Nothing
                Exit For
            End Try
        Next
        Return DT
    End Function

    ''' <summary>
    ''' TBName becomes the TableName, which is empty when the argument is left out.
    ''' </summary>
    Public Function DTColsInit(ByVal Cols As IEnumerable(Of DataGridViewColumn), Optional ByVal TBName As String = "") As DataTable
        Dim DT As New DataTable(TBName)
        Dim ExpElement As XElement
        Dim ColName As String
        For Each Col As DataGridViewColumn In Cols
            ExpElement = XDocument.Parse(Col.HeaderCell.Tag).Element("expression")
            ColName = Col.Name
            Try
                Select Case (ExpElement.@datatype.ToLower())
                    ' Unlike DTInit, "double" keeps binary Double here, and only "decimal" and
                    ' "number" map to Decimal.
                    Case "double"
                        DT.Columns.Add(ColName, GetType(Double))
                    Case "decimal", "number"
                        DT.Columns.Add(ColName, GetType(Decimal))
                    Case "integer", "keyconta"
                        DT.Columns.Add(ColName, GetType(Integer))
                    Case "date"
                        DT.Columns.Add(ColName, GetType(DateTime))
                    Case "checkbox"
                        DT.Columns.Add(ColName, GetType(Boolean))
                    Case Else
                        DT.Columns.Add(ColName, GetType(String))
                End Select
                DT.Columns(ColName).AllowDBNull = Not CBool(Val(ExpElement.@nullvalue))
                Select Case LCase(ExpElement.@defaultvalue)
                    Case ""
                    Case "null"
                        DT.Columns(ColName).DefaultValue = DBNull.Value
                    Case "empty"
                        DT.Columns(ColName).DefaultValue = ""
                    Case "now"
                        DT.Columns(ColName).DefaultValue = Now.ToShortDateString
                    Case Else
                        DT.Columns(ColName).DefaultValue = ExpElement.@defaultvalue
                End Select
                If ExpElement.@lockcol IsNot Nothing Then DT.Columns(ColName).ReadOnly = ExpElement.@lockcol
                DT.Columns(ColName).Caption = ExpElement.@caption
                If ExpElement.@expressao IsNot Nothing Then DT.Columns(ColName).Expression = ExpElement.@expressao
            Catch ex As Exception
                MsgBox(ex.ToString)
                DT = Nothing
                Exit For
            End Try
        Next

        Return DT
    End Function

    ''' <summary>
    ''' Column names become XML attribute names and rootElement becomes the element name, so each
    ''' must be a valid XML name or the writer throws.
    ''' </summary>
    Public Shared Function CreateXmlSql(
    ByVal rootElement As String,
    ByVal rows As DataRowCollection,
    ByVal columns As DataColumnCollection
) As String

        ' With NewLineOnAttributes, each attribute goes on its own indented line beneath its "row"
        ' tag.
        Dim settings As New XmlWriterSettings With {
        .Indent = True,
        .NewLineOnAttributes = True
    }

        Dim result As New System.Text.StringBuilder()

        ' The result is read only after End Using disposes the writer, which flushes any buffered
        ' output into the StringBuilder.
        Using writer As XmlWriter = XmlWriter.Create(result, settings)
            writer.WriteStartDocument()
            writer.WriteStartElement(rootElement)

            For Each row As DataRow In rows
                writer.WriteStartElement("row")

                For Each column As DataColumn In columns
                    Dim value As Object = row(column)

                    If TypeOf value Is DBNull Then
                        ' A null value writes no attribute at all, so a reader must treat a
                        ' missing attribute as null.
                        Continue For
                    ElseIf TypeOf value Is Decimal OrElse
                       TypeOf value Is Double OrElse
                       TypeOf value Is Single OrElse
                       TypeOf value Is Integer OrElse
                       TypeOf value Is Long Then

                        ' Invariant culture keeps the decimal point fixed, so 1234.5 is written as
                        ' "1234.5" under any regional setting.
                        writer.WriteAttributeString(column.ColumnName,
                    Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))

                    ElseIf TypeOf value Is Date Then
                        writer.WriteAttributeString(column.ColumnName,
                    CDate(value).ToString("yyyy-MM-ddTHH:mm:ss", Globalization.CultureInfo.InvariantCulture))

                    ElseIf TypeOf value Is Boolean Then
                        writer.WriteAttributeString(column.ColumnName,
                    If(CBool(value), "1", "0"))

                    Else
                        ' Strings and any other types use their own ToString, which for non-string
                        ' types may follow the current culture.
                        writer.WriteAttributeString(column.ColumnName,
                    value.ToString())
                    End If
                Next

                writer.WriteEndElement() ' </row>
            Next

            writer.WriteEndElement() ' </rootElement>
            writer.WriteEndDocument()
        End Using

        Return result.ToString()
    End Function


End Class
End Namespace
