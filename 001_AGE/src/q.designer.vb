<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class q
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(q))
        Me.lbClose = New System.Windows.Forms.Label()
        Me.tvEstru = New System.Windows.Forms.TreeView()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.PontoPartida = New System.Windows.Forms.TextBox()
        Me.Rota = New System.Windows.Forms.TextBox()
        Me.FreteMin = New System.Windows.Forms.TextBox()
        Me.Percurso = New System.Windows.Forms.TextBox()
        Me.curNode = New System.Windows.Forms.TextBox()
        Me.GPSLocal = New System.Windows.Forms.TextBox()
        Me.Municipio = New System.Windows.Forms.TextBox()
        Me.UF = New System.Windows.Forms.TextBox()
        Me.Pais = New System.Windows.Forms.TextBox()
        Me.Bairro = New System.Windows.Forms.TextBox()
        Me.Regiao = New System.Windows.Forms.TextBox()
        Me.URLRota = New System.Windows.Forms.TextBox()
        Me.curNivel = New System.Windows.Forms.TextBox()
        Me.MunicipioNr = New System.Windows.Forms.TextBox()
        Me.RotaNr = New System.Windows.Forms.TextBox()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.cmdDown = New AGE.AGEForms.AGEButton()
        Me.cmdUp = New AGE.AGEForms.AGEButton()
        Me.cmdNavegador = New AGE.AGEForms.AGEButton()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(520, 3)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 224
        '
        'tvEstru
        '
        Me.tvEstru.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvEstru.Font = New System.Drawing.Font("Tahoma", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tvEstru.HideSelection = false
        Me.tvEstru.Location = New System.Drawing.Point(12, 34)
        Me.tvEstru.Name = "tvEstru"
        Me.tvEstru.Size = New System.Drawing.Size(398, 416)
        Me.tvEstru.TabIndex = 381
        Me.tvEstru.TabStop = false
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = false
        Me.fgBrowse.AllowUserToResizeColumns = false
        Me.fgBrowse.AllowUserToResizeRows = false
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = false
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.Single
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163,Byte),Integer), CType(CType(199,Byte),Integer), CType(CType(163,Byte),Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle3
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(263, 206)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.ReadOnly = true
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle4.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle4.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle4
        Me.fgBrowse.RowHeadersVisible = false
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle5.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163,Byte),Integer), CType(CType(199,Byte),Integer), CType(CType(163,Byte),Integer))
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle5
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163,Byte),Integer), CType(CType(199,Byte),Integer), CType(CType(163,Byte),Integer))
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(151, 244)
        Me.fgBrowse.StandardTab = true
        Me.fgBrowse.TabIndex = 383
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = false
        '
        'PontoPartida
        '
        Me.PontoPartida.AccessibleName = ""
        Me.PontoPartida.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.PontoPartida.BackColor = System.Drawing.Color.White
        Me.PontoPartida.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.PontoPartida.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PontoPartida.Location = New System.Drawing.Point(158, 3)
        Me.PontoPartida.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.PontoPartida.MaxLength = 30
        Me.PontoPartida.Name = "PontoPartida"
        Me.PontoPartida.Size = New System.Drawing.Size(71, 16)
        Me.PontoPartida.TabIndex = 385
        Me.PontoPartida.Visible = false
        '
        'Rota
        '
        Me.Rota.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Rota.BackColor = System.Drawing.Color.White
        Me.Rota.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Rota.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Rota.Location = New System.Drawing.Point(89, 3)
        Me.Rota.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Rota.MaxLength = 4
        Me.Rota.Name = "Rota"
        Me.Rota.Size = New System.Drawing.Size(65, 16)
        Me.Rota.TabIndex = 384
        Me.Rota.Visible = false
        '
        'FreteMin
        '
        Me.FreteMin.AccessibleName = ""
        Me.FreteMin.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.FreteMin.BackColor = System.Drawing.Color.White
        Me.FreteMin.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FreteMin.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FreteMin.Location = New System.Drawing.Point(279, 3)
        Me.FreteMin.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.FreteMin.MaxLength = 30
        Me.FreteMin.Name = "FreteMin"
        Me.FreteMin.Size = New System.Drawing.Size(51, 16)
        Me.FreteMin.TabIndex = 387
        Me.FreteMin.Visible = false
        '
        'Percurso
        '
        Me.Percurso.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Percurso.BackColor = System.Drawing.Color.White
        Me.Percurso.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Percurso.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Percurso.Location = New System.Drawing.Point(233, 3)
        Me.Percurso.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Percurso.MaxLength = 4
        Me.Percurso.Name = "Percurso"
        Me.Percurso.Size = New System.Drawing.Size(43, 16)
        Me.Percurso.TabIndex = 386
        Me.Percurso.Visible = false
        '
        'curNode
        '
        Me.curNode.AccessibleName = ""
        Me.curNode.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.curNode.BackColor = System.Drawing.Color.FromArgb(CType(CType(0,Byte),Integer), CType(CType(192,Byte),Integer), CType(CType(192,Byte),Integer))
        Me.curNode.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.curNode.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.curNode.Location = New System.Drawing.Point(435, 434)
        Me.curNode.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.curNode.MaxLength = 30
        Me.curNode.Name = "curNode"
        Me.curNode.Size = New System.Drawing.Size(65, 16)
        Me.curNode.TabIndex = 0
        Me.curNode.TabStop = false
        Me.curNode.Text = "0"
        Me.curNode.Visible = false
        '
        'GPSLocal
        '
        Me.GPSLocal.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.GPSLocal.BackColor = System.Drawing.Color.White
        Me.GPSLocal.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.GPSLocal.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.GPSLocal.Location = New System.Drawing.Point(80, 524)
        Me.GPSLocal.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.GPSLocal.MaxLength = 4
        Me.GPSLocal.Name = "GPSLocal"
        Me.GPSLocal.Size = New System.Drawing.Size(65, 16)
        Me.GPSLocal.TabIndex = 454
        Me.GPSLocal.Text = "País"
        Me.GPSLocal.Visible = false
        '
        'Municipio
        '
        Me.Municipio.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Municipio.BackColor = System.Drawing.SystemColors.Window
        Me.Municipio.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Municipio.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Municipio.Location = New System.Drawing.Point(276, 456)
        Me.Municipio.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Municipio.MaxLength = 5
        Me.Municipio.Name = "Municipio"
        Me.Municipio.Size = New System.Drawing.Size(244, 16)
        Me.Municipio.TabIndex = 458
        '
        'UF
        '
        Me.UF.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.UF.BackColor = System.Drawing.SystemColors.Window
        Me.UF.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.UF.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UF.Location = New System.Drawing.Point(233, 456)
        Me.UF.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.UF.MaxLength = 5
        Me.UF.Name = "UF"
        Me.UF.Size = New System.Drawing.Size(26, 16)
        Me.UF.TabIndex = 457
        '
        'Pais
        '
        Me.Pais.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Pais.BackColor = System.Drawing.SystemColors.Window
        Me.Pais.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Pais.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Pais.Location = New System.Drawing.Point(33, 456)
        Me.Pais.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Pais.MaxLength = 5
        Me.Pais.Name = "Pais"
        Me.Pais.Size = New System.Drawing.Size(196, 16)
        Me.Pais.TabIndex = 456
        '
        'Bairro
        '
        Me.Bairro.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Bairro.BackColor = System.Drawing.SystemColors.Window
        Me.Bairro.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Bairro.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Bairro.Location = New System.Drawing.Point(289, 478)
        Me.Bairro.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Bairro.MaxLength = 5
        Me.Bairro.Name = "Bairro"
        Me.Bairro.Size = New System.Drawing.Size(231, 16)
        Me.Bairro.TabIndex = 460
        '
        'Regiao
        '
        Me.Regiao.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Regiao.BackColor = System.Drawing.SystemColors.Window
        Me.Regiao.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Regiao.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Regiao.Location = New System.Drawing.Point(31, 478)
        Me.Regiao.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Regiao.MaxLength = 5
        Me.Regiao.Name = "Regiao"
        Me.Regiao.Size = New System.Drawing.Size(231, 16)
        Me.Regiao.TabIndex = 459
        '
        'URLRota
        '
        Me.URLRota.AccessibleName = ""
        Me.URLRota.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.URLRota.BackColor = System.Drawing.Color.White
        Me.URLRota.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.URLRota.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.URLRota.Location = New System.Drawing.Point(334, 3)
        Me.URLRota.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.URLRota.MaxLength = 0
        Me.URLRota.Name = "URLRota"
        Me.URLRota.Size = New System.Drawing.Size(65, 16)
        Me.URLRota.TabIndex = 462
        Me.URLRota.Visible = false
        '
        'curNivel
        '
        Me.curNivel.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.curNivel.BackColor = System.Drawing.Color.FromArgb(CType(CType(0,Byte),Integer), CType(CType(192,Byte),Integer), CType(CType(192,Byte),Integer))
        Me.curNivel.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.curNivel.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.curNivel.Location = New System.Drawing.Point(435, 412)
        Me.curNivel.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.curNivel.MaxLength = 4
        Me.curNivel.Name = "curNivel"
        Me.curNivel.Size = New System.Drawing.Size(65, 16)
        Me.curNivel.TabIndex = 0
        Me.curNivel.Text = "0"
        Me.curNivel.Visible = false
        '
        'MunicipioNr
        '
        Me.MunicipioNr.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.MunicipioNr.BackColor = System.Drawing.Color.FromArgb(CType(CType(0,Byte),Integer), CType(CType(192,Byte),Integer), CType(CType(192,Byte),Integer))
        Me.MunicipioNr.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MunicipioNr.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MunicipioNr.Location = New System.Drawing.Point(11, 521)
        Me.MunicipioNr.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MunicipioNr.MaxLength = 4
        Me.MunicipioNr.Name = "MunicipioNr"
        Me.MunicipioNr.Size = New System.Drawing.Size(65, 16)
        Me.MunicipioNr.TabIndex = 0
        Me.MunicipioNr.Text = "0"
        '
        'RotaNr
        '
        Me.RotaNr.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.RotaNr.BackColor = System.Drawing.Color.White
        Me.RotaNr.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RotaNr.Font = New System.Drawing.Font("Microsoft Sans Serif", 10!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RotaNr.Location = New System.Drawing.Point(334, 25)
        Me.RotaNr.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.RotaNr.MaxLength = 4
        Me.RotaNr.Name = "RotaNr"
        Me.RotaNr.Size = New System.Drawing.Size(65, 16)
        Me.RotaNr.TabIndex = 0
        Me.RotaNr.Visible = false
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(212, 25)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 466
        Me.LineFocus.Visible = false
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(-6, 1)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(301, 30)
        Me.lbCaption.TabIndex = 0
        '
        'cmdDown
        '
        Me.cmdDown.BackColor = System.Drawing.Color.Transparent
        Me.cmdDown.BackgroundImage = CType(resources.GetObject("cmdDown.BackgroundImage"),System.Drawing.Image)
        Me.cmdDown.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdDown.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdDown.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdDown.FlatAppearance.BorderSize = 0
        Me.cmdDown.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdDown.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdDown.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdDown.Location = New System.Drawing.Point(484, 177)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.Size = New System.Drawing.Size(36, 41)
        Me.cmdDown.TabIndex = 0
        Me.cmdDown.UseVisualStyleBackColor = false
        '
        'cmdUp
        '
        Me.cmdUp.BackColor = System.Drawing.Color.Transparent
        Me.cmdUp.BackgroundImage = CType(resources.GetObject("cmdUp.BackgroundImage"),System.Drawing.Image)
        Me.cmdUp.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdUp.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdUp.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdUp.FlatAppearance.BorderSize = 0
        Me.cmdUp.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdUp.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdUp.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdUp.Location = New System.Drawing.Point(484, 256)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.Size = New System.Drawing.Size(36, 41)
        Me.cmdUp.TabIndex = 0
        Me.cmdUp.UseVisualStyleBackColor = false
        '
        'cmdNavegador
        '
        Me.cmdNavegador.BackColor = System.Drawing.Color.Transparent
        Me.cmdNavegador.BackgroundImage = CType(resources.GetObject("cmdNavegador.BackgroundImage"),System.Drawing.Image)
        Me.cmdNavegador.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdNavegador.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdNavegador.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdNavegador.FlatAppearance.BorderSize = 0
        Me.cmdNavegador.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdNavegador.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdNavegador.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdNavegador.Location = New System.Drawing.Point(484, 79)
        Me.cmdNavegador.Name = "cmdNavegador"
        Me.cmdNavegador.Size = New System.Drawing.Size(36, 41)
        Me.cmdNavegador.TabIndex = 0
        Me.cmdNavegador.UseVisualStyleBackColor = false
        '
        'Rota
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(550, 635)
        Me.Controls.Add(Me.cmdNavegador)
        Me.Controls.Add(Me.cmdUp)
        Me.Controls.Add(Me.cmdDown)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.RotaNr)
        Me.Controls.Add(Me.MunicipioNr)
        Me.Controls.Add(Me.curNivel)
        Me.Controls.Add(Me.URLRota)
        Me.Controls.Add(Me.Bairro)
        Me.Controls.Add(Me.Regiao)
        Me.Controls.Add(Me.Municipio)
        Me.Controls.Add(Me.UF)
        Me.Controls.Add(Me.Pais)
        Me.Controls.Add(Me.GPSLocal)
        Me.Controls.Add(Me.curNode)
        Me.Controls.Add(Me.FreteMin)
        Me.Controls.Add(Me.Percurso)
        Me.Controls.Add(Me.PontoPartida)
        Me.Controls.Add(Me.Rota)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.tvEstru)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = true
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = true
        Me.Name = "Rota"
        Me.Text = "Rota"
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit
        Me.ResumeLayout(false)
        Me.PerformLayout

End Sub
    Friend WithEvents lbClose As Label
    Friend WithEvents tvEstru As TreeView
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents PontoPartida As TextBox
    Friend WithEvents Rota As TextBox
    Friend WithEvents FreteMin As TextBox
    Friend WithEvents Percurso As TextBox
    Friend WithEvents curNode As TextBox
    Friend WithEvents GPSLocal As TextBox
    Friend WithEvents Municipio As TextBox
    Friend WithEvents UF As TextBox
    Friend WithEvents Pais As TextBox
    Friend WithEvents Bairro As TextBox
    Friend WithEvents Regiao As TextBox
    Friend WithEvents URLRota As TextBox
    Friend WithEvents curNivel As TextBox
    Friend WithEvents MunicipioNr As TextBox
    Friend WithEvents RotaNr As TextBox
    Friend WithEvents LineFocus As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents cmdDown As AGEForms.AGEButton
    Friend WithEvents cmdUp As AGEForms.AGEButton
    Friend WithEvents cmdNavegador As AGEForms.AGEButton
End Class
