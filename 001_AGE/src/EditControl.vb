' A popup form that a caller control opens through ShowForm. ShowForm stores the caller's handle
' in HwnCall, reads the model and preload attributes from the caller's Tag XML, passes a name to
' XESeletor, and shows the form modally. On Load, the form positions itself next to a control on
' the caller's form and can run a preload method on that form by reflection. ExecuteCall runs a
' callback on the caller's form and, when it succeeds, marks the caller's Tag with return="true".
' HwnCall is read in Load and ExecuteCall, so ShowForm has to run first.
Imports AGE.OForm
Imports System.ComponentModel
Imports System.Reflection
Imports Galdenix

Public Class EditControl

    Private HwnCall As IntPtr
    Private PreLoad As String = ""
    Private xefile As String = ""

    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' &H2000000 is WS_EX_COMPOSITED, which paints the form and its child controls together
            ' to reduce flicker.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        Select Case keyData
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim prog = New ETL.Programador()
                    ' Fills the DDE control with "model,name," text, for example
                    ' "orders.xml,EditControl,".
                    prog.Controls("DDE").Text = String.Format("{0},{1},", xefile, Name)
                End If

            Case Keys.Alt Or Keys.F4
                ' Alt+F4 goes through MeClose so its cleanup runs, and returning True keeps the
                ' default close handling from running.
                MeClose(DirectCast(Controls("MeClose"), Button))
                Return True
        End Select

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function

    Private Sub EditControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Any failure in this block, such as a missing Controller tag, is swallowed, and the form
        ' keeps its default position.
        Try
            Dim XE As XElement = XElement.Parse(Controls("Controller").Tag)
            Dim CallerName As String = XE.@caller
            Dim Hwnd As IntPtr = FindControlByName(Control.FromHandle(HwnCall).FindForm(), CallerName)

            If Hwnd <> IntPtr.Zero Then
                Dim cc As Control
                cc = Control.FromHandle(Hwnd)
                ' pnt is the bottom-left corner of the caller control in screen coordinates.
                Dim pnt As Point = cc.PointToScreen(New Point(0, cc.Height))
                ' A missing dx, dy or position attribute yields Nothing, which Convert.ToInt32
                ' turns into 0.
                Left = pnt.X + Convert.ToInt32(XE.@dx)
                ' With position "0" the form sits above the control: pnt.Y 500, Height 200 and dy
                ' 5 give Top 295. Otherwise it sits below, at 505.
                If XE.@position = "0" Then
                    Top = pnt.Y - (Height + Convert.ToInt32(XE.@dy))
                Else
                    Top = pnt.Y + Convert.ToInt32(XE.@dy)
                End If

                ' execução de UI antes de desenhar o controle
                If PreLoad <> "" Then
                    Try
                        Dim frm As Form = cc.FindForm
                        ' The preload method must be a non-public instance Function(Form) As
                        ' Boolean on the caller's form, and its name matches ignoring case. If no
                        ' method is found, CreateDelegate throws, so the form shows a message and
                        ' closes. The method's result is ignored.
                        Dim aMeth As MethodInfo = frm.GetType().GetMethod(PreLoad, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic)
                        Dim aCall As Func(Of Form, Boolean) = DirectCast([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), frm, aMeth), Func(Of Form, Boolean))
                        Dim resul = aCall(Me)
                    Catch ex As Exception
                        MessageBox.Show("Não encontrado.", String.Format("Método {0}", PreLoad), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                        Me.Close()
                    End Try
                End If

            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Sub ShowForm(sender As Control, Optional xe As String = "")

        ' Only the handle is kept, and later code turns it back into a control with
        ' Control.FromHandle.
        HwnCall = sender.Handle

        ' Both branches behave the same except for the name given to XESeletor: the explicit xe
        ' argument or the model attribute. xefile always comes from model.
        Select Case True
            Case xe = ""
                Dim xtag As XElement = XElement.Parse(sender.Tag)
                Select Case True
                    Case xtag.Attribute("model") Is Nothing : Me.Close() : Exit Sub
                    Case XESeletor(Controls, xtag.@model) = False : Me.Close() : Exit Sub
                    Case Else
                        xefile = xtag.@model
                        If xtag.Attribute("preload") IsNot Nothing Then
                            PreLoad = xtag.Attribute("preload").Value
                        End If
                        ' The dialog is modal and owned by the caller's form. It is disposed once
                        ' it returns.
                        Me.ShowDialog(sender.FindForm)
                        Me.Dispose()
                End Select
            Case Else
                Dim xtag As XElement = XElement.Parse(sender.Tag)
                Select Case True
                    Case xtag.Attribute("model") Is Nothing : Me.Close() : Exit Sub
                    Case XESeletor(Controls, xe) = False : Me.Close() : Exit Sub
                    Case Else
                        xefile = xtag.@model
                        If xtag.Attribute("preload") IsNot Nothing Then
                            PreLoad = xtag.Attribute("preload").Value
                        End If
                        Me.ShowDialog(sender.FindForm)
                        Me.Dispose()
                End Select
        End Select

    End Sub

    Private Function ExecuteCall(sender As Button) As Boolean

        ' Moving focus lets the previously focused control run its validation events before the
        ' values are checked.
        sender.Focus()
        If ExistNullValue() Then Return False

        Dim done As Boolean = False
        Dim Form As Form = Control.FromHandle(HwnCall).FindForm
        Dim tmp As String = XETag.Attribute(sender, "callback")
        ' If the button has no callback attribute, the method returns False and does nothing else.
        If tmp <> "" Then
            Try
                Dim aMeth As MethodInfo = Form.GetType().GetMethod(tmp, BindingFlags.IgnoreCase Or BindingFlags.Instance Or BindingFlags.NonPublic)
                Dim aCall As Func(Of Button, Boolean) = DirectCast([Delegate].CreateDelegate(GetType(Func(Of Button, Boolean)), Form, aMeth), Func(Of Button, Boolean))
                done = aCall(sender)
                ' Only a True result writes the return attribute and closes the form. A False
                ' result leaves the dialog open.
                If done Then
                    XETag.SetAttribute(Control.FromHandle(HwnCall), "return", "true")
                    Me.Close()
                End If
            Catch ex As Exception
                MessageBox.Show("Não encontrado.", String.Format("Método {0}", tmp), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
            End Try
        End If
        Return done

    End Function

    Private Function ExistNullValue() As Boolean
        ExistNullValue = False
        ' Finds the first TextBox picked by ControlsEntry with the nullvalue filter whose text is
        ' empty.
        Dim XTT As Control = (From X In XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[") Where X.Text = "").FirstOrDefault
        ExistNullValue = XTT IsNot Nothing
        If ExistNullValue Then MessageBox.Show("Necessário informar.", XETag.Caption(XTT), MessageBoxButtons.OK, MessageBoxIcon.None) : XTT.Focus()
    End Function

    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Dim active As Type = ActiveControl.GetType
        ' The match is by exact type, so subclasses of TextBox are not handled.
        Select Case active
            Case GetType(System.Windows.Forms.TextBox)
                ' Detaching the Funcs handlers stops them from running for this box while the form
                ' closes.
                RemoveHandler ActiveControl.Validating, AddressOf Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf Funcs.TextValidated
                Return ActiveControl
        End Select
        Return Nothing
    End Function

    Private Function ShowBrowse(sender As Control) As Boolean
        Dim stye As XElement = XElement.Parse(CType(Controls("GridStyle"), System.Windows.Forms.Label).Tag)
        Dim browse As New ETL.ETLBrowse() With {.ShowInTaskbar = False}
        browse.ShowBrowse(sender, stye, Nothing)
        browse.Dispose()
        Dim xe = XElement.Parse(sender.Tag.ToString)
        ' The choice is read back from the sender's Tag after browsing. If the Browse element is
        ' missing, this throws.
        Return xe.Element("Browse").Attribute("choice").Value = "true"
    End Function

    Private Function MeClose(sender As Button) As Boolean
        Funcs.DelFormquery(Name.ToString)
        ' Exceptions here are ignored so the form always closes.
        Try : CheckExitForm() : Catch : End Try
        Me.Close()
        Return True
    End Function

End Class
