' Reprices product costs in ProdutoEmpresa by carrying a price increase through the ProdutoEstru
' structure, and can also rescale structure quantities. On load the form asks its owner, through
' reflection, for the input controls and for two names. The second name is a method of this form,
' such as AtualizaCusto or CustoConteudo, and the form invokes it with those controls. The cost
' paths run the recursive query from QueryUp to list every linked product with its scaled
' increase, then add that amount to each product's PrecoCusto for the given PVendaNr. Progress
' appears in this form's Produto control, and the form closes itself when the work ends.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Reflection
Imports ETL
Public Class UPPrecoCusto
    Private Sub UPPrecoCusto_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim Msg() As String = {"", ""}
        ' Msg is an array, so the owner's RequestCusto can write into it. Msg(0) is passed to the
        ' selector check, and Msg(1) names the method invoked after Show. The returned controls
        ' are the owner's inputs that the invoked method reads by name.
        Dim Ctrls As IEnumerable(Of Control) = CType(Me.Owner.GetType.InvokeMember("RequestCusto",
                                   BindingFlags.Instance Or BindingFlags.InvokeMethod Or
                                   BindingFlags.NonPublic Or BindingFlags.IgnoreCase,
                                   Nothing, Me.Owner, New Object() {Msg}), IEnumerable(Of Control))
        ' When XESeletor rejects the form's controls, the form closes before any update runs.
        If Not OForm.Funcs.XESeletor(Me.Controls, Msg(0)) Then
            Me.Close()
            Exit Sub
        End If
        Me.Show()
        ' Because of IgnoreCase and NonPublic, Msg(1) can name any private instance method of this
        ' form in any letter case. That method must take exactly one IEnumerable(Of Control)
        ' argument.
        Me.GetType.InvokeMember(Msg(1),
                                BindingFlags.Instance Or BindingFlags.InvokeMethod Or
                                BindingFlags.NonPublic Or BindingFlags.IgnoreCase,
                                Nothing, Me, New Object() {Ctrls})
    End Sub

    ''' <summary>
    ''' Passes the form name to DelFormquery and drops the background image when the form closes.
    ''' </summary>
    Private Sub UPPrecoCusto_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        OForm.Funcs.DelFormquery(Me.Name.ToString)
        Me.BackgroundImage = Nothing
    End Sub

    ''' <summary>
    ''' Processes every owner grid row with a non-empty Codigo. For each one, the increase is
    ''' PrecoVendido minus PrecoVenda, propagated through the structure.
    ''' </summary>
    Private Sub AtualizaCusto(Ctrls As IEnumerable(Of Control))
        Dim Msg As (Integer, String) = (0, "")
        Dim Aumento As Decimal = 0D

        Dim PVendaNr As TextBox = Ctrls.First(Function(x) x.Name = "PVendaNr")
        Dim Produtos As MeGrid.Grid = DirectCast(Ctrls.First(Function(x) x.GetType = GetType(MeGrid.Grid)), MeGrid.Grid)
        Dim Rows = (From r As DataGridViewRow In Produtos.Rows Where Not (r.Cells("Codigo").FormattedValue = "")).ToList

        Dim ParamsU As New List(Of SqlParameter)
        ParamsU.Add(New SqlParameter("@ProdutoNr", 0))
        ParamsU.Add(New SqlParameter("@Aumento", Aumento))

        Dim ParamsX As New List(Of SqlParameter)
        ParamsX.Add(New SqlParameter("@PVendaNr", CDec(PVendaNr.Text)))
        ParamsX.Add(New SqlParameter("@ProdutoNr", 0))
        ParamsX.Add(New SqlParameter("@Aumento", Aumento))

        Dim TabelaU As New DataTable
        Dim U As Integer = 0
        ' The timestamps are baked into the text once, so every row updated in this call gets the
        ' same CustoAtualizado and Atualizado values.
        Dim DcmdL As String = "Update ProdutoEmpresa Set PrecoCusto=PrecoCusto+@Aumento,CustoAtualizado='" +
            Now.ToString("yyyyMMdd HH:mm:ss") + "',UserAlt=" + ETL.Global.keyUserNr.ToString +
            ",Atualizado='" + Now.ToString("yyyyMMdd HH:mm:ss") + "' Where PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr"
        Try
            Using DaU As New SqlDataAdapter(QueryUp, ETL.Global.SQLConnect)
                'linha
                For Each Row In Rows
                    Me.Controls("Produto").Text = Row.Cells("Produto").FormattedValue
                    ' The increase is rounded to 6 decimals. For example, PrecoVendido 12.50 and
                    ' PrecoVenda 10.00 give 2.5; a linked row with Qtde 0.2 then gets AumentoReal
                    ' 0.5, and a row below it with Qtde 3 gets 1.5.
                    Aumento = Decimal.Round(CDec(Row.Cells("PrecoVendido").Value - Row.Cells("PrecoVenda").Value), 6)
                    ParamsU(0).Value = Row.Cells("ProdutoNr").Value
                    ParamsU(1).Value = Aumento
                    ' The same SqlParameter objects are re-added for each grid row. This only
                    ' works because the collection is cleared after each Fill, since a parameter
                    ' cannot sit in two collections or be added twice.
                    DaU.SelectCommand.Parameters.AddRange(ParamsU.ToArray)
                    DaU.Fill(TabelaU)

                    Dim Cmd2 As New SqlCommand
                    Cmd2.CommandText = DcmdL
                    Cmd2.Connection = ETL.Global.SQLConnect
                    Using cmU As SqlCommand = Cmd2
                        'linha Upadate
                        For Each rU As DataRow In TabelaU.Rows
                            Me.Controls("Produto").Text = rU("Produto")
                            ParamsX(1).Value = rU("ProdutoNr")
                            ParamsX(2).Value = rU("AumentoReal")
                            cmU.Parameters.AddRange(ParamsX.ToArray)
                            Msg.Item1 = cmU.ExecuteNonQuery
                            cmU.Parameters.Clear()
                        Next
                    End Using
                    ' Clearing the table matters because Fill appends, so the next grid row would
                    ' otherwise re-apply this row's increases.
                    DaU.SelectCommand.Parameters.Clear()
                    TabelaU.Clear()
                Next
            End Using
        Catch ex As Exception
            Msg.Item2 = "Consulte Gestão Estoque e verifique Atualizar Preço Custo." + vbCr + ex.Message
            MessageBox.Show(Msg.Item2)
        Finally
            ' The status text is cleared and the form closes whether the loop finished or an
            ' exception was shown.
            Me.Controls("Produto").Text = ""
        End Try
        Me.Close()
    End Sub
    ''' <summary>
    ''' Handles a single product. The cost update runs only for a nonzero Aumento, and a zero
    ''' Aumento leaves Msg.Item1 at 1, so the content check still runs. A failed cost update returns
    ''' 0 and skips the content update, but its error text is still shown.
    ''' </summary>
    Private Sub CustoConteudo(Ctrls As IEnumerable(Of Control))
        Dim Msg As (Integer, String) = (1, "")
        Dim Aumento As TextBox = Ctrls.First(Function(x) x.Name = "Aumento")
        If CDec(Aumento.Text) <> 0 Then Msg = AtualizaCustoProduto(Ctrls)
        If Msg.Item1 > 0 Then
            Dim Conteudoub As TextBox = Ctrls.First(Function(x) x.Name = "Conteudou")
            Dim Conteudoux As TextBox = Ctrls.First(Function(x) x.Name = "Conteudoux")
            If CDec(Conteudoub.Text) <> CDec(Conteudoux.Text) Then
                Dim MsgC As (Integer, String) = (0, "")

                MsgC = AtualizaConteudo(Ctrls)
                ' The content message goes on a new line under the cost message when both exist.
                If Msg.Item2 <> "" Then
                    Msg.Item2 += vbCr + MsgC.Item2
                Else
                    Msg.Item2 += MsgC.Item2
                End If
            End If
        End If
        Me.Controls("Produto").Text = ""
        If Msg.Item2 <> "" Then MessageBox.Show(Msg.Item2, Me.Owner.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Returns a count and text. Item1 is 0 only after an exception: otherwise it starts at 1 or
    ''' ends as the last ExecuteNonQuery result plus the row count, which keeps it positive.
    ''' </summary>
    Private Function AtualizaCustoProduto(Ctrls As IEnumerable(Of Control)) As (Integer, String)
        Dim Msg As (Integer, String) = (1, "")
        Dim ProdutoNr As TextBox = Ctrls.First(Function(x) x.Name = "ProdutoNr")
        Dim Aumento As TextBox = Ctrls.First(Function(x) x.Name = "Aumento")
        Dim PVendaNr As TextBox = Ctrls.First(Function(x) x.Name = "PVendaNr")

        Dim ParamsU As New List(Of SqlParameter)
        ParamsU.Add(New SqlParameter("@ProdutoNr", CDec(ProdutoNr.Text)))
        ParamsU.Add(New SqlParameter("@Aumento", CDec(Aumento.Text)))

        Dim ParamsX As New List(Of SqlParameter)
        ParamsX.Add(New SqlParameter("@PVendaNr", CDec(PVendaNr.Text)))
        ParamsX.Add(New SqlParameter("@ProdutoNr", 0))
        ParamsX.Add(New SqlParameter("@Aumento", CDec(Aumento.Text)))

        Dim TabelaU As New DataTable
        Dim U As Integer = 0
        Dim DcmdL As String = "Update ProdutoEmpresa Set PrecoCusto=PrecoCusto+@Aumento,CustoAtualizado='" +
            Now.ToString("yyyyMMdd HH:mm:ss") + "',UserAlt=" + ETL.Global.keyUserNr.ToString +
            ",Atualizado='" + Now.ToString("yyyyMMdd HH:mm:ss") + "' Where PVendaNr=@PVendaNr And ProdutoNr=@ProdutoNr"
        Try
            Using DaU As New SqlDataAdapter(QueryUp, ETL.Global.SQLConnect)
                DaU.SelectCommand.Parameters.AddRange(ParamsU.ToArray)
                DaU.Fill(TabelaU)
                Dim ctr As Integer = 0
                Dim Cmd As New SqlCommand
                Cmd.CommandText = DcmdL
                Cmd.Connection = ETL.Global.SQLConnect
                Using cm As SqlCommand = Cmd
                    For Each r As DataRow In TabelaU.Rows
                        Me.Controls("Produto").Text = r("Produto")
                        ParamsX(1).Value = r("ProdutoNr")
                        ParamsX(2).Value = r("AumentoReal")
                        ' One command is reused for every row, so its parameters are cleared after
                        ' each execution for the next AddRange.
                        cm.Parameters.AddRange(ParamsX.ToArray)
                        Msg.Item1 = cm.ExecuteNonQuery
                        cm.Parameters.Clear()
                        ctr += 1
                    Next
                    Msg.Item1 += ctr
                End Using
                If ctr > 0 Then Msg.Item2 = "Atualizado custo de " & ctr & " produto(s)"
            End Using
        Catch ex As Exception
            Msg.Item1 = 0
            Msg.Item2 = "Consulte Gestão Estoque e verifique Atualizar Preço Custo." + vbCr + ex.Message
        End Try
        Return Msg
    End Function
    ''' <summary>
    ''' Divides every ProdutoEstru Qtde whose ProdutoNre is the product by Conteudou/Conteudoux,
    ''' with no VersaoNr filter. For example, Conteudou 2 and Conteudoux 1 halve each Qtde. A zero
    ''' Conteudou fails in SQL, and the Catch reports that failure.
    ''' </summary>
    Public Function AtualizaConteudo(Ctrls As IEnumerable(Of Control)) As (Integer, String)
        Dim Msg As (Integer, String) = (0, "")
        Dim Params As New List(Of SqlParameter)
        Dim ProdutoNr As TextBox = Ctrls.First(Function(x) x.Name = "ProdutoNr")
        Dim Conteudoub As TextBox = Ctrls.First(Function(x) x.Name = "Conteudou")
        Dim Conteudoux As TextBox = Ctrls.First(Function(x) x.Name = "Conteudoux")

        Try
            Me.Controls("Produto").Text = ProdutoNr.Text + ", atualizando conteúdo"
            Params.Clear()
            Params.Add(New SqlParameter("@ProdutoNr", CDec(ProdutoNr.Text)))
            Params.Add(New SqlParameter("@Conteudou", CDec(Conteudoub.Text)))
            Params.Add(New SqlParameter("@Conteudoux", CDec(Conteudoux.Text)))
            Dim DcmdL As String
            DcmdL = "Update ProdutoEstru set Qtde=Qtde/(@Conteudou/@Conteudoux) where ProdutoNre=@ProdutoNr"
            Dim Cmd As New SqlCommand
            Cmd.CommandText = DcmdL
            Cmd.Connection = ETL.Global.SQLConnect
            Using cm As SqlCommand = Cmd
                cm.Parameters.AddRange(Params.ToArray)
                Msg.Item1 = cm.ExecuteNonQuery
                If Msg.Item1 > 0 Then Msg.Item2 = "Atualizado peso de " & Msg.Item1 & " produto(s)"
            End Using
        Catch ex As Exception
            Msg.Item1 = 0
            Msg.Item2 = "Atualização de Conteúdo." + vbCr + ex.Message
        End Try
        Return Msg
    End Function

    Private Function QueryUp() As String
        Return "With Estru As(
SELECT '0' ordem,PE.ProdutoNr,PD.Produto,PE.ProdutoNre,PE.Qtde,@Aumento * PE.Qtde AumentoReal,PD.GrupoNr
      FROM ProdutoEstru PE Inner Join Produto PD On PD.ProdutoNr=PE.ProdutoNr
      Where PE.ProdutoNre = @ProdutoNr And PE.VersaoNr=(Select VersaoNr From produto PD Where PD.produtonr = PE.ProdutoNr) 
      Union All
      SELECT '1' ordem,PE.ProdutoNr,PD.Produto,PE.ProdutoNre,PE.Qtde,ES.AumentoReal * PE.Qtde,ES.GrupoNr
      FROM ProdutoEstru PE Inner Join Estru ES On ES.ProdutoNr = PE.ProdutoNre And PE.VersaoNr=(Select VersaoNr From produto PD Where PD.produtonr = PE.ProdutoNr)  
		Inner Join Produto PD on PD.ProdutoNr=PE.ProdutoNr 
)
Select Produto,ProdutoNr,AumentoReal From Estru Order By Ordem,GrupoNr,ProdutoNr"
    End Function

End Class
