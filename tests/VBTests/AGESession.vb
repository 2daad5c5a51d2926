Imports System.Data.SqlClient
Imports System.Reflection

''' <summary>
''' What the tests share: AGE's main window built from its dictionary (as AGEMDI_Load builds it, without
''' the rest of its start), the session of the seeded administrator on the SQL Server stand-in that
''' tests/run starts, private handlers called by name, and the message boxes the code shows, answered.
''' </summary>
Friend Module AGESession
    Friend ReadOnly Pasta As String = Path.GetDirectoryName(GetType(AGESession).Assembly.Location)

    Friend Function MainWindow() As AGE.AGEMDI
        Dim mdi As AGE.AGEMDI = AGE.My.MyProject.Forms.AGEMDI
        If mdi.Controls("Menu") Is Nothing Then
            ' The services' ports as tests/run and stubs/services take them (AGE_SQL_PORT, AGE_SMTP_PORT).
            AGE.My.Settings("Servidor") = "127.0.0.1," & Ambiente("AGE_SQL_PORT", "14330")
            AGE.My.Settings("SMTPHost") = "127.0.0.1"
            AGE.My.Settings("SMTPPorta") = CInt(Ambiente("AGE_SMTP_PORT", "12525"))
            AGE.My.Settings("SMTPSsl") = False
            ' The web services' stand-ins (stubs/services: the ports after AGE_HTTP_PORT unless set).
            Dim web = CInt(Ambiente("AGE_HTTP_PORT", "18031"))
            AGE.My.Settings("URLMercos") = $"http://127.0.0.1:{Ambiente("AGE_MERCOS_PORT", web + 1)}/api/v1/"
            AGE.My.Settings("URLCorreios") = $"http://127.0.0.1:{Ambiente("AGE_CEP_PORT", web + 2)}/SigepMasterJPA/AtendeClienteService/AtendeCliente"
            AGE.My.Settings("URLIBGE") = $"http://127.0.0.1:{Ambiente("AGE_IBGE_PORT", web + 3)}/api/v1/localidades/estados/{{0}}/municipios"
            AGE.My.Settings("URLGTIN") = $"http://127.0.0.1:{Ambiente("AGE_GTIN_PORT", web + 4)}/ws/ccgConsGTIN/ccgConsGTIN.asmx"
            AGE.My.Settings("HostInternet") = "127.0.0.1"
            ETL.Global.PathXML = Path.Combine(Pasta, "XML") & "\"
            OForm.Funcs.XESeletor(mdi.Controls, "AGEMDI")
            ETL.Global.keyApl = mdi.Controls("IDAPL").Text
            AGE.AGEDeclares.tbForms = New DataTable
            AGE.AGEDeclares.tbForms.Columns.Add("hwForm", GetType(IntPtr))
            AGE.AGEDeclares.tbForms.Rows.Add(mdi.DDE.Handle)
        End If
        Return mdi
    End Function

    Friend Function Ambiente(nome As String, padrao As String) As String
        Dim v = Environment.GetEnvironmentVariable(nome)
        Return If(String.IsNullOrEmpty(v), padrao, v)
    End Function

    ''' <summary>Logs in through the login dialog's own handler; True when the session opened.</summary>
    Friend Function Login(usuario As String, senha As String) As Boolean
        Using l As New AGE.SQLLogin
            l.Show(MainWindow())
            l.Controls("Usuario").Text = usuario
            l.Controls("Senha").Text = senha
            Chama(l, "Entrar", l.Controls("Entrar"))
        End Using
        Return AGE.AGEDeclares.Mula.Sucesso
    End Function

    ''' <summary>Shows a screen in the main window.</summary>
    Friend Function Abre(f As Form) As Form
        f.Show(MainWindow())
        Return f
    End Function

    ''' <summary>Fills the fields (name, text) and presses the grid screen's save button.</summary>
    Friend Function Grava(f As Form, ParamArray campos() As String) As List(Of String)
        For i = 0 To campos.Length - 1 Step 2
            f.Controls(campos(i)).Text = campos(i + 1)
        Next
        Return Mensagens(Sub() Chama(f, "InsertGrid", f.Controls("GradeIns")))
    End Function

    Friend Function Linha(f As Form, coluna As String, valor As String) As DataGridViewRow
        Return CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).FirstOrDefault(Function(r) r.Cells(coluna).FormattedValue.ToString = valor)
    End Function

    ''' <summary>Presses the grid screen's delete key on the row, answering Yes.</summary>
    Friend Function Exclui(f As Form, linha As DataGridViewRow) As List(Of String)
        f.ActiveControl = f.Controls("dgdados")
        Return Mensagens(Sub() Chama(f, "RemoveRow", linha), DialogResult.Yes)
    End Function

    ''' <summary>Types the value and leaves the field as the user does: its Get or callfunction runs.</summary>
    Friend Function Digita(f As Form, campo As String, valor As String) As Boolean
        Dim c = f.Controls.Find(campo, True).First
        c.Text = valor
        Return OForm.Funcs.VDActiveControl(c)
    End Function

    ''' <summary>Presses the key on the control as the message loop does: its PreProcessMessage (ProcessCmdKey, the
    ''' dialog keys), then, when none took it, its WndProc (KeyDown, the grid's key handling).</summary>
    Friend Sub Tecla(c As Control, k As Keys)
        Dim m = Message.Create(c.Handle, &H100, New IntPtr(CInt(k)), IntPtr.Zero)
        If Not c.PreProcessMessage(m) Then Chama(c, "WndProc", m)
    End Sub

    ''' <summary>The control with the focus, the one a key press goes to (Nothing when none has it).</summary>
    Friend Function Focado(c As Control) As Control
        If c.Focused Then Return c
        Return c.Controls.Cast(Of Control).Select(Function(x) Focado(x)).FirstOrDefault(Function(x) x IsNot Nothing)
    End Function

    Friend Function Chama(obj As Object, metodo As String, ParamArray args() As Object) As Object
        Return obj.GetType().InvokeMember(metodo, BindingFlags.InvokeMethod Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.IgnoreCase, Nothing, obj, args)
    End Function

    ''' <summary>Runs acao, answering every message box it shows with resposta; returns their texts.</summary>
    Friend Function Mensagens(acao As Action, Optional resposta As DialogResult = DialogResult.OK) As List(Of String)
        Dim vistas As New List(Of String), lidas As New HashSet(Of Form)
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.Cast(Of Form).Where(Function(x) x.GetType.Name = "MessageBoxForm").ToList()
                                       ' A box still open at the next tick (its modal loop had not begun) is answered again, not counted again.
                                       If lidas.Add(f) Then vistas.Add(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                                       f.DialogResult = resposta
                                   Next
                               End Sub
            t.Start()
            acao()
        End Using
        Return vistas
    End Function

    ''' <summary>Runs acao while a timer, in the look-up list it opens (ETLBrowse), picks the row of the code
    ''' with Enter, or with a double click (as the window gets it: down, up, double click, up) when duplo, or, with
    ''' no code, presses Esc on the list; returns the messages shown.</summary>
    Friend Function NaLista(codigo As String, acao As Action, Optional duplo As Boolean = False) As List(Of String)
        Dim escolheu = False
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim b = Application.OpenForms.OfType(Of ETL.ETLBrowse).FirstOrDefault(Function(x) x.Visible)
                                   If b Is Nothing Then Return
                                   ' A pick that failed in the screen leaves its list open: it is closed.
                                   If escolheu Then b.Close() : Return
                                   escolheu = True
                                   Dim lista As DataGridView = b.Controls("fgBrowse")
                                   If codigo IsNot Nothing Then lista.CurrentCell = lista.Rows.Cast(Of DataGridViewRow).First(Function(r) r.Cells("Codigo").FormattedValue.ToString = codigo).Cells("Codigo")
                                   Dim rc = lista.GetCellDisplayRectangle(0, lista.CurrentCell.RowIndex, False), ponto = New IntPtr((rc.Top + 5) << 16 Or (rc.Left + 5))
                                   b.BeginInvoke(Sub() If duplo Then Array.ForEach({&H201, &H202, &H203, &H202}, Sub(m) Chama(lista, "WndProc", Message.Create(lista.Handle, m, New IntPtr(If(m = &H202, 0, 1)), ponto))) Else Tecla(lista, If(codigo Is Nothing, Keys.Escape, Keys.Enter)))
                               End Sub
            t.Start()
            Return Mensagens(acao)
        End Using
    End Function

    ''' <summary>Runs acao, an export of a search; the workbooks it wrote (the Excel stand-in writes each new one
    ''' to Temp\ of the program's folder), removed once listed.</summary>
    Friend Function Planilhas(acao As Action) As List(Of String)
        Dim temp = Path.Combine(Application.StartupPath, "Temp"), antes = Now.AddSeconds(-1)
        acao()
        Dim novas = Directory.GetFiles(temp, "*.xlsx").Where(Function(x) File.GetLastWriteTime(x) >= antes).ToList
        novas.ForEach(AddressOf File.Delete)
        Return novas
    End Function

    ''' <summary>Runs acao, choosing the first line of the list it shows and closing the report it
    ''' opens; the rows of the report's header and body (when it has one).</summary>
    Friend Function Relatorio(acao As Action) As List(Of Integer)
        Dim linhas As New List(Of Integer), escolheu = False
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim r = Application.OpenForms.OfType(Of AGE.FReport).FirstOrDefault(Function(x) x.Visible)
                                   If r IsNot Nothing Then
                                       linhas.AddRange({"Cabecalho", "Corpo"}.SelectMany(Function(n) r.Controls.Find(n, True).OfType(Of DataGridView)).Select(Function(g) CType(g.DataSource, DataTable).Rows.Count))
                                       r.Close()
                                   End If
                                   Dim b = Application.OpenForms.OfType(Of ETL.ETLBrowse).FirstOrDefault(Function(x) x.Visible)
                                   If b Is Nothing OrElse escolheu OrElse CType(b.Controls("fgBrowse"), DataGridView).CurrentRow Is Nothing Then Return
                                   escolheu = True
                                   b.BeginInvoke(Sub() Chama(b, "Escolha"))
                               End Sub
            t.Start()
            acao()
        End Using
        Return linhas
    End Function

    ''' <summary>Runs acao, answering the printer dialog and the print preview it shows (the preview once its
    ''' pages are made); the dialogs' type names and the preview's page count.</summary>
    Friend Function Visualizacao(acao As Action) As (Dialogos As List(Of String), Paginas As Integer)
        Dim dialogos As New List(Of String), paginas As Drawing.Printing.PreviewPageInfo() = Nothing
        Using t As New Timer With {.Interval = 200}
            AddHandler t.Tick, Sub()
                                   ' The printer dialog and the preview (not the page generation's status window).
                                   For Each d In Application.OpenForms.Cast(Of Form).Where(Function(x) TypeOf x Is PrintPreviewDialog OrElse x.GetType.Name = "DialogForm").ToList()
                                       If TypeOf d Is PrintPreviewDialog Then
                                           paginas = CType(d, PrintPreviewDialog).PrintPreviewControl.GetType.GetField("page_infos", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(CType(d, PrintPreviewDialog).PrintPreviewControl)
                                           If paginas Is Nothing Then Continue For
                                       End If
                                       dialogos.Add(d.GetType.Name)
                                       d.DialogResult = DialogResult.OK
                                   Next
                               End Sub
            t.Start()
            acao()
        End Using
        Return (dialogos, If(paginas Is Nothing, 0, paginas.Length))
    End Function

    ''' <summary>Runs acao while a timer, in the EditControl dialog it opens, fills a field (in its panels or not), leaves it
    ''' for the button (as a click does) and presses the button (ExecuteCall).</summary>
    Friend Function NaEdicao(botao As String, campo As String, valor As String, acao As Action) As List(Of String)
        Dim passo = 0
        Using t As New Timer With {.Interval = 150}
            AddHandler t.Tick, Sub()
                                   Dim d = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(x) x.Name = "EditControl" AndAlso x.Visible)
                                   If d Is Nothing Then Return
                                   passo += 1
                                   If passo = 1 Then
                                       If campo <> "" Then d.Controls.Find(campo, True)(0).Text = valor
                                       d.Controls.Find(botao, True)(0).Focus()
                                   ElseIf passo = 2 Then
                                       Chama(d, "ExecuteCall", d.Controls.Find(botao, True)(0))
                                   Else
                                       d.Close()
                                   End If
                               End Sub
            t.Start()
            Return Mensagens(acao, DialogResult.Yes)
        End Using
    End Function

    ''' <summary>Runs sql, its values given as @p0, @p1…; returns the first column of the first row.</summary>
    Friend Function Consulta(sql As String, ParamArray valores() As Object) As Object
        Using c As New SqlCommand(sql, ETL.Global.SQLConnect)
            For i = 0 To valores.Length - 1 : c.Parameters.AddWithValue("@p" & i, valores(i)) : Next
            Return c.ExecuteScalar()
        End Using
    End Function
End Module
