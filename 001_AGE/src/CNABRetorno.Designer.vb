<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CNABRetorno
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
        Me.components = New System.ComponentModel.Container()
        Dim DataGridViewCellStyle38 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle39 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle40 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle41 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle42 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle43 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle44 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle45 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CNABRetorno))
        Dim cBlendItems14 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.DirArqRet = New System.Windows.Forms.TextBox()
        Me.cmdBaixar = New CButtonLib.CButton()
        Me.OperacaoTP = New System.Windows.Forms.TextBox()
        Me.ContaContabilNr = New System.Windows.Forms.TextBox()
        Me.CompensadaTR = New System.Windows.Forms.TextBox()
        Me.FormaPagtoTR = New System.Windows.Forms.TextBox()
        Me.OperacaoTR = New System.Windows.Forms.TextBox()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.VisualFind = New System.Windows.Forms.Label()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(962, 1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(28, 30)
        Me.lbClose.TabIndex = 0
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle38.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle38.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle38.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle38.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle38
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle39.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle39.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle39.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle39.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle39.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle39.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle39.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle39
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle40.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle40.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle40.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle40.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle40.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle40.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle40.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle40
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(355, 291)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle41.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle41.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle41.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle41.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle41.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle41.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle41.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle41
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle42.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle42.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle42.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle42.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle42
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(151, 244)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 262
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(234, 195)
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
        DataGridViewCellStyle43.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle43.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle43.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle43.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle43
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle44.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle44.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle44.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle44.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle44.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle44.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle44.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle44
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditOnEnter
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(2, 109)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle45.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle45.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle45.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle45.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle45
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.FGrade.Size = New System.Drawing.Size(926, 370)
        Me.FGrade.TabIndex = 267
        Me.FGrade.Tag = "302"
        Me.FGrade.Visible = False
        '
        'DirArqRet
        '
        Me.DirArqRet.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.DirArqRet.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.DirArqRet.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DirArqRet.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DirArqRet.Location = New System.Drawing.Point(660, 25)
        Me.DirArqRet.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.DirArqRet.MaxLength = 19
        Me.DirArqRet.Name = "DirArqRet"
        Me.DirArqRet.Size = New System.Drawing.Size(114, 16)
        Me.DirArqRet.TabIndex = 0
        Me.DirArqRet.Tag = ""
        Me.DirArqRet.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.DirArqRet.Visible = False
        '
        'cmdBaixar
        '
        Me.cmdBaixar.BackColor = System.Drawing.Color.Transparent
        Me.cmdBaixar.BackgroundImage = CType(resources.GetObject("cmdBaixar.BackgroundImage"), System.Drawing.Image)
        Me.cmdBaixar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdBaixar.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdBaixar.BorderShow = False
        cBlendItems14.iColor = New System.Drawing.Color() {System.Drawing.Color.Transparent, System.Drawing.Color.Transparent, System.Drawing.Color.Transparent}
        cBlendItems14.iPoint = New Single() {0.0!, 0.5!, 1.0!}
        Me.cmdBaixar.ColorFillBlend = cBlendItems14
        Me.cmdBaixar.ColorFillSolid = System.Drawing.Color.Transparent
        Me.cmdBaixar.Corners.All = CType(5, Short)
        Me.cmdBaixar.Corners.LowerLeft = CType(5, Short)
        Me.cmdBaixar.Corners.LowerRight = CType(5, Short)
        Me.cmdBaixar.Corners.UpperLeft = CType(5, Short)
        Me.cmdBaixar.Corners.UpperRight = CType(5, Short)
        Me.cmdBaixar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdBaixar.DesignerSelected = False
        Me.cmdBaixar.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Bold)
        Me.cmdBaixar.ForeColor = System.Drawing.Color.Gainsboro
        Me.cmdBaixar.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.cmdBaixar.ImageIndex = 0
        Me.cmdBaixar.ImageSize = New System.Drawing.Size(32, 32)
        Me.cmdBaixar.Location = New System.Drawing.Point(900, 581)
        Me.cmdBaixar.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdBaixar.Name = "cmdBaixar"
        Me.cmdBaixar.ShowFocus = CType(2, CButtonLib.CButton.eFocus)
        Me.cmdBaixar.SideImageAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdBaixar.SideImageSize = New System.Drawing.Size(30, 28)
        Me.cmdBaixar.Size = New System.Drawing.Size(70, 54)
        Me.cmdBaixar.TabIndex = 0
        Me.cmdBaixar.Text = ""
        Me.cmdBaixar.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        Me.cmdBaixar.TextMargin = New System.Windows.Forms.Padding(0)
        Me.cmdBaixar.TextShadow = System.Drawing.Color.DarkBlue
        Me.cmdBaixar.TextShadowShow = False
        '
        'OperacaoTP
        '
        Me.OperacaoTP.AutoCompleteCustomSource.AddRange(New String() {"Nome", "String", "String", "", "", "1", "0", "", ""})
        Me.OperacaoTP.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.OperacaoTP.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.OperacaoTP.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OperacaoTP.Location = New System.Drawing.Point(413, 15)
        Me.OperacaoTP.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.OperacaoTP.MaxLength = 30
        Me.OperacaoTP.Name = "OperacaoTP"
        Me.OperacaoTP.Size = New System.Drawing.Size(25, 16)
        Me.OperacaoTP.TabIndex = 0
        Me.OperacaoTP.Tag = "<row nullvalue=""1""/>"
        Me.OperacaoTP.Visible = False
        '
        'ContaContabilNr
        '
        Me.ContaContabilNr.AutoCompleteCustomSource.AddRange(New String() {"Nome", "String", "String", "", "", "1", "0", "", ""})
        Me.ContaContabilNr.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ContaContabilNr.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ContaContabilNr.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ContaContabilNr.Location = New System.Drawing.Point(203, 91)
        Me.ContaContabilNr.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ContaContabilNr.MaxLength = 30
        Me.ContaContabilNr.Name = "ContaContabilNr"
        Me.ContaContabilNr.Size = New System.Drawing.Size(25, 16)
        Me.ContaContabilNr.TabIndex = 0
        '
        'CompensadaTR
        '
        Me.CompensadaTR.AutoCompleteCustomSource.AddRange(New String() {"Nome", "String", "String", "", "", "1", "0", "", ""})
        Me.CompensadaTR.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.CompensadaTR.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CompensadaTR.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CompensadaTR.Location = New System.Drawing.Point(237, 91)
        Me.CompensadaTR.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.CompensadaTR.MaxLength = 30
        Me.CompensadaTR.Name = "CompensadaTR"
        Me.CompensadaTR.Size = New System.Drawing.Size(25, 16)
        Me.CompensadaTR.TabIndex = 0
        '
        'FormaPagtoTR
        '
        Me.FormaPagtoTR.AutoCompleteCustomSource.AddRange(New String() {"Nome", "String", "String", "", "", "1", "0", "", ""})
        Me.FormaPagtoTR.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.FormaPagtoTR.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FormaPagtoTR.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormaPagtoTR.Location = New System.Drawing.Point(237, 71)
        Me.FormaPagtoTR.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.FormaPagtoTR.MaxLength = 30
        Me.FormaPagtoTR.Name = "FormaPagtoTR"
        Me.FormaPagtoTR.Size = New System.Drawing.Size(25, 16)
        Me.FormaPagtoTR.TabIndex = 0
        '
        'OperacaoTR
        '
        Me.OperacaoTR.AutoCompleteCustomSource.AddRange(New String() {"Nome", "String", "String", "", "", "1", "0", "", ""})
        Me.OperacaoTR.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.OperacaoTR.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.OperacaoTR.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.OperacaoTR.Location = New System.Drawing.Point(237, 52)
        Me.OperacaoTR.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.OperacaoTR.MaxLength = 30
        Me.OperacaoTR.Name = "OperacaoTR"
        Me.OperacaoTR.Size = New System.Drawing.Size(25, 16)
        Me.OperacaoTR.TabIndex = 0
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Location = New System.Drawing.Point(6, 4)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(409, 30)
        Me.lbCaption.TabIndex = 0
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(840, 16)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(16, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'CNABRetorno
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Tile
        Me.ClientSize = New System.Drawing.Size(1215, 635)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.ContaContabilNr)
        Me.Controls.Add(Me.CompensadaTR)
        Me.Controls.Add(Me.FormaPagtoTR)
        Me.Controls.Add(Me.OperacaoTR)
        Me.Controls.Add(Me.OperacaoTP)
        Me.Controls.Add(Me.DirArqRet)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.cmdBaixar)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.Color.Black
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Name = "CNABRetorno"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "CNAB - Retorno"
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lbClose As System.Windows.Forms.Label
    Friend WithEvents cmdBaixar As CButtonLib.CButton
    Friend WithEvents fgBrowse As System.Windows.Forms.DataGridView
    Friend WithEvents LineFocus As System.Windows.Forms.Label
    Friend WithEvents FGrade As System.Windows.Forms.DataGridView
    Friend WithEvents DirArqRet As System.Windows.Forms.TextBox
    Friend WithEvents OperacaoTP As System.Windows.Forms.TextBox
    Friend WithEvents ContaContabilNr As System.Windows.Forms.TextBox
    Friend WithEvents CompensadaTR As System.Windows.Forms.TextBox
    Friend WithEvents FormaPagtoTR As System.Windows.Forms.TextBox
    Friend WithEvents OperacaoTR As System.Windows.Forms.TextBox
    Friend WithEvents lbCaption As System.Windows.Forms.Label
    Friend WithEvents VisualFind As System.Windows.Forms.Label
End Class
