' Loads and refreshes the MDFe form from SQL queries described in the XML Tag of each control.
' GetTable reads a query element from a control's Tag, gets the SQL text and parameter names from
' DBSQL.Funcs.GetQuery, builds parameters with StringDataRowParameters and fills a DataTable.
' PosMDFeNr and Pesquisar drive a reload: they refill dtDocs, normalize it with InitDsDocs,
' rebuild the units tree and grids, then set button states with NFeButtons and ToolsButtons.
' nStatus is shared state: InitDsDocs sets it from the Status control and NFeButtons displays it.
Imports ACBrLib.Core.MDFe
Imports ACBrLib.Core.NFe
Imports System.Drawing.Printing
Imports System.Reflection
Imports System.Xml.XPath
Imports OForm

Partial Public Class MDFe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Rebuilds TVUnidades with one top node per dtDocs row, then nests the flat unit list by row
    ''' order. A row with neither ITTrans nor ITCarga selects the document node whose key equals
    ''' ItemDoc. An ITTrans row adds a transport unit under that node and becomes the current
    ''' parent. An ITCarga row adds a cargo unit under the latest transport unit. So the query must
    ''' return each document row before its transport units, and each transport unit before its
    ''' cargo units.
    ''' </summary>
    Private Sub InitTVUnidades()
        TVUnidades.Nodes.Clear()
        For Each row As DataRow In dtDocs.Rows
            InsertNodePedido(row)
        Next
        Dim dtUnidades As New DataTable
        GetTable(TVUnidades, dtUnidades, New List(Of DataRow), "Get")

        Dim NodeTransp As New TreeNode
        Dim NodeCarga As New TreeNode
        Dim NodeCTE As New TreeNode
        Dim iTr As Integer = 0
        For Each rowUnidade As DataRow In dtUnidades.Rows
            ' ITCarga is tested first, so a row that has both ITCarga and ITTrans is treated as a
            ' cargo unit.
            Select Case True
                Case Not IsDBNull(rowUnidade("ITCarga"))
                    NodeCTE = NodeCarga.Nodes.Add(rowUnidade("UnidCarga") & " - " & rowUnidade("idUnidCarga"))
                    TVUSetNodeTag(NodeCTE, rowUnidade)
                Case Not IsDBNull(rowUnidade("ITTrans"))
                    NodeCarga = NodeTransp.Nodes.Add(rowUnidade("UnidTransp") & " - " & rowUnidade("idUnidTransp"))
                    TVUSetNodeTag(NodeCarga, rowUnidade)
                Case Else
                    NodeTransp = TVUnidades.Nodes.Find(rowUnidade("ItemDoc"), False).FirstOrDefault
            End Select
        Next
        TVUnidades.ExpandAll()

        ' The first node is selected only when the tree has nodes, because indexing an empty
        ' collection would throw.
        If TVUnidades.Nodes.Count > 0 Then
            TVUnidades.SelectedNode = TVUnidades.Nodes(0)

        End If

    End Sub
    ''' <summary>
    ''' Shows a loaded MDFe. It copies dt.Rows(0) into the controls whose insert tag matches the md
    ''' patterns, so dt needs at least one row. It then reloads documents, units, related tables and
    ''' every grid, and refreshes the buttons. It returns True once it finishes; exceptions are not
    ''' caught here.
    ''' </summary>
    Private Function PosMDFeNr(sender As TextBox, dt As DataTable) As Boolean
        PosMDFeNr = False
        Dim bRes As Boolean = True
        Dim fCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "insert", False, {"md-", "md+", ".md:", ".md."})
        OForm.Funcs.DROfControls(fCtrls, dt.Rows(0))
        FGrade.EnterLeave = False

        GetTable(FGrade, dtDocs, New List(Of DataRow), "Get")
        InitDsDocs()

        ResizeCols(FGrade)

        InitTVUnidades()
        SetTables()

        clearGrades({"fgcarregamento", "fgPercurso", "fgCondutores", "fgReboques", "fgContratantes", "fgciot", "fgPedagios", "fgSeguros", "fglacres"})

        For Each nCtrl As String In {"dkCarregamento", "dkContratantes", "dkCondutores", "dkPedagios", "dkSeguros", "dklacres"}
            OForm.Controls.ClearControls(Me.Controls(nCtrl).Controls.OfType(Of TextBox))
        Next

        GetGrades({"fgCarregamento", "fgPercurso", "fgCondutores", "fgReboques", "fgContratantes", "fgCiot", "fgPedagios", "fgSeguros", "fgLacres"})


        NFeButtons()
        ' The h. controls are disabled after NFeButtons has run. The .b. controls then follow
        ' CondicaoCarteira, so that result decides whether they are enabled.
        For Each nCtrl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, {"h."})
            nCtrl.Enabled = False
        Next
        ToolsButtons()

        Dim vInsert As Boolean = CondicaoCarteira()
        For Each nCtrl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, {".b."})
            nCtrl.Enabled = vInsert
        Next

        Me.Controls("dkNFe").Enabled = True
        With Me.Controls("Tools")
            .Controls("brVisoes").Top = .Controls("opNFe").Top
        End With
        Return True
    End Function
    Private Sub NFeButtons()
        With Me.Controls("dkNFe")
            ' Enum.Parse turns nStatus into the matching AGEMDFe.Retorno member name, with
            ' underscores shown as spaces. A number that no member has is shown as its digits.
            .Controls("StatusD").Text = [Enum].Parse(GetType(AGEMDFe.Retorno), nStatus).ToString.Replace("_", " ")

            'btnNFe
            Dim vMiddle = (From B In .Controls.OfType(Of Galdenix.Button) Where XETag.Attribute(B, "middle") <> "").ToList
            ' Buttons with a middle attribute are collected both inside dkNFe and directly on the
            ' form.
            Dim oMiddle = (From B In Me.Controls.OfType(Of Galdenix.Button) Where XETag.Attribute(B, "middle") <> "").ToList

            ' Any failure in the loop, such as a bad Tag or an unknown method name, ends it early.
            ' Buttons not yet reached keep their previous state.
            Try
                For Each aB In vMiddle.Concat(oMiddle)
                    Dim cNodes As XElement = New XElement(XElement.Parse(aB.Tag))
                    ' A middle value of "true" enables the button. Any other value is a method
                    ' name on this form, matched case-insensitively among non-public instance
                    ' methods. That method is called with no arguments, and its result is
                    ' converted to Boolean to set Enabled.
                    If cNodes.@middle <> "true" Then
                        Dim gMeth As MethodInfo = Me.GetType.GetMethod(cNodes.@middle, BindingFlags.NonPublic + BindingFlags.Instance + BindingFlags.InvokeMethod + BindingFlags.IgnoreCase)
                        aB.Enabled = CBool(gMeth.Invoke(Me, {}))

                    Else
                        aB.Enabled = True
                    End If
                Next

            Catch ex As Exception

            End Try

        End With
    End Sub
    ''' <summary>
    ''' Buttons whose names start with op are always enabled. Buttons starting with sop are enabled
    ''' by the same middle-attribute rule that NFeButtons uses.
    ''' </summary>
    Private Sub ToolsButtons()
        With Me.Controls("Tools")
            Dim vMiddle = (From B In .Controls.OfType(Of Galdenix.Button) Where B.Name.StartsWith("op")).ToList
            For Each aB In vMiddle
                aB.Enabled = True
            Next
            vMiddle.Clear()

            vMiddle = (From B In .Controls.OfType(Of Galdenix.Button) Where B.Name.StartsWith("sop")).ToList

            Try
                For Each aB In vMiddle
                    Dim cNodes As XElement = New XElement(XElement.Parse(aB.Tag))
                    If cNodes.@middle <> "true" Then
                        Dim gMeth As MethodInfo = Me.GetType.GetMethod(cNodes.@middle, BindingFlags.NonPublic + BindingFlags.Instance + BindingFlags.InvokeMethod + BindingFlags.IgnoreCase)
                        aB.Enabled = CBool(gMeth.Invoke(Me, {}))

                    Else
                        aB.Enabled = True
                    End If
                Next

            Catch ex As Exception

            End Try
        End With
    End Sub
    ''' <summary>
    ''' Fills dtTransportadora with the TransportadoraNr query. Its first row is copied into every
    ''' control whose relation attribute matches that of TransportadoraNr, so the query must return
    ''' a row. dtVeiculo is then filled from the ChapaVeiculo query.
    ''' </summary>
    Private Sub SetTables()
        GetTable(Me.Controls("TransportadoraNr"), dtTransportadora, New List(Of DataRow), "Get")
        Dim vTagRelation As String = XETag.Attribute(Me.Controls("TransportadoraNr"), "relation")
        Dim fCtrls As IEnumerable(Of Control) = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "relation", False, {vTagRelation})
        OForm.Funcs.DROfControls(fCtrls, dtTransportadora.Rows(0))

        GetTable(Me.Controls("ChapaVeiculo"), dtVeiculo, New List(Of DataRow), "Get")
    End Sub
    ''' <summary>
    ''' For each grid name, the grid's own Get query is run and the values are written into existing
    ''' grid rows by position. Row i of the result goes to grid row i, so the grid must already have
    ''' at least as many rows. Each result column must have a grid column of the same name, whose
    ''' header Tag gives formato and vbtype to FormataDados. The lookup by name is case-insensitive,
    ''' so the differing capitalization of these names still matches.
    ''' </summary>
    Private Function GetGrades(aGrade As String()) As Boolean
        Dim FG As MeGrid.Grid
        Dim dtGrade As DataTable
        Dim i As Integer = 0
        For Each gr As String In aGrade
            FG = Me.Controls.Find(gr, True).FirstOrDefault
            dtGrade = New DataTable
            i = 0
            GetTable(FG, dtGrade, New List(Of DataRow), "Get")
            For Each dr As DataRow In dtGrade.Rows
                For Each dc As DataColumn In dtGrade.Columns
                    Dim XEI As XElement = XElement.Parse(FG.Columns(dc.ColumnName).HeaderCell.Tag)
                    FG.Rows(i).Cells(dc.ColumnName).Value = Aplicacao.FormataDados(dr(dc.Ordinal).ToString, XEI.@formato, XEI.@vbtype, 0)
                Next
                i += 1
            Next
        Next
        Return True
    End Function
    ''' <summary>
    ''' Sets the defaults tpEmit 2 and Modal 1 and reads each through ReadTable. Each step runs only
    ''' if the previous one succeeded, and on success dhEmi gets the current time in the control's
    ''' format attribute. Any exception is shown in a message box and the function returns False.
    ''' </summary>
    Private Function GetEmitenteModal() As Boolean
        Dim bRes As Boolean = True
        Try
            Me.Controls("tpEmit").Text = 2 ' Transportador 2 ou emitente MDFe
            XETag.SetAttribute(Me.Controls("tpEmit"), "defaultvalue", "2")
            bRes = OForm.Funcs.ReadTable(Me.Controls("tpEmit"))
            If bRes Then
                Dim eXE As XElement = XElement.Parse(Me.Controls("Modal").Tag)
                Me.Controls("Modal").Text = 1 'Rodoviario 1 é o default
                XETag.SetAttribute(Me.Controls("Modal"), "defaultvalue", "1")
                bRes = OForm.Funcs.ReadTable(Me.Controls("Modal"))
                If bRes Then
                    Dim ctrlDt As Control = Me.Controls.Find("dhEmi", True).FirstOrDefault
                    ctrlDt.Text = Now.ToString(XETag.Attribute(ctrlDt, "format"))
                End If
            End If
        Catch ex As Exception
            bRes = False
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End Try
        Return bRes
    End Function
    ''' <summary>
    ''' Finds the first top-level TextBox in TabIndex order whose tag text is empty and whose
    ''' nullvalue is "0". It reports the missing caption and focuses that box. If the box is hidden
    ''' or disabled, it focuses the control named by focusfound under the same parent instead. It
    ''' returns True when a value is missing and False otherwise.
    ''' </summary>
    Private Function VDNullValue() As Boolean

        Dim ctrlNull As TextBox = (From C As TextBox In Me.Controls.OfType(Of TextBox)() Order By C.TabIndex Where XETag.Text(C) = "" And XETag.Attribute(C, "nullvalue") = "0").FirstOrDefault

        If ctrlNull IsNot Nothing Then
            MessageBox.Show("Necesário informar: " & XETag.Caption(ctrlNull), Me.Text)
            If Not ctrlNull.Visible Or Not ctrlNull.Enabled Then
                Dim stCF As String = XETag.Attribute(ctrlNull, "focusfound")

                If stCF <> "" Then
                    Dim ctrlF As Control = (ctrlNull.Parent.Controls.Find(stCF, True)).FirstOrDefault
                    ctrlF.Focus()

                End If
            Else

                ctrlNull.Focus()

            End If
            Return True
        End If

    End Function

    Private Function Pesquisar(sender As Galdenix.Button) As Boolean

        Dim vRes As Boolean = True
        ' A required search field is any TextBox whose notify attribute contains "p.". If one is
        ' still empty, the first by TabIndex gets focus and the search is skipped.
        Dim ctrlOp As TextBox = (From C As TextBox In Me.Controls.OfType(Of TextBox)() Order By C.TabIndex Where XETag.Text(C) = "" And XETag.Attribute(C, "notify").Contains("p.")).FirstOrDefault
        If ctrlOp Is Nothing Then
            FGrade.EnterLeave = False

            GetTable(sender, dtDocs, New List(Of DataRow), "Get")
            InitDsDocs()
            ResizeCols(FGrade)

            clearGrades({"fgcarregamento", "fgPercurso", "fgCondutores", "fgReboques", "fgContratantes", "fgciot", "fgPedagios", "fgSeguros", "fglacres"})
            ' dtTrans is left with exactly one blank row.
            dtTrans.Rows.Clear()
            dtTrans.Rows.Add(dtTrans.NewRow)
            Dim ctrlDt As Control = Me.Controls.Find("dhEmi", True).FirstOrDefault
            Dim useTag As XElement = XElement.Parse(ctrlDt.Tag)

            ctrlDt.Text = Now.ToString(useTag.@format)


            UFSCarregamento()

            calcTotais()

            ' This overrides the value InitDsDocs just read, so NFeButtons shows the status for
            ' -1.
            nStatus = -1
            For Each nCtrl As Control In OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Control), "notify", False, {"h."})
                nCtrl.Enabled = False
            Next
            InitTVUnidades()

            Me.Controls("dkNFe").Enabled = True

        Else
            ctrlOp.Focus()
            vRes = False
            TVUnidades.Nodes.Clear()

        End If
        ' Button states are refreshed in both branches, including after a failed search.
        NFeButtons()
        ToolsButtons()

        Return vRes
    End Function

    ''' <summary>
    ''' Qry is a comma-separated list of parameter names. Unless skipControl is set, names that
    ''' match a form control anywhere in the tree become parameters through CtrlsParameters. The
    ''' remaining names are taken from the first row whose table has that column, and any leftovers
    ''' become DBNull. For example, with "Nr,Serie,Item", a control named Nr and rows that have an
    ''' Item column, Nr comes from the control, Item from the first such row, and Serie is NULL.
    ''' </summary>
    Private Function StringDataRowParameters(Qry As String, Rows As List(Of DataRow), Optional skipControl As Boolean = False) As List(Of SqlClient.SqlParameter)
        Dim lCtrl As New List(Of Control)
        Dim lKeys() As String = Qry.Split(",")
        Dim ctrlKey As Control
        Dim Params As New List(Of SqlClient.SqlParameter)
        If Not skipControl Then
            For Each nKey1 As String In lKeys
                ctrlKey = Me.Controls.Find(nKey1, True).FirstOrDefault
                If ctrlKey IsNot Nothing Then
                    lCtrl.Add(ctrlKey)
                    ' Reassigning lKeys here is allowed because For Each keeps enumerating the
                    ' original array. Only the later loops see the shortened list.
                    lKeys = lKeys.Where(Function(Str) Str <> nKey1).ToArray
                End If
            Next
            DBSQL.Funcs.CtrlsParameters(lCtrl, Params, False)

        End If


        For Each row As DataRow In Rows
            For Each nKey1 As String In lKeys
                If row.Table.Columns.Contains(nKey1) Then
                    Params.Add(New SqlClient.SqlParameter("@" & nKey1, row(nKey1)))
                    lKeys = lKeys.Where(Function(Str) Str <> nKey1).ToArray
                End If

            Next

        Next

        For Each nKey As String In lKeys
            Params.Add(New SqlClient.SqlParameter("@" & nKey, DBNull.Value))
        Next
        Return Params

    End Function
    ''' <summary>
    ''' Clears only the rows of dt, so its existing columns are reused. It parses the eGet child of
    ''' sender.Tag and asks GetQuery for the query and number attributes scoped to this form's name.
    ''' Element 0 of the result is the SQL text and element 1 the parameter names. If the SQL text
    ''' is empty, the method returns and dt stays empty.
    ''' </summary>
    Private Sub GetTable(sender As Control, dt As DataTable, drs As List(Of DataRow), Optional eGet As String = "Get")

        dt.Rows.Clear()
        Dim useQuery As XElement = XElement.Parse(sender.Tag).Element(eGet)
        Dim sqlstr() As String = DBSQL.Funcs.GetQuery(Me.Name, useQuery.@query, useQuery.@number)
        If sqlstr(0) = "" Then Exit Sub

        Dim sqlParameters As List(Of SqlClient.SqlParameter) = StringDataRowParameters(sqlstr(1), drs, False)
        Using sqlAdapt As New SqlClient.SqlDataAdapter(sqlstr(0), ETL.[Global].SQLConnect)
            DBSQL.Funcs.ClipDeclare(sqlParameters)
            sqlAdapt.SelectCommand.Parameters.AddRange(sqlParameters.ToArray)
            sqlAdapt.Fill(dt)
        End Using

    End Sub
    ''' <summary>
    ''' Val turns the Status text into nStatus, and text that is not numeric gives 0. Only for
    ''' status 100 is Entregue kept, converted to Boolean, which needs a value that is not DBNull.
    ''' For any other status every row's Entregue is set to False.
    ''' </summary>
    Private Function InitDsDocs() As Boolean
        With Me.Controls("dkNFe")
            nStatus = Val(.Controls("Status").Text)
            For Each dr As DataRow In dtDocs.Rows
                Select Case nStatus
                    Case 100
                        dr("Entregue") = CBool(dr("Entregue"))
                    Case Else
                        dr("Entregue") = False
                End Select
            Next
        End With
        Return True
    End Function
End Class
