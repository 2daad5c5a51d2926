<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class UNFiscal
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
    'Ele pode ser modificado usando o Windows Form Designer.  
    'Não o modifique usando o editor de códigos.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.FGrade = New System.Windows.Forms.DataGridView()
        Me.NGrupoNr = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DGrupo = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.cmdIns = New AGE.AGEForms.AGEButton()
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).BeginInit()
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
        Me.FGrade.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.NGrupoNr, Me.DGrupo})
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.FGrade.DefaultCellStyle = DataGridViewCellStyle2
        Me.FGrade.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.FGrade.GridColor = System.Drawing.SystemColors.Control
        Me.FGrade.Location = New System.Drawing.Point(11, 83)
        Me.FGrade.MultiSelect = False
        Me.FGrade.Name = "FGrade"
        Me.FGrade.ReadOnly = True
        Me.FGrade.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        Me.FGrade.RowHeadersVisible = False
        Me.FGrade.RowHeadersWidth = 4
        Me.FGrade.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.FGrade.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.FGrade.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
        Me.FGrade.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.FGrade.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.FGrade.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.FGrade.Size = New System.Drawing.Size(478, 221)
        Me.FGrade.TabIndex = 3
        Me.FGrade.Tag = "2"
        '
        'NGrupoNr
        '
        Me.NGrupoNr.HeaderText = ""
        Me.NGrupoNr.Name = "NGrupoNr"
        Me.NGrupoNr.ReadOnly = True
        Me.NGrupoNr.Width = 91
        '
        'DGrupo
        '
        Me.DGrupo.HeaderText = ""
        Me.DGrupo.Name = "DGrupo"
        Me.DGrupo.ReadOnly = True
        Me.DGrupo.Width = 370
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(187, 159)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(126, 1)
        Me.LineFocus.TabIndex = 165
        Me.LineFocus.Visible = False
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(472, -2)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 166
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Location = New System.Drawing.Point(-3, 2)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(437, 30)
        Me.lbCaption.TabIndex = 0
        '
        'cmdIns
        '
        Me.cmdIns.BackColor = System.Drawing.Color.White
        Me.cmdIns.BackgroundImage = Global.AGE.My.Resources.Resources.InsGreen
        Me.cmdIns.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.cmdIns.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdIns.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.cmdIns.FlatAppearance.BorderSize = 0
        Me.cmdIns.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.Control
        Me.cmdIns.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.cmdIns.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmdIns.Location = New System.Drawing.Point(448, 46)
        Me.cmdIns.Name = "cmdIns"
        Me.cmdIns.Size = New System.Drawing.Size(18, 20)
        Me.cmdIns.TabIndex = 0
        Me.cmdIns.UseVisualStyleBackColor = False
        '
        'UNFiscal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(500, 318)
        Me.Controls.Add(Me.cmdIns)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.FGrade)
        Me.Controls.Add(Me.lbCaption)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "UNFiscal"
        Me.Text = "Unidade Fiscal"
        CType(Me.FGrade, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents FGrade As DataGridView
    Friend WithEvents NGrupoNr As DataGridViewTextBoxColumn
    Friend WithEvents DGrupo As DataGridViewTextBoxColumn
    Friend WithEvents LineFocus As Label
    Friend WithEvents lbClose As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents cmdIns As AGEForms.AGEButton
End Class
