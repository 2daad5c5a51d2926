<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Usuarios
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()> _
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

    'OBSERVAÇÃO: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Usuarios))
        Me.Senha = New System.Windows.Forms.TextBox()
        Me.Senhax = New System.Windows.Forms.TextBox()
        Me.PWD = New System.Windows.Forms.TextBox()
        Me.PWDx = New System.Windows.Forms.TextBox()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.Senhaz = New System.Windows.Forms.TextBox()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.VisualFind = New System.Windows.Forms.Label()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Senha
        '
        Me.Senha.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Senha.BackColor = System.Drawing.SystemColors.Window
        Me.Senha.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Senha.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Senha.Location = New System.Drawing.Point(68, 104)
        Me.Senha.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Senha.MaxLength = 10
        Me.Senha.Name = "Senha"
        Me.Senha.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.Senha.Size = New System.Drawing.Size(126, 16)
        Me.Senha.TabIndex = 0
        '
        'Senhax
        '
        Me.Senhax.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Senhax.BackColor = System.Drawing.SystemColors.Window
        Me.Senhax.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Senhax.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Senhax.Location = New System.Drawing.Point(278, 104)
        Me.Senhax.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Senhax.MaxLength = 10
        Me.Senhax.Name = "Senhax"
        Me.Senhax.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.Senhax.Size = New System.Drawing.Size(126, 16)
        Me.Senhax.TabIndex = 0
        '
        'PWD
        '
        Me.PWD.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.PWD.BackColor = System.Drawing.SystemColors.Window
        Me.PWD.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.PWD.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.PWD.Location = New System.Drawing.Point(68, 261)
        Me.PWD.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.PWD.MaxLength = 40
        Me.PWD.Name = "PWD"
        Me.PWD.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PWD.Size = New System.Drawing.Size(126, 16)
        Me.PWD.TabIndex = 0
        '
        'PWDx
        '
        Me.PWDx.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.PWDx.BackColor = System.Drawing.SystemColors.Window
        Me.PWDx.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.PWDx.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.PWDx.Location = New System.Drawing.Point(278, 261)
        Me.PWDx.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.PWDx.MaxLength = 40
        Me.PWDx.Name = "PWDx"
        Me.PWDx.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.PWDx.Size = New System.Drawing.Size(126, 16)
        Me.PWDx.TabIndex = 0
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(147, 145)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle6
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(193, 50)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.ReadOnly = True
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(112, 125)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.TabStop = False
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(391, 2)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(21, 24)
        Me.lbClose.TabIndex = 0
        '
        'Senhaz
        '
        Me.Senhaz.AutoCompleteCustomSource.AddRange(New String() {"string", "''", "0", ""})
        Me.Senhaz.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Senhaz.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Senhaz.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Senhaz.Location = New System.Drawing.Point(16, 130)
        Me.Senhaz.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Senhaz.MaxLength = 10
        Me.Senhaz.Name = "Senhaz"
        Me.Senhaz.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.Senhaz.Size = New System.Drawing.Size(126, 16)
        Me.Senhaz.TabIndex = 0
        Me.Senhaz.Visible = False
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(4, 1)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(335, 24)
        Me.lbCaption.TabIndex = 0
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(379, 69)
        Me.VisualFind.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(12, 15)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'Usuarios
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(420, 290)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.Senhaz)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.PWDx)
        Me.Controls.Add(Me.PWD)
        Me.Controls.Add(Me.Senhax)
        Me.Controls.Add(Me.Senha)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "Usuarios"
        Me.Text = "Usuarios"
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents Senha As TextBox
    Friend WithEvents Senhax As TextBox
    Friend WithEvents PWD As TextBox
    Friend WithEvents PWDx As TextBox
    Friend WithEvents LineFocus As Label
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents lbClose As Label
    Friend WithEvents Senhaz As TextBox
    Friend WithEvents lbCaption As Label
    Friend WithEvents VisualFind As Label
End Class
