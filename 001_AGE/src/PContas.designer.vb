<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class PContas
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PContas))
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.TMConta = New System.Windows.Forms.TextBox()
        Me.Nivelx = New System.Windows.Forms.TextBox()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.VisualFind = New System.Windows.Forms.Label()
        Me.Plano = New System.Windows.Forms.TextBox()
        Me.ContaContabil = New System.Windows.Forms.TextBox()
        Me.cmdExportar = New AGE.AGEForms.AGEButton()
        Me.cmdGravar = New AGE.AGEForms.AGEButton()
        Me.RecPag = New System.Windows.Forms.TextBox()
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
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
        Me.FGrade.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.FGrade.BackgroundColor = System.Drawing.Color.White
        Me.FGrade.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FGrade.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        Me.FGrade.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.FGrade.ColumnHeadersVisible = False
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle2
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(11, 191)
        Me.FGrade.Margin = New System.Windows.Forms.Padding(4)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.ReadOnly = True
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidth = 4
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(885, 479)
        Me.FGrade.TabIndex = 17
        Me.FGrade.Tag = "2"
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.DodgerBlue
        Me.LineFocus.Location = New System.Drawing.Point(399, 139)
        Me.LineFocus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(168, 1)
        Me.LineFocus.TabIndex = 111
        Me.LineFocus.Visible = False
        '
        'TMConta
        '
        Me.TMConta.AutoCompleteCustomSource.AddRange(New String() {"", "integer", "integer", "", "", "0", "0"})
        Me.TMConta.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TMConta.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TMConta.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.TMConta.Location = New System.Drawing.Point(7, 84)
        Me.TMConta.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.TMConta.MaxLength = 1
        Me.TMConta.Name = "TMConta"
        Me.TMConta.Size = New System.Drawing.Size(20, 16)
        Me.TMConta.TabIndex = 0
        Me.TMConta.TabStop = False
        Me.TMConta.Tag = ""
        Me.TMConta.Text = "1"
        Me.TMConta.Visible = False
        '
        'Nivelx
        '
        Me.Nivelx.AutoCompleteCustomSource.AddRange(New String() {"", "integer", "integer", "", "", "0", "0"})
        Me.Nivelx.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.Nivelx.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Nivelx.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Nivelx.Location = New System.Drawing.Point(28, 84)
        Me.Nivelx.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Nivelx.MaxLength = 1
        Me.Nivelx.Name = "Nivelx"
        Me.Nivelx.Size = New System.Drawing.Size(20, 16)
        Me.Nivelx.TabIndex = 0
        Me.Nivelx.TabStop = False
        Me.Nivelx.Tag = ""
        Me.Nivelx.Text = "1"
        Me.Nivelx.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(868, 2)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(30, 30)
        Me.lbClose.TabIndex = 163
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle4.BackColor = System.Drawing.Color.Green
        DataGridViewCellStyle4.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle4.SelectionBackColor = System.Drawing.Color.Green
        DataGridViewCellStyle4.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle4
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle5.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle5.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle5.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle5.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle5.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle5.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle5.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle5
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle6.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle6.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle6.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle6
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(53, 206)
        Me.fgBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.ReadOnly = True
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle7.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle7.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle7.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle7.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle7.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle7.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle7
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle8.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle8.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle8.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle8.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle8
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(340, 302)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 169
        Me.fgBrowse.TabStop = False
        Me.fgBrowse.Tag = "2"
        Me.fgBrowse.Visible = False
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(4, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(447, 30)
        Me.lbCaption.TabIndex = 0
        '
        'VisualFind
        '
        Me.VisualFind.BackColor = System.Drawing.Color.White
        Me.VisualFind.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VisualFind.Image = CType(resources.GetObject("VisualFind.Image"), System.Drawing.Image)
        Me.VisualFind.Location = New System.Drawing.Point(731, 7)
        Me.VisualFind.Name = "VisualFind"
        Me.VisualFind.Size = New System.Drawing.Size(20, 18)
        Me.VisualFind.TabIndex = 0
        Me.VisualFind.Visible = False
        '
        'Plano
        '
        Me.Plano.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.Plano.BackColor = System.Drawing.SystemColors.Window
        Me.Plano.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Plano.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.Plano.Location = New System.Drawing.Point(7, 52)
        Me.Plano.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.Plano.MaxLength = 5
        Me.Plano.Name = "Plano"
        Me.Plano.Size = New System.Drawing.Size(51, 16)
        Me.Plano.TabIndex = 0
        Me.Plano.Visible = False
        '
        'ContaContabil
        '
        Me.ContaContabil.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.ContaContabil.BackColor = System.Drawing.SystemColors.Window
        Me.ContaContabil.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ContaContabil.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!)
        Me.ContaContabil.Location = New System.Drawing.Point(145, 53)
        Me.ContaContabil.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.ContaContabil.MaxLength = 15
        Me.ContaContabil.Name = "ContaContabil"
        Me.ContaContabil.Size = New System.Drawing.Size(217, 16)
        Me.ContaContabil.TabIndex = 21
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
        Me.cmdExportar.Location = New System.Drawing.Point(792, 12)
        Me.cmdExportar.Name = "cmdExportar"
        Me.cmdExportar.Size = New System.Drawing.Size(22, 23)
        Me.cmdExportar.TabIndex = 170
        Me.cmdExportar.UseVisualStyleBackColor = False
        '
        'cmdGravar
        '
        Me.cmdGravar.BackColor = System.Drawing.Color.Transparent
        Me.cmdGravar.BackgroundImage = My.Resources.Resources.InsGreen
        Me.cmdGravar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdGravar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdGravar.FlatAppearance.BorderColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatAppearance.BorderSize = 0
        Me.cmdGravar.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatAppearance.MouseOverBackColor = System.Drawing.SystemColors.Control
        Me.cmdGravar.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdGravar.Location = New System.Drawing.Point(846, 150)
        Me.cmdGravar.Name = "cmdGravar"
        Me.cmdGravar.Size = New System.Drawing.Size(25, 20)
        Me.cmdGravar.TabIndex = 0
        Me.cmdGravar.UseVisualStyleBackColor = False
        '
        'RecPag
        '
        Me.RecPag.AutoCompleteCustomSource.AddRange(New String() {"", "integer", "integer", "", "", "0", "0"})
        Me.RecPag.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.RecPag.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.RecPag.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.RecPag.Location = New System.Drawing.Point(7, 108)
        Me.RecPag.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
        Me.RecPag.MaxLength = 1
        Me.RecPag.Name = "RecPag"
        Me.RecPag.Size = New System.Drawing.Size(20, 16)
        Me.RecPag.TabIndex = 0
        Me.RecPag.TabStop = False
        Me.RecPag.Tag = ""
        Me.RecPag.Text = "1"
        Me.RecPag.Visible = False
        '
        'PContas
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(907, 782)
        Me.Controls.Add(Me.RecPag)
        Me.Controls.Add(Me.cmdExportar)
        Me.Controls.Add(Me.cmdGravar)
        Me.Controls.Add(Me.VisualFind)
        Me.Controls.Add(Me.fgBrowse)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.TMConta)
        Me.Controls.Add(Me.Nivelx)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.ContaContabil)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.Plano)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.KeyPreview = True
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "PContas"
        Me.Text = "Plano de Contas"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents FGrade As DataGridView
    Friend WithEvents LineFocus As Label
    Friend WithEvents TMConta As TextBox
    Friend WithEvents Nivelx As TextBox
    Friend WithEvents lbClose As Label
    Friend WithEvents fgBrowse As DataGridView
    Friend WithEvents lbCaption As Label
    Friend WithEvents VisualFind As Label
    Friend WithEvents cmdGravar As AGE.AGEForms.AGEButton
    Friend WithEvents cmdExportar As AGE.AGEForms.AGEButton
    Friend WithEvents Plano As TextBox
    Friend WithEvents ContaContabil As TextBox
    Friend WithEvents RecPag As TextBox
End Class
