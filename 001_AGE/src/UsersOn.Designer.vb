<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UsersOn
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
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UsersOn))
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.cmdLogoff = New AGE.AGEForms.AGEButton()
        Me.cmdRefresh = New AGE.AGEForms.AGEButton()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(126, 61)
        Me.LineFocus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(168, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle13.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle13.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle13
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle14.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle14.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle14.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle14.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle14.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle14.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle14.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle14
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(15, 102)
        Me.FGrade.Margin = New System.Windows.Forms.Padding(4)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.ReadOnly = True
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidth = 4
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle15.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle15.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        DataGridViewCellStyle15.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle15
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(444, 267)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(510, -2)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(28, 30)
        Me.lbClose.TabIndex = 0
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(10, -2)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(447, 30)
        Me.lbCaption.TabIndex = 0
        '
        'cmdLogoff
        '
        Me.cmdLogoff.BackColor = System.Drawing.Color.Transparent
        Me.cmdLogoff.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdLogoff.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdLogoff.FlatAppearance.BorderSize = 0
        Me.cmdLogoff.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdLogoff.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdLogoff.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdLogoff.Image = CType(resources.GetObject("cmdLogoff.Image"), System.Drawing.Image)
        Me.cmdLogoff.Location = New System.Drawing.Point(487, 102)
        Me.cmdLogoff.Name = "cmdLogoff"
        Me.cmdLogoff.Size = New System.Drawing.Size(27, 23)
        Me.cmdLogoff.TabIndex = 0
        Me.cmdLogoff.UseVisualStyleBackColor = False
        '
        'cmdRefresh
        '
        Me.cmdRefresh.BackColor = System.Drawing.Color.Transparent
        Me.cmdRefresh.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRefresh.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRefresh.FlatAppearance.BorderSize = 0
        Me.cmdRefresh.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdRefresh.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdRefresh.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRefresh.Image = CType(resources.GetObject("cmdRefresh.Image"), System.Drawing.Image)
        Me.cmdRefresh.Location = New System.Drawing.Point(487, 61)
        Me.cmdRefresh.Name = "cmdRefresh"
        Me.cmdRefresh.Size = New System.Drawing.Size(27, 23)
        Me.cmdRefresh.TabIndex = 0
        Me.cmdRefresh.UseVisualStyleBackColor = False
        '
        'UsersOn
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(540, 436)
        Me.Controls.Add(Me.cmdRefresh)
        Me.Controls.Add(Me.cmdLogoff)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "UsersOn"
        Me.Text = "Usuários Conectados"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LineFocus As Label
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents lbClose As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents cmdLogoff As AGEForms.AGEButton
    Friend WithEvents cmdRefresh As AGEForms.AGEButton
End Class
