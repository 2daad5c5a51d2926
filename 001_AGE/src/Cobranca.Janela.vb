' Receivables collection form: it lays itself out from a background image and XML settings, can be
' dragged by its caption label, and writes changes to titles in the database. SetComps builds the
' screen and returns False at the first failed step. BaixarAcordos and the boleto cancel button
' both update RCTitulos inside a transaction and track the result in a tuple of affected count,
' user message and system message. A system message causes a log entry, a user message causes a
' message box, and the count decides success. The caption mouse handlers share mouseOffset and
' isMouseDown, so MouseDown must run before MouseMove moves the form.
Imports ETL

Partial Public Class Cobranca
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The form behind hwnd must hold a ReceberNr TextBox, whose value is stored as AcordoNr on
    ''' every selected grid row. This method always finishes the caller's transaction, committing or
    ''' rolling back. With no rows selected it commits nothing and returns False without a message.
    ''' </summary>
    Private Function BaixarAcordos(hwnd As IntPtr, ByVal Trans As SqlClient.SqlTransaction) As Boolean
        Dim c As Form = DirectCast(Control.FromHandle(hwnd), Form), nCount As (nCont As Integer,
                                                               sMsgErro As String,
                                                               sMsgSys As String) = (0, "", ""),
                scmd As String = "UPDate RCTitulos Set AcordoNr=@AcordoNr Where ReceberNr=@ReceberNr And Parcela=@Parcela",
                aTxt As TextBox = DirectCast(c.Controls("ReceberNr"), TextBox),
                dg As DataGridView = FGrade, lsPar As List(Of SqlClient.SqlParameter)

        ' Parameters are built once and their order matters, because indexes 1 and 2 are
        ' overwritten for each row.
        lsPar = New List(Of SqlClient.SqlParameter) From {
            New SqlClient.SqlParameter("@AcordoNr", Aplicacao.DBNumber(aTxt.Text)),
            New SqlClient.SqlParameter("@ReceberNr", 0),
            New SqlClient.SqlParameter("@Parcela", 0)
        }

        Try
            Using icm As New SqlClient.SqlCommand With {.CommandText = scmd, .Connection = SQLConnect, .Transaction = Trans}
                icm.Parameters.AddRange(lsPar.ToArray)
                For Each Row As DataGridViewRow In dg.SelectedRows
                    icm.Parameters(1).Value = Row.Cells("ReceberNr").Value
                    icm.Parameters(2).Value = Row.Cells("Parcela").Value
                    nCount.nCont = icm.ExecuteNonQuery
                    ' One row that matches nothing aborts the whole batch, and the rollback undoes
                    ' the rows already updated.
                    If nCount.nCont = 0 Then
                        Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Receber nº {0} Parcela {1}", Row.Cells("ReceberNr").FormattedValue, Row.Cells("Parcela").FormattedValue))
                    End If
                Next
            End Using
            Trans.Commit()

        Catch exd As AGEClass.DataException
            ' This handler is listed before the general one, so a row-specific failure shows its
            ' own message and is not logged.
            Trans.Rollback()
            nCount.nCont = 0
            nCount.sMsgErro = exd.Message
        Catch ex As Exception
            Trans.Rollback()
            nCount.nCont = 0
            nCount.sMsgErro = "Não foi possível atualizar Títulos."
            nCount.sMsgSys = ex.Message
        End Try
        dg = Nothing

        If nCount.sMsgSys <> "" Then
            DGCodes.AGESaveLog($"{Name}-BaixarAcordos", nCount.sMsgErro, nCount.sMsgSys)
        End If
        If nCount.sMsgErro <> "" Then
            MessageBox.Show(nCount.sMsgErro, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' The result reflects only the last row's count, which is positive whenever the loop
        ' reached the commit.
        Return nCount.nCont > 0
    End Function

    ''' <summary>
    ''' Each failure returns False right away and leaves the form partly set up. A zero width from
    ''' FormImage stops the work before any layout.
    ''' </summary>
    Private Function SetComps() As Boolean

        Dim lRet As Boolean = False
        If CheckBDConect() Then

            Dim decSize As New Size

            BackgroundImage = clsForm.FormImage(Name & ".png", decSize)
            If decSize.Width = 0 Then
                Return lRet
            End If

            ' The form is centred in mdiRect. For example, a width of 1001 and an image width of
            ' 600 give 200.5, which converts to 200 under banker's rounding.
            Location = New Point((mdiRect.Width - decSize.Width) / 2, (mdiRect.Height - decSize.Height) / 2)

            ' The close label sits 2 pixels inside the top-right corner, and the caption fills the
            ' width to its left.
            lbClose.Location = New Point(decSize.Width - lbClose.Width - 2, 2)

            lbCaption.Location = New Point(2, 2)
            lbCaption.Size = New Point(lbClose.Left - 2, lbClose.Height)

            Size = decSize

            SetDecimais()

            lRet = clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 10)

            If lRet Then
                xmlGrade = DGCodes.OpenXElement("CBAReceber")
                lRet = Not xmlGrade Is Nothing
                If Not lRet Then
                    MessageBox.Show("Não encontrado arquivo de configurações.", "Dicionário XML")
                    Return lRet
                End If

                GradeStyle(dgHeader, "Blue")
                GradeStyle(FGrade, "Blue")
                ' These are read after GradeStyle, so they hold the styled header height and
                ' width.
                nRowHeader = FGrade.ColumnHeadersHeight
                wHeader = dgHeader.Width

                InitGrade(15)

                ' Surrounding spaces and trailing backslashes are removed, then exactly one
                ' backslash is added. " C:\Boletos\\ " becomes "C:\Boletos\".
                PastaBoleto = LTrim(RTrim(GETPersonal(4000, 1))).TrimEnd(CChar("\")) & "\"

                Dim sTable = clsGetTable.GetFormQuery(Name, "Receber", "TituloNovo")

                ' Setup succeeds only when the first element of the query result is not empty.
                lRet = sTable(0) <> ""

                Controls("UsuarioNr").Text = EPC.UserNr
                Controls("Operador").Text = "="
            End If
        Else
            MessageBox.Show("Conexão não estabelecida.", "Banco de Dados")
        End If

        Return lRet
    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Re-centres the form using its current size instead of the image size.
        Location = New Point((mdiRect.Width - Width) / 2, (mdiRect.Height - Height) / 2)
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The negated click point is applied to MousePosition later, so the point that was grabbed
        ' stays under the cursor.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            Dim mousePos As Point = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        ' Validation handlers are detached before Close, so closing does not run validation for
        ' the focused TextBox or for the grid.
        Dim tp As Type = ActiveControl.GetType
        Select Case tp
            Case GetType(TextBox)
                RemoveHandler ActiveControl.Leave, AddressOf clsCtrls.TxtLost
                RemoveHandler ActiveControl.Validating, AddressOf clsCtrls.TextValidating

            Case Else
                RemoveHandler FGrade.CellValidating, AddressOf clsDGV.CellValidating

        End Select
        Close()
    End Sub

    ''' <summary>
    ''' Finds a non-public instance method by case-insensitive name and calls it with obj. A missing
    ''' method or a Nothing result counts as True. On failure the inner exception's message is
    ''' shown, because Invoke wraps the method's own exception.
    ''' </summary>
    Private Function FormsMetodo(Metodo As String, ByVal F As Form, ParamArray obj() As Object) As Boolean
        Dim ret As Boolean = True
        Try
            Dim Eve As System.Reflection.MethodInfo = F.GetType.GetMethod(Metodo, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase Or Reflection.BindingFlags.InvokeMethod)
            If Not Eve Is Nothing Then
                Dim Resul As Object = Eve.Invoke(F, obj)
                If Not Resul Is Nothing Then
                    ret = Convert.ToBoolean(Resul)
                End If
            End If
        Catch ex As Exception
            ret = False
            MessageBox.Show(If(ex.InnerException, ex).Message, Metodo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return ret
    End Function

    Public Sub BackDoor(Arg As String, Argx() As String, Optional dr As DataRow = Nothing)
        ' Only "areceber" is recognised, in any letter case, and it runs the same handler as a
        ' click on the button.
        Select Case Arg.ToLower
            Case "areceber"
                cmdAReceber_Click(cmdAReceber, New EventArgs)
        End Select
    End Sub

    Private Sub XBrowse()
        ' Mode 1 here, compared with 10 in SetComps, re-initialises the controls from XML.
        clsCtrls.InitXmlCtrls(Controls, Name, New Size(16, 16), 1)
    End Sub

    Private Sub cmdCancelaBoleto_Click(sender As Object, e As EventArgs) Handles cmdCancelaBoleto.Click
        Dim RowCur As DataGridViewRow = FGrade.CurrentRow
        ' Select Case True runs the first case that is True, so the Nothing check has to come
        ' before any cell is read.
        Select Case True
            Case Not DBSQL.Funcs.CheckConnect()
                Return
            Case RowCur Is Nothing
                Return
            Case RowCur.Cells("NossoNum").FormattedValue = ""
                Return
            Case RowCur.Cells("FormaPagto").FormattedValue.ToString.ToLower <> "boleto"
                Return
            Case FGrade.Columns("ReceberNr") Is Nothing
                Return
            Case FGrade.Columns("Parcela") Is Nothing
                Return
        End Select
        ' The user must confirm twice, and declining either prompt goes straight to refocusing the
        ' grid.
        If MessageBox.Show("Confirma o cancelamento do Boleto?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            GoTo Atencao
        End If

        If MessageBox.Show("Tem certeza do cancelamento do Boleto?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
            GoTo Atencao
        End If

        Dim scmd As String = "UPDate RCTitulos Set NossoNum=Null,FormaPagtoDoc=Null,ArqRem=null Where ReceberNr=@ReceberNr And Parcela=@Parcela", nCount As (nCont As Integer, sMsgErro As String, sMsgSys As String) = (0, "", "")

        Using trans As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
            Try
                Using icm As New SqlClient.SqlCommand With {.CommandText = scmd, .Connection = SQLConnect, .Transaction = trans}
                    icm.Parameters.AddWithValue("@ReceberNr", RowCur.Cells("ReceberNr").Value)
                    icm.Parameters.AddWithValue("@Parcela", RowCur.Cells("Parcela").Value)
                    nCount.nCont = icm.ExecuteNonQuery
                    If nCount.nCont = 0 Then
                        Throw New AGEClass.DataException("Não foi possível cancelar boleto.")
                    End If
                End Using
                trans.Commit()

                ' Only the NossoNum cell is cleared in the grid, while FormaPagtoDoc and ArqRem
                ' are cleared only in the database.
                RowCur.Cells("NossoNum").Value = DBNull.Value

                ' On success this reminder is put in the error field so the message box below
                ' still shows it.
                nCount.sMsgErro = "Se ainda não cancelou no Banco, não esqueça de cancelar."

            Catch exd As AGEClass.DataException
                trans.Rollback()
                nCount.nCont = 0
                nCount.sMsgErro = exd.Message
            Catch ex As Exception
                trans.Rollback()
                nCount.nCont = 0
                nCount.sMsgErro = "Não foi possível cancelar boleto."
                nCount.sMsgSys = ex.Message
            End Try
        End Using

        If nCount.sMsgSys <> "" Then
            DGCodes.AGESaveLog($"{Name}-CancelaBoleto", nCount.sMsgErro, nCount.sMsgSys)
        End If
        If nCount.sMsgErro <> "" Then
            MessageBox.Show(nCount.sMsgErro, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' Alerts go out only after a committed update, one email for each alerta row with
        ' processonr 3 for the row's PVendaNr, sent to the first column's address.
        If nCount.nCont > 0 Then
            Cursor.Current = Cursors.WaitCursor
            Using cAcess As New SqlClient.SqlCommand("Select email from alerta where processonr=3 And pvendanr=@PVendaNr", SQLConnect)
                cAcess.Parameters.AddWithValue("@PVendaNr", RowCur.Cells("PVendaNr").Value)
                Using AcRead As SqlClient.SqlDataReader = cAcess.ExecuteReader
                    While AcRead.Read
                        EmailAlerta("Contas a Receber", $"Receber: {RowCur.Cells("ReceberNr").FormattedValue} - Parcela: {RowCur.Cells("Parcela").FormattedValue}", "Cancelamento de Boleto", CInt(RowCur.Cells("PVendaNr").FormattedValue), AcRead(0))
                    End While
                End Using
            End Using
            Cursor.Current = Cursors.Default
        End If

' Reached both after a declined prompt and after the normal flow, so focus always returns to the
' grid.
Atencao:
        FGrade.Focus()
    End Sub

End Class
