<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FReport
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FReport))
        Me.CallFunctions = New System.Windows.Forms.TextBox()
        Me.xWhere = New System.Windows.Forms.TextBox()
        Me.DDE = New System.Windows.Forms.TextBox()
        Me.ServerReport = New System.Windows.Forms.TextBox()
        Me.Report = New Microsoft.Reporting.WinForms.ReportViewer()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.lineh1 = New System.Windows.Forms.Label()
        Me.Lineh2 = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'CallFunctions
        '
        Me.CallFunctions.AccessibleDescription = ""
        Me.CallFunctions.AccessibleName = ""
        Me.CallFunctions.AutoCompleteCustomSource.AddRange(New String() {"", "string", "string", "", "", "1", "0"})
        Me.CallFunctions.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.CallFunctions.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CallFunctions.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CallFunctions.Location = New System.Drawing.Point(44, 14)
        Me.CallFunctions.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.CallFunctions.MaxLength = 5
        Me.CallFunctions.Name = "CallFunctions"
        Me.CallFunctions.Size = New System.Drawing.Size(44, 16)
        Me.CallFunctions.TabIndex = 0
        Me.CallFunctions.TabStop = False
        Me.CallFunctions.Tag = ""
        Me.CallFunctions.Visible = False
        '
        'xWhere
        '
        Me.xWhere.AutoCompleteCustomSource.AddRange(New String() {"", "string", "string", "", "", "0", "0"})
        Me.xWhere.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.xWhere.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.xWhere.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.xWhere.Location = New System.Drawing.Point(81, 7)
        Me.xWhere.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.xWhere.MaxLength = 5
        Me.xWhere.Name = "xWhere"
        Me.xWhere.Size = New System.Drawing.Size(44, 16)
        Me.xWhere.TabIndex = 0
        Me.xWhere.TabStop = False
        Me.xWhere.Tag = ""
        Me.xWhere.Visible = False
        '
        'DDE
        '
        Me.DDE.AccessibleDescription = ""
        Me.DDE.AccessibleName = ""
        Me.DDE.AutoCompleteCustomSource.AddRange(New String() {"", "string", "string", "", "", "1", "0"})
        Me.DDE.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.DDE.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DDE.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DDE.Location = New System.Drawing.Point(7, 7)
        Me.DDE.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.DDE.MaxLength = 5
        Me.DDE.Name = "DDE"
        Me.DDE.Size = New System.Drawing.Size(44, 16)
        Me.DDE.TabIndex = 0
        Me.DDE.TabStop = False
        Me.DDE.Tag = ""
        Me.DDE.Visible = False
        '
        'ServerReport
        '
        Me.ServerReport.AutoCompleteCustomSource.AddRange(New String() {"", "string", "string", "", "", "0", "0"})
        Me.ServerReport.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.ServerReport.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.ServerReport.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ServerReport.Location = New System.Drawing.Point(168, 7)
        Me.ServerReport.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.ServerReport.MaxLength = 5
        Me.ServerReport.Name = "ServerReport"
        Me.ServerReport.Size = New System.Drawing.Size(44, 16)
        Me.ServerReport.TabIndex = 0
        Me.ServerReport.TabStop = False
        Me.ServerReport.Tag = ""
        Me.ServerReport.Visible = False
        '
        'Report
        '
        Me.Report.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.Report.AutoScroll = True
        Me.Report.AutoSizeMode = System.Windows.Forms.AutoSizeMode.GrowAndShrink
        Me.Report.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.Report.Location = New System.Drawing.Point(1, 46)
        Me.Report.Name = "Report"
        Me.Report.ServerReport.BearerToken = Nothing
        Me.Report.Size = New System.Drawing.Size(913, 617)
        Me.Report.TabIndex = 1
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Image = CType(resources.GetObject("lbClose.Image"), System.Drawing.Image)
        Me.lbClose.Location = New System.Drawing.Point(600, 1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(26, 30)
        Me.lbClose.TabIndex = 225
        '
        'lbCaption
        '
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Image = CType(resources.GetObject("lbCaption.Image"), System.Drawing.Image)
        Me.lbCaption.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lbCaption.Location = New System.Drawing.Point(1, 1)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Padding = New System.Windows.Forms.Padding(2, 2, 0, 0)
        Me.lbCaption.Size = New System.Drawing.Size(990, 30)
        Me.lbCaption.TabIndex = 224
        Me.lbCaption.Text = "      Relatórios"
        '
        'lineh1
        '
        Me.lineh1.BackColor = System.Drawing.Color.White
        Me.lineh1.Location = New System.Drawing.Point(632, 27)
        Me.lineh1.Name = "lineh1"
        Me.lineh1.Size = New System.Drawing.Size(100, 1)
        Me.lineh1.TabIndex = 226
        '
        'Lineh2
        '
        Me.Lineh2.BackColor = System.Drawing.Color.White
        Me.Lineh2.Location = New System.Drawing.Point(738, 31)
        Me.Lineh2.Name = "Lineh2"
        Me.Lineh2.Size = New System.Drawing.Size(100, 1)
        Me.Lineh2.TabIndex = 227
        '
        'FReport
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoSize = True
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(42, Byte), Integer), CType(CType(110, Byte), Integer), CType(CType(188, Byte), Integer))
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(915, 661)
        Me.Controls.Add(Me.Lineh2)
        Me.Controls.Add(Me.lineh1)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.lbCaption)
        Me.Controls.Add(Me.Report)
        Me.Controls.Add(Me.ServerReport)
        Me.Controls.Add(Me.CallFunctions)
        Me.Controls.Add(Me.xWhere)
        Me.Controls.Add(Me.DDE)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Name = "FReport"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Relatórios"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents CallFunctions As TextBox
    Friend WithEvents xWhere As TextBox
    Friend WithEvents DDE As TextBox
    Friend WithEvents ServerReport As TextBox
    Private WithEvents Report As Microsoft.Reporting.WinForms.ReportViewer
    Friend WithEvents lbClose As Label
    Friend WithEvents lbCaption As Label
    Friend WithEvents lineh1 As Label
    Friend WithEvents Lineh2 As Label
End Class
