' Maintains the packagings of one product in a small popup grid. On load the form places itself
' next to the control that opened it, using XML in the owner's Tag, and calls a method back on the
' owner. It then lays out nine grid rows and fills them from ProdutoEmb for the product in the
' ProdutoNr control. Validating a row inserts or updates one packaging, and ticking a row's delete
' box removes it after confirmation. When the product has a barcode, a new packaging with no
' DUN-14 gets one built from the first free prefix digit, which is kept in the Item column.
Imports System.Text
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports System.Reflection
Imports MeGrid
Imports System.Drawing
Public Class ProdutoEmb
    ''' <summary>
    ''' Error provider that FormClosed clears and releases.
    ''' </summary>
    Private Noticia As New ErrorProvider
    Dim dtDados As New DataTable
    ''' <summary>
    ''' Grid located by name at load; every grid routine below assumes it is set.
    ''' </summary>
    Dim dgDados As MeGrid.Grid
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim cp As CreateParams = MyBase.CreateParams
            ' A composited window paints the form and its children double-buffered, which reduces
            ' flicker while the grid redraws.
            cp.ExStyle = cp.ExStyle Or &H2000000 'Adiciona (WS_EX_COMPOSITED)
            Return cp
        End Get
    End Property
    ''' <summary>
    ''' Keys arriving here are consumed before the focused control sees them.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean
        Select Case True
            ' A function key pressed with a modifier carries the modifier bits in keyData, so it
            ' falls outside this range and passes through. All of F1 to F11 are swallowed, but
            ' TeclasAcao only acts on F11.
            Case CInt(keyData) >= Keys.F1 And CInt(keyData) <= Keys.F11
                TeclasAcao(keyData)
                Return True
            ' Alt+F4 goes through MeClose so that CheckExitForm runs before the form closes.
            Case keyData = Keys.Alt + Keys.F4
                MeClose(Me.Controls("MeClose"))
                Return True
        End Select
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)
        Select Case Tecla
            Case Keys.F11
                ' Only under a debugger, this writes "Name,Name," into the DDE control of a new
                ' Programador form.
                If Debugger.IsAttached Then
                    Dim prg As New ETL.Programador
                    prg.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                End If
        End Select
    End Sub
    Private Sub ProdutoEmb_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' If the selector check fails, the form closes before any positioning or data loading.
        If OForm.Funcs.XESeletor(Controls, Name) = False Then
            Me.Close()
            Exit Sub
        End If
        ' The owner's Tag must hold XML with the caller, dx, dy, position and afterload
        ' attributes; a missing Owner or Tag throws here.
        Dim XEL = New XElement(XElement.Parse(Owner.Tag.ToString))
        ' The caller attribute is a window handle, and pos is the screen position of that
        ' control's top-left corner.
        Dim hCaller As IntPtr = New IntPtr(Convert.ToInt32(XEL.@caller))
        ' Como a origem foi um botão, captura o seu formulário...
        Dim ctl = Control.FromHandle(hCaller)
        Dim pos = ctl.PointToScreen(New Point(0, 0))
        Left = pos.X + Convert.ToInt32(XEL.@dx)
        ' A position of "0" opens the form above the caller, dy pixels clear of it; any other
        ' value opens it dy pixels below.
        If XEL.@position = "0" Then
            Me.Top = pos.Y - (Me.Height + Convert.ToInt32(XEL.@dy))
        Else
            Me.Top = pos.Y + Convert.ToInt32(XEL.@dy)
        End If

        Try
            ' The lookup is case-insensitive and finds only non-public instance methods; the
            ' method gets this form's handle. If no method is found, Invoke on Nothing throws. An
            ' exception inside the method is also caught, so both cases show the not-found message
            ' and close the form.
            Dim dca = Owner.GetType.GetMethod(XEL.@afterload, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
            dca.Invoke(Owner, New Object() {Me.Handle})
        Catch ex As Exception
            MessageBox.Show("Não encontrado.", $"Método {XEL.@afterload}", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Close()
            Exit Sub
        End Try

        ' Configura grade...
        dgDados = Me.Controls.Find("dgdados", True).FirstOrDefault
        AddHandler dgDados.DataError, AddressOf DG_DataError

        InitGrade()

        DataReload()

    End Sub
    ''' <summary>
    ''' Handler for the delete checkbox of a row. The row must have Embalagem and Qtde, plus DUN14
    ''' when the product has a barcode; otherwise nothing is deleted.
    ''' </summary>
    Private Sub RemoveRow(sender As DataGridViewCheckBoxCell, dgr As DataGridViewRow)
        Dim cols As New List(Of String)({"Embalagem", "Qtde"})
        If Me.Controls("CodigoBarra").Text <> "SEM GTIN" Then cols.Add("DUN14")
        dgDados.EnterLeave = False
        ' Unticking the box does nothing.
        If Not sender.Value Then Exit Sub
        If Not DBSQL.Funcs.CheckConnect() Then Exit Sub
        If cols.Any(Function(x) dgr.Cells(x).FormattedValue = "") Then
            Exit Sub
        End If
        If MessageBox.Show("Confirma a exclusão da Embalagem?", Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.No Then
            sender.Value = False
            dgDados.RefreshEdit()
            Exit Sub
        End If
        ' Remove o dado propriamente dito
        Dim ctlbkp As New List(Of Control)({Me.Controls("ProdutoNr")})
        Dim wh = New List(Of SqlParameter)
        DBSQL.Funcs.CtrlsParameters(ctlbkp, wh, False)
        wh.Add(New SqlParameter("@EmbalagemNr", dgr.Cells("EmbalagemNr").Value))
        Dim msql As String = "Delete From ProdutoEmb Where ProdutoNr=@ProdutoNr And EmbalagemNr=@EmbalagemNr"
        ' Validation query run by DeleteRow: if a Produto row still uses this packaging as
        ' EmbTranspNr, it returns a message naming that product's Codigo.
        Dim msqlv As New ArrayList From {"Select Top 1 Concat('Codigo ',Codigo,', contém esta Embalagem') ret From Produto Where ProdutoNr=@ProdutoNr And EmbTranspNr=@EmbalagemNr"}
        Dim res = DBSQL.Funcs.DeleteRow(msqlv, msql, wh)
        ' Item1 is a message for the user and Item2 is error detail. Both empty means success, and
        ' a blank row is added so the grid keeps its row count.
        If res.Item1 & res.Item2 = "" Then
            dgDados.Rows.Remove(dgr)
            dgDados.Rows.Add()
        ElseIf res.Item2 <> "" Then
            DGCodes.AGESaveLog("Embalagem - RemoveRow", res.Item2, "")
        End If
        If res.Item1 <> "" Then
            MessageBox.Show(res.Item1, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
            sender.Value = False
            dgDados.RefreshEdit()
        End If
        msqlv.Clear()
        ' Puts the focus back on the same column of the current row after the delete.
        Dim col = dgDados.CurrentCell.ColumnIndex
        dgDados.LeaveCell = True
        dgDados.CurrentCell = dgDados(col, dgDados.CurrentRow.Index)
        dgDados.CurrentCell.Selected = True
        dgDados.Focus()
    End Sub

    Private Sub DG_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
        e.Cancel = True
    End Sub
    ''' <summary>
    ''' Returns True when the row lacks Embalagem or Qtde, and False when both are filled.
    ''' </summary>
    Private Function ReleaseDel(sender As DataGridViewRow) As Boolean
        Dim ret As Boolean = False
        Select Case True
            Case New String() {"Embalagem", "Qtde"}.Any(Function(x) sender.Cells(x).FormattedValue = "")
                Return True
            Case Else
                ret = False
        End Select
        Return ret
    End Function
    ''' <summary>
    ''' A filled row gives True. An incomplete first row gives False. Any other incomplete row gives
    ''' True only when the row above it is also incomplete.
    ''' </summary>
    Private Function ReleaseEmbalagem(sender As DataGridViewRow) As Boolean
        Dim Ret As Boolean = New String() {"Embalagem", "Qtde"}.All(Function(x) Not dgDados.Rows(sender.Index).Cells(x).FormattedValue = "")
        Select Case True
            Case Ret
            Case sender.Index = 0
                Ret = False
            Case New String() {"Embalagem", "Qtde"}.Any(Function(x) dgDados.Rows(sender.Index - 1).Cells(x).FormattedValue = "")
                Ret = True
            Case Else
        End Select
        Return Ret
    End Function
    ''' <summary>
    ''' Checks a typed packaging name. It returns False when another row already has that name, or
    ''' when no DUN-14 prefix is free. Otherwise it returns True, filling DUN14 and Item first if
    ''' the product has a barcode and DUN14 is empty.
    ''' </summary>
    Private Function PosEmbalagem(sender As Control, dgr As DataGridViewRow) As Boolean
        Dim dgx = (From dc As DataGridViewRow In dgDados.Rows
                   Where dc.Cells("Embalagem").FormattedValue = sender.Text
                   Select dc).FirstOrDefault
        Dim ret As Boolean = dgx Is Nothing
        If ret Then
            If Me.Controls("CodigoBarra").Text = "SEM GTIN" Then Return True
            If dgr.Cells("DUN14").FormattedValue = "" Then
                Dim prefixo As Integer = RecuperaPrefixo()
                If prefixo > 0 Then
                    ' The DUN-14 is the one-digit prefix, then the first 12 barcode characters
                    ' (a shorter barcode is first zero-padded on the left to 13), then the check
                    ' digit, giving 14 characters.
                    Dim gtin As String = Me.Controls("CodigoBarra").Text
                    If gtin.Length < 12 Then gtin = gtin.PadLeft(13, "0"c)
                    Dim dun As String = $"{prefixo}{gtin.Substring(0, 12)}"
                    ' Example: barcode 1234567890128 with prefix 2 gives 2123456789012, its check
                    ' digit is 2, and DUN14 becomes 21234567890122.
                    Dim dv As Integer = CalculateCheckDigit(dun)
                    dgr.Cells("DUN14").Value = $"{dun}{dv}"
                    dgr.Cells("Item").Value = prefixo
                Else
                    ret = False
                End If
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Returns False for a quantity of zero and True otherwise; text that CDec cannot convert
    ''' throws.
    ''' </summary>
    Private Function PosQtde(sender As Control, dgr As DataGridViewRow) As Boolean
        If CDec(sender.Text) = "0" Then
            Return 0
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Saves a row when it is left. Rows with no Embalagem, or no pending edit in the grid, are
    ''' skipped.
    ''' </summary>
    Private Sub DG_RowValidating(e As DataGridViewCellCancelEventArgs)
        If dgDados.Rows(e.RowIndex).Cells("Embalagem").FormattedValue = "" Then Exit Sub
        If Not dgDados.Modify Then Exit Sub
        For Each dgc As DataGridViewCell In dgDados.Rows(e.RowIndex).Cells
            ' Columns whose config marks nullvalue as "0" are mandatory. The first empty one gets
            ' focus and the row stays open.
            If OGrid.XECol.Attribute(dgc.OwningColumn, "nullvalue") = "0" Then
                If String.IsNullOrEmpty(Convert.ToString(dgc.Value)) Then
                    MessageBox.Show($"Necessário informar {dgc.OwningColumn.HeaderText}")
                    dgDados.CurrentCell = dgc
                    e.Cancel = True
                    Exit Sub
                End If
            End If
        Next
        Dim ret As (Integer, String, String)
        ' An empty EmbalagemNr means the row has not been stored yet. After an insert, the new key
        ' is read back from the Identity control.
        If dgDados.Rows(e.RowIndex).Cells("EmbalagemNr").FormattedValue = "" Then
            ret = InsertForm(dgDados.Rows(e.RowIndex))
            If ret.Item1 > 0 Then
                dgDados.Rows(e.RowIndex).Cells("EmbalagemNr").Value = CDec(Me.Controls("Identity").Text)
            End If
        Else
            ret = EditForm(dgDados.Rows(e.RowIndex))
        End If
        If ret.Item2 <> "" Then
            MessageBox.Show(ret.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If ret.Item3 <> "" Then
            DGCodes.AGESaveLog($"{Name}-PosQtde", ret.Item2, ret.Item3)
        End If
        ' The row stays in edit whenever nothing was inserted or updated, including when a
        ' duplicate was refused.
        e.Cancel = ret.Item1 = 0
    End Sub
    ''' <summary>
    ''' Inserts the row, with ProdutoNr taken from its control and the other values from columns
    ''' whose insert attribute contains ".it.".
    ''' </summary>
    Private Function InsertForm(dgr As DataGridViewRow) As (ItemCount As Integer, ErrMessage As String, ErrDetails As String)
        Dim ret As (ItemCount As Integer, ErrMessage As String, ErrDetails As String) = (0, "", "")
        ' Without a barcode, DUN14 is stored as NULL.
        If Me.Controls("CodigoBarra").Text = "SEM GTIN" Then
            dgr.Cells("DUN14").Value = DBNull.Value
        End If
        ' Identity
        Dim ctlbkp As New List(Of IntPtr)({Me.Controls("ProdutoNr").Handle})
        Dim wh = New List(Of SqlParameter)
        DBSQL.Funcs.HandlesParameters(ctlbkp, wh)
        Dim itr As List(Of Integer) = dgDados.Columns.Cast(Of DataGridViewColumn).
          Where(Function(col) OGrid.XECol.Attribute(col, "insert").Contains(".it.")).
          Select(Function(col) col.Index).ToList
        OGrid.Funcs.ColsParameters(dgr, itr, wh)
        ' Começa a criar SQL...
        Dim msql As String = "Insert Into ProdutoEmb (ProdutoNr,Embalagem,Qtde,Comprimento,Largura,Altura,DUN14,UNCom) Values(@ProdutoNr,@Embalagem,@Qtde,@Comprimento,@Largura,@Altura,@DUN14,@UNCom)"
        Dim buf As New StringBuilder(1024)
        With buf
            ' The batch first looks for an existing packaging of this product with the same name
            ' (no barcode) or the same DUN-14. Only when none is found does it insert and return
            ' SCOPE_IDENTITY(); otherwise it returns a text naming the existing number.
            .AppendLine("Declare @ret as Decimal;")
            If Me.Controls("CodigoBarra").Text = "SEM GTIN" Then
                .AppendLine("Select @ret=EmbalagemNr From ProdutoEmb Where ProdutoNr=@ProdutoNr And Embalagem=@Embalagem;")
            Else
                .AppendLine("Select @ret=EmbalagemNr From ProdutoEmb Where ProdutoNr=@ProdutoNr And DUN14=@DUN14;")
            End If
            .AppendLine($"if @ret is null begin{vbCr}{msql}{vbCr}SELECT SCOPE_IDENTITY() result end")
            .AppendLine("else Select Concat('DUN-14 já cadastrado com nº ',@ret) result")
        End With
        ' InsertIdentityForm receives the Identity control that DG_RowValidating reads after a
        ' successful insert.
        ret = AGE.AGETables.PopTables.InsertIdentityForm(buf.ToString, wh, Me.Controls("Identity"))
        ctlbkp.Clear()
        wh.Clear()
        buf.Clear()
        Return ret
    End Function
    ''' <summary>
    ''' Updates an existing row by EmbalagemNr; Embalagem and DUN14 are not changed by this
    ''' statement.
    ''' </summary>
    Private Function EditForm(dgr As DataGridViewRow) As (ItemCount As Integer, ErrMessage As String, ErrDetails As String)
        Dim ret As (ItemCount As Integer, ErrMessage As String, ErrDetails As String) = (0, "", "")
        ' Identity
        Dim ctlbkp As New List(Of IntPtr)({Me.Controls("ProdutoNr").Handle})
        Dim wh = New List(Of SqlParameter)
        DBSQL.Funcs.HandlesParameters(ctlbkp, wh)
        ' Only columns whose insert attribute contains ".it.." supply values here, a narrower
        ' match than InsertForm uses.
        Dim itr As List(Of Integer) = dgDados.Columns.Cast(Of DataGridViewColumn).
          Where(Function(col) OGrid.XECol.Attribute(col, "insert").Contains(".it..")).
          Select(Function(col) col.Index).ToList
        ' Define Where
        wh.Add(New SqlParameter("@EmbalagemNr", OGrid.XECol.DBCellValue(dgr.Cells("EmbalagemNr"))))
        OGrid.Funcs.ColsParameters(dgr, itr, wh)
        ' Começa a criar SQL...
        Dim msql As String = "Update ProdutoEmb Set Qtde=@Qtde,Comprimento=@Comprimento,Largura=@Largura,Altura=@Altura,UNCom=@UNCom Where EmbalagemNr=@EmbalagemNr"
        ret = AGE.AGETables.PopTables.UpdateTableSql(msql, wh)
        wh.Clear()
        Return ret
    End Function

    ''' <summary>
    ''' Check digit of a digit string. Weights of 3 and 1 alternate starting from the rightmost
    ''' digit, and the result is the gap to the next multiple of ten. Example: "1000000000000" sums
    ''' to 3, so the result is 7; a sum of 30 gives 0. A non-digit character makes Int32.Parse
    ''' throw.
    ''' </summary>
    Function CalculateCheckDigit(number As String) As Integer
        'Step 2
        Dim sum As Integer = 0
        For i As Integer = 0 To number.Length - 1
            ' Reads the string from the right, so weights line up the same way whatever its
            ' length.
            Dim digit As Integer = Int32.Parse(number(number.Length - 1 - i).ToString())
            If i Mod 2 = 0 Then
                'Step 3
                sum += digit * 3
            Else
                'Step 4
                sum += digit * 1
            End If
        Next
        'Step 5 + 6
        Return CInt(Math.Ceiling(sum / 10.0) * 10.0) - sum
    End Function
    ''' <summary>
    ''' Rebuilds the grid from the database with at most nine packagings. The cursor ends on the
    ''' first row after the loaded data.
    ''' </summary>
    Private Sub DataReload()
        ' Preenche Embalagens
        Dim mSql As String = "Select cast(0 As bit) Exclui,Embalagem,Qtde,UNCom,Comprimento,Largura,Altura,DUN14,EmbalagemNr From ProdutoEmb Where ProdutoNr=@ProdutoNr Order By DUN14,Qtde"
        Dim wh = New List(Of SqlParameter)
        Dim ctlbkp As New List(Of Control)({Me.Controls("ProdutoNr")})
        DBSQL.Funcs.CtrlsParameters(ctlbkp, wh, False)
        dgDados.EnterLeave = False
        Dim dt As New DataTable
        Using da = New SqlDataAdapter(mSql, ETL.[Global].SQLConnect)
            da.SelectCommand.Parameters.AddRange(wh.ToArray)
            da.Fill(dt)
        End Using
        With dgDados
            .Rows.Clear()
            Dim i As Integer = 0
            ' Nine fixed rows, matching InitGrade and the cap below.
            .Rows.Add(9)
            For Each dr As DataRow In dt.Rows
                For Each dc As DataColumn In dt.Columns
                    .Rows(i).Cells(dc.ColumnName).Value = dr(dc)
                Next
                If Not IsDBNull(dr.Item("DUN14")) Then
                    ' Item holds the first DUN-14 digit, the prefix that RecuperaPrefixo treats as
                    ' used.
                    .Rows(i).Cells("Item").Value = dr.Item("DUN14").ToString.Substring(0, 1)
                End If
                i += 1
                ' Stops after the ninth row (i reaches 9).
                If i > 8 Then
                    Exit For
                End If
            Next
            ' EnterLeave is switched off while rows are filled and switched back on once the
            ' cursor is placed.
            .CurrentCell = dgDados(.VisibleColumns.First.Index, i)
            .EnterLeave = True
        End With
    End Sub

    ''' <summary>
    ''' Returns the smallest number from 1 to the row count not found in any Item cell, or 0 when
    ''' all are taken. Example: Items 1 and 3 in use give 2.
    ''' </summary>
    Private Function RecuperaPrefixo() As Integer
        Dim ret As Integer = 0
        Dim im As Integer = 0
        For Each drx As DataGridViewRow In dgDados.Rows
            im += 1
            Dim dgr = (From dc As DataGridViewRow In dgDados.Rows
                       Where dc.Cells("Item").Value = im
                       Select dc).FirstOrDefault
            If dgr Is Nothing Then
                ret = im
                Exit For
            End If
        Next
        Return ret
    End Function
    ''' <summary>
    ''' Builds the columns from the GRProdutoEmb configuration, lets the last visible column fill
    ''' the remaining width, and adds the nine rows.
    ''' </summary>
    Private Sub InitGrade()
        With dgDados
            ' Config. as colunas 
            .EnterLeave = False
            OGrid.Funcs.XERowColumns(dgDados, "GRProdutoEmb", 1, 0)
            Dim rcc = .VisibleColumns.LastOrDefault
            rcc.AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
            ' Adiciona linhas
            .Rows.Add(9)
        End With
    End Sub

    ''' <summary>
    ''' Closes the form even when CheckExitForm throws, and always reports True.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            AGEControls.CheckExitForm(ActiveControl)
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function

    Private Sub ProdutoEmb_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        ' Publishes this form's handle through the main window's DDE control and resets the
        ' toolbar buttons.
        AGEMDI.DDE.Text = CStr(CInt(Handle))
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub

    ''' <summary>
    ''' Removes this form's query registration, releases the error provider and background image,
    ''' and resets the toolbar buttons.
    ''' </summary>
    Private Sub ProdutoEmb_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        Noticia = Nothing
        BackgroundImage = Nothing
        Aplicacao.MenuBotoes(0, 0, 0, 0, 0, 0)
    End Sub

End Class
