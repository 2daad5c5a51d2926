Partial Class Pagar
    Inherits System.Windows.Forms.Form

    'NOTA: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As DataGridViewCellStyle = New DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Pagar))
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.brVisoes = New System.Windows.Forms.Label()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.lbCancelado = New System.Windows.Forms.Label()
        Me.cmdGravar = New AGE.AGEForms.AGEButton()
        Me.Gravar = New AGE.AGEForms.AGEButton()
        Me.cmdAbater = New AGE.AGEForms.AGEButton()
        Me.cmdGerar = New AGE.AGEForms.AGEButton()
        Me.cmdTrocaPlano = New AGE.AGEForms.AGEButton()
        Me.cmdabatimento = New AGE.AGEForms.AGEButton()
        Me.cmdBaixarS = New AGE.AGEForms.AGEButton()
        Me.cmdPago = New AGE.AGEForms.AGEButton()
        Me.cmdPagadoria = New AGE.AGEForms.AGEButton()
        Me.cmdComercial = New AGE.AGEForms.AGEButton()
        Me.lbTitulosRef = New System.Windows.Forms.Label()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle3
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(189, 343)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(151, 244)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(135, Byte), Integer))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(135, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle8
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(86, 302)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(982, 284)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(961, 2)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(433, 177)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Location = New System.Drawing.Point(2, 2)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(409, 30)
        Me.lbCaption.TabIndex = 0
        '
        'brVisoes
        '
        Me.brVisoes.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.brVisoes.Cursor = System.Windows.Forms.Cursors.Arrow
        Me.brVisoes.ForeColor = System.Drawing.Color.Black
        Me.brVisoes.Location = New System.Drawing.Point(606, 263)
        Me.brVisoes.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.brVisoes.Name = "brVisoes"
        Me.brVisoes.Size = New System.Drawing.Size(2, 24)
        Me.brVisoes.TabIndex = 0
        Me.brVisoes.Tag = "cmdcomercial"
        Me.brVisoes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.CausesValidation = False
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(1048, 2)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(20, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'lbCancelado
        '
        Me.lbCancelado.BackColor = System.Drawing.Color.White
        Me.lbCancelado.CausesValidation = False
        Me.lbCancelado.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbCancelado.Image = CType(resources.GetObject("lbCancelado.Image"), System.Drawing.Image)
        Me.lbCancelado.Location = New System.Drawing.Point(597, 192)
        Me.lbCancelado.Name = "lbCancelado"
        Me.lbCancelado.Size = New System.Drawing.Size(20, 18)
        Me.lbCancelado.TabIndex = 0
        Me.lbCancelado.Visible = False
        '
        'cmdGravar
        '
        Me.cmdGravar.BackColor = System.Drawing.Color.Transparent
        Me.cmdGravar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdGravar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatAppearance.BorderSize = 0
        Me.cmdGravar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGravar.Image = My.Resources.Resources.EGravar
        Me.cmdGravar.Location = New System.Drawing.Point(18, 627)
        Me.cmdGravar.Name = "cmdGravar"
        Me.cmdGravar.Size = New System.Drawing.Size(38, 47)
        Me.cmdGravar.TabIndex = 1
        Me.cmdGravar.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdGravar.UseVisualStyleBackColor = False
        Me.cmdGravar.Visible = False
        '
        'Gravar
        '
        Me.Gravar.BackColor = System.Drawing.Color.Transparent
        Me.Gravar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.Gravar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.Gravar.FlatAppearance.BorderSize = 0
        Me.Gravar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.Gravar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.Gravar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.Gravar.Location = New System.Drawing.Point(23, 496)
        Me.Gravar.Name = "Gravar"
        Me.Gravar.Size = New System.Drawing.Size(27, 23)
        Me.Gravar.TabIndex = 0
        Me.Gravar.UseVisualStyleBackColor = False
        Me.Gravar.Visible = False
        '
        'cmdAbater
        '
        Me.cmdAbater.BackColor = System.Drawing.Color.Transparent
        Me.cmdAbater.BackgroundImage = CType(resources.GetObject("cmdAbater.BackgroundImage"), System.Drawing.Image)
        Me.cmdAbater.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdAbater.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAbater.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAbater.FlatAppearance.BorderSize = 0
        Me.cmdAbater.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdAbater.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdAbater.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAbater.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!)
        Me.cmdAbater.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdAbater.Location = New System.Drawing.Point(935, 191)
        Me.cmdAbater.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdAbater.Name = "cmdAbater"
        Me.cmdAbater.Size = New System.Drawing.Size(114, 25)
        Me.cmdAbater.TabIndex = 0
        Me.cmdAbater.Text = "Abater Parcela"
        Me.cmdAbater.UseVisualStyleBackColor = False
        '
        'cmdGerar
        '
        Me.cmdGerar.BackColor = System.Drawing.Color.Transparent
        Me.cmdGerar.BackgroundImage = CType(resources.GetObject("cmdGerar.BackgroundImage"), System.Drawing.Image)
        Me.cmdGerar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdGerar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdGerar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGerar.FlatAppearance.BorderSize = 0
        Me.cmdGerar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdGerar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdGerar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGerar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!)
        Me.cmdGerar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdGerar.Location = New System.Drawing.Point(189, 197)
        Me.cmdGerar.Margin = New System.Windows.Forms.Padding(2)
        Me.cmdGerar.Name = "cmdGerar"
        Me.cmdGerar.Size = New System.Drawing.Size(114, 25)
        Me.cmdGerar.TabIndex = 0
        Me.cmdGerar.Text = "Gerar Parcela(s)"
        Me.cmdGerar.UseVisualStyleBackColor = False
        '
        'cmdTrocaPlano
        '
        Me.cmdTrocaPlano.BackColor = System.Drawing.Color.Transparent
        Me.cmdTrocaPlano.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdTrocaPlano.Enabled = False
        Me.cmdTrocaPlano.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdTrocaPlano.FlatAppearance.BorderSize = 0
        Me.cmdTrocaPlano.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdTrocaPlano.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdTrocaPlano.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdTrocaPlano.Image = CType(resources.GetObject("cmdTrocaPlano.Image"), System.Drawing.Image)
        Me.cmdTrocaPlano.Location = New System.Drawing.Point(18, 548)
        Me.cmdTrocaPlano.Name = "cmdTrocaPlano"
        Me.cmdTrocaPlano.Size = New System.Drawing.Size(38, 47)
        Me.cmdTrocaPlano.TabIndex = 0
        Me.cmdTrocaPlano.UseVisualStyleBackColor = False
        '
        'cmdabatimento
        '
        Me.cmdabatimento.BackColor = System.Drawing.Color.Transparent
        Me.cmdabatimento.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdabatimento.Enabled = False
        Me.cmdabatimento.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdabatimento.FlatAppearance.BorderSize = 0
        Me.cmdabatimento.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdabatimento.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdabatimento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdabatimento.Image = CType(resources.GetObject("cmdabatimento.Image"), System.Drawing.Image)
        Me.cmdabatimento.Location = New System.Drawing.Point(18, 438)
        Me.cmdabatimento.Name = "cmdabatimento"
        Me.cmdabatimento.Size = New System.Drawing.Size(38, 47)
        Me.cmdabatimento.TabIndex = 0
        Me.cmdabatimento.UseVisualStyleBackColor = False
        '
        'cmdBaixarS
        '
        Me.cmdBaixarS.BackColor = System.Drawing.Color.Transparent
        Me.cmdBaixarS.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdBaixarS.Enabled = False
        Me.cmdBaixarS.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdBaixarS.FlatAppearance.BorderSize = 0
        Me.cmdBaixarS.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdBaixarS.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdBaixarS.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdBaixarS.Image = CType(resources.GetObject("cmdBaixarS.Image"), System.Drawing.Image)
        Me.cmdBaixarS.Location = New System.Drawing.Point(22, 388)
        Me.cmdBaixarS.Name = "cmdBaixarS"
        Me.cmdBaixarS.Size = New System.Drawing.Size(38, 47)
        Me.cmdBaixarS.TabIndex = 0
        Me.cmdBaixarS.UseVisualStyleBackColor = False
        '
        'cmdPago
        '
        Me.cmdPago.BackColor = System.Drawing.Color.Transparent
        Me.cmdPago.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdPago.Enabled = False
        Me.cmdPago.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdPago.FlatAppearance.BorderSize = 0
        Me.cmdPago.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdPago.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdPago.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPago.Image = CType(resources.GetObject("cmdPago.Image"), System.Drawing.Image)
        Me.cmdPago.Location = New System.Drawing.Point(18, 343)
        Me.cmdPago.Name = "cmdPago"
        Me.cmdPago.Size = New System.Drawing.Size(38, 47)
        Me.cmdPago.TabIndex = 0
        Me.cmdPago.UseVisualStyleBackColor = False
        '
        'cmdPagadoria
        '
        Me.cmdPagadoria.BackColor = System.Drawing.Color.Transparent
        Me.cmdPagadoria.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdPagadoria.Enabled = False
        Me.cmdPagadoria.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdPagadoria.FlatAppearance.BorderSize = 0
        Me.cmdPagadoria.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdPagadoria.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdPagadoria.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPagadoria.Image = CType(resources.GetObject("cmdPagadoria.Image"), System.Drawing.Image)
        Me.cmdPagadoria.Location = New System.Drawing.Point(22, 290)
        Me.cmdPagadoria.Name = "cmdPagadoria"
        Me.cmdPagadoria.Size = New System.Drawing.Size(38, 47)
        Me.cmdPagadoria.TabIndex = 0
        Me.cmdPagadoria.UseVisualStyleBackColor = False
        '
        'cmdComercial
        '
        Me.cmdComercial.BackColor = System.Drawing.Color.Transparent
        Me.cmdComercial.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdComercial.Enabled = False
        Me.cmdComercial.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdComercial.FlatAppearance.BorderSize = 0
        Me.cmdComercial.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdComercial.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdComercial.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdComercial.Image = CType(resources.GetObject("cmdComercial.Image"), System.Drawing.Image)
        Me.cmdComercial.Location = New System.Drawing.Point(18, 234)
        Me.cmdComercial.Name = "cmdComercial"
        Me.cmdComercial.Size = New System.Drawing.Size(38, 47)
        Me.cmdComercial.TabIndex = 0
        Me.cmdComercial.UseVisualStyleBackColor = False
        '
        'lbTitulosRef
        '
        Me.lbTitulosRef.BackColor = System.Drawing.Color.White
        Me.lbTitulosRef.CausesValidation = False
        Me.lbTitulosRef.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbTitulosRef.Image = CType(resources.GetObject("lbTitulosRef.Image"), System.Drawing.Image)
        Me.lbTitulosRef.Location = New System.Drawing.Point(623, 191)
        Me.lbTitulosRef.Name = "lbTitulosRef"
        Me.lbTitulosRef.Size = New System.Drawing.Size(20, 18)
        Me.lbTitulosRef.TabIndex = 0
        Me.lbTitulosRef.Visible = False
        '
        'Pagar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Tile
        Me.ClientSize = New System.Drawing.Size(1215, 686)
        Me.Controls.Add(Me.lbTitulosRef)
        Me.Controls.Add(Me.cmdGravar)
        Me.Controls.Add(Me.lbCancelado)
        Me.Controls.Add(Me.Gravar)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.cmdAbater)
        Me.Controls.Add(Me.cmdGerar)
        Me.Controls.Add(Me.cmdTrocaPlano)
        Me.Controls.Add(Me.cmdabatimento)
        Me.Controls.Add(Me.cmdBaixarS)
        Me.Controls.Add(Me.cmdPago)
        Me.Controls.Add(Me.cmdPagadoria)
        Me.Controls.Add(Me.cmdComercial)
        Me.Controls.Add(Me.brVisoes)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "Pagar"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = "."
        Me.Text = "Contas a Pagar"
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
End Class
