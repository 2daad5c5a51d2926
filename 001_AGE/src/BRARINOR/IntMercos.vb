' Handles the Mercos import screen: JSON arrays returned by the web import become rows of the
' shared dtPesquisa table, and each row is matched against the local SQL database and flagged in
' its Importado column. GetProdutos and GetClientes prepare a request by rewriting the sender
' button's uri tag attribute just for the WAImport call and then restoring it. The Pop methods
' take the response text and run one command per JSON element on the shared ETL.Global.SQLConnect
' connection. They then refresh the header grid and its totals through ChangedgHeaderBorder,
' AjustedgHeader and SumRowsCols.
Imports AGE
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.ServiceModel.Syndication

Namespace Global.BRARINOR
Partial Public Class IntMercos
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Result table shared by all Pop methods; rows are only appended here, and its columns must
    ''' include Importado, plus msg for the client and product paths.
    ''' </summary>
    Private dtPesquisa As DataTable
    ''' <summary>
    ''' Supplies the header text and rowtotal; rowtotal minus one is passed to SumRowsCols after
    ''' each load.
    ''' </summary>
    Private clsPesquisa As BRARINORClass.BRARINORPesquisa
    Private HGrade As System.Windows.Forms.Label
    ''' <summary>
    ''' Columns that carry an aliasins attribute decide which row values become SQL parameters in
    ''' PopClientes and PopProdutos.
    ''' </summary>
    Private FGrade As MeGrid.Grid
    Private dgHeader As MeGrid.Grid

    Private Function PopVendedores(response As String) As Task(Of Boolean)
        Dim Total As Boolean = True
        Dim objJSON As JArray = JArray.Parse(response)
        For Each obj As JToken In objJSON
            Dim row As DataRow = dtPesquisa.NewRow
            'identificar importação
            row("Importado") = False
            ' Every key of the JSON object is written to the row, so each key must already be a
            ' column of dtPesquisa; this path has no Contains check.
            Dim values As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(obj.ToString)
            For Each key As String In values.Keys
                row(key) = values(key)
            Next
            ' A seller counts as imported when some Colaborador has EqIDWWW equal to the JSON id;
            ' HasRows answers that without reading any data.
            Dim sSQL As String = "Select ColaboradorNr From Colaborador Where EqIDWWW=@id"
            Dim cmd As New SqlClient.SqlCommand With {
                            .CommandText = sSQL,
                            .Connection = ETL.[Global].SQLConnect
                        }
            cmd.Parameters.AddWithValue("@id", row("id"))
            Using cmd
                Using res = cmd.ExecuteReader
                    row("Importado") = res.HasRows
                End Using
            End Using

            dtPesquisa.Rows.Add(row)
        Next
        ChangedgHeaderBorder()
        AjustedgHeader()
        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        ' The returned task is already completed and always carries True, because all the work
        ' above runs synchronously.
        Return Task.FromResult(Total)
    End Function


