' Builds one key string per XML node, using its aliasins attribute or, when that is empty, its
' datafield attribute.
Imports System.Linq
Imports System.Xml

Namespace AGEForms
Public Class XMLForm
    Public Function NodesKeyStr(Nodes As XmlNodeList) As String()
        ' Upper bound Count-1 gives one slot per node, kept in list order.
        Dim result(Nodes.Count - 1) As String
        Dim index As Integer = 0
        Dim data_field As String = ""
        Dim alias_ins As String = ""
        For Each node As XmlNode In Nodes
            data_field = node.Attributes("datafield").InnerText
            alias_ins = node.Attributes("aliasins").InnerText
            ' An empty alias falls back to datafield, so datafield "Name" with aliasins "" yields
            ' "Name".
            If alias_ins = "" Then alias_ins = data_field
            result(index) = alias_ins
            index += 1
        Next
        Return result
    End Function

End Class
End Namespace
