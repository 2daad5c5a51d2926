' Runs a modal pop-up form whose controls are built from an XML description and whose behaviour is
' driven by attributes kept as XML in each control's Tag. BackDoor is the entry point: it sizes
' the form to a background image, builds the controls, runs an optional pre-validation method on
' the calling form, positions the form and shows it as a dialog. While it is open, ProcessCmdKey
' reroutes keys for text boxes, grids and check boxes. VDClick and CallForm call parameterless
' methods on the owner form by name and close the pop-up when the XML asks for it.
Imports LandeDor.AGEDev
Imports System.ComponentModel
Imports System.Xml.Linq

Public Class FApoio
    ''' <summary>
    ''' Drag state for the caption label: set on mouse down, cleared on mouse up and read on mouse
    ''' move.
    ''' </summary>
    Dim isMouseDown As Boolean = False
    Dim mouseOffset As Point
    ReadOnly clsCtrls As New AGEForms.FormControls
    ReadOnly clsForm As New AGEForms.AGEForm
    ReadOnly clsKeyb As New AGEForms.KeyBoard
    ReadOnly clsDGV As New AGEGrid.DGV
    ''' <summary>
    ''' Adds one extended window style bit to the base creation parameters, so it is applied when
    ''' the window handle is created.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Returning True consumes the key. Returning the base result lets normal handling continue. F2
    ''' through F9 without modifiers are swallowed, while F1 and F10 fall through to later cases.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Dim ctrl As Control
        Select Case True
            Case (keyData > Keys.F1) And (keyData < Keys.F10)
                Return True
            Case keyData = Keys.Back
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = Keys.Delete
                Return MyBase.ProcessCmdKey(msg, keyData)
            Case keyData = (Keys.X Or Keys.Alt)
                lbClose_Click(lbClose, New EventArgs)
                Return True
            Case Else
                'monta os eventos para o textbox
                ctrl = ActiveControl.FromHandle(msg.HWnd)
                Select Case ctrl.GetType
                    Case GetType(TextBox)
                        Dim txb As TextBox = ctrl
                        Select Case keyData
                            Case Keys.Down
                                ' With the browse flag set, Down opens the XML browse for the box.
                                ' No Return follows, so the key still reaches the base handler
                                ' below.
                                If Keyb.Num.Brw Then
                                    Dim aX As XElement = XElement.Parse(txb.Tag)
                                    clsCtrls.ClickXBrowse(txb, New EventArgs)
                                Else
                                    Return MyBase.ProcessCmdKey(msg, keyData)
                                End If
                            Case Keys.Enter, Keys.Tab
                                ' Enter or Tab on a single-line box moves to the next tab stop,
                                ' wrapping around and into nested containers, and records Enter
                                ' even for Tab. On a multiline box these keys fall through to the
                                ' base handler.
                                If Not CType(ctrl, TextBox).Multiline Then
                                    Mula.key = Keys.Enter
                                    ctrl.Parent.SelectNextControl(ctrl, True, True, False, True)
                                    Return True
                                End If
                            Case Else
                                ' False from KeybTxtBox swallows the key.
                                Return If(clsKeyb.KeybTxtBox(txb, New KeyEventArgs(keyData)), MyBase.ProcessCmdKey(msg, keyData), True)
                        End Select
                    Case GetType(DataGridView)
                        Select Case True
                            ' Only an Escape already recorded in Mula.key is swallowed, and the
                            ' flag is reset. Every other grid key goes to the base handler.
                            Case (Mula.key = Keys.Escape)
                                Mula.key = 0
                                Return True
                        End Select
                    Case GetType(CheckBox)
                        Select Case keyData
                            Case Keys.Enter
                                ctrl.Parent.SelectNextControl(ctrl, True, True, False, True)
                                Return True
                            Case Keys.Space
                                Dim aX As XElement = XElement.Parse(ctrl.Tag)
                                ' Space toggles the box and runs its click logic only when the Tag
                                ' names a callfunction. Otherwise the base handler processes the
                                ' key.
                                If aX.@callfunction <> "" Then
                                    CType(ctrl, CheckBox).Checked = IIf(CType(ctrl, CheckBox).Checked, False, True)
                                    clsCtrls.ClickControl(ctrl, New EventArgs)
                                    Return True
                                End If
                        End Select
                End Select
                Return MyBase.ProcessCmdKey(msg, keyData)
        End Select
    End Function
    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Detaches the focused text box's Leave and Validating handlers before closing, so closing
        ' does not run them for that box.
        If TypeOf Me.ActiveControl Is TextBox Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf clsCtrls.TxtLost
            RemoveHandler Me.ActiveControl.Validating, AddressOf clsCtrls.TextValidating
        End If
        Me.Close()
    End Sub
    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim Pos As Point = Control.MousePosition
            Pos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = Pos
        End If
    End Sub
    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub
    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Centres the form in mdiRect: a width of 1000 and a form 400 wide give x = 300.
        Me.Location = New Point((mdiRect.Width - Me.Width) / 2, (mdiRect.Height - Me.Height) / 2)
    End Sub
    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' Stores the cursor position inside the label, negated. Pressing at (30,5) and moving the
        ' cursor to screen (500,300) puts the form at (470,295).
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub
    ''' <summary>
    ''' Checks run in order and the first match decides the result. No callfunctionx means False. If
    ''' the active control fails validation, its tag attribute is cleared, its name is stored in
    ''' focusnfound, and the result is False. Any empty required field gives False. Otherwise the
    ''' named method runs on the owner, and the form closes on success when get or relation is
    ''' "form".
    ''' </summary>
    Private Function VDClick(sender As Control, elem As XElement) As Boolean
        Dim Result As Boolean = True
        Select Case True
            Case elem.@callfunctionx = ""
                Result = False
            Case ActiveControl IsNot Nothing AndAlso Not clsCtrls.VDActiveCtrl(ActiveControl)
                Dim z1 As XElement = XElement.Parse(ActiveControl.Tag)
                z1.@tag = ""
                ActiveControl.Tag = z1.ToString
                elem.@focusnfound = ActiveControl.Name
                Result = False
            Case Not VDNullValue
                Result = False
            Case Else
                Result = CallForm(Me.Owner.Handle, elem.@callfunctionx)
                If Result And (elem.@get = "form" Or elem.@relation = "form") Then lbClose_Click(lbClose, New EventArgs)
        End Select
        Return Result
    End Function
    ''' <summary>
    ''' Returns False and moves focus when TextNullValue finds a text. A hidden or disabled control
    ''' gets no focus, so the control named in its focusfound attribute is focused instead.
    ''' </summary>
    Private Function VDNullValue() As Boolean
        Dim Result As Boolean = True
        Dim texts = clsForm.SelectTexts(Me.Controls, "nullvalue", New String() {"0"})
        Dim ctrl As Control = clsCtrls.TextNullValue(texts)
        If ctrl IsNot Nothing Then
            If (Not ctrl.Visible) Or (Not ctrl.Enabled) Then
                Dim elem As XElement = XElement.Parse(ctrl.Tag)
                Me.Controls(elem.@focusfound).Focus()
            Else
                ctrl.Focus()
            End If
            Result = False
        End If
        Return Result
    End Function
    Private Function CallForm(nHandle As IntPtr, Metodo As String) As Boolean
        Dim Result As Boolean = True
        Try
            Dim k As Control = Form.ActiveForm.FromHandle(nHandle)
            ' Looks only for non-public instance methods, matching the name case-insensitively. A
            ' missing method, an invocation error or a result that cannot become Boolean all end
            ' in the Catch and give False.
            Dim MI As Reflection.MethodInfo = k.GetType.GetMethod(Metodo, Reflection.BindingFlags.IgnoreCase + Reflection.BindingFlags.NonPublic +
                    Reflection.BindingFlags.Instance + Reflection.BindingFlags.InvokeMethod)

            Result = MI.Invoke(k, Nothing)
        Catch ex As Exception
            Result = False
        End Try
        Return Result
    End Function
    Public Sub BackDoor(hwnd As IntPtr, Ctrls As String, bkImage As Image, Optional Pos As String = "")
        Dim clsCtrls As New AGEForms.FormControls
        Dim myVal = bkImage.Size
        Me.BackgroundImage = bkImage
        Me.Size = myVal
        lbClose.Location = New Point(Me.Width - lbClose.Width - 2, 2)
        lbCaption.Location = New Point(2, 2)
        lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)
        ' The first child node must be an element, because its prevalidated and datafield
        ' attributes are read.
        Dim elemCtrl As XElement = XElement.Parse(Ctrls).FirstNode

        Dim sValid = elemCtrl.@prevalidated
        Dim sFocus = elemCtrl.@datafield
        clsCtrls.InitXmlCtrls(Me.Controls, Ctrls, New Size(16, 16), 10)
        ' The control named by datafield must exist once InitXmlCtrls has run. Its prevalidated
        ' attribute is cleared, and the method it named is called once on the hwnd form.
        Dim vElem As XElement = XElement.Parse(Me.Controls(sFocus).Tag)
        vElem.@prevalidated = ""
        Me.Controls(sFocus).Tag = vElem.ToString
        If sValid <> "" Then CallForm(hwnd, sValid)
        ' Pos is "x,y" or "x,y,diameter". For example, "100,50,20" places the form at (100,50) and
        ' rounds its corners. Fewer than two parts centres the form on its parent.
        Dim aPos As String() = Pos.Split(",")
        If aPos.Length > 1 Then
            Me.StartPosition = FormStartPosition.Manual
            Me.Location = New Point(CInt(aPos(0)), CInt(aPos(1)))
            If aPos.Length > 2 Then
                Me.RoundCorners(Me, CInt(aPos(2)))
            End If

        Else
            Me.StartPosition = FormStartPosition.CenterParent
        End If

        Me.ShowDialog(Form.FromHandle(hwnd))
    End Sub
    ''' <summary>
    ''' Each corner is a 90-degree arc inside an nRound square, so the corner radius is nRound/2.
    ''' With nRound 20, the top-left arc lies in (0,0,20,20). Straight edges join the arcs, and the
    ''' resulting Region clips everything outside the path.
    ''' </summary>
    Private Sub RoundCorners(ByVal obj As Form, ByVal nRound As Integer)
        Dim path As New Drawing2D.GraphicsPath
        path.StartFigure()
        path.AddArc(New Rectangle(0, 0, nRound, nRound), 180, 90)
        path.AddLine(nRound, 0, obj.Width - nRound, 0)
        path.AddArc(New Rectangle(obj.Width - nRound, 0, nRound, nRound), -90, 90)
        path.AddLine(obj.Width, nRound, obj.Width, obj.Height - nRound)
        path.AddArc(New Rectangle(obj.Width - nRound, obj.Height - nRound, nRound, nRound), 0, 90)
        path.AddLine(obj.Width - nRound, obj.Height, nRound, obj.Height)
        path.AddArc(New Rectangle(0, obj.Height - nRound, nRound, nRound), 90, 90)
        path.CloseFigure()
        obj.Region = New Region(path)
    End Sub

    Private Sub FApoio_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Only when EPC.UserNr equals -1000, a comma-separated string containing the form's Name
        ' is written to the Text of Programador.DDE.
        If EPC.UserNr = -1000 Then
            Programador.DDE.Text = "fmmdfefimviagem," + Name + ","
        End If

    End Sub

    ''' <summary>
    ''' The handler is empty. All setup happens in BackDoor before ShowDialog raises Load.
    ''' </summary>
    Private Sub FApoio_Load(sender As Object, e As EventArgs) Handles Me.Load
    End Sub
End Class
