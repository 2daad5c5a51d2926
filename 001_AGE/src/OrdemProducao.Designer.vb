<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class OrdemProducao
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
        Dim DataGridViewCellStyle9 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(OrdemProducao))
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle13 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle14 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle15 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle16 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle17 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle18 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.Notas = New System.Windows.Forms.TextBox()
        Me.fgRecursos = New System.Windows.Forms.DataGridView()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.DPOpNr = New System.Windows.Forms.Label()
        Me.fgApontamento = New System.Windows.Forms.DataGridView()
        Me.cmdEtiqueta = New AGE.AGEForms.AGEButton()
        Me.cmdApontar = New AGE.AGEForms.AGEButton()
        Me.cmdExplodir = New AGE.AGEForms.AGEButton()
        Me.cmdIniciar = New AGE.AGEForms.AGEButton()
        Me.cmdReport = New AGE.AGEForms.AGEButton()
        Me.cmdEncerrar = New AGE.AGEForms.AGEButton()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgRecursos, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgApontamento, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(1188, 1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 0
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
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
        Me.fgBrowse.Location = New System.Drawing.Point(643, 93)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle4.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle4.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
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
        Me.lbCaption.Location = New System.Drawing.Point(2, 2)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(335, 30)
        Me.lbCaption.TabIndex = 0
        '
        'Notas
        '
        Me.Notas.AcceptsReturn = True
        Me.Notas.AutoCompleteCustomSource.AddRange(New String() {"Anotações", "string", "string", "", "", "1", "0"})
        Me.Notas.BackColor = System.Drawing.SystemColors.Window
        Me.Notas.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Notas.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Notas.Location = New System.Drawing.Point(106, 421)
        Me.Notas.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Notas.MaxLength = 30
        Me.Notas.Multiline = True
        Me.Notas.Name = "Notas"
        Me.Notas.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.Notas.Size = New System.Drawing.Size(446, 46)
        Me.Notas.TabIndex = 0
        Me.Notas.Tag = ""
        Me.Notas.Visible = False
        '
        'fgRecursos
        '
        Me.fgRecursos.AllowUserToAddRows = False
        Me.fgRecursos.AllowUserToDeleteRows = False
        Me.fgRecursos.AllowUserToResizeColumns = False
        Me.fgRecursos.AllowUserToResizeRows = False
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.White
        Me.fgRecursos.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle6
        Me.fgRecursos.BackgroundColor = System.Drawing.Color.White
        Me.fgRecursos.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fgRecursos.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgRecursos.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.fgRecursos.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle8.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle8.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgRecursos.DefaultCellStyle = DataGridViewCellStyle8
        Me.fgRecursos.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.fgRecursos.GridColor = System.Drawing.SystemColors.Control
        Me.fgRecursos.Location = New System.Drawing.Point(166, 93)
        Me.fgRecursos.MultiSelect = False
        Me.fgRecursos.Name = "fgRecursos"
        Me.fgRecursos.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle9.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle9.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle9.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle9.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle9.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle9.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgRecursos.RowHeadersDefaultCellStyle = DataGridViewCellStyle9
        Me.fgRecursos.RowHeadersVisible = False
        Me.fgRecursos.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle10.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.Black
        Me.fgRecursos.RowsDefaultCellStyle = DataGridViewCellStyle10
        Me.fgRecursos.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgRecursos.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgRecursos.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.fgRecursos.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgRecursos.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgRecursos.Size = New System.Drawing.Size(134, 294)
        Me.fgRecursos.TabIndex = 0
        Me.fgRecursos.Tag = "2"
        Me.fgRecursos.Visible = False
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(5, 47)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(16, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle11.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle11
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.FGrade.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle12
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
        Me.FGrade.Location = New System.Drawing.Point(323, 93)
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
        'DPOpNr
        '
        Me.DPOpNr.BackColor = System.Drawing.Color.Transparent
        Me.DPOpNr.Cursor = System.Windows.Forms.Cursors.Hand
        Me.DPOpNr.Image = CType(resources.GetObject("DPOpNr.Image"), System.Drawing.Image)
        Me.DPOpNr.Location = New System.Drawing.Point(961, 31)
        Me.DPOpNr.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.DPOpNr.Name = "DPOpNr"
        Me.DPOpNr.Size = New System.Drawing.Size(26, 30)
        Me.DPOpNr.TabIndex = 0
        Me.DPOpNr.TextAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.DPOpNr.Visible = False
        '
        'fgApontamento
        '
        Me.fgApontamento.AllowUserToAddRows = False
        Me.fgApontamento.AllowUserToDeleteRows = False
        Me.fgApontamento.AllowUserToResizeColumns = False
        Me.fgApontamento.AllowUserToResizeRows = False
        DataGridViewCellStyle15.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle15.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle15.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(103, Byte), Integer), CType(CType(155, Byte), Integer), CType(CType(207, Byte), Integer))
        DataGridViewCellStyle15.SelectionForeColor = System.Drawing.Color.White
        Me.fgApontamento.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle15
        Me.fgApontamento.BackgroundColor = System.Drawing.Color.White
        Me.fgApontamento.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.fgApontamento.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle16.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle16.BackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle16.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle16.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle16.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle16.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle16.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgApontamento.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle16
        Me.fgApontamento.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle17.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle17.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle17.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle17.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle17.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle17.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle17.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgApontamento.DefaultCellStyle = DataGridViewCellStyle17
        Me.fgApontamento.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.fgApontamento.GridColor = System.Drawing.SystemColors.Control
        Me.fgApontamento.Location = New System.Drawing.Point(433, 93)
        Me.fgApontamento.MultiSelect = False
        Me.fgApontamento.Name = "fgApontamento"
        Me.fgApontamento.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.fgApontamento.RowHeadersVisible = False
        Me.fgApontamento.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle18.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle18.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle18.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle18.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        DataGridViewCellStyle18.SelectionForeColor = System.Drawing.Color.Black
        Me.fgApontamento.RowsDefaultCellStyle = DataGridViewCellStyle18
        Me.fgApontamento.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgApontamento.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgApontamento.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(166, Byte), Integer), CType(CType(194, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.fgApontamento.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgApontamento.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgApontamento.Size = New System.Drawing.Size(134, 294)
        Me.fgApontamento.TabIndex = 4
        Me.fgApontamento.Tag = "2"
        Me.fgApontamento.Visible = False
        '
        'cmdEtiqueta
        '
        Me.cmdEtiqueta.BackColor = System.Drawing.Color.Transparent
        Me.cmdEtiqueta.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdEtiqueta.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEtiqueta.FlatAppearance.BorderSize = 0
        Me.cmdEtiqueta.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdEtiqueta.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdEtiqueta.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEtiqueta.Image = CType(resources.GetObject("cmdEtiqueta.Image"), System.Drawing.Image)
        Me.cmdEtiqueta.Location = New System.Drawing.Point(10, 473)
        Me.cmdEtiqueta.Name = "cmdEtiqueta"
        Me.cmdEtiqueta.Size = New System.Drawing.Size(38, 47)
        Me.cmdEtiqueta.TabIndex = 0
        Me.cmdEtiqueta.UseVisualStyleBackColor = False
        '
        'cmdApontar
        '
        Me.cmdApontar.BackColor = System.Drawing.Color.Transparent
        Me.cmdApontar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdApontar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdApontar.FlatAppearance.BorderSize = 0
        Me.cmdApontar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdApontar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdApontar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdApontar.Image = CType(resources.GetObject("cmdApontar.Image"), System.Drawing.Image)
        Me.cmdApontar.Location = New System.Drawing.Point(12, 329)
        Me.cmdApontar.Name = "cmdApontar"
        Me.cmdApontar.Size = New System.Drawing.Size(35, 58)
        Me.cmdApontar.TabIndex = 0
        Me.cmdApontar.UseVisualStyleBackColor = False
        '
        'cmdExplodir
        '
        Me.cmdExplodir.BackColor = System.Drawing.Color.Transparent
        Me.cmdExplodir.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdExplodir.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdExplodir.FlatAppearance.BorderSize = 0
        Me.cmdExplodir.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdExplodir.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdExplodir.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdExplodir.Image = CType(resources.GetObject("cmdExplodir.Image"), System.Drawing.Image)
        Me.cmdExplodir.Location = New System.Drawing.Point(760, 142)
        Me.cmdExplodir.Name = "cmdExplodir"
        Me.cmdExplodir.Size = New System.Drawing.Size(133, 23)
        Me.cmdExplodir.TabIndex = 0
        Me.cmdExplodir.UseVisualStyleBackColor = False
        '
        'cmdIniciar
        '
        Me.cmdIniciar.BackColor = System.Drawing.Color.Transparent
        Me.cmdIniciar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdIniciar.Enabled = False
        Me.cmdIniciar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdIniciar.FlatAppearance.BorderSize = 0
        Me.cmdIniciar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdIniciar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdIniciar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdIniciar.Image = CType(resources.GetObject("cmdIniciar.Image"), System.Drawing.Image)
        Me.cmdIniciar.Location = New System.Drawing.Point(18, 219)
        Me.cmdIniciar.Name = "cmdIniciar"
        Me.cmdIniciar.Size = New System.Drawing.Size(27, 23)
        Me.cmdIniciar.TabIndex = 0
        Me.cmdIniciar.UseVisualStyleBackColor = False
        '
        'cmdReport
        '
        Me.cmdReport.BackColor = System.Drawing.Color.Transparent
        Me.cmdReport.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdReport.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdReport.FlatAppearance.BorderSize = 0
        Me.cmdReport.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdReport.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdReport.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdReport.Image = CType(resources.GetObject("cmdReport.Image"), System.Drawing.Image)
        Me.cmdReport.Location = New System.Drawing.Point(10, 409)
        Me.cmdReport.Name = "cmdReport"
        Me.cmdReport.Size = New System.Drawing.Size(35, 58)
        Me.cmdReport.TabIndex = 2
        Me.cmdReport.UseVisualStyleBackColor = False
        '
        'cmdEncerrar
        '
        Me.cmdEncerrar.BackColor = System.Drawing.Color.Transparent
        Me.cmdEncerrar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdEncerrar.Enabled = False
        Me.cmdEncerrar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdEncerrar.FlatAppearance.BorderSize = 0
        Me.cmdEncerrar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdEncerrar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdEncerrar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdEncerrar.Image = CType(resources.GetObject("cmdEncerrar.Image"), System.Drawing.Image)
        Me.cmdEncerrar.Location = New System.Drawing.Point(18, 288)
        Me.cmdEncerrar.Name = "cmdEncerrar"
        Me.cmdEncerrar.Size = New System.Drawing.Size(27, 23)
        Me.cmdEncerrar.TabIndex = 0
        Me.cmdEncerrar.UseVisualStyleBackColor = False
        '
        'OrdemProducao
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Tile
        Me.ClientSize = New System.Drawing.Size(1215, 635)
        Me.ControlBox = False
        Me.Controls.Add(Me.fgApontamento)
        Me.Controls.Add(Me.cmdEtiqueta)
        Me.Controls.Add(Me.cmdApontar)
        Me.Controls.Add(Me.cmdExplodir)
        Me.Controls.Add(Me.cmdIniciar)
        Me.Controls.Add(Me.cmdReport)
        Me.Controls.Add(Me.cmdEncerrar)
        Me.Controls.Add(Me.DPOpNr)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.fgRecursos)
        Me.Controls.Add(Me.Notas)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "OrdemProducao"
        Me.Text = "Ordem de Produção"
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgRecursos, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgApontamento, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lbClose As Label
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents LineFocus As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents Notas As TextBox
    Friend WithEvents fgRecursos As DataGridView
    Friend WithEvents VisualFind As Label
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents DPOpNr As Label
    Friend WithEvents cmdIniciar As AGEForms.AGEButton
    Friend WithEvents cmdReport As AGEForms.AGEButton
    Friend WithEvents cmdEncerrar As AGEForms.AGEButton
    Friend WithEvents cmdExplodir As AGEForms.AGEButton
    Friend WithEvents cmdApontar As AGEForms.AGEButton
    Friend WithEvents cmdEtiqueta As AGEForms.AGEButton
    Friend WithEvents fgApontamento As DataGridView
End Class
