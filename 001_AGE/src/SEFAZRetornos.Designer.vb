<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SEFAZRetornos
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.cmdIns = New AGE.AGEForms.AGEButton()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.FGrade.ColumnHeadersVisible = False
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle2
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(15, 59)
        Me.FGrade.Margin = New System.Windows.Forms.Padding(4)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.ReadOnly = True
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidth = 4
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(695, 295)
        Me.FGrade.TabIndex = 8
        Me.FGrade.Tag = "2"
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(204, 46)
        Me.LineFocus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(168, 1)
        Me.LineFocus.TabIndex = 162
        Me.LineFocus.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(682, 3)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(28, 30)
        Me.lbClose.TabIndex = 169
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Location = New System.Drawing.Point(2, 3)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(635, 30)
        Me.lbCaption.TabIndex = 0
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
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle6
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(15, 37)
        Me.fgBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.ReadOnly = True
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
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
        Me.fgBrowse.Size = New System.Drawing.Size(149, 302)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 161
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'cmdIns
        '
        Me.cmdIns.BackColor = System.Drawing.Color.White
        Me.cmdIns.BackgroundImage = My.Resources.Resources.InsGreen
        Me.cmdIns.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdIns.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdIns.FlatAppearance.BorderSize = 0
        Me.cmdIns.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.cmdIns.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.cmdIns.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdIns.Location = New System.Drawing.Point(674, 28)
        Me.cmdIns.Name = "cmdIns"
        Me.cmdIns.Size = New System.Drawing.Size(21, 19)
        Me.cmdIns.TabIndex = 0
        Me.cmdIns.UseVisualStyleBackColor = False
        '
        'SEFAZRetornos
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(726, 373)
        Me.Controls.Add(Me.cmdIns)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "SEFAZRetornos"
        Me.Text = "Código de Retorno SEFAZ"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FGrade As System.Windows.Forms.DataGridView
    Friend WithEvents LineFocus As System.Windows.Forms.Label
    Friend WithEvents lbClose As System.Windows.Forms.Label
    Friend WithEvents lbCaption As System.Windows.Forms.Label
    Friend WithEvents fgBrowse As System.Windows.Forms.DataGridView
    Friend WithEvents cmdIns As AGEForms.AGEButton
End Class
