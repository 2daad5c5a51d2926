' Runs a form that loads one label definition and its data rows, then sends the chosen range of
' labels to a label printer through an ACBrETQ instance. On load, the owner form may be handed
' this form first, SetETQ fills the fields from the label's record, and GetEtiquetas loads the
' rows to print into dtETQ while storing the highest counter back on the label record in one
' transaction. Printing runs vdPrint, then ConfigETQ, then Print, which reads an XML layout file
' and draws each element per row. The printer object lives in ACETQ across prints and is released
' when the form closes.
Imports ACBrLib.Core.ETQ
Imports System.Data.SqlClient

Public Class PrintETQ
    ''' <summary>
    ''' Created on first use by ConfigETQ and reused by later prints; closed and disposed in
    ''' FormClosed.
    ''' </summary>
    Private ACETQ As ACBrLib.ETQ.ACBrETQ
    Private XMLLayout As String
    Private Qry As String
    ''' <summary>
    ''' Rows to print, filled by GetEtiquetas; vdPrint uses its row count as the upper bound of the
    ''' range, and Print walks its rows in order.
    ''' </summary>
    Private dtETQ As New DataTable

    Private Sub PrintETQ_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        ' If the selector check on this form's controls fails, the form closes before any owner
        ' call or query runs.
        If Not OForm.Funcs.XESeletor(Controls, Name.ToString) Then
            Close()
            Exit Sub
        End If
        ' Finds a non-public instance method named CargaETQ on the owner form, ignoring case, so
        ' the caller can fill this form's controls before SetETQ reads them.
        Dim mi = Owner.GetType().GetMethod("CargaETQ", Reflection.BindingFlags.IgnoreCase Or
                                            Reflection.BindingFlags.NonPublic Or
                                            Reflection.BindingFlags.Instance)
        ' Opened from the menu (AGEMDI has no CargaETQ) no label is handed over, so SetETQ finds none
        ' and the screen closes with its message instead of the load throwing.
        If mi IsNot Nothing Then
            ' The method is bound as a function taking a Form and returning Boolean; a CargaETQ
            ' with any other signature makes CreateDelegate throw during load.
            Dim oDelegate = CType([Delegate].CreateDelegate(GetType(Func(Of Form, Boolean)), Owner, mi), Func(Of Form, Boolean))
            Dim oRet = oDelegate(Me)
        End If
        ' Rows are loaded only after the label record was found, so GetEtiquetas can rely on the
        ' Query and EtiquetaNr fields that SetETQ filled.
        If Not SetETQ() Then
            MessageBox.Show("Não foi possivel obter dados da Etiqueta " + Controls("Etiqueta").Text, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            Close()
        Else
            GetEtiquetas()
        End If

    End Sub


    Private Function SetETQ() As Boolean

        ' The query name and number come from the Get element of the XML kept in the EtiquetaNr
        ' control's Tag.
        Dim oEstru As XElement = XElement.Parse(Controls("EtiquetaNr").Tag).Element("Get")
        Dim query() As String = DBSQL.Funcs.GetQuery(Name, oEstru.Attribute("query").Value, oEstru.Attribute("number").Value)
        Dim dtEtiqueta As New DataTable

        ' An empty first entry means no query text was returned for this form, which the load path
        ' reports and then closes on.
        If query(0) = "" Then Return False

        Dim lsCtrls As New List(Of TextBox)
        lsCtrls.Add(DirectCast(Controls("EtiquetaNr"), TextBox))
        Dim lsParams As New List(Of SqlParameter)
        ' The EtiquetaNr box is the only control turned into SQL parameters, so the label number
        ' it holds selects the record.
        DBSQL.Funcs.CtrlsParameters(lsCtrls, lsParams, False)
        Using dad As New SqlDataAdapter(query(0), ETL.Global.SQLConnect)
            dad.SelectCommand.Parameters.AddRange(lsParams.ToArray())
            dad.Fill(dtEtiqueta)
        End Using

        If dtEtiqueta.Rows.Count > 0 Then
            'Preenche fields de formularios
            Dim ctrls = From Ctr In Controls.OfType(Of Control).ToList
             Where dtEtiqueta.Columns.Contains(Ctr.Name)
             Order By Ctr.TabIndex
            ' Only controls whose names match a column of the result are filled, taken in tab
            ' order, from the first row alone.
            OForm.Funcs.DROfControls(ctrls, dtEtiqueta.Rows(0))

            'Preenche controles de impressora
            ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, {".prt"})
            ' Printer-related controls are left enabled only when the record has no stored
            ' printer, so a stored one cannot be changed here.
            Dim Prt = dtEtiqueta.Rows(0)("Impressora").ToString = ""
            For Each Ctr In ctrls
                Ctr.Enabled = Prt
            Next

            'Preenche controles de personalizados
            ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, {".p1"})
            ' Each custom group is enabled unless its label column reads "Não definido"; Print
            ' later prints only those Personal fields that are enabled.
            Prt = dtEtiqueta.Rows(0)("lPersonal1").ToString <> "Não definido"
            For Each Ctr In ctrls
                Ctr.Enabled = Prt
            Next
            ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, {".p2"})
            Prt = dtEtiqueta.Rows(0)("lPersonal2").ToString <> "Não definido"
            For Each Ctr In ctrls
                Ctr.Enabled = Prt
            Next
            ctrls = OForm.Controls.SelectCtrls(Controls.OfType(Of Control), "relation", False, {".p3"})
            Prt = dtEtiqueta.Rows(0)("lPersonal3").ToString <> "Não definido"
            For Each Ctr In ctrls
                Ctr.Enabled = Prt
            Next

            ' Every freshly loaded label starts at one copy, whatever the record held.
            Controls("Copias").Text = "1"

            Return True
        Else
            Return False
        End If
    End Function
    Private Function ShowPrinters(ByVal sender As Control) As Boolean
        Dim Dados As New DataTable
        Dim Impress As String
        Dados.Columns.Add("Impressora", Type.GetType("System.String"))

        ' For user number -1000, a text file in the application's Temp folder is offered as a
        ' target ahead of the real printers.
        If AGEDeclares.EPC.UserNr = -1000 Then
            Dados.Rows.Add(Application.StartupPath + "\Temp\ETQ.txt")
        End If
        For Each Impress In Drawing.Printing.PrinterSettings.InstalledPrinters
            ' Each installed printer is prefixed with "RAW:"; the chosen string reaches
            ' Config.Porta as typed in the Impressora field.
            Dados.Rows.Add(String.Format("RAW:{0}", Impress))
        Next

        Dim Est As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag()))
        Dim Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, Est, Dados)
        Browse.Dispose()
        Dados.Clear()
        Dados.Dispose()

        Dim xRet As New XElement(XElement.Parse(sender.Tag.ToString()))
        ' The browse reports the pick through the sender's Tag XML, and the result is true only
        ' when its Browse element has choice="true".
        Return xRet.Element("Browse").Attribute("choice").Value = "true"
    End Function
    Private Function ShowModelos(ByVal sender As Control) As Boolean
        Dim Dados As New DataTable
        Dados.Columns.Add("Modelo", Type.GetType("System.String"))
        Dados.Columns.Add("ModeloNr", Type.GetType("System.Int32"))

        ' The numbers are what ConfigETQ casts from ModeloNr into Config.Modelo, and the names are
        ' what Print looks up as layout elements; "Nenhum" has no layout unless the file defines
        ' one.
        Dados.Rows.Add("Nenhum", 0)
        Dados.Rows.Add("PPLA", 1)
        Dados.Rows.Add("PPLB", 2)
        Dados.Rows.Add("ZPLII", 3)
        Dados.Rows.Add("EPL2", 4)

        Dim Est As New XElement(XElement.Parse(CType(Controls("GridStyle"), Label).Tag()))
        Dim Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, Est, Dados)
        Browse.Dispose()
        Dados.Clear()
        Dados.Dispose()

        Dim xRet As New XElement(XElement.Parse(sender.Tag.ToString()))
        Return xRet.Element("Browse").Attribute("choice").Value = "true"
    End Function
    ''' <summary>
    ''' Releases the form's query, clears the label rows and shuts the printer object if one was
    ''' created, then disposes the form.
    ''' </summary>
    Private Sub PrintETQ_FormClosed(sender As System.Object, e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        OForm.Funcs.DelFormquery(Name.ToString)
        Noticia.Clear()
        Me.BackgroundImage = Nothing
        dtETQ.Rows.Clear()
        dtETQ.Dispose()
        If ACETQ IsNot Nothing Then
            ACETQ.Close()
            ACETQ.Dispose()
        End If
        MyBase.Dispose()
        OForm.Funcs.ExitForm()
    End Sub

    Private Function ShowBrowse(ByVal sender As Control) As Boolean
        ' Unlike the printer and model lists, this browse gets no DataTable, so the grid style
        ' alone decides what is shown.
        Dim Est As New XElement(XElement.Parse(Controls("GridStyle").Tag()))
        Dim Browse As New ETL.ETLBrowse With {.ShowInTaskbar = False}
        Browse.ShowBrowse(sender, Est, Nothing)
        Browse.Dispose()

        Dim xRet As New XElement(XElement.Parse(sender.Tag.ToString()))
        Return xRet.Element("Browse").Attribute("choice").Value = "true"

    End Function


    ''' <summary>
    ''' Detaches the text validation handlers from a focused TextBox so leaving it while closing
    ''' does not run validation; other control types are left alone.
    ''' </summary>
    Private Function CheckExitForm() As Control
        If ActiveControl Is Nothing Then Return Nothing
        Dim cTipo As Type = ActiveControl.GetType
        If cTipo = GetType(TextBox) Then
            RemoveHandler ActiveControl.Validating, AddressOf OForm.Funcs.TextValidating
            RemoveHandler ActiveControl.Validated, AddressOf OForm.Funcs.TextValidated
            Return ActiveControl
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Any error from the handler removal is ignored so the close always goes ahead.
    ''' </summary>
    Private Function MeClose(sender As Galdenix.Button) As Boolean
        Try
            CheckExitForm()
        Catch ex As Exception
        End Try
        Close()
        Return True
    End Function

    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            Dim [cp] As CreateParams = MyBase.CreateParams
            ' ORs an extended window style bit into the parameters used when the window handle is
            ' created.
            cp.ExStyle = cp.ExStyle Or &H2000000
            Return [cp]
        End Get
    End Property

    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' F1 through F11 are taken over here and not passed on; F12 is excluded by the strict
        ' less-than and falls through to normal handling.
        If (keyData >= Keys.F1) And (keyData < Keys.F12) Then
            TeclasAcao(keyData)
            Return True
        End If
        If keyData = Keys.Back Then Return MyBase.ProcessCmdKey(msg, keyData)
        ' Alt+F4 goes through MeClose so the validation handlers are removed before closing.
        If keyData = (Keys.Alt Or Keys.F4) Then Return MeClose(Controls("MeClose"))
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    Private Sub TeclasAcao(ByVal Tecla As Keys)

        Select Case Tecla
            Case Keys.F1
                ' F1 opens a help search built from the form caption, with spaces turned into plus
                ' signs.
                Process.Start("https://support.example/support/search/solutions?sortBy=relevance&term=" + Replace(Me.Text, " ", "+"))
            Case Keys.F11
                ' F11 acts only while a debugger is attached, filling the DDE field of a new
                ' Programador form with this form's name twice.
                If System.Diagnostics.Debugger.IsAttached Then
                    Dim frmProgramador = New ETL.Programador()
                    frmProgramador.Controls("DDE").Text = Me.Name & "," & Me.Name & ","
                    Exit Sub
                End If
        End Select

    End Sub

    Private Function ConfigETQ() As Boolean
        Dim ret As Boolean = True
        ' A first print builds the printer object; later prints deactivate the existing one, and
        ' if that throws the object is replaced by a new one.
        If ACETQ Is Nothing Then
            ACETQ = New ACBrLib.ETQ.ACBrETQ("[Memory]", "")
        Else
            Try
                ACETQ.Desativar()
            Catch
                ACETQ.Close()
                ACETQ.Dispose()
                ACETQ = New ACBrLib.ETQ.ACBrETQ("[Memory]", "")
            End Try
        End If

        Try
            With ACETQ
                ' Port and model come from the form fields; a non-numeric ModeloNr makes CInt
                ' throw, which is caught below and makes the print stop.
                .Config.Porta = Controls("Impressora").Text
                .Config.Modelo = CInt(Controls("ModeloNr").Text)
                ' Avanco is zeroed here and later passed to FinalizarEtiqueta for each label.
                .Config.Avanco = 0
                .Config.PaginaDeCodigo = CType(0, ETQPageCode)
                .Config.LimparMemoria = False
                .Config.Unidade = CType(0, ETQUnidade)
            End With
        Catch ex As Exception
            ' A failed configuration is shown to the user and logged, and Print then stops before
            ' opening the layout.
            ret = False
            MessageBox.Show(ex.Message, "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.None)
            DGCodes.AGESaveLog("PrintETQ-ConfigETQ", ex.Message, "")
        End Try

        Return ret

    End Function

    Private Sub GetEtiquetas()

        'datase das etiquetas
        dtETQ.Rows.Clear()
        ' Item1 holds rows updated, Item2 the message for the user, Item3 the technical error
        ' written to the log.
        Dim result = (0, "", "")
        Dim scmdText = "Update Etiqueta set contador=@Contador where EtiquetaNr=@EtiquetaNr"

        ' Reading the rows and updating the counter share one transaction on the global
        ' connection, which must already be open, so the counter moves only if both succeed.
        Using vSQLTrans = ETL.Global.SQLConnect.BeginTransaction()
            Try
                Using dad As New SqlDataAdapter(Controls("Query").Text, ETL.Global.SQLConnect)
                    dad.SelectCommand.Transaction = vSQLTrans
                    dad.Fill(dtETQ)
                End Using
                If dtETQ.Rows.Count = 0 Then
                    ' An empty result is raised as a DataException so it is rolled back and shown,
                    ' but not logged because Item3 stays empty.
                    Throw New AGEClass.DataException("Não encontrada nenhuma informação para ser impressa!")
                End If

                ' The print range defaults to all loaded rows, 1 to the row count.
                Controls("De").Text = 1
                Controls("Ate").Text = dtETQ.Rows.Count
                ' Every row's Contador is parsed as a number and the largest is kept; for counters
                ' 5, 7 and 6 the label record is set to 7.
                Dim ult As Double = dtETQ.AsEnumerable().Max(Function(r) Double.Parse(r("Contador")))

                Using scmd As New SqlCommand With {
                    .CommandText = scmdText,
                    .Connection = ETL.Global.SQLConnect,
                    .Transaction = vSQLTrans}
                    scmd.Parameters.AddWithValue("@Contador", ult)
                    scmd.Parameters.AddWithValue("@EtiquetaNr", CDec(Controls("EtiquetaNr").Text))
                    result.Item1 = scmd.ExecuteNonQuery()
                    ' Zero rows updated means no Etiqueta row matched the number, which is treated
                    ' as a failure and rolled back.
                    If result.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Contador de Etiqueta")
                End Using
                vSQLTrans.Commit()
            Catch myEx As AGEClass.DataException
                vSQLTrans.Rollback()
                result.Item1 = 0
                result.Item2 = myEx.Message
            Catch ex As Exception
                ' Any other error is rolled back with a fixed user message, while the exception
                ' text goes to Item3 for the log.
                vSQLTrans.Rollback()
                result.Item1 = 0
                result.Item2 = "Não foi possível atualizar Contador de Etiqueta"
                result.Item3 = ex.Message
            End Try
        End Using

        ' Printing is enabled only when the counter update committed, since Item1 is reset to zero
        ' on every failure path.
        Controls("cmdPrint").Enabled = result.Item1 > 0
        If result.Item2 <> "" Then
            MessageBox.Show(result.Item2, Text, MessageBoxButtons.OK, MessageBoxIcon.None)
        End If
        If result.Item3 <> "" Then
            DGCodes.AGESaveLog(String.Format("{0}-GetEtiquetas", Name), result.Item2, result.Item3)
        End If
    End Sub
    Private Function vdPrint() As Boolean
        Dim bRet As Boolean = True
        ' Checks run in screen order and stop at the first problem; some of them restore a default
        ' value in the field before returning.
        If Controls("Impressora").Text = "" Then
            MessageBox.Show("Necessário informa impressora.", "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If Controls("ModeloNr").Text = "" Then
            MessageBox.Show("Necessário informa comunicação.", "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If
        If Controls("Copias").Text = "" Then
            MessageBox.Show("Necessário informar quantidade de cópias.", "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Controls("Copias").Text = 1
            Return False
        End If
        If Controls("De").Text = "" Then
            MessageBox.Show("Necessário informar etiqueta inicial para impressão.", "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Controls("De").Text = 1
            Return False
        End If
        If Controls("Ate").Text = "" Then
            MessageBox.Show("Necessário informar etiqueta final para impressão.", "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Controls("Ate").Text = dtETQ.Rows.Count
            Return False
        End If
        ' Val reads the leading number, so non-numeric text counts as 0 and passes this check.
        If Val(Controls("Ate").Text) > dtETQ.Rows.Count Then
            MessageBox.Show("Etiqueta final a ser impressa deve ser menor ou igual a " + CStr(dtETQ.Rows.Count), "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Controls("Ate").Text = dtETQ.Rows.Count
            Return False
        End If

        Return True
    End Function
    Private Function Print(ByVal sender As Galdenix.Button) As Boolean
        Dim bRet As Boolean = True
        Dim sPath As String
        Dim xETQ, xLayout As XElement

        If Not vdPrint() Then Return False
        ' Validation runs before configuration so the model field is known to be filled before
        ' CInt reads it.
        If Not ConfigETQ() Then Return False


        sPath = String.Format("{0}\Etiquetas\", Application.StartupPath)
        ' The layout file is looked up by the label name in the Etiquetas folder under the
        ' application's startup path.
        xETQ = OForm.Controls.OpenXElement(Controls("Etiqueta").Text, sPath)
        If xETQ Is Nothing Then
            Return False
        End If
        ' The layout is the child element named after the chosen model text, such as "PPLA", so
        ' each file can hold one layout per model.
        xLayout = xETQ.Element(Controls("Modelo").Text)
        If xLayout Is Nothing Then
            MessageBox.Show("Nenhum layout definido para o modelo " + Controls("Modelo").Text, "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End If

        Me.Cursor = Cursors.WaitCursor
        Try
            With ACETQ
                ' Print settings come from the file's ETQ/Config element; a missing attribute
                ' throws and is reported by the catch below.
                Dim xConfig As New XElement(xETQ.Element("ETQ").Element("Config"))
                .Config.Temperatura = CType(xConfig.Attribute("Temperatura").Value, Integer)
                .Config.DPI = CType(xConfig.Attribute("DPI").Value, Integer)
                .Config.Velocidade = CType(xConfig.Attribute("Velocidade").Value, Integer)
                .Config.MargemEsquerda = CType(xConfig.Attribute("MargemEsquerda").Value, Integer)
                .Ativar()
                Dim nCounter As Integer = 0
                For Each row As DataRow In dtETQ.Rows
                    nCounter += 1
                    ' Rows are numbered from 1; with De=2 and Ate=3 over five rows, only rows 2
                    ' and 3 are printed and the loop stops at row 4.
                    If nCounter < Val(Controls("De").Text) Then Continue For
                    If nCounter > Val(Controls("Ate").Text) Then Exit For

                    .IniciarEtiqueta()
                    ' Each child element of the model layout is one drawing command, dispatched by
                    ' its element name; unknown names are skipped.
                    For Each xItem As XElement In xETQ.Element(Controls("Modelo").Text).Elements
                        Select Case xItem.Name
                            Case "Caixa"
                                .ImprimirCaixa(
                                    CType(xItem.Attribute("Vertical").Value, Integer),
                                    CType(xItem.Attribute("Horizontal").Value, Integer),
                                    CType(xItem.Attribute("Largura").Value, Integer),
                                    CType(xItem.Attribute("Altura").Value, Integer),
                                    CType(xItem.Attribute("EspessuraVertical").Value, Integer),
                                    CType(xItem.Attribute("EspessuraHorizontal").Value, Integer)
                                    )
                            Case "Linha"
                                .ImprimirLinha(
                                    CType(xItem.Attribute("Vertical").Value, Integer),
                                    CType(xItem.Attribute("Horizontal").Value, Integer),
                                    CType(xItem.Attribute("Largura").Value, Integer),
                                    CType(xItem.Attribute("Altura").Value, Integer)
                                    )
                            Case "Texto"
                                ' For Texto, eTexto is literal text, while for TextoValue below it
                                ' names a column of the current row.
                                Dim text = PaddingText(xItem.Attribute("eTexto").Value, xItem)
                                .ImprimirTexto(
                                               CType(xItem.Attribute("Orientacao").Value, Integer),
                                               xItem.Attribute("Fonte").Value,
                                               CType(xItem.Attribute("MultiplicadorH").Value, Integer),
                                               CType(xItem.Attribute("MultiplicadorV").Value, Integer),
                                               CType(xItem.Attribute("Vertical").Value, Integer),
                                     CType(xItem.Attribute("Horizontal").Value, Integer), text,
                                                    CInt(xItem.Attribute("SubFonte").Value),
                                                    CBool(xItem.Attribute("ImprimirReverso").Value))
                            Case "TextoValue"
                                Dim text = PaddingText(row(xItem.Attribute("eTexto").Value), xItem)
                                .ImprimirTexto(
                                               CType(xItem.Attribute("Orientacao").Value, Integer),
                                               xItem.Attribute("Fonte").Value,
                                               CType(xItem.Attribute("MultiplicadorH").Value, Integer),
                                               CType(xItem.Attribute("MultiplicadorV").Value, Integer),
                                               CType(xItem.Attribute("Vertical").Value, Integer),
                                                    CType(xItem.Attribute("Horizontal").Value, Integer), text,
                                                    CInt(xItem.Attribute("SubFonte").Value),
                                                    CBool(xItem.Attribute("ImprimirReverso").Value))
                            Case "Barras"
                                .ImprimirBarras(
                                    CType(xItem.Attribute("Orientacao").Value, Integer),
                                    CType(xItem.Attribute("TipoBarras").Value, Integer),
                                    CType(xItem.Attribute("LarguraBarraLarga").Value, Integer),
                                    CType(xItem.Attribute("LarguraBarraFina").Value, Integer),
                                    CType(xItem.Attribute("Vertical").Value, Integer),
                                    CType(xItem.Attribute("Horizontal").Value, Integer),
                                    CType(row(xItem.Attribute("eTexto").Value), String),
                                    CType(xItem.Attribute("AlturaCodBarras").Value, Integer),
                                    CType(xItem.Attribute("ExibirCodigo").Value, Integer)
                                    )
                            Case "Logotipo"
                                .ImprimirImagem(
                                    CType(xItem.Attribute("MultiplicadorImagem").Value, Integer),
                                    CType(xItem.Attribute("Vertical").Value, Integer),
                                    CType(xItem.Attribute("Horizontal").Value, Integer),
                                    xItem.Attribute("eNomeImagem").Value
                                    )
                            Case "TextoPersonal"
                                ' Each enabled Personal field prints its row column at the same
                                ' position and style taken from this one element.
                                Dim Campos() As String = New String(2) {"Personal1", "Personal2", "Personal3"}
                                For Each Campo As String In Campos
                                    If Controls(Campo).Enabled Then
                                        .ImprimirTexto(
                                                       CType(xItem.Attribute("Orientacao").Value, Integer),
                                                       xItem.Attribute("Fonte").Value,
                                                       CType(xItem.Attribute("MultiplicadorH").Value, Integer),
                                                       CType(xItem.Attribute("MultiplicadorV").Value, Integer),
                                                       CType(xItem.Attribute("Vertical").Value, Integer),
                                                       CType(xItem.Attribute("Horizontal").Value, Integer),
                                                       CType(row(Campo), String),
                                                       CInt(xItem.Attribute("SubFonte").Value),
                                                       CBool(xItem.Attribute("ImprimirReverso").Value))
                                    End If
                                Next
                        End Select
                    Next
                    ' Each label is closed with the advance value set in ConfigETQ before the next
                    ' row starts.
                    .FinalizarEtiqueta(1, .Config.Avanco)
                Next
                ' All labels built above are sent at once with the copy count from the form, and
                ' the device is then deactivated.
                .Imprimir(CInt(Controls("Copias").Text), 0)
                .Desativar()
            End With
        Catch ex As Exception
            bRet = False
            MessageBox.Show(ex.Message, "Etiqueta", MessageBoxButtons.OK, MessageBoxIcon.None)
            DGCodes.AGESaveLog("PrintETQ-Print", ex.Message, "")
        End Try
        ' Placed after the Try block so the cursor is restored whether the print succeeded or
        ' failed.
        Me.Cursor = Cursors.Default

        Return bRet

    End Function
    ''' <summary>
    ''' Cuts text to MaxChar and left-pads it by TextAlign: with MaxChar 10 and "ABC", 7 spaces
    ''' remain; "32" adds CInt(3.5) = 4 spaces and "64" adds 7. Any other value returns the text
    ''' without padding.
    ''' </summary>
    Private Function PaddingText(ByVal texto As String, ByVal e As XElement) As String
        Dim max As Integer = CInt(e.Attribute("MaxChar").Value)

        If max < texto.Length Then texto = texto.Substring(0, max)
        Dim nSpace As Integer = max - texto.Length

        If nSpace > 0 Then
            Select Case e.Attribute("TextAlign").Value
                Case "32"
                    ' CInt rounds halves to even, so a gap of 5 gives 2 leading spaces while a gap
                    ' of 7 gives 4.
                    texto = String.Join("", Enumerable.Repeat(" ", CInt(nSpace / 2))) + texto
                Case "64"
                    texto = String.Join("", Enumerable.Repeat(" ", nSpace)) + texto
            End Select
        End If
        Return texto
    End Function
End Class
