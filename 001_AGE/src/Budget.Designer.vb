<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Budget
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Budget))
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.cmdExportar = New AGEForms.AGEButton()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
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
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle3
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.FGrade.EnableHeadersVisualStyles = False
        Me.FGrade.GridColor = System.Drawing.Color.FromArgb(CType(CType(126, Byte), Integer), CType(CType(168, Byte), Integer), CType(CType(215, Byte), Integer))
        Me.FGrade.Location = New System.Drawing.Point(12, 71)
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(466, 284)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        '
        'cmdExportar
        '
        Me.cmdExportar.BackColor = System.Drawing.Color.Transparent
        Me.cmdExportar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdExportar.Enabled = False
        Me.cmdExportar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdExportar.FlatAppearance.BorderSize = 0
        Me.cmdExportar.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.cmdExportar.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.cmdExportar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExportar.Image = CType(resources.GetObject("cmdExportar.Image"), System.Drawing.Image)
        Me.cmdExportar.Location = New System.Drawing.Point(711, 4)
        Me.cmdExportar.Name = "cmdExportar"
        Me.cmdExportar.Size = New System.Drawing.Size(22, 23)
        Me.cmdExportar.TabIndex = 0
        Me.cmdExportar.UseVisualStyleBackColor = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.CausesValidation = False
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(774, 4)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 24)
        Me.lbClose.TabIndex = 0
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.75!)
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(1, 3)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Padding = New System.Windows.Forms.Padding(60, 0, 0, 0)
        Me.lbCaption.Size = New System.Drawing.Size(301, 24)
        Me.lbCaption.TabIndex = 0
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.DodgerBlue
        Me.LineFocus.Location = New System.Drawing.Point(500, 94)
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
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.fgBrowse.BackgroundColor = System.Drawing.SystemColors.Window
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle8
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(175, 111)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(151, 245)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'Budget
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(800, 450)
        Me.ControlBox = False
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.cmdExportar)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.Controls.Add(Me.FGrade)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Budget"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Orçamento Anual"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FGrade As System.Windows.Forms.DataGridView
    Friend WithEvents cmdExportar As AGEForms.AGEButton
    Friend WithEvents lbClose As System.Windows.Forms.Label
    Friend WithEvents lbCaption As System.Windows.Forms.Label
    Friend WithEvents LineFocus As System.Windows.Forms.Label
    Friend WithEvents fgBrowse As System.Windows.Forms.DataGridView
End Class