#Region "Produtos"
    Private Function GetProdutos(sender As Galdenix.Button) As Boolean
        Me.Cursor = Cursors.WaitCursor
        ' Stops before building any request when GetImportacoes reports failure.
        If Not GetImportacoes(sender, True) Then
            Return False
        End If
        clsPesquisa.header = "Importar Produto(s)"

        Dim uri As String = OForm.XETag.Attribute(sender, "uri")
        ' The request filter is the stored uri followed by '=' and a fixed timestamp, so that
        ' timestamp becomes the value of whatever the stored uri ends with.
        Dim filter As String = String.Format("{0}={1}", uri, "2020-01-01 08:00:00")
        OForm.XETag.SetAttribute(sender, "uri", filter)
        Dim Result As Task(Of Boolean) = WAImport(sender)

        ' Restoring the unfiltered uri keeps the next call from appending a second '=' and
        ' timestamp to an already filtered value.
        OForm.XETag.SetAttribute(sender, "uri", uri)
        dgHeader.LeaveCell = True
        Me.Cursor = Cursors.Default
        Return True
    End Function
    Private Function GetClientes(sender As Galdenix.Button) As Boolean
        Me.Cursor = Cursors.WaitCursor
        If Not GetImportacoes(sender, True) Then
            Return False
        End If
        HGrade.Text = "Sincronizar Clientes(s)"
        Dim uri As String = OForm.XETag.Attribute(sender, "uri")
        Dim uriOriginal As String = uri
        ' The date in dtCliente is normalised to yyyy-MM-dd HH:mm:ss and written back, so
        ' ReplaceQueryPartWithControlValue puts it into the uri in that form.
        Dim filter As String = CDate(Me.Controls("Header").Controls("dtCliente").Text).ToString("yyyy-MM-dd HH:mm:ss")
        Me.Controls("Header").Controls("dtCliente").Text = filter
        Dim ctlKeysQuery As New List(Of Control)
        ctlKeysQuery.Add(Me.Controls("Header").Controls("dtCliente"))
        ' Each part of the uri enclosed in square brackets is replaced with a value from the
        ' listed control; the pattern captures the text up to the first closing bracket.
        BRARINORControls.ReplaceQueryPartWithControlValue(uri, "\[([^]]+)\]", ctlKeysQuery)
        ' Once the uri is built, the control goes back to a day-first display of the same date.
        Me.Controls("Header").Controls("dtCliente").Text = CDate(filter).ToString("dd-MM-yyyy HH:mm:ss")
        OForm.XETag.SetAttribute(sender, "uri", uri)
        Dim Result As Task(Of Boolean) = WAImport(sender)

        ' Restoring uriOriginal keeps the bracketed placeholders available, so the next sync can
        ' substitute a new date.
        OForm.XETag.SetAttribute(sender, "uri", uriOriginal)
        dgHeader.LeaveCell = True
        Me.Cursor = Cursors.Default
        Return True
    End Function
    Private Function PopClientes(response As String) As Task(Of Boolean)
        Dim Total As Boolean = True
        Dim sSQL As New StringBuilder(1024)
        ' The batch finds the client's ColaboradorNr by CNPJCPF and IERG. When it is found, the
        ' batch stamps IDWWW and DTWWW and returns the number; otherwise it returns a text
        ' message, and that is how the caller tells the cases apart.
        sSQL.AppendLine("Declare @ret as Decimal;")
        sSQL.AppendLine("Select @ret=co.ColaboradorNr From Cliente cl Inner Join Colaborador co On cl.ColaboradorNr=co.ColaboradorNr")
        sSQL.AppendLine("Where co.CNPJCPF=@CNPJCPF And co.IERG=@IERG")
        sSQL.AppendLine("If Not @ret Is null begin")
        sSQL.AppendLine("Update Cliente Set IDWWW=@IDWWW,DTWWW=@DTWWW Where ColaboradorNr=@ret")
        sSQL.AppendLine("Select @ret End")
        sSQL.AppendLine("Else Select 'Cliente não encontrado'")
        Dim wherePar As New List(Of SqlClient.SqlParameter)
        ' PVendaNr is read from the header once, and this same parameter object is reused for
        ' every row and for the final WEBAPI update.
        wherePar.Add(New SqlClient.SqlParameter("@PVendaNr", CDec(Me.Controls("Header").Controls("PVendaNr").Text)))

        Dim xeParams As New List(Of SqlClient.SqlParameter)
        ' This query is deferred, so it is re-run over FGrade's columns on every loop pass. It
        ' yields the indexes whose aliasins attribute names a SQL parameter; for example, a column
        ' with aliasins IDWWW feeds @IDWWW.
        Dim xeFldadds As IEnumerable(Of Integer) =
            From col As DataGridViewColumn In FGrade.Columns
            Where OGrid.XECol.Attribute(col, "aliasins") <> "" Select col.Index

        Dim objJSON As JArray = JArray.Parse(response)
        For Each obj As JToken In objJSON
            Dim row As DataRow = dtPesquisa.NewRow
            'identificar importação
            row("Importado") = False
            Dim values As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(obj.ToString)
            For Each key As String In values.Keys
                ' JSON keys with no matching column are dropped silently.
                If dtPesquisa.Columns.Contains(key) Then
                    row(key) = values(key)
                End If
            Next

            For Each idx As Integer In xeFldadds
                Dim col As String = FGrade.Columns(idx).Name
                Dim colins As String = OGrid.XECol.Attribute(FGrade.Columns(idx), "aliasins")
                ' The parameter takes the row's current value for that grid column, which was just
                ' filled from the JSON.
                xeParams.Add(New SqlClient.SqlParameter($"@{colins}", row(col)))
            Next

            Dim cmd As New SqlClient.SqlCommand With {
                        .CommandText = sSQL.ToString,
                        .Connection = ETL.[Global].SQLConnect
                    }
            Using cmd
                Try
                    cmd.Parameters.AddRange(wherePar.Concat(xeParams).ToArray)
                    Dim result As Object = cmd.ExecuteScalar
                    ' A numeric result means the client was found and updated; any other result is
                    ' the batch's message, which is shown in msg.
                    If OForm.Funcs.IsNumeric(CStr(result)) Then
                        row("Importado") = True
                    Else
                        row("msg") = result.ToString
                    End If
                Catch ex As Exception
                    row("msg") = "Erro ao atualizar"
                    DGCodes.BRARINORSaveLog($"{Me.Name}-PopClientes", row("msg"), ex.Message)
                Finally
                    ' Clearing detaches the reused @PVendaNr parameter, because a SqlParameter can
                    ' belong to only one command's collection at a time. It also empties xeParams
                    ' for the next element.
                    cmd.Parameters.Clear()
                    xeParams.Clear()
                End Try
            End Using
            dtPesquisa.Rows.Add(row)
        Next
        ChangedgHeaderBorder()
        AjustedgHeader()
        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        ' Counts the grid rows flagged as imported and compares that count with the value in the
        ' first header row's cnpj cell. Only on a match is the Mercos dtCliente stamp in WEBAPI
        ' for this PVendaNr moved to the current time.
        Dim cnt As Integer = Aggregate r As DataGridViewRow In FGrade.Rows Where CBool(r.Cells("Importado").Value) Into Count()
        If cnt = dgHeader.Rows(0).Cells("cnpj").Value Then
            Dim strSQL As String = "Update WEBAPI Set dtCliente=@dtCliente Where PVendaNr=@PVendaNr And Aplicacao='Mercos'"
            Dim cmd As New SqlClient.SqlCommand With {
                .CommandText = strSQL,
                .Connection = ETL.[Global].SQLConnect
            }
            ' The stamp is sent as a yyyyMMdd HH:mm:ss string.
            cmd.Parameters.AddWithValue("@dtCliente", Now.ToString("yyyyMMdd HH:mm:ss"))
            cmd.Parameters.AddWithValue("@PVendaNr", wherePar(0).Value)
            Using cmd
                cmd.ExecuteNonQuery()
            End Using
        End If
        Return Task.FromResult(Total)
    End Function

    Private Function PopProdutos(response As String) As Task(Of Boolean)
        Dim Total As Boolean = True
        ' Looks up the product by Codigo and, if it is found, stamps IDWWW and DTWWW on its
        ' ProdutoEmpresa row for the header's PVendaNr. As in PopClientes, a numeric return sets
        ' Importado and a text return goes to msg.
        Dim sSQL As String = "
