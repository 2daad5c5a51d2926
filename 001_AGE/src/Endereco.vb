' Drives a Windows Forms screen for keeping addresses: it checks the user's access on load, maps
' function keys to save, delete and cancel, and has per-field handlers (Pre, Pos, Posx and True
' prefixes) that each take a control and return Boolean. The chosen country reshapes the
' postal-code and state fields through BRReset, and ClearFrom wipes every control at or after a
' tab position so later fields never keep stale values. Saving runs VDDataEntry and then one SQL
' batch that updates the row matching municipality, Logradouro, street and Altura, or inserts it.
' Deletion passes linked-row checks along with the DELETE. Side editors rename a municipality, a
' street or a CEP in their own transactions, a postal web service fills the address from a CEP,
' and a JSON list of a state's municipalities is written into the Municipio table.
Imports System.Data.SqlClient
Imports System.Net.Http
Imports ETL
Imports ETL.[Global]
Imports OForm
Imports FragsComps
Imports Newtonsoft.Json
Imports AGE.WSCorreio

Public Class Endereco
    ''' <summary>
    ''' Shape of one item of the municipality JSON array read in DownMunicipios. Newtonsoft.Json
    ''' fills id and nome from the matching keys, and id is later written to the MUNIBGE parameter
    ''' and text box.
    ''' </summary>
    Private Class IBGEMun
        Public Sub New()
        End Sub
        Public Property id As Double
        Public Property nome As String
    End Class
    ''' <summary>
    ''' Intercepts keys before the focused control sees them. Returning True consumes the key, and
    ''' every path that leaves the Select without returning reaches the base handler. Tab,
    ''' Shift+Tab, Ctrl+V and Ctrl+C get custom handling only when the focused control is a TextBox;
    ''' for any other control they fall through to normal processing.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        'https://www.geeksforgeeks.org/vb-net-keys-enumeration/
        Select Case True
            ' A Case is taken when its condition is True. Shift+Enter is matched with no action and
            ' passes on to the base handler.
            Case keyData = (Keys.Shift + Keys.Enter)
            Case keyData = Keys.Tab
                Dim Ctrl As System.Windows.Forms.Control = Control.FromHandle(msg.HWnd)
                ' Exact type comparison, so a control derived from TextBox does not match and
                ' keeps default Tab handling. The helper's Boolean becomes the return value and
                ' decides whether the key is consumed.
                If Ctrl.GetType = GetType(Windows.Forms.TextBox) Then
                    Return OForm.Funcs.TextTabEnter(Ctrl)
                End If
            Case keyData = (Keys.Shift + Keys.Tab)
                Dim Ctrl As System.Windows.Forms.Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType = GetType(Windows.Forms.TextBox) Then
                    Return OForm.Funcs.TextShiftTab(Ctrl)
                End If
            ' F1 through F11 are always consumed, including the keys TeclasAcao ignores, so none
            ' of them reaches the focused control. A modifier such as Shift adds a flag bit to
            ' keyData, which takes the value out of this range.
            Case keyData >= Keys.F1 And keyData <= Keys.F11
                TeclasAcao(keyData)
                Return True
            Case keyData = (Keys.Control Or Keys.V)
                Dim Ctrl As System.Windows.Forms.Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType = GetType(Windows.Forms.TextBox) Then
                    Return KeyBoard.KeybPaste(Ctrl)
                End If
            Case keyData = (Keys.Control Or Keys.C)
                Dim Ctrl As System.Windows.Forms.Control = Control.FromHandle(msg.HWnd)
                If Ctrl.GetType = GetType(Windows.Forms.TextBox) Then
                    Return KeyBoard.KeybCopy(Ctrl)
                End If
            ' Alt+F4 goes through MeClose, which detaches validation from the active text box
            ' before closing, and is consumed.
            Case keyData = (Keys.Alt Or Keys.F4)
                MeClose(Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Save and delete run only when the loaded access flags equal exactly 1. F4 and F6 have empty
    ''' cases, so they do nothing but are still consumed by ProcessCmdKey.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3 : CancelInput(True)
            Case Keys.F7 : If clsAcesso.Excluir = 1 Then DeleteForm()
            Case Keys.F5 : If clsAcesso.Gravar = 1 Then UPDateForm()
            Case Keys.F11
                ' Only under an attached debugger: creates an ETL.Programador and fills its DDE
                ' control with the form name twice, comma separated, e.g. "Endereco,Endereco,".
                If Debugger.IsAttached Then
                    Dim Ed As New ETL.Programador
                    With Ed
                        .Controls("DDE").Text = Name & "," & Name & ","
                    End With
                End If

            Case Keys.F4
            Case Keys.F6
        End Select
    End Sub
    ''' <summary>
    ''' Access row returned by GetAcesso; FormAcessos treats Nothing as no permission.
    ''' </summary>
    Private drAcesso As DataRow
    ''' <summary>
    ''' Permission flags read by TeclasAcao, the Activated handler and FormAcessos; released when
    ''' the form closes.
    ''' </summary>
    Private clsAcesso As AGEClass.Acessocls
    ''' <summary>
    ''' Each time the form becomes active it publishes its window handle in the MDI DDE text and
    ''' rebuilds the shared menu buttons from its own permissions. The last argument is Gravar +
    ''' Excluir, e.g. 1 + 0 = 1 when the user may save but not delete.
    ''' </summary>
    Private Sub Endereco_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = Me.Handle
        Aplicacao.MenuBotoes(clsAcesso.Gravar, 1, 1, clsAcesso.Excluir, 0, clsAcesso.Gravar + clsAcesso.Excluir)
    End Sub
    ''' <summary>
    ''' Tear-down order: the query registration for this form name is removed, the clipboard
    ''' emptied, every menu button flag set to 0, and the form disposes itself before ExitForm runs.
    ''' </summary>
    Private Sub Endereco_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        My.Computer.Clipboard.Clear()
        clsAcesso = Nothing
        BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    Private Sub Endereco_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' The form closes right after loading when the access check fails or when XESeletor
        ' returns False for its controls.
        If Not FormAcessos() Then
            MessageBox.Show("Acesso não autorizado", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Close()
        Else
            If Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then Close()
        End If
    End Sub
    ''' <summary>
    ''' Opens a browse dialog styled by the XML in the GridStyle label's Tag. The result is read
    ''' back from the sender's Tag afterwards, which must then hold a Browse element with a choice
    ''' attribute; only the exact string "true" gives True.
    ''' </summary>
    Private Function ShowBrowse(sender As System.Windows.Forms.Control) As Boolean
        Dim element As New XElement(XElement.Parse(CType(Controls("GridStyle"), Windows.Forms.Label).Tag))
        Dim Browse As New ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, element, Nothing)
        Browse.Dispose()
        Dim elemtag As New XElement(XElement.Parse(sender.Tag.ToString))
        Dim choice = elemtag.Element("Browse").Attribute("choice").Value
        Return choice = "true"
    End Function

    ''' <summary>
    ''' Shows the edit dialog for the button and returns True whatever the dialog does.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        Dim UniEditControl As New EditControl With {.ShowInTaskbar = False}
        UniEditControl.ShowForm(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Places an error icon on sender. The tag's error attribute may give alignment and padding,
    ''' and ",3,2" is appended as fallback values. Example: an attribute "1,5" gives "1,5,3,2", and
    ''' only the first two values, 1 and 5, are read. A leading comma is trimmed before splitting.
    ''' </summary>
    Private Sub ShowNoticia(sender As Object, msg As Object)
        Dim StrSender As String = XETag.Attribute(sender, "error") + ",3,2"
        Dim Str As String() = StrSender.TrimStart(",").Split(",")
        Noticia.SetIconAlignment(sender, System.Convert.ToInt32(Str(0)))
        Noticia.SetIconPadding(sender, System.Convert.ToInt32(Str(1)))
        Noticia.SetError(sender, msg)
    End Sub
    ''' <summary>
    ''' Setting an empty error text removes the icon for that control.
    ''' </summary>
    Private Function ClearNoticia(sender As Control) As Boolean
        Noticia.SetError(sender, "")
        Return True
    End Function
    ''' <summary>
    ''' Finds the first text box or label picked out by XETag.ControlsEntry with the nullvalue
    ''' filter that still carries an error icon. With showmsg set, it shows that error under the
    ''' control's caption and focuses the control only if it is a TextBox. The return value tells
    ''' whether such a control exists, whether or not a message was shown.
    ''' </summary>
    Private Function ExistNoticia(Optional showmsg As Boolean = True) As Boolean
        Dim Ctrl As System.Windows.Forms.Control = XETag.ControlsEntry(Controls.OfType(Of Control)(), New List(Of Control), {"TextBox", "Label"}, "nullvalue", {"0"}, "[").Where(Function(X) Noticia.GetError(X) <> "").FirstOrDefault
        Dim Abreerr As Boolean = (Ctrl IsNot Nothing)
        If Abreerr And showmsg Then
            MessageBox.Show(Noticia.GetError(Ctrl), XETag.Caption(Ctrl), MessageBoxButtons.OK, MessageBoxIcon.Information)
            If TypeOf Ctrl Is Windows.Forms.TextBox Then
                FocusControl(Ctrl)
            End If
        End If
        Return Abreerr
    End Function
    ''' <summary>
    ''' Required-field check. The first text box chosen by the same nullvalue "0" filter whose Text
    ''' is empty is reported and focused, and True is returned so the caller stops.
    ''' </summary>
    Private Function ExistNullValue() As Boolean
        Dim CtrlRet As Boolean = False
        Dim Ctrl As System.Windows.Forms.Control = XETag.ControlsEntry(Controls.OfType(Of System.Windows.Forms.TextBox), New List(Of Control), {"TextBox"}, "nullvalue", {"0"}, "[").Where(Function(X) X.Text = "").FirstOrDefault
        CtrlRet = (Ctrl IsNot Nothing)
        If CtrlRet Then
            MessageBox.Show("Necessário informar.", XETag.Caption(Ctrl), MessageBoxButtons.OK, MessageBoxIcon.None)
            FocusControl(Ctrl)
        End If
        Return CtrlRet
    End Function
    ''' <summary>
    ''' Focus is attempted only on a control that is both visible and enabled; otherwise nothing
    ''' happens.
    ''' </summary>
    Private Sub FocusControl(sender As Control)
        Select Case True
            Case sender.Visible And sender.Enabled
                sender.Focus()
        End Select
    End Sub
    ''' <summary>
    ''' Reconfigures the CEP, UF and IBGE fields for the country typed in sender. "brasil" in any
    ''' case, or an empty country, gives the 00000-000 CEP mask, Logradouro nullvalue 0 (the value
    ''' the empty-field check filters on), empty IBGE defaults, a two-character UF and an enabled
    ''' postal lookup. Any other country gives an F0 mask with "." as unformat, "99" IBGE defaults,
    ''' a five-character UF and a disabled lookup.
    ''' </summary>
    Private Sub BRReset(sender As TextBox)
        Dim CaracterByTextBox As Integer = 2
        Dim BR As String = sender.Text.ToLower
        Select Case BR
            Case "brasil", ""
                XETag.SetAttribute(Controls("CEP"), "format", "00000-000")
                XETag.SetAttribute(Controls("CEP"), "unformat", "-")
                XETag.SetAttribute(Controls("Logradouro"), "nullvalue", "0")
                XETag.SetAttribute(Controls("UFIBGE"), "defaultvalue", "")
                XETag.SetAttribute(Controls("MunIBGE"), "defaultvalue", "")
                XETag.SetAttribute(Controls("UF"), "focusfound", Controls("Municipio").Handle)
                Controls("CEPCorreio").Enabled = True
            Case Else
                XETag.SetAttribute(Controls("CEP"), "format", "F0")
                XETag.SetAttribute(Controls("CEP"), "unformat", ".")
                XETag.SetAttribute(Controls("Logradouro"), "nullvalue", "1")
                XETag.SetAttribute(Controls("UFIBGE"), "defaultvalue", "99")
                XETag.SetAttribute(Controls("MunIBGE"), "defaultvalue", "99")
                XETag.SetAttribute(Controls("UF"), "focusfound", Controls("Municipio").Handle)
                CaracterByTextBox = 5
                Controls("CEPCorreio").Enabled = False
        End Select
        ' MaxLength is applied once after the Select from the branch's value: 2 unless the country
        ' branch changed it to 5.
        CType(Controls("UF"), TextBox).MaxLength = CaracterByTextBox
    End Sub

    ''' <summary>
    ''' Fills an empty country from its defaultvalue and, along with it, Bacen from its own default.
    ''' Each value is also stored in the tag attribute that VDActiveControl restores from when
    ''' validation fails. A country that is already typed leaves both untouched.
    ''' </summary>
    Private Function PrePais(sender As Control) As Boolean
        If sender.Text = "" Then
            sender.Text = XETag.Attribute(sender, "defaultvalue")
            XETag.SetAttribute(sender, "tag", sender.Text)
            Controls("Bacen").Text = XETag.Attribute(Controls("Bacen"), "defaultvalue")
            XETag.SetAttribute(Controls("Bacen"), "tag", Controls("Bacen").Text)
        End If
        Return True
    End Function
    ''' <summary>
    ''' A country change resets the country-dependent formats first, then clears UF and every later
    ''' field by tab order.
    ''' </summary>
    Private Function PosPais(sender As Control) As Boolean
        BRReset(sender)
        ClearFrom(Controls("UF"))
        Return True
    End Function

    ''' <summary>
    ''' Clears Municipio and every later field in tab order.
    ''' </summary>
    Private Function PosUF(sender As TextBox) As Boolean
        ClearFrom(Controls("Municipio"))
        Return True
    End Function
    ''' <summary>
    ''' Outside Brazil it clears from UFIBGE onward and returns True; for "brasil" in any case it
    ''' leaves the fields alone and returns the default False. An empty country takes the Else
    ''' branch here, unlike in BRReset.
    ''' </summary>
    Private Function PosxUF(sender As TextBox) As Boolean
        Dim Abreerr As Boolean
        Dim BR As String = Controls("Pais").Text.ToLower
        Select Case BR
            Case "brasil"
            Case Else
                ClearFrom(Controls("UFIBGE"))

                Abreerr = True
        End Select
        Return Abreerr
    End Function
    'Município
    Private Function TrueMunicipio(sender As Control) As Boolean
        Controls("EditComps").Enabled = False
        Controls("DownMunicipio").Enabled = False
        ClearNoticia(sender)
        Return True
    End Function
    ''' <summary>
    ''' Prepares the shared EditComps button for renaming the municipality: tooltip, the focus
    ''' target after editing, and the EditaMunicipio model attribute. Renaming is offered only when
    ''' both the name and MunicipioNr are filled, and the IBGE download only when both country and
    ''' UF are filled.
    ''' </summary>
    Private Function PreMunicipio(sender As TextBox) As Boolean
        'EditCaption
        With CType(Controls("EditComps"), Galdenix.Button)
            .TipLabel = "Editar Município"
            .GoFocus = Controls("Logradouro").Handle
            .Enabled = sender.Text <> "" And Controls("MunicipioNr").Text <> ""
            XETag.SetAttribute(Controls("EditComps"), "model", "EditaMunicipio")
        End With
        'DownIBGEMunicipios
        With CType(Controls("DownMunicipio"), Galdenix.Button)
            .Enabled = Controls("Pais").Text <> "" And Controls("UF").Text <> ""
        End With
        Return True
    End Function
    ''' <summary>
    ''' Clears from Logradouro onward, sends focus to Logradouro and marks MUNIBGE as unchanged.
    ''' </summary>
    Private Function PosMunicipio(sender As TextBox) As Boolean
        ClearFrom(Controls("Logradouro"))
        XETag.SetAttribute(sender, "focusfound", Controls("Logradouro").Handle)
        XETag.SetAttribute(Controls("MUNIBGE"), "change", "false")
        Return True
    End Function
    ''' <summary>
    ''' Clears from MUNIBGE onward, sends focus to MUNIBGE and marks it as changed, so the IBGE code
    ''' is entered next.
    ''' </summary>
    Private Function PosxMunicipio(sender As TextBox) As Boolean
        ClearFrom(Controls("MUNIBGE"))
        XETag.SetAttribute(sender, "focusfound", Controls("MUNIBGE").Handle)
        XETag.SetAttribute(Controls("MUNIBGE"), "change", "true")
        Return True
    End Function
    'Endereço
    Private Function TrueEndereco(sender As Control) As Boolean
        Controls("EditComps").Enabled = False
        ClearNoticia(sender)
        Return True
    End Function

    ''' <summary>
    ''' Renaming the street is offered only for a stored address, so the street, Logradouro and
    ''' CodLog must all be filled. After a rename, focus goes to Altura.
    ''' </summary>
    Private Function PreEndereco(sender As TextBox) As Boolean
        'EditCaption
        With CType(Controls("EditComps"), Galdenix.Button)
            .TipLabel = "Editar Endereco"
            .GoFocus = Controls("Altura").Handle
            .Enabled = sender.Text <> "" And Controls("Logradouro").Text <> "" And Controls("CodLog").Text <> ""
            XETag.SetAttribute(Controls("EditComps"), "model", "EditaEndereco")
        End With
        Return True
    End Function

    ''' <summary>
    ''' Clears Altura and every later field.
    ''' </summary>
    Private Function PosxEndereco(sender As TextBox) As Boolean
        ClearFrom(Controls("Altura"))
        Return True
    End Function
    ''' <summary>
    ''' Blanking CodLog marks the form as holding no stored address. DeleteForm, the edit buttons
    ''' and GetCEPCorreio all test it for empty.
    ''' </summary>
    Private Function PosxAltura(sender As TextBox) As Boolean
        Controls("CodLog").Text = ""
        Return True
    End Function
    ''' <summary>
    ''' Flags the IBGE code as changed when its text differs from the last stored value in the tag
    ''' attribute. The Tag XML is parsed, changed and written back whole. Example: tag "123" with
    ''' text "124" gives change="true"; equal values give "false".
    ''' </summary>
    Private Function TrueMUNIBGE(sender As Control) As Boolean
        Dim elem As New XElement(XElement.Parse(sender.Tag))
        elem.SetAttributeValue("change", If(Not elem.@tag = sender.Text, "true", "false"))
        sender.Tag = elem.ToString
        Return True
    End Function
    'CEP
    Private Function TrueEdit(sender As Control) As Boolean
        Controls("EditComps").Enabled = False
        ClearNoticia(sender)
        Return True
    End Function
    ''' <summary>
    ''' Runs BRReset from the current country first, so the CEP tag carries that country's format.
    ''' Then it strips dashes and reformats the text with the tag's format, kbtype and unformat. The
    ''' IBGE code is marked unchanged.
    ''' </summary>
    Private Function TrueCEP(sender As Control) As Boolean
        Controls("EditComps").Enabled = False
        ClearNoticia(sender)
        BRReset(Controls("Pais"))
        XETag.SetAttribute(Controls("MUNIBGE"), "change", "false")
        sender.Text = sender.Text.Replace("-", "")
        Dim element As New XElement(XElement.Parse(sender.Tag))
        sender.Text = KeyBoard.FormataDados(sender.Text, element.@format, element.@kbtype, element.@unformat)
        Return True
    End Function

    ''' <summary>
    ''' Editing the CEP is offered only when a CEP and a CodLog are present. Afterwards, focus goes
    ''' to UF.
    ''' </summary>
    Private Function PreCep(sender As TextBox) As Boolean
        'EditCaption
        With CType(Controls("EditComps"), Galdenix.Button)
            .TipLabel = "Editar CEP"
            .GoFocus = Controls("UF").Handle
            .Enabled = sender.Text <> "" And Controls("CodLog").Text <> ""
            XETag.SetAttribute(Controls("EditComps"), "model", "EditaCEP")
        End With
        Return True
    End Function

    ''' <summary>
    ''' Clears UF and every later field, then sets the form's ByPass flag.
    ''' </summary>
    Private Function PosxCEP(sender As TextBox) As Boolean
        ClearFrom(Controls("UF"))
        ByPass = True
        Return True
    End Function
    ''' <summary>
    ''' Clears sender and later fields, resets the editing state and re-enables the postal lookup
    ''' that BRReset or GetCEPCorreio may have disabled.
    ''' </summary>
    Private Function ClearCEP(sender As Control) As Boolean
        ClearFrom(sender)
        TrueEdit(sender)
        Controls("CEPCorreio").Enabled = True
        Return True
    End Function

    ''' <summary>
    ''' Changes the CEP of the stored address CodLog to the NewValue text of the edit panel, inside
    ''' one transaction. Before updating, it looks for an address in the same municipality that
    ''' already has that CEP and refuses with that address's description. A new value ending in
    ''' "000" skips the search: the query with 'Where 1=2' returns no row, ExecuteScalar gives
    ''' Nothing, and the update runs. The result is True only when a row was updated.
    ''' </summary>
    Private Function EditCEP(sender As Galdenix.Button) As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        Dim MsgRet As Object
        Dim CmdText As String
        Dim mitens As List(Of Control)
        Dim parametros As List(Of SqlParameter)
        Dim Itens As Integer
        Dim MsgEdit As String
        Dim MsgLogs As String
        Dim cepnovo As String
        CmdText = ""
        If sender.ParentForm.Controls("NewValue").Text.EndsWith("000") Then
            CmdText = "Select Null ret Where 1=2"
        Else
            CmdText = "Select Top 1 Concat(Logradouro,' ',Endereco,IIF(Altura='','',concat(' - Altura ',Altura))) ret From Endereco Where MunicipioNr=@MunicipioNr and CEP=@CEP"
        End If

        Itens = 0
        MsgEdit = ""
        MsgLogs = ""
        SetUSer()
        mitens = New List(Of Control) From {Controls("UserAlt"), Controls("Atualizado")}

        parametros = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(mitens, parametros, False)

        ' The dash is removed before CDec, e.g. "88010-000" becomes 88010000. CDec needs a numeric
        ' string, as it does for MunicipioNr and CodLog below.
        cepnovo = sender.ParentForm.Controls("NewValue").Text.Replace("-", "")
        parametros.Add(New SqlParameter("@CEP", CDec(cepnovo)))
        parametros.Add(New SqlParameter("@MunicipioNr", CDec(Controls("MunicipioNr").Text)))
        parametros.Add(New SqlParameter("@CodLog", CDec(Controls("CodLog").Text)))
        Using Transaction = SQLConnect.BeginTransaction()
            Try
                Using Command As New SqlCommand With {.CommandText = CmdText, .Connection = SQLConnect, .Transaction = Transaction}
                    Command.Parameters.AddRange(parametros.ToArray)
                    MsgRet = Command.ExecuteScalar
                    ' ExecuteScalar returns Nothing when the query yields no row; that is the only
                    ' case that goes on to the update.
                    Select Case MsgRet Is Nothing
                        Case True
                            Command.CommandText = "UPDate Endereco Set CEP=@CEP Where CodLog=@CodLog"
                            Itens = Command.ExecuteNonQuery
                            ' An update that matches no CodLog becomes a DataException, so the
                            ' rollback path and its message apply.
                            If Itens = 0 Then Throw New AGEClass.DataException("Não foi possível Editar CEP.")
                            MsgEdit = "CEP editado com sucesso."
                        Case Else
                            Throw New AGEClass.DataException(String.Format("CEP pertence ao Endereço abaixo.{0}{1}.", vbCr, MsgRet.ToString))
                    End Select
                End Using
                Transaction.Commit()
            Catch ex As AGEClass.DataException
                Transaction.Rollback()
                Itens = 0
                MsgEdit = ex.Message
            Catch ex As Exception
                Transaction.Rollback()
                Itens = 0
                MsgEdit = "Não foi possível Editar CEP."
                MsgLogs = ex.Message
            End Try
        End Using
        If Not MsgLogs = "" Then
            DGCodes.AGESaveLog(String.Format("{0}-EditCEP", Name), MsgEdit, MsgLogs)
        End If
        If Not MsgEdit = "" Then
            MessageBox.Show(MsgEdit, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        ' On success the CEP field and its tag attribute take the new value, and the button's
        ' GoFocus moves to UF.
        If Itens > 0 Then
            Controls("CEP").Text = sender.ParentForm.Controls("NewValue").Text
            XETag.SetAttribute(Controls("CEP"), "tag", Controls("CEP").Text)
            sender.GoFocus = Controls("UF").Handle
        End If
        Return Itens > 0
    End Function

    ''' <summary>
    ''' Generic clear handler: the same as ClearCEP, without re-enabling the postal lookup.
    ''' </summary>
    Private Function ClearSender(sender As Control) As Boolean
        'Editcaption
        ClearFrom(sender)
        'trueedit
        TrueEdit(sender)
        Return True
    End Function
    ''' <summary>
    ''' Clears sender and every top-level control whose TabIndex is at least sender's; controls
    ''' inside containers are not in Me.Controls and are not tested. Example: with UF at TabIndex 6,
    ''' controls with TabIndex 6, 7, 8 and up go to ClearControls, and those at 0 to 5 are kept.
    ''' </summary>
    Private Function ClearFrom(sender As Control) As Boolean
        Dim PontoEntrada As Integer = sender.TabIndex
        Dim Group As List(Of Control) = Controls.OfType(Of Control).Where(Function(T) T.TabIndex >= PontoEntrada).ToList
        OForm.Controls.ClearControls(Group)

        Return True
    End Function
    ''' <summary>
    ''' Cancel action (F3). Validation handlers are taken off the active text box first, so clearing
    ''' the error icons and running ext.LoadMoment do not validate it, and they are put back
    ''' afterwards. Focus then goes to the last visible, enabled, tab-stop text box in Controls
    ''' collection order.
    ''' </summary>
    Private Sub CancelInput(Optional focus As Boolean = True)
        Dim Ctrl As Control = CheckExitForm()
        Noticia.Clear()
        ext.LoadMoment(Me, True)
        XETag.SetAttribute(Controls("MUNIBGE"), "change", "false")
        If Ctrl IsNot Nothing Then
            RestoreTextValidating(Ctrl)
        End If
        If focus Then
            Controls.OfType(Of TextBox).Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()
        End If
    End Sub
    ''' <summary>
    ''' Validates the active control only when it is a TextBox. On success its error icon is
    ''' cleared; on failure its text reverts to the tag attribute. With no active control, or a
    ''' control of any other type, the result is True.
    ''' </summary>
    Private Function VDActiveControl() As Boolean
        Dim boolret = True
        Select Case True
            Case ActiveControl Is Nothing
            Case ActiveControl.GetType = GetType(TextBox)
                boolret = OForm.Funcs.VDActiveControl(ActiveControl)
                If boolret Then
                    Noticia.SetError(ActiveControl, "")
                Else
                    ActiveControl.Text = XETag.Attribute(ActiveControl, "tag")
                End If

            Case Else
        End Select

        Return boolret
    End Function

    ''' <summary>
    ''' Select Case True runs the checks in order and stops at the first True case: a failed
    ''' active-control validation, then an empty required field, then a remaining error icon. Each
    ''' check shows its own message, so at most one message appears. A lost connection returns False
    ''' before any check runs.
    ''' </summary>
    Private Function VDDataEntry() As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        Dim EntryOk As Boolean = False
        Select Case True
            Case Not VDActiveControl()
            Case ExistNullValue()
                'mesagem ja exibida na function ExistNullValue
            Case ExistNoticia()
                'mensagem ja exibida na function ExistNoticia
            Case Else
                EntryOk = True
        End Select
        Return EntryOk
    End Function

    ''' <summary>
    ''' Save action (F5). Returns 0 without touching the database when validation fails. SetUSer
    ''' runs first so the user and timestamp fields hold current values when parameters are built.
    ''' On success the form is reset by CancelInput; errors are logged and shown.
    ''' </summary>
    Private Function UPDateForm() As Integer
        'Magenta int/string/string
        Dim msg As (MagentaInt As Integer, MagentaStr As String, LogMsg As String)
        msg.MagentaInt = 0              'Amarelo Resultado Msgbox
        msg.MagentaStr = ""             'Azul Mensagem Para o Usuario
        msg.LogMsg = ""                 'Verde Erro de programação
        SetUSer()
        Select Case True
            Case Not VDDataEntry() : Return msg.MagentaInt
        End Select

        msg = UpInsForm()
        If Not msg.LogMsg = "" Then DGCodes.AGESaveLog("Endereco-UPDateForm", msg.MagentaStr, msg.LogMsg)
        If Not msg.MagentaStr = "" Then MessageBox.Show(msg.MagentaStr, Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        If msg.MagentaInt > 0 Then CancelInput()
        Return msg.MagentaInt
    End Function
    Private Function UpInsForm() As (Integer, String, String)
        'Magenta int/string/string
        Dim msg As (MagentaInt As Integer, MagentaStr As String, LogMsg As String)
        msg.MagentaInt = 1              'Amarelo Resultado Msgbox
        msg.MagentaStr = ""             'Azul Mensagem Para o Usuario
        msg.LogMsg = ""                 'Verde Erro de programação
        ' Altura's nullvalue is 0 only while parameters are built and is set back to 1 right
        ' after, so later checks see 1.
        XETag.SetAttribute(Controls("Altura"), "nullvalue", 0)
        ' Controls are picked by tag markers: ".tb+" controls go into both statements, ".u+"
        ' labels only into the UPDATE, and ".u-" labels only into the INSERT. Parameters are made
        ' from all three groups, so the batch can bind every name it uses.
        Dim mitens = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False,
                                          {".tb+"})
        Dim mLabels = OForm.Controls.SelectCtrls(Controls.OfType(Of Label),
                                           "insert", False, {".u+"})
        Dim mLabelsIns = OForm.Controls.SelectCtrls(Controls.OfType(Of Label),
                                              "insert", False, {".u-"})
        Dim parametros As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(mitens.Concat(mLabels).Concat(mLabelsIns), parametros, False)
        XETag.SetAttribute(Controls("Altura"), "nullvalue", 1)

        Dim Update As String = "UPDate Endereco Set "
        Dim CmdUp As String = " Where CodLog=@ret"

        For Each item As System.Windows.Forms.Control In mitens.Concat(mLabels)
            ' Each column is written as alias=@controlName, e.g. a control Endereco with alias
            ' Endereco adds "Endereco=@Endereco,". The trailing comma is trimmed after the loop.
            Update = Update & XETag.AliasIns(item) & "=@" & item.Name & ","
        Next
        Update = Update.TrimEnd(",")

        Dim CommandInsert As String = "Insert Into Endereco("
        Dim CommandInsertValues As String = ") Values("
        For Each item As System.Windows.Forms.Control In mitens.Concat(mLabelsIns)
            CommandInsert = CommandInsert & XETag.AliasIns(item) & ","
            CommandInsertValues = CommandInsertValues & "@" & item.Name & ","
        Next
        CommandInsert = CommandInsert.TrimEnd(",")
        CommandInsertValues = CommandInsertValues.TrimEnd(",") & ")"
        mitens = Enumerable.Empty(Of System.Windows.Forms.Control)()
        ' The format puts the INSERT in the branch where no row was found, and the UPDATE with '
        ' Where CodLog=@ret' in the other; vbCr only separates statements. The lookup parameters
        ' @MunicipioNr, @Logradouro, @Endereco and @Altura must be among the parameters built
        ' above.
        Dim Cmdtext = String.Format("Declare @ret as Decimal;{0} Select @ret=CodLog From Endereco Where MunicipioNr=@MunicipioNr And Logradouro=@Logradouro And Endereco=@Endereco And Altura=@Altura{1}
 if @ret Is Null begin {2}{3}SELECT SCOPE_IDENTITY() ret end{4} else begin {5}{6} Select @ret ret end", vbCr,
                                        vbCr,
                                        CommandInsert + CommandInsertValues,
                                        vbCr,
                                        vbCr,
                                        Update + CmdUp,
                                        vbCr)
        Using transaction = ETL.[Global].SQLConnect.BeginTransaction()
            If msg.MagentaInt > 0 Then
                Try
                    Using Command As New SqlCommand With {.CommandText = Cmdtext, .Connection = ETL.[Global].SQLConnect, .Transaction = transaction}
                        Command.Parameters.AddRange(parametros.ToArray)

                        Dim LastId As Object = Command.ExecuteScalar
                        ' IsNumeric rejects a DBNull result, so a batch that returns no identity
                        ' counts as failure. The commit runs in either case.
                        Select Case IsNumeric(LastId)
                            Case True
                                msg.MagentaInt = 1
                            Case Else
                                msg.MagentaInt = 0
                        End Select
                        transaction.Commit()
                        If msg.MagentaInt = 0 Then msg.MagentaStr = "Não foi possível gravar Endereço."
                    End Using
                Catch ex As Exception
                    transaction.Rollback()
                    msg.MagentaInt = 0
                    msg.LogMsg = "Endereco-EditForm-" & ex.Message
                    msg.MagentaStr = "Não foi possível gravar Endereço."
                End Try
            End If
        End Using
        Return msg
    End Function
    Private Function DeleteForm() As Integer
        'Magenta str/str
        Dim msg As (MagentaStr As String, LogMsg As String)
        msg.MagentaStr = ""             'Amarelo Mensagem Para o Usuario
        msg.LogMsg = ""                 'Verde Erro de programação
        Select Case True
            ' With no CodLog, MagentaStr stays empty. This branch also ends in CancelInput and
            ' returns 1. When the user answers No, the form is kept and 0 is returned.
            Case Controls("CodLog").Text = ""
                ActiveControl.Focus()
            Case MessageBox.Show("Deseja realmente excluir o Endereço?", Text, MessageBoxButtons.YesNo) = DialogResult.No
                ActiveControl.Focus()
                Return 0
            Case Else
                Dim CommandText As String = "Delete From Endereco Where CodLog=@CodLog"
                Dim Parameters As New List(Of SqlParameter)
                ' CDec requires CodLog to be numeric; an empty CodLog was already taken by the
                ' first branch.
                Parameters.Add(New SqlParameter("@CodLog", CDec(Controls("CodLog").Text)))
                Dim TesteVinc = New ArrayList
                TesteVinc.Add("Select Top 1 Concat('Colaborador ',Colaborador,'-',ColaboradorNr,', possuí este Endereco como Comercial') ret From Colaborador Where CodLogc=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Colaborador ',Colaborador,'-',ColaboradorNr,', possuí este Endereco como Logística') ret From Colaborador Where CodLoge=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Empresa ',PVenda,'-',PVendaNr,', possuí este Endereco como Comercial') ret From PVenda Where CodLogc=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Empresa ',PVenda,'-',PVendaNr,', possuí este Endereco como Logística') ret From PVenda Where CodLoge=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', possuí este Endereco como Comercial') ret From PedidoVenda Where cCodLog=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', possuí este Endereco como Entrega') ret From PedidoVenda Where eCodLog=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Pedido de Venda ',Serie,'-',PedidoNr,', possuí este Endereco como Retirada') ret From PedidoVenda Where rCodLog=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', possuí este Endereco como Comercial') ret From PedidoCompra Where cCodLog=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', possuí este Endereco como Entrega') ret From PedidoCompra Where eCodLog=@CodLog")
                TesteVinc.Add("Select Top 1 Concat('Pedido de Compra ',Serie,'-',PedidoNr,', possuí este Endereco como Retirada') ret From PedidoCompra Where rCodLog=@CodLog")
                msg = DBSQL.Funcs.DeleteRow(TesteVinc, CommandText, Parameters)
        End Select
        ' Here LogMsg is passed as the second argument and the third is empty, unlike the save
        ' paths.
        If Not msg.LogMsg = "" Then DGCodes.AGESaveLog("Endereco-DeleteForm", msg.LogMsg, "")
        If Not msg.MagentaStr = "" Then
            MessageBox.Show(msg.MagentaStr, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            ActiveControl.Focus()
        Else
            CancelInput()
        End If
        ' IIf returns Object; the 1 or 0 is converted to Integer on return.
        Return IIf(msg.MagentaStr = "", 1, 0)
    End Function

    ''' <summary>
    ''' Loads this form's permissions for the current application and user. GetAcesso returns the
    ''' access row and receives clsAcesso, which is read right after. Access requires both a row and
    ''' Ler greater than 0.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim Qy As New QSQL.UserApl
        Me.drAcesso = Qy.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, AGEDeclares.EPC.UserNr, Me.clsAcesso)
        Dim Aplicativo As Boolean = (Not Me.drAcesso Is Nothing)
        Dim Leitura As Boolean = Me.clsAcesso.Ler > 0
        Return Aplicativo And Leitura
    End Function
    ''' <summary>
    ''' When the active control is a TextBox, the shared Validating and Validated handlers are
    ''' detached from it and the control is returned, so the caller can reattach them with
    ''' RestoreTextValidating. With no active control, or one of any other type, it returns Nothing
    ''' and changes nothing. Calls must be paired, or the box stops validating.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Dim CtrlType As Type = ActiveControl.GetType                 'Switch
        Select Case True
            Case CtrlType = GetType(TextBox)
                RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
                RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
                Return ActiveControl
            Case Else
                Return Nothing
        End Select
    End Function
    ''' <summary>
    ''' Counterpart of CheckExitForm. AddHandler does not check for duplicates, so a call without a
    ''' preceding detach attaches the handlers twice.
    ''' </summary>
    Private Sub RestoreTextValidating(sender As TextBox)
        AddHandler sender.Validating, AddressOf OForm.Funcs.TextValidating
        AddHandler sender.Validated, AddressOf OForm.Funcs.TextValidated
    End Sub

    ''' <summary>
    ''' Fills the address from the postal web service. Guards: a country and a CEP are required, and
    ''' an address that already has a CodLog is not looked up; each guard shows a message and
    ''' returns True. The service call is waited on with .Result, so the UI thread blocks until it
    ''' ends. UF and then Municipio are checked with ReadTable, and a failure blanks that field and
    ''' stops. All other paths return Correio, which stays False.
    ''' </summary>
    Private Function GetCEPCorreio(sender As Control) As Boolean
        Select Case True
            Case Controls("Pais").Text = ""
                MessageBox.Show("Necessário informar um Pais", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            Case Controls("CEP").Text = ""
                MessageBox.Show("Necessário informar um Código de endereçamento postal.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            Case Controls("Codlog").Text <> ""
                MessageBox.Show("CEP já cadastrado no AGE.", Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
        End Select

        Cursor.Current = Cursors.WaitCursor
        Dim CEPCorreio = Controls("CEP").Text
        Dim Correio As Boolean = False
        Dim dcorreio = New AtendeClienteClient
        Try
            Dim RetCorreio = dcorreio.consultaCEPAsync(CEPCorreio).Result
            If Not RetCorreio Is Nothing Then
                Controls("UF").Text = RetCorreio.[return].uf
                Dim Municipio As Boolean = OForm.Funcs.ReadTable(Controls("UF"))
                If Not Municipio Then
                    Controls("UF").Text = ""
                    MessageBox.Show("Erro ao tentar localizar UF.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return True
                End If
                Controls("Municipio").Text = RetCorreio.[return].cidade
                Dim UF As Boolean = OForm.Funcs.ReadTable(Controls("Municipio"))
                If Not UF Then
                    Controls("Municipio").Text = ""
                    MessageBox.Show("Erro ao tentar localizar Município.", Text, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return True
                End If
                ' The street line is split at its first space: the first word goes to Logradouro
                ' and the rest to Endereco. Example: "Rua das Flores" gives "Rua" and Substring(4,
                ' 14 - 3 - 1 = 10) = "das Flores". A single word leaves Logradouro empty.
                Dim dado() As String = RetCorreio.[return].[end].Split(" ")
                If dado.Length > 1 Then
                    Controls("Logradouro").Text = dado(0)
                    Controls("Endereco").Text = RetCorreio.[return].[end].Substring(dado(0).Length + 1, RetCorreio.[return].[end].Length - dado(0).Length - 1)
                Else
                    Controls("Logradouro").Text = ""
                    Controls("Endereco").Text = RetCorreio.[return].[end]
                End If
                ' The bairro value fills both Regiao and Bairro.
                Controls("Regiao").Text = RetCorreio.[return].bairro
                Controls("Bairro").Text = RetCorreio.[return].bairro
                ' complemento2 is cut to Altura's MaxLength, keeping its end. Example: with
                ' MaxLength 10 and a 14-character value, the substring starts at index 4 and keeps
                ' the last 10 characters.
                Dim maxLen As Integer = CType(Controls("Altura"), TextBox).MaxLength
                Dim RetLen As Integer = RetCorreio.[return].complemento2.Length
                If RetLen > maxLen Then
                    Dim iniciotexto As Integer = RetLen - maxLen
                    Controls("Altura").Text = RetCorreio.[return].complemento2.Substring(iniciotexto, maxLen)
                Else
                    Controls("Altura").Text = RetCorreio.[return].complemento2
                End If
                ' The lookup button is disabled and CodLog cleared, so saving goes through the
                ' upsert by municipality and street. The field the cursor leaves (CEP or UF) is
                ' not validated again, which would clear what was filled after it.
                Controls("CEPCorreio").Enabled = False
                Controls("CodLog").Text = ""
                Dim Ctrl As Control = CheckExitForm()
                Controls("Endereco").Focus()
                If Ctrl IsNot Nothing Then RestoreTextValidating(Ctrl)
            Else
                ' A reply of Nothing blanks CEP and CodLog.
                Controls("CEP").Text = ""
                Controls("CodLog").Text = ""
            End If
        Catch ex As Exception
            ' Any failure in the call or while filling fields shows one generic message and blanks
            ' CEP and CodLog.
            MessageBox.Show("Não foi possível localizar CEP.", Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            Controls("CEP").Text = ""
            Controls("CodLog").Text = ""
        Finally
            ' A faulted client channel cannot be closed normally, so it is aborted; otherwise it
            ' is closed.
            If dcorreio.State = System.ServiceModel.CommunicationState.Faulted Then
                dcorreio.Abort()
            Else
                dcorreio.Close()
            End If
        End Try
        Cursor.Current = Cursors.Default
        Return Correio
    End Function
    ''' <summary>
    ''' Button handler. It starts the Async Sub DownMunicipios and returns True as soon as that
    ''' method reaches its first Await, before the download ends.
    ''' </summary>
    Private Function DownIBGEMunicipios(sender As Galdenix.Button) As Boolean
        DownMunicipios()
        Return True
    End Function
    ''' <summary>
    ''' Stamps the current user number into the defaultvalue of UserCad and UserAlt. It writes the
    ''' current time to Cadastrado and Atualizado as day/month/year and 24-hour time with
    ''' milliseconds. Every save path calls it before building parameters.
    ''' </summary>
    Private Sub SetUSer()
        Dim ListCtrl As String() = {"UserCad", "UserAlt"}
        For Each item In ListCtrl
            XETag.SetAttribute(Controls(item), "defaultvalue", keyUserNr.ToString)
        Next
        Controls("Cadastrado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Controls("Atualizado").Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
    End Sub

    ''' <summary>
    ''' Opens the edit panel named by sender's parent attribute. When FindControlByName returns
    ''' IntPtr.Zero, False is returned and nothing is shown. Otherwise focus after the button goes
    ''' to NewCodigo, the caption copies the button's tooltip, and dkConfirma's tab target is
    ''' NewCodigo.
    ''' </summary>
    Private Function ShowdkEdit(sender As Galdenix.Button) As Boolean
        Dim IDPanel = XETag.Attribute(sender, "parent")
        Dim CTLPanel As IntPtr = OForm.Funcs.FindControlByName(Me, IDPanel)
        If CTLPanel = IntPtr.Zero Then Return False
        Dim Panel As Panel = DirectCast(Control.FromHandle(CTLPanel), Panel)
        sender.GoFocus = Panel.Controls("NewCodigo").Handle
        Panel.Controls("dkCaption").Text = sender.TipLabel
        XETag.SetAttribute(Panel.Controls("dkConfirma"), "tabfocus", Panel.Controls("NewCodigo").Handle)

        Panel.Visible = True
        Return True
    End Function
    Private Function EditMunicipio(sender As Galdenix.Button) As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        'Magenta int/string/string
        Dim msg As (MagentaInt As Integer, MagentaStr As String, LogMsg As String)
        msg.MagentaInt = 0
        msg.MagentaStr = ""
        msg.LogMsg = ""
        Dim CmdUpdate As String
        Dim Cmdtext As String
        SetUSer()
        Dim parametros As New List(Of SqlParameter)
        parametros.Add(New SqlParameter("@Municipio", sender.ParentForm.Controls("NewValue").Text))
        parametros.Add(New SqlParameter("@MunicipioNr", CDec(Controls("MunicipioNr").Text)))
        Dim mitens As New List(Of Control) From {Controls("UserAlt"), Controls("Atualizado")}
        DBSQL.Funcs.CtrlsParameters(mitens, parametros, False)
        CmdUpdate = "Update Municipio Set Municipio=@Municipio,UserAlt=@UserAlt,Atualizado=@Atualizado Where MunicipioNr=@MunicipioNr"
        Cmdtext = String.Format("Declare @ret as varchar(250);{0} Select @ret=Concat('Já existe Município este nome.(',MunicipioNr,')') From Municipio
 Where Municipio=@Municipio And Not MunicipioNr=@MunicipioNr{1} if @ret Is null begin {2}{3}{4} SELECT @@ROWCOUNT ret end {5} else Select @ret ret ",
                                vbCr,
                                vbCr,
                                vbCr,
                                CmdUpdate,
                                vbCr,
                                vbCr)
        Using transaction = SQLConnect.BeginTransaction()
            Try
                Using Command As New SqlCommand With {.CommandText = Cmdtext, .Connection = SQLConnect, .Transaction = transaction}
                    Command.Parameters.AddRange(parametros.ToArray)
                    Dim RetornoSQL As Object = Command.ExecuteScalar
                    Select Case IsNumeric(RetornoSQL)
                        Case True
                            msg.MagentaInt = CType(RetornoSQL, Integer)
                            msg.MagentaStr = "Munícipio editado com sucesso."
                        Case Else
                            Throw New AGEClass.DataException(RetornoSQL.ToString)
                    End Select
                End Using
                transaction.Commit()
            Catch ex As AGEClass.DataException
                transaction.Rollback()
                msg.MagentaInt = 0
                msg.MagentaStr = ex.Message
            Catch ex As Exception
                transaction.Rollback()
                msg.MagentaInt = 0
                msg.MagentaStr = "Não foi possível Editar Nome do Município."
                msg.LogMsg = ex.Message
            End Try
        End Using
        If Not msg.LogMsg = "" Then
            DGCodes.AGESaveLog(String.Format("{0}-EditMunicipio", Name), msg.MagentaStr, msg.LogMsg)
        End If
        If Not msg.MagentaStr = "" Then
            MessageBox.Show(msg.MagentaStr, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        If msg.MagentaInt > 0 Then
            Controls("Municipio").Text = sender.ParentForm.Controls("NewValue").Text
            XETag.SetAttribute(Controls("Municipio"), "tag", Controls("Municipio").Text)
            sender.GoFocus = Controls("Logradouro").Handle
        End If
        Return msg.MagentaInt > 0
    End Function
    ''' <summary>
    ''' Renames the stored street of CodLog. Duplicates are looked for within the same municipality
    ''' and Logradouro, excluding this CodLog. As in EditMunicipio, a found duplicate comes back as
    ''' text, is raised as a DataException and rolls back. After success, the street text and its
    ''' tag take the new name and focus moves to Altura.
    ''' </summary>
    Private Function EditEndereco(sender As Galdenix.Button) As Boolean
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        'Magenta int/string/string
        Dim msg As (MagentaInt As Integer, MagentaStr As String, LogMsg As String)
        msg.MagentaInt = 0
        msg.MagentaStr = ""
        msg.LogMsg = ""
        Dim CmdUpdate As String
        Dim Cmdtext As String
        SetUSer()

        Dim mitens As New List(Of Control) From {Controls("UserAlt"), Controls("Atualizado")}
        Dim parametros As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(mitens, parametros, False)
        parametros.Add(New SqlParameter("@Endereco", sender.ParentForm.Controls("NewValue").Text))
        parametros.Add(New SqlParameter("@Logradouro", Controls("Logradouro").Text))
        parametros.Add(New SqlParameter("@CodLog", CDec(Controls("CodLog").Text)))
        parametros.Add(New SqlParameter("@MunicipioNr", CDec(Controls("MunicipioNr").Text)))

        CmdUpdate = "Update Endereco Set Endereco=@Endereco,UserAlt=@UserAlt,Atualizado=@Atualizado Where CodLog=@CodLog"
        Cmdtext = String.Format("Declare @ret as varchar(250);{0} Select @ret=Concat('Já existe Endereco este nome.(',CodLog,')') From Endereco
 Where MunicipioNr=@MunicipioNr And Logradouro=@Logradouro And Endereco=@Endereco And Not CodLog=@CodLog{1} if @ret Is null begin {2}{3}
 SELECT @@ROWCOUNT ret end {4} else Select @ret ret ",
                                vbCr,
                                vbCr,
                                vbCr,
                                CmdUpdate,
                                vbCr)
        DBSQL.Funcs.ClipDeclare(parametros)
        Using transaction = SQLConnect.BeginTransaction()
            Try
                Using Command As New SqlCommand With {.CommandText = Cmdtext, .Connection = SQLConnect, .Transaction = transaction}
                    Command.Parameters.AddRange(parametros.ToArray)
                    Dim RetornoSQL As Object = Command.ExecuteScalar
                    Select Case IsNumeric(RetornoSQL)
                        Case True
                            msg.MagentaInt = CType(RetornoSQL, Integer)
                            msg.MagentaStr = "Endereco editado com sucesso."
                        Case Else
                            Throw New AGEClass.DataException(RetornoSQL.ToString)
                    End Select
                End Using
                transaction.Commit()
            Catch ex As AGEClass.DataException
                transaction.Rollback()
                msg.MagentaInt = 0
                msg.MagentaStr = ex.Message
            Catch ex As Exception
                transaction.Rollback()
                msg.MagentaInt = 0
                msg.MagentaStr = "Não foi possível Editar Endereço."
                msg.LogMsg = ex.Message
            End Try
        End Using
        If Not msg.LogMsg = "" Then
            DGCodes.AGESaveLog(String.Format("{0}-EditEndereco", Name), msg.MagentaStr, msg.LogMsg)
        End If
        If Not msg.MagentaStr = "" Then
            MessageBox.Show(msg.MagentaStr, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
        If msg.MagentaInt > 0 Then
            Controls("Endereco").Text = sender.ParentForm.Controls("NewValue").Text
            XETag.SetAttribute(Controls("Endereco"), "tag", Controls("Endereco").Text)
            sender.GoFocus = Controls("Altura").Handle
        End If
        Return msg.MagentaInt > 0
    End Function

    ''' <summary>
    ''' Detaches validation from the active text box so its handlers do not run during Close. Any
    ''' error while detaching is ignored, so the form still closes, and the handlers are not
    ''' reattached.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch
        End Try
        Close()
        Return True
    End Function

    ''' <summary>
    ''' Downloads the municipalities of the current UF as JSON and writes each into Municipio. For
    ''' each one, a batch looks up the row by Pais, UF and name, inserts it when missing, or else
    ''' updates its MUNIBGE code, with user and time fields from SetUSer. As an Async Sub it cannot
    ''' be awaited and its exceptions never reach callers, so both catches show messages here. A
    ''' non-success status shows nothing.
    ''' </summary>
    Private Async Sub DownMunicipios()
        Cursor.Current = Cursors.WaitCursor
        'https://servicodados.ibge.gov.br/api/v1/localidades/estados/SC/municipios
        Dim url = String.Format(My.Settings.URLIBGE, Controls("UF").Text)
        Dim client As New HttpClient
        client.DefaultRequestHeaders.Add("cache-control", "no-cache")
        Try
            Using result = Await client.GetAsync(url)
                If result.IsSuccessStatusCode Then
                    Using response = result.Content
                        Dim resstr As String = Await response.ReadAsStringAsync()
                        If Not resstr Is Nothing Then
                            Try
                                SetUSer()
                                Dim dataList As List(Of IBGEMun) = JsonConvert.DeserializeObject(Of List(Of IBGEMun))(resstr)
                                ' btrans is the last index; an empty list gives -1 and the loop
                                ' does not run.
                                Dim btrans As Integer = dataList.Count - 1
                                Dim ctrans As Integer = 0
                                ' Parameters come from controls marked ".m-", ".m+", ".u+" or
                                ' ".u-". Among them, @Municipio and @MUNIBGE are overwritten for
                                ' each item.
                                Dim Itens As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".m-", ".m+", ".u+", ".u-"})
                                Dim Parameters As New List(Of SqlParameter)
                                DBSQL.Funcs.CtrlsParameters(Itens, Parameters, False)
                                Dim CmdUpdate As String = "UPDate Municipio Set MUNIBGE=@MUNIBGE,UserAlt=@UserAlt,Atualizado=@Atualizado Where MunicipioNr=@ret"
                                Dim CmdInsert As String = "Insert Into Municipio(Pais,UF,Municipio,MUNIBGE,UserCad,Cadastrado) Values(@Pais,@UF,@Municipio,@MUNIBGE,@UserCad,@Cadastrado)"
                                Itens = Enumerable.Empty(Of Control)()
                                Dim Cmdtext = String.Format("Declare @ret as decimal;{0} Select @ret=MunicipioNr From Municipio Where Pais=@Pais And UF=@UF And Municipio=@Municipio
{1} if @ret Is Null begin {2}{3} SELECT SCOPE_IDENTITY() ret end{4} else begin {5}{6} Select @ret ret end",
                                                    vbCr, vbCr, CmdInsert, vbCr, vbCr, CmdUpdate, vbCr)
                                ' No transaction is attached, so each ExecuteNonQuery stands alone
                                ' and rows written before a failure stay written.
                                Using Command As New SqlCommand With {.CommandText = Cmdtext, .Connection = SQLConnect}
                                    Command.Parameters.AddRange(Parameters.ToArray)

                                    ' One command with fixed parameter objects is reused, and only
                                    ' the two values change per item. The Municipio and MUNIBGE
                                    ' text boxes also show the current item.
                                    For ctrans = 0 To btrans
                                        Dim pmun As SqlParameter = Parameters.Where(Function(a) a.ParameterName = "@Municipio").FirstOrDefault
                                        Dim pibge As SqlParameter = Parameters.Where(Function(a) a.ParameterName = "@MUNIBGE").FirstOrDefault
                                        pmun.Value = dataList(ctrans).nome
                                        pibge.Value = dataList(ctrans).id
                                        Command.ExecuteNonQuery()
                                        Controls("Municipio").Text = dataList(ctrans).nome
                                        Controls("MUNIBGE").Text = dataList(ctrans).id
                                    Next
                                    ' After a completed For loop the counter is one past btrans,
                                    ' so ctrans equals the list count, e.g. 3 items use indexes 0
                                    ' to 2 and leave ctrans = 3.
                                    MessageBox.Show(String.Format("Atualizado(s) {0}, municípios.", ctrans), Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                                End Using
                            Catch ex As Exception
                                Dim IBGEErrorex As Exception = ex
                                MessageBox.Show(IBGEErrorex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                            End Try

                            ' Both fields are blanked after the import, whether it succeeded or
                            ' failed.
                            Controls("Municipio").Text = ""
                            Controls("MUNIBGE").Text = ""
                        End If
                    End Using
                End If
            End Using
        Catch ex As Exception
            Dim IBGEError As Exception = ex
            MessageBox.Show("Não foi possível acessar IBGE.", Text, MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        client.Dispose()
        Cursor.Current = Cursors.Default
    End Sub
End Class
