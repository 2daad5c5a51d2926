<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Municipios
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

    'OBSERVAÇÃO: o procedimento abaixo é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        SuspendLayout()
        ' 
        ' Municipios
        ' 
        AutoScaleMode = AutoScaleMode.None
        BackColor = System.Drawing.Color.White
        BackgroundImageLayout = ImageLayout.None
        ClientSize = New System.Drawing.Size(214, 151)
        ControlBox = False
        DoubleBuffered = True
        Font = New System.Drawing.Font("Microsoft Sans Serif", 10F)
        ForeColor = System.Drawing.Color.Black
        FormBorderStyle = FormBorderStyle.None
        Margin = New Padding(4)
        Name = "Municipios"
        Text = "Município"
        ResumeLayout(False)

    End Sub

End Class
