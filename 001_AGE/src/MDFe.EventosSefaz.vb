' Partial form code for an MDF-e screen that adds a driver to an issued MDF-e, closes its trip,
' queries its access key status, works out the transport type and prints the DAMDFE. Each SEFAZ
' operation follows the same order: configure the ACMDFE component from row 0 of dtEmpresa, the
' environment in tpAmb and the emission time, load the certificate, check service status, call an
' AGEMDFe helper, then call LimparLista so the next operation starts with an empty list. Database
' work runs on the shared ETL.Global.SQLConnect connection. The methods read form fields by
' control name (dkNFe, PVendaNr, Serie, MDFeNr) and write the shared nStatus field.
Imports System.Data.SqlClient
Imports System.Xml

Imports System.Security.Cryptography.X509Certificates

Imports ACBrLib.Core.MDFe
Imports ACBrLib.Core
Imports ACBrLib.Core.Config


Imports System.Linq
Imports System.IO

Imports LandeDor


Imports System.ServiceModel
Imports System.Xml.Serialization
Imports System.Drawing.Drawing2D

Partial Public Class MDFe
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Checks that the panel's required text boxes are filled, writes the driver into a free grid
    ''' row, inserts it into the grid's table, then sends the add-driver event to SEFAZ. If that
    ''' event fails, the database row is deleted again. Always returns True, even when the
    ''' connection check fails.
    ''' </summary>
    Private Function InsAddCondutor(sender As Galdenix.Button) As Boolean
        Dim ret As Boolean = False

        Dim pnl As Panel = sender.Parent

        ' Ordering by TabIndex makes the first empty required box found below the one the user
        ' reaches first.
        Dim xf = From C As TextBox In pnl.Controls.OfType(Of TextBox)() Order By C.TabIndex Select C

        ' A box counts as required when its nullvalue tag attribute is "0". X stays Nothing only
        ' when every required box has text.
        Dim X As TextBox = (From XControl As TextBox In xf
                            Where XControl.Text = "" And OForm.XETag.Attribute(XControl, "nullvalue") = "0"
                            Select XControl).FirstOrDefault

        Select Case True
            Case X Is Nothing
                If Not DBSQL.Funcs.CheckConnect Then Return True

                Dim grd = OForm.XETag.Attribute(sender, "grid")
                Dim FGrid As MeGrid.Grid = Controls.Find(grd, True).FirstOrDefault
                ' The findrow attribute is a comma list of column names. The first is the CPF
                ' column used for the duplicate check. Together with the second, it also detects a
                ' blank row.
                Dim findrow() As String = OForm.XETag.Attribute(FGrid, "findrow").Split(",")
                Dim cpf As String = pnl.Controls("AddCPF").Text

                ' Strips the CPF mask so it matches the grid's stored digits, e.g.
                ' "123.456.789-01" becomes "12345678901".
                For Each o As Char In "-/."
                    cpf = cpf.Replace(o, "")
                Next

                Dim R = (From DR As DataGridViewRow In FGrid.Rows
                         Where DR.Cells(findrow(0)).Value = cpf Select DR).FirstOrDefault

                If R Is Nothing Then
                    ' A free slot is a row whose two findrow columns are both empty. When there is
                    ' none, the "limit" message is shown instead.
                    R = (From DR As DataGridViewRow In FGrid.Rows
                         Where
                                    String.Concat(DR.Cells(findrow(0)).Value) = "" And
                                    String.Concat(DR.Cells(findrow(1)).Value) = "" Select DR).FirstOrDefault
                    If Not R Is Nothing Then
                        Dim colcount As String = OForm.XETag.Attribute(FGrid, "colcount")
                        ' The new item number is the highest value in the colcount column plus
                        ' one, e.g. items 1 and 2 give 3. The delete below reuses it as @Item.
                        Dim newId As Integer = FGrid.Rows.OfType(Of DataGridViewRow).Max(Function(DR) DR.Cells(colcount).Value) + 1
                        ' Writing the number into the panel control named like the column lets the
                        ' bind loop and the insert below pick it up.
                        pnl.Controls(colcount).Text = newId

                        ' Each text box is copied into the grid cell named by its bindtext
                        ' attribute.
                        For Each C As TextBox In pnl.Controls.OfType(Of TextBox)()
                            R.Cells(OForm.XETag.Attribute(C, "bindtext")).Value = C.Text
                        Next

                        Dim table As String = OForm.XETag.Attribute(FGrid, "table")
                        Dim prms As New List(Of SqlParameter)
                        Dim insert As String = "Insert Into " & table & "("
                        Dim values As String = ") Values("

                        ' Form-level controls selected for "insert" give the header key
                        ' parameters. The compensating delete below reuses prms, so it depends on
                        ' these including @PVendaNr, @Serie and @MDFeNr.
                        Dim ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"g-"})


                        DBSQL.Funcs.CtrlsParameters(ctrls, prms, False)

                        For Each CtrlSQL As Control In ctrls
                            insert &= CtrlSQL.Name & ","
                            values &= "@" & CtrlSQL.Name & ","
                        Next


                        Dim notifyInsert = OForm.XETag.Attribute(FGrid, "notifyinsert")

                        Dim ctrlstext = OForm.Controls.SelectCtrls(pnl.Controls.OfType(Of TextBox), "insert", False, {notifyInsert})

                        Dim prmstext As New List(Of SqlParameter)
                        DBSQL.Funcs.CtrlsParameters(ctrlstext, prmstext, False)

                        For Each CtrlText As TextBox In ctrlstext
                            ' Column names come from AliasIns, but parameter names come from the
                            ' control name. This lets a column differ from its control's name.
                            insert &= OForm.XETag.AliasIns(CtrlText) & ","
                            values &= "@" & CtrlText.Name & ","
                        Next

                        ' Removes the trailing commas, e.g. giving "Insert Into T(a,b)
                        ' Values(@a,@b)".
                        insert = insert.TrimEnd(",")
                        values = values.Trim(",") & ")"

                        Dim cret = 0

                        Dim ex As String = ""
                        ' The insert runs in a transaction and commits only when at least one row
                        ' was affected. Any exception or zero-row result rolls back.
                        Using Transaction = ETL.Global.SQLConnect.BeginTransaction
                            Using CMD As New SqlCommand With {.CommandText = insert & values, .Connection = ETL.Global.SQLConnect, .Transaction = Transaction}
                                Try
                                    CMD.Parameters.AddRange(prms.Concat(prmstext).ToArray())
                                    cret = CMD.ExecuteNonQuery
                                    CMD.Parameters.Clear()
                                    If cret = 0 Then
                                        ex = "Não foi possível Inserir Condutor no MDFe."
                                    End If
                                Catch xe As Exception
                                    ex = "Não foi possível atualizar MDFe/Condutor." & Environment.NewLine & xe.Message
                                    cret = 0
                                End Try
                                If cret > 0 Then
                                    Transaction.Commit()
                                Else
                                    Transaction.Rollback()
                                    MessageBox.Show(ex, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                    ' The filled grid row is replaced by a fresh blank one, so the
                                    ' grid keeps the same number of free slots.
                                    FGrid.Rows.Remove(R)
                                    FGrid.Rows.Add()
                                End If
                            End Using
                        End Using

                        ' The SEFAZ event is sent only after the insert has committed.
                        If cret > 0 Then
                            Dim dhEmi = Now
                            AGEMDFe.Configuracao(ACMDFE, dtEmpresa.Rows(0), dhEmi, Val(Controls("tpAmb").Text), False)
                            AGEMDFe.ConfigCertificado(ACMDFE, dtEmpresa.Rows(0), Me.NFeCert, AGEMDI.Handle)


                            ' When the service is unavailable, ret stays False, so the committed
                            ' row is removed by the delete below.
                            If (AGEMDFe.StatusServico(ACMDFE) = False) Then
                                ret = False
                            Else
                                Dim dr = Controls("dkNFe")
                                ret = AGEMDFe.AddCondutor(ACMDFE, Controls("PVendaNr").Text, Controls("Serie").Text, Controls("MDFeNr").Text, dr.Controls("ChaveAcesso").Text, pnl.Controls("AddCondutor").Text, pnl.Controls("AddCPF").Text, dtEmpresa.Rows(0)("CNPJ").ToString)
                            End If

                            ACMDFE.LimparLista()
                            If Not ret Then

                                ' This delete runs outside the committed transaction. It matches
                                ' the header keys plus the new Item number.
                                Dim deleteText = "Delete MDFeCondutor Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr And Item=@Item"
                                prms.Add(New SqlParameter("@Item", newId))

                                Using CMD As New SqlCommand With {.CommandText = deleteText, .Connection = ETL.Global.SQLConnect}
                                    CMD.Parameters.AddRange(prms.ToArray())
                                    CMD.ExecuteNonQuery()
                                    CMD.Parameters.Clear()
                                End Using

                                FGrid.Rows.Remove(R)
                                FGrid.Rows.Add()
                            End If
                        End If
                    Else
                        MessageBox.Show("Limite de Inserção esgotado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    End If
                Else
                    MessageBox.Show("Condutor já lançado na grade.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If

                ' Runs on every branch after validation passed. It clears the panel and sends
                ' focus to its last text box.
                OForm.Controls.ClearControls(pnl.Controls.OfType(Of Control))
                sender.GoFocus = pnl.Controls.OfType(Of TextBox)().LastOrDefault.Handle

            ' Reached only when X is not Nothing, i.e. a required box is empty.
            Case True
                MessageBox.Show("Necessário informar " & OForm.XETag.Caption(X), Me.Text)
                sender.GoFocus = X.Handle
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Hides and disables each control named in the active attribute of the sibling buttons whose
    ''' XML tag starts with "&lt;ADD". It then enables cmdTransmitir. Always returns True.
    ''' </summary>
    Private Function FinalViagem(sender As Galdenix.Button) As Boolean
        Dim f = (From Cls As Galdenix.Button In sender.Parent.Controls.OfType(Of Galdenix.Button) Where Cls.Tag.ToString.StartsWith("<ADD") Select Cls).ToList

        For Each btn As Galdenix.Button In f
            ' The button's Tag holds an XML element, so its attributes can be read with the @
            ' axis.
            Dim e = New XElement(XElement.Parse(btn.Tag.ToString))

            If Not e.Attribute("active") Is Nothing Then
                Me.Controls(e.@active).Visible = False
                Me.Controls(e.@active).Enabled = False
            End If
        Next

        Me.Controls("cmdTransmitir").Enabled = True

        Return True
    End Function

    ''' <summary>
    ''' Validates the closing date and municipality, sends the closing event for the MDF-e, and on
    ''' success updates each linked sales order. Returns False on validation or connection failure,
    ''' and otherwise the event result.
    ''' </summary>
    Private Function FinalizaViagem(sender As Galdenix.Button) As Boolean
        Dim result As Boolean = True

        Dim ACPanel As Panel = sender.Parent
        Select Case True
            Case ACPanel.Controls.Item("dtFimViagem").Text = "",
                 ACPanel.Controls.Item("MunFimViagem").Text = ""

                ' Select Case 0 picks the first field whose length is zero, so the date is
                ' reported before the municipality.
                Select Case 0
                    Case ACPanel.Controls.Item("dtFimViagem").Text.Length
                        MessageBox.Show("Necessário informar data de encerramento.", "Validação MDF-e", MessageBoxButtons.OK, MessageBoxIcon.None)
                        ACPanel.Controls.Item("dtFimViagem").Focus()
                        Return False
                    Case ACPanel.Controls.Item("MunFimViagem").Text.Length
                        MessageBox.Show("Necessário informar munícipio de encerramento.", "Validação MDF-e", MessageBoxButtons.OK, MessageBoxIcon.None)
                        ACPanel.Controls.Item("MunFimViagem").Focus()
                        Return False
                End Select

            Case Else
                If Not AUTIOSQL.CheckBDConect Then Return False

                Cursor.Current = Cursors.WaitCursor


                Dim dhEmi = Now
                AGEMDFe.Configuracao(ACMDFE, dtEmpresa.Rows(0), dhEmi, Val(Controls("tpAmb").Text), False)
                AGEMDFe.ConfigCertificado(ACMDFE, dtEmpresa.Rows(0), Me.NFeCert, AGEMDI.Handle)


                If (AGEMDFe.StatusServico(ACMDFE) = False) Then
                    result = False
                Else

                    ' The company CNPJ is passed without its mask characters "-./ " and spaces.
                    Dim Cnpj As String = Aplicacao.ClearString(dtEmpresa.Rows(0)("CNPJ").ToString(), "-./ ")
                    Dim dr = Controls("dkNFe")
                    result = AGEMDFe.Encerrar(ACMDFE, dr.Controls("ChaveAcesso").Text, dr.Controls("Protocolo").Text, ACPanel.Controls("dtFimViagem").Text, Controls("UFDestino").Text, ACPanel.Controls("cMunFimViagem").Text, Controls("PVendaNr").Text, Controls("Serie").Text, Controls("MDFeNr").Text, Cnpj)

                    If result Then
                        ' After a successful closing, nStatus is set to 132.
                        nStatus = 132
                        Dim sqlText As String = ""

                        Dim whereSql As String = " Serie=@Serie And PedidoNr=@PedidoNr"

                        Dim x As Integer = 0
                        Dim Prms As New List(Of SqlParameter)
                        Using CMD As New SqlCommand With {.Connection = ETL.Global.SQLConnect}

                            ' dtDocs rows are paired by position x with FGrade rows. Both must
                            ' list the orders in the same order, and FGrade needs at least as many
                            ' rows.
                            For Each row As DataRow In dtDocs.Rows
                                Prms.Add(New SqlParameter("@Serie", row("Serie")))
                                Prms.Add(New SqlParameter("@PedidoNr", row("PedidoNr")))

                                CMD.Parameters.AddRange(Prms.ToArray())

                                ' When Entregue is checked, the order is marked delivered.
                                ' Otherwise it is detached from the MDF-e by nulling SerieMDFe,
                                ' MDFeNr and Entregue.
                                Dim cancelled = Convert.ToBoolean(FGrade.Rows(x).Cells("Entregue").Value)
                                Select Case cancelled
                                    Case True
                                        sqlText = "Update pedidovenda set Entregue=1 where " & whereSql
                                    Case Else
                                        sqlText = "Update pedidovenda set SerieMDFe=NULL,MDFeNr=NULL,Entregue=NULL where " & whereSql
                                End Select

                                CMD.CommandText = sqlText

                                CMD.ExecuteNonQuery()

                                ' Clearing both lists each pass lets the same parameter names be
                                ' added again for the next order.
                                CMD.Parameters.Clear()
                                Prms.Clear()
                                x += 1
                            Next

                        End Using

                        ' Panel boxes whose bind attribute holds a window handle push their value
                        ' back into the form control with that handle.
                        Dim ctrls = From T As TextBox In ACPanel.Controls.OfType(Of TextBox)() Where Not OForm.XETag.Attribute(T, "bind") = "" Select T

                        For Each cmp As TextBox In ctrls.ToList
                            Dim ctr = Control.FromHandle(OForm.XETag.Attribute(cmp, "bind"))
                            ctr.Text = cmp.Text
                        Next

                        ClickAddClose(sender)

                        ToolsButtons()
                        Controls("cmdImprimir").Focus()
                    End If
                End If
                ' Runs whether or not the status check passed, so the component list is always
                ' emptied before returning.
                ACMDFE.LimparLista()
                Cursor.Current = Cursors.Default
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Returns False only when there is no access key. Otherwise it returns True, even if the
    ''' service is down or the query yields nothing.
    ''' </summary>
    Private Function ConsultaChaveAcesso(sender As Galdenix.Button) As Boolean
        Dim dr = Me.Controls("dkNFe")
        Select Case dr.Controls("ChaveAcesso").Text
            Case ""
                Return False
            Case Else
                Dim dhEmi = Now
                Dim Result As Integer = -1

                AGEMDFe.Configuracao(ACMDFE, dtEmpresa.Rows(0), dhEmi, Val(Controls("tpAmb").Text), False)
                AGEMDFe.ConfigCertificado(ACMDFE, dtEmpresa.Rows(0), Me.NFeCert, AGEMDI.Handle)

                If Not (AGEMDFe.StatusServico(ACMDFE)) Then
                    ACMDFE.LimparLista() : Return True
                End If

                ACMDFE.Config.DFe.VerificarValidade = False

                ' A certificate stored in the company row is passed as base64 PFX data. Without
                ' it, the serial number of NFeCert is used.
                If Not IsDBNull(dtEmpresa.Rows(0)("CertDigital")) Then
                    Dim dCert As Byte() = dtEmpresa.Rows(0)("CertDigital")
                    Dim base64 = Convert.ToBase64String(dCert, 0, dCert.Length)
                    ACMDFE.Config.DFe.DadosPFX = base64
                Else
                    ACMDFE.Config.DFe.NumeroSerie = NFeCert.SerialNumber.ToString
                End If


                ' The form's handle is written into the owner's CallFunctions control before the
                ' query runs.
                Owner.Controls("CallFunctions").Text = Me.Handle
                ACMDFE.Config.DFe.Senha = AUTIOSQL.DeCodpwds(dtEmpresa.Rows(0)("NFEPin").ToString)

                Result = AGEMDFe.ConsultaChave(ACMDFE, dr.Controls("ChaveAcesso").Text, Controls("PVendaNr").Text, Controls("Serie").Text, Controls("MDFeNr").Text)
                ' -1 means no usable result. Any other code is shown as its AGEMDFe.Retorno member
                ' name with underscores turned into spaces, and is also stored in Status and
                ' nStatus.
                If Result > -1 Then
                    dr.Controls("StatusD").Text = System.Enum.Parse(GetType(AGEMDFe.Retorno), Result).ToString.Replace("_", " ")
                    dr.Controls("MsgSefaz").Text = ""
                    dr.Controls("Status").Text = Result
                    nStatus = Result
                End If

                ACMDFE.LimparLista()

                Return True
        End Select
    End Function

    ''' <summary>
    ''' Returns 0 when there is no company table, or when tpEmit is 2 and the company CNPJ equals
    ''' the carrier's CNPJCPF. Otherwise it returns the carrier's tpTransp.
    ''' </summary>
    Private Function TipoTransporte() As Integer
        Dim result As Integer = 0

        Select Case True
            ' Checking for Nothing first keeps the later case from reading rows of a missing
            ' table.
            Case dtEmpresa Is Nothing
                Return result
            Case True = (Controls("tpEmit").Text = 2 And dtEmpresa.Rows(0)("CNPJ") = dtTransportadora.Rows(0)("CNPJCPF"))
                Return result
            Case Else
                result = dtTransportadora.Rows(0)("tpTransp")
        End Select

        Return result
    End Function

    ''' <summary>
    ''' Loads the MDF-e XML from the database or from disk and prints it. The emission time comes
    ''' from the dkNFe dhEmi field instead of Now. Always returns True.
    ''' </summary>
    Private Function Imprimir(sender As Galdenix.Button) As Boolean

        Dim dhEmi = Controls("dkNFe").Controls("dhEmi").Text
        AGEMDFe.Configuracao(ACMDFE, dtEmpresa.Rows(0), dhEmi, Val(Controls("tpAmb").Text), False)
        AGEMDFe.ConfigCertificado(ACMDFE, dtEmpresa.Rows(0), Me.NFeCert, AGEMDI.Handle)

        Try
            Dim Nimp As Integer = 0

            ' XMLInBD 1 reads the stored XML from MDFeXML. 0 reads "<PathMDFe>\<access
            ' key>-mdfe.xml", but only when that folder is accessible.
            If CInt(Controls("dkNFe").Controls("XMLInBD").Text) = 1 Then

                Dim dtDocs As New DataTable

                Dim sql As String = String.Format("Select XML From MDFeXML Where Serie=@Serie and MDFeNr={0} and PVendaNr={1}", Aplicacao.DBNumber(Controls("MDFeNr").Text), Aplicacao.DBNumber(Controls("PVendaNr").Text))

                Using DB As New SqlDataAdapter(sql, ETL.Global.SQLConnect)
                    DB.SelectCommand.Parameters.AddWithValue("@Serie", Controls("Serie").Text)
                    DB.Fill(dtDocs)
                End Using

                If (dtDocs.Rows.Count > 0) Then
                    If Not (IsDBNull(dtDocs.Rows(0).Item(0))) Then
                        Try
                            ' The stored column holds a compressed string. It is decompressed
                            ' before being passed to CarregarXML.
                            ACMDFE.CarregarXML(AGECompress.StringCompressor.DecompressString(dtDocs.Rows(0).Item(0)))
                            Nimp = Nimp + 1
                        Catch ex As Exception
                            MessageBox.Show(ex.Message)
                        End Try
                    End If
                End If

            ElseIf (CInt(Controls("dkNFe").Controls("XMLInBD").Text) = 0) And AGEFileIO.ControlFile.FolderAcess(ACMDFE.Config.PathMDFe) Then
                Dim MDFeFile = String.Format("{0}\{1}-mdfe.xml", ACMDFE.Config.PathMDFe, Controls("dkNFe").Controls("ChaveAcesso").Text)
                If System.IO.File.Exists(MDFeFile) Then
                    Nimp = Nimp + 1
                    ACMDFE.CarregarXML(MDFeFile)
                Else
                    MessageBox.Show("Não foi possivel localizar o arquivo:" & Chr(13) & MDFeFile, "MDF-e", MessageBoxButtons.OK)
                End If

            End If

            ' Nimp counts the loaded documents. Printing happens only when one was loaded, so a
            ' missing row, a null XML or a missing file all end in the "nothing to print" message.
            If (Nimp > 0) Then
                ACMDFE.Imprimir("", 1, Controls("dkNFe").Controls("Protocolo").Text, True)

            Else
                MessageBox.Show("Não existe DAMDFE para ser impresso.", "MDF-e", MessageBoxButtons.OK)
            End If


        Catch ex As Exception
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
        ' Runs after both success and a caught error, so the loaded XML never carries over to the
        ' next operation.
        ACMDFE.LimparLista()

        Return True

    End Function

End Class
