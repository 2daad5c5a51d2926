<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ProdutoEstru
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
        Dim DataGridViewCellStyle70 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle71 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle72 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle73 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle74 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle75 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle76 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle77 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle78 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle79 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle80 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ProdutoEstru))
        Me.lbClose = New System.Windows.Forms.Label()
        Me.fgRecursos = New System.Windows.Forms.DataGridView()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.fgProdutos = New System.Windows.Forms.DataGridView()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.cmdDuplicar = New AGE.AGEForms.AGEButton()
        Me.cmdVersao = New AGE.AGEForms.AGEButton()
        Me.upProd = New System.Windows.Forms.Label()
        Me.dwProd = New System.Windows.Forms.Label()
        Me.upRec = New System.Windows.Forms.Label()
        Me.dwRec = New System.Windows.Forms.Label()
        CType(Me.fgRecursos, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgProdutos, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(441, 1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'fgRecursos
        '
        Me.fgRecursos.AllowUserToAddRows = False
        Me.fgRecursos.AllowUserToDeleteRows = False
        Me.fgRecursos.AllowUserToResizeColumns = False
        Me.fgRecursos.AllowUserToResizeRows = False
        DataGridViewCellStyle70.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle70.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle70.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle70.SelectionForeColor = System.Drawing.Color.White
        Me.fgRecursos.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle70
        Me.fgRecursos.BackgroundColor = System.Drawing.Color.White
        Me.fgRecursos.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fgRecursos.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        Me.fgRecursos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle71.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle71.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle71.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle71.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle71.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle71.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle71.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgRecursos.DefaultCellStyle = DataGridViewCellStyle71
        Me.fgRecursos.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.fgRecursos.GridColor = System.Drawing.SystemColors.Control
        Me.fgRecursos.Location = New System.Drawing.Point(407, 138)
        Me.fgRecursos.MultiSelect = False
        Me.fgRecursos.Name = "fgRecursos"
        Me.fgRecursos.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.fgRecursos.RowHeadersVisible = False
        Me.fgRecursos.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle72.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle72.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle72.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle72.SelectionForeColor = System.Drawing.Color.Black
        Me.fgRecursos.RowsDefaultCellStyle = DataGridViewCellStyle72
        Me.fgRecursos.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgRecursos.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgRecursos.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.fgRecursos.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgRecursos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgRecursos.Size = New System.Drawing.Size(274, 284)
        Me.fgRecursos.TabIndex = 299
        Me.fgRecursos.Tag = "2"
        Me.fgRecursos.Visible = False
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToDeleteRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle73.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle73.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle73.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle73.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle73
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        DataGridViewCellStyle74.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle74.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle74.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle74.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle74.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle74.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle74.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle74
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle75.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle75.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle75.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle75.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle75.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle75.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle75.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle75
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(687, 138)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.ReadOnly = True
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle76.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle76.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle76.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle76.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle76.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle76.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle76.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle76
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle77.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle77.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle77.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle77.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle77
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(151, 244)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.TabStop = False
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(341, 36)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(3, 2)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(335, 30)
        Me.lbCaption.TabIndex = 0
        '
        'fgProdutos
        '
        Me.fgProdutos.AllowUserToAddRows = False
        Me.fgProdutos.AllowUserToDeleteRows = False
        Me.fgProdutos.AllowUserToResizeColumns = False
        Me.fgProdutos.AllowUserToResizeRows = False
        DataGridViewCellStyle78.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle78.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle78.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle78.SelectionForeColor = System.Drawing.Color.White
        Me.fgProdutos.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle78
        Me.fgProdutos.BackgroundColor = System.Drawing.Color.White
        Me.fgProdutos.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fgProdutos.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        Me.fgProdutos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle79.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle79.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle79.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle79.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle79.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle79.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle79.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgProdutos.DefaultCellStyle = DataGridViewCellStyle79
        Me.fgProdutos.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.fgProdutos.GridColor = System.Drawing.SystemColors.Control
        Me.fgProdutos.Location = New System.Drawing.Point(127, 138)
        Me.fgProdutos.MultiSelect = False
        Me.fgProdutos.Name = "fgProdutos"
        Me.fgProdutos.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.fgProdutos.RowHeadersVisible = False
        Me.fgProdutos.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle80.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle80.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle80.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle80.SelectionForeColor = System.Drawing.Color.Black
        Me.fgProdutos.RowsDefaultCellStyle = DataGridViewCellStyle80
        Me.fgProdutos.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgProdutos.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgProdutos.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.fgProdutos.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgProdutos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgProdutos.Size = New System.Drawing.Size(274, 284)
        Me.fgProdutos.TabIndex = 388
        Me.fgProdutos.Tag = "2"
        Me.fgProdutos.Visible = False
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(447, 19)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(20, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'cmdDuplicar
        '
        Me.cmdDuplicar.BackColor = System.Drawing.Color.Transparent
        Me.cmdDuplicar.BackgroundImage = CType(resources.GetObject("cmdDuplicar.BackgroundImage"), System.Drawing.Image)
        Me.cmdDuplicar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdDuplicar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdDuplicar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdDuplicar.FlatAppearance.BorderSize = 0
        Me.cmdDuplicar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdDuplicar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdDuplicar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdDuplicar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!)
        Me.cmdDuplicar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdDuplicar.Location = New System.Drawing.Point(300, 463)
        Me.cmdDuplicar.Name = "cmdDuplicar"
        Me.cmdDuplicar.Size = New System.Drawing.Size(152, 31)
        Me.cmdDuplicar.TabIndex = 0
        Me.cmdDuplicar.UseVisualStyleBackColor = False
        '
        'cmdVersao
        '
        Me.cmdVersao.BackColor = System.Drawing.Color.Transparent
        Me.cmdVersao.BackgroundImage = CType(resources.GetObject("cmdVersao.BackgroundImage"), System.Drawing.Image)
        Me.cmdVersao.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdVersao.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdVersao.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdVersao.FlatAppearance.BorderSize = 0
        Me.cmdVersao.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdVersao.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdVersao.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdVersao.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!)
        Me.cmdVersao.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdVersao.Location = New System.Drawing.Point(29, 448)
        Me.cmdVersao.Name = "cmdVersao"
        Me.cmdVersao.Size = New System.Drawing.Size(152, 31)
        Me.cmdVersao.TabIndex = 0
        Me.cmdVersao.UseVisualStyleBackColor = False
        '
        'upProd
        '
        Me.upProd.BackColor = System.Drawing.Color.White
        Me.upProd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.upProd.Image = CType(resources.GetObject("upProd.Image"), System.Drawing.Image)
        Me.upProd.Location = New System.Drawing.Point(256, 80)
        Me.upProd.Name = "upProd"
        Me.upProd.Size = New System.Drawing.Size(20, 18)
        Me.upProd.TabIndex = 0
        Me.upProd.Visible = False
        '
        'dwProd
        '
        Me.dwProd.BackColor = System.Drawing.Color.White
        Me.dwProd.Cursor = System.Windows.Forms.Cursors.Hand
        Me.dwProd.Image = CType(resources.GetObject("dwProd.Image"), System.Drawing.Image)
        Me.dwProd.Location = New System.Drawing.Point(273, 80)
        Me.dwProd.Name = "dwProd"
        Me.dwProd.Size = New System.Drawing.Size(20, 18)
        Me.dwProd.TabIndex = 0
        Me.dwProd.Visible = False
        '
        'upRec
        '
        Me.upRec.BackColor = System.Drawing.Color.White
        Me.upRec.Cursor = System.Windows.Forms.Cursors.Hand
        Me.upRec.Image = CType(resources.GetObject("upRec.Image"), System.Drawing.Image)
        Me.upRec.Location = New System.Drawing.Point(297, 80)
        Me.upRec.Name = "upRec"
        Me.upRec.Size = New System.Drawing.Size(20, 18)
        Me.upRec.TabIndex = 0
        Me.upRec.Visible = False
        '
        'dwRec
        '
        Me.dwRec.BackColor = System.Drawing.Color.White
        Me.dwRec.Cursor = System.Windows.Forms.Cursors.Hand
        Me.dwRec.Image = CType(resources.GetObject("dwRec.Image"), System.Drawing.Image)
        Me.dwRec.Location = New System.Drawing.Point(323, 80)
        Me.dwRec.Name = "dwRec"
        Me.dwRec.Size = New System.Drawing.Size(20, 18)
        Me.dwRec.TabIndex = 0
        Me.dwRec.Visible = False
        '
        'ProdutoEstru
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Tile
        Me.ClientSize = New System.Drawing.Size(857, 541)
        Me.ControlBox = False
        Me.Controls.Add(Me.dwRec)
        Me.Controls.Add(Me.upRec)
        Me.Controls.Add(Me.dwProd)
        Me.Controls.Add(Me.upProd)
        Me.Controls.Add(Me.cmdDuplicar)
        Me.Controls.Add(Me.cmdVersao)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.fgProdutos)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.fgRecursos)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "ProdutoEstru"
        Me.Text = "Estrutura de Produto"
        CType(Me.fgRecursos, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgProdutos, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbClose As Label
    Friend WithEvents fgRecursos As DataGridView
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents LineFocus As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents fgProdutos As DataGridView
    Friend WithEvents VisualFind As Label
    Friend WithEvents cmdVersao As AGEForms.AGEButton
    Friend WithEvents cmdDuplicar As AGEForms.AGEButton
    Friend WithEvents upProd As Label
    Friend WithEvents dwProd As Label
    Friend WithEvents upRec As Label
    Friend WithEvents dwRec As Label
End Class
