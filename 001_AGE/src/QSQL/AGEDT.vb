' Turns a list of XML field definitions into an empty DataTable schema. Each node becomes one
' column, and its attributes set the column's type, nullability, default, read-only flag, caption
' and computed expression. An error on any node inside the Try stops the build, shows a message
' box and returns Nothing instead of a partial table.
Imports System.Xml
Namespace QSQL
Public Class AGEDT
    Public Function NodeDTInit(Nodes As XmlNodeList) As DataTable
        Dim dtnode As DataTable
        Dim Coluna As String
        dtnode = New DataTable
        For Each Node As XmlNode In Nodes
            ' This is read outside the Try, so a node without datafield throws to the caller
            ' instead of showing the message box.
            Coluna = Node.Attributes("datafield").InnerText
            Try
                Select Case Node.Attributes("datatype").InnerText
                    Case "double", "decimal", "number"
                        dtnode.Columns.Add(Coluna, GetType(Decimal))
                    Case "integer", "keyconta"
                        dtnode.Columns.Add(Coluna, GetType(Integer))
                    Case "date", "datatime"
                        dtnode.Columns.Add(Coluna, GetType(DateTime))
                    Case "checkbox"
                        dtnode.Columns.Add(Coluna, GetType(Boolean))
                    Case Else
                        dtnode.Columns.Add(Coluna, GetType(String))
                End Select
                'Aceita valores nulos
                dtnode.Columns(Coluna).AllowDBNull = Not Val(Node.Attributes("nullvalue").Value) = 0
                ' An empty defaultvalue leaves the default unset. Any other text is converted to
                ' the column type, and text that does not convert throws into the Catch.
                Select Case Node.Attributes("defaultvalue").InnerText.ToLower
                    Case Is = ""
                    Case Is = "empty"
                        dtnode.Columns(Coluna).DefaultValue = ""
                    Case Is = "null"
                        dtnode.Columns(Coluna).DefaultValue = DBNull.Value
                    Case Else
                        dtnode.Columns(Coluna).DefaultValue = Node.Attributes("defaultvalue").Value
                End Select
                Dim att As XmlAttribute
                att = Node.Attributes.GetNamedItem("lockcol")
                If Not att Is Nothing Then
                    dtnode.Columns(Coluna).ReadOnly = att.Value
                End If
                dtnode.Columns(Coluna).Caption = Node.Attributes("caption").InnerText
                att = Node.Attributes.GetNamedItem("expressao")
                If Not att Is Nothing Then
                    dtnode.Columns(Coluna).Expression = att.InnerText
                End If
            Catch ex As Exception

                MessageBox.Show(ex.Message, "Iniciar Tabelas")
                dtnode = Nothing
                Exit For
            End Try

        Next
        Return dtnode
    End Function
End Class
End Namespace
