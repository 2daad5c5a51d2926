' Works the payable instalments in PGTitulos. It runs a saved query, chosen by which Header and
' Dialog filters are filled, and binds the result to FGrade, with dgHeader above it as a read-only
' grid for column headers and total rows. From there the user can filter, sort, export, print and
' act on the selected rows. Each write (approve, reject, protest, swap account, project or CDC
' fields, settle, link to an agreement) runs in one transaction on ETL.Global.SQLConnect, and any
' failing row rolls the whole batch back. Settling also draws an operation number, inserts a
' Bancomv movement, moves the BancoConta balance, and may post a remainder instalment and a fee.
' After a write, RefazPesquisa reruns the current view and reselects the instalment held in
' Compromisso.
Imports Newtonsoft.Json
Imports System.Text
Imports FragsComps


Public Class Pagadoria
#Region "Declaração"
    ''' <summary>
    ''' Last key pressed in FGrade or dgHeader, as recorded by DG_KeyDown.
    ''' </summary>
    Private keyDirection As Keys
    ''' <summary>
    ''' Base width of the clsPesquisa.colresize column. GetPesquisa zeroes it, AjustedgHeader
    ''' captures it once, and ResizeCol subtracts the scroll bar width from it. Keeping the original
    ''' width stops repeated resizes from shrinking the column step by step.
    ''' </summary>
    Private WColResize As Integer = 0
    ''' <summary>
    ''' Caption label above the grid. Load stores its parent's starting height in the defaultvalue
    ''' attribute and its starting text in the caption attribute, so later code can restore both.
    ''' </summary>
    Private HGrade As Label
    ''' <summary>
    ''' View button that ran the last GetPesquisa; RefazPesquisa reruns the query through it.
    ''' </summary>
    Private curVisao As Galdenix.Button
    ''' <summary>
    ''' PagarNr, Parcela and current column name of the row last acted on. SetCompromisso fills it,
    ''' GetPesquisa zeroes it, and RowVisaoFind uses it to reselect the row; Nr = 0 means there is
    ''' nothing to reselect.
    ''' </summary>
    Private Compromisso As (Nr As Decimal, Seq As Decimal, Title As String)
    ''' <summary>
    ''' Grid row that was current when FilterTable applied a filter; clearing the filter returns to
    ''' it.
    ''' </summary>
    Private nRowSelect As Integer = 0
    Private pathExcel As String = ""

    ''' <summary>
    ''' Key of the current query, built by GetPesquisa from the filter sum and the view, optionally
    ''' prefixed by AgrupaNr. ResetPesquisa logs it and empties it.
    ''' </summary>
    Private nPesquisa As String = ""
    ''' <summary>
    ''' Table bound to FGrade. Filtering and sorting act on its DefaultView, and the totals are
    ''' computed from it.
    ''' </summary>
    Private dtPesquisa As New DataTable
    Private dsChart As New DataSet
    ''' <summary>
    ''' Access row for this user and form. Any column named after a Botoeira button decides whether
    ''' that button is enabled.
    ''' </summary>
    Private drAcesso As DataRow
    ''' <summary>
    ''' Layout settings for the current query. GetPesquisa rebuilds it from the JSONParam column of
    ''' the query row, and later code reads header, columns, totals, buttons and order from it.
    ''' </summary>
    Private clsPesquisa As New AGEClass.AGEPCobranca
    Private clsQuery As New AGEClass.AGEQuery

    Private TTForm As New System.Windows.Forms.ToolTip
    Private clsDGV As New AGEGrid.DGV
    Private clsCtrls As New AGEForms.FormControls
    Private clsForm As New AGEForms.AGEForm
    Private clsAcesso As New AGEClass.Acessocls
    ''' <summary>
    ''' Main result grid; Load finds it by name.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    ''' <summary>
    ''' Grid above FGrade that copies its columns and holds the clsPesquisa.rowtotal total rows.
    ''' </summary>
    Private dgHeader As MeGrid.Grid
#End Region

#Region "Protegidos"
    ''' <summary>
    ''' Adds an extra extended style bit to the base window parameters. OR keeps every style the
    ''' base class already set.
    ''' </summary>
    Protected Overrides ReadOnly Property CreateParams As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return cp
        End Get
    End Property

    ''' <summary>
    ''' F1 to F11 are consumed and handed to TeclasAcao before the focused control sees them.
    ''' Backspace matches an empty case and falls through to normal handling. Tab on a Button or
    ''' TextBox whose tag has a tabfocus attribute jumps straight to the named control, overriding
    ''' the tab order.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' keyData carries modifier bits, so a modified key is outside this range and is not
            ' caught. For example, Shift+F5 is Keys.F5 (116) plus 65536, well above Keys.F11
            ' (122).
            Case (keyData >= Keys.F1) And (keyData <= Keys.F11)
                TeclasAcao(keyData)
                Return True
            Case keyData = Keys.Back
            Case keyData = Keys.Tab
                ' The message's window handle gives the control that has focus.
                Dim ctrl As Control = Control.FromHandle(msg.HWnd)
                Dim ctrlType = ctrl.GetType
                If (ctrlType = GetType(Galdenix.Button)) OrElse (ctrlType = GetType(TextBox)) Then
                    Dim strTextControl = OForm.XETag.Attribute(ctrl, "tabfocus")
                    If strTextControl <> "" Then
                        ' The named target is searched recursively from the source control's
                        ' parent, so it must be a sibling or a descendant of a sibling.
                        Dim nextCtrl As Control = ctrl.Parent.Controls.Find(strTextControl, True).FirstOrDefault
                        nextCtrl.Focus()
                        Return True
                    End If
                End If
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' F3 clears the inputs through CancelInput. F11 acts only while a debugger is attached. Every
    ''' other key from F1 to F11 is swallowed with no action, because ProcessCmdKey already returned
    ''' True for it.
    ''' </summary>
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F3
                CancelInput()
            Case Keys.F11
                If Debugger.IsAttached Then
                    Dim ETLProg As New ETL.Programador
                    ETLProg.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    ''' <summary>
    ''' Needs a live database connection. It sets the decimal places and loads this form's
    ''' Pagar/TituloNovo query, the same key triple that LancarDiferenca later looks up in
    ''' ETL.Global.dtquery. It returns True whenever CheckConnect succeeds and False otherwise, and
    ''' False makes Load close the form.
    ''' </summary>
    Private Function SetComps() As Boolean
        SetComps = False
        Dim nAltura As Integer = 1
        If DBSQL.Funcs.CheckConnect Then
            AUTIOSQL.SetDecimais()

            Dim cmbCmp() As String = DBSQL.Funcs.GetQuery(Me.Name, "Pagar", "TituloNovo")
            If cmbCmp(0) = "" Then
                SetComps = False
            End If

            Return True
        End If
        Return SetComps
    End Function

    ''' <summary>
    ''' Publishes this window's handle in the MDI's DDE text and sets the shared menu buttons for
    ''' this form.
    ''' </summary>
    Private Sub Pagadoria_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        AGEMDI.DDE.Text = CInt(Me.Handle)
        Aplicacao.MenuBotoes(0, 0, 1, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Acts only when the user number is -1000 and prgActive is 0.
    ''' </summary>
    Private Sub Pagadoria_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        If AGEDeclares.EPC.UserNr = -1000 Then
            If AGEDeclares.Mula.prgActive = 0 Then
                Programador.DDE.Text = Me.Name & "," & Me.Name & ","
            End If
        End If
    End Sub

    ''' <summary>
    ''' Removes this form's cached queries. If a Pagar form is open, it sends SetRelationCaller a
    ''' zero handle and empty names, undoing the link that ShowOrigem set. It then drops references,
    ''' resets the menu buttons and disposes the form.
    ''' </summary>
    Private Sub Pagadoria_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)

        Dim pagarForm = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Name = Pagar.Name)
        If pagarForm IsNot Nothing Then
            FormsMetodo("SetRelationCaller", pagarForm, {IntPtr.Zero, "", ""})
        End If

        TTForm = Nothing
        AGEDeclares.Mula.actPoint = Nothing
        dtPesquisa = Nothing
        Me.BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)

        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    ''' <summary>
    ''' Three gates run in order, and any failure closes the form before the grids are wired:
    ''' XESeletor over the controls, SetComps (database), then FormAcessos (user rights). Everything
    ''' after the gates assumes the controls FGrade, dgHeader and HGrade exist.
    ''' </summary>
    Private Sub Pagadoria_Load(sender As Object, e As EventArgs) Handles Me.Load
        If Not OForm.Funcs.XESeletor(Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        Else
            If Not SetComps() Then
                Me.Close()
                Exit Sub
            Else
                If Not FormAcessos() Then
                    Me.Close()
                    Exit Sub
                End If
            End If
        End If

        SetUSer()

        OForm.ext.ClassInit(clsPesquisa)

        ' The grids are found by name anywhere in the control tree; Find with True searches nested
        ' containers.
        FGrade = Controls.Find("FGrade", True).FirstOrDefault
        dgHeader = Controls.Find("dgHeader", True).FirstOrDefault

        ' Losing focus clears dgHeader's selection so its total rows never appear highlighted.
        ' Both grids report their keys to DG_KeyDown.
        AddHandler dgHeader.LostFocus, AddressOf DG_LostFocus
        AddHandler dgHeader.KeyDown, AddressOf DG_KeyDown
        AddHandler FGrade.KeyDown, AddressOf DG_KeyDown

        HGrade = Controls.Find("HGrade", True).FirstOrDefault
        ' GetPesquisa starts from this saved panel height on every run before trimming it. Without
        ' the saved value, the trims would pile up.
        OForm.XETag.SetAttribute(HGrade, "defaultvalue", HGrade.Parent.Height)
        OForm.XETag.SetAttribute(HGrade, "caption", HGrade.Text)

        GridHelper.GetSetGridSyncDown(Me.Controls("Result"))
    End Sub
    Private Sub DG_LostFocus(sender As Object, e As EventArgs)
        CType(sender, MeGrid.Grid).ClearSelection()
    End Sub
    Private Sub DG_KeyDown(sender As Object, e As KeyEventArgs)

        keyDirection = e.KeyData

    End Sub
    ''' <summary>
    ''' Asks UserApl for this application's access row for this form and the current user. Nothing
    ''' means no access, and Load then closes the form. The row is kept in drAcesso for enabling
    ''' buttons.
    ''' </summary>
    Private Function FormAcessos() As Boolean
        Dim objAcesso As New AGE.QSQL.UserApl
        drAcesso = objAcesso.GetAcesso(AGEClass.APLcls.APLNr, Me.Name, CInt(AGEDeclares.EPC.UserNr), clsAcesso)
        Return Not (drAcesso Is Nothing)
    End Function

#End Region

#Region "Basico"
    ''' <summary>
    ''' Builds one UPDATE on PGTitulos from the filled TextBoxes beside the button whose insert tag
    ''' is ".pc.". Each box's name is the column name and its CDec value is the parameter. It runs
    ''' once per selected FGrade row in one transaction. The filter is PagarNr alone, so every
    ''' instalment row of that payable changes. RR holds the count of the last row run; success
    ''' rebuilds the grid.
    ''' </summary>
    Private Function TrocarContas(sender As Galdenix.Button) As Boolean
        Dim F As Form = CType(sender, Control).FindForm
        Dim dgc As List(Of TextBox) = CType(sender, Control).Parent.Controls.OfType(Of TextBox).Where(Function(T) OForm.XETag.Attribute(T, "insert") = ".pc.").ToList
        ' With every ".pc." box empty, nothing is sent to the database and False is returned.
        If dgc.All(Function(X) X.Text = "") Then
            MessageBox.Show("Necessário informar ao menos uma Conta.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If

        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        Dim dgParameters As New List(Of SqlClient.SqlParameter)
        Dim dgcPreenchidos As List(Of TextBox) = CType(sender, Control).Parent.Controls.OfType(Of TextBox).Where(Function(T) OForm.XETag.Attribute(T, "insert") = ".pc." And T.Text <> "").ToList

        Dim strUpdate As String
        strUpdate = "Update PGTitulos Set "
        For Each txtBox As TextBox In dgcPreenchidos
            ' Example: with only CTTransacao filled, the statement becomes "Update PGTitulos Set
            ' CTTransacao=@CTTransacao Where PagarNr=@PagarNrTroca".
            strUpdate &= String.Format("{0}=@{1},", txtBox.Name, txtBox.Name)
            ' CDec runs here, before the transaction opens and outside the Try, so text that is
            ' not a number raises to the caller.
            dgParameters.Add(New SqlClient.SqlParameter(String.Format("@{0}", txtBox.Name), CDec(txtBox.Text)))
        Next
        ' TrimEnd drops the comma left after the last SET pair.
        strUpdate = strUpdate.TrimEnd(",") & " Where PagarNr=@PagarNrTroca"
        Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Try
                Using SQLCommand As New SqlClient.SqlCommand("", ETL.Global.SQLConnect, SQLTrans)
                    SQLCommand.Parameters.AddRange(dgParameters.ToArray)
                    ' The value parameters are added once. Only @PagarNrTroca changes per row,
                    ' through this kept reference.
                    Dim prmPagarNr As SqlClient.SqlParameter = SQLCommand.Parameters.AddWithValue("@PagarNrTroca", DBNull.Value)

                    For Each dgrrow As DataGridViewRow In FGrade.SelectedRows
                        SQLCommand.CommandText = strUpdate
                        prmPagarNr.Value = dgrrow.Cells("PagarNr").Value
                        rfReturn.RR = SQLCommand.ExecuteNonQuery
                        ' No row updated raises DataException. Its message names the payable, and
                        ' the Catch below shows it after rolling back every row already changed.
                        If rfReturn.RR = 0 Then
                            Throw New AGEClass.DataException(String.Format("Não foi possível trocar conta(s) Pagar nº {0}.", dgrrow.Cells("PagarNr").FormattedValue))
                        End If
                    Next
                End Using
                SQLTrans.Commit()
                rfReturn.Msg = "Conta(s) trocada(s) com sucesso."
            Catch ex As AGEClass.DataException
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = "Não foi possível trocar conta(s)."
                rfReturn.RetError = ex.Message
            End Try
        End Using
        If rfReturn.RR > 0 Then
            RefazPesquisa()
        End If
        If rfReturn.RetError <> "" Then
            AGESaveLog(String.Format("{0}-TrocarContas", Me.Name), rfReturn.Msg, rfReturn.RetError)
        End If
        MessageBox.Show(rfReturn.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return rfReturn.RR > 0
    End Function
    ''' <summary>
    ''' Same per-row transaction scheme as TrocarContas, but it writes to the Pagar table, uses only
    ''' ".pc." boxes that are filled, and has no all-empty check.
    ''' </summary>
    Private Function TrocarProjetos(sender As Galdenix.Button) As Boolean
        Dim F As Form = CType(sender, Control).FindForm
        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        Dim dgParameters As New List(Of SqlClient.SqlParameter)

        Dim dgc As List(Of TextBox) = CType(sender, Control).Parent.Controls.OfType(Of TextBox).Where(Function(T) OForm.XETag.Attribute(T, "insert") = ".pc." And T.Text <> "").ToList
        Dim strUpdate As String
        strUpdate = "Update Pagar Set "
        For Each txtBox As TextBox In dgc
            strUpdate &= String.Format("{0}=@{1},", txtBox.Name, txtBox.Name)
            dgParameters.Add(New SqlClient.SqlParameter(String.Format("@{0}", txtBox.Name), CDec(txtBox.Text)))
        Next
        strUpdate = strUpdate.TrimEnd(",") & " Where PagarNr=@PagarNrTroca"
        Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Try
                Using SQLCommand As New SqlClient.SqlCommand("", ETL.Global.SQLConnect, SQLTrans)
                    SQLCommand.Parameters.AddRange(dgParameters.ToArray)
                    Dim prmPagarNr As SqlClient.SqlParameter = SQLCommand.Parameters.AddWithValue("@PagarNrTroca", DBNull.Value)

                    For Each dgrrow As DataGridViewRow In FGrade.SelectedRows
                        SQLCommand.CommandText = strUpdate
                        prmPagarNr.Value = dgrrow.Cells("PagarNr").Value
                        rfReturn.RR = SQLCommand.ExecuteNonQuery
                        If rfReturn.RR = 0 Then
                            Throw New AGEClass.DataException(String.Format("Não foi possível trocar Projeto(s) Pagar nº {0}.", dgrrow.Cells("PagarNr").FormattedValue))
                        End If
                    Next
                End Using
                SQLTrans.Commit()
                rfReturn.Msg = "Projeto(s) trocado(s) com sucesso."
            Catch ex As AGEClass.DataException
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = "Não foi possível trocar Projeto(s)."
                rfReturn.RetError = ex.Message
            End Try
        End Using
        If rfReturn.RR > 0 Then
            RefazPesquisa()
        End If
        If rfReturn.RetError <> "" Then
            AGESaveLog(String.Format("{0}-TrocarProjetos", Me.Name), rfReturn.Msg, rfReturn.RetError)
        End If
        MessageBox.Show(rfReturn.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return rfReturn.RR > 0
    End Function
    ''' <summary>
    ''' Same as TrocarProjetos (Pagar table, PagarNr filter); only the messages and the log key
    ''' differ.
    ''' </summary>
    Private Function TrocarCDCs(sender As Galdenix.Button) As Boolean
        Dim F As Form = CType(sender, Control).FindForm
        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        Dim dgParameters As New List(Of SqlClient.SqlParameter)

        Dim dgc As List(Of TextBox) = CType(sender, Control).Parent.Controls.OfType(Of TextBox).Where(Function(T) OForm.XETag.Attribute(T, "insert") = ".pc." And T.Text <> "").ToList
        Dim strUpdate As String
        strUpdate = "Update Pagar Set "
        For Each txtBox As TextBox In dgc
            strUpdate &= String.Format("{0}=@{1},", txtBox.Name, txtBox.Name)
            dgParameters.Add(New SqlClient.SqlParameter(String.Format("@{0}", txtBox.Name), CDec(txtBox.Text)))
        Next
        strUpdate = strUpdate.TrimEnd(",") & " Where PagarNr=@PagarNrTroca"
        Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Try
                Using SQLCommand As New SqlClient.SqlCommand("", ETL.Global.SQLConnect, SQLTrans)
                    SQLCommand.Parameters.AddRange(dgParameters.ToArray)
                    Dim prmPagarNr As SqlClient.SqlParameter = SQLCommand.Parameters.AddWithValue("@PagarNrTroca", DBNull.Value)

                    For Each dgrrow As DataGridViewRow In FGrade.SelectedRows
                        SQLCommand.CommandText = strUpdate
                        prmPagarNr.Value = dgrrow.Cells("PagarNr").Value
                        rfReturn.RR = SQLCommand.ExecuteNonQuery
                        If rfReturn.RR = 0 Then
                            Throw New AGEClass.DataException(String.Format("Não foi possível trocar CDC(s) Pagar nº {0}.", dgrrow.Cells("PagarNr").FormattedValue))
                        End If
                    Next
                End Using
                SQLTrans.Commit()
                rfReturn.Msg = "CDC(s) trocado(s) com sucesso."
            Catch ex As AGEClass.DataException
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = "Não foi possível trocar CDC(s)."
                rfReturn.RetError = ex.Message
            End Try
        End Using
        If rfReturn.RR > 0 Then
            RefazPesquisa()
        End If
        If rfReturn.RetError <> "" Then
            AGESaveLog(String.Format("{0}-TrocarCDCs", Me.Name), rfReturn.Msg, rfReturn.RetError)
        End If
        MessageBox.Show(rfReturn.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return rfReturn.RR > 0
    End Function

    ''' <summary>
    ''' Settles the single instalment FGrade.SelectedRows(0) from settlement form F, in one
    ''' transaction. Steps, in order: draw an OPBancariaNr; run the guarded PGTitulos update; insert
    ''' a Bancomv row; move the BancoConta balance; optionally post a remainder instalment;
    ''' optionally post a fee. The first step that returns 0 throws, and everything rolls back.
    ''' </summary>
    Private Function BaixarUTitulo(F As Form) As Boolean
        Cursor.Current = Cursors.WaitCursor

        SetUSer()

        ' Tarifa's tag text decides whether a fee is posted: only a negative value calls
        ' LancarTarifa.
        Dim decTarifa As Decimal = OForm.XETag.Text(F.Controls("Tarifa"))

        ' Open remainder amount passed to LancarDiferenca, which uses its absolute value.
        Dim decDiferenca As Decimal = CType(F.Controls("Diferenca").Text, Decimal) 'Saldo em Aberto
        Dim bolCompensada As Boolean = CType(F.Controls("Compensada"), Galdenix.Check).Checked
        ' Controls on F tagged "PGT." and controls on this form tagged ".u+" become extra SET
        ' columns. The column comes from AliasIns and the parameter takes the control's name.
        Dim IpGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, {"PGT."})
        Dim pcGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".u+"})
        ' The SET list starts with OPBancariaNr so the number drawn in this transaction is stamped
        ' on the instalment.
        Dim strUpdate As String = "UPDate PGTitulos Set OPBancariaNr=@OPBancariaNr"
        Dim dgParameters As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(IpGRID.Concat(pcGRID), dgParameters, False)
        For Each ctrl As Control In IpGRID.Concat(pcGRID)
            strUpdate &= String.Format(",{0}=@{1}", OForm.XETag.AliasIns(ctrl), ctrl.Name)
        Next
        ' IsNull(OPBancariaNr,0)=0 limits the update to unsettled instalments. Settling the same
        ' row twice updates 0 rows and fails with "Não foi possível baixar Título."
        Dim strRestricao As String = " Where PagarNr=@PagarNr And Parcela=@Parcela And IsNull(OPBancariaNr,0)=0"

        ' Bancomv insert: five fixed columns, then BMV. controls from F and ".u-" controls from
        ' this form, in that order.
        Dim uGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".u-"})
        Dim bmvGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, {"BMV."})
        Dim strInsertBMV, strValuesBMV As String
        strInsertBMV = "Insert Into Bancomv (OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao" : strValuesBMV = ") Values(@OPOrigem,@OPBancariaNr,@Lancamento,@Compensacao,@OPCompensacao"
        Dim dgParametersBMV As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(bmvGRID.Concat(uGRID), dgParametersBMV, False)
        For Each ctrl As Control In bmvGRID.Concat(uGRID)
            strInsertBMV &= String.Format(", {0}", OForm.XETag.AliasIns(ctrl)) : strValuesBMV &= String.Format(",@{0}", ctrl.Name)
        Next
        strValuesBMV &= ")"

        Dim ctlVencimento As Control = F.Controls("Vencimento")
        Dim ctlLancarPara As Control = F.Controls("LancarPara")

        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        ' Grid columns tagged RTK add row-cell parameters. Together with the control parameters,
        ' they must cover every @name in cmdTarifa, including @BancoContaNr and @RecebidoEm.
        Dim gridColumns = OGrid.Funcs.SelectCols(FGrade, "insert", {"RTK"})
        Dim dgParameters_Final As New List(Of SqlClient.SqlParameter)
        Dim dgr As DataGridViewRow = FGrade.SelectedRows(0)

        ' The batch looks for the latest BancoConciliacao day for the account on or after
        ' RecebidoEm. If such a day exists, it returns a text refusal and updates nothing;
        ' otherwise it runs the update and returns @@ROWCOUNT. Example: a day reconciled on 31/05
        ' and RecebidoEm 20/05 gives the closed-period message; with no such day it gives 1, or 0
        ' if the row was already settled.
        Dim cmdTarifa As String = String.Format("Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@RecebidoEm order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
    {0}{1}
    Select @@ROWCOUNT ret
end", strUpdate, strRestricao)

        Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Try
                '#Num Operação Bancária
                rfReturn = ContarOperacao(SQLTrans, "OPBancariaNr")
                If rfReturn.RR = 0 Then Throw New AGEClass.DataException(rfReturn.Msg)
                ' The counter value travels as a string parameter and is reused for the Bancomv
                ' insert.
                Dim strOPnumber As String = rfReturn.RR
                dgParameters_Final.Add(New SqlClient.SqlParameter("@OPBancariaNr", strOPnumber))

                Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = cmdTarifa, .Connection = ETL.Global.SQLConnect, .Transaction = SQLTrans}
                Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                    For Each GridColumn As DataGridViewColumn In gridColumns
                        dgParameters_Final.Add(New SqlClient.SqlParameter(String.Concat("@", GridColumn.Name), OGrid.XECol.CellValue(dgr.Cells(GridColumn.Name))))
                    Next
                    SQLCommand.Parameters.AddRange(dgParameters.Concat(dgParameters_Final).ToArray)
                    Dim varValor = SQLCommand.ExecuteScalar
                    ' Clearing detaches the parameters before the command is reused for the
                    ' Bancomv insert. A SqlParameter can belong to only one collection.
                    SQLCommand.Parameters.Clear()
                    dgParameters_Final.Clear()

                    ' A numeric scalar is the row count, and 0 means the instalment was missing or
                    ' already settled. Non-numeric text is the closed-period message, which
                    ' becomes the error shown. Nothing means no result came back.
                    Select Case True
                        Case varValor Is Nothing : Throw New AGEClass.DataException("Não foi possível baixar Título.")
                        Case OForm.Funcs.IsNumeric(CType(varValor, String))
                            If CType(varValor, Decimal) = 0 Then
                                Throw New AGEClass.DataException("Não foi possível baixar Título.")
                            End If
                            rfReturn.RR = Convert.ToInt32(CType(varValor, Decimal))
                        Case Else
                            Throw New AGEClass.DataException(varValor.ToString)
                    End Select

                    'Atualizo Movimento do Banco
                    Dim dgParametersBMVF As New List(Of SqlClient.SqlParameter)
                    dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPOrigem", 0))
                    dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPBancariaNr", strOPnumber))
                    ' The movement date is Vencimento's text sent as yyyyMMdd. When Compensada is
                    ' checked, the compensation date and operation number repeat the movement's;
                    ' otherwise they are null and 0.
                    dgParametersBMVF.Add(New SqlClient.SqlParameter("@Lancamento", CType(ctlVencimento.Text, Date).ToString("yyyyMMdd")))
                    If bolCompensada Then
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@Compensacao", CType(ctlVencimento.Text, Date).ToString("yyyyMMdd")))
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPCompensacao", strOPnumber))
                    Else
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@Compensacao", DBNull.Value))
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPCompensacao", 0))
                    End If
                    SQLCommand.CommandText = String.Concat(strInsertBMV, strValuesBMV)
                    ' These parameters stay on the command for the BancoConta update below. So
                    ' @Valor and @BancoContaNr must come from the BMV. or ".u-" controls.
                    SQLCommand.Parameters.AddRange(dgParametersBMV.Concat(dgParametersBMVF).ToArray)
                    rfReturn.RR = SQLCommand.ExecuteNonQuery()

                    If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Movimento Bancário.")

                    ' Compensated: @Valor is added to Saldo. Not compensated: @Valor is subtracted
                    ' from Emitidos. IsNull counts a null column as 0.
                    Dim strUpdateBC = String.Concat("UPDate BancoConta Set ", IIf(bolCompensada, "Saldo=IsNull(Saldo,0)+@Valor", "Emitidos=IsNull(Emitidos,0)-@Valor"), " Where BancoContaNr=@BancoContaNr")
                    SQLCommand.CommandText = strUpdateBC
                    rfReturn.RR = SQLCommand.ExecuteNonQuery()
                    If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Saldo Banco.")


                    '   Título '>>>>> Caso exista diferença lanço uma parcela com esta diferença
                    If Not ctlLancarPara.Text = "" Then
                        rfReturn.RR = LancarDiferenca(SQLTrans, dgr, ctlLancarPara.Text, decDiferenca,
                            CType(F.Controls("EmissaoSaldo").Text, Date)) 'Saldo em Aberto
                        If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Diferença.")
                    End If

                    If decTarifa < 0 Then
                        Dim ctlTRF As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, {"TRF."})

                        ' The fee uses TRF. controls from F plus this form's ".u-" controls.
                        rfReturn.RR = LancarTarifa(SQLTrans, ctlVencimento.Text, ctlTRF.Concat(uGRID))
                        If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Tarifa.")
                    End If
                End Using
                SQLTrans.Commit()
            Catch ex As AGEClass.DataException
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = "Não foi possível atualizar Título."
                rfReturn.RetError = ex.Message
            End Try
        End Using
        Cursor.Current = Cursors.Default
        ' On success Msg is still empty (ContarOperacao left it so), so only failures pop up a
        ' message.
        If rfReturn.Msg <> "" Then
            MessageBox.Show(rfReturn.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If rfReturn.RetError <> "" Then
            AGESaveLog(String.Format("{0}-BaixarUTitulos", Me.Name), rfReturn.Msg, rfReturn.RetError)
        End If
        Return rfReturn.RR > 0
    End Function
    ''' <summary>
    ''' Settles every selected row under one OPBancariaNr drawn once. Each row gets its own guarded
    ''' update, which also writes ValorRecebido and the charges that CalcNMultas put into the row's
    ''' cells. A single Bancomv insert and a single BancoConta update follow for the batch, and no
    ''' remainder instalment is posted.
    ''' </summary>
    Private Function BaixarNTitulos(F As Form) As Boolean
        Cursor.Current = Cursors.WaitCursor

        SetUSer()

        Dim decTarifa As Decimal = OForm.XETag.Text(F.Controls("Tarifa"))
        Dim bolCompensada As Boolean = CType(F.Controls("Compensada"), Galdenix.Check).Checked
        ' Header controls here are tagged "RTS." instead of the single-title "PGT.".
        Dim IpGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, {"RTS."})
        Dim pcGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".u+"})
        Dim gridColumns As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {"RTS."})

        Dim strUpdate As String = "UPDate PGTitulos Set OPBancariaNr=@OPBancariaNr,ValorRecebido=@VLreceber,vJuroDia=@vJuroDia,vMulta=@vMulta,vDesconto=@vDesconto"
        Dim dgParameters As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(IpGRID.Concat(pcGRID), dgParameters, False)
        For Each ctrl As Control In IpGRID.Concat(pcGRID)
            strUpdate &= String.Format(",{0}=@{1}", OForm.XETag.AliasIns(ctrl), ctrl.Name)
        Next
        Dim strRestricao As String = " Where PagarNr=@PagarNr And Parcela=@Parcela And IsNull(OPBancariaNr,0)=0"
        Dim uGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {".u-"})
        Dim bmvGRID As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, {"BMV."})
        Dim strInsertBMV, strValuesBMV As String
        strInsertBMV = "Insert Into Bancomv (OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao" : strValuesBMV = ") Values(@OPOrigem,@OPBancariaNr,@Lancamento,@Compensacao,@OPCompensacao"
        Dim dgParametersBMV As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(bmvGRID.Concat(uGRID), dgParametersBMV, False)
        For Each ctrl As Control In bmvGRID.Concat(uGRID)
            strInsertBMV &= String.Format(",{0}", OForm.XETag.AliasIns(ctrl)) : strValuesBMV &= String.Format(",@{0}", ctrl.Name)
        Next
        strValuesBMV &= ")"

        Dim ctlVencimento As Control = F.Controls("Vencimento")

        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        ' RTK and RTS. grid columns supply per-row parameters, including the @VLreceber,
        ' @vJuroDia, @vMulta and @vDesconto cells filled by CalcNMultas.
        Dim gridColumns_Final = OGrid.Funcs.SelectCols(FGrade, "insert", {"RTK", "RTS."})
        Dim dgParameters_Final As New List(Of SqlClient.SqlParameter)

        Dim cmdTarifa As String = String.Format("Declare @xDia as Date;
select Top 1 @xDia=Dia from BancoConciliacao where BancoContaNr=@BancoContaNr and Dia>=@RecebidoEm order by Dia Desc
if Not @xDia is Null begin
        select Concat('Período fechado! Não são permitidos novos lançamentos com data inferior ou igual a ', Format(@xDia,'dd/MM/yyyy')) ret
    end
else Begin
    {0}{1}
    Select @@ROWCOUNT ret
end", strUpdate, strRestricao)

        Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            Try
                '#Num Operação Bancária
                rfReturn = ContarOperacao(SQLTrans, "OPBancariaNr")
                If rfReturn.RR = 0 Then Throw New AGEClass.DataException(rfReturn.Msg)
                Dim strOPnumber As String = rfReturn.RR

                Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = cmdTarifa, .Connection = ETL.Global.SQLConnect, .Transaction = SQLTrans}
                Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                    For Each dgr As DataGridViewRow In FGrade.SelectedRows
                        ' @OPBancariaNr is added again on each pass because both lists are cleared
                        ' after every row.
                        dgParameters_Final.Add(New SqlClient.SqlParameter("@OPBancariaNr", strOPnumber))
                        For Each GridColumn As DataGridViewColumn In gridColumns_Final
                            dgParameters_Final.Add(New SqlClient.SqlParameter(String.Concat("@", GridColumn.Name), OGrid.XECol.CellValue(dgr.Cells(GridColumn.Name))))
                        Next
                        SQLCommand.Parameters.AddRange(dgParameters.Concat(dgParameters_Final).ToArray)
                        Dim varValor = SQLCommand.ExecuteScalar
                        SQLCommand.Parameters.Clear()
                        dgParameters_Final.Clear()

                        Select Case True
                            Case varValor Is Nothing : Throw New AGEClass.DataException("Não foi possível baixar Título.")
                            Case OForm.Funcs.IsNumeric(CType(varValor, String))
                                If CType(varValor, Decimal) = 0 Then
                                    ' A row that updates nothing stops the batch; the message
                                    ' names its Titulox, and the earlier rows roll back.
                                    Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Título {0}.", dgr.Cells("Titulox").FormattedValue))
                                End If
                                rfReturn.RR = Convert.ToInt32(CType(varValor, Decimal))
                            Case Else
                                Throw New AGEClass.DataException(varValor.ToString)
                        End Select
                    Next

                    ' Runs once after the loop, so the movement and balance amounts come from F's
                    ' controls, not from a per-row sum.
                    Dim dgParametersBMVF As New List(Of SqlClient.SqlParameter)
                    dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPOrigem", 0))
                    dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPBancariaNr", strOPnumber))
                    dgParametersBMVF.Add(New SqlClient.SqlParameter("@Lancamento", CType(ctlVencimento.Text, Date).ToString("yyyyMMdd")))
                    If bolCompensada Then
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@Compensacao", CType(ctlVencimento.Text, Date).ToString("yyyyMMdd")))
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPCompensacao", strOPnumber))
                    Else
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@Compensacao", DBNull.Value))
                        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPCompensacao", 0))
                    End If
                    SQLCommand.CommandText = String.Concat(strInsertBMV, strValuesBMV)
                    SQLCommand.Parameters.AddRange(dgParametersBMV.Concat(dgParametersBMVF).ToArray)
                    rfReturn.RR = SQLCommand.ExecuteNonQuery()
                    If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Movimento Bancário.")

                    Dim strUpdateBC = String.Concat("UPDate BancoConta Set ", IIf(bolCompensada, "Saldo=IsNull(Saldo,0)+@Valor", "Emitidos=IsNull(Emitidos,0)-@Valor"), " Where BancoContaNr=@BancoContaNr")
                    SQLCommand.CommandText = strUpdateBC
                    rfReturn.RR = SQLCommand.ExecuteNonQuery()
                    If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Saldo Banco.")

                    If decTarifa < 0 Then
                        Dim ctlTRF As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(F.Controls.OfType(Of Control), "insert", False, {"TRF."})
                        rfReturn.RR = LancarTarifa(SQLTrans, ctlVencimento.Text, ctlTRF.Concat(uGRID))
                        If rfReturn.RR = 0 Then Throw New AGEClass.DataException("Não foi possível lançar Tarifa.")
                    End If
                End Using
                SQLTrans.Commit()
            Catch ex As AGEClass.DataException
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = ex.Message
            Catch ex As Exception
                SQLTrans.Rollback()
                rfReturn.RR = 0
                rfReturn.Msg = "Não foi possível atualizar Título(s)."
                rfReturn.RetError = ex.Message
            End Try
        End Using
        Cursor.Current = Cursors.Default
        If rfReturn.Msg <> "" Then
            MessageBox.Show(rfReturn.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If rfReturn.RetError <> "" Then
            AGESaveLog(String.Format("{0}-BaixarNTitulos", Me.Name), rfReturn.Msg, rfReturn.RetError)
        End If
        Return rfReturn.RR > 0
    End Function
    ''' <summary>
    ''' Posts a new instalment for the open remainder, cloned from the TituloNovo query's row for
    ''' the settled instalment. The new number is the highest existing Parcela from the settled one
    ''' up to its whole part plus .99, plus 0.01. Example: settling 3 with 3 and 3.01 on file
    ''' searches 3 to 3.99, finds 3.01 and posts 3.02. Returns rows inserted, or 0 when skipped or
    ''' failed.
    ''' </summary>
    Private Function LancarDiferenca(Trans As SqlClient.SqlTransaction, dgr As DataGridViewRow, DTLancar As String, Valor As Decimal, DTEmissao As Date) As Integer
        Dim rReturn As Integer = 0
        ' Example: Parcela 3.01 gives Int 3, so the upper bound is "3.99".
        Dim Filtro As String = Int(CDec(dgr.Cells("Parcela").Value)) & ".99"
        Dim strQuery As String = "Select Parcela+0.01 Parcela From PGTitulos Where PagarNr=@PagarNr
 And Parcela Between @ParcelaIni And @ParcelaFim Order By Parcela DESC OFFSET 0 ROWS FETCH NEXT 1 ROWS ONLY"
        Dim dtTitulos As New DataTable
        Using SQLDtAdapter As New SqlClient.SqlDataAdapter(strQuery, ETL.Global.SQLConnect)
            SQLDtAdapter.SelectCommand.Transaction = Trans
            SQLDtAdapter.SelectCommand.Parameters.AddWithValue("@PagarNr", dgr.Cells("PagarNr").Value)
            SQLDtAdapter.SelectCommand.Parameters.AddWithValue("@ParcelaIni", dgr.Cells("Parcela").Value)
            SQLDtAdapter.SelectCommand.Parameters.AddWithValue("@ParcelaFim", Filtro)
            SQLDtAdapter.Fill(dtTitulos)
        End Using
        If dtTitulos.Rows.Count = 0 Then Return rReturn

        ' The new number must keep a fraction. If the highest existing Parcela is 3.99, adding
        ' 0.01 gives 4.00, so 0 is returned and the caller rolls back.
        Dim bolDiferenca As Boolean = ((dtTitulos.Rows(0)("Parcela") - Int(dtTitulos.Rows(0)("Parcela")))) > 0
        If Not bolDiferenca Then Return rReturn
        ' The query row is looked up by this form's name, "Pagar" and "TituloNovo", the same key
        ' SetComps loaded. A missing row returns 0.
        Dim drPagar As DataRow = ETL.Global.dtquery.Rows.Find({Me.Name, "Pagar", "TituloNovo"})
        If drPagar Is Nothing Then Return rReturn
        Dim cmdPagar As String = DBSQL.Funcs.DoisPontosToParameters(drPagar("Query").ToString)

        Dim dgParameters As New List(Of SqlClient.SqlParameter) From {
            New SqlClient.SqlParameter("@PagarNr", dgr.Cells("PagarNr").Value) _
            , New SqlClient.SqlParameter("@Parcela", dgr.Cells("Parcela").Value)
        }
        Dim dtPagar As New DataTable
        Using SQLDtAdapter As New SqlClient.SqlDataAdapter(cmdPagar, ETL.Global.SQLConnect)
            SQLDtAdapter.SelectCommand.Transaction = Trans
            SQLDtAdapter.SelectCommand.Parameters.AddRange(dgParameters.ToArray)
            SQLDtAdapter.Fill(dtPagar)
        End Using
        If dtPagar.Rows.Count = 0 Then Return rReturn

        With dtPagar
            ' Whatever sign the remainder had, the new instalment's value is positive.
            Valor = Math.Abs(Valor)
            .Rows(0)("Parcela") = dtTitulos.Rows(0)("Parcela")
            .Rows(0)("Valor") = Valor 'Saldo em Aberto
            .Rows(0)("Emissao") = DTEmissao
            .Rows(0)("Vencimento") = DTLancar
            .Rows(0)("UserCad") = ETL.Global.keyUserNr
            .Rows(0)("Cadastrado") = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")

            ' Today at midnight, obtained by round-tripping through the short date string.
            Dim dtAtual As Date = Now.ToShortDateString
            'Set Mora
            If CDate(DTLancar) < dtAtual Then
                .Rows(0)("vMulta") = Decimal.Round(Valor * .Rows(0)("Multa") / 100, 2, MidpointRounding.AwayFromZero)
                .Rows(0)("vJuroDia") = Decimal.Round(Valor * (.Rows(0)("JuroDia") / 100) * DateDiff("d", CDate(DTLancar), dtAtual), 2, MidpointRounding.AwayFromZero)
            End If
            'Set Desconto 
            If DateDiff("d", dtAtual, CDate(DTLancar)) >= .Rows(0)("DiasLimite") Then
                .Rows(0)("vDesconto") = Decimal.Round(Valor * .Rows(0)("Descontopg") / 100, 2, MidpointRounding.AwayFromZero)
            End If

            Dim ParamPagar = New List(Of SqlClient.SqlParameter)
            Dim cmdinsPagar = "Insert Into PGTitulos ("
            Dim cmdvalPagar = ") Values("
            ' Every column of the fetched row is inserted. So the TituloNovo query's select list
            ' decides which PGTitulos columns are written.
            For Each dtpar As DataColumn In .Columns
                ParamPagar.Add(New SqlClient.SqlParameter(String.Format("@{0}", dtpar.ColumnName), dtPagar.Rows(0)(dtpar)))
                cmdinsPagar &= String.Format("{0},", dtpar.ColumnName)
                cmdvalPagar &= String.Format("@{0},", dtpar.ColumnName)
            Next
            cmdinsPagar = cmdinsPagar.TrimEnd(",")
            cmdvalPagar = cmdvalPagar.TrimEnd(",") & ")"

            Try
                Dim sqlCmd As New SqlClient.SqlCommand With {.CommandText = cmdinsPagar & cmdvalPagar, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                    'Insert Pagar
                    SQLCommand.Parameters.AddRange(ParamPagar.ToArray)
                    rReturn = SQLCommand.ExecuteNonQuery
                End Using
            Catch ex As Exception
                rReturn = 0
            End Try
        End With
        Return rReturn
    End Function
    Private Function LancarTarifa(Trans As SqlClient.SqlTransaction, DTVencimento As String, TRFCtrls As IEnumerable(Of Control)) As Integer

        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        rfReturn = ContarOperacao(Trans, "OPBancariaNr")
        If rfReturn.RR = 0 Then Return 0

        Dim bmvGRID As IEnumerable(Of Control) = TRFCtrls
        Dim strInsertBMV, strValuesBMV As String
        strInsertBMV = "Insert Into Bancomv (OPOrigem,OPBancariaNr,Lancamento,Compensacao,OPCompensacao" : strValuesBMV = ") Values(@OPOrigem,@OPBancariaNr,@Lancamento,@Compensacao,@OPCompensacao"
        Dim dgParametersBMV As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(bmvGRID, dgParametersBMV, False)
        For Each ctrl As Control In bmvGRID
            strInsertBMV &= String.Format(",{0}", OForm.XETag.AliasIns(ctrl)) : strValuesBMV &= String.Format(",@{0}", ctrl.Name)
        Next
        strValuesBMV &= ")"
        Dim dgParametersBMVF As New List(Of SqlClient.SqlParameter)
        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPOrigem", 0))
        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPBancariaNr", rfReturn.RR))
        dgParametersBMVF.Add(New SqlClient.SqlParameter("@Lancamento", CDate(DTVencimento).ToString("yyyyMMdd")))
        dgParametersBMVF.Add(New SqlClient.SqlParameter("@Compensacao", CDate(DTVencimento).ToString("yyyyMMdd")))
        dgParametersBMVF.Add(New SqlClient.SqlParameter("@OPCompensacao", rfReturn.RR))

        Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = strInsertBMV & strValuesBMV, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
        Using SQLCommand As SqlClient.SqlCommand = sqlCmd
            SQLCommand.Parameters.AddRange(dgParametersBMV.Concat(dgParametersBMVF).ToArray)
            rfReturn.RR = SQLCommand.ExecuteNonQuery()
            ' The balance changes only if the movement row was written.
            If rfReturn.RR > 0 Then
                Dim strUpdateBC = "UPDate BancoConta Set Saldo=IsNull(Saldo,0)+@Tarifa Where BancoContaNr=@BancoContaNr"
                SQLCommand.CommandText = strUpdateBC
                rfReturn.RR = SQLCommand.ExecuteNonQuery()
            End If
        End Using

        Return rfReturn.RR
    End Function

    Private Function ContarOperacao(Trans As SqlClient.SqlTransaction, Contador As String) As (RR As Integer, Msg As String, RetError As String)
        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")

        Dim dgParameters As New List(Of SqlClient.SqlParameter)
        Dim strCommand As String = DBSQL.Funcs.CreateParamContadores(
            {"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, 0, Contador, 1, 0}, dgParameters)

        Try
            Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = strCommand,
                    .Connection = ETL.Global.SQLConnect, .Transaction = Trans}

            Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                SQLCommand.Parameters.AddRange(dgParameters.ToArray)
                SQLCommand.ExecuteNonQuery()
                Dim varID = SQLCommand.Parameters("@Contador").Value
                If varID Is Nothing Then
                    rfReturn.Msg = "Falha na contagem de Movimento Bancário."
                Else
                    rfReturn.RR = Convert.ToInt32(Convert.ToDecimal(varID))
                End If
            End Using
        Catch ex As Exception
            rfReturn.Msg = "Não foi possível Contar Movimento Bancário"
            rfReturn.RetError = String.Format("Contador Operação Bancária-{0}", ex.Message)
        End Try
        Return rfReturn
    End Function
#End Region

#Region "PopulateForms"
    ''' <summary>
    ''' Sums the qnumber tag of every filled TextBox or checked Check in Header and Dialog. With
    ''' nAcao = 0 it returns the sum; otherwise it returns the names of those controls followed by
    ''' commas. Example: PVendaNr (qnumber 1) filled and pDTVencimento (qnumber 4) checked gives "5"
    ''' or "PVendaNr,pDTVencimento,". Controls with a missing or non-numeric qnumber count as 0 and
    ''' are skipped.
    ''' </summary>
    Private Function NumberQuery(Optional nAcao As Integer = 0) As String
        Dim Ano As Double = 0
        Dim nOptions As String = ""
        Dim xFields As List(Of Control)

        xFields = Me.Controls("Header").Controls.OfType(Of Control).Concat(Me.Controls("Dialog").Controls.OfType(Of Control)).ToList

        ' Ordering by the parent's and then the control's TabIndex only affects the order of the
        ' names list.
        Dim xContr As IEnumerable(Of Control) = xFields.Where(Function(Ctr) Val(OForm.XETag.Attribute(Ctr, "qnumber")) > 0) _
                        .OrderBy(Function(Ctr) Ctr.Parent.TabIndex) _
                        .ThenBy(Function(Ctr) Ctr.TabIndex)

        For Each Ctr As Control In xContr
            Dim X As XElement = XElement.Parse(Ctr.Tag)
            Select Case True
                Case TypeOf Ctr Is TextBox
                    If Ctr.Text <> "" Then
                        Ano += Val(X.@qnumber)
                        nOptions &= Ctr.Name & ","
                    End If
                Case TypeOf Ctr Is Galdenix.Check
                    If CType(Ctr, Galdenix.Check).Checked Then
                        Ano += Val(X.@qnumber)
                        nOptions &= Ctr.Name & ","
                    End If
            End Select
        Next

        NumberQuery = IIf(nAcao = 0, Ano, nOptions)
    End Function
    ''' <summary>
    ''' Turns a comma-separated name list into controls found anywhere on the form. Names with no
    ''' control are skipped, and the list order is kept because it becomes the query's parameter
    ''' list.
    ''' </summary>
    Private Function CreateListControl(Ctrs As String) As List(Of Control)
        Dim Ctrpk() As String = Ctrs.Split(",")
        Dim ctrPesq As New List(Of Control)
        For Each retCTR In Ctrpk
            Dim cTR As Control = Controls.Find(retCTR, True).FirstOrDefault
            If Not cTR Is Nothing Then ctrPesq.Add(cTR)
        Next
        Return ctrPesq
    End Function
    Private Sub cmdsGrade(TF As Boolean)
        Dim xNOTIFY As String = "cmdgrade"
    End Sub
    ''' <summary>
    ''' Opens ETLBrowse over the sender, styled by the GridStyle label's tag, with no data table. It
    ''' then reads the choice attribute that the browse wrote into the sender's Browse tag element;
    ''' True means the user picked a row.
    ''' </summary>
    Private Function ShowBrowse(sender As Control) As Boolean
        ' CREATE AN ELEMENT.
        Dim RF As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))

        With New ETL.ETLBrowse With {.ShowInTaskbar = False}
            .ShowBrowse(sender, RF, Nothing)
            .Dispose()
        End With

        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Return XE.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Clears and hides every visible Result panel whose relation tag matches notify. Old detail
    ''' panels cannot linger after a new search or filter.
    ''' </summary>
    Private Sub VisiblePanels(notify As String)
        Dim all = OForm.Controls.SelectCtrls(Controls("Result").Controls.OfType(Of Panel), "relation", False, {notify})
        For Each P As Panel In all.Where(Function(X) X.Visible)
            OForm.Controls.ClearControls(P.Controls.OfType(Of Control))
            P.Visible = False
        Next
    End Sub

    ''' <summary>
    ''' Main query pipeline. It builds the query key, fetches the saved query row and rejects any
    ''' statement that is not a SELECT. It loads clsPesquisa from the row's JSON and fills [Name]
    ''' placeholders from controls. It runs the query with parameters from the Componentes controls
    ''' and binds it to FGrade. Finally it lays out dgHeader, widths, hidden and frozen columns,
    ''' height, buttons, totals and colours. Returns False when no query, a refused query or no
    ''' result.
    ''' </summary>
    Private Function GetPesquisa(sender As Galdenix.Button) As Boolean
        SetUSer()
        If DBSQL.Funcs.CheckConnect() = False Then Return False

        ' Compromisso is zeroed here, so a caller that needs to reselect a row must save it first,
        ' as RefazPesquisa does.
        Compromisso.Nr = 0 : Compromisso.Seq = 0 : Compromisso.Title = ""
        Dim strVisao As String = OForm.XETag.Attribute(sender, "visao")
        Dim cmdQuery As String
        Dim colRange As String
        nRowSelect = 0
        Dim lblGrade As Label = Controls.Find("HGrade", True).FirstOrDefault

        nPesquisa = NumberQuery(0)
        ' Example: NumberQuery gives 5 and the view is "A", so the key is "5_A". With AgrupaNr
        ' "PVendaNr" it becomes "PVendaNr_5_A". PesquisaNr keeps the key without the group prefix,
        ' and ShowReport matches against it.
        nPesquisa = String.Format("{0}_{1}", nPesquisa, strVisao)
        With Controls("Dialog")
            Controls("Dialog").Controls("PesquisaNr").Text = nPesquisa
            If Not .Controls("AgrupaNr").Text = "" Then
                nPesquisa = String.Format("{0}_{1}", .Controls("AgrupaNr").Text, nPesquisa)
            End If
        End With

        colRange = String.Format("{0}{1}", Me.Name, nPesquisa)

        WColResize = 0
        dtTeclado = New DataTable
        ' The query row is read through QueryModel, with :Consulta: replaced by the form name and
        ' :Numero: by the key.
        dtTeclado = DBSQL.Funcs.DTReturn(New List(Of SqlClient.SqlParameter), Replace(Replace(clsQuery.QueryModel, ":Consulta:", Me.Name), ":Numero:", nPesquisa), Nothing)
        ' No row or an empty query: message, then ResetPesquisa logs which filters produced the
        ' unknown key.
        If dtTeclado.Rows.Count = 0 OrElse dtTeclado.Rows(0)("Query").ToString = "" Then
            MsgBox("Consulta não disponível.", MsgBoxStyle.Information, "Consulta " & nPesquisa)
            ResetPesquisa()
            Return False
        End If

        ' Saved queries may only read. CheckNotSelect refusing the text stops the search before
        ' anything runs.
        If DBSQL.Funcs.CheckNotSelect(dtTeclado.Rows(0)("Query").ToString) Then
            MessageBox.Show("Pesquisa não permite Inserção, Edição e Exclusão.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            dtTeclado.Clear()
            Return False
        End If

        cmdQuery = dtTeclado.Rows(0)("Query").ToString
        cmdQuery = DBSQL.Funcs.DoisPontosToParameters(cmdQuery)

        Dim ctrPesq As New List(Of Control)
        ctrPesq = CreateListControl(dtTeclado.Rows(0)("Componentes").ToString)

        ' Null JSON values are ignored, so the class defaults stay in place; ClassInit then runs
        ' on the new object.
        clsPesquisa = JsonConvert.DeserializeObject(Of AGEClass.AGEPCobranca)(dtTeclado.Rows(0)("JSONParam").ToString,
                New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore})
        OForm.ext.ClassInit(clsPesquisa)

        dtTeclado.Clear()
        TTForm.SetToolTip(HGrade, clsPesquisa.layout & "-" & nPesquisa)

        Dim ctrlHeader = Controls("Header").Controls.OfType(Of Control).Concat(Controls("Dialog").Controls.OfType(Of Control))

        ' "\[([^]]+)\]" matches a bracketed control name. Each match in the header is replaced by
        ' the value of the same-named Header or Dialog control.
        With clsPesquisa : AGEControls.ReplaceQueryPartWithControlValue(.header, "\[([^]]+)\]", ctrlHeader) : End With
        HGrade.Text = clsPesquisa.header

        If clsPesquisa.colspan > 0 Then
        Else
            dgHeader.ColSpan = False
        End If

        ' Must run before the SQL substitution below so that the Periodo placeholder reflects the
        ' Emissao/Vencimento choice.
        SetPeriodo()

        Dim QueryControls = Controls("Querys").Controls.OfType(Of Control)
        ' The same bracket substitution runs on the SQL text, using the controls in the Querys
        ' container.
        AGEControls.ReplaceQueryPartWithControlValue(cmdQuery, "\[([^]]+)\]", QueryControls)

        dsChart = New DataSet
        dtPesquisa = New DataTable
        Dim dgParameters As New List(Of SqlClient.SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrPesq, dgParameters, False)

        dtPesquisa = DBSQL.Funcs.DTReturn(dgParameters, cmdQuery, Nothing)
        ' A null result leaves the grid untouched, because nothing has been rebound yet.
        If dtPesquisa Is Nothing Then Return False

        ' Tools and every Botoeira button are off while the grid is rebuilt. Buttons come back
        ' only when rows exist.
        Controls("Result").Controls("Tools").Enabled = False
        For Each BTN As Galdenix.Button In Controls("Result").Controls("Botoeira").Controls.OfType(Of Galdenix.Button)
            BTN.Enabled = False
        Next

        ' Swap buttons stay off until TFTrocas checks the new columns.
        FalseTrocas()
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
        FGrade.Parent.Visible = True
        dgHeader.Parent.Visible = FGrade.Parent.Visible
        Controls("Result").Controls("Tools").Enabled = True

        ' Columns become writable and nullable so that the approve, reject, protest and charge
        ' code can write into bound rows and cells without requerying.
        For Each dtColumn As DataColumn In dtPesquisa.Columns
            dtColumn.ReadOnly = False : dtColumn.AllowDBNull = True
        Next

        ' DataSource is cleared before rows and columns. EnterLeave stays off during the rebuild
        ' and is turned on again at the end.
        FGrade.DataSource = Nothing : FGrade.Rows.Clear() : FGrade.Columns.Clear() : FGrade.EnterLeave = False
        dgHeader.Rows.Clear() : dgHeader.Columns.Clear() : dgHeader.EnterLeave = False
        FGrade.DataSource = dtPesquisa

        Select Case clsPesquisa.callfunction
            ' dgHeader clones FGrade's columns in display order, unsortable and read-only, then
            ' gets rowtotal empty rows for the totals.
            Case "spancolumns"
                With dgHeader
                    .ScrollBars = ScrollBars.None
                    OGrid.Funcs.XERowColumns(FGrade, clsPesquisa.layout, 0, 0)
                    For Each COL As DataGridViewColumn In FGrade.Columns.OfType(Of DataGridViewColumn).OrderBy(Function(X) X.DisplayIndex)
                        .Columns.Add(COL.Clone)
                        .Columns(COL.Name).SortMode = DataGridViewColumnSortMode.NotSortable
                        .Columns(COL.Name).ReadOnly = True
                        FGrade.Columns(COL.Name).ReadOnly = True
                    Next

                    For rw As Integer = 1 To clsPesquisa.rowtotal
                        .Rows.Add()
                    Next

                End With
        End Select

        If Not (clsPesquisa.changecols Is Nothing) AndAlso clsPesquisa.changecols.Count > 0 Then
            Dim Incremento As Integer = 0
            ' changecols holds name/increment pairs. Example: ["Valor", 20, "Historico", -40]
            ' widens Valor by 20 and narrows Historico by 40 in both grids.
            For Cs As Integer = 0 To clsPesquisa.changecols.Count - 1 Step 2
                Incremento = clsPesquisa.changecols(Cs + 1)
                FGrade.Columns(clsPesquisa.changecols(Cs)).Width += Incremento
                dgHeader.Columns(clsPesquisa.changecols(Cs)).Width += Incremento
            Next
        End If

        If Not String.IsNullOrEmpty(clsPesquisa.novisible) Then
            Dim invisible = clsPesquisa.novisible.Split(",")
            For I As Integer = 0 To invisible.Count - 1
                FGrade.Columns(invisible(I)).Visible = False
                dgHeader.Columns(invisible(I)).Visible = False
            Next
        End If

        ' Freezes fixedcol, and with it every column to its left, in both grids so they scroll
        ' together.
        dgHeader.Columns(clsPesquisa.fixedcol).Frozen = True
        FGrade.Columns(clsPesquisa.fixedcol).Frozen = True

        ' Panel height starts from the saved default. With no horizontal scroll bar, the hidden
        ' part of the last displayed row is subtracted so the panel ends on a whole row. Example:
        ' default 400, row height 22 with 12 pixels shown gives 390.
        Dim vAltura As Integer = Convert.ToInt32(OForm.XETag.Attribute(lblGrade, "defaultvalue"))
        Dim hs = FGrade.Controls.OfType(Of HScrollBar)().SingleOrDefault()
        If Not hs.Visible Then
            Dim lastRow As Integer = MeGrid.Grid.LastDisplayedRowOf(FGrade)
            If lastRow > -1 Then
                Dim nH As Integer = FGrade.GetRowDisplayRectangle(lastRow, True).Height
                vAltura = vAltura - (FGrade.Rows(lastRow).Height - nH)
            End If
        End If
        lblGrade.Parent.Height = vAltura
        ' Empty result: focus goes to dgHeader and the buttons stay off. Otherwise the listed
        ' buttons, swaps and totals are enabled and row 0 is selected.
        If Not dtPesquisa.Rows.Count > 0 Then
            sender.GoFocus = CInt(dgHeader.Handle)
        Else
            clsPesquisa.botoeira = clsPesquisa.botoeira.TrimStart(",")
            Dim BBtn() As String = clsPesquisa.botoeira.Split(",")
            For Each b As String In BBtn
                Dim btn As Control = Controls.Item("Result").Controls.Item("Botoeira").Controls.Find(b, False).FirstOrDefault
                If Not btn Is Nothing Then
                    ' A drAcesso column named after the button decides whether it is enabled. A
                    ' button with no such column is enabled.
                    If drAcesso.Table.Columns.Contains(btn.Name) Then
                        btn.Enabled = drAcesso(btn.Name)
                    Else
                        btn.Enabled = True
                    End If
                End If
            Next
            TFTrocas()
            If clsPesquisa.rowtotal > 0 Then
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            End If

            If dtPesquisa.Columns.Contains("PagtoAprovado") Then
                ' Unapproved instalments are drawn in red; ShowAprovar and ShowReprovar switch the
                ' colour row by row.
                For Each drow As DataGridViewRow In FGrade.Rows.OfType(Of DataGridViewRow).Where(Function(x) Not x.Cells("PagtoAprovado").Value).ToList
                    drow.DefaultCellStyle.ForeColor = Color.Red
                Next
            End If
            sender.GoFocus = CInt(FGrade.Handle)
            FGrade.Rows(0).Selected = True
        End If

        AjustedgHeader()
        With CType(Controls("Result").Controls("DTResult"), Panel)
            For Each Lbl As Label In .Controls.OfType(Of Label)
                AGEControls.BorderGrid(FGrade, Lbl)
            Next
        End With

        dgHeader.EnterLeave = True
        FGrade.EnterLeave = True
        curVisao = sender
        ' Clears any selection the rebuild left in dgHeader.
        DG_LostFocus(dgHeader, EventArgs.Empty)
        Return True
    End Function
    ''' <summary>
    ''' The Periodo text follows the checked date option: pDTEmissao gives Emissao, anything else
    ''' gives Vencimento.
    ''' </summary>
    Private Sub SetPeriodo()
        Dim ctrlDlg As Control = Controls("Dialog")
        Select Case CType(ctrlDlg.Controls("pDTEmissao"), Galdenix.Check).Checked
            Case True : Controls("Querys").Controls("Periodo").Text = "Emissao"
            Case Else : Controls("Querys").Controls("Periodo").Text = "Vencimento"
        End Select
    End Sub
    ''' <summary>
    ''' Restores the form through LoadMoment with False, resets the caption and empties the result.
    ''' For users other than -1000 it logs the missing key together with the names of the filters
    ''' that built it.
    ''' </summary>
    Private Sub ResetPesquisa()
        OForm.ext.LoadMoment(Me, False)
        HGrade.Text = Me.Text

        If Not dtPesquisa Is Nothing Then dtPesquisa.Rows.Clear()
        dgHeader.Rows.Clear()

        If AGEDeclares.EPC.UserNr = -1000 Then Exit Sub
        Dim nFields = NumberQuery(1)
        AGESaveLog(Me.Name, "Consulta não localizada - " & nPesquisa, nFields)
        nPesquisa = ""
    End Sub
    ''' <summary>
    ''' Sizes dgHeader's panel to its column header plus every row, plus one pixel, so all total
    ''' rows show without scrolling. It then applies the colresize width, capturing the base width
    ''' only on the first call after GetPesquisa.
    ''' </summary>
    Private Sub AjustedgHeader()
        Dim nAltura As Integer = dgHeader.ColumnHeadersHeight
        For Each dRow As DataGridViewRow In dgHeader.Rows
            nAltura += dRow.Height
        Next
        dgHeader.Parent.Height = nAltura + 1

        If clsPesquisa.colresize <> "" Then
            If WColResize = 0 Then
                WColResize = FGrade.Columns(clsPesquisa.colresize).Width
            End If
            ResizeCol()
        End If
    End Sub
    ''' <summary>
    ''' Shrinks the colresize column by the vertical scroll bar's width when the bar is visible.
    ''' Example: base 300 and a visible bar of 17 give 283; Convert.ToInt32(True) is 1. dgHeader's
    ''' column gets the same width, and BorderHeader fills the gap above the bar.
    ''' </summary>
    Private Sub ResizeCol()
        Dim vScroll As VScrollBar = FGrade.Controls.OfType(Of VScrollBar)().SingleOrDefault()
        Dim mScroll As Integer = (vScroll.Width * Convert.ToInt32(vScroll.Visible))
        FGrade.Columns(clsPesquisa.colresize).Width = WColResize - mScroll
        Dim BHeader As Control = Controls.Find("BorderHeader", True).FirstOrDefault
        With dgHeader
            .Columns(clsPesquisa.colresize).Width = FGrade.Columns(clsPesquisa.colresize).Width
            If Not (mScroll = 0) Then BHeader.Width = Math.Abs(mScroll)
            BHeader.Visible = vScroll.Visible
        End With
    End Sub
    ''' <summary>
    ''' Handles F3. It reloads the inputs through LoadMoment with True and focuses the last visible,
    ''' enabled tab stop in Header. It also restores the user number and original caption and goes
    ''' back to the Vencimento period.
    ''' </summary>
    Private Sub CancelInput()
        OForm.ext.LoadMoment(Me, True)

        Controls("Header").Controls.OfType(Of Control).Where(Function(c) c.Visible And c.Enabled And c.TabStop).LastOrDefault.Focus()
        Controls("Dialog").Controls("UsuarioNr").Text = AGEDeclares.EPC.UserNr
        HGrade.Text = OForm.XETag.Attribute(HGrade, "caption")
        CType(Controls("Dialog").Controls("pDTVencimento"), Galdenix.Check).Checked = True
    End Sub

    ''' <summary>
    ''' Clears every sibling whose relation tag contains the sender's. The match is by substring, so
    ''' an empty relation matches every sibling.
    ''' </summary>
    Private Function ClearRelation(sender As Control) As Boolean
        Dim relation As String = OForm.XETag.Attribute(sender, "relation")
        Dim LList As List(Of Control) = sender.Parent.Controls.OfType(Of Control).Where(Function(T) OForm.XETag.Attribute(T, "relation").Contains(relation)).ToList
        OForm.Controls.ClearControls(LList)
        Return True
    End Function

    ''' <summary>
    ''' Each swap button is enabled only if the result has the column it writes: CTTransacao for
    ''' accounts, ProjetoNr for projects, CDCNr for CDCs.
    ''' </summary>
    Private Sub TFTrocas()
        Dim blTrocaConta As Boolean = FGrade.Columns.Contains("CTTransacao")
        Dim blTrocaProjeto As Boolean = FGrade.Columns.Contains("ProjetoNr")
        Dim blTrocaCDC As Boolean = FGrade.Columns.Contains("CDCNr")

        With Controls("Header")
            .Controls("TrocaProjeto").Enabled = blTrocaProjeto
            .Controls("TrocaCDC").Enabled = blTrocaCDC
        End With

        Controls("Dialog").Controls("TrocaConta").Enabled = blTrocaConta

    End Sub
    ''' <summary>
    ''' Turns all three swap buttons off while GetPesquisa rebuilds the grid.
    ''' </summary>
    Private Sub FalseTrocas()
        With Controls("Header")
            .Controls("TrocaProjeto").Enabled = False
            .Controls("TrocaCDC").Enabled = False
        End With
        Controls("Dialog").Controls("TrocaConta").Enabled = False

    End Sub
#End Region


#Region "DBClick Forms"
    ''' <summary>
    ''' Offers a fixed two-row choice between PagarNr and PedidoNr; EscCampo then shows the field
    ''' that was picked.
    ''' </summary>
    Private Function ShowCampo(sender As Control) As Boolean
        Dim dtCampo As New DataTable : Dim nField As Integer = 0
        dtCampo.Columns.Add("Campo", GetType(String))
        dtCampo.Columns.Add("CampoNr", GetType(String))
        dtCampo.Rows.Add("Pagar Nº", "PagarNr")
        dtCampo.Rows.Add("Pedido Compra Nº", "PedidoNr")

        Dim RF As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        With New ETL.ETLBrowse With {.ShowInTaskbar = False}
            .ShowBrowse(sender, RF, dtCampo)
            .Dispose()
        End With
        dtCampo.Clear() : dtCampo.Dispose()

        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Return XE.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Shows only the input matching the chosen CampoNr and hides the other; any other value
    ''' changes nothing.
    ''' </summary>
    Private Function EscCampo(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim xFrame As Control = sender.Parent
        Select Case dgr.Cells("CampoNr").FormattedValue
            Case "PagarNr"
                xFrame.Controls("PedidoNr").Visible = False : xFrame.Controls("PagarNr").Visible = True

            Case "PedidoNr"
                xFrame.Controls("PagarNr").Visible = False : xFrame.Controls("PedidoNr").Visible = True
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Clears the related inputs and hides both search fields.
    ''' </summary>
    Private Function ClearCampo(sender As Control) As Boolean
        ClearRelation(sender)
        Dim xFrame As Control = sender.Parent

        xFrame.Controls("PedidoNr").Visible = False
        xFrame.Controls("PagarNr").Visible = False
        Return True
    End Function
