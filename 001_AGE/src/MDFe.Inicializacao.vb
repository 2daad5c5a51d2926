' Sets up the MDF-e form's grids and status fields and adds an order's invoice to the document
' grid. SetComps checks the database connection and the grid layout XML file, builds the main
' document grid and the auxiliary grids, reads the MDF-e version pair, sets the environment type
' and loads access rights. InsertPedido loads an order through GetTable and appends it to dtDocs
' with the next ItemDoc number. When an MDF-e number already exists, it inserts the MDFeDocs row
' and updates PedidoVenda inside one transaction. On success totals are recalculated and a tree
' node is added; on failure the transaction is rolled back and the row is removed.
Imports System.Xml.Serialization
Imports System.IO
Imports CButtonLib
Imports FragLabel
Imports FragButton
Imports FragsCheck
Imports FragsComps
Imports FenvaRa
Imports System.Xml.Linq
Imports Microsoft.VisualBasic.FileIO
Imports System.ServiceModel
Imports AGE.QSQL
Imports MeGrid
Imports AgLibrary
Imports Aplicacao = AGE.AGEDeclares.EPC
Imports DButtonLib

Partial Public Class MDFe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns False as soon as the connection check fails or GRMDFeDocs.xml is absent, so no grid
    ''' is built in either case.
    ''' </summary>
    Private Function SetComps() As Boolean
        Dim lRet As Boolean = DBSQL.Funcs.CheckConnect()
        If lRet Then
            Dim sFile As String
            Dim sPath As String

            sPath = Application.StartupPath + "\XML\"
            sFile = "GRMDFeDocs.xml"
            If Not File.Exists(sPath + sFile) Then
                MessageBox.Show("Não foi possivel localizar o arquivo:" + vbCr + sFile, "MDF-e", MessageBoxButtons.OK)
                lRet = False
                Return lRet
            End If
            If lRet Then
                InitGrade()
                ' Each name must match a control somewhere in the form's control tree whose Tag
                ' holds grid XML, because Find searches recursively and the Tag is parsed without
                ' a check.
                InitCarregamento({"fgCarregamento", "fgPercurso", "fgContratantes", "fgciot", "fgCondutores", "fgReboques", "fgPedagios", "fgSeguros", "fgLacres"})
                ' EXECSQL returns the row's fields joined by tabs, so splitting on vbTab must give
                ' at least two parts for the two assignments below.
                Dim sVersao As String = AUTIOSQL.EXECSQL("Select Top 1 VersaoMDFe,VersaoManualMDFe from DocsEConfig", Nothing, "")
                Dim aVersoes As String() = sVersao.Split(vbTab)

                Controls("VersaoMDFe").Text = aVersoes(0)
                Controls("VersaoManualMDFe").Text = aVersoes(1)
                ' In the MDF-e schema tpAmb 1 means production and 2 means homologation, so runs
                ' under the debugger are marked as homologation.
                If Debugger.IsAttached Then
                    Controls("tpAmb").Text = 2
                Else
                    Controls("tpAmb").Text = 1
                End If
                SetInsStatus()
                Dim oAcesso As New QSQL.UserApl
                oAcesso.GetAcesso(AGEClass.APLcls.APLNr, Name, EPC.UserNr, clsAcesso)
            End If
        End If
        Return lRet
    End Function
    ''' <summary>
    ''' Stores the two status codes as "100,150" with a comma, while InsertPedido writes AddStatus
    ''' as "100.150" with a period.
    ''' </summary>
    Private Sub SetInsStatus()
        Controls("InStatus").Text = 100 & "," & 150
    End Sub
    ''' <summary>
    ''' For each grid, parses its Tag XML and takes the sibling controls whose relation matches the
    ''' notifyrelation attribute. Adds one column per control with its caption and a value type of
    ''' "System." plus kbtype, so kbtype "String" gives System.String. Then applies the Columns
    ''' element and adds the number of empty rows given by rows.
    ''' </summary>
    Private Sub InitCarregamento(aGrade() As String)
        For Each Grade In aGrade
            Dim FGrade As Control = Me.Controls.Find(Grade, True).FirstOrDefault
            Dim oXEGrid As XElement = XElement.Parse(FGrade.Tag.ToString)
            Dim aCols As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(FGrade.Parent.Controls.OfType(Of Control), "relation", False, {oXEGrid.@notifyrelation})
            With CType(FGrade, Grid)
                .EnterLeave = False
                For Each Col As Control In aCols
                    .Columns.Add(Col.Name, OForm.XETag.Attribute(Col, "caption"))
                    .Columns(Col.Name).HeaderCell.Tag = Col.Tag
                    .Columns(Col.Name).ValueType = Type.GetType("System." & OForm.XETag.Attribute(Col, "kbtype"))
                Next
                OGrid.Funcs.XEColumns(CType(FGrade, Grid), oXEGrid.Element("Columns"), 0, 0)
                Dim nRows As Integer = oXEGrid.@rows
                .Rows.Add(nRows)
            End With
        Next
    End Sub
    ''' <summary>
    ''' The result depends only on nStatus: False when it is 100, True for any other value.
    ''' </summary>
    Private Function ReleaseEntregue(ByVal sender As DataGridViewRow) As Boolean
        Dim dkNFe As Control = Controls("dkNFe")
        Select Case nStatus
            Case 100
                Return False
        End Select
        Return True
    End Function
    ''' <summary>
    ''' AutoGenerateColumns is False, so the visible columns come only from the grmdfedocs layout
    ''' applied by XERowColumns, not from dtDocs' schema.
    ''' </summary>
    Private Sub InitGrade()
        FGrade.EnterLeave = False
        GetTable(FGrade, dtDocs, New List(Of DataRow), "Get")
        With FGrade
            .DataSource = dtDocs
            .AutoGenerateColumns = False
            OGrid.Funcs.XERowColumns(FGrade, "grmdfedocs", 0, 0)
        End With
    End Sub
    ''' <summary>
    ''' aColsResize holds alternating column names and widths. Each width is reduced by the vertical
    ''' scrollbar's width only while it is visible: width 200 with a visible 17-pixel bar gives 183,
    ''' and an invisible bar gives 200 because Convert.ToInt32(False) is 0. The grid must contain
    ''' exactly one VScrollBar child.
    ''' </summary>
    Private Sub ResizeCols(ByVal dg As DataGridView)
        Dim sbPedidos As VScrollBar = dg.Controls.OfType(Of VScrollBar)().SingleOrDefault
        Dim nSb As Integer = sbPedidos.Width * Convert.ToInt32(sbPedidos.Visible)
        For i As Integer = 0 To aColsResize.Length - 1 Step 2
            dg.Columns(aColsResize(i)).Width = Convert.ToInt32(aColsResize(i + 1)) - nSb
        Next

    End Sub
    ''' <summary>
    ''' Fills only an empty box, as day, month and four-digit year with no separators, so day 5 of
    ''' month 3 starts with "0503".
    ''' </summary>
    Private Sub SetNowText(sender As TextBox)
        If sender.Text = "" Then
            sender.Text = Now.ToString("ddMMyyyy")
        End If
    End Sub
    ''' <summary>
    ''' Uses the 24-hour clock without a separator, so 14:07 gives "1407".
    ''' </summary>
    Private Sub SetHourText(sender As TextBox)
        If sender.Text = "" Then
            sender.Text = Now.ToString("HHmm")
        End If
    End Sub
    ''' <summary>
    ''' Because lRet is True, the first Case whose expression is True runs. An empty trip start
    ''' passes with no comparison. Otherwise a departure later than the trip start shows a notice
    ''' and returns False. CDate parses both texts with the current culture.
    ''' </summary>
    Private Function PosNFSaida(sender As Control) As Boolean
        Noticia.Clear()
        Dim lRet As Boolean = True
        Dim dtIniViagem As Control = Controls.Find("dtIniViagem", True).FirstOrDefault
        Select Case lRet
            Case dtIniViagem.Text = ""
                Return lRet
            Case CDate(sender.Text) > CDate(dtIniViagem.Text)
                ShowNoticia(sender, "Saída deve ser menor/igual Inicío Viagem")
                lRet = False
        End Select
        Return lRet
    End Function
    ''' <summary>
    ''' Clears pending notices and returns True whatever NFSaida holds.
    ''' </summary>
    Private Function PosIniViagem(sender As Control) As Boolean
        Noticia.Clear()
        Dim NFSaida As Control = Controls.Find("NFSaida", True).FirstOrDefault
        Select Case True
            Case NFSaida.Text = ""

        End Select
        Return True
    End Function
    ''' <summary>
    ''' Always returns True; lRet only records whether the order was found and stored. The checks
    ''' run in order: series, order number, then connection.
    ''' </summary>
    Private Function InsertPedido(sender As Galdenix.Button) As Boolean
        Dim lRet As Boolean = False
        With CType(sender.Parent, Panel)
            Select Case True
                Case .Controls("AddSerie").Text = ""
                    MessageBox.Show("Necessário informar Série.", Me.Text)
                Case .Controls("AddPedidoNr").Text = ""
                    MessageBox.Show("Necessário informar Pedido.", Me.Text)
                ' Without a connection nothing more happens, and the entry fields keep their
                ' values because clearing happens only in Case Else.
                Case Not DBSQL.Funcs.CheckConnect()
                Case Else
                    Controls("dkFinalizar").Controls("AddStatus").Text = 100 & "." & 150
                    Dim dtLoadPed As New DataTable
                    GetTable(sender, dtLoadPed, New List(Of DataRow), "Get")
                    lRet = Not dtLoadPed Is Nothing AndAlso dtLoadPed.Rows.Count > 0
                    If lRet Then
                        ' Matches the invoice already in the grid by series and number. Series "1"
                        ' and number 250 give "ComprovanteSerie='1' And ComprovanteNr=" followed
                        ' by DBNumber's form of 250.
                        Dim sFilter As String = "ComprovanteSerie='" & dtLoadPed.Rows(0)("ComprovanteSerie") & "'" & " And ComprovanteNr=" & Aplicacao.DBNumber(dtLoadPed.Rows(0)("ComprovanteNr"))
                        Dim dr1 As DataRow = dtDocs.Select(sFilter).FirstOrDefault
                        If dr1 Is Nothing Then
                            Dim nMaxItem As Integer = 0
                            If dtDocs.Rows.Count > 0 Then
                                ' The next ItemDoc is the current maximum plus one: items 1, 2 and
                                ' 5 give 6, and an empty table gives 1.
                                nMaxItem = dtDocs.Rows.OfType(Of DataRow).Max(Function(row) row("ItemDoc"))
                            End If
                            dtLoadPed.Rows(0)("ItemDoc") = nMaxItem + 1
                            ' LoadDataRow with True adds the row in an accepted state. The code
                            ' then takes the grid's last row as the bound row for the new record.
                            dtDocs.LoadDataRow(dtLoadPed.Rows(0).ItemArray, True)
                            Dim gridRow As DataGridViewRow = FGrade.Rows(FGrade.Rows.Count - 1)
                            Dim dr As DataRow = DirectCast(gridRow.DataBoundItem, DataRowView).Row
                            ' While the MDF-e has no number yet, the order is kept only in memory
                            ' and in the tree; otherwise it is written to the database at once.
                            If Controls("MDFENr").Text = "" Then
                                calcTotais()
                                InsertNodePedido(dr)
                            Else
                                Dim aParms As New List(Of SqlClient.SqlParameter)
                                Dim sFields As String = "Insert Into MDFeDocs("
                                Dim sValues As String = ") Values("
                                ' Header fields come from controls marked insert with the g-
                                ' prefix; grid fields come from columns marked md- or md+. Each
                                ' column's alias is the field name and its column name is the
                                ' parameter name.
                                Dim ctrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "insert", False, {"g-"})
                                DBSQL.Funcs.CtrlsParameters(ctrls, aParms, False)
                                For Each ctrl In ctrls
                                    sFields = sFields & ctrl.Name & ","
                                    sValues &= "@" & ctrl.Name & ","
                                Next
                                Dim Cols As IEnumerable(Of DataGridViewColumn) = OGrid.Funcs.SelectCols(FGrade, "insert", {"md-", "md+"})
                                For Each Col In Cols
                                    Dim sAlias As String = OGrid.XECol.AliasIns(Col)
                                    aParms.Add(New SqlClient.SqlParameter("@" & Col.Name, dr(Col.Name)))
                                    sFields &= sAlias & ","
                                    sValues &= "@" & Col.Name & ","
                                Next
                                ' Removes the trailing commas, giving text such as "Insert Into
                                ' MDFeDocs(A,B) Values(@A,@B)".
                                sFields = sFields.TrimEnd(",")
                                sValues = sValues.Trim(",") & ")"
                                Dim nRowAfec As Integer = 0
                                Dim sMsg As String = ""
                                ' Both commands enlist in this one transaction on the shared
                                ' connection, so the document row and the order update are
                                ' committed or undone together.
                                Using cnt As SqlClient.SqlTransaction = ETL.Global.SQLConnect.BeginTransaction
                                    Dim oCmd As New SqlClient.SqlCommand With
                                            {
                                                .CommandText = sFields & sValues,
                                                .Connection = ETL.Global.SQLConnect,
                                                .Transaction = cnt
                                            }
                                    Using cmd = oCmd
                                        Try
                                            cmd.Parameters.AddRange(aParms.ToArray)
                                            nRowAfec = CInt(cmd.ExecuteNonQuery)
                                            ' A zero count jumps past the order update and leaves
                                            ' nRowAfec at 0, which leads to the rollback branch.
                                            If nRowAfec = 0 Then
                                                sMsg = "Não foi possível Inserir Pedido no MDFe."
                                                GoTo Rollback
                                            End If
                                            Dim aParmsPed As New List(Of SqlClient.SqlParameter)
                                            Dim ctlsPed As New List(Of Control) From {Controls("Serie"), Controls("MDFeNr"),
                                                        Controls("TransportadoraNr"), Controls("ChapaVeiculo"), .Controls("AddSerie"),
                                                        .Controls("AddPedidoNr")}
                                            DBSQL.Funcs.CtrlsParameters(ctlsPed, aParmsPed, False)
                                            ' Links the order to this MDF-e's series and number,
                                            ' carrier and vehicle plate, and sets Entregue to -1,
                                            ' matching on the entered series and order number.
                                            Dim sQuery As String = "UPDate PedidoVenda Set SerieMDFe=@Serie,MDFeNr=@MDFeNr,TransportadoraNr=@TransportadoraNr," &
                                                        "ChapaVeiculo=@ChapaVeiculo,Entregue=-1 Where Serie=@AddSerie And PedidoNr=@AddPedidoNr"
                                            Dim oCmdUp As New SqlClient.SqlCommand
                                            oCmdUp.CommandText = sQuery
                                            oCmdUp.Connection = ETL.Global.SQLConnect
                                            oCmdUp.Transaction = cnt
                                            Using cmdup = oCmdUp
                                                cmdup.Parameters.AddRange(aParmsPed.ToArray)
                                                nRowAfec = CInt(cmdup.ExecuteNonQuery)
                                                If nRowAfec = 0 Then
                                                    sMsg = "Não foi possível Editar Pedido no Banco de Dados."
                                                    GoTo Rollback
                                                End If
                                            End Using
