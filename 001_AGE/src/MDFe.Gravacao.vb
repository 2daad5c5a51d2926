' Saves a new transport manifest (MDFe) and its dependent rows in one SQL Server transaction on
' the shared connection. InsertForm drives the save: it takes the next manifest number from a
' counter, then inserts the header and one row per document in dtDocs, then calls InsertUnidades,
' InsertGrids and InsertMunDescarga. It then updates each linked sales order and commits only if
' the last step reports affected rows. Most SQL parameters come from form controls chosen by
' OForm.Controls.SelectCtrls, so the MDFeNr control's text is shared state that must hold the new
' number before later parameters are built. calcTotais separately sums dtDocs into the summary
' fields of the dkNFe panel.
Imports System.Data.SqlClient

Partial Public Class MDFe
    Inherits System.Windows.Forms.Form

#Region "Funções MDF-e"
    ''' <summary>
    ''' Fills the cargo value, gross weight and document count from dtDocs with DataTable.Compute
    ''' and an empty filter, so every row counts; when dtDocs is empty nothing is written and the
    ''' fields keep whatever they showed before.
    ''' </summary>
    Private Sub calcTotais()
        Dim RowsCount As Integer = dtDocs.Rows.Count
        If RowsCount > 0 Then
            Dim dkNFe As Panel = Me.Controls("dkNFe")
            dkNFe.Controls("vCarga").Text = FormatNumber(dtDocs.Compute("Sum(VMercadoria)", ""), AGEDeclares.curDec.Total, useParensForNegativeNumbers:=TriState.False)
            dkNFe.Controls("qCarga").Text = FormatNumber(dtDocs.Compute("Sum(PesoBruto)", ""), AGEDeclares.curDec.Peso, useParensForNegativeNumbers:=TriState.False)
            dkNFe.Controls("qDocs").Text = FormatNumber(dtDocs.Compute("Count(ComprovanteNr)", ""), 0, useParensForNegativeNumbers:=TriState.False)
        End If
    End Sub
    Private Function KeyWhere(Pars As List(Of SqlParameter)) As String
        Dim Where As String = " Where "
        Dim cTudo As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"g-"})
        DBSQL.Funcs.CtrlsParameters(cTudo, Pars, False)
        For Each cCtrl As Control In cTudo
            Where &= OForm.XETag.AliasIns(cCtrl) & "=@" & cCtrl.Name & " And "
        Next
        Where = Where.Substring(0, Where.Length - " And ".Length)
        Return Where
    End Function
    ''' <summary>
    ''' Puts the current user number into the user fields and the current time, to the millisecond,
    ''' into the timestamp fields as each control's "defaultvalue" attribute.
    ''' </summary>
    Private Sub SetUSer()
        For Each Field As String In {"UsuarioNr", "UserCad", "UserAlt"}
            OForm.XETag.SetAttribute(Me.Controls(Field), "defaultvalue", ETL.Global.keyUserNr.ToString)
        Next
        For Each Field As String In {"Cadastrado", "Atualizado"}
            OForm.XETag.SetAttribute(Me.Controls(Field), "defaultvalue", Now.ToString("dd/MM/yyyy HH:mm:ss.fff"))
        Next
    End Sub
    Private Function InitInsert(Pars As List(Of SqlParameter)) As String()
        Dim Sql1 As String = "Insert Into MDFe("
        Dim Sql2 As String = ") Values("
        Dim cTudo As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"md-", "md+", "u-"})
        DBSQL.Funcs.CtrlsParameters(cTudo, Pars, False)
        For Each cCtrl As Control In cTudo
            Sql1 &= OForm.XETag.AliasIns(cCtrl) & ","
            Sql2 &= "@" & cCtrl.Name & ","
        Next
        Sql1 = Sql1.TrimEnd(",")
        Sql2 = Sql2.Trim(",") & ")"
        Return New String() {Sql1, Sql2}
    End Function
    ''' <summary>
    ''' Returns True only when the last step to run left Linhas above zero. On any failure the
    ''' transaction is rolled back, the MDFeNr control is emptied and the error is shown to the
    ''' user.
    ''' </summary>
    Private Function InsertForm() As Boolean
        ' With no usable connection it returns False before any message or cursor change.
        If Not DBSQL.Funcs.CheckConnect() Then Return False
        ' Linhas carries the affected-row count that gates each next step, Erro the message for
        ' the user and Log the exception text for the log.
        Dim rCont As (Linhas As Integer, Erro As String, Log As String) = (0, "", "")
        Cursor.Current = Cursors.WaitCursor
        Noticia.Clear()
        Dim PComm As New List(Of SqlParameter)
        Dim Sqls As String() = InitInsert(PComm)
        Dim ct As Control
        'Criar Contador
        ct = Me.Controls("MDFeNr")
        Dim PCont As New List(Of SqlParameter)
        ' The counter runs inside Trans below, so any rollback also undoes the increment;
        ' @Contador is read back after it as the new manifest number.
        Dim sCont As String = DBSQL.Funcs.CreateParamContadores(
            {"@PVendaNr", "@Serie", "@Doc", "@Contar", "@Contador"},
            {OForm.Funcs.DBNumber(Me.Controls("PVendaNr")), Me.Controls("Serie").Text, "MDFeNr", 1, 0},
            PCont)
        'Executar Inserts
        Using Trans As SqlTransaction = ETL.Global.SQLConnect.BeginTransaction()
            ' Every command in the save, including this counter command, shares Trans, so one
            ' Rollback undoes all of them together.
            Using cmdCont As New SqlCommand With {
                                        .CommandText = sCont,
                                        .Connection = ETL.Global.SQLConnect,
                                        .Transaction = Trans}
                Try
                    'Contador
                    cmdCont.Parameters.AddRange(PCont.ToArray)
                    cmdCont.ExecuteNonQuery()
                    Me.Controls("MDFeNr").Text = cmdCont.Parameters("@Contador").Value.ToString
                    ' PComm was filled by InitInsert, before the counter ran, so @MDFeNr still holds the
                    ' old control value until it is overwritten here with the new number.
                    PComm.Select(Function(C) C).Where(Function(X) X.ParameterName = "@MDFeNr").FirstOrDefault.Value = OForm.Funcs.DBNumber(Me.Controls("MDFeNr"))
                    'MDFe
                    Using cmd As New SqlCommand With {.CommandText = Sqls(0) & Sqls(1), .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                        ' Zero rows here sets Erro and skips every later step; Linhas stays 0,
                        ' which leads to the rollback further down.
                        cmd.Parameters.AddRange(PComm.ToArray)
                        rCont.Linhas = cmd.ExecuteNonQuery
                        If rCont.Linhas = 0 Then
                            rCont.Erro = "Não foi possível Inserir MDFe."
                        Else
                            'NFe
                            Dim SqlNFe As String = "Insert Into MDFeDocs(PVendaNr,Serie,MDFeNr,Item,ChaveAcesso,indReentrega) Values(@PVendaNr,@Serie,@MDFeNr,@ItemDoc,@ComprovanteChave,@Entregue)"
                            Dim PCommN As New List(Of SqlParameter)
                            ' KeyWhere is called only for the parameters it adds, and its string
                            ' is dropped. Because it runs after the counter, its @MDFeNr already
                            ' carries the new number.
                            KeyWhere(PCommN)
                            For Each dr As DataRow In dtDocs.Rows
                                Dim PCommitN As New List(Of SqlParameter)
                                PCommitN.Add(New SqlParameter("@ItemDoc", dr("ItemDoc")))
                                PCommitN.Add(New SqlParameter("@ComprovanteChave", dr("ComprovanteChave")))
                                ' The Entregue value is converted to an integer before it is
                                ' stored as indReentrega.
                                PCommitN.Add(New SqlParameter("@Entregue", Convert.ToInt32(dr.Item("Entregue"))))
                                Using cmdN As New SqlCommand With {.CommandText = SqlNFe, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                                    Try
                                        cmdN.Parameters.AddRange(PCommN.Concat(PCommitN).ToArray)
                                        rCont.Linhas = cmdN.ExecuteNonQuery
                                        If rCont.Linhas = 0 Then rCont.Erro = "Não foi possível gravar Comprovante: " & dr("ComprovanteChave").ToString
                                    Catch ex As Exception
                                        ' An exception on one document is turned into Linhas = 0
                                        ' so that the check after the Using block ends the loop.
                                        rCont.Linhas = 0
                                        rCont.Log = ex.Message
                                        rCont.Erro = "Não foi possível gravar Comprovante: " & dr("ComprovanteChave").ToString
                                    End Try
                                    ' PCommN's parameter objects are reused for every row, and an
                                    ' SqlParameter can belong to only one command at a time, so
                                    ' clearing the collection frees them for the next command.
                                    cmdN.Parameters.Clear()
                                    PCommitN.Clear()
                                End Using
                                ' The first document that fails ends the loop; Linhas = 0 leads to
                                ' the rollback below.
                                If rCont.Linhas = 0 Then Exit For
                            Next
                            ' Each step below replaces rCont, so only the last step that runs
                            ' decides whether the save goes on to commit.
                            If rCont.Linhas > 0 Then
                                ' InsertUnidades returns the count of its last command. If no tree
                                ' node has children it returns (0, "", ""), and since only Erro is
                                ' tested here the grids still run and replace that result.
                                rCont = InsertUnidades(Trans)
                                If rCont.Erro = "" Then
                                    'Grids
                                    rCont = InsertGrids(Trans, {"fgCarregamento",
                                        "fgPercurso",
                                        "fgContratantes",
                                        "fgciot",
                                        "fgCondutores",
                                        "fgReboques",
                                        "fgPedagios",
                                        "fgSeguros",
                                        "fgLacres"})
                                    ' The grids result is judged by Linhas; InsertMunDescarga's
                                    ' result then decides alone whether the orders get updated.
                                    If rCont.Linhas > 0 Then
                                        rCont = InsertMunDescarga(Trans)
                                    End If
                                End If

                            End If
                        End If
                    End Using
                Catch ex As Exception
                    ' Any exception not handled inside a step, from the counter, the header insert
                    ' or the called helpers, ends up here with Linhas = 0 and forces the rollback.
                    rCont.Linhas = 0
                    rCont.Log = ex.Message
                    rCont.Erro = "Não foi possível Inserir MDFe."
                End Try
                If rCont.Linhas > 0 Then
                    Dim PUp As New List(Of SqlParameter)
                    ' This runs after the counter has set the MDFeNr control, so the parameters built here
                    ' carry the new manifest number.
                    Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, {".pv."})
                    DBSQL.Funcs.CtrlsParameters(ctrls, PUp, False)
                    ' @Serie is the manifest series from the form controls, so each order's own
                    ' series goes in @PedidoSerie. Every order in dtDocs is marked Entregue = -1
                    ' and linked to this manifest number, transporter and vehicle plate.
                    Dim SqlUPV As String = "UPDate PedidoVenda Set SerieMDFe=@Serie,MDFeNr=@MDFeNr,Entregue=-1,TransportadoraNr=@TransportadoraNr,ChapaVeiculo=@ChapaVeiculo Where PVendaNr=@PVendaNr And Serie=@PedidoSerie And PedidoNr=@PedidoNr"
                    For Each dr As DataRow In dtDocs.Rows
                        Dim PCommit As New List(Of SqlParameter)
                        PCommit.Add(New SqlParameter("@PedidoSerie", dr("Serie")))
                        PCommit.Add(New SqlParameter("@PedidoNr", dr("PedidoNr")))
                        Using cmd As New SqlCommand With {.CommandText = SqlUPV, .Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                            Try
                                cmd.Parameters.AddRange(PUp.Concat(PCommit).ToArray)
                                rCont.Linhas = cmd.ExecuteNonQuery
                                If rCont.Linhas = 0 Then
                                    rCont.Erro = "Não foi possível atualizar Pedido: " & dr("PedidoNr").ToString
                                    ' A missing order counts as a failure; leaving here keeps
                                    ' Linhas at 0, so the whole manifest is rolled back.
                                    Exit For
                                End If
                            Catch ex As Exception
                                rCont.Linhas = 0
                                rCont.Log = ex.Message
                                rCont.Erro = "Não foi possível atualizar Pedido: " & dr("PedidoNr").ToString
                                Exit For
                            End Try
                            ' PUp is shared by every order's command, so its parameters must be
                            ' released before the next row adds them again.
                            cmd.Parameters.Clear()
                            PCommit.Clear()
                        End Using
                    Next
                    If rCont.Linhas > 0 Then
                        ' Committing is the only path on which the counter increment and the new
                        ' manifest number are kept.
                        Trans.Commit()
                    Else
                        Trans.Rollback()
                        ' The counter increment was rolled back with everything else, so the
                        ' number shown would no longer be reserved.
                        Me.Controls("MDFeNr").Text = ""
                    End If
                Else
                    Trans.Rollback()
                    Me.Controls("MDFeNr").Text = ""
                End If
            End Using
        End Using
        ' The message is shown only after the transaction and its commands are disposed, so no
        ' dialog waits while the transaction is open.
        If rCont.Erro <> "" Then MessageBox.Show(rCont.Erro, Me.Text)
        ' The log is written only when an exception was caught, since Log is set only in the Catch
        ' blocks.
        If rCont.Log <> "" Then DGCodes.AGESaveLog("MDFe-InsertForm", rCont.Erro, rCont.Log)
        Cursor.Current = Cursors.Default
        Return rCont.Linhas > 0
    End Function
    ''' <summary>
    ''' Walks TVUnidades, where each top node is a document, its children are transport units and
    ''' their children are cargo units; each node's Tag holds XML with the values. Items are
    ''' numbered in tree order from 1 and written with an insert-or-update batch, then higher
    ''' numbers left from earlier saves are deleted. The first failure stops the walk and the result
    ''' goes back to InsertForm.
    ''' </summary>
    Private Function InsertUnidades(Trans As SqlTransaction) As (Linhas As Integer, Erro As String, Log As String)
        Dim rCont As (Linhas As Integer, Erro As String, Log As String) = (0, "", "")
        ' PComm holds the manifest key parameters, built the same way KeyWhere builds them, and is
        ' added to every command below.
        Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"g-"})
        Dim PComm As New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctrls, PComm, False)
        Dim SqlIuT As String = "Insert Into MDFeUnidTransp(PVendaNr,Serie,MDFeNr,ItemDoc,Item,tpUnidTransp,idUnidTransp,"
        Dim SqlSuT As String = "@PVendaNr,@Serie,@MDFeNr,@ItemDoc,@Item,@tpUnidTransp,@idUnidTransp,"
        Dim SqlIuC As String = "Insert Into MDFeUnidCarga(PVendaNr,Serie,MDFeNr,ItemDoc,ItemTransp,Item,tpUnidCarga,idUnidCarga,"
        Dim SqlSuC As String = "@PVendaNr,@Serie,@MDFeNr,@ItemDoc,@ItemTransp,@Item,@tpUnidCarga,@idUnidCarga,"
        Dim SqlLP1 As String = " Where PVendaNr=@PVendaNr And Serie=@Serie And MDFeNr=@MDFeNr"
        Dim SqlLP2T As String = " And ItemDoc=@ItemDoc And Item=@Item"
        Dim SqlLP3T As String = " And ItemDoc=@ItemDoc And ItemTransp=@ItemTransp And Item=@Item"
        Dim SqlULP As String = "Lacre1,Lacre2,Lacre3,Lacre4,Lacre5,Lacre6,Lacre7,Lacre8,Lacre9,Lacre10) Values("
        Dim SqlSLP As String = "@Lacre1,@Lacre2,@Lacre3,@Lacre4,@Lacre5,@Lacre6,@Lacre7,@Lacre8,@Lacre9,@Lacre10)"
        Dim SqlUuT As String = "UPDate MDFeUnidTransp Set tpUnidTransp=@tpUnidTransp,idUnidTransp=@idUnidTransp,"
        Dim SqlUuC As String = "UPDate MDFeUnidCarga Set tpUnidCarga=@tpUnidCarga,idUnidCarga=@idUnidCarga,"
        Dim SqlSLU As String = "Lacre1=@Lacre1,Lacre2=@Lacre2,Lacre3=@Lacre3,Lacre4=@Lacre4,Lacre5=@Lacre5,Lacre6=@Lacre6,Lacre7=@Lacre7,Lacre8=@Lacre8,Lacre9=@Lacre9,Lacre10=@Lacre10"
        Dim PCommT As New List(Of SqlParameter)
        Dim PCommC As New List(Of SqlParameter)
        Dim PCommL As New List(Of SqlParameter)
        ' The batch looks up the unit by key and item, inserts it when no row exists and updates
        ' it otherwise. ExecuteNonQuery counts the rows touched by that INSERT or UPDATE, so an
        ' existing Item 1 gives an update and a count of 1. The closing Select result is never
        ' read.
        Dim sIsUnidT As String = "Declare @ret as Int;"
        sIsUnidT &= vbCr & "Select @ret=Item From MDFeUnidTransp" & SqlLP1 & SqlLP2T
        sIsUnidT &= vbCr & "if @ret Is null begin " & vbCr & SqlIuT & SqlULP & SqlSuT & SqlSLP
        sIsUnidT &= vbCr & " Select @@ROWCOUNT ret end"
        sIsUnidT &= " else begin " & vbCr & SqlUuT & SqlSLU & SqlLP1 & SqlLP2T
        sIsUnidT &= vbCr & " Select @@ROWCOUNT ret end"
        Dim sIsUnidC As String = "Declare @ret as Int;"
        sIsUnidC &= vbCr & "Select @ret=Item From MDFeUnidCarga" & SqlLP1 & SqlLP3T
        sIsUnidC &= vbCr & "if @ret Is null begin " & vbCr & SqlIuC & SqlULP & SqlSuC & SqlSLP
        sIsUnidC &= vbCr & " Select @@ROWCOUNT ret end"
        sIsUnidC &= " else begin " & vbCr & SqlUuC & SqlSLU & SqlLP1 & SqlLP3T
        sIsUnidC &= vbCr & " Select @@ROWCOUNT ret end"
        For Each uUni As TreeNode In TVUnidades.Nodes
            ' Only nodes with children reach the saving branch.
            If uUni.GetNodeCount(True) = 0 Then
                Dim xUnid As New XElement(XElement.Parse(uUni.Tag))
                Dim sDel = "Delete From MDFeUnidCarga" & SqlLP1 & " And ItemDoc=" & xUnid.Attribute("ItemDoc").Value & vbCr &
                    "Delete From MDFeUnidTransp" & SqlLP1 & " And ItemDoc=" & xUnid.Attribute("ItemDoc").Value
            Else
                ' UniT numbers transport units per document and becomes their @Item, and later
                ' @ItemTransp for their cargo units.
                Dim UniT As Integer = 1
                ' Uni records which level was last worked on, so an error message names where the
                ' save stopped.
                Dim Uni As String = "MDFe Unidades"
                Using cmd As New SqlCommand With {.Connection = ETL.Global.SQLConnect, .Transaction = Trans}
                    Try
                        For Each uTra As TreeNode In uUni.Nodes
                            Uni = "Unidade de Transporte"
                            cmd.CommandText = sIsUnidT
                            Dim xTran As New XElement(XElement.Parse(uTra.Tag))
                            'Transportadoras
                            PCommT.Add(New SqlParameter("@ItemDoc", CInt(xTran.Attribute("ItemDoc").Value)))
                            PCommT.Add(New SqlParameter("@Item", UniT))
                            PCommT.Add(New SqlParameter("@tpUnidTransp", CInt(xTran.Attribute("tpUnidTransp").Value)))
                            PCommT.Add(New SqlParameter("@idUnidTransp", xTran.Attribute("idUnidTransp").Value))
                            For Each Lacre As String In {"Lacre1", "Lacre2", "Lacre3", "Lacre4", "Lacre5", "Lacre6", "Lacre7", "Lacre8", "Lacre9", "Lacre10"}
                                ' Every node's XML must carry all ten Lacre attributes; a missing
                                ' one makes Attribute return Nothing, and the exception from
                                ' .Value is caught below as a failed save.
                                PCommT.Add(New SqlParameter("@" & Lacre, xTran.Attribute(Lacre).Value))
                            Next
                            cmd.Parameters.AddRange(PComm.Concat(PCommT).Concat(PCommL).ToArray)
                            rCont.Linhas = cmd.ExecuteNonQuery
                            ' PComm is reused by the next command on this same cmd, so the
                            ' parameters are released here straight after each execution.
                            cmd.Parameters.Clear()
                            If rCont.Linhas = 0 Then
                                rCont.Erro = Uni & vbCr & "Não foi possível efetuar gravação."
                                Exit For
                            Else
                                ' Cargo numbering restarts at 1 for each transport unit.
                                Dim UniC As Integer = 1
                                For Each uUnidC As TreeNode In uTra.Nodes
                                    Uni = "Unidade de Carga"
                                    Dim xUnidC As New XElement(XElement.Parse(uUnidC.Tag))
                                    PCommC.Add(New SqlParameter("@ItemDoc", CInt(xUnidC.Attribute("ItemDoc").Value)))
                                    PCommC.Add(New SqlParameter("@ItemTransp", UniT))
                                    PCommC.Add(New SqlParameter("@Item", UniC))
                                    PCommC.Add(New SqlParameter("@tpUnidCarga", CInt(xUnidC.Attribute("tpUnidCarga").Value)))
                                    PCommC.Add(New SqlParameter("@idUnidCarga", xUnidC.Attribute("idUnidCarga").Value))
                                    For Each Lacre As String In {"Lacre1", "Lacre2", "Lacre3", "Lacre4", "Lacre5", "Lacre6", "Lacre7", "Lacre8", "Lacre9", "Lacre10"}
                                        PCommC.Add(New SqlParameter("@" & Lacre, xUnidC.Attribute(Lacre).Value))
                                    Next
                                    cmd.CommandText = sIsUnidC
                                    cmd.Parameters.AddRange(PComm.Concat(PCommC).Concat(PCommL).ToArray)
                                    rCont.Linhas = cmd.ExecuteNonQuery
                                    cmd.Parameters.Clear()
                                    ' PCommC is emptied per cargo unit, and PCommT only once per
                                    ' transport unit further down, so neither list carries
                                    ' parameters into the next item.
                                    PCommC.Clear()
                                    If rCont.Linhas = 0 Then
                                        rCont.Erro = Uni & vbCr & "Não foi possível efetuar gravação."
                                        Exit For
                                    Else
                                        UniC += 1
                                    End If
                                Next
                                If rCont.Erro = "" Then
                                    ' UniC is one past the last cargo unit saved: if the tree now
                                    ' has 2 cargo units and the table had 4, UniC is 3 and rows 3
                                    ' and 4 are deleted. The values joined into the SQL are
                                    ' integers from CInt.
                                    Dim sDels As String = "Delete From MDFeUnidCarga" & WPKMDFe() & " And ItemDoc=" & CInt(xTran.Attribute("ItemDoc").Value) & " And ItemTransp=" & UniT & " And Item>=" & UniC
                                    cmd.CommandText = sDels
                                    cmd.ExecuteNonQuery()
                                End If
                            End If
                            UniT += 1
                            PCommT.Clear()
                            If rCont.Erro <> "" Then
                                Exit For
                            End If
                        Next
                        If rCont.Erro = "" Then
                            Dim xDoc As New XElement(XElement.Parse(uUni.Tag))
                            ' The same trim for transport units of this document: after saving n
                            ' units UniT is n+1, so any rows numbered n+1 or more are removed.
                            Dim sDelT As String = "Delete From MDFeUnidTransp" & WPKMDFe() & " And ItemDoc=" & CInt(xDoc.Attribute("ItemDoc").Value) & " And Item>=" & UniT
                            cmd.CommandText = sDelT
                            cmd.ExecuteNonQuery()
                        End If
                    Catch ex As Exception
                        ' The exception leaves Erro set, which stops the outer loop and makes
                        ' InsertForm skip the grids and roll back.
                        rCont.Linhas = 0
                        rCont.Log = ex.Message
                        rCont.Erro = Uni & vbCr & "Não foi possível efetuar gravação."
                    End Try
                End Using
            End If
            If rCont.Erro <> "" Then
                Exit For
            End If
        Next
        ' Linhas is the count of the last insert or update that ran, which is what InsertForm
        ' tests after it.
        Return rCont
    End Function
#End Region
End Class
