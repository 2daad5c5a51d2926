' Code-behind for the payables form: it splits an installment in the grid to record a partial
' deduction, loads a payable and selects one of its installments, checks access, positions the
' window, and fills a grid with the installments of an agreement. A deduction changes the grid
' first and then writes an UPDATE and an INSERT to PGTitulos in one transaction; if either fails,
' the grid changes are undone. When the form is opened by another form, SetRelationCaller stores
' that caller, FormAcessos turns off writing, and ReturnCaller later calls a method back on the
' caller by reflection.
Imports AGEDeclares
Imports AGE.AGEDeclares.DG
Imports AGE.AGEForms
Imports AGE.ETLDeclares
Imports AGEClass
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Net.Mime.MediaTypeNames
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports AGE.TTDeclares
Imports System.Runtime.CompilerServices
Imports AGE.AGEGrid
Imports System.Linq.Expressions

Partial Public Class Pagar
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Caller of this form, set by SetRelationCaller and cleared by ReturnCaller; a zero Hwnd means
    ''' no form opened this one, and FormAcessos keeps writing allowed only then.
    ''' </summary>
    Dim dialogForms As (Hwnd As IntPtr, Nome As String, CallBack As String)

    Private Sub cmdAbater_Click(sender As Object, e As EventArgs) Handles cmdAbater.Click

        ' Date, amount and complement are all required; the first empty one gets focus and nothing
        ' is written.
        If Controls("DTAbater").Text = "" Then
            Controls("DTAbater").Focus()
            Exit Sub
        ElseIf Controls("VLAbater").Text = "" Then
            Controls("VLAbater").Focus()
            Exit Sub
        ElseIf Controls("Complemento").Text = "" Then
            Controls("Complemento").Focus()
            Exit Sub
        End If

        Dim CfGrade = FGrade
        Dim A As XElement = XElement.Parse(cmdabatimento.Tag)

        With (CfGrade)
            .Focus()

            cmdAbater.Enabled = False

            'Pegar Parcela corrente na Grade
            Dim Row As Integer = .CurrentRow.Index

            'Const dividir parcela 0.99
            Dim nLast As Decimal = 0.0
            ' Top of the sub-installment range for the current installment; for installment 3 this
            ' is "3.99", so splits can use 3.01 to 3.99.
            Dim sLast As String = Int(CDec(.CurrentRow.Cells("Parcela").FormattedValue)) & ".99"

            'Determinar parcela corrente
            Dim sSql As String = "Select Parcela+0.01 Parcela From PGTitulos " &
            "Where PagarNr =" & DBNumber(Controls("PagarNr").Text) & " And Parcela Between " & DBNumber(.CurrentRow.Cells("Parcela").FormattedValue) & " And " & sLast & " Order By Parcela DESC OFFSET 0 ROWS FETCH NEXT 1 ROWS ONLY"

            Dim sMsg As String = ""

            Using Cmd As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                Dim nErro As Boolean
                Dim DT As DataTable = clsGetTable.DTReturn(sSql, Cmd, ETL.Global.SQLConnect, False, False, nErro)
                ' The branch runs when DTReturn sets its flag to True, and it reads the first
                ' returned row.
                If nErro Then
                    'Localizar parcela nessa tabela
                    nLast = DT.Rows(0).Item("Parcela")

                    'Manter o valor de parcela sem arredondamento
                    Dim nParcela As Decimal = nLast - Int(nLast)

                    ' The query returns the highest installment in the range plus 0.01. If 3.02
                    ' exists, nLast is 3.03 and the fraction is 0.03, so the split goes ahead. If
                    ' 3.99 exists, nLast is 4.00 and the fraction is 0, which means the 99 splits
                    ' are used up.
                    If nParcela > 0 Then
                        'Adicionar Uma linha ao datagrid
                        If .Rows.Count - 1 < Row + 1 Then .Rows.Add()
                        ' The new row goes directly below the current one and starts as a full
                        ' copy of it, so the key and other columns carry over before the deduction
                        ' fields overwrite them.
                        .Rows.Insert(Row + 1, 1)
                        'Recuperar valores da linha impactada
                        For Each dg As DataGridViewCell In FGrade.Rows(Row).Cells
                            .Rows(Row + 1).Cells(dg.ColumnIndex).Value = dg.Value
                        Next

                        'Debitar Valor da Parcela Corrente
                        .Rows(Row).Cells("Valor").Value = CDec(.Rows(Row).Cells("Valor").Value) - CDec(Controls("VLAbater").Text)

                        'Recalcular Linha Original
                        RecalLinha(.Rows(Row))

                        'Inserir Titulo Ativo
                        .Rows(Row + 1).Cells("Parcela").Value = nLast
                        .Rows(Row + 1).Cells("Titulo").Value = TTAbate.Rows(0)("Titulo")
                        .Rows(Row + 1).Cells("TituloTP").Value = TTAbate.Rows(0)("TituloTP")
                        .Rows(Row + 1).Cells("RecebidoEm").Value = Controls("DTAbater").Text
                        .Rows(Row + 1).Cells("Valor").Value = Controls("VLAbater").Text
                        .Rows(Row + 1).Cells("Complemento").Value = Controls("Complemento").Text
                        ' AcordoNr -1 sets the new installment's agreement number to -1 in the
                        ' grid and in the INSERT.
                        .Rows(Row + 1).Cells("AcordoNr").Value = -1

                        'Zerar colunas notify da nova linha
                        For Each cl As DataGridViewColumn In clsDGV.SelectCols(FGrade, "notify", A.@relation)
                            ' Columns marked "notify" for this relation start at zero on the new
                            ' row instead of keeping the copied values.
                            .Rows(Row + 1).Cells(cl.Index).Value = 0
                        Next
                        'Recalcular nova Linha
                        RecalLinha(.Rows(Row + 1))

                        'Aplicar Update Linha Origem
                        Dim lcz As Collections.Generic.IEnumerable(Of System.Windows.Forms.DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", "PT.")
                        ' SET columns are the "insert" columns with the "PT." prefix; WHERE
                        ' columns are those with the "PTK" prefix.
                        Dim whr As Collections.Generic.IEnumerable(Of System.Windows.Forms.DataGridViewColumn) = clsDGV.SelectCols(FGrade, "insert", "PTK")

                        Dim sSqlUpd As String = "UPDate PGTitulos Set " & clsDGV.CellsSqlUpd(.Rows(Row), lcz, 1)
                        Dim sSqlWhr As String = " Where " & clsDGV.CellsSqlWhere(.Rows(Row), whr)
                        ' The original row is updated first, and the new installment is inserted
                        ' only if that update changed a row.
                        Dim nCod As Integer = moInsertSql(sSqlUpd + sSqlWhr, Cmd, Nothing)
                        If nCod > 0 Then
                            'Inserir Linha Nova Parcela
                            lcz = clsDGV.SelectCols(FGrade, "insert", "PT.", "PTK")
                            sSqlUpd = "Insert Into PGTitulos " & clsDGV.CellSqlIns(.Rows(Row + 1), lcz, 1)
                            nCod = moInsertSql(sSqlUpd, Cmd, Nothing)
                        End If
                        If nCod > 0 Then
                            ' Both statements succeeded inside the transaction, so both are
                            ' committed together.
                            Cmd.Commit()
                        Else
                            ' Rolling back the database alone would leave the grid out of step, so
                            ' the deducted amount is added back and the copied row is removed.
                            Cmd.Rollback()
                            'Reverter debito da Parcela Corrente
                            .Rows(Row).Cells("Valor").Value = CDec(.Rows(Row).Cells("Valor").Value) + CDec(Controls("VLAbater").Text)

                            'Recalcular Linha Original
                            RecalLinha(.Rows(Row))
                            'Reverter Linha Excluir Nova Linha
                            .Rows.Remove(.Rows(Row + 1))

                            sMsg = "Não foi possível aplicar Abatimento."
                        End If
                        'Recalcular Lista Total
                        SumRowsCols()
                    Else
                        sMsg = "Divisão de parcela esgotado, limite 99."
                    End If
                Else
                    sMsg = "Não foi possível contar Parcela."
                End If
            End Using

            ' On any failure the message is shown and cmdTrocaPlano is disabled; on success the
            ' input controls of this relation are cleared for the next deduction.
            If sMsg <> "" Then
                MessageBox.Show(sMsg, "Pagar-Abatimentos")

                cmdTrocaPlano.Enabled = False

            Else
                Dim ctl As IEnumerable(Of Control) = clsForm.SelectCtrls(Controls, "relation", A.@relation)
                clsCtrls.ClearCtrls(ctl)
            End If

            cmdAbater.Enabled = True

            ' The control named by the button tag's "focusfound" attribute gets focus in every
            ' outcome.
            Controls(A.@focusfound).Focus()

            CfGrade = Nothing
        End With

    End Sub

    Private Function InitDT(elem As XElement) As DataTable
        ' Element 0 holds the query text and element 1 holds the placeholder data used by
        ' ReplaceCtrlString; with no query, Nothing is returned.
        Dim sel() As String = clsGetTable.GetFormQuery(Name, elem.@get, elem.@getcodigo)

        If sel(0) = "" Then Return Nothing
        ' Placeholders marked with ":" are replaced by values from this form's controls before the
        ' query runs.
        Dim sWhere = clsValue.ReplaceCtrlString(Controls, sel(0), sel(1), 1, ":")
        Dim nErro As Boolean
        Return clsGetTable.DTReturn(sWhere, Nothing, ETL.Global.SQLConnect, True, True, nErro)

    End Function

    Private Function GetPagar(nPagar As Decimal, sParcela As Decimal) As Boolean
        Controls("PagarNr").Text = nPagar
        If (clsCtrls.TextGetCodigo(Controls("PagarNr"), XElement.Parse(Controls("PagarNr").Tag))) Then
            ' The search skips rows before nRowItens and takes the first row whose Parcela equals
            ' the requested value.
            Dim dgr = FGrade.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(R) R.Index >= nRowItens AndAlso CDec(R.Cells("Parcela").FormattedValue) = sParcela)
            If dgr IsNot Nothing Then
                FGrade.Rows(dgr.Index).Selected = True
                ' The current cell is moved to the first displayed column of that row, and
                ' nRowChange records the row index.
                FGrade.CurrentCell = FGrade(MeGrid.Grid.FirstDisplayedCellOf(FGrade).ColumnIndex, dgr.Index)

                nRowChange = dgr.Index
            End If
        End If

        ' True is returned even when the payable or the installment is not found.
        Return True
    End Function

    Private Sub Pagar_Deactivate(sender As Object, e As EventArgs) Handles Me.Deactivate
        ' Leaving the form by F5 or Enter skips the check on the active control.
        If Mula.key = Keys.F5 Or Mula.key = Keys.Enter Then Exit Sub
        If Me.ActiveControl Is Nothing Then Exit Sub
        If clsCtrls Is Nothing Then Exit Sub

        clsCtrls.VDActiveCtrl(Me.ActiveControl)
    End Sub

    Private Sub PositionForm(Hwnd As IntPtr)
        Dim srcForm As Form = CType(Control.FromHandle(Hwnd), Form)

        Dim scr As Screen

        'Projetor
        Dim count As Integer = System.Windows.Forms.Screen.AllScreens.Length

        ' With two or more screens, the form is centered on the second screen: on a screen 1920
        ' wide, a form 800 wide is placed 560 from that screen's left edge. With one screen, this
        ' form goes to the top right of the working area and the caller form to the bottom left.
        If count > 1 Then
            scr = Screen.AllScreens(1)
            Location = scr.Bounds.Location + New Point((scr.Bounds.Size.Width - Me.Width) / 2, (scr.Bounds.Size.Height - Me.Height) / 2)
        Else
            Dim width = Screen.PrimaryScreen.WorkingArea.Size.Width
            Location = New Point(width - Me.Width, 0)
            Dim height = Screen.PrimaryScreen.WorkingArea.Size.Height
            srcForm.Location = New Point(0, height - srcForm.Height)
        End If

    End Sub

    Private Function FormAcessos() As Boolean
        Dim uA As New QSQL.UserApl
        drAcesso = uA.GetAcesso(APLcls.APLNr, Me.Name, EPC.UserNr, clsAcesso)
        ' When the form was opened by another form, writing is turned off whatever the stored
        ' access allows.
        If dialogForms.Hwnd <> IntPtr.Zero Then clsAcesso.Gravar = 0

        ' Access requires both an access row and a read level above zero.
        Return drAcesso IsNot Nothing And clsAcesso.Ler > 0
    End Function

    Private Function ShowAcordo(sender As Label, e As XElement) As Boolean
        Dim ED = (New EditControl With {.ShowInTaskbar = False})
        ED.ShowForm(sender, "")

        ' The result depends on the "return" attribute that the edit form leaves in the label's
        ' tag.
        Return (OForm.XETag.Attribute(sender, "return")) = "true"
    End Function

    Private Function InfoAcordo(F As Form) As Boolean
        ' The number in the PagarNr control is used here as the agreement number, and the query
        ' returns every installment of that agreement across payables.
        Dim sQuery = String.Format("select PGT.PagarNr,PGT.Parcela,PGT.TituloNr,PGT.Emissao,PGT.Vencimento,PGT.Valor,concat(PG.Referencia,'  ',PGT.Complemento) Complemento 
from pgtitulos PGT Inner Join Pagar PG on PG.PagarNr=PGT.PagarNr where AcordoNr={0} order by PGT.PagarNr,PGT.Parcela", CDec(Controls("PagarNr").Text))
        Dim DTGrid As New DataTable
        Using DA As SqlDataAdapter = New SqlDataAdapter(sQuery, ETL.Global.SQLConnect)
            DA.Fill(DTGrid)
        End Using

        ' With no rows, False is returned and the grid is not changed.
        If DTGrid.Rows.Count = 0 Then Return False

        Dim myGrade As MeGrid.Grid = CType(F.Controls("dgDados"), MeGrid.Grid)
        With myGrade
            .EnterLeave = False
            .DataSource = DTGrid

            Dim nCount As Integer = DTGrid.AsEnumerable().Count(Function(dr) IsDBNull(dr("TituloNr")) = False AndAlso dr("TituloNr") IsNot Nothing)

            Dim nValor As Decimal = DTGrid.AsEnumerable().Sum(Function(dr) Convert.ToDecimal(dr("Valor")))

            Dim A As XElement = New XElement(XElement.Parse(myGrade.Tag.ToString()))
            ' Column settings come from the grid tag's Columns element. After they are applied,
            ' the element is removed and the tag is saved without it.
            OGrid.Funcs.XERowColumns(myGrade, A.Element("Columns"), 0, 1)

            ' Headers show the number of rows with a title number and the sum of Valor, for
            ' example "2 Título(s)" and "Valor 1.500,00".
            .Columns("TituloNr").HeaderText = String.Format("{0} Título(s)", nCount)
            .Columns("Valor").HeaderText += String.Format(" {0}", FormatNumber(nValor, 2))
            Dim col As DataGridViewColumn = .VisibleColumns.Last
            col.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill

            A.Element("Columns").Remove()
            myGrade.Tag = A.ToString()

            .CurrentCell = .FirstDisplayedCell
            myGrade.Focus()
            myGrade.LeaveCell = True

            Return True
        End With

    End Function

    Private Function SetRelationCaller(hwCaller As IntPtr, callBack As String, subject As String) As Boolean
        dialogForms.Hwnd = hwCaller
        dialogForms.CallBack = callBack
        dialogForms.Nome = subject

        Return True
    End Function

    Private Sub ReturnCaller()
        Try
            Dim F As Form = Control.FromHandle(dialogForms.Hwnd)

            ' The callback is looked up by name, ignoring case, among the caller form's non-public
            ' instance methods, and it receives this form's handle.
            Dim m As MethodInfo = F.GetType.GetMethod(dialogForms.CallBack, BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase)

            If m IsNot Nothing Then m.Invoke(F, New Object() {Me.Handle})
        Catch ex As Exception
            ' Invoke wraps errors thrown by the callback, so the inner exception's message is
            ' shown when there is one.
            MessageBox.Show(If(ex.InnerException, ex).Message, "Pagar")
        Finally
            ' The caller fields are cleared whether or not an exception occurred.
            dialogForms.Hwnd = IntPtr.Zero
            dialogForms.CallBack = ""
            dialogForms.Nome = ""
        End Try
    End Sub

    Private Sub cmdGravar_Click(sender As Object, e As EventArgs) Handles cmdGravar.Click
        Dim nSave = UPDateForm()
        ' The form closes only when UPDateForm returns a positive count; otherwise it stays open
        ' with the user's edits.
        If nSave > 0 Then Me.Close()
    End Sub

End Class
