<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AGEMDI
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AGEMDI))
        Me.DDE = New System.Windows.Forms.TextBox()
        Me.MDIDialog = New System.Windows.Forms.OpenFileDialog()
        Me.CallFunctions = New System.Windows.Forms.TextBox()
        Me.MDIPrinters = New System.Windows.Forms.PrintDialog()
        Me.lbLogo = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'DDE
        '
        Me.DDE.AutoCompleteCustomSource.AddRange(New String() {"Caption=DDE", "TypeBD=adString", "TypeVB=vbString", "Format=", "UnFormat=", "MaxDec=", "IOBrowse=PVendabw.1.PVenda.Telefone.0", "IOGet=PVenda.1.PVenda.Telefone.0"})
        Me.DDE.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList
        Me.DDE.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.DDE.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DDE.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DDE.ForeColor = System.Drawing.Color.FromArgb(CType(CType(184, Byte), Integer), CType(CType(16, Byte), Integer), CType(CType(16, Byte), Integer))
        Me.DDE.Location = New System.Drawing.Point(2, 33)
        Me.DDE.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.DDE.MaxLength = 5
        Me.DDE.Name = "DDE"
        Me.DDE.Size = New System.Drawing.Size(74, 15)
        Me.DDE.TabIndex = 0
        Me.DDE.TabStop = False
        Me.DDE.Visible = False
        '
        'MDIDialog
        '
        Me.MDIDialog.FileName = "OpenFileDialog1"
        '
        'CallFunctions
        '
        Me.CallFunctions.AutoCompleteCustomSource.AddRange(New String() {"Caption=DDE", "TypeBD=adString", "TypeVB=vbString", "Format=", "UnFormat=", "MaxDec=", "IOBrowse=PVendabw.1.PVenda.Telefone.0", "IOGet=PVenda.1.PVenda.Telefone.0"})
        Me.CallFunctions.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList
        Me.CallFunctions.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.CallFunctions.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.CallFunctions.Location = New System.Drawing.Point(2, 63)
        Me.CallFunctions.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.CallFunctions.MaxLength = 5
        Me.CallFunctions.Name = "CallFunctions"
        Me.CallFunctions.Size = New System.Drawing.Size(44, 15)
        Me.CallFunctions.TabIndex = 0
        Me.CallFunctions.TabStop = False
        Me.CallFunctions.Visible = False
        '
        'MDIPrinters
        '
        Me.MDIPrinters.UseEXDialog = True
        '
        'lbLogo
        '
        Me.lbLogo.BackColor = System.Drawing.Color.FromArgb(CType(CType(250, Byte), Integer), CType(CType(248, Byte), Integer), CType(CType(248, Byte), Integer))
        Me.lbLogo.Font = New System.Drawing.Font("Segoe UI", 9.75!)
        Me.lbLogo.ForeColor = System.Drawing.Color.FromArgb(CType(CType(102, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(102, Byte), Integer))
        Me.lbLogo.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lbLogo.Location = New System.Drawing.Point(9, 81)
        Me.lbLogo.Margin = New System.Windows.Forms.Padding(0)
        Me.lbLogo.Name = "lbLogo"
        Me.lbLogo.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.lbLogo.Size = New System.Drawing.Size(24, 24)
        Me.lbLogo.TabIndex = 0
        Me.lbLogo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lbLogo.Visible = False
        '
        'AGEMDI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer), CType(CType(221, Byte), Integer))
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.CausesValidation = False
        Me.ClientSize = New System.Drawing.Size(305, 166)
        Me.Controls.Add(Me.lbLogo)
        Me.Controls.Add(Me.CallFunctions)
        Me.Controls.Add(Me.DDE)
        Me.DoubleBuffered = True
        Me.ForeColor = System.Drawing.Color.FromArgb(CType(CType(102, Byte), Integer), CType(CType(102, Byte), Integer), CType(CType(102, Byte), Integer))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "AGEMDI"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Tag = "AGE"
        Me.Text = "AGE 3.1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    Friend WithEvents DDE As TextBox
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    Friend WithEvents MDIDialog As OpenFileDialog
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    Friend WithEvents CallFunctions As TextBox
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    Friend WithEvents MDIPrinters As PrintDialog
#Enable Warning IDE1006 ' Estilos de Nomenclatura
#Disable Warning IDE1006 ' Estilos de Nomenclatura
    Friend WithEvents lbLogo As Label
    Friend WithEvents mnuGestao As ContextMenuStrip
    Friend WithEvents ToolStripSeparator8 As ToolStripSeparator
#Enable Warning IDE1006 ' Estilos de Nomenclatura
End Class