#End Region

#Region "Cols DBClick Forms"
    ''' <summary>
    ''' Lists as grouping choices the TextBoxes that ControlsEntry returns for the sender's
    ''' relation. Each row holds the control's caption and its name in the AgrupaNr column.
    ''' </summary>
    Private Function ShowAgrupar(sender As Control) As Boolean
        Dim Relation As String = OForm.XETag.Attribute(sender, "relation")
        Dim IpGRID As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Controls.OfType(Of Control), New List(Of Control), {"TextBox"},
                        "notify", {Relation}, "[")
        Dim dtAgrupar As New DataTable
        dtAgrupar.Columns.Add("Agrupa", GetType(String))
        dtAgrupar.Columns.Add("AgrupaNr", GetType(String))

        For Each Ctrl As Control In IpGRID
            dtAgrupar.Rows.Add(OForm.XETag.Caption(Ctrl), Ctrl.Name)
        Next

        Dim RF As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        With New ETL.ETLBrowse With {.ShowInTaskbar = False}
            .ShowBrowse(sender, RF, dtAgrupar)
            .Dispose()
        End With
        dtAgrupar.Clear() : dtAgrupar.Dispose()

        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Return XE.Element("Browse").Attribute("choice").Value = "true"
    End Function

#End Region

#Region "Botoeira"
    ''' <summary>
    ''' Refuses when the selection spans more than one PVendaNr or holds any row with PagtoAprovado
    ''' = 0. With nothing selected it does nothing. Otherwise it saves Compromisso, opens CPBaixa
    ''' modally and then rebuilds the view.
    ''' </summary>
    Private Function ShowBaixa(sender As Galdenix.Button) As Boolean
        Dim qDGR As Integer = (From dgr As DataGridViewRow In FGrade.SelectedRows.OfType(Of DataGridViewRow)()
                               Where dgr.Cells("PagtoAprovado").Value = 0
                               Select dgr).Count
        Dim qDGC As Integer = (From dg In FGrade.SelectedRows
                               Select CType(dg, DataGridViewRow).Cells("PVendaNr").Value).Distinct.Count

        Dim isSendSQlMailing As Boolean = False
        Select Case True
            Case FGrade.SelectedRows.Count = 0
            Case qDGC > 1 : MessageBox.Show("Baixa deve ser somente para uma Empresa.", "Pagadoria - Baixa", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case qDGR > 0 : MessageBox.Show("Um ou mais títulos selecionados não estão aprovados para pagamento!", "Pagadoria - Baixa", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Case Else
                SetCompromisso()
                Dim NCPBaixa As New CPBaixa With {.ShowInTaskbar = False}
                NCPBaixa.ShowDialog(Me)
                NCPBaixa.Dispose()
                RefazPesquisa()
        End Select
        Return True
    End Function
    ''' <summary>
    ''' Saves Compromisso, then opens EditControl for the sender. The result is the sender's return
    ''' tag attribute afterwards.
    ''' </summary>
    Private Function ShowEditControl(sender As Galdenix.Button) As Boolean
        SetCompromisso()

        Dim NEditControl As New EditControl With {.ShowInTaskbar = False}
        NEditControl.ShowForm(sender, "")
        Return OForm.XETag.Attribute(sender, "return") = "true"
    End Function
#End Region

#Region "Forms"
    ''' <summary>
    ''' Stamps the current user into the given form's UsuarioNr.
    ''' </summary>
    Private Function InfoProjeto(F As Form) As Boolean
        F.Controls("UsuarioNr").Text = ETL.Global.keyUserNr
        Return True
    End Function
    Private Function InfoCDC(F As Form) As Boolean
        F.Controls("UsuarioNr").Text = ETL.Global.keyUserNr
        Return True
    End Function
