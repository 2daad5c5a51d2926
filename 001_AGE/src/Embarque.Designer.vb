<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class Embarque
    Inherits System.Windows.Forms.Form

    'Descartar substituições de formulário para limpar a lista de componentes.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle135 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle136 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle137 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle138 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle139 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle140 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle141 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Embarque))
        Dim cBlendItems3 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Dim cBlendItems4 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Dim cBlendItems5 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Dim DataGridViewCellStyle142 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle143 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle144 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle145 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle146 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim cBlendItems6 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Dim cBlendItems7 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.cmdEmbarcar = New CButtonLib.CButton()
        Me.cmdPedidos = New CButtonLib.CButton()
        Me.cmdEstoque = New CButtonLib.CButton()
        Me.GRItens = New System.Windows.Forms.DataGridView()
        Me.cmdEstoqueMV = New CButtonLib.CButton()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.cmdLote = New CButtonLib.CButton()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.GRItens, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(782, 7)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(28, 30)
        Me.lbClose.TabIndex = 0
        '
        'FGrade
        '
        Me.FGrade.AllowUserToAddRows = False
        Me.FGrade.AllowUserToDeleteRows = False
        Me.FGrade.AllowUserToResizeColumns = False
        Me.FGrade.AllowUserToResizeRows = False
        DataGridViewCellStyle135.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle135.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle135.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle135.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle135
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle136.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle136.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle136.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle136.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle136.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle136.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle136.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle136
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(43, 108)
        Me.FGrade.Margin = New System.Windows.Forms.Padding(4)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle137.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle137.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle137.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle137.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle137
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(198, 255)
        Me.FGrade.TabIndex = 0
        Me.FGrade.Tag = "2"
        Me.FGrade.Visible = False
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle138.BackColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle138
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle139.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle139.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle139.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle139.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle139.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle139.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle139.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle139
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(399, 108)
        Me.fgBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle140.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle140.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle140.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle140.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle140.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle140.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle140.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle140
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle141.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle141
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(201, 300)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 0
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(455, 44)
        Me.LineFocus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(168, 1)
        Me.LineFocus.TabIndex = 0
        Me.LineFocus.Visible = False
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(13, 27)
        Me.VisualFind.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(20, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'cmdEmbarcar
        '
        Me.cmdEmbarcar.BackColor = System.Drawing.Color.Transparent
        Me.cmdEmbarcar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdEmbarcar.BorderColor = System.Drawing.Color.DarkGray
        cBlendItems3.iColor = New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))}
        cBlendItems3.iPoint = New Single() {0.0!, 0.6!, 1.0!}
        Me.cmdEmbarcar.ColorFillBlend = cBlendItems3
        Me.cmdEmbarcar.Corners.All = CType(5, Short)
        Me.cmdEmbarcar.Corners.LowerLeft = CType(5, Short)
        Me.cmdEmbarcar.Corners.LowerRight = CType(5, Short)
        Me.cmdEmbarcar.Corners.UpperLeft = CType(5, Short)
        Me.cmdEmbarcar.Corners.UpperRight = CType(5, Short)
        Me.cmdEmbarcar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdEmbarcar.DesignerSelected = False
        Me.cmdEmbarcar.FocalPoints.CenterPtX = 0.75!
        Me.cmdEmbarcar.FocalPoints.CenterPtY = 0.75!
        Me.cmdEmbarcar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEmbarcar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdEmbarcar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEmbarcar.ImageIndex = 0
        Me.cmdEmbarcar.ImageSize = New System.Drawing.Size(190, 27)
        Me.cmdEmbarcar.Location = New System.Drawing.Point(264, 449)
        Me.cmdEmbarcar.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdEmbarcar.Name = "cmdEmbarcar"
        Me.cmdEmbarcar.ShowFocus = CType(2, CButtonLib.CButton.eFocus)
        Me.cmdEmbarcar.SideImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.cmdEmbarcar.SideImageSize = New System.Drawing.Size(0, 0)
        Me.cmdEmbarcar.Size = New System.Drawing.Size(260, 33)
        Me.cmdEmbarcar.TabIndex = 0
        Me.cmdEmbarcar.Text = "Embarcar Mercadoria"
        Me.cmdEmbarcar.TextMargin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.cmdEmbarcar.TextShadow = System.Drawing.Color.White
        Me.cmdEmbarcar.TextShadowShow = False
        Me.cmdEmbarcar.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault
        '
        'cmdPedidos
        '
        Me.cmdPedidos.BackColor = System.Drawing.Color.Transparent
        Me.cmdPedidos.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdPedidos.BorderColor = System.Drawing.Color.DarkGray
        cBlendItems4.iColor = New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))}
        cBlendItems4.iPoint = New Single() {0.0!, 0.6!, 1.0!}
        Me.cmdPedidos.ColorFillBlend = cBlendItems4
        Me.cmdPedidos.Corners.All = CType(5, Short)
        Me.cmdPedidos.Corners.LowerLeft = CType(5, Short)
        Me.cmdPedidos.Corners.LowerRight = CType(5, Short)
        Me.cmdPedidos.Corners.UpperLeft = CType(5, Short)
        Me.cmdPedidos.Corners.UpperRight = CType(5, Short)
        Me.cmdPedidos.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdPedidos.DesignerSelected = False
        Me.cmdPedidos.FocalPoints.CenterPtX = 0.75!
        Me.cmdPedidos.FocalPoints.CenterPtY = 0.75!
        Me.cmdPedidos.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdPedidos.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdPedidos.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdPedidos.ImageIndex = 0
        Me.cmdPedidos.ImageSize = New System.Drawing.Size(190, 27)
        Me.cmdPedidos.Location = New System.Drawing.Point(9, 409)
        Me.cmdPedidos.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdPedidos.Name = "cmdPedidos"
        Me.cmdPedidos.ShowFocus = CType(2, CButtonLib.CButton.eFocus)
        Me.cmdPedidos.SideImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.cmdPedidos.SideImageSize = New System.Drawing.Size(0, 0)
        Me.cmdPedidos.Size = New System.Drawing.Size(195, 33)
        Me.cmdPedidos.TabIndex = 0
        Me.cmdPedidos.Text = "Visualizar Pedidos"
        Me.cmdPedidos.TextMargin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.cmdPedidos.TextShadow = System.Drawing.Color.White
        Me.cmdPedidos.TextShadowShow = False
        Me.cmdPedidos.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault
        '
        'cmdEstoque
        '
        Me.cmdEstoque.BackColor = System.Drawing.Color.Transparent
        Me.cmdEstoque.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdEstoque.BorderColor = System.Drawing.Color.DarkGray
        cBlendItems5.iColor = New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))}
        cBlendItems5.iPoint = New Single() {0.0!, 0.6!, 1.0!}
        Me.cmdEstoque.ColorFillBlend = cBlendItems5
        Me.cmdEstoque.Corners.All = CType(5, Short)
        Me.cmdEstoque.Corners.LowerLeft = CType(5, Short)
        Me.cmdEstoque.Corners.LowerRight = CType(5, Short)
        Me.cmdEstoque.Corners.UpperLeft = CType(5, Short)
        Me.cmdEstoque.Corners.UpperRight = CType(5, Short)
        Me.cmdEstoque.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdEstoque.DesignerSelected = False
        Me.cmdEstoque.FocalPoints.CenterPtX = 0.75!
        Me.cmdEstoque.FocalPoints.CenterPtY = 0.75!
        Me.cmdEstoque.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEstoque.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdEstoque.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEstoque.ImageIndex = 0
        Me.cmdEstoque.ImageSize = New System.Drawing.Size(190, 27)
        Me.cmdEstoque.Location = New System.Drawing.Point(-4, 450)
        Me.cmdEstoque.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdEstoque.Name = "cmdEstoque"
        Me.cmdEstoque.ShowFocus = CType(2, CButtonLib.CButton.eFocus)
        Me.cmdEstoque.SideImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.cmdEstoque.SideImageSize = New System.Drawing.Size(0, 0)
        Me.cmdEstoque.Size = New System.Drawing.Size(245, 33)
        Me.cmdEstoque.TabIndex = 0
        Me.cmdEstoque.Text = "Validar Estoque"
        Me.cmdEstoque.TextMargin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.cmdEstoque.TextShadow = System.Drawing.Color.White
        Me.cmdEstoque.TextShadowShow = False
        Me.cmdEstoque.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault
        '
        'GRItens
        '
        Me.GRItens.AllowUserToAddRows = False
        Me.GRItens.AllowUserToDeleteRows = False
        Me.GRItens.AllowUserToResizeColumns = False
        Me.GRItens.AllowUserToResizeRows = False
        DataGridViewCellStyle142.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle142.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle142.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle142.SelectionForeColor = System.Drawing.Color.White
        Me.GRItens.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle142
        Me.GRItens.BackgroundColor = System.Drawing.Color.White
        Me.GRItens.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.GRItens.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle143.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle143.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle143.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle143.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle143.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle143.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle143.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.GRItens.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle143
        Me.GRItens.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle144.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle144.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle144.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle144.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle144.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle144.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle144.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.GRItens.DefaultCellStyle = DataGridViewCellStyle144
        Me.GRItens.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.GRItens.GridColor = System.Drawing.SystemColors.Control
        Me.GRItens.Location = New System.Drawing.Point(249, 108)
        Me.GRItens.Margin = New System.Windows.Forms.Padding(4)
        Me.GRItens.MultiSelect = False
        Me.GRItens.Name = "GRItens"
        Me.GRItens.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle145.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle145.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle145.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle145.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle145.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle145.SelectionForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle145.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.GRItens.RowHeadersDefaultCellStyle = DataGridViewCellStyle145
        Me.GRItens.RowHeadersVisible = False
        Me.GRItens.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle146.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle146.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle146.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle146.SelectionForeColor = System.Drawing.Color.Black
        Me.GRItens.RowsDefaultCellStyle = DataGridViewCellStyle146
        Me.GRItens.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.GRItens.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.GRItens.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.GRItens.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.GRItens.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.GRItens.Size = New System.Drawing.Size(151, 255)
        Me.GRItens.TabIndex = 0
        Me.GRItens.Tag = "2"
        Me.GRItens.Visible = False
        '
        'cmdEstoqueMV
        '
        Me.cmdEstoqueMV.BackColor = System.Drawing.Color.Transparent
        Me.cmdEstoqueMV.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdEstoqueMV.BorderColor = System.Drawing.Color.DarkGray
        cBlendItems6.iColor = New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))}
        cBlendItems6.iPoint = New Single() {0.0!, 0.6!, 1.0!}
        Me.cmdEstoqueMV.ColorFillBlend = cBlendItems6
        Me.cmdEstoqueMV.Corners.All = CType(5, Short)
        Me.cmdEstoqueMV.Corners.LowerLeft = CType(5, Short)
        Me.cmdEstoqueMV.Corners.LowerRight = CType(5, Short)
        Me.cmdEstoqueMV.Corners.UpperLeft = CType(5, Short)
        Me.cmdEstoqueMV.Corners.UpperRight = CType(5, Short)
        Me.cmdEstoqueMV.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdEstoqueMV.DesignerSelected = False
        Me.cmdEstoqueMV.FocalPoints.CenterPtX = 0.75!
        Me.cmdEstoqueMV.FocalPoints.CenterPtY = 0.75!
        Me.cmdEstoqueMV.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdEstoqueMV.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdEstoqueMV.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdEstoqueMV.ImageIndex = 0
        Me.cmdEstoqueMV.ImageSize = New System.Drawing.Size(190, 27)
        Me.cmdEstoqueMV.Location = New System.Drawing.Point(212, 409)
        Me.cmdEstoqueMV.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdEstoqueMV.Name = "cmdEstoqueMV"
        Me.cmdEstoqueMV.ShowFocus = CType(2, CButtonLib.CButton.eFocus)
        Me.cmdEstoqueMV.SideImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.cmdEstoqueMV.SideImageSize = New System.Drawing.Size(0, 0)
        Me.cmdEstoqueMV.Size = New System.Drawing.Size(169, 33)
        Me.cmdEstoqueMV.TabIndex = 0
        Me.cmdEstoqueMV.Text = "Movimentar Estoque"
        Me.cmdEstoqueMV.TextMargin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.cmdEstoqueMV.TextShadow = System.Drawing.Color.White
        Me.cmdEstoqueMV.TextShadowShow = False
        Me.cmdEstoqueMV.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(207, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(401, 30)
        Me.lbCaption.TabIndex = 0
        '
        'cmdLote
        '
        Me.cmdLote.BackColor = System.Drawing.Color.Transparent
        Me.cmdLote.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdLote.BorderColor = System.Drawing.Color.DarkGray
        cBlendItems7.iColor = New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))}
        cBlendItems7.iPoint = New Single() {0.0!, 0.6!, 1.0!}
        Me.cmdLote.ColorFillBlend = cBlendItems7
        Me.cmdLote.Corners.All = CType(5, Short)
        Me.cmdLote.Corners.LowerLeft = CType(5, Short)
        Me.cmdLote.Corners.LowerRight = CType(5, Short)
        Me.cmdLote.Corners.UpperLeft = CType(5, Short)
        Me.cmdLote.Corners.UpperRight = CType(5, Short)
        Me.cmdLote.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdLote.DesignerSelected = True
        Me.cmdLote.FocalPoints.CenterPtX = 0.75!
        Me.cmdLote.FocalPoints.CenterPtY = 0.75!
        Me.cmdLote.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdLote.ForeColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdLote.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdLote.ImageIndex = 0
        Me.cmdLote.ImageSize = New System.Drawing.Size(190, 27)
        Me.cmdLote.Location = New System.Drawing.Point(399, 409)
        Me.cmdLote.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdLote.Name = "cmdLote"
        Me.cmdLote.ShowFocus = CType(2, CButtonLib.CButton.eFocus)
        Me.cmdLote.SideImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.cmdLote.SideImageSize = New System.Drawing.Size(0, 0)
        Me.cmdLote.Size = New System.Drawing.Size(260, 33)
        Me.cmdLote.TabIndex = 0
        Me.cmdLote.Text = "Informar Lotes"
        Me.cmdLote.TextMargin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.cmdLote.TextShadow = System.Drawing.Color.White
        Me.cmdLote.TextShadowShow = False
        Me.cmdLote.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault
        '
        'Embarque
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(842, 497)
        Me.Controls.Add(Me.cmdLote)
        Me.Controls.Add(Me.cmdEstoqueMV)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.GRItens)
        Me.Controls.Add(Me.cmdEstoque)
        Me.Controls.Add(Me.cmdPedidos)
        Me.Controls.Add(Me.cmdEmbarcar)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "Embarque"
        Me.Text = "Embarque de Mercadoria"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.GRItens, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lbClose As Label
    Friend WithEvents FGrade As DataGridView
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents LineFocus As Label
    Friend WithEvents VisualFind As Label
    Friend WithEvents cmdEmbarcar As CButtonLib.CButton
    Friend WithEvents cmdPedidos As CButtonLib.CButton
    Friend WithEvents cmdEstoque As CButtonLib.CButton
    Friend WithEvents GRItens As DataGridView
    Friend WithEvents cmdEstoqueMV As CButtonLib.CButton
    Friend WithEvents lbCaption As Label
    Friend WithEvents cmdLote As CButtonLib.CButton
End Class
