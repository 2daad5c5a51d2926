' Displays an about form sized to its background image and centred in mdiRect, then fills named
' controls with the entry assembly's file date, two values read through Personal, the first PVenda
' row and EPC.IDCPUs. Load adds the window handle to tbForms before SetComps runs; if SetComps
' returns False, Load closes the form. ProcessCmdKey sends keys to the shared keyboard, browse and
' grid helpers based on the focused control's exact type. The caption label drags and recentres
' the form, and FormClosed clears the form's query and its helper references.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports AGE.AGEForms
Imports AGE.QSQL

Public Class Sobre

  ''' <summary>
  ''' Drag state shared by the caption label's MouseDown, MouseMove and MouseUp handlers.
  ''' </summary>
  Private isMouseDown As Boolean = False
  Private mouseOffset As Point
	Private clsTables As New AGETables.PopTables
	Private clsImage As New AGEFileIO.ControlFile
	Private clsForm As New AGEForm
	Private clsCtrls As New AGEForms.FormControls
	Private clsKeyb As New AGEForms.KeyBoard
	Private clsCellType As New Keyb.DGCellType
	Private clsRotina As New UserApl
	Private clsDGV As New AGEGrid.DGV
	Private clsGetTable As New AGETables.GetTables
	Private clsValue As New AGEForms.AGEValue

	Protected Overrides ReadOnly Property CreateParams() As CreateParams
    Get
      Dim cp = MyBase.CreateParams
      ' Composited painting draws the form and its children together in one pass, which keeps the
      ' image-backed layout from flickering.
      cp.ExStyle = cp.ExStyle Or &H2000000 ' Turn on WS_EX_COMPOSITED 
      Return cp
    End Get
  End Property

	Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
		' Ctrl setting.
		Dim CurCtrl As Control
		If keyData = Keys.Back Then
			Return MyBase.ProcessCmdKey(msg, keyData)
		End If
		Select Case True
			' A message with no window handle has no control to route it to, so the key is
			' consumed here.
			Case msg.HWnd = IntPtr.Zero
				Return True
			Case Else
				CurCtrl = Control.FromHandle(msg.HWnd)
		End Select

		' Types are compared exactly, so a subclass of TextBox or DataGridView skips these cases
		' and falls through to the default handling at the end.
		Select Case CurCtrl.[GetType]()
			Case GetType(TextBox)
				Dim txtConv As TextBox = DirectCast(CurCtrl, TextBox)
				Select Case keyData
					Case Keys.Tab, Keys.Enter
						' In a multiline box, Tab and Enter are not intercepted; control leaves
						' the Select and reaches the base call at the end.
						If Not txtConv.Multiline Then
							' Tab is recorded as Enter too, so downstream code sees both keys as
							' the same forward move.
							Mula.key = Keys.Enter
							CurCtrl.Parent.SelectNextControl(txtConv, True, True, False, True)
							Return True
						End If
					Case Keys.Down
            If Keyb.Num.Brw Then
              clsCtrls.ClickBrowse(txtConv, Nothing)
              Return True
            Else
              Return MyBase.ProcessCmdKey(msg, keyData)
            End If
					Case Else
						' Umas das teclas acima nao foi pressionada e foi executado browse.
						' Uma das teclas foi pressionada e a validacao da tecla foi invalidada.
						Dim blnRet As Boolean = clsKeyb.KeybTxtBox(txtConv, New KeyEventArgs(keyData))
            ' A False result from KeybTxtBox consumes the key by returning True, and a True result
            ' lets normal processing continue.
            Return If(blnRet, MyBase.ProcessCmdKey(msg, keyData), True)
        End Select

			Case GetType(DataGridViewTextBoxEditingControl)
				Select Case keyData
					Case Keys.Tab, Keys.Enter
						Mula.key = Keys.Enter
						Dim gv As DataGridView = DirectCast(CurCtrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
            Mula.Sucesso = clsDGV.CellTabEnter(gv.CurrentCell, New KeyEventArgs(keyData))
						Return True
					' If Keyb.Num.Brw converts to -1 (True), the And leaves Keys.F10 unchanged, so
					' this case matches F10 and opens the cell browse.
					Case (Keys.F10 And CInt(Keyb.Num.Brw))
						Dim gv As DataGridView = DirectCast(CurCtrl, DataGridViewTextBoxEditingControl).EditingControlDataGridView
            clsDGV.CellBrowse(gv, New KeyEventArgs(keyData))
            Return True
          Case Else
            ' The editing control is a TextBox subclass, so the same key check is used; the key is
            ' consumed when the check fails.
            Mula.Sucesso = Not clsKeyb.KeybTxtBox(DirectCast(CurCtrl, TextBox), New KeyEventArgs(keyData))
            Return If(Mula.Sucesso, True, MyBase.ProcessCmdKey(msg, keyData))
        End Select
      Case GetType(DataGridView)
        Select Case True
          Case keyData = Keys.Enter
            ' The grid's Tag must hold parseable XML, or XElement.Parse throws before any key is
            ' handled.
            Dim xmlXCol = XElement.Parse(CurCtrl.Tag)
            If xmlXCol.@notifybw = "1" Then
              ' Enter on a checkbox cell triggers the column's exit logic only when the grid is
              ' flagged notifybw="1"; any other cell falls through to the base call.
              If TypeOf DirectCast(CurCtrl, DataGridView).CurrentCell Is DataGridViewCheckBoxCell Then
                Dim strName = DirectCast(CurCtrl, DataGridView).CurrentCell.OwningColumn.Name
                Dim xmlHeadColumn = XElement.Parse(DirectCast(CurCtrl, DataGridView).Columns(strName).HeaderCell.Tag)
                clsDGV.ExitCell(xmlHeadColumn, DirectCast(CurCtrl, DataGridView).CurrentCell, False)
                Return True
              End If
            End If
          Case keyData = Keys.Escape
            Mula.key = 0
            Return True
        End Select

      Case GetType(CheckBox)
        Select Case keyData
          Case Keys.Enter
            CurCtrl.Parent.SelectNextControl(CurCtrl, True, True, False, True)
            Return True
        End Select

    End Select

    Return MyBase.ProcessCmdKey(msg, keyData)

  End Function

  Private Sub TeclasAcao(Tecla As Keys)

    Select Case Tecla
      Case Keys.F1
        ' The form caption is sent as the search term, with spaces replaced by plus signs, and
        ' opens in the default browser.
        System.Diagnostics.Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
    End Select

  End Sub

  Private Sub Sobre_Activated(sender As Object, e As EventArgs) Handles Me.Activated

		SetWindowText(tbForms.Rows(0)(0), Me.Handle)
    MenuBotoes(0, 0, 0, 0, 0, 0)

  End Sub

  Private Sub Sobre_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick

		If System.Diagnostics.Debugger.IsAttached Then
      Programador.DDE.Text = "fmsobre," & Me.Name & ","
    End If

  End Sub

  Private Sub Sobre_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed

    ' The form's name is the key for removing the query registered for this form.
    clsGetTable.DelFormQuery(Me.Name)

		clsRotina = Nothing
		clsDGV = Nothing
		clsTables = Nothing
		clsImage = Nothing
		clsForm = Nothing
		clsKeyb = Nothing
		clsCtrls = Nothing

    ' ExitForm gets the same handle that Load added to tbForms.
    ExitForm(Me.Handle.ToInt32)
    Me.Dispose()

  End Sub

  Private Sub Sobre_Load(sender As Object, e As EventArgs) Handles Me.Load

    ' The handle is added before SetComps, so it is recorded even if setup fails and the form then
    ' closes.
    tbForms.Rows.Add(Me.Handle)
    If Not SetComps() Then
      Me.Close()
    Else
      lbCaption.SendToBack()
    End If

  End Sub

  Private Function SetComps() As Boolean

    Dim blnRet As Boolean = False
    If CheckBDConect() Then

      Dim sTamanho As Size = New Size
      Me.BackgroundImage = clsForm.FormImage(Me.Name & ".png", sTamanho)
      ' A zero width means no background image was loaded; returning False makes Load close the
      ' form.
      If sTamanho.Width = 0 Then
        Return blnRet
      End If

      ' With "/" the result is a Double that rounds on conversion, e.g. (1024 - 401) / 2 = 311.5
      ' becomes 312.
      Me.Location = New Point((mdiRect.Width - sTamanho.Width) / 2, (mdiRect.Height - sTamanho.Height) / 2)
      Me.lbClose.Location = New Point(sTamanho.Width - lbClose.Width - 2, 2)
      Me.lbCaption.Location = New Point(2, 2)
      ' The caption spans from the left edge up to the close label, which sits 2 pixels in from
      ' the top-right corner.
      Me.lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
      Me.Size = sTamanho

      blnRet = clsCtrls.InitXmlCtrls(Me.Controls, "FMSobre", New Size(16, 16), 1)
      If blnRet Then
        Dim asm As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
        Dim fi As System.IO.FileInfo = New System.IO.FileInfo(asm.Location)
        ' The build date shown is the last write time of the entry assembly's file, in short date
        ' format for the current culture.
        With fi.LastWriteTime
          Me.Controls("UPAPP").Text = .ToShortDateString
        End With

        Dim clsStruct As New Personal
        Dim drRes = clsStruct.NPersonal("-1000,-2000")
        ' With no row, UPDB and UPEstru keep their initial text.
        If drRes IsNot Nothing Then
          Me.Controls("UPDB").Text = drRes.Item("-1000").ToString
          Me.Controls("UPEstru").Text = drRes.Item("-2000").ToString
        End If

        Me.Controls("Pvenda").Text = EXECSQL("select top 1 PVenda from PVenda order by PVendaNr", Nothing, "")
        Me.Controls("Usuarios").Text = EPC.IDCPUs
      End If
    Else
      ' blnRet stays False here, so Load closes the form after this message.
      MessageBox.Show("Conexão não estabelecida.", "Banco de Dados", MessageBoxButtons.OK, MessageBoxIcon.None)
    End If

    Return blnRet

  End Function

  Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick

    Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)

  End Sub

  Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown

    ' The negated click point turns the screen cursor position into the form's new corner, e.g. a
    ' click at (10,5) with the cursor at (300,200) puts the form at (290,195).
    mouseOffset = New Point(-e.X, -e.Y)
    isMouseDown = True

  End Sub

  Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove

    If (isMouseDown) Then
      Dim mousePos As Point = Control.MousePosition
      mousePos.Offset(mouseOffset.X, mouseOffset.Y)
      Me.Location = mousePos
    End If

  End Sub

  Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp

    isMouseDown = False

  End Sub

  Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click

    If TypeOf Me.ActiveControl Is TextBox Then
			' Detaching these handlers keeps the focused TextBox's leave and validation logic from
			' running while the form closes.
			RemoveHandler CType(Me.ActiveControl, TextBox).Leave, AddressOf clsCtrls.TxtLost
			RemoveHandler CType(Me.ActiveControl, TextBox).Validating, AddressOf clsCtrls.TextValidating
		End If

    Me.Close()

  End Sub

  Private Sub XBrowse()

    ' This rebuilds the controls from XML and ignores the Boolean result.
    clsCtrls.InitXmlCtrls(Controls, "fmsobre",
                          New Size(16, 16),
                          1)

  End Sub

End Class
