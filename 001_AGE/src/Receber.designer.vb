Partial Class Receber
    Inherits System.Windows.Forms.Form

    'O Designer do Windows Form requer o seguinte procedimento
    'Pode ser modificado usando o Designer do Windows Form.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Receber))
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.brVisoes = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.lbCancelado = New System.Windows.Forms.Label()
        Me.cmdAbater = New AGE.AGEForms.AGEButton()
        Me.cmdGerar = New AGE.AGEForms.AGEButton()
        Me.cmdTrocaPlano = New AGE.AGEForms.AGEButton()
        Me.cmdcleargrade = New AGE.AGEForms.AGEButton()
        Me.cmdabatimento = New AGE.AGEForms.AGEButton()
        Me.cmdBaixarS = New AGE.AGEForms.AGEButton()
        Me.cmdRecebimento = New AGE.AGEForms.AGEButton()
        Me.cmdCobranca = New AGE.AGEForms.AGEButton()
        Me.cmdComercial = New AGE.AGEForms.AGEButton()
        Me.cmdGravar = New AGE.AGEForms.AGEButton()
        Me.lbTitulosRef = New System.Windows.Forms.Label()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToDeleteRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(135, Byte), Integer))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(71, Byte), Integer), CType(CType(109, Byte), Integer), CType(CType(135, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle3
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(707, 116)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.ReadOnly = True
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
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
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(1187, 3)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.CausesValidation = False
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(907, 3)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(20, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(435, 178)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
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
        Me.FGrade.BackgroundColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(249, Byte), Integer))
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle8
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(51, 300)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.Color.Black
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
        Me.FGrade.Size = New System.Drawing.Size(982, 330)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        Me.FGrade.Visible = False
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
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Location = New System.Drawing.Point(11, 3)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(1158, 30)
        Me.lbCaption.TabIndex = 0
        '
        'lbCancelado
        '
        Me.lbCancelado.BackColor = System.Drawing.Color.White
        Me.lbCancelado.CausesValidation = False
        Me.lbCancelado.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbCancelado.Image = CType(resources.GetObject("lbCancelado.Image"), System.Drawing.Image)
        Me.lbCancelado.Location = New System.Drawing.Point(606, 178)
        Me.lbCancelado.Name = "lbCancelado"
        Me.lbCancelado.Size = New System.Drawing.Size(20, 18)
        Me.lbCancelado.TabIndex = 0
        Me.lbCancelado.Visible = False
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
        Me.cmdAbater.Location = New System.Drawing.Point(1008, 257)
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
        Me.cmdGerar.Location = New System.Drawing.Point(262, 263)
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
        Me.cmdTrocaPlano.Location = New System.Drawing.Point(6, 571)
        Me.cmdTrocaPlano.Name = "cmdTrocaPlano"
        Me.cmdTrocaPlano.Size = New System.Drawing.Size(38, 47)
        Me.cmdTrocaPlano.TabIndex = 0
        Me.cmdTrocaPlano.UseVisualStyleBackColor = False
        '
        'cmdcleargrade
        '
        Me.cmdcleargrade.BackColor = System.Drawing.Color.Transparent
        Me.cmdcleargrade.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdcleargrade.Enabled = False
        Me.cmdcleargrade.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdcleargrade.FlatAppearance.BorderSize = 0
        Me.cmdcleargrade.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdcleargrade.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdcleargrade.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdcleargrade.Image = CType(resources.GetObject("cmdcleargrade.Image"), System.Drawing.Image)
        Me.cmdcleargrade.Location = New System.Drawing.Point(7, 514)
        Me.cmdcleargrade.Name = "cmdcleargrade"
        Me.cmdcleargrade.Size = New System.Drawing.Size(38, 47)
        Me.cmdcleargrade.TabIndex = 0
        Me.cmdcleargrade.UseVisualStyleBackColor = False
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
        Me.cmdabatimento.Location = New System.Drawing.Point(6, 461)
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
        Me.cmdBaixarS.Location = New System.Drawing.Point(10, 411)
        Me.cmdBaixarS.Name = "cmdBaixarS"
        Me.cmdBaixarS.Size = New System.Drawing.Size(38, 47)
        Me.cmdBaixarS.TabIndex = 0
        Me.cmdBaixarS.UseVisualStyleBackColor = False
        '
        'cmdRecebimento
        '
        Me.cmdRecebimento.BackColor = System.Drawing.Color.Transparent
        Me.cmdRecebimento.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRecebimento.Enabled = False
        Me.cmdRecebimento.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRecebimento.FlatAppearance.BorderSize = 0
        Me.cmdRecebimento.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdRecebimento.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdRecebimento.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRecebimento.Image = CType(resources.GetObject("cmdRecebimento.Image"), System.Drawing.Image)
        Me.cmdRecebimento.Location = New System.Drawing.Point(6, 366)
        Me.cmdRecebimento.Name = "cmdRecebimento"
        Me.cmdRecebimento.Size = New System.Drawing.Size(38, 47)
        Me.cmdRecebimento.TabIndex = 0
        Me.cmdRecebimento.UseVisualStyleBackColor = False
        '
        'cmdCobranca
        '
        Me.cmdCobranca.BackColor = System.Drawing.Color.Transparent
        Me.cmdCobranca.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdCobranca.Enabled = False
        Me.cmdCobranca.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCobranca.FlatAppearance.BorderSize = 0
        Me.cmdCobranca.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdCobranca.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdCobranca.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCobranca.Image = CType(resources.GetObject("cmdCobranca.Image"), System.Drawing.Image)
        Me.cmdCobranca.Location = New System.Drawing.Point(10, 313)
        Me.cmdCobranca.Name = "cmdCobranca"
        Me.cmdCobranca.Size = New System.Drawing.Size(38, 47)
        Me.cmdCobranca.TabIndex = 0
        Me.cmdCobranca.UseVisualStyleBackColor = False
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
        Me.cmdComercial.Location = New System.Drawing.Point(6, 257)
        Me.cmdComercial.Name = "cmdComercial"
        Me.cmdComercial.Size = New System.Drawing.Size(38, 47)
        Me.cmdComercial.TabIndex = 0
        Me.cmdComercial.UseVisualStyleBackColor = False
        '
        'cmdGravar
        '
        Me.cmdGravar.BackColor = System.Drawing.Color.Transparent
        Me.cmdGravar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdGravar.Enabled = False
        Me.cmdGravar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatAppearance.BorderSize = 0
        Me.cmdGravar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGravar.Image = CType(resources.GetObject("cmdGravar.Image"), System.Drawing.Image)
        Me.cmdGravar.Location = New System.Drawing.Point(50, 571)
        Me.cmdGravar.Name = "cmdGravar"
        Me.cmdGravar.Size = New System.Drawing.Size(38, 47)
        Me.cmdGravar.TabIndex = 1
        Me.cmdGravar.UseVisualStyleBackColor = False
        '
        'lbTitulosRef
        '
        Me.lbTitulosRef.BackColor = System.Drawing.Color.White
        Me.lbTitulosRef.CausesValidation = False
        Me.lbTitulosRef.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbTitulosRef.Image = CType(resources.GetObject("lbTitulosRef.Image"), System.Drawing.Image)
        Me.lbTitulosRef.Location = New System.Drawing.Point(632, 178)
        Me.lbTitulosRef.Name = "lbTitulosRef"
        Me.lbTitulosRef.Size = New System.Drawing.Size(20, 18)
        Me.lbTitulosRef.TabIndex = 0
        Me.lbTitulosRef.Visible = False
        '
        'Receber
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Tile
        Me.ClientSize = New System.Drawing.Size(1215, 635)
        Me.Controls.Add(Me.lbTitulosRef)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.cmdGravar)
        Me.Controls.Add(Me.lbCancelado)
        Me.Controls.Add(Me.cmdAbater)
        Me.Controls.Add(Me.cmdGerar)
        Me.Controls.Add(Me.cmdTrocaPlano)
        Me.Controls.Add(Me.cmdcleargrade)
        Me.Controls.Add(Me.cmdabatimento)
        Me.Controls.Add(Me.cmdBaixarS)
        Me.Controls.Add(Me.cmdRecebimento)
        Me.Controls.Add(Me.cmdCobranca)
        Me.Controls.Add(Me.cmdComercial)
        Me.Controls.Add(Me.brVisoes)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "Receber"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Tag = "."
        Me.Text = "Contas a Receber"
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub


    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents lbClose As Label
    Friend WithEvents VisualFind As Label
    Friend WithEvents LineFocus As Label
End Class
