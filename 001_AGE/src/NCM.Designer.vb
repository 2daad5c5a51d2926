<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NCM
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
    Dim DataGridViewCellStyle6 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Dim DataGridViewCellStyle7 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
    Me.fgBrowse = New System.Windows.Forms.DataGridView()
    Me.lbClose = New System.Windows.Forms.Label()
    Me.LineFocus = New System.Windows.Forms.Label()
    Me.lbCaption = New System.Windows.Forms.Label()
    CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'fgBrowse
    '
    Me.fgBrowse.AllowUserToAddRows = False
    Me.fgBrowse.AllowUserToResizeColumns = False
    Me.fgBrowse.AllowUserToResizeRows = False
    DataGridViewCellStyle1.BackColor = System.Drawing.Color.Green
    DataGridViewCellStyle1.ForeColor = System.Drawing.Color.Black
    DataGridViewCellStyle1.SelectionBackColor = System.Drawing.Color.Green
    DataGridViewCellStyle1.SelectionForeColor = System.Drawing.Color.White
    Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
    Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
    Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.fgBrowse.CausesValidation = False
    Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
    DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle2.BackColor = System.Drawing.Color.Red
    DataGridViewCellStyle2.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
    DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
    Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
    Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
    DataGridViewCellStyle3.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle3.BackColor = System.Drawing.Color.White
    DataGridViewCellStyle3.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle3.ForeColor = System.Drawing.Color.Black
    DataGridViewCellStyle3.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
    DataGridViewCellStyle3.SelectionForeColor = System.Drawing.Color.Black
    DataGridViewCellStyle3.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
    Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle3
    Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
    Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
    Me.fgBrowse.Location = New System.Drawing.Point(113, 36)
    Me.fgBrowse.Margin = New System.Windows.Forms.Padding(4)
    Me.fgBrowse.Name = "fgBrowse"
    Me.fgBrowse.ReadOnly = True
    Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
    DataGridViewCellStyle6.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
    DataGridViewCellStyle6.BackColor = System.Drawing.Color.Red
    DataGridViewCellStyle6.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle6.ForeColor = System.Drawing.SystemColors.WindowText
    DataGridViewCellStyle6.SelectionBackColor = System.Drawing.SystemColors.Highlight
    DataGridViewCellStyle6.SelectionForeColor = System.Drawing.SystemColors.HighlightText
    DataGridViewCellStyle6.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
    Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle6
    Me.fgBrowse.RowHeadersVisible = False
    Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
    DataGridViewCellStyle7.BackColor = System.Drawing.Color.White
    DataGridViewCellStyle7.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    DataGridViewCellStyle7.ForeColor = System.Drawing.Color.Black
    DataGridViewCellStyle7.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
    DataGridViewCellStyle7.SelectionForeColor = System.Drawing.Color.Black
    Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle7
    Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
    Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
    Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(163, Byte), Integer), CType(CType(199, Byte), Integer), CType(CType(163, Byte), Integer))
    Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
    Me.fgBrowse.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
    Me.fgBrowse.Size = New System.Drawing.Size(223, 78)
    Me.fgBrowse.StandardTab = True
    Me.fgBrowse.TabIndex = 65
    Me.fgBrowse.TabStop = False
    Me.fgBrowse.Tag = "2"
    Me.fgBrowse.Visible = False
    '
    'lbClose
    '
    Me.lbClose.BackColor = System.Drawing.Color.Transparent
    Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lbClose.Location = New System.Drawing.Point(659, 1)
    Me.lbClose.Name = "lbClose"
    Me.lbClose.Size = New System.Drawing.Size(30, 30)
    Me.lbClose.TabIndex = 66
    '
    'LineFocus
    '
    Me.LineFocus.BackColor = System.Drawing.Color.Red
    Me.LineFocus.ForeColor = System.Drawing.Color.Black
    Me.LineFocus.Location = New System.Drawing.Point(272, 101)
    Me.LineFocus.Margin = New System.Windows.Forms.Padding(4, 0, 4, 0)
    Me.LineFocus.Name = "LineFocus"
    Me.LineFocus.Size = New System.Drawing.Size(168, 1)
    Me.LineFocus.TabIndex = 149
    Me.LineFocus.Visible = False
    '
    'lbCaption
    '
    Me.lbCaption.BackColor = System.Drawing.Color.Transparent
    Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
    Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 14.75!)
    Me.lbCaption.ForeColor = System.Drawing.Color.White
    Me.lbCaption.Location = New System.Drawing.Point(76, 2)
    Me.lbCaption.Name = "lbCaption"
    Me.lbCaption.Size = New System.Drawing.Size(401, 30)
    Me.lbCaption.TabIndex = 0
    '
    'NCM
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
    Me.ClientSize = New System.Drawing.Size(697, 257)
    Me.Controls.Add(Me.fgBrowse)
    Me.Controls.Add(Me.LineFocus)
    Me.Controls.Add(Me.lbClose)
    Me.Controls.Add(Me.lbCaption)
    Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
    Me.KeyPreview = True
    Me.Margin = New System.Windows.Forms.Padding(3, 4, 3, 4)
    Me.Name = "NCM"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
    Me.Text = "NCM"
    CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents fgBrowse As System.Windows.Forms.DataGridView
  Friend WithEvents lbClose As System.Windows.Forms.Label
  Friend WithEvents LineFocus As System.Windows.Forms.Label
  Friend WithEvents lbCaption As System.Windows.Forms.Label
End Class
