<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Grupo
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Exigido pelo Windows Form Designer
    Private components As System.ComponentModel.IContainer

    ' OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    ' Pode ser modificado usando o Windows Form Designer.  
    ' Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' Grupo
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = Color.White
        BackgroundImageLayout = ImageLayout.None
        ClientSize = New Size(500, 318)
        DoubleBuffered = True
        Font = New Font("Microsoft Sans Serif", 10F)
        ForeColor = Color.Black
        FormBorderStyle = FormBorderStyle.None
        KeyPreview = True
        Name = "Grupo"
        Text = "Grupo de Colaboradores"
        ResumeLayout(False)
    End Sub

End Class
