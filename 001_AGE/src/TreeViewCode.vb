' Searches tree views: an extension flattens a node collection depth-first for the
' case-insensitive text search, while the root search matches top-level node names. Both return
' Nothing when nothing matches.
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Module TreeViewCode
    <Extension()>
    Public Function GetAllodes(node As TreeNodeCollection) As List(Of TreeNode)
        Dim allNodes As New List(Of TreeNode)()
        For Each child As TreeNode In node
            allNodes.Add(child)
            ' Each node is added before its descendants, so a root A with child B yields A, then
            ' B.
            allNodes.AddRange(GetAllodes(child.Nodes))
        Next
        Return allNodes
    End Function

    Public Function TVFindNodeRoot(ByVal TV As TreeView, ByVal ArgFind As String) As TreeNode


        Dim n As TreeNode = Nothing
        Dim v As Integer = 0


        For Each n In TV.Nodes
            If n.Parent Is Nothing Then
                If n.Name.ToLower = ArgFind.ToLower Then
                    v = 1
                    Exit For
                End If
            End If
        Next

        ' After the loop, n holds the last node visited, so the flag v decides the result.
        Return IIf(v = 1, n, Nothing)
    End Function
    Public Function TVFindNode(ByVal TV As TreeNodeCollection, ByVal ArgFind As String) As TreeNode


        ' The first match in depth-first order wins.
        For Each n In TV.GetAllodes
            If n.Text.ToLower = ArgFind.ToLower Then
                Return n
            End If
        Next

        Return Nothing
    End Function
End Module