#End Region

#Region "Checks"
    ''' <summary>
    ''' Keeps the two period checks mutually exclusive: checking one unchecks the other.
    ''' </summary>
    Private Function CheckDTEmissao(sender As Galdenix.Check) As Boolean
        CType(sender.Parent.Controls("pDTVencimento"), Galdenix.Check).Checked = Not sender.Checked
        Return True
    End Function

    Private Function CheckDTVencimento(sender As Galdenix.Check) As Boolean
        CType(sender.Parent.Controls("pDTEmissao"), Galdenix.Check).Checked = Not sender.Checked
        Return True
    End Function
#End Region

#Region "Seta Baixo"
    ''' <summary>
    ''' Opens the current row's payable in Pagar, reusing an open instance if there is one. It
    ''' clears Pagar's inputs, loads the instalment, and registers this form's handle with
    ''' RefazPesquisa as the callback for saves. It returns False on every path.
    ''' </summary>
    Private Function ShowOrigem(sender As Galdenix.Button) As Boolean
        Dim R As Boolean = False
        If FGrade.CurrentRow Is Nothing Then Return False
        If Not FGrade.Columns("PagarNr") Is Nothing Then
            If Not IsDBNull(FGrade.CurrentRow.Cells("PagarNr").Value) Then
                SetCompromisso()

                Dim pagarForm = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Name = Pagar.Name)
                If pagarForm Is Nothing Then
                    pagarForm = New Pagar() : pagarForm.Show(Owner)
                End If
                ' This form's Tag is set to an empty row element, unlike ShowAcordo, which puts
                ' callback names there.
                Tag = "<row />"
                pagarForm.Select()
                FormsMetodo("CancelInput", pagarForm, {True})
                pagarForm.Controls("PagarNr").Focus()
                FormsMetodo("GetPagar", pagarForm, {Compromisso.Nr, Compromisso.Seq})

                FormsMetodo("SetRelationCaller", pagarForm, {Me.Handle, "RefazPesquisa", ""})
                AGEControls.PositionForm(Me.Handle, pagarForm.Handle)


            End If
        End If
        Return R
    End Function
    ''' <summary>
    ''' Needs a positive total of vlreceber over the selection. It closes any open Pagar so the
    ''' tagged instance is new, and opens it modally. Afterwards it puts focus back on FGrade.
    ''' </summary>
    Private Function ShowAcordo(sender As Galdenix.Button) As Boolean
        Dim R As Boolean = True
        If SomaValorReceber() > 0 Then
            Dim pagarForm = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Name = Pagar.Name)
            If Not pagarForm Is Nothing Then
                pagarForm.Close()
            End If
            ' The names in this tag must match this class's RefazPesquisa, PopularAcordo and
            ' BaixarAcordos methods.
            Tag = "<row callback='RefazPesquisa' subject='Acordo' afterload='PopularAcordo' afterupdate='BaixarAcordos' />"

            pagarForm = New Pagar()
            pagarForm.ShowDialog(Me)
            pagarForm.Dispose()
            FGrade.Focus()

        End If
        Return R
    End Function
    ''' <summary>
    ''' Fills the agreement's Pagar form, found by handle, from this form's filters. That covers
    ''' company, collaborator, document type "Acordo", today's date, a reference from the De/Ate
    ''' range, and the selected total rounded to 2 places. It then changes which of its fields are
    ''' enabled.
    ''' </summary>
    Private Function PopularAcordo(Hwnd As IntPtr) As Boolean
        With CType(Control.FromHandle(Hwnd), Form)

            .Controls("PVendaNr").Text = Controls("Header").Controls("PVendaNr").Text
            .Controls("ColaboradorNr").Text = Controls("Dialog").Controls("ColaboradorNr").Text
            clsCtrls.TextGetCodigo(.Controls("PVendaNr"), XElement.Parse(.Controls("PVendaNr").Tag))
            clsCtrls.TextGetCodigo(.Controls("ColaboradorNr"), XElement.Parse(.Controls("ColaboradorNr").Tag))

            .Controls("Comprovante").Text = "Acordo"
            clsCtrls.TextGetCodigo(.Controls("Comprovante"), XElement.Parse(.Controls("Comprovante").Tag))
            ' The agreement's document number must be new: its look-up (AcordoNr) fills and clears none of
            ' the fields set here, and a number that exists is refused (PosAcordoNr).
            Dim xeNr As XElement = XElement.Parse(.Controls("ComprovanteNr").Tag)
            xeNr.@getcodigo = "AcordoNr" : xeNr.@callfunction = "PosAcordoNr" : xeNr.@callfunctionx = ""
            .Controls("ComprovanteNr").Tag = xeNr.ToString
            .Controls("ComprovanteVL").Text = Math.Round(CType(Controls("Dialog").Controls("VLReceber").Text, Decimal), 2)
            .Controls("ComprovanteDT").Text = Now.ToShortDateString
            ' Emptying the date's relation keeps the relation-based clearing on that form from
            ' wiping it.
            OForm.XETag.SetAttribute(.Controls("ComprovanteDT"), "relation", "")
            .Controls("Referencia").Text = String.Format("Não pagos de {0} à {1}", Controls("Dialog").Controls("De").Text, Controls("Dialog").Controls("Ate").Text)

            'Desabilito o Comprovante
            clsCtrls.EnabledControls(clsForm.SelectControls(.Controls, 1, "ComprovanteVl",
                                "notify", "9"), False)
            clsCtrls.EnabledControls(clsForm.SelectCtrls(.Controls, "notify", {"D."}), True)
        End With
        Return True
    End Function
    ''' <summary>
    ''' Writes the new payable's PagarNr as AcordoNr on each selected instalment, using the caller's
    ''' transaction. It commits or rolls back that transaction itself, and one row that updates
    ''' nothing undoes all rows.
    ''' </summary>
    Private Function BaixarAcordos(Hwnd As IntPtr, Trans As SqlClient.SqlTransaction) As Boolean
        Dim F As Form = CType(Control.FromHandle(Hwnd), Form)
        Dim ctlPagar As Control = F.Controls("PagarNr")
        Dim strQuery As String = "UPDate PGTitulos Set AcordoNr=@AcordoNr Where PagarNr=@PagarNr And Parcela=@Parcela"
        Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
        Dim FGridPgs As MeGrid.Grid = FGrade
        Dim dgParameters As New List(Of SqlClient.SqlParameter) From {
                            New SqlClient.SqlParameter("@AcordoNr", CType(ctlPagar.Text, Decimal)),
                            New SqlClient.SqlParameter("@PagarNr", 0),
                            New SqlClient.SqlParameter("@Parcela", 0)
                        }
        Try
            Using SQLCommand As New SqlClient.SqlCommand With {.CommandText = strQuery, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                SQLCommand.Parameters.AddRange(dgParameters.ToArray)
                For Each dgRow As DataGridViewRow In FGridPgs.SelectedRows
                    ' Parameters are addressed by position, so the order in dgParameters
                    ' (AcordoNr, PagarNr, Parcela) must not change.
                    SQLCommand.Parameters(1).Value = dgRow.Cells("PagarNr").Value
                    SQLCommand.Parameters(2).Value = dgRow.Cells("Parcela").Value
                    rfReturn.RR = SQLCommand.ExecuteNonQuery
                    If rfReturn.RR = 0 Then Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Pagar nº {0} Parcela {1}", _
                                    dgRow.Cells("PagarNr").FormattedValue, dgRow.Cells("Parcela").FormattedValue))
                Next


            End Using
            Trans.Commit()
        Catch ex As AGEClass.DataException
            Trans.Rollback()
            rfReturn.RR = 0
            rfReturn.Msg = ex.Message
        Catch ex As Exception
            Trans.Rollback()
            rfReturn.RR = 0
            rfReturn.Msg = "Não foi possível atualizar Títulos."
            rfReturn.RetError = String.Format("{0}-BaixarAcordos{1}{2}", Me.Name, Chr(13), ex.Message)
        End Try
        FGridPgs = Nothing
        If rfReturn.RetError <> "" Then
            AGESaveLog(String.Format("{0}-BaixarAcordos", Me.Name), rfReturn.Msg, rfReturn.RetError)
        End If
        If rfReturn.Msg <> "" Then
            MessageBox.Show(rfReturn.Msg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
        End If
        Return rfReturn.RR > 0

    End Function
    ''' <summary>
    ''' Sums vlreceber over the selected rows and writes the total into VLReceber, using that
    ''' control's own format, kbtype and unformat tag attributes.
    ''' </summary>
    Private Function SomaValorReceber() As Double
        Dim ValorDebito As Double = 0
        Dim FGridPgs As MeGrid.Grid = FGrade
        For Each dgrow As DataGridViewRow In FGridPgs.SelectedRows
            ValorDebito += dgrow.Cells("vlreceber").Value
        Next
        FGridPgs = Nothing
        With Controls("Dialog")
            Dim X As XElement = XElement.Parse(.Controls("VLReceber").Tag)
            .Controls("VLReceber").Text = KeyBoard.FormataDados(ValorDebito, X.@format, X.@kbtype, X.@unformat)
        End With
        Return ValorDebito
    End Function
    ''' <summary>
    ''' Allowed only when no selected row is already approved, and only after a Yes. Each row is set
    ''' approved with the user and date in one transaction. The bound DataRow and the colour are
    ''' updated directly, so no requery is needed, and afterwards only the first selected row stays
    ''' selected.
    ''' </summary>
    Private Function ShowAprovar(sender As Galdenix.Button) As Boolean
        Dim Aprovado As Integer =
            (From dgr As DataGridViewRow In FGrade.SelectedRows.OfType(Of DataGridViewRow)()
             Where dgr.Cells("PagtoAprovado").Value = True
             Select dgr).Count

        Select Case True
            Case Aprovado > 0
                MessageBox.Show("Selecionar apenas títulos não aprovados!", $"{Me.Text} - Aprovar Pagto", MessageBoxButtons.OK, MessageBoxIcon.None)
            Case MessageBox.Show("Confirma aprovação dos título(s) selecionado(s)?", "Pagadoria", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No
            Case Else
                Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
                Dim strPaprovacao = "UPDate PGTitulos Set PagtoAprovado=1,aprovadopor="
                Dim cAprovado As Integer = 0

                Dim dgPgts = FGrade
                Dim fstRow As DataGridViewRow = dgPgts.SelectedRows(0)

                Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                    Try
                        For Each dgr As DataGridViewRow In dgPgts.SelectedRows
                            Dim strUpdate As String = $"{strPaprovacao}@AprovadoPor,aprovadoem=@AprovadoEm
 Where PagarNr=@PagarNr And Parcela=@Parcela"
                            Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = strUpdate, .Connection = ETL.Global.SQLConnect, .Transaction = SQLTrans}
                            Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                                SQLCommand.Parameters.AddWithValue("@AprovadoPor", AGEDeclares.EPC.UserNr)
                                SQLCommand.Parameters.AddWithValue("@AprovadoEm", Now.Date)
                                SQLCommand.Parameters.AddWithValue("@PagarNr", dgr.Cells("PagarNr").Value)
                                SQLCommand.Parameters.AddWithValue("@Parcela", dgr.Cells("Parcela").Value)
                                rfReturn.RR = SQLCommand.ExecuteNonQuery
                                If rfReturn.RR > 0 Then
                                    ' The bound DataRow is edited directly; GetPesquisa made its
                                    ' columns writable for this.
                                    Dim drPagar As DataRow = dgr.DataBoundItem.Row
                                    drPagar("PagtoAprovado") = True
                                    drPagar("AprovadoPor") = AGEDeclares.EPC.User
                                    drPagar("AprovadoeM") = Now.ToShortDateString
                                    dgr.DefaultCellStyle.ForeColor = Color.Black
                                    cAprovado += 1
                                Else
                                    Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Aprovação do Título {0}.", dgr.Cells("Titulox").FormattedValue))
                                End If
                            End Using
                        Next
                        SQLTrans.Commit()
                        rfReturn.Msg = $"{cAprovado} pagamento(s) aprovado(s) com sucesso!"
                    Catch ex As AGEClass.DataException
                        SQLTrans.Rollback()
                        rfReturn.RR = 0
                        rfReturn.Msg = ex.Message
                    Catch ex As Exception
                        SQLTrans.Rollback()
                        rfReturn.RR = 0
                        rfReturn.Msg = "Não foi possível aprovar Pagamento(s)."
                        rfReturn.RetError = ex.Message
                    End Try
                End Using
                MessageBox.Show(rfReturn.Msg, $"{Me.Text} - Aprovar Pagto", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                If rfReturn.RetError = "" Then
                    AGESaveLog(String.Format("{0}-ShowAprovar", Me.Name), rfReturn.Msg, rfReturn.RetError)
                End If
                For Each dgr As DataGridViewRow In dgPgts.SelectedRows
                    dgr.Selected = False
                Next
                fstRow.Selected = True

        End Select
        Return True
    End Function
    ''' <summary>
    ''' Mirror of ShowAprovar. It needs all selected rows approved, and it sets PagtoAprovado to 0,
    ''' clears the approver and date, and turns the rows red.
    ''' </summary>
    Private Function ShowReprovar(sender As Galdenix.Button) As Boolean
        Dim Aprovado As Integer =
            (From dgr As DataGridViewRow In FGrade.SelectedRows.OfType(Of DataGridViewRow)()
             Where dgr.Cells("PagtoAprovado").Value = False
             Select dgr).Count

        Select Case True
            Case Aprovado > 0
                MessageBox.Show("Selecionar apenas títulos aprovados!", $"{Me.Text} - Aprovar Pagto", MessageBoxButtons.OK, MessageBoxIcon.None)
            Case MessageBox.Show("Confirma reprovação dos título(s) selecionado(s)?", "Pagadoria", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No
            Case Else
                Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
                Dim strPaprovacao = "UPDate PGTitulos Set PagtoAprovado=0,aprovadopor="
                Dim cAprovado As Integer = 0

                Dim dgPgts = FGrade
                Dim fstRow As DataGridViewRow = dgPgts.SelectedRows(0)

                Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                    Try
                        For Each dgr As DataGridViewRow In dgPgts.SelectedRows
                            Dim strUpdate As String = String.Format("{0}Null,aprovadoem=Null{1} Where PagarNr=@PagarNr And Parcela=@Parcela",
                                        strPaprovacao, vbCrLf)
                            Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = strUpdate, .Connection = ETL.Global.SQLConnect, .Transaction = SQLTrans}
                            Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                                SQLCommand.Parameters.AddWithValue("@PagarNr", dgr.Cells("PagarNr").Value)
                                SQLCommand.Parameters.AddWithValue("@Parcela", dgr.Cells("Parcela").Value)
                                rfReturn.RR = SQLCommand.ExecuteNonQuery
                                If rfReturn.RR > 0 Then
                                    Dim drPagar As DataRow = dgr.DataBoundItem.Row
                                    drPagar("PagtoAprovado") = False
                                    drPagar("AprovadoPor") = DBNull.Value
                                    drPagar("AprovadoeM") = DBNull.Value
                                    dgr.DefaultCellStyle.ForeColor = Color.Red
                                    cAprovado += 1
                                Else
                                    Throw New AGEClass.DataException(String.Format("Não foi possível atualizar Reprovação do Título {0}.", dgr.Cells("Titulox").FormattedValue))
                                End If
                            End Using
                        Next
                        SQLTrans.Commit()
                        rfReturn.Msg = $"{cAprovado} pagamento(s) reprovado(s) com sucesso!"
                    Catch ex As AGEClass.DataException
                        SQLTrans.Rollback()
                        rfReturn.RR = 0
                        rfReturn.Msg = ex.Message
                    Catch ex As Exception
                        SQLTrans.Rollback()
                        rfReturn.RR = 0
                        rfReturn.Msg = "Não foi possível reprovar Pagamento(s)."
                        rfReturn.RetError = ex.Message
                    End Try
                End Using
                MessageBox.Show(rfReturn.Msg, $"{Me.Text} - Reprovar Pagto", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                If rfReturn.RetError = "" Then
                    AGESaveLog(String.Format("{0}-ShowReprovar", Me.Name), rfReturn.Msg, rfReturn.RetError)
                End If
                For Each dgr As DataGridViewRow In dgPgts.SelectedRows
                    dgr.Selected = False
                Next
                fstRow.Selected = True
        End Select

        Return True
    End Function
#Region "Baixa"
    ''' <summary>
    ''' Prepares the settlement form F. Columns tagged notify BV are summed over the selection into
    ''' one row, which is pushed into F's same-named controls. Columns tagged DB are copied from the
    ''' first selected row. It then sets defaults, the earliest Emissao and the adjusted value.
    ''' </summary>
    Private Function PopulateBaixa(F As Form) As Boolean
        Dim nSelect = FGrade.SelectedRows.Count
        Dim gridColumns = OGrid.Funcs.SelectCols(FGrade, "notify", {"BV"})
        Dim T As New DataTable
        T = OGrid.Funcs.ColsCreateTable(gridColumns, False)
        Dim Row As DataRow = T.NewRow

        For Each dgr As DataGridViewRow In FGrade.SelectedRows
            For Each gridColumn As DataGridViewColumn In gridColumns
                Row(gridColumn.Name) += dgr.Cells(gridColumn.Name).Value
            Next
        Next

        Dim controlList As New List(Of Control)
        For Each dtcol As System.Data.DataColumn In T.Columns
            controlList.Add(F.Controls(dtcol.ColumnName))
        Next

        OForm.Funcs.DROfControls(controlList, Row)

        gridColumns = OGrid.Funcs.SelectCols(FGrade, "notify", {"DB"})
        Dim gridControls As New List(Of Control)
        For Each gridColumn As DataGridViewColumn In gridColumns
            gridControls.Add(F.Controls(gridColumn.Name))
        Next
        Dim IDX As Integer = FGrade.SelectedRows(0).Index
        OGrid.Funcs.DGRowOfControls(FGrade.Rows(IDX), gridControls)

        F.Controls("UsuarioNr").Text = ETL.Global.keyUserNr
        F.Controls("vTaxa").Text = "0,00"
        F.Controls("RecebidoEm").Text = Now.ToShortDateString
        F.Controls("Tarifa").Text = "0,00"

        ' Adjusted value = Valor + OutrosAcrescimos − Abatimento, from the summed row. Example:
        ' 1000 + 15 − 50 = 965.
        F.Controls("ValorReajustado").Text = FormatNumber((Row("Valor") + Row("OutrosAcrescimos")) - Row("Abatimento"), SDec.Total, , TriState.False)
        ' One row: the history is "Titulox - Referencia", with a trailing " -" trimmed when
        ' Referencia is empty, and the payee is filled. Several rows: the grid caption is used and
        ' Parcela is set to 0.
        If nSelect = 1 Then
            F.Controls("Historico").Text = FGrade.Rows(IDX).Cells("Titulox").FormattedValue & " - " & FGrade.Rows(IDX).Cells("Referencia").FormattedValue
            F.Controls("Favorecido").Text = FGrade.Rows(IDX).Cells("Colaborador").FormattedValue
            F.Controls("Historico").Text = F.Controls("Historico").Text.TrimEnd(" "c, CChar("-"))
        Else
            F.Controls("Historico").Text = HGrade.Text
            F.Controls("Parcela").Text = 0
        End If

        F.Controls("Titulos").Text = CType(nSelect, String)

        ' Minimum over the raw Emissao cell values of the selection.
        Dim dtEmissao As String = (From TDR As DataGridViewRow In FGrade.SelectedRows
                                   Select TDR.Cells("Emissao").Value
                                                      ).Min

        F.Controls("Emissao").Text = (CType(dtEmissao, Date)).ToShortDateString
        Controls("Dialog").Controls("VLReceber").Text = ""

        Return True
    End Function

    ''' <summary>
    ''' Recomputes charges per selected row for the date in RecebidoEm. Base = Valor +
    ''' OutrosAcrescimos − Abatimento. A late payment adds a fine and daily interest; payment at
    ''' least DiasLimite days early takes a discount. The vlReceber cell gets base + fine −
    ''' discount, with interest kept apart in vJuroDia. F's totals show the summed base and each
    ''' summed charge.
    ''' </summary>
    Private Function CalcNMultas(F As Form) As Boolean
        Dim R As Boolean = True

        Dim vlReceber As Double = 0
        Dim vlMulta As Double = 0
        Dim vlJuroDia As Double = 0
        Dim vlDesconto As Double = 0

        Dim dtBaixa As Date = F.Controls("RecebidoEm").Text
        For Each dgr As DataGridViewRow In FGrade.SelectedRows
            Dim Vencimento As Date = dgr.Cells("Vencimento").FormattedValue
            Dim Valor As Double = dgr.Cells("Valor").Value
            Dim OutrosAcrescimos As Double = dgr.Cells("OutrosAcrescimos").Value
            Dim Abatimento As Double = dgr.Cells("Abatimento").Value
            Dim Multa As Double = dgr.Cells("Multa").Value
            Dim JuroDia As Double = dgr.Cells("Jurodia").Value
            Dim DescontoPG As Double = dgr.Cells("DescontoPG").Value
            Dim Pago As Double = Valor + OutrosAcrescimos - Abatimento

            Dim MultaLcto As Double = 0
            Dim JuroDiaLcto As Double = 0
            Dim DescontoPGLcto As Double = 0

            ' Example: base 965, Multa 2, JuroDia 0.1, 4 days late: fine 19.30, interest 965 ×
            ' 0.001 × 4 = 3.86, vlReceber 984.30. Rounding uses SDec.Total places.
            If DateDiff("d", Vencimento, dtBaixa) > 0 Then
                MultaLcto = Math.Round(Pago * Multa / 100, SDec.Total)
                JuroDiaLcto = Math.Round(Pago * (JuroDia / 100) * DateDiff("d", Vencimento, dtBaixa), SDec.Total)
            End If
            If DateDiff("d", dtBaixa, Vencimento) >= dgr.Cells("DiasLimite").Value Then
                DescontoPGLcto = Math.Round(Pago * DescontoPG / 100, SDec.Total)
            End If

            dgr.Cells("vlReceber").Value = (Pago + MultaLcto - DescontoPGLcto)
            dgr.Cells("vJuroDia").Value = JuroDiaLcto
            dgr.Cells("vMulta").Value = MultaLcto
            dgr.Cells("vDesconto").Value = DescontoPGLcto

            ' The adjusted-value total adds up base values only, without fines or discounts.
            vlReceber += Pago
            vlDesconto += DescontoPGLcto
            vlMulta += MultaLcto
            vlJuroDia += JuroDiaLcto
        Next

        F.Controls("ValorReajustado").Text = FormatNumber(vlReceber, SDec.Total)
        F.Controls("vDesconto").Text = FormatNumber(vlDesconto, SDec.Total)
        F.Controls("vMulta").Text = FormatNumber(vlMulta, SDec.Total)
        F.Controls("vJuroDia").Text = FormatNumber(vlJuroDia, SDec.Total)

        Return R
    End Function
#End Region

    ''' <summary>
    ''' Requires exactly one selected row. It toggles EProtesto on the current row, and the update
    ''' matches only while OPBancariaNr is null, so a settled instalment updates nothing and shows
    ''' the failure message.
    ''' </summary>
    Private Function ShowProtestar(sender As Galdenix.Button) As Boolean
        Dim R As Boolean = True
        Select Case True
            Case FGrade.SelectedRows.Count = 0
                MessageBox.Show("Necessário selecionar um Título!", $"{Me.Text} - Protestar", MessageBoxButtons.OK, MessageBoxIcon.None)
            Case FGrade.SelectedRows.Count > 1
                MessageBox.Show("Selecione somente um Título!", $"{Me.Text} - Protestar", MessageBoxButtons.OK, MessageBoxIcon.None)
            Case Else
                Dim Complemento As String = IIf(CType(FGrade.CurrentRow.Cells("EProtesto").Value, Boolean), "Remoção do ", "")
                If MessageBox.Show(String.Format("Confirma {0}Protesto do título selecionado?", Complemento), "Pagadoria", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then Return True
                Dim rfReturn As (RR As Integer, Msg As String, RetError As String) = (0, "", "")
                Dim strUpdate As String = String.Format("UPDate PGTitulos Set EProtesto={0} {1} Where OPBancariaNr Is Null And PagarNr=@PagarNr And Parcela=@Parcela",
                                IIf(FGrade.CurrentRow.Cells("EProtesto").Value, "0", "1"), vbCrLf)
                Using SQLTrans As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
                    Try
                        Dim sqlCmd = New SqlClient.SqlCommand With {.CommandText = strUpdate, .Connection = ETL.Global.SQLConnect, .Transaction = SQLTrans}
                        Using SQLCommand As SqlClient.SqlCommand = sqlCmd
                            SQLCommand.Parameters.AddWithValue("@PagarNr", FGrade.CurrentRow.Cells("PagarNr").Value)
                            SQLCommand.Parameters.AddWithValue("@Parcela", FGrade.CurrentRow.Cells("Parcela").Value)
                            rfReturn.RR = SQLCommand.ExecuteNonQuery
                            If rfReturn.RR > 0 Then
                                Dim drPagar As DataRow = FGrade.CurrentRow.DataBoundItem.Row
                                drPagar("EProtesto") = IIf(FGrade.CurrentRow.Cells("EProtesto").Value, False, True)
                            Else
                                Throw New AGEClass.DataException(String.Format("Não foi possível efetuar {0}Protesto (Título {1}).",
                                                Complemento, FGrade.CurrentRow.Cells("Titulox").FormattedValue))
                            End If
                        End Using
                        SQLTrans.Commit()
                        rfReturn.Msg = String.Format("{0}Protesto efetuado com sucesso!", Complemento)
                    Catch ex As AGEClass.DataException
                        SQLTrans.Rollback()
                        rfReturn.RR = 0
                        rfReturn.Msg = ex.Message
                    Catch ex As Exception
                        SQLTrans.Rollback()
                        rfReturn.RR = 0
                        rfReturn.Msg = String.Format("Não foi possível efetuar {0}Protesto .", Complemento)
                        rfReturn.RetError = ex.Message
                    End Try
                End Using
                MessageBox.Show(rfReturn.Msg, String.Format("{0} - {1}Protesto Título", Me.Text, Complemento), MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                If rfReturn.RetError = "" Then
                    AGESaveLog(String.Format("{0}-ShowProtestar", Me.Name), rfReturn.Msg, rfReturn.RetError)
                End If
        End Select

        Return True
    End Function
#End Region

#Region "Ordenar/Filtrar/Excel/Relatorio"
    ''' <summary>
    ''' Toggles a filter on the current cell using the Operador text. With no filter active, it
    ''' builds a RowFilter from the cell's column and value and shows it in the caption. With a
    ''' filter active, it clears it and returns to the saved row. The totals are then recomputed
    ''' over the visible rows.
    ''' </summary>
    Private Function FilterTable(sender As Galdenix.Button) As Boolean
        Dim R As Boolean = True
        If FGrade.CurrentCell Is Nothing Then Return False
        VisiblePanels(OForm.XETag.Attribute(sender, "notify"))
        Dim Comparacao = Controls("Operador").Text
        With FGrade
            .EnterLeave = False
            Dim dtFiltro As String = ""
            Dim e As Integer = 0
            Dim dgr As DataGridViewRow = FGrade.Rows(FGrade.CurrentCell.RowIndex)
            Dim iCol As Integer = FGrade.CurrentCell.ColumnIndex
            If dtPesquisa.DefaultView.RowFilter = "" Then
                Dim titleCol As String = String.Format("{0}{1}{2}", FGrade.Columns(iCol).HeaderText.Replace(Chr(13), ""), Comparacao, dgr.Cells(iCol).FormattedValue)
                ' Null cells in string columns accept only = or <>: = matches empty text and Null,
                ' <> neither. In other columns, <> means not Null and any other operator means Null.
                If IsDBNull(dgr.Cells(iCol).Value) Then
                    Select Case FGrade.Columns(iCol).ValueType
                        Case GetType(String)
                            If Comparacao = "=" Or Comparacao = "<>" Then
                                dtFiltro = FGrade.CurrentCell.OwningColumn.Name & Comparacao & "'" & "" & "'" & If(Comparacao = "=", " or ", " and Not ") & FGrade.CurrentCell.OwningColumn.Name & " Is Null"
                                titleCol = titleCol & " - Vazio"
                            Else
                                Return False
                            End If
                        Case Else
                            titleCol = FGrade.Columns(iCol).HeaderText.Replace(Chr(13), "") & Comparacao & "Vazio"
                            If Comparacao = "<>" Then
                                dtFiltro = "Not " & FGrade.CurrentCell.OwningColumn.Name & " Is Null"
                            Else
                                dtFiltro = FGrade.CurrentCell.OwningColumn.Name & " Is Null"
                            End If
                    End Select
                Else
                    Select Case True
                        Case FGrade.Columns(iCol).ValueType = GetType(Decimal) Or FGrade.Columns(iCol).ValueType = GetType(Double) Or FGrade.Columns(iCol).ValueType = GetType(Integer)
                            ' Numeric columns compare as System.Decimal on both sides, with the
                            ' cell's formatted text passed through Aplicacao.DBNumber.
                            dtFiltro = "Convert(" & FGrade.CurrentCell.OwningColumn.Name & ",System.Decimal)" & Comparacao & "Convert(" & Aplicacao.DBNumber(FGrade.CurrentCell.FormattedValue) & ",System.Decimal)"

                        Case FGrade.Columns(iCol).ValueType = GetType(String)
                            If Comparacao = "=" Or Comparacao = "<>" Then
                                ' Quotes inside the value are doubled: D'Água becomes 'D''Água'.
                                ' Only = and <> are allowed for text.
                                dtFiltro = FGrade.CurrentCell.OwningColumn.Name & Comparacao & "'" & FGrade.CurrentCell.Value.ToString.Replace("'", "''") & "'"
                            Else
                                Return False
                            End If
                        Case Else
                            ' Other types, such as Boolean or dates, compare with the cell text in
                            ' quotes, for example PagtoAprovado='True'. The caption replaces True
                            ' and False with Sim and Não.
                            dtFiltro = FGrade.CurrentCell.OwningColumn.Name & Comparacao & "'" & FGrade.CurrentCell.Value.ToString & "'"
                    End Select
                    dtFiltro = dtFiltro
                End If
                HGrade.Text = clsPesquisa.header & " - " & titleCol.Replace("True", "Sim").Replace("False", "Não")
                nRowSelect = FGrade.CurrentRow.Index
                dtPesquisa.DefaultView.RowFilter = dtFiltro
            Else
                dtPesquisa.DefaultView.RowFilter = ""
                HGrade.Text = clsPesquisa.header
                e = nRowSelect
            End If

            If FGrade.Rows.Count > 0 Then
                If Not String.IsNullOrEmpty(clsPesquisa.colresize) Then
                    ResizeCol()
                End If
                ' e is 0 after filtering, so the first matching row; after clearing, e is the
                ' saved nRowSelect.
                .CurrentCell = FGrade.Item(iCol, e)
                .CurrentCell.Selected = True
                .Focus()
                .LeaveCell = True
            Else
                .Focus()
            End If
        End With
        If clsPesquisa.rowtotal > 0 Then
            If dtPesquisa.DefaultView.RowFilter = "" Then
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
            Else
                OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa.DefaultView.ToTable, clsPesquisa.rowtotal - 1)
            End If
        End If
        Return R
    End Function
    ''' <summary>
    ''' Sorts by the current column in the direction stored in the sender's defaultvalue. The
    ''' tooltip shows the resulting order, and the paired friend button's tooltip is cleared.
    ''' </summary>
    Private Function OrderTable(sender As Galdenix.Button) As Boolean
        Dim DefaultValue = OForm.XETag.Attribute(sender, "defaultvalue")
        Dim DefaultFriend = OForm.XETag.Attribute(sender, "friend")
        Dim cmdDefault = SortTable(DefaultValue)
        TTForm.SetToolTip(sender, cmdDefault)
        TTForm.SetToolTip(sender.Parent.Controls(DefaultFriend), "")
        Return True
    End Function
    ''' <summary>
    ''' The sort string is the column, then the direction, then xorder, which starts with a comma as
    ''' a tiebreak. Example: column Valor, direction " Desc", xorder ",Vencimento" gives "Valor
    ''' Desc,Vencimento". When the current column is the xorder column itself, the returned text
    ''' leaves out the repeat.
    ''' </summary>
    Private Function SortTable(Direcao As String) As String
        Dim Ordena As String = ""
        Dim LinhaVisao As Integer
        Dim ColunaVisao As Integer

        With FGrade
            .EnterLeave = False
            LinhaVisao = .CurrentCell.RowIndex
            ColunaVisao = .CurrentCell.ColumnIndex
            dtPesquisa.DefaultView.Sort = .Columns(ColunaVisao).Name & Direcao & clsPesquisa.xorder.ToString

            If ("," & .Columns(ColunaVisao).Name.ToLower) = clsPesquisa.xorder.ToString.ToLower Then
                Ordena = .Columns(ColunaVisao).HeaderText.Replace(Chr(13), "")
            Else
                Ordena = .Columns(ColunaVisao).HeaderText.Replace(Chr(13), "") & clsPesquisa.xorder.ToString
            End If
            ' The same row and column index is reselected after the sort, so it may now show a
            ' different record.
            .CurrentCell = FGrade.Item(ColunaVisao, LinhaVisao)
            .Focus()
            .LeaveCell = True
        End With
        Return Ordena
    End Function

    ''' <summary>
    ''' Maps the chosen comparison back to an operator. Descricao with spaces removed must be the
    ''' name of a CompareQuery property, whose value goes into Operador. ShowCompare made Descricao
    ''' by turning underscores into spaces, so the property names in the two classes must match once
    ''' underscores are dropped.
    ''' </summary>
    Private Function EscCompare(sender As Control, dgr As DataGridViewRow) As Boolean
        sender.Text = CType(dgr.Cells(sender.Name).FormattedValue, String)
        CType(sender, Galdenix.Button).TipLabel = CType(dgr.Cells("Descricao").FormattedValue, String)
        Dim Comparacao As String = dgr.Cells("Descricao").FormattedValue.ToString.Replace(" ", "")

        Dim objComparacao As New AGEClass.CompareQuery()
        Controls("Operador").Text = objComparacao.GetType.GetProperty(Comparacao).GetValue(objComparacao, Nothing)
        Return True
    End Function
    ''' <summary>
    ''' Lists every read/write property of CompareSymbol as a choice: the value in Compara, the name
    ''' with underscores as spaces in Descricao.
    ''' </summary>
    Private Function ShowCompare(sender As Galdenix.Button) As Boolean
        Dim objCompare As New AGEClass.CompareSymbol
        Dim dtCompare As New DataTable
        Dim nComp As Integer = 0

        dtCompare.Columns.Add("Compara", GetType(String))
        dtCompare.Columns.Add("Descricao", GetType(String))

        Dim Properties() As System.Reflection.PropertyInfo = objCompare.GetType.GetProperties()
        Dim filteredProperties = Properties.Where(Function(pi) pi.CanRead AndAlso pi.CanWrite)

        For Each propertyInfo As System.Reflection.PropertyInfo In filteredProperties
            Dim value As Object = propertyInfo.GetValue(objCompare, Nothing)
            dtCompare.Rows.Add()
            dtCompare.Rows(nComp)("Compara") = value
            dtCompare.Rows(nComp)("Descricao") = propertyInfo.Name.Replace("_", " ")
            nComp += 1
        Next

        Dim RF As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))

        With New ETL.ETLBrowse With {.ShowInTaskbar = False}
            .ShowBrowse(sender, RF, dtCompare)
            .Dispose()
        End With

        dtCompare.Clear() : dtCompare.Dispose()

        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Return XE.Element("Browse").Attribute("choice").Value = "true"
    End Function

    ''' <summary>
    ''' Uses the query's excelparam export when it is set; otherwise it exports the full grid
    ''' together with dgHeader and the caption.
    ''' </summary>
    Private Function ExportExcel(sender As Galdenix.Button) As Object
        If Not clsPesquisa.excelparam Is Nothing AndAlso Not clsPesquisa.excelparam = "" Then
            AGEDocs.ExpExcel(clsPesquisa.excelparam, FGrade, clsPesquisa.rowtotal.ToString, HGrade.Text, pathExcel, Nothing)
        Else
            AGEDocs.ExpExcelFull(FGrade, HGrade.Text, pathExcel, 0, dgHeader)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Runs the chosen report. PG-Recibo.rdl needs exactly one selected row and uses that row with
    ''' the Dialog controls. Every other report uses the browse row, all form controls and the
    ''' caption. argReport carries tab-separated values and is emptied afterwards.
    ''' </summary>
    Private Function EscReport(sender As Control, dgr As DataGridViewRow) As Boolean
        Cursor.Current = Cursors.WaitCursor
        sender.Text = ""

        Select Case dgr.Cells("Report").FormattedValue
            Case "PG-Recibo.rdl"
                If FGrade.SelectedRows.Count = 1 Then
                    Tag = "grid"
                    AGEDeclares.Mula.argReport = String.Format("{0}{1}{2}", dgr.Cells("Report").FormattedValue, Chr(9), dgr.Cells("Params").FormattedValue)
                    FReport.MontarReport(Controls("Dialog").Controls, FGrade.SelectedRows(0), "", 1, "")
                Else
                    MessageBox.Show("Para impressão de Recibo, selecione um Documento por vez", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            Case Else
                Tag = ""
                AGEDeclares.Mula.argReport = String.Format("{0}{1}{2}{3}{4}", dgr.Cells("Report").FormattedValue, Chr(9), dgr.Cells("Params").FormattedValue, Chr(9), HGrade.Text)
                FReport.MontarReport(Controls, dgr, "", 1, "")
        End Select
        AGEDeclares.Mula.argReport = ""

        FReport.Dispose()
        Cursor.Current = Cursors.Default
        Return True
    End Function
    ''' <summary>
    ''' Lists the reports for this form whose Path contains the current PesquisaNr key, ordered by
    ''' description. No match returns False without opening the browse.
    ''' </summary>
    Private Function ShowReport(sender As Galdenix.Button) As Boolean
        Dim cmdQuery As New StringBuilder
        cmdQuery.Append("Select Descricao Relatório,Report,Params From Relatorio Where Form=@Form")
        cmdQuery.Append(" And CHARINDEX(@Path,Path)>0")
        cmdQuery.Append(" Order By Descricao")

        Dim RTable As New DataTable
        Using SQLDtAdapter As New SqlClient.SqlDataAdapter(cmdQuery.ToString, ETL.Global.SQLConnect)
            SQLDtAdapter.SelectCommand.Parameters.AddWithValue("@Form", Me.Name)
            SQLDtAdapter.SelectCommand.Parameters.AddWithValue("@Path", Controls("Dialog").Controls("PesquisaNr").Text)
            SQLDtAdapter.Fill(RTable)
        End Using

        If RTable.Rows.Count = 0 Then Return False

        Dim RF As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag))
        Using BrowseForm As New ETL.ETLBrowse
            BrowseForm.ShowInTaskbar = False
            BrowseForm.ShowBrowse(sender, RF, RTable)
        End Using

        Dim XE As New XElement(XElement.Parse(sender.Tag.ToString))
        Return XE.Element("Browse").Attribute("choice").Value = "true"
    End Function

#End Region


#Region "End Sub"
    ''' <summary>
    ''' GetPesquisa zeroes Compromisso, so it is saved and restored here to reselect the same
    ''' instalment after the rebuild. Pagar calls it back after a save with its window handle.
    ''' </summary>
    Private Sub RefazPesquisa(Optional Hwnd As IntPtr = Nothing)
        Dim saveCompromisso = Compromisso
        GetPesquisa(curVisao)
        Compromisso = saveCompromisso
        RowVisaoFind()
    End Sub
    ''' <summary>
    ''' Records the current row's PagarNr and Parcela and the current column name. Needs
    ''' FGrade.CurrentRow to be set.
    ''' </summary>
    Private Sub SetCompromisso()
        With FGrade.CurrentRow

            Compromisso.Nr = .Cells("PagarNr").Value
            Compromisso.Seq = .Cells("Parcela").Value
            Compromisso.Title = FGrade.CurrentCell.OwningColumn.Name
        End With
    End Sub
    ''' <summary>
    ''' Reselects the saved instalment after a rebuild, in the saved column. Its position in
    ''' dtPesquisa.Rows is used as the grid row index; that holds because GetPesquisa has just bound
    ''' a fresh table with no sort or filter. If the instalment is not found, row 0 is selected.
    ''' </summary>
    Private Sub RowVisaoFind()

        If dtPesquisa.Rows.Count > 0 Then
            If Compromisso.Nr > 0 Then
                Dim Rowpage As Integer = 0
                Dim Colpage As Integer = FGrade.Columns(Compromisso.Title).Index
                If dtPesquisa.Columns.Contains("PagarNr") Then

                    Dim newRow As DataRow = dtPesquisa _
                                        .Select($"PagarNr={Compromisso.Nr} And Parcela={Aplicacao.DBNumber(Compromisso.Seq)}") _
                                        .FirstOrDefault

                    If Not newRow Is Nothing Then Rowpage = dtPesquisa.Rows.IndexOf(newRow)
                End If
                FGrade.Rows(Rowpage).Selected = True
                FGrade.CurrentCell = FGrade.Item(Colpage, Rowpage)
                FGrade.Focus()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Stamps the current user number into Dialog's UsuarioNr, UserCad and UserAlt, both as text
    ''' and as defaultvalue so resets keep it. It also writes the current timestamp into Cadastrado
    ''' and Atualizado. Queries and settlements read these controls as parameters, so they call this
    ''' first.
    ''' </summary>
    Private Sub SetUSer()
        Dim dtCampos() As String = {"UsuarioNr", "UserCad", "UserAlt"}
        Dim nCampos As Integer = 0

        Do While nCampos < dtCampos.Length
            Dim dCampos As String = dtCampos(nCampos)
            OForm.XETag.SetAttribute(Controls("Dialog").Controls(dCampos), "defaultvalue", ETL.Global.keyUserNr.ToString)
            Controls("Dialog").Controls(dCampos).Text = ETL.Global.keyUserNr.ToString
            nCampos += 1
        Loop

        Dim dtDateTime() As String = {"Cadastrado", "Atualizado"}
        For Each xCondition As String In dtDateTime
            Controls("Dialog").Controls(xCondition).Text = Now.ToString("dd/MM/yyyy HH:mm:ss.fff")
        Next
    End Sub

    ''' <summary>
    ''' Calls a non-public instance method of F by name, ignoring case. A method that is missing, or
    ''' public, is not called and gives True. A method returning nothing also gives True; any other
    ''' result is converted to Boolean. An exception shows its inner message under the method name
    ''' and returns False.
    ''' </summary>
    Private Function FormsMetodo(Metodo As String, F As Form, obj() As Object) As Boolean
        Dim MethodCall As Boolean = True
        Try
            Dim getMethod = F.GetType().GetMethod(Metodo,
                                                Reflection.BindingFlags.NonPublic Or
                                                Reflection.BindingFlags.Instance Or
                                                Reflection.BindingFlags.IgnoreCase Or
                                                Reflection.BindingFlags.InvokeMethod)
            If Not getMethod Is Nothing Then
                Dim rst = getMethod.Invoke(F, obj)
                If Not rst Is Nothing Then MethodCall = Convert.ToBoolean(rst)
            End If
        Catch ex As Exception
            MethodCall = False
            MessageBox.Show(If(ex.InnerException, ex).Message, Metodo, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Return MethodCall
    End Function
    ''' <summary>
    ''' Clears the shared error list before closing the form.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        ETL.Global.FError.Clear()
        Me.Close()
        Return True
    End Function
#End Region

End Class
