<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TrocaSenha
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
        Dim CBlendItems5 As CButtonLib.cBlendItems = New CButtonLib.cBlendItems()
        Me.newpwdx = New System.Windows.Forms.TextBox()
        Me.pwd = New System.Windows.Forms.TextBox()
        Me.DDE = New System.Windows.Forms.TextBox()
        Me.newpwd = New System.Windows.Forms.TextBox()
        Me.lbClose = New System.Windows.Forms.Label()
        Me.LineFocus = New System.Windows.Forms.Label()
        Me.cmdGravar = New CButtonLib.CButton()
        Me.lbCaption = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'newpwdx
        '
        Me.newpwdx.AutoCompleteCustomSource.AddRange(New String() {"", "Double", "Double", "#,##0.00", ".", "0", "2"})
        Me.newpwdx.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.newpwdx.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.newpwdx.Location = New System.Drawing.Point(111, 114)
        Me.newpwdx.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.newpwdx.MaxLength = 13
        Me.newpwdx.Name = "newpwdx"
        Me.newpwdx.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.newpwdx.Size = New System.Drawing.Size(116, 16)
        Me.newpwdx.TabIndex = 3
        Me.newpwdx.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'pwd
        '
        Me.pwd.AutoCompleteCustomSource.AddRange(New String() {"Código NCM", "string", "string", "", "", "1", "0", "NCM.NCM.IPICODIGO.AIPI.0", "NCMbw.NCM.IPICodigo.AIPI.0"})
        Me.pwd.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.pwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.pwd.Location = New System.Drawing.Point(111, 46)
        Me.pwd.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.pwd.MaxLength = 13
        Me.pwd.Name = "pwd"
        Me.pwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.pwd.Size = New System.Drawing.Size(116, 16)
        Me.pwd.TabIndex = 1
        Me.pwd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'DDE
        '
        Me.DDE.AutoCompleteCustomSource.AddRange(New String() {"", "String", "String", "", "", "1", "0", "", ""})
        Me.DDE.BackColor = System.Drawing.SystemColors.Window
        Me.DDE.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DDE.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DDE.Location = New System.Drawing.Point(2, 1)
        Me.DDE.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.DDE.MaxLength = 5
        Me.DDE.Name = "DDE"
        Me.DDE.Size = New System.Drawing.Size(30, 15)
        Me.DDE.TabIndex = 0
        Me.DDE.TabStop = False
        Me.DDE.Visible = False
        '
        'newpwd
        '
        Me.newpwd.AutoCompleteCustomSource.AddRange(New String() {"", "double", "double", "#,##0.00", ".", "1", "2"})
        Me.newpwd.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.HistoryList
        Me.newpwd.BackColor = System.Drawing.SystemColors.Window
        Me.newpwd.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.newpwd.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.newpwd.Location = New System.Drawing.Point(111, 85)
        Me.newpwd.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.newpwd.MaxLength = 13
        Me.newpwd.Name = "newpwd"
        Me.newpwd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.newpwd.Size = New System.Drawing.Size(116, 16)
        Me.newpwd.TabIndex = 2
        Me.newpwd.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'lbClose
        '
        Me.lbClose.BackColor = System.Drawing.Color.Transparent
        Me.lbClose.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lbClose.Location = New System.Drawing.Point(220, 1)
        Me.lbClose.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbClose.Name = "lbClose"
        Me.lbClose.Size = New System.Drawing.Size(28, 30)
        Me.lbClose.TabIndex = 66
        '
        'LineFocus
        '
        Me.LineFocus.BackColor = System.Drawing.Color.Red
        Me.LineFocus.ForeColor = System.Drawing.Color.Black
        Me.LineFocus.Location = New System.Drawing.Point(95, 78)
        Me.LineFocus.Name = "LineFocus"
        Me.LineFocus.Size = New System.Drawing.Size(92, 1)
        Me.LineFocus.TabIndex = 149
        Me.LineFocus.Visible = False
        '
        'cmdGravar
        '
        Me.cmdGravar.BackColor = System.Drawing.Color.Transparent
        Me.cmdGravar.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.cmdGravar.BorderColor = System.Drawing.Color.DarkGray
        CBlendItems5.iColor = New System.Drawing.Color() {System.Drawing.Color.White, System.Drawing.Color.FromArgb(CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer), CType(CType(234, Byte), Integer)), System.Drawing.Color.FromArgb(CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(228, Byte), Integer))}
        CBlendItems5.iPoint = New Single() {0.0!, 0.6!, 1.0!}
        Me.cmdGravar.ColorFillBlend = CBlendItems5
        Me.cmdGravar.Corners.All = CType(5, UShort)
        Me.cmdGravar.Corners.LowerLeft = CType(5, UShort)
        Me.cmdGravar.Corners.LowerRight = CType(5, UShort)
        Me.cmdGravar.Corners.UpperLeft = CType(5, UShort)
        Me.cmdGravar.Corners.UpperRight = CType(5, UShort)
        Me.cmdGravar.Cursor = System.Windows.Forms.Cursors.Hand
        Me.cmdGravar.DesignerSelected = True
        Me.cmdGravar.FocalPoints.CenterPtX = 0.75!
        Me.cmdGravar.FocalPoints.CenterPtY = 0.75!
        Me.cmdGravar.Font = New System.Drawing.Font("Microsoft Sans Serif", 10.5!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdGravar.ForeColor = System.Drawing.Color.FromArgb(CType(CType(216, Byte), Integer), CType(CType(108, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.cmdGravar.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.cmdGravar.ImageIndex = 0
        Me.cmdGravar.ImageSize = New System.Drawing.Size(190, 27)
        Me.cmdGravar.Location = New System.Drawing.Point(9, 146)
        Me.cmdGravar.Margin = New System.Windows.Forms.Padding(0)
        Me.cmdGravar.Name = "cmdGravar"
        Me.cmdGravar.SideImageAlign = System.Drawing.ContentAlignment.BottomLeft
        Me.cmdGravar.SideImageSize = New System.Drawing.Size(0, 0)
        Me.cmdGravar.Size = New System.Drawing.Size(229, 27)
        Me.cmdGravar.TabIndex = 4
        Me.cmdGravar.Text = "Efetuar Alteração"
        Me.cmdGravar.TextMargin = New System.Windows.Forms.Padding(0, 2, 0, 0)
        Me.cmdGravar.TextShadow = System.Drawing.Color.White
        Me.cmdGravar.TextShadowShow = False
        Me.cmdGravar.TextSmoothingMode = System.Drawing.Text.TextRenderingHint.SystemDefault
        '
        'lbCaption
        '
        Me.lbCaption.BackColor = System.Drawing.Color.Transparent
        Me.lbCaption.Cursor = System.Windows.Forms.Cursors.Default
        Me.lbCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 15.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lbCaption.ForeColor = System.Drawing.Color.White
        Me.lbCaption.Location = New System.Drawing.Point(3, 3)
        Me.lbCaption.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lbCaption.Name = "lbCaption"
        Me.lbCaption.Size = New System.Drawing.Size(205, 30)
        Me.lbCaption.TabIndex = 0
        '
        'TrocaSenha
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(250, 185)
        Me.Controls.Add(Me.cmdGravar)
        Me.Controls.Add(Me.LineFocus)
        Me.Controls.Add(Me.lbClose)
        Me.Controls.Add(Me.newpwd)
        Me.Controls.Add(Me.DDE)
        Me.Controls.Add(Me.pwd)
        Me.Controls.Add(Me.newpwdx)
        Me.Controls.Add(Me.lbCaption)
        Me.DoubleBuffered = True
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.Name = "TrocaSenha"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents newpwdx As System.Windows.Forms.TextBox
    Friend WithEvents pwd As System.Windows.Forms.TextBox
    Friend WithEvents DDE As System.Windows.Forms.TextBox
    Friend WithEvents newpwd As System.Windows.Forms.TextBox
    Friend WithEvents lbClose As System.Windows.Forms.Label
    Friend WithEvents LineFocus As System.Windows.Forms.Label
    Friend WithEvents cmdGravar As CButtonLib.CButton
    Friend WithEvents lbCaption As System.Windows.Forms.Label

End Class