Rollback:
                                        Catch ex As Exception
                                            sMsg = "Não foi possível atualizar MDFe/Pedido." & Environment.NewLine & ex.Message
                                            nRowAfec = 0
                                        End Try
                                        ' Commit happens only when the last command affected rows.
                                        ' On rollback the new row is also removed from dtDocs, so
                                        ' the grid stays in step with the database.
                                        If nRowAfec > 0 Then
                                            cnt.Commit()
                                            calcTotais()
                                            InsertNodePedido(dr)
                                        Else
                                            cnt.Rollback()
                                            dtDocs.Rows.Remove(dr)
                                            MessageBox.Show(sMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                                        End If
                                    End Using
                                End Using
                            End If
                        Else
                            Dim sMsg As String = "NF: " & dtLoadPed.Rows(0)("ComprovanteSerie") & " " & dtLoadPed.Rows(0)("ComprovanteNr")
                            MessageBox.Show("Pedido já se encontra na grade." & vbCr & sMsg, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                        End If
                    Else
                        MessageBox.Show("Pedido não encontrado.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
                    End If
                    ' Clears the entry panel's fields after any outcome that passed the field and
                    ' connection checks.
                    OForm.Controls.ClearControls(.Controls.OfType(Of Control))
            End Select
        End With
        Return True
    End Function

    Private Sub InsertNodePedido(dr As DataRow)
        ' The node key is ItemDoc and its text is, for example, "NFe 1-250". Its Tag starts an XML
        ' row carrying ItemDoc, with empty attributes for the transport and cargo units and ten
        ' seals.
        Dim node As TreeNode = TVUnidades.Nodes.Add(dr("ItemDoc"), "NFe " & dr("ComprovanteSerie") & "-" & dr("ComprovanteNr"))
        node.Tag = "<row ItemDoc='" & dr("ItemDoc").ToString & "' ITTrans='' ITCarga='' UnidTransp='' tpUnidTransp='' " &
          "UnidCarga='' tpUnidCarga='' idUnidTransp='' idUnidCarga='' Lacre1='' Lacre2='' " &
          "Lacre3='' Lacre4='' Lacre5='' Lacre6='' Lacre7='' Lacre8='' Lacre9='' Lacre10='' />"
    End Sub

End Class