Declare @ret as Decimal; Select @ret=ProdutoNr From Produto Where Codigo=@Codigo
 if not @ret is null begin
 Update ProdutoEmpresa Set IDWWW=@IDWWW,DTWWW=@DTWWW Where PVendaNr=@PVendaNr And ProdutoNr=@ret
 Select @ret
 end else Select 'Código não encontrado'"
        Dim wherePar As New List(Of SqlClient.SqlParameter)
        wherePar.Add(New SqlClient.SqlParameter("@PVendaNr", CDec(Me.Controls("Header").Controls("PVendaNr").Text)))

        Dim xeParams As New List(Of SqlClient.SqlParameter)
        Dim xeFldadds As IEnumerable(Of Integer) =
            From col As DataGridViewColumn In FGrade.Columns
            Where OGrid.XECol.Attribute(col, "aliasins") <> "" Select col.Index

        Dim objJSON As JArray = JArray.Parse(response)
        For Each obj As JToken In objJSON
            Dim row As DataRow = dtPesquisa.NewRow
            'identificar importação
            row("Importado") = False
            Dim values As Dictionary(Of String, Object) = JsonConvert.DeserializeObject(Of Dictionary(Of String, Object))(obj.ToString)
            For Each key As String In values.Keys
                If dtPesquisa.Columns.Contains(key) Then
                    row(key) = values(key)
                End If
            Next

            For Each idx As Integer In xeFldadds
                Dim col As String = FGrade.Columns(idx).Name
                Dim colins As String = OGrid.XECol.Attribute(FGrade.Columns(idx), "aliasins")
                xeParams.Add(New SqlClient.SqlParameter($"@{colins}", row(col)))
            Next

            Dim cmd As New SqlClient.SqlCommand With {
                        .CommandText = sSQL,
                        .Connection = ETL.[Global].SQLConnect
                    }
            Using cmd
                Try
                    cmd.Parameters.AddRange(wherePar.Concat(xeParams).ToArray)
                    Dim result As Object = cmd.ExecuteScalar
                    If OForm.Funcs.IsNumeric(CStr(result)) Then
                        row("Importado") = True
                    Else
                        row("msg") = result.ToString
                    End If
                Catch ex As Exception
                    row("msg") = "Erro ao atualizar"
                    DGCodes.BRARINORSaveLog($"{Me.Name}-PopProdutos", row("msg"), ex.Message)
                Finally
                    ' Parameters are cleared here for the same reason as in PopClientes, since the
                    ' @PVendaNr object is shared across the commands for every element.
                    cmd.Parameters.Clear()
                    xeParams.Clear()
                End Try
            End Using
            dtPesquisa.Rows.Add(row)
        Next
        ChangedgHeaderBorder()
        AjustedgHeader()
        OGrid.Funcs.SumRowsCols(dgHeader, dtPesquisa, clsPesquisa.rowtotal - 1)
        Return Task.FromResult(Total)
    End Function
#End Region

End Class
End Namespace
