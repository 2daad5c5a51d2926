' Handles deductions (abatimentos) on the Receber form's installment grid and links this form to a
' calling form. The deduction button splits the selected installment. The next free
' sub-installment number is read from RCTitulos, and the deducted amount moves into a new grid
' row. The database update and insert run in one transaction, and if it fails the grid is
' restored. The dialogForms tuple holds the caller link: SetRelationCaller fills it, FormAcessos
' checks it, and ReturnCaller invokes the caller's callback and clears it. Other members load
' query data, place the window on screen and fill an agreement-detail grid.
Imports System.Data.SqlClient
Imports System.Reflection
Imports AGEClass
Imports AGEDeclares
Imports AGE.QSQL
Imports System.Drawing.Printing
Imports ETL
Imports OForm
Imports OGrid

Partial Public Class Receber
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Caller link: window handle, title, and the name of a non-public method on the caller that
    ''' ReturnCaller invokes.
    ''' </summary>
    Dim dialogForms As (Hwnd As IntPtr, Titulo As String, CallBack As String)

    Private Sub cmdAbater_Click(sender As Object, e As EventArgs) Handles cmdAbater.Click
        'rev 24-08-2023
        ' The date, value and complement fields are checked in that order, and focus goes to the
        ' first empty one.
        If Controls("DTAbater").Text = "" Then
            Controls("DTAbater").Focus()
            Exit Sub
        End If

        If Controls("VLAbater").Text = "" Then
            Controls("VLAbater").Focus()
            Exit Sub
        End If

        If Controls("Complemento").Text = "" Then
            Controls("Complemento").Focus()
            Exit Sub
        End If
        ' The amount may equal the row's Valor but not exceed it, so the remaining principal never
        ' goes below zero.
        If True = (CDec(Controls("VLAbater").Text) > FGrade.CurrentRow.Cells("Valor").Value) Then
            Controls("VLAbater").Focus()
            Exit Sub
        End If

        With FGrade
            Dim xeCmd As XElement = XElement.Parse(CType(cmdabatimento.Tag, String))
            Dim I As Integer
            .Focus()
            cmdAbater.Enabled = False
            I = .CurrentRow.Index
            Dim nSubParcela As Decimal = 0
            ' Upper bound of the sub-installment range. For example, Parcela 3.02 gives Int 3 and
            ' the string "3.99", so the query scans 3.02 through 3.99.
            Dim sParcelas As String = Int(CDec(.CurrentRow.Cells("Parcela").FormattedValue)) & ".99"
            ' Returns the highest existing Parcela in that range plus 0.01, which is the next free
            ' sub-number. If rows 3.00 and 3.01 exist, it yields 3.02.
            Dim sTitulos As String = "Select Parcela+0.01 Parcela From RCTitulos" &
                                     " Where ReceberNr =" & DBNumber(Controls("ReceberNr").Text) &
                                     " And Parcela Between " & DBNumber(.CurrentRow.Cells("Parcela").FormattedValue) & " And " & sParcelas &
                                     " Order By Parcela DESC OFFSET 0 ROWS FETCH NEXT 1 ROWS ONLY" 'Busca Maior Parcela
            Dim Vl As Boolean
            Dim StringERR As String = ""
            ' The failure branches below leave this block without calling Commit, and disposing an
            ' uncommitted SqlTransaction rolls it back.
            Using SQLTR As SqlTransaction = SQLConnect.BeginTransaction
                Dim dtTitulos As DataTable = clsGetTable.DTReturn(sTitulos, SQLTR, SQLConnect, False, False, Vl)
                If Vl Then
                    nSubParcela = dtTitulos.Rows(0).Item("Parcela")
                    ' A zero fraction means the range is full. If 3.99 exists, 3.99 + 0.01 = 4.00,
                    ' so the limit message is shown.
                    If 0 < (nSubParcela - Int(nSubParcela)) Then
                        ' When the current row is the last one, a row is appended first. The copy
                        ' is then inserted directly below, so index I+1 always refers to the new
                        ' row.
                        If .Rows.Count - 1 < I + 1 Then .Rows.Add()
                        .Rows.Insert(I + 1, 1)
                        'Duplica Registro:
                        For Each dr As DataGridViewCell In FGrade.Rows(I).Cells
                            .Rows(I + 1).Cells(dr.ColumnIndex).Value = dr.Value
                        Next
                        ' The original row keeps the remainder: 500 with 120 deducted leaves 380.
                        ' RecalLinha then re-derives that row's dependent cells from the new
                        ' value.
                        .Rows(I).Cells("Valor").Value = CDec(.Rows(I).Cells("Valor").Value) - CDec(Controls("VLAbater").Text)  'Tira Abatimento do principal
                        RecalLinha(.Rows(I))
                        .Rows(I + 1).Cells("Parcela").Value = nSubParcela
                        .Rows(I + 1).Cells("Titulo").Value = TTAbate.Rows(0).Item("Titulo")
                        .Rows(I + 1).Cells("TituloTP").Value = TTAbate.Rows(0).Item("TituloTP")
                        .Rows(I + 1).Cells("RecebidoEm").Value = Controls("DTAbater").Text
                        .Rows(I + 1).Cells("Valor").Value = Controls("VLAbater").Text
                        .Rows(I + 1).Cells("Complemento").Value = Controls("Complemento").Text
                        .Rows(I + 1).Cells("AcordoNr").Value = -1
                        ' The helper picks the columns whose notify attribute matches the relation
                        ' named in the button's XML tag.
                        Dim cols0 As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "notify", {xeCmd.@relation}) 'Pra não repetir Cálculos:
                        For Each cellNotify As DataGridViewColumn In cols0
                            .Rows(I + 1).Cells(cellNotify.Index).Value = 0
                        Next
                        Dim cols1 As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"RT."})                   'TITULO, somente campos:
                        Dim cols2 As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"RTK"})                  'Chaves PK do Titulo:
                        ' The UPDATE runs first and the INSERT runs only if the UPDATE changed a
                        ' row. Columns prefixed "RT." supply the values and "RTK" columns supply
                        ' the key, so the WHERE matches the original title.
                        Dim sSQLU0 As String = "UPDate RCTitulos Set " & clsDGV.CellsSqlUpd(.Rows(I), cols1, 1)        'Gera UPDATE ">" Titulo Anterior:
                        Dim sSQLW0 As String = " Where " & clsDGV.CellsSqlWhere(.Rows(I), cols2)                    'Gera WHERE só de Titulo:
                        Dim SQLi As Integer = moInsertSql(sSQLU0 & sSQLW0, SQLTR, Nothing)  'Fecha SQL CMD: Update para baixar valor do Titulo ">"
                        If 0 < SQLi Then
                            Dim cols As IEnumerable(Of DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", {"RT.", "RTK"})        'TITULO, campos e chaves:
                            sSQLU0 = "Insert Into RCTitulos " & clsDGV.CellSqlIns(.Rows(I + 1), cols, 1)                   'Gera Insert TITULO:
                            SQLi = moInsertSql(sSQLU0, SQLTR, Nothing)
                        End If
                        ' Commit only when both statements affected rows. Otherwise the else
                        ' branch mirrors the subtraction above and removes the copied row, so the
                        ' grid matches the rolled-back database.
                        If 0 < SQLi Then
                            SQLTR.Commit()
                        Else
                            SQLTR.Rollback()
                            .Rows(I).Cells("Valor").Value = CDec(.Rows(I).Cells("Valor").Value) + CDec(Controls("VLAbater").Text)  'Restaura Valor Soma
                            RecalLinha(.Rows(I))
                            .Rows.Remove(.Rows(I + 1))
                            StringERR = "Não foi possível aplicar Abatimento."
                        End If
                        ' Totals are recalculated on both the commit path and the rollback path.
                        SumRowsCols()
                    Else
                        StringERR = "Divisão de parcela esgotado, limite 99."
                    End If
                Else
                    StringERR = "Não foi possível contar Parcela."
                End If
            End Using
            ' On failure cmdTrocaPlano is disabled. On success the inputs tied to the relation are
            ' cleared for the next entry.
            If StringERR <> "" Then
                MessageBox.Show(StringERR, "Receber-Abatimentos", MessageBoxButtons.OK, MessageBoxIcon.None)
                cmdTrocaPlano.Enabled = False
            Else
                clsCtrls.ClearCtrls(clsForm.SelectCtrls(Controls, "relation", {xeCmd.@relation}))
            End If
            cmdAbater.Enabled = True
            ' The control to focus is named by the focusfound attribute of the button's XML tag.
            Controls(xeCmd.@focusfound).Focus()
        End With
    End Sub

    ''' <summary>
    ''' Looks up a query by form name and the element's get and getcodigo attributes. If the first
    ''' text is empty it returns Nothing. Otherwise it fills the query from the form's controls and
    ''' runs it outside any transaction.
    ''' </summary>
    Private Function InitDT(elem As XElement) As DataTable
        'rev. 14-08-2021-1
        Dim sGetQ() As String = clsGetTable.GetFormQuery(Name, elem.@get, elem.@getcodigo)
        Dim blOK As Boolean
        If sGetQ(0) = "" Then Return Nothing

        Dim strSQL As String = clsValue.ReplaceCtrlString(Controls, sGetQ(0), sGetQ(1), 1, ":")
        Return clsGetTable.DTReturn(strSQL, Nothing, SQLConnect, True, True, blOK)
    End Function
    ''' <summary>
    ''' Loads the receivable through the ReceberNr field's code lookup, then moves the grid cursor
    ''' to the requested installment.
    ''' </summary>
    Private Function GetReceber(nReceber As Decimal, sParcela As Decimal) As Boolean
        'rev. 06-2022
        Controls("ReceberNr").Text = nReceber
        If clsCtrls.TextGetCodigo(CType(Controls("ReceberNr"), TextBox), XElement.Parse(Controls("ReceberNr").Tag)) Then
            ' Only rows from nRowItens onward are searched, and the first row whose Parcela equals
            ' sParcela is used.
            Dim search As DataGridViewRow = (From r As DataGridViewRow In FGrade.Rows
                                             Where r.Index >= nRowItens AndAlso
                                             r.Cells("Parcela").Value = sParcela
                                             Select r).FirstOrDefault
            If search IsNot Nothing Then
                FGrade.Rows(search.Index).Selected = True
                FGrade.CurrentCell = FGrade(MeGrid.Grid.FirstDisplayedCellOf(FGrade).ColumnIndex, search.Index)
            End If
            FGrade.Focus()
        End If
        ' Returns True even when the lookup or the row search finds nothing.
        Return True
    End Function

    ''' <summary>
    ''' With two or more screens, this form is centered on AllScreens(1); for a 1920-wide screen and
    ''' an 800-wide form, X is offset by 560.
    ''' </summary>
    Private Sub PositionForm(Hwnd As IntPtr)
        'rev. 06-2022
        Dim frmParent As Form = CType(Windows.Forms.Control.FromHandle(Hwnd), Form)
        Dim nMonitors As Integer = Screen.AllScreens.Length

        If 1 < nMonitors Then
            Dim S As Screen = Screen.AllScreens(1)
            Me.Location = S.Bounds.Location + New Point((S.Bounds.Size.Width - Me.Width) / 2, (S.Bounds.Size.Height - Me.Height) / 2)
        Else
            ' With a single screen, this form goes to the top-right of the working area and the
            ' parent form goes to the bottom-left.
            Dim Pwidth As Integer = (Screen.PrimaryScreen.WorkingArea.Size.Width)
            Me.Location = New Point(Pwidth - Me.Width, 0)

            Dim Pheight As Integer = (Screen.PrimaryScreen.WorkingArea.Size.Height)
            frmParent.Location = New Point(0, Pheight - frmParent.Height)
        End If
    End Sub
    ''' <summary>
    ''' Loads this user's access row for the form. Read permission (Ler &gt; 0) is required to
    ''' return True.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        'rev. 15-06-2023
        Dim UserSQL As New UserApl
        drAcesso = UserSQL.GetAcesso(APLcls.APLNr, Name, CInt(EPC.UserNr), clsAcesso)

        ' When the form was opened by another form, delete permission is removed.
        If dialogForms.Hwnd <> Nothing Then clsAcesso.Excluir = 0
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0

    End Function

    ''' <summary>
    ''' Makes the logged-in user number the default value of the UsuarioNr control through its XML
    ''' tag.
    ''' </summary>
    Private Sub SetUSer()
        'rev 21-08-2023
        Dim sCt As String() = {"UsuarioNr"}
        For Each sC As String In sCt
            XETag.SetAttribute(Controls(sC), "defaultvalue", keyUserNr.ToString)
        Next

    End Sub
    ''' <summary>
    ''' The form closes only when UPDateForm reports a positive result, so a failed save keeps the
    ''' user's edits open.
    ''' </summary>
    Private Sub cmdGravar_Click(sender As Object, e As EventArgs) Handles cmdGravar.Click
        Dim Ret As Integer = UPDateForm()
        If 0 < Ret Then Me.Close()
    End Sub
    ''' <summary>
    ''' Must run before ReturnCaller, which reads these three values.
    ''' </summary>
    Private Function SetRelationCaller(hwCaller As IntPtr, callBack As String, subject As String) As Boolean
        dialogForms.Hwnd = hwCaller
        dialogForms.CallBack = callBack
        dialogForms.Titulo = subject
        Return True
    End Function
    Private Sub ReturnCaller()
        Try
            Dim formCaller As Form = CType(Windows.Forms.Control.FromHandle(dialogForms.Hwnd), Form)
            ' Because only NonPublic is given, the callback must be a private or friend instance
            ' method. IgnoreCase lets the stored name differ in letter case. The method receives
            ' this form's Handle as its only argument.
            Dim Method As MethodInfo = formCaller.GetType.GetMethod(dialogForms.CallBack, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.IgnoreCase Or BindingFlags.InvokeMethod)
            If Method IsNot Nothing Then Method.Invoke(formCaller, {Handle})
        Catch ex As Exception
            ' Reflection wraps exceptions thrown by the invoked method, so the inner message is
            ' preferred when present.
            MessageBox.Show(If(ex.InnerException, ex).Message, Me.Text)
        Finally
            ' The link is cleared whether the call succeeded or not, so each SetRelationCaller
            ' serves one return.
            dialogForms.Hwnd = Nothing
            dialogForms.CallBack = ""
            dialogForms.Titulo = ""
        End Try
    End Sub
    ''' <summary>
    ''' Opens EditControl for the label and reports success through the label's return attribute
    ''' being "true".
    ''' </summary>
    Private Function ShowAcordo(sender As Label, e As XElement) As Boolean
        Dim F As New EditControl
        F.ShowInTaskbar = False
        F.ShowForm(sender, "")
        Return (XETag.Attribute(sender, "return") = "true")
    End Function
    Private Function InfoAcordo(F As Form) As Boolean
        ' Selects titles whose AcordoNr equals the value in this form's ReceberNr field, ordered
        ' by receivable and installment.
        Dim sSQL As String = String.Format("select PGT.ReceberNr,PGT.Parcela,PGT.TituloNr,PGT.Emissao,PGT.Vencimento,PGT.Valor,concat(PG.Referencia,'  ',PGT.Complemento) Complemento 
from rctitulos PGT Inner Join Receber PG on PG.ReceberNr=PGT.ReceberNr where AcordoNr={0} order by PGT.ReceberNr,PGT.Parcela", CDec(Controls("ReceberNr").Text))
        Dim dtInfo As New DataTable
        Using sdaInfo As New SqlDataAdapter(sSQL, SQLConnect)
            sdaInfo.Fill(dtInfo)
        End Using
        ' With no matching rows, F's grid is left untouched and False is returned.
        If 0 = dtInfo.Rows.Count Then Return False
        With DirectCast(F.Controls("dgDados"), MeGrid.Grid)
            .EnterLeave = False
            .DataSource = dtInfo
            ' For three rows worth 100, 50.5 and 20, two of which have a TituloNr, the headers
            ' become "2 Título(s)" and Valor followed by 170.50, formatted for the current
            ' culture.
            Dim nTitulos As Integer = (From dr As DataRow In dtInfo Where Not IsDBNull(dr.Item("TituloNr")) AndAlso dr.Item("TituloNr") IsNot Nothing).Count
            Dim nValor As Decimal = (From dr As DataRow In dtInfo Select Convert.ToDecimal(dr.Item("Valor"))).Sum 'rev. 05-02-2022
            Dim xeGrid As XElement = New XElement(XElement.Parse(.Tag.ToString))
            ' Applies the column layout from the Columns element of the grid's XML tag.
            OGrid.Funcs.XERowColumns(CType(F.Controls("dgDados"), DataGridView), xeGrid.Element("Columns"), 0, 1)
            CType(F.Controls("dgDados"), DataGridView).Columns("TituloNr").HeaderText = String.Format("{0} Título(s)", nTitulos)
            CType(F.Controls("dgDados"), DataGridView).Columns("Valor").HeaderText &= String.Format(" {0}", FormatNumber(nValor, 2))

            With CType(F.Controls("dgDados"), DataGridView)
                Dim lastColumn As DataGridViewColumn = MeGrid.Grid.VisibleColumnsOf(CType(F.Controls("dgDados"), DataGridView)).Last
                lastColumn.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            End With
            ' The tag is written back without its Columns element once the layout has been
            ' applied.
            xeGrid.Element("Columns").Remove()
            F.Controls("dgDados").Tag = xeGrid.ToString
            CType(F.Controls("dgDados"), MeGrid.Grid).CurrentCell = CType(F.Controls("dgDados"), MeGrid.Grid).FirstDisplayedCell
            F.Controls("dgDados").Focus()
            .LeaveCell = True 'Esta propriedade só existe no Grid, portando controle do Cast Grid
        End With
        Return True

    End Function
End Class
