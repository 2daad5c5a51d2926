' Manages the units panel for a manifest form. The panel holds a tree of transport units with
' cargo units nested under them. Selecting a tree node switches the "dkUnidades" panel between
' transport and cargo mode and loads the node's Tag XML attributes into controls of the same name.
' The add routines do the reverse: they serialize the panel's textboxes into a `<row .../>` string
' and store it in a node's Tag. The DelRow routines remove rows from the child grids, and delete
' the matching database row first once the document has a number. UPDateForm validates the form
' and then either inserts the whole document or saves only the units.
Imports Galdenix
Imports MeGrid
Imports System.Data.SqlClient
Imports ETL
Imports AGE.PesqSQL
Imports Newtonsoft.Json.Linq
Partial Public Class MDFe
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Node levels 0 and 1 are handled as transport (root and transport unit), and any deeper level
    ''' as a cargo unit. For a cargo node the header shows the parent's path, so it names the
    ''' transport unit the cargo belongs to.
    ''' </summary>
    Private Sub TVUBeforeSelect(ByVal sender As Object, e As TreeViewCancelEventArgs)
        With Controls("dkUnidades")
            Select Case e.Node.Level
                Case 0, 1 ' Selecionado Nó Transp
                    .Controls("HUnidades").Text = e.Node.FullPath
                    .Controls("TPUnidades").Text = "Unidade de Transporte"
                    .Controls("UnidTransp").Visible = True
                    .Controls("IDUnidTransp").Visible = True
                    .Controls("UPUTrans").Visible = True
                    .Controls("UnidCarga").Visible = False
                    .Controls("IDUnidCarga").Visible = False
                    .Controls("UPUCarga").Visible = False
                Case Else ' Selecionado Nó Carga
                    .Controls("HUnidades").Text = e.Node.Parent.FullPath
                    .Controls("TPUnidades").Text = "Unidade de Carga"
                    .Controls("UnidCarga").Visible = True
                    .Controls("IDUnidCarga").Visible = True
                    .Controls("UPUCarga").Visible = True
                    .Controls("UnidTransp").Visible = False
                    .Controls("IDUnidTransp").Visible = False
                    .Controls("UPUTrans").Visible = False
            End Select

            ' When CondicaoCarteira fails, both add buttons are disabled. Otherwise "UTrans" is
            ' enabled only on the root (level 0) and "UCarga" only on a transport node (level 1),
            ' so a selected cargo node (level 2) can add nothing. This is the nesting that
            ' TVADUTrans and TVADUCarga rely on.
            If Not CondicaoCarteira() Then
                .Controls("UTrans").Enabled = False
                .Controls("UCarga").Enabled = False
            Else
                .Controls("UTrans").Enabled = e.Node.Level = 0
                .Controls("UCarga").Enabled = e.Node.Level = 1
            End If

            ' The node's Tag must hold a parseable XML element string, because XElement.Parse
            ' throws on null or malformed text. Each attribute name must match a control inside
            ' the panel; the ControlCollection string indexer returns Nothing for an unknown key,
            ' and setting .Text on it would fail.
            Dim xElm As New XElement(XElement.Parse(e.Node.Tag))
            For Each str As XAttribute In xElm.Attributes
                .Controls(str.Name.ToString).Text = str.Value
            Next

        End With
    End Sub


    ''' <summary>
    ''' Switches the panel to transport mode without touching the tree selection. It hands every
    ''' TextBox directly in the panel to ClearControls, so values loaded from the last selected node
    ''' do not prefill the new unit. It always returns True.
    ''' </summary>
    Private Function AddUTransporte(ByVal sender As Galdenix.Button) As Boolean
        With Me.Controls("dkUnidades")
            .Controls("TPUnidades").Text = "Unidade de Transporte"
            .Controls("UnidTransp").Visible = True
            .Controls("IDUnidTransp").Visible = True
            .Controls("UPUTrans").Visible = True
            .Controls("UnidCarga").Visible = False
            .Controls("IDUnidCarga").Visible = False
            .Controls("UPUCarga").Visible = False
            OForm.Controls.ClearControls(.Controls.OfType(Of TextBox))
        End With
        Return True
    End Function
    ''' <summary>
    ''' Mirror of AddUTransporte for cargo mode. It hides the transport fields, shows the cargo
    ''' fields, passes every panel TextBox to ClearControls and always returns True.
    ''' </summary>
    Private Function AddUCarga(ByVal sender As Galdenix.Button) As Boolean
        With Me.Controls("dkUnidades")
            .Controls("TPUnidades").Text = "Unidade de Carga"
            .Controls("UnidCarga").Visible = True
            .Controls("IDUnidCarga").Visible = True
            .Controls("UPUCarga").Visible = True
            .Controls("UnidTransp").Visible = False
            .Controls("IDUnidTransp").Visible = False
            .Controls("UPUTrans").Visible = False
            OForm.Controls.ClearControls(.Controls.OfType(Of TextBox))
        End With
        Return True
    End Function
    ''' <summary>
    ''' Returns True only when both required fields are filled and the node was written. Otherwise
    ''' it shows a message and returns False without changing the tree.
    ''' </summary>
    Private Function TVADUTrans(ByVal sender As Galdenix.Button) As Boolean
        Dim Ret As Boolean = False

        With Me.Controls("dkUnidades")
            If .Controls("UnidTransp").Text = "" Then
                MessageBox.Show("Necessário informar Unidade de Transporte.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' ControlCollection key lookup is case-insensitive, so "idUnidTransp" finds the
            ' control that TVUBeforeSelect addresses as "IDUnidTransp".
            ElseIf .Controls("idUnidTransp").Text = "" Then
                MessageBox.Show("Necessário informar Identificação da Unidade.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' The button's "notify" attribute is a comma-separated list of textbox names to
                ' serialize. Sorting by TabIndex fixes the attribute order in the stored row. The
                ' list must not repeat ItemDoc, ITTrans or ITCarga, because a duplicate attribute
                ' would make the later XElement.Parse in TVUBeforeSelect fail.
                Dim aNotify() As String = OForm.XETag.Attribute(sender, "notify").Split(","c)
                Dim xct = .Controls.OfType(Of TextBox) _
                    .Where(Function(T) aNotify.Contains(T.Name)) _
                    .OrderBy(Function(T) T.TabIndex)

                Dim xLst As List(Of TextBox) = xct.ToList
                Dim aNode As String
                ' SecurityElement.Escape replaces <, >, &, quote and apostrophe with entities, so
                ' a value containing an apostrophe cannot end the single-quoted attribute early.
                ' The three item keys are written first, then each notified textbox as
                ' name='value'.
                aNode = "<row ItemDoc='" & System.Security.SecurityElement.Escape(.Controls("ItemDoc").Text) & "' " &
                                "ITTrans='" & System.Security.SecurityElement.Escape(.Controls("ITTrans").Text) & "' " &
                                "ITCarga='" & System.Security.SecurityElement.Escape(.Controls("ITCarga").Text) & "' "
                For Each ctr As Control In xLst
                    aNode = aNode & ctr.Name & "='" & System.Security.SecurityElement.Escape(ctr.Text) & "' "
                Next
                aNode = aNode & "/>"
                ' A selected transport node (level 1) is edited in place. Any other selection,
                ' which the enable rules limit to the root, gets a new child node. For example,
                ' UnidTransp "1" and idUnidTransp "ABC1234" give the node text "1 - ABC1234".
                If TVUnidades.SelectedNode.Level = 1 Then
                    TVUnidades.SelectedNode.Text = .Controls("UnidTransp").Text & " - " & .Controls("idUnidTransp").Text
                    TVUnidades.SelectedNode.Tag = aNode
                    .Controls("HUnidades").Text = TVUnidades.SelectedNode.FullPath
                Else
                    Dim aChNode As TreeNode
                    aChNode = TVUnidades.SelectedNode.Nodes.Add(.Controls("UnidTransp").Text & " - " & .Controls("idUnidTransp").Text)
                    aChNode.Tag = aNode
                    .Controls("HUnidades").Text = aChNode.FullPath
                    TVUnidades.SelectedNode.Expand()
                End If

                ' Only the serialized textboxes are cleared here, unlike the Add routines, which
                ' clear the whole panel.
                OForm.Controls.ClearControls(xLst)
                Ret = True
            End If

        End With
        Return Ret
    End Function
    ''' <summary>
    ''' Cargo counterpart of TVADUTrans. It applies the same validation, serialization and return
    ''' value, one tree level deeper.
    ''' </summary>
    Private Function TVADUCarga(ByVal sender As Galdenix.Button) As Boolean
        Dim Ret As Boolean = False
        With Me.Controls("dkUnidades")
            If .Controls("UnidCarga").Text = "" Then
                MessageBox.Show("Necessário informar Unidade de Carga.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            ElseIf .Controls("idUnidCarga").Text = "" Then
                MessageBox.Show("Necessário informar Identificação da Unidade.", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                Dim aNotify() As String = OForm.XETag.Attribute(sender, "notify").Split(","c)
                Dim xct = .Controls.OfType(Of TextBox) _
                    .Where(Function(T) aNotify.Contains(T.Name)) _
                    .OrderBy(Function(T) T.TabIndex)

                Dim xLst As List(Of TextBox) = xct.ToList
                Dim aNode As String
                aNode = "<row ItemDoc='" & System.Security.SecurityElement.Escape(.Controls("ItemDoc").Text) & "' " &
                                "ITTrans='" & System.Security.SecurityElement.Escape(.Controls("ITTrans").Text) & "' " &
                                "ITCarga='" & System.Security.SecurityElement.Escape(.Controls("ITCarga").Text) & "' "
                For Each ctr As Control In xLst
                    aNode = aNode & ctr.Name & "='" & System.Security.SecurityElement.Escape(ctr.Text) & "' "
                Next
                aNode = aNode & "/>"
                ' A selected cargo node (level 2) is overwritten. Otherwise the new cargo unit
                ' becomes a child of the selected transport node. Unlike the transport routine,
                ' the "HUnidades" header is not refreshed here.
                If TVUnidades.SelectedNode.Level = 2 Then
                    TVUnidades.SelectedNode.Text = .Controls("UnidCarga").Text & " - " & .Controls("idUnidCarga").Text
                    TVUnidades.SelectedNode.Tag = aNode
                Else
                    Dim aChNode As TreeNode
                    aChNode = TVUnidades.SelectedNode.Nodes.Add(.Controls("UnidCarga").Text & " - " & .Controls("idUnidCarga").Text)
                    aChNode.Tag = aNode
                    TVUnidades.SelectedNode.Expand()
                End If

                OForm.Controls.ClearControls(xLst)
                Ret = True
            End If
        End With
        Return Ret
    End Function
    ''' <summary>
    ''' Each name is searched through all descendant controls. A name with no matching Grid yields
    ''' Nothing from FirstOrDefault, and the next line would then fail.
    ''' </summary>
    Private Sub clearGrades(ByVal aGrade() As String)
        For Each sGrade As String In aGrade
            Dim Grade As Grid = Me.Controls.Find(sGrade, True).FirstOrDefault
            ' EnterLeave is switched off before the cells are blanked and is not switched back on
            ' here.
            Grade.EnterLeave = False
            ' Cells are set to "" rather than rows removed, so each grid keeps its row count.
            For Each dgR As DataGridViewRow In Grade.Rows
                For Each dgc As DataGridViewCell In dgR.Cells
                    dgc.Value = ""
                Next
            Next
            Grade.ClearSelection()
        Next

    End Sub
    ''' <summary>
    ''' Guard order: the CondicaoCarteira gate first, then skip blank placeholder rows, then require
    ''' a live connection. Each failure leaves the grid untouched.
    ''' </summary>
    Private Sub DelRowContratante(ByVal dgr As DataGridViewRow)
        If Not CondicaoCarteira() Then Exit Sub
        If dgr.Cells("Item").FormattedValue = "" Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        Dim fgd As DataGridView = dgr.DataGridView
        ' A non-empty MDFeNr means the document is already stored. The row is then deleted in the
        ' database, using the key clause from WPKMDFe() narrowed by Item, and the grid row goes
        ' only if DeleteRow returns an empty error.
        If Me.Controls("MDFeNr").Text <> "" Then
            Dim aUpd As Object
            aUpd = "Delete From MDFeContratante " &
                        WPKMDFe() &
                        " And Item=@Item"
            Dim aCIOT As New ArrayList
            Dim aCIOTErr As (String, String) = ("", "")
            Dim aParams As New List(Of SqlParameter)
            aParams.Add(New SqlParameter("@Item", dgr.Cells("Item").Value))
            aCIOTErr = DBSQL.Funcs.DeleteRow(aCIOT, aUpd, aParams)
            If aCIOTErr.Item1 = "" Then
                ' Removes CurrentRow rather than dgr, so the caller must pass the grid's current
                ' row. A blank row is appended after every removal so the grid size stays
                ' constant.
                fgd.Rows.Remove(fgd.CurrentRow)
                fgd.Rows.Add()
            Else
                ' The failure message is prefixed with the row's contractor. For example,
                ' contractor "X" and error "E" give "Contratante.: X" and "E" on separate lines.
                aCIOTErr.Item1 = "Contratante.: " & dgr.Cells("Contratante").FormattedValue & vbCr & aCIOTErr.Item1
                MessageBox.Show(aCIOTErr.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            ' For an unsaved document only the grid changes, with no database call.
            fgd.Rows.Remove(dgr)
            fgd.Rows.Add()
        End If
        fgd = Nothing

    End Sub
    Private Sub DelRowReboque(ByVal dgr As DataGridViewRow)
        If Not CondicaoCarteira() Then Exit Sub
        If dgr.Cells("ChapaReboque").FormattedValue = "" Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        Dim fgd As DataGridView = dgr.DataGridView
        If Me.Controls("MDFeNr").Text <> "" Then
            Dim aUpd As Object
            aUpd = "Delete From MDFeReboque " &
                        WPKMDFe() &
                        " And ChapaVeiculo=@ChapaVeiculo"
            Dim aCIOT As New ArrayList
            Dim aCIOTErr As (String, String) = ("", "")
            Dim aParams As New List(Of SqlParameter)
            aParams.Add(New SqlParameter("@ChapaVeiculo", CStr(dgr.Cells("ChapaReboque").FormattedValue)))
            aCIOTErr = DBSQL.Funcs.DeleteRow(aCIOT, aUpd, aParams)
            If aCIOTErr.Item1 = "" Then
                fgd.Rows.Remove(dgr)
                fgd.Rows.Add()
            Else
                aCIOTErr.Item1 = "Placa: " & dgr.Cells("ChapaReboque").FormattedValue & vbCr & aCIOTErr.Item1
                MessageBox.Show(aCIOTErr.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            fgd.Rows.Remove(dgr)
            fgd.Rows.Add()
        End If
        fgd = Nothing

    End Sub
    ''' <summary>
    ''' CIOT removal keyed by ITCIOT. An error message shows the visible CIOT number instead of the
    ''' key.
    ''' </summary>
    Private Sub DelRowCIOT(ByVal dgr As DataGridViewRow)
        If Not CondicaoCarteira() Then Exit Sub
        If dgr.Cells("ITCIOT").FormattedValue = "" Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        Dim fgd As DataGridView = dgr.DataGridView
        If Me.Controls("MDFeNr").Text <> "" Then
            Dim aUpd As Object
            aUpd = "Delete From MDFeCIOT " &
                        WPKMDFe() &
                        " And ITCIOT=@ITCIOT"
            Dim aCIOT As New ArrayList
            Dim aCIOTErr As (String, String) = ("", "")
            Dim aParams As New List(Of SqlParameter)
            aParams.Add(New SqlParameter("@ITCIOT", dgr.Cells("ITCIOT").Value))
            aCIOTErr = DBSQL.Funcs.DeleteRow(aCIOT, aUpd, aParams)
            If aCIOTErr.Item1 = "" Then
                fgd.Rows.Remove(dgr)
                fgd.Rows.Add()
            Else
                aCIOTErr.Item1 = "CIOT.: " & dgr.Cells("CIOT").FormattedValue & vbCr & aCIOTErr.Item1
                MessageBox.Show(aCIOTErr.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            fgd.Rows.Remove(dgr)
            fgd.Rows.Add()
        End If
        fgd = Nothing

    End Sub
    ''' <summary>
    ''' Toll voucher removal keyed by Item. An error message identifies the row by its purchase
    ''' number (nCompra).
    ''' </summary>
    Private Sub DelRowPedagio(ByVal dgr As DataGridViewRow)
        If Not CondicaoCarteira() Then Exit Sub
        If dgr.Cells("Item").FormattedValue = "" Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        Dim fgd As DataGridView = dgr.DataGridView
        If Me.Controls("MDFeNr").Text <> "" Then
            Dim aUpd As Object
            aUpd = "Delete From MDFeValePedagio " &
                        WPKMDFe() &
                        " And Item=@Item"
            Dim aCIOT As New ArrayList
            Dim aCIOTErr As (String, String) = ("", "")
            Dim aParams As New List(Of SqlParameter)
            aParams.Add(New SqlParameter("@Item", dgr.Cells("Item").Value))
            aCIOTErr = DBSQL.Funcs.DeleteRow(aCIOT, aUpd, aParams)
            If aCIOTErr.Item1 = "" Then
                fgd.Rows.Remove(dgr)
                fgd.Rows.Add()
            Else
                aCIOTErr.Item1 = "Comprovante: " & dgr.Cells("nCompra").FormattedValue & vbCr & aCIOTErr.Item1
                MessageBox.Show(aCIOTErr.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            fgd.Rows.Remove(dgr)
            fgd.Rows.Add()
        End If
        fgd = Nothing

    End Sub
    ''' <summary>
    ''' Seal removal keyed by Item. As in DelRowContratante, a successful database delete removes
    ''' CurrentRow, so dgr must be the current row.
    ''' </summary>
    Private Sub DelRowLacre(ByVal dgr As DataGridViewRow)
        If Not CondicaoCarteira() Then Exit Sub
        If dgr.Cells("Item").FormattedValue = "" Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        Dim fgd As DataGridView = dgr.DataGridView
        If Me.Controls("MDFeNr").Text <> "" Then
            Dim aUpd As Object
            aUpd = "Delete From MDFeLacres " &
                        WPKMDFe() &
                        " And Item=@Item"
            Dim aCIOT As New ArrayList
            Dim aCIOTErr As (String, String) = ("", "")
            Dim aParams As New List(Of SqlParameter)
            aParams.Add(New SqlParameter("@Item", dgr.Cells("Item").Value))
            aCIOTErr = DBSQL.Funcs.DeleteRow(aCIOT, aUpd, aParams)
            If aCIOTErr.Item1 = "" Then
                fgd.Rows.Remove(fgd.CurrentRow)
                fgd.Rows.Add()
            Else
                aCIOTErr.Item1 = "Lacre: " & dgr.Cells("Lacre").FormattedValue & vbCr & aCIOTErr.Item1
                MessageBox.Show(aCIOTErr.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            fgd.Rows.Remove(dgr)
            fgd.Rows.Add()
        End If

        fgd = Nothing

    End Sub
    ''' <summary>
    ''' Insurance removal keyed by Item. A successful delete removes CurrentRow, and an error
    ''' message names the policy number (nApol).
    ''' </summary>
    Private Sub DelRowSeguro(ByVal dgr As DataGridViewRow)
        If Not CondicaoCarteira() Then Exit Sub
        If dgr.Cells("Item").FormattedValue = "" Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        Dim fgd As DataGridView = dgr.DataGridView
        If Me.Controls("MDFeNr").Text <> "" Then
            Dim aUpd As Object
            aUpd = "Delete From MDFeSeguro " &
                        WPKMDFe() &
                        " And Item=@Item"
            Dim aCIOT As New ArrayList
            Dim aCIOTErr As (String, String) = ("", "")
            Dim aParams As New List(Of SqlParameter)
            aParams.Add(New SqlParameter("@Item", dgr.Cells("Item").Value))
            aCIOTErr = DBSQL.Funcs.DeleteRow(aCIOT, aUpd, aParams)
            If aCIOTErr.Item1 = "" Then
                fgd.Rows.Remove(fgd.CurrentRow)
                fgd.Rows.Add()
            Else
                aCIOTErr.Item1 = "Apólice: " & dgr.Cells("nApol").FormattedValue & vbCr & aCIOTErr.Item1
                MessageBox.Show(aCIOTErr.Item1, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        Else
            fgd.Rows.Remove(dgr)
            fgd.Rows.Add()
        End If
        fgd = Nothing

    End Sub
    ''' <summary>
    ''' Only the first cell of each grid's first row is checked. Grids keep blank placeholder rows,
    ''' so an empty formatted value there means nothing was entered. If CondicaoCarteira fails, this
    ''' method returns False without a message of its own.
    ''' </summary>
    Private Function UPCondicao() As Boolean
        Dim Ret As Boolean = False

        Dim fgC As Grid = Me.Controls.Find("fgCarregamento", True).FirstOrDefault
        Dim fgV As Grid = Me.Controls.Find("fgcondutores", True).FirstOrDefault
        If fgC.Rows(0).Cells(0).FormattedValue = "" Then
            MessageBox.Show("Necessário informar Município de Carregamento", "Percurso Validação",
                                MessageBoxButtons.OK, MessageBoxIcon.None)
            Exit Function
        ElseIf fgV.Rows(0).Cells(0).FormattedValue = "" Then
            MessageBox.Show("Necessário informar condutor(es)", "Validação",
                                MessageBoxButtons.OK, MessageBoxIcon.None)
            Exit Function
        ElseIf Not CondicaoCarteira() Then
            Exit Function
        End If
        Ret = True
        Return Ret
    End Function
    ''' <summary>
    ''' Returns True only when a save ran and reported success. Every validation branch leaves Ret
    ''' False.
    ''' </summary>
    Private Function UPDateForm() As Boolean
        Dim Ret As Boolean = False
        ' Notices are cleared before any derived fields are recomputed, so ExistNoticia below
        ' reflects only this attempt.
        Noticia.Clear()

        Me.Controls("tpTransp").Text = TipoTransporte()
        SetUSer()
        ' An empty series defaults to the "Serie" column of the first dtEmpresa row, which must
        ' therefore hold at least one row.
        If Me.Controls("Serie").Text = "" Then Me.Controls("Serie").Text = dtEmpresa.Rows(0)("Serie")
        ' An enabled search button means the document search has not been run yet, so saving is
        ' refused.
        If Me.Controls("cmdPesquisar").Enabled = True Then
            MessageBox.Show("Necessário pesquisar Documento(s)", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Controls("cmdPesquisar").Focus()
        ElseIf VDNullValue() Then
        ElseIf dtDocs.Rows.Count = 0 Then
            MessageBox.Show("Nenhum Documento Fiscal encontrado", Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.ActiveControl.Focus()
        Else

            ' The empty branches for ExistNoticia and VDNullValue abort the save with no message
            ' from this method.
            If ExistNoticia(True) Then
            ElseIf Not UPCondicao() Then
                Me.ActiveControl.Focus()
            ElseIf Me.Controls("MDFENr").Text = "" Then

                Ret = InsertForm()
                If Ret Then
                    Dim aCTL As IEnumerable(Of Control)
                    aCTL = OForm.Controls.SelectCtrls(Me.Controls.OfType(Of Galdenix.Button), "notify", False, New String() {".sf."})
                    For Each ctr As Galdenix.Button In aCTL
                        ctr.Enabled = True
                    Next
                End If
            Else
                Dim aMsg As (Integer, String, String) = (0, "", "")
                ' An already numbered document saves only its units. The transaction is disposed
                ' at End Using, and disposing an uncommitted SqlTransaction rolls it back, so the
                ' units persist only if InsertUnidades commits.
                Using SQLTran = SQLConnect.BeginTransaction
                    aMsg = InsertUnidades(SQLTran)
                End Using
                ' Item2 is the user message and Item3 a detail that is logged together with Item2.
                ' Success is judged only by Item1 being greater than zero.
                If aMsg.Item2 <> "" Then MessageBox.Show(aMsg.Item2, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
                If aMsg.Item3 <> "" Then DGCodes.AGESaveLog("MDFe-UPDateForm", aMsg.Item2, aMsg.Item3)

                Ret = aMsg.Item1 > 0
            End If
        End If
        Return Ret
    End Function


End Class
