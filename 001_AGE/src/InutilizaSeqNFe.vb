' Form for requesting cancellation of unused NF-e number ranges through ACBrLib and recording each
' accepted request in the NFEInutilizada table. On load it reads the XML-storage flag from
' docseconfig and then fills the grid with the ranges already recorded. PosPVendaNr validates the
' chosen company row and copies it into dtEmpresa, which NFeConfig and InsDoc later read as row 0.
' InsDoc checks the input, has NFeConfig build the ACBr instance and check the service status,
' sends the request, and then inserts the row in a transaction. The Do While True blocks
' throughout run once and use Exit Do as an early exit.
Option Explicit On
Imports ACBrLib.NFe
Imports System.Xml.Linq
Imports System.Runtime.InteropServices
Imports System.Data.SqlClient
Imports System.Security.Cryptography.X509Certificates
Imports System.IO

Imports FragsCheck
Imports FragLabel
Imports FragButton
Imports FragsComps
Imports MeGrid
Imports ETL
Imports AGEDeclares
Imports AGEClass
Imports OForm
Imports OGrid
Imports DBSQL
Imports AGE.Comercial

Public Class InutilizaSeqNFe
    ''' <summary>
    ''' Rows shown in dgDados; it is refilled by GetAcessos and extended by InsDoc after a
    ''' successful insert.
    ''' </summary>
    Dim dtDados As New DataTable
    ''' <summary>
    ''' One-row copy of the selected company, set by PosPVendaNr; every read uses Rows(0), so it
    ''' must be filled before InsDoc runs.
    ''' </summary>
    Dim dtEmpresa As New DataTable
    Dim dgDados As Grid
    ''' <summary>
    ''' Width of the Justificativa column as built from the grid's XML, kept so that the scrollbar
    ''' adjustment in GetAcessos starts from the same base on every refresh.
    ''' </summary>
    Dim LastCol As Integer
    Dim NFeCert As X509Certificate2
    Dim PathImagem As String
    ''' <summary>
    ''' Loaded from docseconfig; when it equals 1, InsDoc also stores the compressed response file
    ''' in the XML column.
    ''' </summary>
    Dim SalvarBDNFe As Integer = 0
    Dim TTipForm As ToolTip
    Dim clsAcesso As AGEClass.Acessocls
    Dim clsPerson As New PVPerson
    ''' <summary>
    ''' Keys F1 through F9 are consumed here and never reach the focused control, even though only
    ''' F1 and F3 have actions. Backspace and every other key fall through to the default handling.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean

        If keyData >= Keys.F1 And keyData < Keys.F10 Then
            TeclasAcao(keyData)
            Return True
        ElseIf keyData = Keys.Back Then

            Return MyBase.ProcessCmdKey(msg, keyData)

        End If

        Return MyBase.ProcessCmdKey(msg, keyData)

    End Function
    ''' <summary>
    ''' F1 opens a help search built from the window title with spaces turned into plus signs, and
    ''' F3 resets the input.
    ''' </summary>
    Private Sub TeclasAcao(Tecla As Keys)
        Select Case Tecla
            Case Keys.F1
                Process.Start("https://helpdesk.example/support/search/solutions?sortBy=relevance&term=" & Replace(Me.Text, " ", "+"))
            Case Keys.F3
                CancelInput()
        End Select

    End Sub
    ''' <summary>
    ''' Reads the first row of docseconfig into SalvarBDNFe. A false result means the table is
    ''' empty, and Load then closes the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim Retorno = True

        If Not AUTIOSQL.CheckBDConect() Then
            Return Retorno
        End If

        Dim SQL = $"select SalvarBDNFe from docseconfig"
        Dim dt As New DataTable

        Using DA As New SqlDataAdapter(SQL, SQLConnect)
            DA.Fill(dt)
        End Using

        Retorno = dt.Rows.Count > 0

        If Retorno Then
            ' Val turns a null or non-numeric value into 0, which leaves XML storage off.
            SalvarBDNFe = Val(dt.Rows.Item(0).Item("SalvarBDNFe"))

        End If

        Me.Controls("UsuarioNr").Text = EPC.UserNr

        Return Retorno

    End Function
    Private Sub InutilizaSeqNFe_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' The form handle is written to the MDI's DDE control each time this form becomes active.
        AGEMDI.DDE.Text = CInt(Me.Handle)

        ' Toolbar buttons follow the user's access flags; the last one is enabled only when the
        ' user has both save and delete rights.
        Aplicacao.MenuBotoes(clsAcesso.Gravar <> 0, 1, 1, clsAcesso.Excluir <> 0, 0, (clsAcesso.Gravar <> 0 And clsAcesso.Excluir <> 0))
    End Sub
    ''' <summary>
    ''' Acts only while a debugger is attached; it fills the helper form's DDE box with the form
    ''' name repeated and comma-terminated.
    ''' </summary>
    Private Sub InutilizaSeqNFe_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If Debugger.IsAttached Then
            Dim d As Programador = New Programador
            d.Controls("DDE").Text = Me.Name & "," & Me.Name & ","

        End If
    End Sub

    Private Function MeClose(sender As Galdenix.Button) As Boolean
        FError.Clear()
        Close()
        Return True
    End Function

    ''' <summary>
    ''' CheckExitForm runs before teardown so that the focused control's leave and validation
    ''' handlers do not fire while the form is being disposed; any error it raises is ignored.
    ''' </summary>
    Private Sub InutilizaSeqNFe_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        DelFormquery(Me.Name.ToString)
        Try
            CheckExitForm()
        Catch ex As Exception

        End Try
        Me.BackgroundImage = Nothing
        My.Computer.Clipboard.Clear()
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub
    ''' <summary>
    ''' The order matters: the control layout is applied first, then the configuration, and only
    ''' after that are the grid and access rights wired. Either check failing closes the form before
    ''' the grid is touched.
    ''' </summary>
    Private Sub InutilizaSeqNFe_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not XESeletor(Me.Controls, Me.Name.ToString) Then
            Close()
            Exit Sub
        End If

        If Not SetComps() Then
            Me.Close()
            Exit Sub
        End If

        dgDados = Me.Controls("dgDados")
        AddHandler dgDados.DataError, AddressOf DG_DataError

        Dim userApl As New QSQL.UserApl
        ' clsAcesso is filled here and read later by the Activated handler.
        userApl.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)


        GetAcessos()

    End Sub
    ''' <summary>
    ''' Clears the grid rows and returns focus to the PVendaNr field.
    ''' </summary>
    Private Sub CancelInput()
        Me.LoadMoment(True)
        dtDados.Rows.Clear()
        Me.Controls("PVendaNr").Focus()
    End Sub

    Private Function Inutilizar(sender As Control, elem As XElement) As Boolean

        Return True
    End Function
    ''' <summary>
    ''' The browse writes its outcome into the sender's Tag. The result is true only when that Tag's
    ''' Browse element has choice set to "true" after the dialog closes.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        Dim elm = New XElement(XElement.Parse(CType(Me.Controls("GridStyle"), Label).Tag))
        Dim Browse As New ETLBrowse

        Browse.ShowInTaskbar = False
        Browse.ShowBrowse(sender, elm, Nothing)
        Browse.Dispose()

        Dim elem = New XElement(XElement.Parse(sender.Tag.ToString))
        Return elem.Element("Browse").Attribute("choice").Value = "true"

    End Function
    ''' <summary>
    ''' Handling this event stops the grid from showing its default error dialog, and setting Cancel
    ''' drops the operation that failed.
    ''' </summary>
    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Rejects the company when the certificate PIN is empty, or when both the certificate name and
    ''' the stored certificate blob are missing. Only a company that passes is copied to dtEmpresa
    ''' and bound to the form controls. dt must hold at least one row.
    ''' </summary>
    Private Function PosPVendaNr(sender As TextBox, dt As DataTable) As Boolean
        PosPVendaNr = False

        FError.Clear()

        Do While True
            If dt.Rows(0).Item("NFEPin").ToString = "" Then
                FError.SetError(sender, "Empresa.: " & sender.Text & vbCr &
                                        "Necessário informar senha do certificado." & vbCr & vbCr &
                                        "Acesse menu Administração -> Empresa e cadastre a senha do certificado")

                Exit Do
            ElseIf dt.Rows(0).Item("NFeCertificado").ToString = "" And
                   dt.Rows(0).Item("CertDigital") Is DBNull.Value Then
                FError.SetError(sender, "Empresa.: " & sender.Text & vbCr &
                                        "Necessário informar certificado." & vbCr & vbCr &
                                        "Acesse menu Administração -> Empresa e cadastre certificado e senha")

                Exit Do
            End If

            Mula.var = ""

            ' A copy is kept so that later changes to the caller's table do not affect the data
            ' used to configure NF-e.
            dtEmpresa = dt.Copy
            DRControls(dt.Rows(0), Me)

            ' Refreshes the grid for the newly selected company.
            GetAcessos()

            PosPVendaNr = True

            Exit Do
        Loop

    End Function
    ''' <summary>
    ''' Runs the grid's Get query, looked up by form name, with PVendaNr as its parameter. If no
    ''' query text is found, it exits and returns False.
    ''' </summary>
    Private Function GetAcessos() As Boolean
        Dim Retorno = True

        dtDados.Rows.Clear()

        Dim x = XDataSource(dgDados.Tag, "Get")
        Dim arr = GetQuery(Me.Name, AttributeValue(x, "query"), AttributeValue(x, "number"))

        If arr(0) = "" Then
            Exit Function
        End If

        Dim cols = New List(Of SqlParameter)
        Dim Ctrls() = {Me.Controls("PVendaNr")}
        CtrlsParameters(Ctrls, cols)

        Using da As New SqlDataAdapter(arr(0), SQLConnect)


            da.SelectCommand.Parameters.AddRange(cols.ToArray)
            da.Fill(dtDados)

        End Using

        dgDados.EnterLeave = False

        ' Columns are created from the Tag XML only on the first fill; later calls just reload the
        ' rows into the same bound table.
        If dgDados.Columns.Count = 0 Then
            dgDados.DataSource = dtDados
            Dim xeCols = XElement.Parse(CType(dgDados.Tag, String)).Element("Columns")
            XEColumns(dgDados, xeCols)
            LastCol = dgDados.Columns("Justificativa").Width
        End If

        Dim scroll = dgDados.Controls.OfType(Of VScrollBar).SingleOrDefault
        ' Visible converts to -1 when True, so the column narrows by the scrollbar width when a
        ' scrollbar is shown. For example, a base of 300 with a 17-pixel bar gives 283.
        dgDados.Columns("Justificativa").Width = LastCol + (scroll.Width * scroll.Visible)

        Return True

    End Function
    ''' <summary>The element named eGet (Get, Ins…) of the XML held in a control's Tag.</summary>
    Private Function XDataSource(tag As Object, eGet As String) As XElement
        ' Throws if the Tag does not hold valid XML, and returns Nothing if the element is absent.
        Return XElement.Parse(CStr(tag)).Element(eGet)
    End Function
    ''' <summary>
    ''' Returns False when validation fails, when a range overlaps, when configuration fails, when
    ''' the service rejects the request, or when the insert does not add a row.
    ''' </summary>
    Private Function InsDoc(sender As Galdenix.Button) As Boolean
        If Me.Controls("Justificativa").Text.Length < 15 Then
            MessageBox.Show("Justificativa deve ter no minimo 15 digitos.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)

            Exit Function
        End If


        If Not VDNullValue() Then Return False

        ' This Do loop runs once; Exit Do skips the service call when a duplicate range is found.
        Do
            ' Finds a grid row of the same series whose range contains the new start number. For
            ' example, with an existing series 1 range of 10 to 20, a start of 15 gives 15>=10 and
            ' 15<=20, so the range is refused.
            Dim row = Me.dtDados.Select("(" & DBNumber(Me.Controls("NumIni").Text) & ">=NumIni And " & DBNumber(Me.Controls("NumIni").Text) & "<= NumFim) And Serie='" & Me.Controls("Serie").Text.Replace("'", "''") & "'").FirstOrDefault
            If row IsNot Nothing Then
                MessageBox.Show("Numeração Inicial já lançada na Grade.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Exit Do
            End If

            ' Applies the same containment test to the end number.
            row = Me.dtDados.Select("(" & DBNumber(Me.Controls("NumFim").Text) & ">=NumIni And " & DBNumber(Me.Controls("NumFim").Text) & "<= NumFim) And Serie ='" & Me.Controls("Serie").Text.Replace("'", "''") & "'").FirstOrDefault
            If row IsNot Nothing Then
                MessageBox.Show("Numeração Final já lançada na Grade.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                Exit Do
            End If

            Me.Cursor = Cursors.WaitCursor


            ' The ACBr instance is created with in-memory settings; NFeConfig fills in the company
            ' data and the certificate.
            Dim ACNFe As ACBrNFe = New ACBrNFe("[Memory]", "")


            Do While True

                ' When NFeConfig fails, it has already closed and disposed the instance, so this
                ' path skips the Close and Dispose below.
                If Not NFeConfig(ACNFe) Then
                    Exit Do
                End If

                InsDoc = True

                Try
                    ' The request uses the company's CNPJ/CPF, the current calendar year, and the
                    ' model, series and number range typed on the form.
                    Dim NFeInutil = ACNFe.Inutilizar(dtEmpresa.Rows(0).Item("CNPJCPF"), Me.Controls("Justificativa").Text, DateAndTime.Year(Now), Me.Controls("Modelo").Text, Me.Controls("Serie").Text, Me.Controls("NumIni").Text, Me.Controls("NumFim").Text)
                    Dim resp As Integer = NFeInutil.CStat
                    ' Any status other than 102 is treated as a rejection; its reason text is
                    ' shown, and no database write happens.
                    If resp <> 102 Then
                        MessageBox.Show(NFeInutil.XMotivo, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)

                        InsDoc = False
                        Exit Try
                    End If

                    Dim strInsert As String = "Insert Into NFEInutilizada("
                    Dim strValues As String = ") Values("

                    Dim colInsert As New List(Of SqlParameter)
                    ' The insert's column list and parameters come from the form controls tagged
                    ' for insert in the nfe group; each column name comes from the control's
                    ' alias, and each parameter is named after the control.
                    Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, "nfe")
                    CtrlsParameters(Ctrls, colInsert, False)

                    For Each C In Ctrls
                        strInsert = strInsert & XETag.AliasIns(C) & ","
                        strValues = strValues & "@" & C.Name & ","
                    Next

                    strInsert = strInsert.TrimEnd(",")
                    strValues = strValues.TrimEnd(",")

                    If SalvarBDNFe = 1 Then
                        ' The file named in the response is read from disk and compressed before
                        ' being stored; this happens only when SalvarBDNFe is 1.
                        Dim MapCompressedStr As String = File.ReadAllText(NFeInutil.NomeArquivo)
                        strInsert = strInsert & ",XML"
                        strValues = strValues & ",@XML"
                        Dim MapCompressed As String = AGECompress.StringCompressor.CompressString(MapCompressedStr)
                        colInsert.Add(New SqlClient.SqlParameter("@XML", MapCompressed))

                    End If

                    Dim XMLResposta = ""

                    Dim RowsAf As Integer = 0

                    Dim ScriptTras As String = ""
                    ' The transaction covers only the local insert. The service request has
                    ' already been answered before this point, so a rollback removes only the
                    ' database row.
                    Using Trans = SQLConnect.BeginTransaction
                        Dim SQLComid As New SqlClient.SqlCommand
                        SQLComid.CommandText = strInsert & strValues & ")"
                        SQLComid.Connection = SQLConnect
                        SQLComid.Transaction = Trans
                        Using dbCommand = SQLComid
                            Try


                                dbCommand.Parameters.AddRange(colInsert.ToArray())
                                RowsAf = dbCommand.ExecuteNonQuery
                                ' On success the service's reason text is shown to the user; on
                                ' failure the exception message is shown instead.
                                XMLResposta = NFeInutil.XMotivo

                            Catch ex As Exception
                                XMLResposta = ex.Message
                                RowsAf = 0
                            End Try
                        End Using

                        If RowsAf > 0 Then
                            Trans.Commit()
                            Dim dr = dtDados.NewRow
                            ' The new grid row is built from the TextBoxes selected by ".r." under
                            ' "notify". Then the ".g." relation fields are cleared for the next
                            ' entry.
                            Dim Ctrlts = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "notify", False, ".r.")
                            OfControlsDR(Ctrlts, dr)
                            dtDados.Rows.Add(dr)

                            Ctrlts = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "relation", False, ".g.")
                            ClearControls(Ctrlts)

                            ' Focus moves to the form control that has the same name as the first
                            ' column shown in the grid.
                            Me.Controls(dgDados.FirstDisplayedCell.OwningColumn.Name).Focus()

                        Else
                            Trans.Rollback()

                        End If

                    End Using

                    InsDoc = RowsAf > 0

                    If XMLResposta <> "" Then
                        MessageBox.Show(XMLResposta, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    End If

                Catch ex As Exception
                    InsDoc = False
                    MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End Try

                ACNFe.Close()
                ACNFe.Dispose()

                Exit Do
            Loop

            Me.Cursor = Cursors.Default

            Exit Function

        Loop

    End Function
    ''' <summary>
    ''' Looks for the first TextBox in tab order that is empty and whose nullvalue attribute is "0".
    ''' It returns False and moves focus to that box if one is found.
    ''' </summary>
    Private Function VDNullValue() As Boolean
        VDNullValue = True

        Dim nullvalue As TextBox = Nothing

        nullvalue = Me.Controls.OfType(Of TextBox).OrderBy(Function(C) C.TabIndex).
                                            Where(Function(X) X.Text = "" And
                                              X.Attribute("nullvalue") = "0").FirstOrDefault

        If nullvalue IsNot Nothing Then
            ControlNullFocus(nullvalue)
        End If

        Return nullvalue Is Nothing

    End Function


    ''' <summary>
    ''' A disabled or hidden box cannot take focus, so its focusfound attribute, if set, names
    ''' another control to focus. Controls.Find searches nested containers as well.
    ''' </summary>
    Private Sub ControlNullFocus(sender As TextBox)
        Dim CtrlName = sender.Name.ToString
        Dim ctl As Control

        Do While True
            If Not sender.Enabled Or Not sender.Visible Then
                Dim cf = sender.Attribute("focusfound")
                If cf <> "" Then
                    CtrlName = cf
                End If
            End If

            ctl = Me.Controls.Find(CtrlName, True).FirstOrDefault
            Exit Do
        Loop

        Dim CtrlCap = ctl.Caption

        MessageBox.Show("Necessário informar.: " & CtrlCap, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

        ctl.Focus()
        ctl.Select()


    End Sub


    ''' <summary>
    ''' Configures ACBr from dtEmpresa, loads the certificate, sets the PIN, and then checks the
    ''' service status. Whenever it returns False, the instance has been closed and disposed.
    ''' </summary>
    Private Function NFeConfig(ByRef ACNFe As ACBrNFe) As Boolean

        NFeConfig = True

        ' Seconds are forced to zero. For example, 14:37:52 becomes 14:37:00, which is then
        ' formatted with the local UTC offset.
        Dim Agora As String = (DateAndTime.Now.ToShortDateString & " " & DateAndTime.Now.ToShortTimeString & ":00")
        Dim DataHora = CDate(Agora).ToString("yyyy-MM-ddTHH:mm:sszzz")

        If ACNFe Is Nothing Then ACNFe = New ACBrNFe("[Memory]", "")
        AGENFe.Configuracao(ACNFe, dtEmpresa.Rows(0), DataHora, dtEmpresa.Rows(0).Item("NFeAmbiente"))


        '14/08/23 desliguei verificação validade de certificado
        ACNFe.Config.DFe.VerificarValidade = False

        Do While True
            ' A stored certificate blob takes precedence: its bytes are passed as Base64 PFX data.
            ' A certificate name is used only when no blob is stored.
            If Not IsDBNull(dtEmpresa.Rows(0).Item("CertDigital")) Then
                Dim array() As Byte = CType(dtEmpresa.Rows(0)!CertDigital, Byte())
                Dim dadospfx As String = System.Convert.ToBase64String(array, 0, array.Length)
                ACNFe.Config.DFe.DadosPFX = dadospfx


            ElseIf dtEmpresa.Rows(0).Item("NFeCertificado").ToString <> "" Then
                ' The certificate is looked up by name, and its serial number is passed to ACBr.
                Dim Cert = AGEDocs.GetCertificado(CType(dtEmpresa.Rows(0).Item("NFeCertificado"), String))

                If Cert IsNot Nothing Then
                    ACNFe.Config.DFe.NumeroSerie = Cert.SerialNumber.ToString
                Else
                    ACNFe.Close()
                    ACNFe.Dispose()
                    MessageBox.Show("Certificado inválido", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                    Return False
                End If

            Else
                ACNFe.Close()
                ACNFe.Dispose()
                MessageBox.Show("Certificado inválido", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)

                Return False
            End If


            Mula.var = ""
            Owner.Controls("CallFunctions").Text = CInt(Me.Handle)

            ' The stored PIN is decoded just before it is assigned, and the local copy is then
            ' cleared.
            Dim sPin As String = AUTIOSQL.DeCodpwds(dtEmpresa.Rows(0).Item("NFePIN").ToString)
            ACNFe.Config.DFe.Senha = sPin
            sPin = ""
            Mula.var = ""

            Exit Do

        Loop


        NFeConfig = SEFAZStatus(ACNFe)
        If Not NFeConfig Then
            ACNFe.Close()
            ACNFe.Dispose()
        End If


    End Function

    ''' <summary>
    ''' Calls the status service. Only status 107 lets processing continue; any other status, or an
    ''' exception, shows the message, clears the ACBr list and returns False.
    ''' </summary>
    Private Function SEFAZStatus(ACNFe As ACBrNFe) As Boolean

        SEFAZStatus = True

        Try
            Dim StatSefaz As New ACBrLib.Core.DFe.StatusServicoResposta

            StatSefaz = ACNFe.StatusServico()
            Do While True

                Select Case StatSefaz.CStat
                    Case 107

                    Case Else
                        MessageBox.Show(StatSefaz.XMotivo, "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        ACNFe.LimparLista()

                        SEFAZStatus = False
                        Return SEFAZStatus

                End Select

                Exit Do
            Loop
        Catch ex As Exception
            ACNFe.LimparLista()
            MessageBox.Show(ex.Message, "Mensagem SEFAZ", MessageBoxButtons.OK, MessageBoxIcon.Information)
            SEFAZStatus = False
        End Try

    End Function

    ''' <summary>
    ''' A focused TextBox loses its leave and validation handlers. A grid cell being edited has its
    ''' edit cancelled and then ended, so the pending value is discarded rather than committed
    ''' during close.
    ''' </summary>
    Private Sub CheckExitForm()
        If Me.ActiveControl Is Nothing Then Exit Sub


        Dim T As Type = Me.ActiveControl.GetType
        If T Is GetType(TextBox) Then
            RemoveHandler Me.ActiveControl.Leave, AddressOf OForm.Funcs.TextLeave
            RemoveHandler Me.ActiveControl.Validating, AddressOf TextValidating
            RemoveHandler Me.ActiveControl.Validated, AddressOf TextValidated

        ElseIf T Is GetType(DataGridViewTextBoxEditingControl) Then
            CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.CancelEdit()
            CType(Me.ActiveControl, DataGridViewTextBoxEditingControl).EditingControlDataGridView.EndEdit()

        End If

    End Sub

End Class
