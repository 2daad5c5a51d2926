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

    ''' <summary>
    ''' True when a file can be written in the folder, made here when missing (the boletos' CNABREM
    ''' is made by Bancos.InitPastaBoleto only after this test). The test file is written in the
    ''' folder itself: the current directory, against which a relative folder (the seeded Boletos\)
    ''' is read, stays where it was.
    ''' </summary>
    Public Shared Function FolderAcess(ByVal Folder As String) As Boolean
        Dim bReturn As Boolean = True
        Try
            FileIO.FileSystem.CreateDirectory(Folder)
            FileIO.FileSystem.WriteAllText(Path.Combine(Folder, "Acesso.txt"), "Teste Acesso Pasta.", False)
            FileIO.FileSystem.DeleteFile(Path.Combine(Folder, "Acesso.txt"))
        Catch ex As Exception
            MessageBox.Show(ex.Message.ToString, "Acesso a Pastas", MessageBoxButtons.OK, MessageBoxIcon.None)
            bReturn = False
        End Try

        Return bReturn

    End Function
End Class
End Namespace
