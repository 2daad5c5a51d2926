<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FBrowse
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
        Dim DataGridViewCellStyle10 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle11 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle12 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.fgBrowse = New System.Windows.Forms.DataGridView()
        Me.lbClose = New System.Windows.Forms.Label()
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'fgBrowse
        '
        Me.fgBrowse.AllowUserToAddRows = False
        Me.fgBrowse.AllowUserToResizeColumns = False
        Me.fgBrowse.AllowUserToResizeRows = False
        DataGridViewCellStyle10.BackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle10.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle10.SelectionBackColor = System.Drawing.Color.DodgerBlue
        DataGridViewCellStyle10.SelectionForeColor = System.Drawing.Color.White
        Me.fgBrowse.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle10
        Me.fgBrowse.BackgroundColor = System.Drawing.Color.White
        Me.fgBrowse.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.fgBrowse.CausesValidation = False
        Me.fgBrowse.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle11.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle11.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle11.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle11.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle11.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle11.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle11.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle11
        Me.fgBrowse.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        DataGridViewCellStyle12.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle12.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle12.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle12.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle12.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle12.SelectionForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle12.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.fgBrowse.DefaultCellStyle = DataGridViewCellStyle12
        Me.fgBrowse.Dock = System.Windows.Forms.DockStyle.Fill
        Me.fgBrowse.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
        Me.fgBrowse.ReadOnly = True
        Me.fgBrowse.GridColor = System.Drawing.SystemColors.Control
        Me.fgBrowse.Location = New System.Drawing.Point(0, 0)
        Me.fgBrowse.Margin = New System.Windows.Forms.Padding(4)
        Me.fgBrowse.Name = "fgBrowse"
        Me.fgBrowse.RowHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.None
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.Red
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle1.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.fgBrowse.RowHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.fgBrowse.RowHeadersVisible = False
        Me.fgBrowse.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        DataGridViewCellStyle2.BackColor = System.Drawing.Color.White
        DataGridViewCellStyle2.ForeColor = System.Drawing.Color.Black
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.LightBlue
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowsDefaultCellStyle = DataGridViewCellStyle2
        Me.fgBrowse.RowTemplate.DefaultCellStyle.BackColor = System.Drawing.Color.White
        Me.fgBrowse.RowTemplate.DefaultCellStyle.ForeColor = System.Drawing.Color.Black
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.LightBlue
        Me.fgBrowse.RowTemplate.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.Black
        Me.fgBrowse.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.fgBrowse.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.fgBrowse.Size = New System.Drawing.Size(317, 277)
        Me.fgBrowse.StandardTab = True
        Me.fgBrowse.TabIndex = 3
        Me.fgBrowse.Tag = "2"
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold)
        Me.lbClose.ForeColor = System.Drawing.SystemColors.ButtonShadow
        Me.lbClose.Location = New System.Drawing.Point(286, 6)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(20, 23)
        Me.lbClose.TabIndex = 4
        Me.lbClose.Text = "X"
        Me.lbClose.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FBrowse
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 16.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(317, 277)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.fgBrowse)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FBrowse"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Browse"
        Me.TopMost = True
        CType(Me.fgBrowse, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents fgBrowse As System.Windows.Forms.DataGridView
    Friend WithEvents lbClose As System.Windows.Forms.Label
End Class
