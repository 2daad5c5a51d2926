Partial Class Cobranca
    Inherits System.Windows.Forms.Form

    'NOTA: o procedimento a seguir é exigido pelo Windows Form Designer
    'Pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Cobranca))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle4 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle5 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle8 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.Movimentos = New System.Windows.Forms.TextBox()
        Me.sqlComp = New System.Windows.Forms.TextBox()
        Me.sqlBanco = New System.Windows.Forms.TextBox()
        Me.vlReceber = New System.Windows.Forms.TextBox()
        Me.EMail = New System.Windows.Forms.TextBox()
        Me.PWD = New System.Windows.Forms.TextBox()
        Me.pDTEmissao = New System.Windows.Forms.CheckBox()
        Me.pDTVencimento = New System.Windows.Forms.CheckBox()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.dgHeader = New System.Windows.Forms.DataGridView()
        Me.lbVBar = New System.Windows.Forms.Label()
        Me.lbVbarx = New System.Windows.Forms.Label()
        Me.cmdCancelaBoleto = New AGE.AGEForms.AGEButton()
        Me.prnCnab = New AGE.AGEForms.AGEButton()
        Me.prnEmail = New AGE.AGEForms.AGEButton()
        Me.prnBoleto = New AGE.AGEForms.AGEButton()
        Me.cmdReport = New AGE.AGEForms.AGEButton()
        Me.cmdProtestar = New AGE.AGEForms.AGEButton()
        Me.cmdBaixarS = New AGE.AGEForms.AGEButton()
        Me.cmdAcordo = New AGE.AGEForms.AGEButton()
        Me.cmdReceber = New AGE.AGEForms.AGEButton()
        Me.cmdCancelado = New AGE.AGEForms.AGEButton()
        Me.cmdGeral = New AGE.AGEForms.AGEButton()
        Me.cmdRecebido = New AGE.AGEForms.AGEButton()
        Me.cmdAReceber = New AGE.AGEForms.AGEButton()
        Me.cmdOrderUp = New AGE.AGEForms.AGEButton()
        Me.cmdExportar = New AGE.AGEForms.AGEButton()
        Me.cmdPrint = New AGE.AGEForms.AGEButton()
        Me.cmdOperador = New AGE.AGEForms.AGEButton()
        Me.cmdOrder = New AGE.AGEForms.AGEButton()
        Me.cmdFiltro = New AGE.AGEForms.AGEButton()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.dgHeader, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(924, -1)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(16, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(1187, 1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(555, 123)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'Movimentos
        '
        Me.Movimentos.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Movimentos.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Movimentos.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Movimentos.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Movimentos.Location = New System.Drawing.Point(749, 9)
        Me.Movimentos.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Movimentos.MaxLength = 4
        Me.Movimentos.Name = "Movimentos"
        Me.Movimentos.Size = New System.Drawing.Size(16, 16)
        Me.Movimentos.TabIndex = 0
        Me.Movimentos.Text = "1"
        Me.Movimentos.Visible = False
        '
        'sqlComp
        '
        Me.sqlComp.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.sqlComp.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.sqlComp.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.sqlComp.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sqlComp.Location = New System.Drawing.Point(819, 9)
        Me.sqlComp.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.sqlComp.MaxLength = 0
        Me.sqlComp.Name = "sqlComp"
        Me.sqlComp.Size = New System.Drawing.Size(16, 16)
        Me.sqlComp.TabIndex = 0
        Me.sqlComp.Tag = "fgrade"
        Me.sqlComp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.sqlComp.Visible = False
        '
        'sqlBanco
        '
        Me.sqlBanco.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.sqlBanco.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.sqlBanco.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.sqlBanco.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.sqlBanco.Location = New System.Drawing.Point(793, 9)
        Me.sqlBanco.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.sqlBanco.MaxLength = 0
        Me.sqlBanco.Name = "sqlBanco"
        Me.sqlBanco.Size = New System.Drawing.Size(22, 16)
        Me.sqlBanco.TabIndex = 0
        Me.sqlBanco.Tag = "fgrade"
        Me.sqlBanco.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.sqlBanco.Visible = False
        '
        'vlReceber
        '
        Me.vlReceber.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.vlReceber.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.vlReceber.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.vlReceber.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.vlReceber.Location = New System.Drawing.Point(840, 9)
        Me.vlReceber.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.vlReceber.MaxLength = 0
        Me.vlReceber.Name = "vlReceber"
        Me.vlReceber.Size = New System.Drawing.Size(43, 16)
        Me.vlReceber.TabIndex = 0
        Me.vlReceber.Tag = "fgrade"
        Me.vlReceber.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.vlReceber.Visible = False
        '
        'EMail
        '
        Me.EMail.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.EMail.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.EMail.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.EMail.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.EMail.Location = New System.Drawing.Point(793, 27)
        Me.EMail.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.EMail.MaxLength = 0
        Me.EMail.Name = "EMail"
        Me.EMail.Size = New System.Drawing.Size(16, 16)
        Me.EMail.TabIndex = 0
        Me.EMail.Tag = "fgrade"
        Me.EMail.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.EMail.UseSystemPasswordChar = True
        Me.EMail.Visible = False
        '
        'PWD
        '
        Me.PWD.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.PWD.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.PWD.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.PWD.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PWD.Location = New System.Drawing.Point(819, 31)
        Me.PWD.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.PWD.MaxLength = 0
        Me.PWD.Name = "PWD"
        Me.PWD.Size = New System.Drawing.Size(16, 16)
        Me.PWD.TabIndex = 0
        Me.PWD.Tag = "fgrade"
        Me.PWD.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.PWD.UseSystemPasswordChar = True
        Me.PWD.Visible = False
        '
        'pDTEmissao
        '
        Me.pDTEmissao.BackColor = System.Drawing.Color.Transparent
        Me.pDTEmissao.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.pDTEmissao.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pDTEmissao.ForeColor = System.Drawing.Color.FromArgb(CType(CType(2, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(179, Byte), Integer))
        Me.pDTEmissao.Location = New System.Drawing.Point(19, 243)
        Me.pDTEmissao.Name = "pDTEmissao"
        Me.pDTEmissao.Size = New System.Drawing.Size(85, 19)
        Me.pDTEmissao.TabIndex = 0
        Me.pDTEmissao.UseVisualStyleBackColor = False
        '
        'pDTVencimento
        '
        Me.pDTVencimento.BackColor = System.Drawing.Color.Transparent
        Me.pDTVencimento.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.pDTVencimento.Checked = True
        Me.pDTVencimento.CheckState = System.Windows.Forms.CheckState.Checked
        Me.pDTVencimento.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pDTVencimento.ForeColor = System.Drawing.Color.FromArgb(CType(CType(2, Byte), Integer), CType(CType(90, Byte), Integer), CType(CType(179, Byte), Integer))
        Me.pDTVencimento.Location = New System.Drawing.Point(19, 265)
        Me.pDTVencimento.Name = "pDTVencimento"
        Me.pDTVencimento.Size = New System.Drawing.Size(85, 19)
        Me.pDTVencimento.TabIndex = 0
        Me.pDTVencimento.UseVisualStyleBackColor = False
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.FGrade.ColumnHeadersVisible = False
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle3
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(52, 331)
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Gainsboro
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(822, 211)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Location = New System.Drawing.Point(234, 3)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(409, 30)
        Me.lbCaption.TabIndex = 0
        '
        'dgHeader
        '
        Me.dgHeader.AllowUserToAddRows = False
        Me.dgHeader.AllowUserToDeleteRows = False
        Me.dgHeader.AllowUserToResizeColumns = False
        Me.dgHeader.AllowUserToResizeRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.White
        Me.dgHeader.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.dgHeader.BackgroundColor = System.Drawing.Color.White
        Me.dgHeader.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.dgHeader.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        DataGridViewCellStyle7.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgHeader.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.dgHeader.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.dgHeader.DefaultCellStyle = DataGridViewCellStyle8
        Me.dgHeader.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.dgHeader.EnableHeadersVisualStyles = False
        Me.dgHeader.GridColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(240, Byte), Integer))
        Me.dgHeader.Location = New System.Drawing.Point(237, 168)
        Me.dgHeader.MultiSelect = False
        Me.dgHeader.Name = "dgHeader"
        Me.dgHeader.ReadOnly = True
        Me.dgHeader.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.Color.Blue
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgHeader.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.dgHeader.RowHeadersVisible = False
        Me.dgHeader.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.Black
        Me.dgHeader.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.dgHeader.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.dgHeader.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.dgHeader.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.dgHeader.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.dgHeader.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.dgHeader.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgHeader.Size = New System.Drawing.Size(352, 72)
        Me.dgHeader.TabIndex = 0
        Me.dgHeader.Tag = "2"
        Me.dgHeader.Visible = False
        '
        'lbVBar
        '
        Me.lbVBar.BackColor = System.Drawing.Color.FromArgb(CType(CType(242, Byte), Integer), CType(CType(240, Byte), Integer), CType(CType(239, Byte), Integer))
        Me.lbVBar.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbVBar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbVBar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbVBar.Image = CType(resources.GetObject("lbVBar.Image"), System.Drawing.Image)
        Me.lbVBar.Location = New System.Drawing.Point(952, 265)
        Me.lbVBar.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbVBar.Name = "lbVBar"
        Me.lbVBar.Size = New System.Drawing.Size(18, 55)
        Me.lbVBar.TabIndex = 0
        Me.lbVBar.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lbVBar.Visible = False
        '
        'lbVbarx
        '
        Me.lbVbarx.BackColor = System.Drawing.Color.White
        Me.lbVbarx.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbVbarx.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.lbVbarx.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbVbarx.Location = New System.Drawing.Point(950, 280)
        Me.lbVbarx.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbVbarx.Name = "lbVbarx"
        Me.lbVbarx.Size = New System.Drawing.Size(1, 55)
        Me.lbVbarx.TabIndex = 0
        Me.lbVbarx.TextAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lbVbarx.Visible = False
        '
        'cmdCancelaBoleto
        '
        Me.cmdCancelaBoleto.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancelaBoleto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdCancelaBoleto.Enabled = False
        Me.cmdCancelaBoleto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCancelaBoleto.FlatAppearance.BorderSize = 0
        Me.cmdCancelaBoleto.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdCancelaBoleto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdCancelaBoleto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancelaBoleto.Image = CType(resources.GetObject("cmdCancelaBoleto.Image"), System.Drawing.Image)
        Me.cmdCancelaBoleto.Location = New System.Drawing.Point(1021, 495)
        Me.cmdCancelaBoleto.Name = "cmdCancelaBoleto"
        Me.cmdCancelaBoleto.Size = New System.Drawing.Size(38, 47)
        Me.cmdCancelaBoleto.TabIndex = 0
        Me.cmdCancelaBoleto.UseVisualStyleBackColor = False
        '
        'prnCnab
        '
        Me.prnCnab.BackColor = System.Drawing.Color.Transparent
        Me.prnCnab.Cursor = System.Windows.Forms.Cursors.Hand
        Me.prnCnab.Enabled = False
        Me.prnCnab.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.prnCnab.FlatAppearance.BorderSize = 0
        Me.prnCnab.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.prnCnab.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.prnCnab.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.prnCnab.Image = CType(resources.GetObject("prnCnab.Image"), System.Drawing.Image)
        Me.prnCnab.Location = New System.Drawing.Point(955, 603)
        Me.prnCnab.Name = "prnCnab"
        Me.prnCnab.Size = New System.Drawing.Size(104, 26)
        Me.prnCnab.TabIndex = 0
        Me.prnCnab.UseVisualStyleBackColor = False
        '
        'prnEmail
        '
        Me.prnEmail.BackColor = System.Drawing.Color.Transparent
        Me.prnEmail.Cursor = System.Windows.Forms.Cursors.Hand
        Me.prnEmail.Enabled = False
        Me.prnEmail.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.prnEmail.FlatAppearance.BorderSize = 0
        Me.prnEmail.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.prnEmail.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.prnEmail.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.prnEmail.Image = CType(resources.GetObject("prnEmail.Image"), System.Drawing.Image)
        Me.prnEmail.Location = New System.Drawing.Point(819, 603)
        Me.prnEmail.Name = "prnEmail"
        Me.prnEmail.Size = New System.Drawing.Size(109, 26)
        Me.prnEmail.TabIndex = 0
        Me.prnEmail.UseVisualStyleBackColor = False
        '
        'prnBoleto
        '
        Me.prnBoleto.BackColor = System.Drawing.Color.Transparent
        Me.prnBoleto.Cursor = System.Windows.Forms.Cursors.Hand
        Me.prnBoleto.Enabled = False
        Me.prnBoleto.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.prnBoleto.FlatAppearance.BorderSize = 0
        Me.prnBoleto.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.prnBoleto.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.prnBoleto.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.prnBoleto.Image = CType(resources.GetObject("prnBoleto.Image"), System.Drawing.Image)
        Me.prnBoleto.Location = New System.Drawing.Point(715, 603)
        Me.prnBoleto.Name = "prnBoleto"
        Me.prnBoleto.Size = New System.Drawing.Size(94, 26)
        Me.prnBoleto.TabIndex = 0
        Me.prnBoleto.UseVisualStyleBackColor = False
        '
        'cmdReport
        '
        Me.cmdReport.BackColor = System.Drawing.Color.Transparent
        Me.cmdReport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdReport.Enabled = False
        Me.cmdReport.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdReport.FlatAppearance.BorderSize = 0
        Me.cmdReport.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdReport.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdReport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdReport.Image = CType(resources.GetObject("cmdReport.Image"), System.Drawing.Image)
        Me.cmdReport.Location = New System.Drawing.Point(1108, 582)
        Me.cmdReport.Name = "cmdReport"
        Me.cmdReport.Size = New System.Drawing.Size(38, 47)
        Me.cmdReport.TabIndex = 0
        Me.cmdReport.UseVisualStyleBackColor = False
        '
        'cmdProtestar
        '
        Me.cmdProtestar.BackColor = System.Drawing.Color.Transparent
        Me.cmdProtestar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdProtestar.Enabled = False
        Me.cmdProtestar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdProtestar.FlatAppearance.BorderSize = 0
        Me.cmdProtestar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdProtestar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdProtestar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdProtestar.Image = CType(resources.GetObject("cmdProtestar.Image"), System.Drawing.Image)
        Me.cmdProtestar.Location = New System.Drawing.Point(1108, 501)
        Me.cmdProtestar.Name = "cmdProtestar"
        Me.cmdProtestar.Size = New System.Drawing.Size(38, 47)
        Me.cmdProtestar.TabIndex = 0
        Me.cmdProtestar.UseVisualStyleBackColor = False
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
        Me.cmdBaixarS.Location = New System.Drawing.Point(1108, 422)
        Me.cmdBaixarS.Name = "cmdBaixarS"
        Me.cmdBaixarS.Size = New System.Drawing.Size(38, 47)
        Me.cmdBaixarS.TabIndex = 0
        Me.cmdBaixarS.UseVisualStyleBackColor = False
        '
        'cmdAcordo
        '
        Me.cmdAcordo.BackColor = System.Drawing.Color.Transparent
        Me.cmdAcordo.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAcordo.Enabled = False
        Me.cmdAcordo.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAcordo.FlatAppearance.BorderSize = 0
        Me.cmdAcordo.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdAcordo.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdAcordo.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAcordo.Image = CType(resources.GetObject("cmdAcordo.Image"), System.Drawing.Image)
        Me.cmdAcordo.Location = New System.Drawing.Point(1096, 331)
        Me.cmdAcordo.Name = "cmdAcordo"
        Me.cmdAcordo.Size = New System.Drawing.Size(38, 47)
        Me.cmdAcordo.TabIndex = 0
        Me.cmdAcordo.UseVisualStyleBackColor = False
        '
        'cmdReceber
        '
        Me.cmdReceber.BackColor = System.Drawing.Color.Transparent
        Me.cmdReceber.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdReceber.Enabled = False
        Me.cmdReceber.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdReceber.FlatAppearance.BorderSize = 0
        Me.cmdReceber.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdReceber.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdReceber.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdReceber.Image = CType(resources.GetObject("cmdReceber.Image"), System.Drawing.Image)
        Me.cmdReceber.Location = New System.Drawing.Point(1096, 276)
        Me.cmdReceber.Name = "cmdReceber"
        Me.cmdReceber.Size = New System.Drawing.Size(38, 47)
        Me.cmdReceber.TabIndex = 0
        Me.cmdReceber.UseVisualStyleBackColor = False
        '
        'cmdCancelado
        '
        Me.cmdCancelado.BackColor = System.Drawing.Color.Transparent
        Me.cmdCancelado.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdCancelado.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdCancelado.FlatAppearance.BorderSize = 0
        Me.cmdCancelado.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdCancelado.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdCancelado.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdCancelado.Image = CType(resources.GetObject("cmdCancelado.Image"), System.Drawing.Image)
        Me.cmdCancelado.Location = New System.Drawing.Point(1021, 162)
        Me.cmdCancelado.Name = "cmdCancelado"
        Me.cmdCancelado.Size = New System.Drawing.Size(38, 47)
        Me.cmdCancelado.TabIndex = 0
        Me.cmdCancelado.UseVisualStyleBackColor = False
        '
        'cmdGeral
        '
        Me.cmdGeral.BackColor = System.Drawing.Color.Transparent
        Me.cmdGeral.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdGeral.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGeral.FlatAppearance.BorderSize = 0
        Me.cmdGeral.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdGeral.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdGeral.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGeral.Image = CType(resources.GetObject("cmdGeral.Image"), System.Drawing.Image)
        Me.cmdGeral.Location = New System.Drawing.Point(972, 190)
        Me.cmdGeral.Name = "cmdGeral"
        Me.cmdGeral.Size = New System.Drawing.Size(38, 47)
        Me.cmdGeral.TabIndex = 0
        Me.cmdGeral.UseVisualStyleBackColor = False
        '
        'cmdRecebido
        '
        Me.cmdRecebido.BackColor = System.Drawing.Color.Transparent
        Me.cmdRecebido.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdRecebido.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdRecebido.FlatAppearance.BorderSize = 0
        Me.cmdRecebido.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdRecebido.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdRecebido.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdRecebido.Image = CType(resources.GetObject("cmdRecebido.Image"), System.Drawing.Image)
        Me.cmdRecebido.Location = New System.Drawing.Point(918, 190)
        Me.cmdRecebido.Name = "cmdRecebido"
        Me.cmdRecebido.Size = New System.Drawing.Size(38, 47)
        Me.cmdRecebido.TabIndex = 0
        Me.cmdRecebido.UseVisualStyleBackColor = False
        '
        'cmdAReceber
        '
        Me.cmdAReceber.BackColor = System.Drawing.Color.Transparent
        Me.cmdAReceber.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdAReceber.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdAReceber.FlatAppearance.BorderSize = 0
        Me.cmdAReceber.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdAReceber.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdAReceber.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdAReceber.Image = CType(resources.GetObject("cmdAReceber.Image"), System.Drawing.Image)
        Me.cmdAReceber.Location = New System.Drawing.Point(861, 193)
        Me.cmdAReceber.Name = "cmdAReceber"
        Me.cmdAReceber.Size = New System.Drawing.Size(38, 47)
        Me.cmdAReceber.TabIndex = 0
        Me.cmdAReceber.UseVisualStyleBackColor = False
        '
        'cmdOrderUp
        '
        Me.cmdOrderUp.BackColor = System.Drawing.Color.Transparent
        Me.cmdOrderUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdOrderUp.Enabled = False
        Me.cmdOrderUp.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOrderUp.FlatAppearance.BorderSize = 0
        Me.cmdOrderUp.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdOrderUp.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdOrderUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOrderUp.Image = CType(resources.GetObject("cmdOrderUp.Image"), System.Drawing.Image)
        Me.cmdOrderUp.Location = New System.Drawing.Point(1062, 265)
        Me.cmdOrderUp.Name = "cmdOrderUp"
        Me.cmdOrderUp.Size = New System.Drawing.Size(22, 23)
        Me.cmdOrderUp.TabIndex = 0
        Me.cmdOrderUp.UseVisualStyleBackColor = False
        '
        'cmdExportar
        '
        Me.cmdExportar.BackColor = System.Drawing.Color.Transparent
        Me.cmdExportar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdExportar.Enabled = False
        Me.cmdExportar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdExportar.FlatAppearance.BorderSize = 0
        Me.cmdExportar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdExportar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdExportar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExportar.Image = CType(resources.GetObject("cmdExportar.Image"), System.Drawing.Image)
        Me.cmdExportar.Location = New System.Drawing.Point(1124, 265)
        Me.cmdExportar.Name = "cmdExportar"
        Me.cmdExportar.Size = New System.Drawing.Size(22, 23)
        Me.cmdExportar.TabIndex = 0
        Me.cmdExportar.UseVisualStyleBackColor = False
        '
        'cmdPrint
        '
        Me.cmdPrint.BackColor = System.Drawing.Color.Transparent
        Me.cmdPrint.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdPrint.Enabled = False
        Me.cmdPrint.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdPrint.FlatAppearance.BorderSize = 0
        Me.cmdPrint.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdPrint.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdPrint.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdPrint.Name = "cmdPrint"
        Me.cmdPrint.Size = New System.Drawing.Size(22, 23)
        Me.cmdPrint.TabIndex = 0
        Me.cmdPrint.UseVisualStyleBackColor = False
        '
        'cmdOperador
        '
        Me.cmdOperador.BackColor = System.Drawing.Color.Transparent
        Me.cmdOperador.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdOperador.Enabled = False
        Me.cmdOperador.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOperador.FlatAppearance.BorderSize = 0
        Me.cmdOperador.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdOperador.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdOperador.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOperador.Image = CType(resources.GetObject("cmdOperador.Image"), System.Drawing.Image)
        Me.cmdOperador.Location = New System.Drawing.Point(1016, 265)
        Me.cmdOperador.Name = "cmdOperador"
        Me.cmdOperador.Size = New System.Drawing.Size(22, 23)
        Me.cmdOperador.TabIndex = 0
        Me.cmdOperador.UseVisualStyleBackColor = False
        Me.cmdOperador.Visible = False
        '
        'cmdOrder
        '
        Me.cmdOrder.BackColor = System.Drawing.Color.Transparent
        Me.cmdOrder.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdOrder.Enabled = False
        Me.cmdOrder.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdOrder.FlatAppearance.BorderSize = 0
        Me.cmdOrder.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdOrder.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdOrder.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdOrder.Image = CType(resources.GetObject("cmdOrder.Image"), System.Drawing.Image)
        Me.cmdOrder.Location = New System.Drawing.Point(1037, 265)
        Me.cmdOrder.Name = "cmdOrder"
        Me.cmdOrder.Size = New System.Drawing.Size(22, 23)
        Me.cmdOrder.TabIndex = 0
        Me.cmdOrder.UseVisualStyleBackColor = False
        '
        'cmdFiltro
        '
        Me.cmdFiltro.BackColor = System.Drawing.Color.Transparent
        Me.cmdFiltro.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdFiltro.Enabled = False
        Me.cmdFiltro.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdFiltro.FlatAppearance.BorderSize = 0
        Me.cmdFiltro.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdFiltro.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdFiltro.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdFiltro.Image = CType(resources.GetObject("cmdFiltro.Image"), System.Drawing.Image)
        Me.cmdFiltro.Location = New System.Drawing.Point(988, 265)
        Me.cmdFiltro.Name = "cmdFiltro"
        Me.cmdFiltro.Size = New System.Drawing.Size(22, 23)
        Me.cmdFiltro.TabIndex = 0
        Me.cmdFiltro.UseVisualStyleBackColor = False
        '
        'Cobranca
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Tile
        Me.ClientSize = New System.Drawing.Size(1215, 635)
        Me.Controls.Add(Me.lbVbarx)
        Me.Controls.Add(Me.lbVBar)
        Me.Controls.Add(Me.cmdCancelaBoleto)
        Me.Controls.Add(Me.prnCnab)
        Me.Controls.Add(Me.prnEmail)
        Me.Controls.Add(Me.prnBoleto)
        Me.Controls.Add(Me.cmdReport)
        Me.Controls.Add(Me.cmdProtestar)
        Me.Controls.Add(Me.cmdBaixarS)
        Me.Controls.Add(Me.cmdAcordo)
        Me.Controls.Add(Me.cmdReceber)
        Me.Controls.Add(Me.cmdCancelado)
        Me.Controls.Add(Me.cmdGeral)
        Me.Controls.Add(Me.cmdRecebido)
        Me.Controls.Add(Me.cmdAReceber)
        Me.Controls.Add(Me.cmdOrderUp)
        Me.Controls.Add(Me.cmdExportar)
        Me.Controls.Add(Me.cmdPrint)
        Me.Controls.Add(Me.cmdOperador)
        Me.Controls.Add(Me.cmdOrder)
        Me.Controls.Add(Me.cmdFiltro)
        Me.Controls.Add(Me.dgHeader)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.pDTVencimento)
        Me.Controls.Add(Me.pDTEmissao)
        Me.Controls.Add(Me.PWD)
        Me.Controls.Add(Me.EMail)
        Me.Controls.Add(Me.vlReceber)
        Me.Controls.Add(Me.sqlBanco)
        Me.Controls.Add(Me.sqlComp)
        Me.Controls.Add(Me.Movimentos)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "Cobranca"
        Me.Text = "Cobrança"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.dgHeader, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
