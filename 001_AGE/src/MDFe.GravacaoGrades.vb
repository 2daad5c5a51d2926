' Saves the grids, municipalities and grid rows of a transport manifest form to SQL Server, and
' holds the form's panel, cancellation and document-check handlers. InsertMunDescarga and
' InsertGrids run inside a transaction the caller passes in and stop at the first failure,
' returning a tuple with a code, a user message and the exception text. IIControlsGrid saves one
' grid row through UPDateControls, which opens and commits its own transaction and reports errors
' through Noticia on the MDFeNr control. Several handlers are found by name through reflection,
' using method names stored in control tag attributes such as callmsg and middle.
Imports ACBrLib.MDFe

Partial Public Class MDFe
    Inherits Form

#Region "Inserts Grids"

    Private Function InsertMunDescarga(Trans As SqlClient.SqlTransaction) As (Retorno As Int32, Mensagem As String, Msg As String)

        ' Retorno starts at 0, so the result reports failure unless at least one insert affects a
        ' row.
        Dim retZero As (Retorno As Int32, Mensagem As String, Msg As String) = (0, "", "")
        Dim SQLInst = "INSERT INTO MDFeMunDesCarga(PVendaNr,Serie,MDFeNr,cMunDescarga,Item) Values(@PVendaNr,@Serie,@MDFeNr,@cMunDescarga,@Item)"
        ' Parameters taken from the form's own controls are built once and reused for every row;
        ' the SQL needs them to supply @PVendaNr, @Serie and @MDFeNr.
        Dim cTRLs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, "g-")
        Dim LSPinst As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(cTRLs, LSPinst, False)

        Dim iSeq As Int32 = 0
        ' Item numbers follow the order of the grouped table, so three municipalities are stored
        ' as Items 1, 2 and 3.
        Dim dtMun As DataTable = AGEMDFe.MDFEAgrupaMunicipios(dtDocs)
        For Each dRow As DataRow In dtMun.Rows
            iSeq += 1
            Dim LSP As New List(Of SqlClient.SqlParameter) From {
                New SqlClient.SqlParameter("@cMunDescarga", dRow("cMunDescarga")),
                New SqlClient.SqlParameter("@Item", iSeq)
            }
            Using SQLCmd As New SqlClient.SqlCommand With {
                    .CommandText = SQLInst,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = Trans
                }
                Try
                    ' Concat builds a new array for each command, but the same SqlParameter
                    ' objects from LSPinst go into every command.
                    SQLCmd.Parameters.AddRange(LSPinst.Concat(LSP).ToArray())
                    retZero.Retorno = SQLCmd.ExecuteNonQuery()
                    If retZero.Retorno = 0 Then
                        retZero.Mensagem = "Não foi possível gravar Município de Descarga."
                    End If
                Catch IDBex As Exception
                    retZero.Retorno = 0
                    retZero.Msg = IDBex.Message
                    retZero.Mensagem = "Não foi possível gravar Município de Descarga."
                End Try
                ' A SqlParameter can belong to only one parameter collection at a time, so the
                ' collection is cleared before the shared LSPinst parameters are added to the next
                ' command.
                SQLCmd.Parameters.Clear()
                LSP.Clear()
                ' Stops at the first failed row and leaves commit or rollback to the owner of
                ' Trans.
                If retZero.Retorno = 0 Then
                    Exit For
                End If
            End Using
        Next
        dtMun.Clear()
        dtMun.Dispose()
        Return retZero
    End Function

    Private Function InsertGrids(Trans As SqlClient.SqlTransaction, aGrids As String()) As (Retorno As Int32, Mensagem As String, Msg As String)

        ' Retorno starts at 1, so an empty aGrids array reports success.
        Dim retZero As (Retorno As Int32, Mensagem As String, Msg As String) = (1, "", "")
        Dim cTRLs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, "g-")
        Dim LSPinst As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(cTRLs, LSPinst, False)

        For Each sGRID As String In aGrids
            ' Each name in aGrids must match a MeGrid.Grid somewhere under the form; the grid's
            ' table, findrow, notifyinsert and callmsg tag attributes control how it is saved.
            Dim grid = CType(Controls.Find(sGRID, True).FirstOrDefault, MeGrid.Grid)
            Dim StbGrid = OForm.XETag.Attribute(grid, "table")
            Dim Sql = "Insert Into " + StbGrid + "(PVendaNr,Serie,MDFeNr,"
            Dim SqlB = ") Values(@PVendaNr,@Serie,@MDFeNr,"
            Dim findCols = OForm.XETag.Attribute(grid, "findrow").Split(",")

            ' findrow names two columns whose values must match the text boxes of the same names
            ' beside the grid. The first matching row is the one being edited, and only the rows above it
            ' are saved.
            Dim drwZero = (From drw As DataGridViewRow In grid.Rows Where drw.Cells(findCols(0)).FormattedValue = DirectCast(grid.Parent.Controls(findCols(0)), TextBox).Text AndAlso drw.Cells(findCols(1)).FormattedValue = DirectCast(grid.Parent.Controls(findCols(1)), TextBox).Text).FirstOrDefault
            Dim compZero = drwZero IsNot Nothing
            ' Example: with 5 rows and the matching row at index 3, Ate is 2 and rows 0 to 2 are
            ' saved. With no match, every row up to RowCount - 1 is saved. With the match at index
            ' 0, Ate is -1 and nothing is saved.
            Dim Ate As Int32 = grid.RowCount - 1
            If compZero Then Ate = drwZero.Index - 1
            Dim sControls = OForm.XETag.Attribute(grid, "notifyinsert")
            Dim GridCTRLs = OGrid.Funcs.SelectCols(grid, "insert", sControls)
            ' Resets success for each grid, so a grid with no rows to save does not change the
            ' result.
            retZero.Retorno = 1
            For R As Int32 = 0 To Ate
                Dim LSP As New List(Of SqlClient.SqlParameter)
                Dim SqlIns = Sql
                Dim Values = SqlB
                For Each GCol As DataGridViewColumn In GridCTRLs
                    ' Each column adds its alias to the column list and a parameter named after
                    ' the column, so the two lists stay in the same order.
                    LSP.Add(New SqlClient.SqlParameter("@" + GCol.Name, OGrid.XECol.CellValue(grid.Rows(R).Cells(GCol.Name))))
                    SqlIns += OGrid.XECol.AliasIns(GCol) + ","
                    Values += "@" + GCol.Name + ","
                Next
                SqlIns = SqlIns.TrimEnd(",")
                Values = Values.TrimEnd(",") + ")"
                Using SQLCmd As New SqlClient.SqlCommand With {
                    .CommandText = SqlIns + Values,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = Trans
                }
                    Try
                        SQLCmd.Parameters.AddRange(LSPinst.Concat(LSP).ToArray())
                        SQLCmd.ExecuteNonQuery()
                    Catch IDBex As Exception
                        retZero.Retorno = 0
                        retZero.Msg = IDBex.Message
                        ' The message names the table so the user can tell which grid failed.
                        retZero.Mensagem = "Não fois possível atualizar Tabela " + StbGrid
                    End Try
                    SQLCmd.Parameters.Clear()
                    LSP.Clear()
                    If retZero.Retorno = 0 Then
                        ' callmsg names a method of this form, such as MsgSeguro, that describes
                        ' the failed row. Its text goes before the generic message, so the user
                        ' sees which row failed.
                        Dim metodo As String = OForm.XETag.Attribute(grid, "callmsg")
                        Dim retMsg As String = ""
                        If metodo <> "" Then
                            Try
                                retMsg = Me.GetType().InvokeMember(metodo, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase, Nothing, Me, New Object() {DirectCast(grid, DataGridView).Rows(R)})
                                retZero.Mensagem = retMsg + Chr(13) + retZero.Mensagem
                            Catch IDBex As Exception
                                retZero.Msg += IDBex.Message + Chr(13)
                            End Try
                        End If
                        ' Returns on the first failed row without trying the remaining rows or
                        ' grids.
                        Return retZero
                    End If
                End Using
            Next
        Next
        Return retZero
    End Function

    ''' <summary>
    ''' Runs one statement in its own transaction and commits only when at least one row is
    ''' affected. Zero rows or an exception roll back and post a notice on the MDFeNr control, which
    ''' IIControlsGrid then reads.
    ''' </summary>
    Private Function UPDateControls(Query As String, Pars As IEnumerable(Of SqlClient.SqlParameter)) As Boolean
        Dim result As Int32 = 0
        ' Earlier notices are cleared so that GetError in IIControlsGrid sees only this call's
        ' error.
        Noticia.Clear()
        Using Trans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Using SQLCmd As New SqlClient.SqlCommand With {
                    .CommandText = Query,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = Trans
                }
                Try
                    SQLCmd.Parameters.AddRange(Pars.ToArray)
                    result = SQLCmd.ExecuteNonQuery()
                    If result = 0 Then
                        ShowNoticia(Me.Controls("MDFeNr"), "Não foi possível efetuar gravação.")
                    End If
                Catch IDBex As Exception
                    result = 0
                    ShowNoticia(Me.Controls("MDFeNr"), IDBex.Message)
                End Try
                If result > 0 Then
                    Trans.Commit()
                Else
                    Trans.Rollback()
                End If
            End Using
        End Using
        Return result > 0
    End Function

#End Region
#Region "Insert / Update"

    ''' <summary>
    ''' Returns an empty string on success, or a message describing the row and the database error.
    ''' Ins chooses between an INSERT of form plus grid-panel text boxes and an UPDATE of only the
    ''' grid-panel text boxes.
    ''' </summary>
    Private Function IIControlsGrid(dgRow As DataGridViewRow, Ins As Boolean) As String
        If Not DBSQL.Funcs.CheckConnect() Then Return "Sem conexão com Banco de Dados."

        Dim cTRLs = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, "g-")
        Dim LSP As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(cTRLs, LSP, False)

        Dim pnlGrid As Panel = dgRow.DataGridView.Parent
        Dim sControls As String = OForm.XETag.Attribute(dgRow.DataGridView, "notifyinsert")
        ' The values come from the text boxes on the grid's panel, not from the row's cells. The
        ' row is used only to find the grid, its tag attributes and, on failure, the callmsg text.
        Dim GridCTRLs = OForm.Controls.SelectCtrls(pnlGrid.Controls.OfType(Of TextBox), "insert", False, sControls)
        Dim LSPGrid As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(GridCTRLs, LSPGrid, False)

        Dim Stb = OForm.XETag.Attribute(dgRow.DataGridView, "table")
        Dim Sql As String
        Dim SqlPars As String
        If Ins Then
            Sql = "Insert Into " + Stb + "("
            SqlPars = " Values("
            ' The column list and the value list are built in one loop, so each column lines up
            ' with its parameter.
            For Each cCTRL In cTRLs.Concat(GridCTRLs)
                Sql += OForm.XETag.AliasIns(cCTRL) + ","
                SqlPars += "@" + cCTRL.Name + ","
            Next
            Sql = Sql.TrimEnd(",") + ")"
            SqlPars = SqlPars.TrimEnd(",") + ")"
        Else
            Sql = "UPDate " + Stb + " Set "
            ' The update is keyed on PVendaNr, Serie, MDFeNr and Item, so those parameters must be
            ' among the collected ones.
            SqlPars = " Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr And Item=@Item"
            For Each cCTRL In GridCTRLs
                Sql += OForm.XETag.AliasIns(cCTRL) + "=@" + cCTRL.Name + ","
            Next
            Sql = Sql.TrimEnd(",")
            SqlPars = SqlPars.TrimEnd(",")
        End If
        Dim bx As Boolean = UPDateControls(Sql + SqlPars, LSP.Concat(LSPGrid))
        Dim Msg = ""
        If Not bx Then
            Dim metodo As String = OForm.XETag.Attribute(dgRow.DataGridView, "callmsg")
            If metodo <> "" Then
                Try
                    Msg = Me.GetType().InvokeMember(metodo, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase, Nothing, Me, New Object() {dgRow})
                Catch IDBex As Exception
                    Msg = IDBex.Message
                End Try
            End If
            ' The database or notice text is added after the row description, separated by a
            ' carriage return.
            Msg += Chr(13) + Noticia.GetError(Me.Controls("MDFeNr"))
        End If
        ' Clearing again keeps the notice from showing on the form after the message has been
        ' returned.
        Noticia.Clear()
        Return Msg
    End Function

    ''' <summary>
    ''' MsgSeguro and the Msg functions below are callmsg targets found by name, with IgnoreCase.
    ''' Each reads cells by fixed column names, so those columns must exist in the grid whose tag
    ''' names it.
    ''' </summary>
    Private Function MsgSeguro(dgr As DataGridViewRow) As String
        Return "Seguro: " & dgr.Cells("CNPJCPFResp").FormattedValue & " - " & dgr.Cells("nApol").FormattedValue
    End Function

    Private Function MsgPedagio(dgr As DataGridViewRow) As String
        Return "CNPJ Fornecedor: " & dgr.Cells("CNPJForn").FormattedValue & " - " & dgr.Cells("vValePed").FormattedValue
    End Function

    Private Function MsgCarregamento(dgr As DataGridViewRow) As String
        Return "Município: " & dgr.Cells("Municipioc").FormattedValue
    End Function

    Private Function MsgPercurso(dgr As DataGridViewRow) As String
        Return "UF: " & dgr.Cells("UFPer").FormattedValue
    End Function

    Private Function MsgContratante(dgr As DataGridViewRow) As String
        Return "Contratante: " & dgr.Cells("Contratante").FormattedValue
    End Function

    Private Function MsgReboque(dgr As DataGridViewRow) As String
        Return "Chapa Reboque: " & dgr.Cells("ChapaReboque").FormattedValue
    End Function

    Private Function MsgCondutor(dgr As DataGridViewRow) As String
        Return "Condutor: " & dgr.Cells("Condutor").FormattedValue
    End Function

    Private Function MsgCIOT(dgr As DataGridViewRow) As String
        Return "CIOT: " & dgr.Cells("CIOT").FormattedValue
    End Function

    Private Function MsgLacre(dgr As DataGridViewRow) As String
        Return "Lacre: " & dgr.Cells("Lacre").FormattedValue
    End Function

    Private Sub DelRowCondutor(dgr As DataGridViewRow)
        ' Select Case True runs the first true case, so each guard is checked in order and any one
        ' of them ends the deletion. Examples are a failed CondicaoCarteira check, a row with no
        ' Item, or no connection.
        Select Case True
            Case Not CondicaoCarteira()
                Return
            Case dgr.Cells("Item").FormattedValue = ""
                Return
            Case Not DBSQL.Funcs.CheckConnect()
                Return
        End Select
        With dgr.DataGridView
            ' With no MDFeNr the manifest has not been saved, so the row is only removed from the
            ' grid. Otherwise the database row is deleted first, and the grid row is removed only
            ' if DeleteRow returns no message.
            If Me.Controls("MDFeNr").Text <> "" Then
                ' WPKMDFe supplies the opening filter, and Item narrows it to this driver row.
                Dim Sql = "Delete From MDFeCondutor " + WPKMDFe() + " And Item=" & dgr.Cells("Item").Value
                Dim param As New ArrayList
                Dim msg = ("", "")
                msg = DBSQL.Funcs.DeleteRow(param, Sql, New List(Of SqlClient.SqlParameter))
                If msg.Item1 = "" Then
                    .Rows.Remove(dgr)
                    ' A blank row is added after each removal, so the grid keeps the same number
                    ' of rows.
                    .Rows.Add()
                Else
                    ' The CPF goes before the error so the user knows which driver could not be
                    ' deleted.
                    msg.Item1 = "CPF: " & dgr.Cells("CPF").FormattedValue & Chr(13) & msg.Item1
                    MessageBox.Show(msg.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                End If
            Else
                .Rows.Remove(dgr)
                .Rows.Add()
            End If
        End With
    End Sub

#End Region

    Private Function MDFeCancela(sender As Galdenix.Button) As Boolean
        Dim Retorno As Boolean = False
        Dim pPanel As Panel = sender.Parent
        Select Case True
            ' A justification is required before any connection or service call is made.
            Case pPanel.Controls("Justificativa").Text = ""
                MessageBox.Show("Necessário informar Justificativa.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                pPanel.Controls("Justificativa").Focus()
                Return False
            Case Not AUTIOSQL.CheckBDConect()
                Return False
        End Select

        Cursor.Current = Cursors.Hand
        AGEMDFe.Configuracao(ACMDFE, dtEmpresa.Rows(0), Now(), Val(Me.Controls("tpAmb").Text), False)

        ' Cancellation is tried only when the service status check passes; the panel is closed
        ' only in that case.
        If AGEMDFe.StatusServico(ACMDFE) Then
            Dim dkNFE As Control = Me.Controls("dkNFe")
            Retorno = AGEMDFe.Cancelar(ACMDFE, Me.Controls("PVendaNr").Text, Me.Controls("Serie").Text, Me.Controls("MDFeNr").Text, dkNFE.Controls("ChaveAcesso").Text, dtEmpresa.Rows(0)("cnpj"), dkNFE.Controls("protocolo").Text, pPanel.Controls("Justificativa").Text)
            If Retorno Then
                ' After a successful cancellation, status 101 is shown, with its description taken
                ' from the AGEMDFe.Retorno enum name with underscores turned into spaces. The
                ' buttons are then refreshed by NFeButtons.
                nStatus = 101
                dkNFE.Controls("Status").Text = nStatus
                dkNFE.Controls("StatusD").Text = [Enum].Parse(GetType(AGEMDFe.Retorno), nStatus).ToString.Replace("_", " ")
                dkNFE.Controls("MSGSefaz").Text = ""
                NFeButtons()
            End If
            dkNFE = Nothing
            ClickAddClose(sender)
        End If
        ' LimparLista runs whether or not the service was reachable.
        Me.ACMDFE.LimparLista()
        Cursor.Current = Cursors.Default
        Return Retorno
    End Function

    ''' <summary>
    ''' Buttons on the panel are enabled only while CondicaoCarteira allows it.
    ''' </summary>
    Private Sub EnterOpPanels(P As Panel)
        For Each bt As Galdenix.Button In P.Controls.OfType(Of Galdenix.Button)
            bt.Enabled = CondicaoCarteira()
        Next
    End Sub

    Private Sub EnterNotas(P As Panel)
        CType(P.Controls("Notas"), TextBox).ReadOnly = Not CondicaoCarteira()
    End Sub

    ''' <summary>
    ''' The button's Tag holds an XML element. Its active attribute names the form control to show,
    ''' and its optional middle attribute names a form method that receives that control. The panels
    ''' named by the other buttons in the same container are hidden, and the brVisoes marker is
    ''' moved to the clicked button's height.
    ''' </summary>
    Private Function ShowPanel(sender As Galdenix.Button) As Boolean

        Dim ThC = New XElement(XElement.Parse(sender.Tag))
        Me.Controls(ThC.@active).Visible = True
        Me.Controls(ThC.@active).Enabled = True
        sender.Parent.Controls("brVisoes").Top = sender.Top
        'veirifica se existe metodo envia objeto Control do active
        While ThC.Attribute("middle") IsNot Nothing
            Try
                Dim ExecuteEvento = Me.GetType().GetMethod(ThC.@middle, Reflection.BindingFlags.InvokeMethod Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.IgnoreCase)
                ExecuteEvento.Invoke(Me, New Object() {Me.Controls(ThC.@active)})
            Catch ex As Exception
            End Try
            Exit While
        End While

        ' Every sibling button's Tag is parsed as XML, so each one needs a Tag that parses as XML
        ' even if it has no active attribute.
        Dim ThisButton = (From Ctrl In sender.Parent.Controls.OfType(Of Galdenix.Button)() Where Ctrl IsNot sender)

        For Each CtrlB As Galdenix.Button In ThisButton.ToList()
            Dim TCb = New XElement(XElement.Parse(CtrlB.Tag))
            If TCb.Attribute("active") IsNot Nothing Then
                Me.Controls(TCb.@active).Visible = False
                Me.Controls(TCb.@active).Enabled = False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Works like ShowPanel but without moving brVisoes or calling a middle method.
    ''' </summary>
    Private Function ShowChildPanel(sender As Galdenix.Button) As Boolean

        Dim ThC = New XElement(XElement.Parse(sender.Tag))
        Me.Controls(ThC.@active).Visible = True
        Me.Controls(ThC.@active).Enabled = True

        Dim ThisButton = (From Ctrl In sender.Parent.Controls.OfType(Of Galdenix.Button)() Where Ctrl IsNot sender)

        For Each CtrlB As Galdenix.Button In ThisButton.ToList()
            Dim TCb = New XElement(XElement.Parse(CtrlB.Tag))
            If TCb.Attribute("active") IsNot Nothing Then
                Me.Controls(TCb.@active).Visible = False
                Me.Controls(TCb.@active).Enabled = False
            End If
        Next

        Return True
    End Function

    Private Function PosCPF(sender As TextBox) As Boolean
        Dim Ret As Boolean
        ' After ClearString with the control's unformat attribute, only an 11-character result is
        ' checked as a CPF; any other length fails.
        Dim Doc = Aplicacao.ClearString(sender.Text, OForm.XETag.Attribute(sender, "unformat"))
        Select Case True
            Case Doc.Length = 11
                Ret = AGEDocs.CheckCpf(Doc, 0)
            Case Else
                Ret = False
        End Select
        Return Ret
    End Function

    Private Function PosCNPJCPF(sender As TextBox) As Boolean
        Dim Ret As Boolean
        ' A 14-character result is checked as a CNPJ and an 11-character one as a CPF; any other
        ' length fails.
        Dim Doc = Aplicacao.ClearString(sender.Text, OForm.XETag.Attribute(sender, "unformat"))
        Select Case True
            Case Doc.Length = 14
                Ret = AGEDocs.CheckCgc(Doc, 0)
            Case Doc.Length = 11
                Ret = AGEDocs.CheckCpf(Doc, 0)
            Case Else
                Ret = False
        End Select
        Return Ret
    End Function

    Private Function PosCNPJ(sender As TextBox) As Boolean
        Dim Ret As Boolean
        ' Only a 14-character result is checked as a CNPJ; any other length fails.
        Dim Doc = Aplicacao.ClearString(sender.Text, OForm.XETag.Attribute(sender, "unformat"))
        Select Case True
            Case Doc.Length = 14
                Ret = AGEDocs.CheckCgc(Doc, 0)
            Case Else
                Ret = False
        End Select
        Return Ret
    End Function

End Class
