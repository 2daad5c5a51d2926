<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InspecaoEnt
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(InspecaoEnt))
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.fgEspec = New System.Windows.Forms.DataGridView()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.cmdRegistrar = New AGE.AGEForms.AGEButton()
        CType(Me.fgEspec, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(4, 42)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(16, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'fgEspec
        '
        Me.fgEspec.AllowUserToAddRows = False
        Me.fgEspec.AllowUserToDeleteRows = False
        Me.fgEspec.AllowUserToResizeColumns = False
        Me.fgEspec.AllowUserToResizeRows = False
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.White
        Me.fgEspec.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle8
        Me.fgEspec.BackgroundColor = System.Drawing.Color.White
        Me.fgEspec.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fgEspec.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgEspec.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.fgEspec.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgEspec.DefaultCellStyle = DataGridViewCellStyle2
        Me.fgEspec.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.fgEspec.GridColor = System.Drawing.SystemColors.Control
        Me.fgEspec.Location = New System.Drawing.Point(165, 88)
        Me.fgEspec.MultiSelect = False
        Me.fgEspec.Name = "fgEspec"
        Me.fgEspec.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgEspec.RowHeadersDefaultCellStyle = DataGridViewCellStyle3
        Me.fgEspec.RowHeadersVisible = False
        Me.fgEspec.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.Black
        Me.fgEspec.RowsDefaultCellStyle = DataGridViewCellStyle4
        Me.fgEspec.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgEspec.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgEspec.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.fgEspec.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgEspec.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgEspec.Size = New System.Drawing.Size(134, 294)
        Me.fgEspec.TabIndex = 0
        Me.fgEspec.Tag = "2"
        Me.fgEspec.Visible = False
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle5
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle6
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(642, 88)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle9
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(151, 267)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.VirtualMode = True
        Me.fgBrowse.Visible = False
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(340, 31)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(1187, -4)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(1, -3)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(335, 30)
        Me.lbCaption.TabIndex = 0
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle10
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle13.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle13.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle13.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle13.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle13.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle13.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle13.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle13
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(321, 88)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle14.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle14.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle14.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle14.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle14
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(94, 294)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        '
        'cmdRegistrar
        '
        Me.cmdRegistrar.BackColor = System.Drawing.Color.Transparent
        Me.cmdRegistrar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRegistrar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRegistrar.FlatAppearance.BorderSize = 0
        Me.cmdRegistrar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdRegistrar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdRegistrar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRegistrar.Image = CType(resources.GetObject("cmdRegistrar.Image"), System.Drawing.Image)
        Me.cmdRegistrar.Location = New System.Drawing.Point(642, 373)
        Me.cmdRegistrar.Name = "cmdRegistrar"
        Me.cmdRegistrar.Size = New System.Drawing.Size(133, 23)
        Me.cmdRegistrar.TabIndex = 1
        Me.cmdRegistrar.UseVisualStyleBackColor = False
        '
        'InspecaoEnt
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(1215, 450)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdRegistrar)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.fgEspec)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "InspecaoEnt"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Inspeção de Entrada"
        CType(Me.fgEspec, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents VisualFind As Label
    Friend WithEvents fgEspec As DataGridView
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents LineFocus As Label
    Friend WithEvents lbClose As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents cmdRegistrar As AGEForms.AGEButton
End Class
