' Builds a local report from a tab-separated request left in Mula.argReport, then shows it in a
' borderless full-screen viewer or writes it to a PDF file. MontarReport reads the report file
' name, a query group with its query numbers, a caption parameter and a title from that request.
' It looks up the SQL for each query number and binds parameters from the calling form's controls
' and a grid row. It then fills the "Cabecalho" data source and an optional "Corpo" data source. A
' private method named by ExecCode can replace the header query through reflection, as
' BoomEtiqueta does for labels. The caption label doubles as a drag handle and a printer picker.
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WinForms
Public Class FReport
    ''' <summary>
    ''' Page index and page streams shared by CreateStream and PrintPage: rendered pages collect in
    ''' m_streams, and PrintPage walks them in order.
    ''' </summary>
    Private m_currentPageIndex As Integer
    Private m_streams As IList(Of IO.Stream)
    ''' <summary>
    ''' Drag state shared by the caption's MouseDown, MouseMove and MouseUp handlers.
    ''' </summary>
    Private isMouseDown As Boolean = False
    Private mouseOffset As Point

    Private Sub FReport_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Clears the request so a later report never reuses this one's parameters.
        Mula.argReport = ""
    End Sub

    Private Sub FReport_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Size = AGEMDI.Size
        TopMost = True
        ' The final size is the primary screen's working area, and Resize moves the form to the
        ' origin, so the viewer covers the screen.
        Size = Screen.PrimaryScreen.WorkingArea.Size
    End Sub

    ''' <summary>
    ''' Asks for confirmation when the chosen printer name is anything other than "Azul"; answering
    ''' No sets Cancel and stops the print.
    ''' </summary>
    Public Sub Report_PrintingBegin(sender As Object, e As ReportPrintEventArgs)
        Dim objSettings As System.Drawing.Printing.PrinterSettings = e.PrinterSettings
        If e.PrinterSettings.PrinterName <> "Azul" Then
            Dim vResult As DialogResult
            vResult = MessageBox.Show("Printer não é a Azul, deseja continuar?", Me.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If vResult = DialogResult.Yes Then
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mula.argReport must be set before the call, and Ctrls needs at least one control, because
    ''' Ctrls(0) locates the owner form. ExecCode names a private instance method taking (query,
    ''' report file, parameters) and returning a DataTable. Printm = 1 opens in print layout. A
    ''' non-empty ArqName exports a PDF instead of showing the form.
    ''' </summary>
    Public Sub MontarReport(
        Ctrls As Control.ControlCollection,
        dgr As DataGridViewRow,
        Optional ExecCode As String = "",
        Optional Printm As Integer = 1,
        Optional ArqName As String = ""
    )
        Dim aFormTab As String = ""
        ' A Tag of "grid" on the calling form makes grid cells take precedence over controls when
        ' binding parameters.
        If Ctrls(0).FindForm().Tag IsNot Nothing Then
            aFormTab = Ctrls(0).FindForm().Tag.ToString
        End If

        ' Fields: 0 is the report file, 1 is a ";" list, 2 is the "Caption" parameter value and 3
        ' is the title bar text. The shared values are cleared at once, so a repeated call needs a
        ' new request.
        Dim Splits As String() = Mula.argReport.Split(Microsoft.VisualBasic.vbTab)
        Mula.argReport = ""
        Mula.var = ""

        If Splits.Length > 3 Then
            lbCaption.Text = "      " & Splits(3)
        Else
            lbCaption.Text = "      Relatórios"
        End If

        ' Params(0) is the query group and the rest are query numbers. For example, "REL;1;2"
        ' gives Strqry(0) for the header and Strqry(1) for the body. VB upper bounds make each
        ' array Count-1 long.
        Dim Params As String() = Splits(1).Split(";")
        Dim Strqry(Params.Count - 2) As String
        Dim Pars(Params.Count - 2) As List(Of SqlClient.SqlParameter)
        Dim AGEQ As New AGEClass.AGEQuery
        Dim AGEV As New AGEForms.AGEValue
        Dim DGV As New AGEGrid.DGV
        For i = 1 To Params.Count - 1
            ' The fetched row must exist and have "Query" and "Componentes" columns. Componentes
            ' lists the comma-separated names to bind as parameters.
            Dim vQuery As String = AGEQ.QueryModel.Replace(":Consulta:", Params(0)).Replace(":Numero:", Params(i))
            Dim Tab As New DataTable
            Using trCon As New SqlDataAdapter(vQuery, SQLConnect)
                trCon.Fill(Tab)
            End Using
            Strqry(i - 1) = DBSQL.Funcs.DoisPontosToParameters(Tab.Rows(0).Item("Query").ToString)
            ' An empty Componentes leaves that Pars entry Nothing, and the fill steps check for
            ' this before adding parameters.
            If Tab.Rows(0).Item("Componentes").ToString <> "" Then
                Dim Cols() As String = Tab.Rows(0).Item("Componentes").ToString.Split(",")
                Select Case aFormTab
                    Case "grid"
                        Pars(i - 1) = DgvCtrlsParameters(dgr, Ctrls, Cols)
                    Case Else
                        Pars(i - 1) = CtrlsDgvParameters(Ctrls, dgr, Cols)
                End Select
            End If
            Tab.Clear()
        Next

        Report.LocalReport.DataSources.Clear()
        Report.ProcessingMode = ProcessingMode.Local
        Report.ShowProgress = True
        Report.CancelRendering(180000)
        Dim RelLocal As LocalReport = Report.LocalReport
        ' The report definition must sit in the Relatorios folder under the startup path;
        ' otherwise the user is told and the form closes.
        If IO.File.Exists(Application.StartupPath & "\Relatorios\" & Splits(0)) Then
            RelLocal.ReportPath = Application.StartupPath & "\Relatorios\" & Splits(0)
        Else
            MessageBox.Show(Splits(0) & ", não encontrado.", "Relatórios", MessageBoxButtons.OK)
            Me.Close()
            Exit Sub
        End If

        Dim dtRepCorpo As New DataTable
        Dim dtRepCabec As New DataTable
        ' An empty ExecCode runs the header query directly. Any other value runs the named method,
        ' and any exception from it leaves dtRepCabec Nothing, which is then reported as no data.
        Select Case ExecCode
            Case ""
                Using drCabec As New SqlDataAdapter(Strqry(0), SQLConnect)
                    If Pars.Count > 0 Then
                        If Pars(0) IsNot Nothing Then
                            drCabec.SelectCommand.Parameters.AddRange(Pars(0).ToArray)
                        End If
                    End If
                    drCabec.Fill(dtRepCabec)
                End Using
            Case Else
                Try
                    ' The flags match only non-public instance methods, such as BoomEtiqueta. A
                    ' name that matches nothing gives Nothing, whose Invoke throws and lands in
                    ' the Catch.
                    Dim myMethod As System.Reflection.MethodInfo = Me.GetType.GetMethod(ExecCode, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.InvokeMethod)
                    dtRepCabec = CType(myMethod.Invoke(Me, New Object() {Strqry(0), Splits(0), Pars(0)}), DataTable)
                Catch ex As Exception
                    dtRepCabec = Nothing
                End Try
        End Select

        ' The body query runs only when the header returned rows.
        If dtRepCabec IsNot Nothing AndAlso dtRepCabec.Rows.Count > 0 Then
            Dim rsCabec As New ReportDataSource With {
                .Name = "Cabecalho",
                .Value = dtRepCabec
            }
            RelLocal.DataSources.Add(rsCabec)

            RelLocal.EnableExternalImages = True

            ' The body data source exists only when the request listed two or more query numbers.
            If Strqry.Count > 1 Then
                Using drCorpo As New SqlDataAdapter(Strqry(1), SQLConnect)
                    If Pars.Count > 0 Then
                        If Pars(1) IsNot Nothing Then
                            drCorpo.SelectCommand.Parameters.AddRange(Pars(1).ToArray)
                        End If
                    End If
                    drCorpo.Fill(dtRepCorpo)
                End Using
                Dim rsCorpo As New ReportDataSource With {
                    .Name = "Corpo",
                    .Value = dtRepCorpo
                }
                RelLocal.DataSources.Add(rsCorpo)
            End If

            If Splits.Length > 2 Then
                If Splits(2) <> "" Then
                    RelLocal.SetParameters(New ReportParameter("Caption", Splits(2)))
                End If
            End If

            If Printm = 1 Then
                Report.SetDisplayMode(DisplayMode.PrintLayout)
            End If
            Try
                Report.RefreshReport()
            Catch ex As Exception
                MessageBox.Show(ex.ToString)
            Finally
                dtRepCabec = Nothing
                dtRepCorpo = Nothing
            End Try
        Else
            MessageBox.Show("Nenhuma informação encontrada.", "Relatórios", MessageBoxButtons.OK)
            Me.Close()
            Exit Sub
        End If

        ' Without a file name, the form is shown modally and owned by the calling form; with one,
        ' the report is only exported and the form is never shown.
        If ArqName = "" Then
            Me.ShowDialog(Ctrls(0).FindForm())
        Else
            Try

                Dim DirInfo As New IO.DirectoryInfo(IO.Path.Combine(Application.StartupPath, "Temp"))
                Dim tempfileInfo As New IO.FileInfo(IO.Path.Combine(DirInfo.FullName, ArqName & ".pdf"))
                If Not DirInfo.Exists Then
                    DirInfo.Create()
                End If

                ' Renders to PDF without embedded fonts. FileMode.Create overwrites any earlier
                ' Temp\ArqName.pdf.
                Dim DevInfo As String = "<DeviceInfo><EmbedFonts>None</EmbedFonts></DeviceInfo>"
                Dim tempBytes As Byte() = Report.LocalReport.Render("PDF", DevInfo)
                Using stream As New IO.FileStream(tempfileInfo.FullName, IO.FileMode.Create)
                    stream.Write(tempBytes, 0, tempBytes.Length)
                    stream.Close()
                End Using
            Catch ex As Exception
                MessageBox.Show("Erro : " & ex.Message, "AGE", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        Strqry = Nothing
    End Sub

    Private Function CtrlsDgvParameters(Ctrls As Control.ControlCollection, dgr As DataGridViewRow, aCols As String()) As List(Of SqlClient.SqlParameter)
        Dim aPars As New List(Of SqlClient.SqlParameter)
        Dim CtrlsENT As New List(Of Control)

        For Each c In aCols
            Dim cx As New Control
            cx = Ctrls.Find(c, True).FirstOrDefault
            If cx IsNot Nothing Then
                CtrlsENT.Add(cx)
                ' For Each keeps iterating the original array, so reassigning aCols only narrows
                ' the list used by the grid pass below.
                aCols = aCols.Where(Function(w) w IsNot c).ToArray
            End If
        Next
        DBSQL.Funcs.CtrlsParameters(CtrlsENT, aPars, False)
        If dgr IsNot Nothing Then
            For Each c As String In aCols
                If dgr.DataGridView.Columns.Contains(c) Then
                    aPars.Add(New SqlParameter("@" & c, dgr.Cells(c).Value))
                End If
            Next
        End If
        Return aPars
    End Function

    ''' <summary>
    ''' Reverse priority: grid columns bind first, and only names the row lacks are looked up as
    ''' controls.
    ''' </summary>
    Private Function DgvCtrlsParameters(dgr As DataGridViewRow, Ctrls As Control.ControlCollection, aCols As String()) As List(Of SqlClient.SqlParameter)
        Dim aPars As New List(Of SqlClient.SqlParameter)

        If dgr IsNot Nothing Then
            For Each aColf As String In aCols
                If dgr.DataGridView.Columns.Contains(aColf) Then
                    aPars.Add(New SqlParameter("@" & aColf, dgr.Cells(aColf).Value))
                    aCols = aCols.Where(Function(w) w IsNot aColf).ToArray
                End If
            Next
        End If

        Dim CtrlsENT As New List(Of Control)
        For Each c In aCols
            Dim cx As New Control
            cx = Ctrls.Find(c, True).FirstOrDefault
            If cx IsNot Nothing Then
                CtrlsENT.Add(cx)
            End If
        Next
        DBSQL.Funcs.CtrlsParameters(CtrlsENT, aPars, False)
        Return aPars
    End Function

    ''' <summary>
    ''' Expands each product row into one row per label, numbering them from a series reserved
    ''' through AUTIOSQL.Contadores. Rows need Qtde, MultiploETQ, Etiquetas and Contador columns.
    ''' </summary>
    Private Function BoomEtiqueta(Strqry As String, DocContador As String, Pars As List(Of SqlParameter)) As DataTable
        Dim dtRepCabec As New DataTable
        Dim tabEtiquetas As New DataTable
        Using drCabec As New SqlDataAdapter(Strqry, SQLConnect)
            If Pars IsNot Nothing AndAlso Pars.Count > 0 Then
                drCabec.SelectCommand.Parameters.AddRange(Pars.ToArray)
            End If
            drCabec.Fill(tabEtiquetas)
        End Using

        If tabEtiquetas IsNot Nothing And tabEtiquetas.Rows.Count > 0 Then
            For Each tx As DataColumn In tabEtiquetas.Columns
                tx.AllowDBNull = True
            Next
            dtRepCabec = tabEtiquetas.Clone
            Dim Etiqzn As Decimal = 0
            Dim Etiqpf As Decimal = 0
            Dim Etiquet As Decimal = 0
            Dim EtiqtQtz As Decimal = 0
            ' The total label count across all rows is the size of the series block requested.
            Dim TtEtique As Decimal = Decimal.Parse(tabEtiquetas.Compute("Sum(Etiquetas)", ""))
            Using qrytran As SqlClient.SqlTransaction = SQLConnect.BeginTransaction
                Dim contador As Decimal = 1
                Dim serrad As Integer = 0
                ' The reservation is committed only when a numeric series comes back; otherwise it
                ' is rolled back, the counter stays 1 and labels start at 2.
                Dim SerieEtiq As String = AUTIOSQL.Contadores(0, DocContador, serrad, TtEtique, qrytran)
                If Not IsNumeric(SerieEtiq) Then
                    qrytran.Rollback()
                Else
                    qrytran.Commit()
                    contador = CDec(SerieEtiq)
                End If

                For Each rs As DataRow In tabEtiquetas.Rows
                    ' Example: Qtde 25, MultiploETQ 10 gives 2.5, a fraction of 0.5 and a
                    ' last-label quantity of Math.Round(10 * 0.5) = 5. A whole multiple keeps 10
                    ' on every label.
                    Etiqpf = rs("Qtde") / rs("MultiploETQ")
                    Etiquet = rs("MultiploETQ")
                    Etiqzn = Etiqpf - Int(Etiqpf)
                    EtiqtQtz = IIf(Etiqzn > 0, Math.Round(rs("MultiploETQ") * Etiqzn, 0), Etiquet)
                    ' rs is edited in place and its ItemArray copied on each Add, so every added
                    ' row is a snapshot with its own counter.
                    rs("Qtde") = Etiquet
                    contador += 1
                    ' The counter increments before each label, so the first label gets the
                    ' reserved number plus one.
                    rs("Contador") = contador
                    Select Case rs("Etiquetas")
                        Case 1
                            rs("Qtde") = EtiqtQtz
                            rs("Contador") = contador
                            dtRepCabec.Rows.Add(rs.ItemArray)
                        Case Else
                            dtRepCabec.Rows.Add(rs.ItemArray)
                            ' With Etiquetas 3, this yields rows with Qtde 10, 10 and 5; only the
                            ' last copy carries the remainder.
                            For y = 1 To (rs("Etiquetas") - 1)
                                If y = (rs("Etiquetas") - 1) Then
                                    rs("Qtde") = EtiqtQtz
                                End If
                                contador += 1
                                rs("Contador") = contador
                                dtRepCabec.Rows.Add(rs.ItemArray)
                            Next
                    End Select
                Next
            End Using
        End If

        Return dtRepCabec
    End Function

    Private Sub lbCaption_DoubleClick(sender As Object, e As EventArgs) Handles lbCaption.DoubleClick
        ' Double-clicking the caption lets the user choose the printer the viewer will use.
        Dim frmprint As New PrintDialog
        Dim result As DialogResult = frmprint.ShowDialog()
        If result = DialogResult.OK Then
            Report.PrinterSettings = frmprint.PrinterSettings
        End If
        Dim m2 As Integer = 0
    End Sub

    Private Sub lbCaption_MouseDown(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseDown
        ' The click point is stored negated, so adding it to the cursor's screen position keeps
        ' the grabbed spot under the cursor.
        mouseOffset = New Point(-e.X, -e.Y)
        isMouseDown = True
    End Sub

    Private Sub lbCaption_MouseMove(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseMove
        If isMouseDown Then
            ' MousePosition is in screen coordinates, matching the form's Location.
            Dim mousePos = MousePosition
            mousePos.Offset(mouseOffset.X, mouseOffset.Y)
            Location = mousePos
        End If
    End Sub

    Private Sub lbCaption_MouseUp(sender As Object, e As MouseEventArgs) Handles lbCaption.MouseUp
        isMouseDown = False
    End Sub

    Private Sub FReport_Resize(sender As Object, e As EventArgs) Handles Me.Resize
        ' Pins the form to the origin and lays out the controls. The close label goes top-right,
        ' two 1-pixel lines sit under the caption, and the viewer fills the rest with 1-pixel
        ' margins. For example, Width 1000 with a 20-pixel close label puts it at x 979.
        Location = New Point(0, 0)
        lbClose.Location = New Point(Width - lbClose.Width - 1, 1)
        lbCaption.Location = New Point(1, 1)
        lbCaption.Size = New Size(lbClose.Left - 2, lbCaption.Height)
        lineh1.Location = New Point(1, lbCaption.Height + 1)
        lineh1.Size = New Size(Width - 2, 1)

        Lineh2.Location = New Point(1, lbCaption.Height + 3)
        Lineh2.Size = New Size(Width - 2, 1)
        Report.Location = New Point(1, lbCaption.Height + 4)
        Report.Size = New Size(Width - 2, Height - (lbCaption.Height + 5))
    End Sub

    Private Sub lbClose_Click(sender As Object, e As EventArgs) Handles lbClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Matches the stream callback signature of LocalReport.Render. Each rendered page gets its own
    ''' MemoryStream, appended in page order.
    ''' </summary>
    Private Function CreateStream(name As String, fileNameExtension As String, encoding As System.Text.Encoding, mimeType As String, willSeek As Boolean) As IO.Stream
        Dim stream = New IO.MemoryStream
        m_streams.Add(stream)
        Return stream
    End Function

    Private Sub PrintPage(sender As Object, ev As System.Drawing.Printing.PrintPageEventArgs)
        ' Draws the stream at the current index as a metafile stretched to the full page bounds.
        ' Printing continues while unprinted streams remain.
        Dim pageImage As New Imaging.Metafile(m_streams(m_currentPageIndex))
        Dim adjustedRect As New Rectangle(0, 0, ev.PageBounds.Width, ev.PageBounds.Height)

        ' Draw a white background for the report
        ev.Graphics.FillRectangle(Brushes.White, adjustedRect)
        ' Draw the report content
        ev.Graphics.DrawImage(pageImage, adjustedRect)
        ' Prepare for the next page. Make sure we haven't hit the end.
        m_currentPageIndex += 1
        ev.HasMorePages = (m_currentPageIndex < m_streams.Count)
    End Sub

End Class
