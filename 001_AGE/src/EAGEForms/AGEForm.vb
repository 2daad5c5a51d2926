' Fills an object's public properties from a DataRow, guided by an XElement whose child elements
' each name one property. XEDRClass takes each value from a default, a computed expression or a
' row column, and SetProp converts it to the property's type. SQLExpression evaluates expressions
' as DataTable column expressions over a one-row copy of the columns they mention.
Imports System.Reflection
Imports AGE.Financeira.Bancos

Namespace AGEForms
    Partial Public Class AGEForm
        ''' <summary>
        ''' Each child's name must match a public property of Cls, and a later child for the same
        ''' property overwrites an earlier one.
        ''' </summary>
        Public Shared Sub XEDRClass(Cls As Object, dr As DataRow, xe As XElement)
            Dim typ As Type = Cls.GetType()
            Dim v As Object
            For Each e1 As XElement In xe.Elements
                Dim Prop As PropertyInfo = typ.GetProperty(e1.Name.ToString)
                Select Case True
                    ' A missing col attribute reads as Nothing, which VB treats as equal to an
                    ' empty string; when both def and expr are given, def wins.
                    Case e1.@col = ""
                        If Not e1.@def = "" Then
                            Prop.SetValue(Cls, SetProp(Prop, e1.@def, e1))
                        ElseIf e1.@expr IsNot Nothing Then
                            v = SQLExpression(e1.@expr, dr)
                            ' A failed expression returns DBNull, which leaves the property
                            ' unchanged.
                            If Not IsDBNull(v) Then
                                If Not e1.@dec Is Nothing Then
                                    ' dec caps the decimal places: dec 2 gives the format "0.##",
                                    ' so 3.14159 becomes 3.14; text that fails to parse becomes 0.
                                    Dim nFmt As String = "0." & New String("#", CInt(e1.@dec))
                                    Dim fv As Decimal
                                    Decimal.TryParse(v, Globalization.NumberStyles.Number, NumberFormatInfo, fv)
                                    Prop.SetValue(Cls, CDec(fv.ToString(nFmt)))
                                Else
                                    Prop.SetValue(Cls, SetProp(Prop, v, e1))
                                End If
                            End If
                        End If
                    ' An unknown column or a null cell skips the element and keeps the property's
                    ' current value.
                    Case dr.Table.Columns(e1.@col) Is Nothing
                        Continue For
                    Case IsDBNull(dr(e1.@col))
                        Continue For
                    Case Else
                        v = SetProp(Prop, dr(e1.@col), e1)
                        If e1.@dec IsNot Nothing Then
                            Dim nFmt As String = "0." & New String("#", CInt(e1.@dec))
                            Dim fv As Decimal
                            Decimal.TryParse(v, Globalization.NumberStyles.Number, NumberFormatInfo, fv)
                            Prop.SetValue(Cls, CDec(fv.ToString(nFmt)))
                        Else
                            Prop.SetValue(Cls, v)
                        End If
                End Select
            Next
        End Sub
        ''' <summary>
        ''' The first true check decides, so exact types are matched before the IsAssignableFrom
        ''' fallbacks.
        ''' </summary>
        Public Shared Function SetProp(Prop As PropertyInfo, col As Object, e As XElement) As Object
            Select Case True
                Case Prop.PropertyType = GetType(String)
                    Return col.ToString
                ' The value is formatted with the format attribute and parsed back under the
                ' current culture, so anything the pattern omits is dropped; a date-only pattern
                ' yields midnight.
                Case Prop.PropertyType = GetType(DateTime) Or Prop.PropertyType = GetType(Date)
                    Return Convert.ChangeType(CDate(col).ToString(e.@format), Prop.PropertyType)
                Case Prop.PropertyType = GetType(Decimal) Or Prop.PropertyType = GetType(Integer) Or Prop.PropertyType = GetType(Double)
                    Return Convert.ChangeType(col, Prop.PropertyType)
                Case Prop.PropertyType = GetType(Boolean)
                    Return Convert.ToBoolean(col)
                Case Prop.PropertyType = GetType([Enum])
                    Return Convert.ToInt32(col)
                ' Picks the first enum field whose first attribute's first constructor argument
                ' equals col converted to that argument's type; failing that, col is parsed as a
                ' member name or number.
                Case Prop.PropertyType.BaseType = GetType([Enum])
                    Dim fld_Enums = Prop.PropertyType.GetTypeInfo.DeclaredFields
                    Dim fld_EnumsAtr = fld_Enums.Where(Function(F) F.CustomAttributes.Count > 0).ToList
                    Dim F_ = fld_EnumsAtr.Where(Function(A As FieldInfo)
                                                    Return A.CustomAttributes(0).ConstructorArguments(0).Value = Convert.ChangeType(col, A.CustomAttributes(0).ConstructorArguments(0).ArgumentType)
                                                End Function).FirstOrDefault
                    If F_ Is Nothing Then
                        Return [Enum].Parse(Prop.PropertyType, col)
                    Else
                        Return F_.GetValue(Nothing)
                    End If
                ' Object and nullable date properties stop here and receive col unchanged.
                Case Prop.PropertyType.IsAssignableFrom(GetType(Date))
                    Return col
                Case Prop.PropertyType.IsAssignableFrom(GetType(Integer))
                    Return Convert.ChangeType(col, GetType(Integer))
                Case Prop.PropertyType.IsAssignableFrom(GetType(Decimal))
                    Return Convert.ChangeType(col, GetType(Decimal))
                Case Prop.PropertyType.IsAssignableFrom(GetType(Double))
                    Return Convert.ChangeType(col, GetType(Double))
                Case Else
                    Return col.ToString
            End Select
        End Function
        Public Shared Function SQLExpression(Expr As String, dr As DataRow) As Object
            Dim dt As New DataTable
            Dim i As Integer = 0
            Dim cFld As String = ""
            ' Identifiers are runs of letters and underscores, so column names containing digits
            ' are not copied; words that are not columns of dr's table are ignored.
            For Each C As Char In Expr
                If Char.IsLetter(C) Or C = "_" Then
                    cFld += C
                ElseIf cFld <> "" And dr.Table.Columns(cFld) IsNot Nothing Then
                    If dt.Columns(cFld) Is Nothing Then dt.Columns.Add(cFld, dr.Table.Columns(cFld).DataType)
                    cFld = ""
                Else
                    cFld = ""
                End If
            Next
            If cFld <> "" And dr.Table.Columns(cFld) IsNot Nothing Then
                If dt.Columns(cFld) Is Nothing Then dt.Columns.Add(cFld, dr.Table.Columns(cFld).DataType)
            End If
            Try
                dt.Rows.Add()
                For Each dc As DataColumn In dt.Columns
                    dt.Rows(0).Item(dc.ColumnName) = dr(dc.ColumnName)
                Next
                ' For example, Expr "Preco * Qtde" yields one row holding both copied values and
                ' an expr column computing their product.
                dt.Columns.Add("expr", GetType(Object), Expr)
                SQLExpression = dt.Rows(0).Item("expr")
                dt.Rows.Clear()
            Catch ex As Exception
                ' Errors are shown to the user and DBNull is returned.
                MessageBox.Show(ex.Message)
                SQLExpression = DBNull.Value
            End Try
        End Function
    End Class
End Namespace
