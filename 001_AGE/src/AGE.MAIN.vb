' Main window of the application, which builds its side menu and pop-up menus from XML read from
' the database and opens child screens by creating types whose names come from that XML. On load
' it checks the executable date against dates fetched from a URL, runs the login dialog, lays out
' the menu and either opens the dashboard or shows the sales point's logo. Toolbar commands reach
' the active screen through the window handle kept as text in DDE: they first call a private
' method on it by reflection and otherwise send a command word as window text. On close it marks
' the user inactive, may mail the telemetry log, closes the remaining screens and then the shared
' connection.
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Reflection
Imports System.Globalization
Imports System.Net.Http
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Net
Imports FenvaRa
Imports Newtonsoft.Json

Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Runtime.InteropServices

Partial Public Class AGEMDI
    ''' <summary>
    ''' Ratio of the working-area size to the design size, set in AGEMDI_Load; e.g. a design width
    ''' of 1000 on a 1920-wide working area gives 1.92.
    ''' </summary>
    Dim xRatio As Double
    Dim yRatio As Double
    ''' <summary>
    ''' Fields of the downloaded version string split on ";": item 0 is the lowest accepted
    ''' executable date and item 1 is compared with the database's update date. Stays Nothing when
    ''' running under a debugger.
    ''' </summary>
    Dim aVdDates() As String
    Dim TTipForm As New ToolTip
    ''' <summary>
    ''' Namespace prefix joined to a menu's form attribute to build the type name of the screen to
    ''' create.
    ''' </summary>
    Dim NSpace As String = "AGE."
    Public Sub New()
        ' The tooltip is configured before InitializeComponent, so it is ready when AGEMDI_Load
        ' moves the button tips onto it.
        TTipForm.AutoPopDelay = 1000
        TTipForm.InitialDelay = 500
        TTipForm.ReshowDelay = 500
        TTipForm.ShowAlways = True
        InitializeComponent()
    End Sub
    Private Sub AGEMDI_DoubleClick(sender As Object, e As EventArgs) Handles Me.DoubleClick
        ' Double-clicking the window moves it back to the top-left corner of the screen.
        Me.Left = 0
        Me.Top = 0
    End Sub
    Private Sub SetMenuStrip(Rotina As ToolStripMenuItem, e As XElement, sender As Galdenix.Button)
        ' Name, Text and form are read without a null check, so every menu element must carry them
        ' or a NullReferenceException is thrown.
        Rotina.Name = e.Attribute("Name").Value

        If Not e.Attribute("ForeColor") Is Nothing Then
            ' Colours use HTML notation, so "#RRGGBB" and named colours are both accepted.
            Rotina.ForeColor = ColorTranslator.FromHtml(e.Attribute("ForeColor").Value)
        End If
        If Not e.Attribute("BackColor") Is Nothing Then
            Rotina.BackColor = ColorTranslator.FromHtml(e.Attribute("BackColor").Value)
        End If
        If Not e.Attribute("Font") Is Nothing Then
            Dim f As Font
            Dim f_cvt As New FontConverter()
            ' The font attribute is parsed by FontConverter from a string such as "Arial, 9pt";
            ' without it the item takes the font of the button's parent panel.
            f = CType(f_cvt.ConvertFromString(e.Attribute("Font").Value), Font)
            Rotina.Font = f
        Else
            Rotina.Font = sender.Parent.Font
        End If
        If Not e.Attribute("Image") Is Nothing Then
            Dim Img As New System.Drawing.Size
            Rotina.Image = OForm.Funcs.LoadImage(e.Attribute("Image").Value, Img, "\Recursos\")
        End If
        Rotina.Text = e.Attribute("Text").Value
        ' The form attribute is stored in Tag, where ShowMenuItem reads it to decide which screen
        ' to open or, for "me", which local method to run.
        Rotina.Tag = e.Attribute("form").Value
    End Sub
    Private Sub SetMenuSeparator(SepMenu As ToolStripSeparator, e As XElement)
        SepMenu.Name = e.Attribute("Name").Value

        If Not e.Attribute("ForeColor") Is Nothing Then
            SepMenu.ForeColor = ColorTranslator.FromHtml(e.Attribute("ForeColor").Value)
        End If
        If Not e.Attribute("BackColor") Is Nothing Then
            SepMenu.BackColor = ColorTranslator.FromHtml(e.Attribute("BackColor").Value)
        End If
    End Sub
    Private Function ShowMenu(sender As Galdenix.Button) As Boolean
        ' A session that another device took over or that was ended in the database closes the
        ' main window here instead of opening the menu.
        If Not CheckUserOn() Then
            Me.Close()
            Return False
        End If
        ' The button's Tag holds an XML fragment; only its direct "Menu" children become top-level
        ' entries.
        Dim ParentMenu As XElement = New XElement(XElement.Parse(sender.Tag.ToString))
        Dim Rotinas = From ele In ParentMenu.Elements()
                      Where ele.Name = "Menu"
                      Select ele
        ' A fragment with no Menu entries returns False and no menu is shown.
        If Rotinas.Count = 0 Then Return False
        Dim CtxMenu As New ContextMenuStrip
        CtxMenu.Name = sender.Name.ToString
        CtxMenu.AutoClose = True
        CtxMenu.AllowMerge = True
        CtxMenu.AutoSize = True
        CtxMenu.ShowImageMargin = False
        CtxMenu.BackColor = sender.Parent.BackColor
        CtxMenu.ShowCheckMargin = False
        For Each Rotina In Rotinas
            ' An entry whose form is "Separator" becomes a separator line; any other entry becomes
            ' an item whose children form its submenu.
            If Rotina.Attribute("form").Value <> "Separator" Then
                Dim SubMenus As New ToolStripMenuItem
                SetMenuStrip(SubMenus, Rotina, sender)
                CtxMenu.Items.Add(SubMenus)
                If Not SubMenus.Image Is Nothing Then
                    ' One item with an image is enough to turn on the image margin for the whole
                    ' menu.
                    CtxMenu.ShowImageMargin = True
                    CType(SubMenus.DropDown, ToolStripDropDownMenu).ShowImageMargin = True
                Else
                    CType(SubMenus.DropDown, ToolStripDropDownMenu).ShowImageMargin = False
                End If
                Dim cntSub As Integer = 0
                For Each SubMenu In Rotina.Elements
                    If SubMenu.Attribute("form").Value <> "Separator" Then
                        Dim SubItems As New ToolStripMenuItem
                        SetMenuStrip(SubItems, SubMenu, sender)
                        AddHandler SubItems.Click, AddressOf ShowMenuItem
                        SubMenus.DropDownItems.Add(SubItems)
                        cntSub += 1
                    Else
                        Dim SepMenu As New ToolStripSeparator
                        SetMenuSeparator(SepMenu, Rotina)
                        SubMenus.DropDownItems.Add(SepMenu)
                    End If
                Next
                ' An item with no clickable children opens its own screen; one with children only
                ' expands, because the handler is not attached to it.
                If cntSub = 0 Then AddHandler SubMenus.Click, AddressOf ShowMenuItem
            Else
                Dim SepMenu As New ToolStripSeparator
                SetMenuSeparator(SepMenu, Rotina)
                CtxMenu.Items.Add(SepMenu)
            End If
        Next
        ' With the panel docked left the menu opens 5 pixels to the right of the button; otherwise
        ' it opens below the panel, with its right edge lined up on the button's right edge.
        If sender.Parent.Dock = DockStyle.Left Then
            CtxMenu.Show((sender.Left + sender.Width + 5), sender.Top)
        Else
            CtxMenu.Show((sender.Left + sender.Width + sender.Parent.Left - CtxMenu.Width), sender.Parent.Top + sender.Parent.Height + 1)
        End If
        Dim item As ToolStripMenuItem = CType(CtxMenu.Items(0), ToolStripMenuItem)
        ' Selecting the first entry lets the keyboard start from it as soon as the menu appears.
        item.Select()

        Return True
    End Function
    Private Sub ShowMenuItem(sender As System.Object, e As System.EventArgs)
        Dim ControlName As String = CType(sender, ToolStripMenuItem).Tag.ToString
        ' Focus moves to the header title so the menu button does not keep it while the screen
        ' opens.
        Dim Header As Panel = CType(Me.Controls("Header"), Panel) : Header.Controls("Title").Focus()
        If ControlName <> "me" Then
            Me.Cursor = Cursors.WaitCursor
            Dim Frm As Form
            ' Forms are matched by Name, so an open form is reused only when its Name equals the
            ' tag value.
            ' A screen that closed itself in its Load stays listed, disposed, under Mono.
            Frm = (From RotinaOpen As Form In Application.OpenForms Where RotinaOpen.Name = ControlName And Not RotinaOpen.IsDisposed).FirstOrDefault
            If Not Frm Is Nothing Then
                Frm.BringToFront()
                Frm.Select()
            Else
                Dim chld As Form
                Try
                    ' Type.GetType looks for "AGE." plus the tag; an unknown name gives Nothing,
                    ' CreateInstance throws and the catch shows the not-found message.
                    chld = TryCast(Activator.CreateInstance(Type.GetType(NSpace & ControlName)), Form)
                    ' Under Mono a screen being disposed (after its FormClosed) leaves its owner as a control
                    ' leaves its parent; without a BindingContext of its own its grids then re-bind, and their
                    ' CellEnter/CellLeave run on what FormClosed released. With its own from the start they do not.
                    chld.BindingContext = New BindingContext
                    chld.Show(Me)
                    ' The background logo is hidden once any screen has been opened.
                    Me.Controls("dkMDI").Controls("lbLogotipo").Visible = False
                Catch ex As Exception
                    MessageBox.Show("Formulário não encontrado.", Me.Text)
                End Try
            End If
            Me.Cursor = Cursors.Default
        Else
            ' For "me" the item's Name is the method run on this window.
            LocalMetodo(CType(sender, ToolStripMenuItem).Name)
        End If
    End Sub
    Private Function ShowForm(sender As Control) As Boolean
        ' The form name here comes from the "form" attribute held in the control's XML tag, not
        ' from a menu item.
        Dim ControlName As String = OForm.XETag.Attribute(sender, "form")
        If ControlName <> "me" Then
            Dim Frm As Form
            Frm = (From RotinaOpen As Form In Application.OpenForms Where RotinaOpen.Name = ControlName And Not RotinaOpen.IsDisposed).FirstOrDefault
            If Not Frm Is Nothing Then
                Frm.BringToFront()
                Frm.Select()
            Else
                Dim chld As Form
                Try
                    chld = TryCast(Activator.CreateInstance(Type.GetType(NSpace & ControlName)), Form)
                    ' As in ShowMenuItem: the screen's grids do not re-bind as it is disposed.
                    chld.BindingContext = New BindingContext
                    chld.Show(Me)
                    Me.Controls("dkMDI").Controls("lbLogotipo").Visible = False
                Catch ex As Exception
                    MessageBox.Show("Formulário não encontrado.", Me.Text)
                End Try
            End If
        Else
            ' For "me" the control's own Name picks the method; the result of LocalMetodo is
            ' ignored and ShowForm always returns True.
            LocalMetodo(sender.Name)
        End If
        Return True
    End Function
    Private Function LocalMetodo(Metodo As String) As Boolean
        LocalMetodo = True
        Try
            ' The lookup ignores case and covers only non-public instance methods; it is invoked
            ' with no arguments, so only parameterless methods run.
            Dim m As MethodInfo = Me.GetType().GetMethod(Metodo, BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.InvokeMethod Or BindingFlags.IgnoreCase)
            m.Invoke(Me, New Object() {})
        Catch ex As Exception
            ' A missing method (m is Nothing) or a wrong argument count both end here and return
            ' False.
            Return False
        End Try
    End Function
    Private Sub FindFormquery()
        Dim dtPrinter As DataTable
        ' Reads every FormQuery row and shows the name and number of each one whose query text
        ' contains "grgecomp", ignoring case.
        dtPrinter = AUTIOSQL.RetDataTable("Select * From FormQuery", Nothing, Nothing, 0, False, False)
        For Each RW As DataRow In dtPrinter.Rows
            If InStr(RW("query").ToString.ToLower, "grgecomp") > 0 Then
                MsgBox(RW("Consulta") & " - " & RW("Numero"))
            End If
        Next
        MsgBox("Final leitura")
    End Sub
    Private Sub AGEMDI_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' The user is marked inactive and its device cleared; CheckUserOn reads these same two
        ' columns.
        AUTIOSQL.EXECSQL("UPDate Usuarios Set Ativo=0,Device=NULL Where UsuarioNr=" & EPC.UserNr, Nothing, "")
        ACBoleto.LimparLista()
        ACBoleto.Close()
        ACBoleto.Dispose()

        ' The log is mailed only outside the debugger.
        If Not Debugger.IsAttached Then
            Dim TextBody As String = ""
            Dim NameXML As String = Application.StartupPath & "\agelog.xml"
            Dim XMLLog As XmlDocument = LogMail()
            If Not XMLLog Is Nothing Then
                TextBody = "<p>Envio de log</p><br>" +
                       "<p><strong>Equipamento: </strong>" & Dns.GetHostName & "</p>" +
                       "<p><strong>Horário: </strong>" & DateTime.Now.ToString("dd/MM/yyyy - HH:mm") & "</p>"
                ' One row is not counted as a log entry: 4 rows report 3 entries, and a file with
                ' a single row sends nothing.
                Dim QtdReg As Integer = XMLLog.GetElementsByTagName("row").Count

                If QtdReg > 1 Then
                    Cursor.Current = Cursors.WaitCursor
                    DDE.Location = New Point(Me.Controls("dkMDI").Left + 5, Me.Controls("dkMDI").Top)
                    DDE.Size = New Point(600, DDE.Height + 8)
                    DDE.Visible = True
                    DDE.Text = "Encontrado log contendo " & QtdReg - 1 & " registro(s). Enviando dados para o suporte..."
                    DDE.Refresh()
                    ' The subject takes the header title without its leading spaces, and the XML
                    ' file goes as the attachment.
                    If Infra.EmailSuporte("Telemetria: " & Me.Controls("Header").Controls("Title").Text.TrimStart(Chr(32)), TextBody, "", NameXML) Then
                        Dim Node As XmlNode = XMLLog.FirstChild
                        ' After a send the first node keeps only a copy of its first child, so the
                        ' next run starts with that single row again.
                        Dim childNode As XmlNode = XMLLog.FirstChild.ChildNodes(0)
                        Node.RemoveAll()
                        XMLLog.DocumentElement.AppendChild(XMLLog.ImportNode(childNode, True))
                        XMLLog.Save(Application.StartupPath & "\AGELog.xml")
                    End If
                    DDE.Text = ""
                    DDE.Refresh()
                    DDE.Visible = False
                    Cursor.Current = Cursors.Default
                End If
            End If
        End If

        ' The screens still open close first: their FormClosed still reads tbForms.
        Dim personalForm As Form
        ' ToList takes a snapshot first, because each Close removes the form from OpenForms while
        ' the loop runs.
        For Each personalForm In My.Application.OpenForms.Cast(Of Form).ToList()
            personalForm.Close()
        Next personalForm
        If Not tbForms Is Nothing Then
            tbForms.Clear()
            tbForms = Nothing
        End If
        ' The shared connection is closed only when it exists and is open.
        If Not IsNothing(ETL.Global.SQLConnect) Then
            If ETL.Global.SQLConnect.State = ConnectionState.Open Then
                ETL.Global.SQLConnect.Close()
                ETL.Global.SQLConnect.Dispose()
            End If
        End If

    End Sub
    Private Function CallMetodo(nHandle As IntPtr, Metodo As String) As Boolean

        CallMetodo = True
        Dim cntrl As Control, m As MethodInfo
        Try
            cntrl = Control.FromHandle(nHandle)
            ' Unlike LocalMetodo the name is case-sensitive, and the method must be a non-public
            ' instance method of the screen's own type.
            m = cntrl.GetType().GetMethod(Metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.InvokeMethod)
            Dim P As ParameterInfo() = m.GetParameters
            ' A method with no parameters gets no arguments; any other gets a single True.
            If P.Count = 0 Then
                m.Invoke(cntrl, New Object() {})
            Else
                m.Invoke(cntrl, New Object() {True})
            End If
        Catch ex As Exception
            ' A handle that does not belong to a control of this process gives Nothing, and the
            ' resulting exception returns False like a missing method does.
            Return False
        End Try
    End Function
    Private Sub AGEMDI_Load(sender As Object, e As EventArgs) Handles Me.Load
        ETL.Global.PathXML = Application.StartupPath.ToString & "\\XML\\"
        ETL.Global.IsDebug = True

        ' A False from XESeletor ends the application before login.
        If Not OForm.Funcs.XESeletor(Me.Controls, Me.Name.ToString) Then
            Me.Close()
            Exit Sub
        End If
        ETL.Global.keyApl = Me.Controls("IDAPL").Text

        Dim ControlsEntry As IEnumerable(Of Control) = OForm.XETag.ControlsEntry(Me.Controls.OfType(Of Control), New Generic.List(Of Control), {"Button"}, "type", {"fragbutton"}, "[")
        ' For each fragment button the tip moves from TipLabel to the shared tooltip on its first
        ' child control, and TipLabel is cleared.
        For Each Pbutton As Galdenix.Button In ControlsEntry
            TTipForm.SetToolTip(Pbutton.Controls(0), Pbutton.TipLabel.ToString)
            Pbutton.TipLabel = ""
        Next

        Dim ideal As CultureInfo = CultureInfo.InstalledUICulture
        xRatio = Me.Width
        yRatio = Me.Height
        ' The size is read before and after the window fills the working area, so each ratio is
        ' new size divided by old size.
        Me.Size = Screen.PrimaryScreen.WorkingArea.Size
        xRatio = (Me.Width / xRatio)
        yRatio = (Me.Height / yRatio)
        Dim iWidth As Integer = Me.Size.Width
        Dim iHeight As Integer = Me.Size.Height
        MyBase.Show()

        If Not Debugger.IsAttached Then
            Dim entryAssembly As Assembly = Assembly.GetEntryAssembly()
            Dim exeInfo As System.IO.FileInfo = New System.IO.FileInfo(entryAssembly.Location)
            Dim dateCreated As DateTime = exeInfo.LastWriteTime
            Try
                ' The downloaded text is ";"-separated; an empty or failed download gives an empty
                ' first field and skips the check.
                Dim vRet As String = Me.GetDownLoadString(My.Settings.URLVersao)
                aVdDates = vRet.Split(CChar(";"))
                If aVdDates(0) <> "" Then
                    ' The executable's last-write date, with its time removed, is compared with
                    ' field 0; an older file needs the update.
                    If DateTime.Compare(CDate(dateCreated.ToShortDateString), CDate(aVdDates(0))) < 0 Then
                        ' Both versions are shown as day counts from a fixed base date plus one.
                        If MsgBox(String.Format("Necessário atualizar sua versão para utilizar o sistema!{0}" & vbCrLf & "Versão Atual: {1} - Nova Versão: {2}{3}{4}" & vbCrLf & "Deseja iniciar a atualização?", New Object() {vbCr, DateDiff(DateInterval.Day, CDate("1900-01-01"), dateCreated) + 1, DateDiff(DateInterval.Day, CDate("1900-01-01"), CDate(aVdDates(0))) + 1, vbCr, vbCr}), MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Atualização Crítica") = MsgBoxResult.Yes Then
                            Process.Start(IO.Path.Combine(Application.StartupPath, "AGEUpdate.exe"))
                            Me.Close()
                        Else
                            End
                        End If
                    End If
                End If
            Catch ex As Exception
                ' Any error here, such as an unparsable date, is ignored and startup continues.
                ex = Nothing
            End Try
        End If

        SQLLogin.ShowDialog(Me)
        ' The login dialog reports its result through Mula.Sucesso; a failed login closes the
        ' window.
        If Not Mula.Sucesso Then
            Me.Close()
            Exit Sub
        End If

        Dim xMenu As String = CStr(AUTIOSQL.EXECSQL("Select Menu From Modelo", Nothing, ""))
        If xMenu = "" Then
            MessageBox.Show("Não foi possível localizar.", "Configuração Menus",
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
            Exit Sub
        End If

        ' The Menu column holds XML whose child elements are applied to the controls of the Menu
        ' panel.
        OForm.Funcs.XESetCtrls(Me.Controls("Menu").Controls, XElement.Parse(xMenu).Elements.ToList)

        ' Spacer labels are the Menu controls whose names start with "sep".
        Dim Labels As List(Of Label) = (From l In Me.Controls("Menu").Controls.OfType(Of Label)() Where l.Name.Substring(0, 3) = "sep").ToList
        Dim QtdButtons As Integer = Me.Controls("Menu").Controls.OfType(Of Galdenix.Button)().Count
        Dim hButtons As Integer = Me.Controls("Menu").Controls("Tools").Height
        For Each B As Galdenix.Button In Me.Controls("Menu").Controls.OfType(Of Galdenix.Button)()
            hButtons += B.Height
        Next
        ' The height left after Tools and all buttons is shared over QtdButtons - 1 gaps: a
        ' 600-pixel panel with a 100-pixel Tools and four 50-pixel buttons gives (600 - 300) / 3 =
        ' 100.
        Dim hSepar As Double = (Me.Controls("Menu").Height - hButtons) / (QtdButtons - 1)
        For Each lbl As Label In Labels : lbl.Height = CInt(hSepar) : Next

        EPC.IDApl = "AGE"
        ' tbForms lists window handles; its first row always holds DDE's handle.
        tbForms = New DataTable
        tbForms.Columns.Add("hwForm", GetType(IntPtr))   ' Handle da Janela DDE
        tbForms.Rows.Add(DDE.Handle)                     ' Carrega handle DDE

        Dim strPar As String = AUTIOSQL.GETPersonal(-1000, 1, 0, "")
        If Not Debugger.IsAttached And strPar <> "" Then
            ' The database's update date is compared with field 1 of the downloaded string; an
            ' older database only gets a warning, and startup goes on.
            If aVdDates IsNot Nothing AndAlso aVdDates.Length > 1 AndAlso DateTime.Compare(CDate(strPar), CDate(aVdDates(1))) < 0 Then
                MessageBox.Show(String.Format("Existe uma atualização do banco de dados pendente!{0}{1}Solicite ao usuário Administrador que realize a atualização para evitar erros e conflitos de versões.", vbCr, vbCr), "Atualização Pendente", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            End If
        End If

        Me.Controls("Menu").Visible = True
        mdiRect = Me.ClientRectangle
        ' The child area starts 2 pixels to the right of the side menu and 2 pixels below the
        ' header.
        mdiRect.X = Me.Controls("Menu").Width + 2
        mdiRect.Y = Me.Controls("Header").Height + 2

        mdiRect.Height = iHeight + Me.Controls("Header").Height
        mdiRect.Width = iWidth + Me.Controls("Menu").Width
        ETL.Global.mdiclient = mdiRect
        mdiTopClient = 1

        Me.Cursor = Cursors.WaitCursor
        ' DoEvents lets the window finish painting before the dashboard or logo loads.
        System.Windows.Forms.Application.DoEvents()

        If EPC.DashboardNr > 0 Then
            ShowForm(Me.Controls("Header").Controls("cmdDashboard"))

        Else
            Me.Controls("dkMDI").Controls("lbLogotipo").BackgroundImageLayout = ImageLayout.Center
            Dim Command As SqlCommand = ETL.Global.SQLConnect.CreateCommand
            ' The sales point number comes from a personal setting; its Logotipo column holds
            ' image bytes.
            Command.CommandText = "Select Logotipo  From PVenda Where PVendaNr=" + Aplicacao.DBNumber(Val(AUTIOSQL.GETPersonal(1500, 1, 0, "")))
            Dim Reader As SqlDataReader = Command.ExecuteReader
            If Reader.HasRows Then
                Reader.Read()
                ' An empty logo leaves the label without an image.
                If Reader(0).ToString <> "" Then
                    Dim Bmp As Bitmap
                    Dim ImgConv As New ImageConverter
                    Dim Blob As Byte() = CType(Reader(0), Byte())
                    Bmp = ImgConv.ConvertFrom(Blob)
                    CType(Me.Controls("dkMDI").Controls("lbLogotipo"), Label).BackgroundImage = Bmp
                End If
            End If
            Reader.Close() : Reader = Nothing
        End If

        ETL.Global.GridNavigation = False
        Me.Cursor = Cursors.Default
    End Sub
    Private Function MeClose(sender As Galdenix.Button) As Boolean

        ETL.Global.FError.Clear()
        If AUTIOSQL.CheckBDConect Then
            ' The query gives the whole days since the database's last finished backup, or -1 when
            ' there is none.
            Dim Q As String = "SELECT isnull(DATEDIFF(d,max(backup_finish_date),convert(date,GETDATE())),-1) UBackup " +
                              "FROM msdb.dbo.backupmediafamily INNER JOIN msdb.dbo.backupset ON msdb.dbo.backupmediafamily.media_set_id = msdb.dbo.backupset.media_set_id WHERE " +
                              "(msdb.dbo.backupset.database_name LIKE  '" & ETL.Global.SQLConnect.Database.Replace("'", "''") & "')"
            Dim nUbackup As Integer = CInt(Val(AUTIOSQL.EXECSQL(Q, Nothing, "")))
            ' -1 warns that no backup exists; more than 7 days, e.g. 10, warns that the backup is
            ' old; 0 to 7 passes quietly.
            If nUbackup < 0 Then
                MsgBox("Não existe informação de backup da base de dados " & ETL.Global.SQLConnect.Database & vbCr & vbCr &
                         "Considere efetuar um backup para segurança de suas informações!", MsgBoxStyle.Critical, "Backup")
            ElseIf nUbackup > 7 Then
                MsgBox("O último backup da base de dados " & ETL.Global.SQLConnect.Database & " foi realizado a " & nUbackup & " dias" & vbCr & vbCr &
                        "Considere efetuar um novo backup para segurança de suas informações!", MsgBoxStyle.Critical, "Backup")
            End If
        End If

        ' The window closes whether or not the backup check ran.
        Me.Close()

        Return True
    End Function
    Private Function MeMinimiza(sender As Galdenix.Button) As Boolean
        Me.WindowState = FormWindowState.Minimized
        Return True
    End Function
    Private Function LinkHP(sender As Galdenix.Button) As Boolean
        Process.Start("https://support.example/")
        Return True
    End Function
    Private Sub showdow()
        DDE.Visible = True
        ' DDE shows a download message here.
        DDE.Text = "Downloading AGE Setup"
    End Sub
    Private Sub Downloaded()
        ' The updater starts when its file exists; otherwise a message is shown, and the process
        ' ends either way.
        If File.Exists(Application.StartupPath & "\AGEUpdate.exe") Then
            Process.Start(IO.Path.Combine(Application.StartupPath, "AGEUpdate.exe"))
        Else
            Cursor.Current = Cursors.Default
            MsgBox(String.Format("Não foi possivel efetuar download da atualização.{0}Tente efetuar a atualização novamente!", CChar(vbCr)), CType(MsgBoxStyle.Information + MsgBoxStyle.OkOnly, MsgBoxStyle), "AGE - Atualização")
        End If
        End
    End Sub
    Private Sub CallFunctions_TextChanged(sender As Object, e As EventArgs) Handles CallFunctions.TextChanged
        Dim Text As String = CallFunctions.Text
        ' Only non-empty text is handled: clearing the box at the end raises this event again, and
        ' that second call exits here.
        If Text <> "" Then
            Text = ""
        Else
            Exit Sub
        End If
        Dim tools As Panel

        Mula.var = ""
        tools = CType(Me.Controls("Menu").Controls("Tools"), Panel)
        ' Mula.var is built from the "id" attributes of four tool buttons, then ";" and those of
        ' six header controls, always in this order.
        For Each id As String In New String() {"Anexo", "Exclui", "Inclui", "Limpar"}
            Mula.var += OForm.XETag.Attribute(tools.Controls(id), "id")
        Next
        Mula.var += ";"
        Dim Header As Panel = CType(Me.Controls("Header"), Panel)
        For Each BTNS As String In New String() {"LineBottom", "Fechar", "Minimiza", "Configuracao", "cmdUpdate", "Title"}
            Mula.var += OForm.XETag.Attribute(Header.Controls(BTNS), "id")
        Next
        CallFunctions.Text = ""
    End Sub
    Private Function UPDateForm(Sender As Galdenix.Button) As Boolean
        ' DDE's text holds the active screen's window handle as a number and is converted back
        ' into a handle here.
        Dim hform As IntPtr = CType(CLng(DDE.Text), IntPtr)
        ' When the direct call fails, the screen gets the command word as its window text instead,
        ' so it must react to text changes; the return value is True only on that path.
        If Not CallMetodo(hform, "UPDateForm") Then
            SetWindowText(hform, "gravar")
            Return True
        Else
            Return False
        End If
    End Function
    Private Function ClearEntry(Sender As Galdenix.Button) As Boolean
        Dim hform As IntPtr = CType(CLng(DDE.Text), IntPtr)
        ' Same as UPDateForm, with the method CancelInput and the command word "cancelinput".
        If Not CallMetodo(hform, "CancelInput") Then
            SetWindowText(hform, "cancelinput")
            Return True
        Else
            Return False
        End If
    End Function
    Private Function DeleteForm(Sender As Galdenix.Button) As Boolean
        Dim hform As IntPtr = CType(CLng(DDE.Text), IntPtr)
        ' Same as UPDateForm, with the method DeleteForm and the command word "delete".
        If Not CallMetodo(hform, "DeleteForm") Then
            SetWindowText(hform, "delete")
            Return True
        Else
            Return False
        End If
    End Function
    Private Function ShowAnexos(Sender As Galdenix.Button) As Boolean
        Dim hform As IntPtr = CType(CLng(DDE.Text), IntPtr)
        ' There is no window-text path here: when the call fails the function returns True and
        ' nothing else is sent.
        If Not CallMetodo(hform, "ShowAnexos") Then
            Return True
        Else
            Return False
        End If
    End Function
    Private Sub UpdateAGE()
        If MessageBox.Show("O sistema será encerrado automaticamente." & vbCr &
                            vbCr & "Confirma a atualização?", "Atualizar AGE",
                            MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.No Then

            Exit Sub
        End If
        ' The updater is started before the window closes, so FormClosed still runs its cleanup.
        Process.Start(IO.Path.Combine(Application.StartupPath, "AGEUpdate.exe"))
        Me.Close()
    End Sub
    Private Function GetDownLoadString(ByVal URL As String) As String
        Cursor.Current = Cursors.WaitCursor
        Try
            Using Client = New System.Net.WebClient
                ' These ServicePointManager settings apply to the whole process, so later HTTP
                ' calls also use TLS 1.2.
                ServicePointManager.Expect100Continue = True
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12
                ' The cache is bypassed on both the request policy and the header, so the version
                ' dates are always fetched again.
                Client.CachePolicy = New System.Net.Cache.RequestCachePolicy(System.Net.Cache.RequestCacheLevel.BypassCache)
                Client.Headers.Add("Cache-Control", "no-cache")
                Client.Encoding = System.Text.Encoding.UTF8
                Return Client.DownloadString(URL)
            End Using
        Catch ex As Exception
            Cursor.Current = Cursors.Default
            MessageBox.Show("Arquivo de configuração não encontrado." + System.Environment.NewLine + ex.Message, "Servidor Central", MessageBoxButtons.OK, MessageBoxIcon.None)
            ex = Nothing
            ' On failure the message is shown and "" is returned, which AGEMDI_Load treats as
            ' nothing to compare.
            Return ""
        End Try
    End Function
    Private Function LogMail() As XmlDocument
        Dim doc As New XmlDocument
        Dim NameXML As String = Application.StartupPath & "\agelog.xml"

        Try
            doc.Load(NameXML)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "XML Configuração",
                                MessageBoxButtons.OK,
                                MessageBoxIcon.None)
            ex = Nothing
            ' A missing or unreadable log returns Nothing after the message, and FormClosed then
            ' sends nothing.
            doc = Nothing
        End Try
        Return doc
    End Function
    Private Function CheckUserOn() As Boolean
        ' User number -1000 skips the session check.
        If ETL.Global.keyUserNr = -1000 Then Return True
        Dim Ativo As Integer = -1
        Dim Device As String = ""

        Dim SQL As String = "Select Ativo,Device from usuarios where usuarionr=@UserNr"
        Using Command As New SqlCommand With {.CommandText = SQL, .Connection = ETL.Global.SQLConnect}
            Command.Parameters.AddWithValue("@UserNr", ETL.Global.keyUserNr)
            Using Reader As SqlDataReader = Command.ExecuteReader
                ' When several rows match, the last one wins; when none match, Ativo stays -1 and
                ' Device stays "", so the host-name test fails.
                While Reader.Read
                    Ativo = CInt(Reader(0))
                    Device = Reader(1).ToString
                End While
            End Using
        End Using
        CheckUserOn = True
        ' The session ends when it is marked inactive or is recorded for a host other than this
        ' machine's.
        If Ativo = 0 Or Device <> Net.Dns.GetHostName Then
            MessageBox.Show(String.Format("A conexão de seu usuário foi encerrada.{0}{1}O sistema será finalizado!", CChar(vbCr), CChar(vbCr)),
                            "Conexão",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation)
            CheckUserOn = False
        End If
    End Function
End Class
