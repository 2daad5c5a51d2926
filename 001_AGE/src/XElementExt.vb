''' <summary>
''' Reads an attribute of a layout element as text; an attribute the element lacks reads as "".
''' </summary>
Public Module XElementExt
    <Runtime.CompilerServices.Extension>
    Public Function AttributeValue(xe As XElement, name As String) As String
        Return If(xe.Attribute(name)?.Value, "")
    End Function
End Module
