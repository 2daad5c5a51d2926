Imports System.IO

Namespace AGEFileIO
Public Class ControlFile

    Public Function LabelImage(ctrl As Label, sImage As String) As Boolean
        Dim bReturn As Boolean = False
        If ctrl.Image Is Nothing Then
            Dim sPathDEF As String = Path.Combine(Application.StartupPath, "Recursos", sImage)
            If File.Exists(sPathDEF) Then
                ctrl.Image = Bitmap.FromFile(sPathDEF)
                bReturn = True
            End If
        Else
            bReturn = True
        End If
        Return bReturn
    End Function

    Public Shared Function FolderAcess(ByVal Folder As String) As Boolean
        Dim bReturn As Boolean = True
        Try
            FileIO.FileSystem.CurrentDirectory = Folder
            FileIO.FileSystem.WriteAllText("Acesso.txt", "Teste Acesso Pasta.", False)
            FileIO.FileSystem.DeleteFile("Acesso.txt")
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString, "Acesso a Pastas", MessageBoxButtons.OK, MessageBoxIcon.None)
            bReturn = False
        End Try

        Return bReturn

    End Function
End Class
End Namespace
