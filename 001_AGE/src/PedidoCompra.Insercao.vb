' Builds and saves a purchase order and its item lines, reloads a saved order as the start of a
' new one, loads and totals items, and spreads freight, insurance and surcharges across items.
' InsertForm drives the save: it draws a number from the counter, runs the header INSERT built by
' InitInsert, then calls InsItens, all inside the caller's transaction Trans. Shared form state
' links the methods: dtItens rows sit in FGrade from row nRowItens onward, and FGrade row 0 is a
' frozen summary row. GetItens sets ColQtde, which InsItens reads to skip rows.
Imports System.Data.SqlClient
Imports System.Xml.Linq
Imports ACBrLib.Core.NFe

Imports MeGrid
Imports System.ComponentModel
Imports AGE.Fiscal
Imports AGE.Frete
Imports AGE.Comercial
Imports FenvaRa

Partial Public Class PedidoCompra
    Inherits Form

    ''' <summary>
    ''' Builds the column list and the value list side by side, adding each parameter to Pars as it
    ''' goes. The order is tagged controls, then grid columns read from summary row 0, then five
    ''' fields from dtEventos row 0, then Especie, Marca and VolumeNr. Only the values part gets its
    ''' closing parenthesis, because the caller concatenates the two strings.
    ''' </summary>
    Private Function InitInsert(ByVal Pars As List(Of SqlParameter), Optional Table As String = "PedidoCompra") As String()
        Dim strQuery As String = String.Format("Insert Into {0}(", Table)
        Dim strValues As String = ") Values("
        Dim TagCampos = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, "pv+", "pv-", "u-")
        CtrlsParameters(TagCampos, Pars, False)
        For Each TagC As Control In TagCampos
            strQuery += String.Format("{0},", OForm.XETag.AliasIns(TagC))
            strValues += String.Format("@{0},", TagC.Name)
        Next
        Dim ColsI = OGrid.Funcs.SelectCols(FGrade, "insert", {"pv."})
        For Each TagG As DataGridViewColumn In ColsI
            Dim Alias1 As String = OGrid.XECol.AliasIns(FGrade.Columns(TagG.Name))
            Pars.Add(New SqlParameter(String.Format("@{0}", TagG.Name), OGrid.XECol.DBCellValue(FGrade.Rows(0).Cells(TagG.Name))))
            strQuery += String.Format("{0},", Alias1)
            strValues += String.Format("@{0},", TagG.Name)
        Next
        For Each Param As String In {"CDPerfil", "GeraFatura", "GeraEstoque", "DestNatOP", "NatOp"}
            Pars.Add(New SqlParameter("@" & Param, dtEventos.Rows(0)(Param)))
            strQuery += Param & ","
            strValues += "@" & Param & ","
        Next
        Dim Volumes = EspecieMarcas()
        strQuery += "Especie,Marca,VolumeNr"
        strValues += "@Especie,@Marca,@VolumeNr)"
        With FGrade.Rows(0)
            Pars.Add(New SqlParameter("@Especie", Volumes.Item1))
            Pars.Add(New SqlParameter("@Marca", Volumes.Item2))
            ' A formatted Volume of 3 gives VolumeNr "1-3".
            Pars.Add(New SqlParameter("@VolumeNr", $"1-{ .Cells("Volume").FormattedValue}"))
        End With
        Return {strQuery, strValues}
    End Function
    ''' <summary>
    ''' Returns True only when the counter, the header and at least one item row were all written. A
    ''' failure at any step clears PedidoNr.
    ''' </summary>
    Private Function InsertForm(ByVal Trans As SqlTransaction) As (Comando As Boolean, Mensagem As String)
        Dim erro As (Comando As Integer, Mensagem As String) = (0, "")

        ' Contador
        Me.Controls("Serie").Text = OForm.XETag.Attribute(Me.Controls("Serie"), "defaultvalue")
        Dim Pars As New List(Of SqlParameter)
        ' @Contador is read back after execution as the new order number, so the counter query
        ' must set it as an output value.
        Dim QryStrC = CreateParamContadores({"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"}, {0, Me.Controls("Serie").Text, "PedidoCompra", 1, 0}, Pars)
        Try
            Dim cmdInsert As SqlCommand = New SqlCommand() With {.CommandText = QryStrC, .Connection = SQLConnect, .Transaction = Trans}
            Using cmd As SqlCommand = cmdInsert
                cmd.Parameters.AddRange(Pars.ToArray)
                cmd.ExecuteNonQuery()
                Me.Controls("PedidoNr").Text = cmd.Parameters("@Contador").Value.ToString
                If Me.Controls("PedidoNr").Text = "" Then
                    erro.Mensagem = "Falha na contagem de Pedido de Compra."
                End If
            End Using
        Catch ex As Exception
            erro.Mensagem = "Não foi possível Contar Pedido de Compra." & vbCr & ex.Message
        End Try
        ' Stops before the header insert when no number was obtained, so no order is written
        ' without a PedidoNr.
        If erro.Mensagem <> "" Then
            Return erro
        End If

        Me.Controls("ComprovanteStatus").Text = Me.Controls("PedidoStatusE").Text
        Dim Params As New List(Of SqlParameter)
        Dim Insert = InitInsert(Params, "PedidoCompra")
        Try
            Dim cmdInsert As SqlCommand = New SqlCommand() With {.CommandText = Insert(0) & Insert(1), .Connection = SQLConnect, .Transaction = Trans}
            Using cmd As SqlCommand = cmdInsert
                cmd.Parameters.AddRange(Params.ToArray)
                erro.Comando = cmd.ExecuteNonQuery()
                If erro.Comando = 0 Then
                    erro.Mensagem = "Não foi possível Inserir Pedido."
                Else
                    ' The item result replaces erro. If no item row is inserted, for example
                    ' because every quantity is 0, Comando stays 0 and the whole save reports
                    ' failure.
                    erro = InsItens(Trans, "PedidoCItem")
                    If erro.Comando > 0 Then
                        erro.Mensagem = "Pedido gerado com o número: " & Me.Controls("PedidoNr").Text
                    End If
                End If
            End Using
        Catch ex As Exception
            erro.Comando = 0
            erro.Mensagem = "Não foi possível Inserir Pedido." & vbCr & ex.Message
        End Try
        If erro.Comando = 0 Then
            Me.Controls("PedidoNr").Text = ""
        End If
        Return (erro.Comando > 0, erro.Mensagem)
    End Function
    Private Function InsItens(ByVal Trans As SqlTransaction, Optional ByVal Table As String = "PedidoCItem") As (Comando As Integer, Mensagem As String)
        Dim erro As (Comando As Integer, Mensagem As String) = (0, "")
        Dim strQuery As String = $"Insert Into {Table}(Serie,PedidoNr,"
        Dim strValues As String = ") Values(@Serie,@PedidoNr,"
        Dim TagCampos = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "insert", False, "pv-")
        Dim PV As New List(Of SqlParameter)
        CtrlsParameters(TagCampos, PV, False)
        Dim ColsI = OGrid.Funcs.SelectCols(Me.Controls("dgDados"), "insert", {"PI."})
        For Each TagG As DataGridViewColumn In ColsI
            Dim Alias1 As String = OGrid.XECol.AliasIns(TagG)
            strQuery += Alias1 & ","
            strValues += String.Format("@{0},", TagG.Name)
        Next

        ' Trimming removes the trailing comma of the last grid column before the parentheses
        ' close.
        strQuery = strQuery.Trim(","c)
        strValues = strValues.Trim(","c) & ")"

        Dim nSub As Integer = 0
        Dim n As Integer = 1
        Dim terr As String = ""
        ' Starts one row above nRowItens because Row is increased before it is used, so the first
        ' item maps to grid row nRowItens.
        Dim Row As Integer = nRowItens - 1
        ' ColQtde is set in GetItens, so items must be loaded before this runs.
        Dim ColProd As String = FGrade.Columns(ColQtde).Name.ToString
        Dim ItemPars As New List(Of SqlParameter)
        Try
            Dim cmdInsert As SqlCommand = New SqlCommand() With {.CommandText = strQuery & strValues, .Connection = SQLConnect, .Transaction = Trans}
            Using cmd As SqlCommand = cmdInsert
                For Each Item As DataRow In dtItens.Rows
                    Row += 1
                    ' Rows with zero quantity are skipped and get no Item number. The counter n
                    ' rises only on inserted rows, so quantities 2, 0, 5 give Item 1 and 2.
                    If FGrade.Rows(Row).Cells(ColProd).Value = 0 Then
                        Continue For
                    End If
                    FGrade.Rows(Row).Cells("Item").Value = n
                    For Each TagG As DataGridViewColumn In ColsI
                        ItemPars.Add(New SqlParameter("@" & TagG.Name, OGrid.XECol.DBCellValue(FGrade.Rows(Row).Cells(TagG.Name))))
                    Next
                    cmd.Parameters.AddRange(PV.Concat(ItemPars).ToArray)
                    erro.Comando = cmd.ExecuteNonQuery()
                    If erro.Comando = 0 Then
                        erro.Mensagem = "Não foi possível Inserir Produto: " & FGrade.Rows(Row).Cells("Produto").FormattedValue
                        ' Leaving on the first failed row returns Comando 0 with that product
                        ' named. Rows already inserted stay in the transaction.
                        Exit Try
                    End If
                    n += 1
                    ' Clearing both lists keeps the next row from reusing this row's parameters on
                    ' the shared command.
                    cmd.Parameters.Clear()
                    ItemPars.Clear()
                Next
            End Using
        Catch ex As Exception
            erro.Comando = 0
            erro.Mensagem = "Não foi possível Inserir Produto: " & FGrade.Rows(Row).Cells("Produto").FormattedValue & vbCr & ex.Message

        End Try
        Return erro
    End Function
    ''' <summary>
    ''' Turns the loaded order into a new unsaved one. It always returns True, including when the
    ''' user declines, and in that case nothing is changed.
    ''' </summary>
    Private Function DupPedido(sender As Galdenix.Button) As Boolean
        Me.Controls("lbCaption").Focus()
        clsPerson.ModoInsert = 0
        ' The status is compared as a three-digit code, so status 5 is looked up as "005".
        If CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls("ComprovanteStatus"))))) Then
            If MessageBox.Show("O AGE irá efetuar a releitura do Pedido e liberar sua Edição." & vbCr & vbCr & "Confirma a duplicação do Pedido?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Noticia.Clear()
                CarteiraFaturado()
                dtEventos.Rows.Clear()
                dtRemet.Rows.Clear()
                dtAdqui.Rows.Clear()
                ' After confirmation, it rereads the parties, events, plan and items from the
                ' database before the per-order controls are cleared.
                GetTable(Me.Controls("PVendaNr"), dtAdqui, "Get")
                GetTable(Me.Controls("ColaboradorNr"), dtRemet, "Get")
                GetEventos(Me.Controls("Operacao"))
                GetTable(Me.Controls("Plano"), dtPlano, "Get")
                Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, ".dp.")
                OForm.Controls.ClearControls(Ctrls)
                OForm.ext.LoadMoment(Me, False)
                GetItens(0)
            Else
                Return True
            End If
        Else
            Noticia.Clear()
            CarteiraFaturado()
            OForm.ext.LoadMoment(Me, False)
        End If
        Me.Controls("ComprovanteStatus").Text = Me.Controls("PedidoStatusE").Text
        Dim cStat = CInt(CDec(Me.Controls("PedidoStatusE").Text))
        ' Shows the status as the name of the matching Retorno member, with underscores turned
        ' into spaces.
        Me.Controls("PedidoStatus").Text = [Enum].Parse(GetType(Retorno), CStr(cStat)).ToString.Replace("_", " ")
        Me.Controls("Serie").Text = OForm.XETag.Attribute(Me.Controls("Serie"), "defaultvalue")
        Me.Controls("PedidoNr").Text = ""
        Me.Controls("Duplicar").Text = "0"
        Me.Controls("DPPedidoNr").Enabled = False
        Dim Notify As String = OForm.XETag.Attribute(Me.Controls("Seguro"), "notify")
        Dim tb = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of TextBox), "notify", False, Notify)
        ' Transport code "9" disables the controls named in Seguro's notify attribute, and any
        ' other code enables them.
        Dim TranspFOB = Me.Controls("Transporte").Text <> "9"
        For Each Control As Control In tb
            Control.Enabled = TranspFOB
        Next
        Return True
    End Function
    ''' <summary>
    ''' Chooses the "Get" or "GetFaturado" query from cmdComercial's XML tag. Orders whose status is
    ''' in CreateInStatus, or that have a receipt date, are loaded as stored, without recalculation.
    ''' </summary>
    Private Function GetItens(Optional ByVal First As Integer = 0) As Boolean
        Dim Faturado As Boolean = CreateInStatus.Contains(String.Format("{0:000}", CDec(OForm.XETag.Text(Me.Controls("ComprovanteStatus")))))
        Faturado = Faturado Or Not IsDBNull(dtPedido.Rows(0).Item("DTRecebimento"))

        Dim Qs As String = ""
        Dim NTable As String = ""
        Select Case Faturado
            Case False
                Qs = "Get"
            Case True
                Qs = "GetFaturado"
        End Select
        Dim AliasQuery = XElement.Parse(Me.Controls("cmdComercial").Tag).Element(Qs)
        Dim QueryS = GetQuery(Me.Name, AliasQuery.@query, AliasQuery.@number)

        ' Returns False without touching the grid when GetQuery yields no query text.
        If QueryS(0) = "" Then
            Return False
        End If
        dtItens.Rows.Clear()
        FGrade.Rows.Clear()
        ColQtde = FGrade.Columns("Qtde").Index
        Dim StrDRa As New List(Of DataRow)
        Dim Params As New List(Of SqlParameter)
        ' Only the default call, with First = 0, passes the supplier and buyer rows as parameter
        ' sources. Other values give the query no row values.
        If First = 0 Then StrDRa.AddRange({dtRemet.Rows(0), dtAdqui.Rows(0)})
        Params = StringDataRowParameters(QueryS(1), StrDRa)
        Using adpt As SqlDataAdapter = New SqlDataAdapter(QueryS(0), SQLConnect)
            adpt.SelectCommand.Parameters.AddRange(Params.ToArray)
            adpt.Fill(dtItens)
        End Using
        Dim EmptyItens = dtItens.Rows.Count = 0
        With FGrade
            ' Adds a row for each item plus ItensRows extra rows. Row 0 is frozen as the summary
            ' row.
            .Rows.Add(dtItens.Rows.Count + ItensRows)
            .Rows(0).Frozen = True
            .Rows(0).DividerHeight = 2
            FGrade.Visible = True
        End With
        DGVVFCols(OForm.XETag.Attribute(Me.Controls("cmdComercial"), "relation"))
        SetbrVisoes(Me.Controls("cmdComercial"))
        If EmptyItens Then Return True
        With FGrade
            Dim Row As Integer = nRowItens
            If Not Faturado Then Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino
            For Each it As DataRow In dtItens.Rows
                For Each column As DataGridViewColumn In .Columns
                    ' Copies every grid column by name, so each grid column must also exist in
                    ' dtItens.
                    .Rows(Row).Cells(column.Name).Value = it(column.Name)
                Next
                If Not Faturado Then CalcRowItem(it, .Rows(Row))
                Row += 1
            Next
            If Not Faturado Then
                ' Items are recalculated only when an amount was actually spread.
                If RatearFrete(0) Then
                    RecalItens()
                End If
            End If
            SumRowsCols(FGrade, dtItens, nRowItens - 1)
            CalcValorPedido()
        End With
        Return True
    End Function
    ''' <summary>
    ''' Resets the order-specific fields for a new document. It clears controls tagged ".cf.", dates
    ''' the issue as today, recomputes the expected delivery, re-enables plan and payment controls
    ''' and recomputes each item's lead time.
    ''' </summary>
    Private Sub CarteiraFaturado()
        Me.Controls("DIFALDestino").Text = clsPerson.DIFALDestino
        Me.Controls("PedidoNr").ForeColor = ColorFollow
        Me.Controls("PrevisaoEntrega").ForeColor = ColorFollow
        TTipForm.SetToolTip(Me.Controls("PedidoNr"), "")
        TTipForm.SetToolTip(Me.Controls("PrevisaoEntrega"), "")
        Dim Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, ".cf.")
        OForm.Controls.ClearControls(Ctrls)

        Me.Controls("EmitidoEm").Text = Now.ToShortDateString
        PrePrevisaoEntrega(Me.Controls("PrevisaoEntrega"))
        Me.Controls("PrevisaoEntrega").Text = OForm.XETag.Formated(Me.Controls("PrevisaoEntrega"), True, Nothing)
        Me.Controls("DTRecebimento").Text = ""

        Ctrls = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {"plano", ".fp."})
        For Each Control As Control In Ctrls
            Control.Enabled = True
        Next
        Dim nIt As Integer = dtItens.Rows.Count - 1
        Dim Row As Integer = nRowItens
        For Each it As DataRow In dtItens.Rows
            VDLeadTime(FGrade.Rows(Row), it)
            Row += 1
        Next
        fgDocs.Rows.Clear()
    End Sub
    ''' <summary>
    ''' Passing Chamador = 1 forces the spread. Other callers spread only when freight, insurance
    ''' and surcharges add up to more than zero, and otherwise get False.
    ''' </summary>
    Private Function RatearFrete(ByVal Chamador As Integer) As Boolean
        If dtItens.Rows.Count = 0 Then Return True
        Dim vfFrete, vfSeguro, vfAcrescimos As Decimal
        ' An unparsable text leaves its amount at 0.
        Decimal.TryParse(Me.Controls("Frete").Text, vfFrete)
        Decimal.TryParse(Me.Controls("Seguro").Text, vfSeguro)
        Decimal.TryParse(Me.Controls("Acrescimos").Text, vfAcrescimos)
        Dim Ratear As Boolean = False
        Select Case Chamador
            Case 1
                Ratear = True
            Case Else
                Ratear = (vfFrete + vfSeguro + vfAcrescimos) > 0
        End Select
        If Not Ratear Then Exit Function

        Dim vMerc, GpBruto As Decimal
        ' Only items with positive quantity count toward the base. When none match, Compute gives
        ' DBNull, TryParse fails on its empty text, and the base stays 0.
        Decimal.TryParse(dtItens.Compute("Sum([vMercadoria])", "Qtde>0").ToString, vMerc)
        Decimal.TryParse(dtItens.Compute("Sum([GPesoBruto])", "Qtde>0").ToString, GpBruto)
        Dim Rateio As New Rateio
        Dim PocV As String = ""
        Dim Rat() As Decimal = {vfFrete, vfSeguro, vfAcrescimos, vMerc, GpBruto}
        ' On failure, the first item's Codigo cell is marked and nothing is copied back. On
        ' success, the per-item vfFrete, vfSeguro and vfAcrescimos values left in dtItens are
        ' copied into the grid.
        If Not Rateio.Ratear(dtItens, Rat, clsPerson.FormaRateio) Then
            FGrade.Rows(nRowItens).Cells("Codigo").Style.ForeColor = ColorStop
            FGrade.Rows(nRowItens).Cells("Codigo").ToolTipText = "Não foi possível ratear Frete."
            Return False
        Else
            Dim Row As Integer = nRowItens
            For Each Item As DataRow In dtItens.Rows
                Dim Rcols() As String = {"vfFrete", "vfSeguro", "vfAcrescimos"}
                For Each col As String In Rcols
                    FGrade.Rows(Row).Cells(col).Value = Item(col)
                Next
                Row += 1
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' An empty or non-positive entry passes. A positive entry must be strictly below VFiscal, so
    ''' an entry of 100 on an order of 100 is rejected with a notice.
    ''' </summary>
    Private Function PosvlEntrada(ByVal sender As TextBox) As Boolean
        PosvlEntrada = True
        If sender.Text <> "" Then
            If CDec(sender.Text) > 0 Then
                PosvlEntrada = CDec(sender.Text) < CDec(Me.Controls("VFiscal").Text)
                If Not PosvlEntrada Then ShowNoticia(sender, "Valor da Entrada deve ser menor que Valor do Pedido.")
            End If
        End If
    End Function

    Private Sub GetDocRef()
        Dim StrDRa As New List(Of DataRow)
        Dim Params As New List(Of SqlParameter)
        Dim TableDocs As New DataTable
        ' EnterLeave is off while rows are loaded. The Finally block turns it back on even when
        ' the method leaves early because no query was found.
        fgDocs.EnterLeave = False
        Try
        fgDocs.Rows.Clear()
        Dim AliasQuery = XElement.Parse(Me.Controls("cmdDocs").Tag).Element("Get")
        Dim QueryS = GetQuery(Me.Name, AliasQuery.@query, AliasQuery.@number)
        If QueryS(0) = "" Then Exit Sub
        ' StrDRa stays empty, so the parameters come only from the query's own parameter text.
        Params = StringDataRowParameters(QueryS(1), StrDRa)
        Using adpt As SqlDataAdapter = New SqlDataAdapter(QueryS(0), SQLConnect)
            adpt.SelectCommand.Parameters.AddRange(Params.ToArray)
            adpt.Fill(TableDocs)
        End Using
        For Each Row As DataRow In TableDocs.Rows
            ' Rows are added by position, so the query's column order must match fgDocs.
            fgDocs.Rows.Add(Row.ItemArray)
        Next
        Finally
        fgDocs.EnterLeave = True
        End Try
    End Sub
#Region "Person"

    Private Function Poseie(ByVal sender As TextBox) As Boolean
        ' Starts as True, so a document number of 14 characters or fewer skips the check. The
        ' result is also left in Mula.Sucesso.
        Mula.Sucesso = True
        If Me.Controls("ECNPJCPF").Text.Length > 14 Then
            ' A registration IsIE rejects for the state is invalid. When it passes, the state
            ' must also be filled in.
            Mula.Sucesso = ODocs.Funcs.IsIE(Me.Controls("EUF").Text, Me.Controls("EIE").Text)
            If Not Mula.Sucesso Then
                MsgBox("Inscrição Estadual inválida", vbInformation, "Inscrição Estadual")
            Else
                Mula.Sucesso = Me.Controls("EUF").Text <> ""
            End If
        End If
        Return Mula.Sucesso
    End Function
#End Region
End Class
