' Groups helpers for a Windows Forms application: personal certificate lookup, WebBrowser
' emulation setup, DataGridView-to-Excel export through COM interop, file-dialog and window-text
' utilities, Brazilian document check digits, accent stripping, and builders for small picker
' grids. The certificate pair uses the Subject string as a shared key: one lists subjects, and the
' other maps a chosen subject back to its certificate. The two Excel exporters follow the same
' conventions. HText is tab-separated, with a title followed by label/value pairs, and numeric
' display text has its dots stripped before conversion. Grid rows shorter than the row template
' become tinted separator rows, and both exporters finish by passing sheet, workbook and
' application to releaseObject. The picker builders either return the name for an id or bind a
' grid to a list of ComboEstru items, which ComboCompare can sort by name.
Imports System.Runtime.InteropServices
Imports System.Text

Module AGEDocs

    ''' <summary>
    ''' Returns the Subject of each certificate in the current user's personal store, in the store's
    ''' enumeration order. An empty store yields a zero-length array, because the array is sized
    ''' Count - 1 = -1. These strings are the keys GetCertificado matches against, so a caller can
    ''' show this list and pass the chosen entry back.
    ''' </summary>
    Public Function ListCertificados() As String()

        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)

        Dim certificados As Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates

        Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2

        Dim s(certificados.Count - 1) As String

        Dim i As Integer = 0

        For Each certificado In certificados
            s(i) = certificado.Subject.ToString
            i += 1
        Next
        store.Close()
        Return s

    End Function
    ''' <summary>
    ''' Scans the same personal store and returns the first certificate whose Subject equals sCert,
    ''' closing the store on both exits. Nothing means no match, and duplicate subjects always
    ''' resolve to the earliest one enumerated.
    ''' </summary>
    Public Function GetCertificado(sCert As String) As System.Security.Cryptography.X509Certificates.X509Certificate2

        Dim store As New System.Security.Cryptography.X509Certificates.X509Store(System.Security.Cryptography.X509Certificates.StoreName.My, System.Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
        store.Open(Security.Cryptography.X509Certificates.OpenFlags.ReadOnly)
        Dim certificados As Security.Cryptography.X509Certificates.X509Certificate2Collection = store.Certificates
        Dim certificado As New System.Security.Cryptography.X509Certificates.X509Certificate2

        For Each certificado In certificados

            ' The match is plain Visual Basic string equality on the full Subject text, so a
            ' partial or differently spaced subject never matches.
            If sCert = certificado.Subject.ToString Then
                store.Close()
                Return certificado
            End If

        Next
        store.Close()
        Return Nothing

    End Function
    ''' <summary>
    ''' Sets the per-user Internet Explorer browser-emulation value for this executable, choosing
    ''' the mode from the installed WebBrowser control's major version. Returns True once the value
    ''' is written and False on any exception. That includes the case where the FeatureControl key
    ''' is absent, because OpenSubKey then returns Nothing and SetValue throws inside the Try.
    ''' </summary>
    Public Function VerificaNavegador() As Boolean

        Try

            Dim v As Integer

            ' Obtém a versão do WebBrowser
            Using wv As New System.Windows.Forms.WebBrowser()
                ' A throwaway WebBrowser is created only to read its major version, and Using
                ' disposes it immediately.
                v = wv.Version.Major
            End Using

            Dim versao As Integer
            ' Each major version maps to its own emulation value; for example, a major of 10
            ' writes 10001, and anything below 8 falls back to 7000.
            If v >= 11 Then
                versao = 11001

            ElseIf v = 10 Then
                versao = 10001

            ElseIf v = 9 Then
                versao = 9999

            ElseIf v = 8 Then
                versao = 8888
            Else
                versao = 7000

            End If

            ' Set BROWSER_EMULATION to highest level
            Dim regKey As Microsoft.Win32.RegistryKey

            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", True)

            ' The value name is the current process name plus ".exe", so the setting applies only
            ' to this executable; it is stored as a DWORD.
            regKey.SetValue(System.Diagnostics.Process.GetCurrentProcess.ProcessName & ".exe", CType(versao, Integer), Microsoft.Win32.RegistryValueKind.DWord)
            regKey.Close()

            Return True

        Catch ex As Exception

            Return False

        End Try

    End Function
    ''' <summary>
    ''' Copies a DataGridView into an Excel worksheet through COM interop. It reuses a running
    ''' workbook whose name matches the first Args entry, or else opens that file from pathExcel or
    ''' creates a new workbook. Args is a comma list read by index 0 to 9, so it needs at least ten
    ''' entries even when some are empty. Column formats, an optional caption row, optional summary
    ''' rows from obHeader, the data rows and finally the HText title block are written in that
    ''' order. The function returns 1 whenever it completes, and exceptions propagate to the caller.
    ''' </summary>
    Public Function ExpExcel(ByVal Args As String, ByVal obGrade As DataGridView, ByVal rowTotal As String, ByVal HText As String, ByVal pathExcel As String, Optional ByVal obHeader As DataGridView = Nothing) As Int32

        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim xlWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlWS As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ExpExcel = 1

        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

        ' Parâmetros da String

        ' 1º Parâmetro - Nome da Planilha
        ' 2º Parâmetro - Nome da Página
        ' 3º Parâmetro - Insere o cabeçalho da grade (I Inserir;Vazio Não Inserir)
        ' 4º Parâmetro - Inca/Inca+1/Inval/Indefinido
        ' 5º Parâmetro - Inicio Col ou Linha
        ' 6º Parâmetro - Inicio Col ou Linha
        ' 7º Parâmetro - Inicio Col ou Linha
        ' 8º Parâmetro - Inicio Col ou Linha
        ' 9º Parâmetro - Inicio Col ou Linha
        ' 10º Parâmetro - Inicio Col ou Linha

        Dim arrArg As String() = Args.Split(",")

        ' As the code uses them, the Args indexes mean: 0 workbook file name, 1 sheet name, 2
        ' nonzero to skip captions and title-area clearing, 3 a cell whose row starts the data, 4
        ' the row where leading grid rows are rewritten, 5 the caption row, 6 the title cell, 7
        ' the range to clear whose cell count also limits the columns, 8 positive to enable the
        ' rewrite, 9 the end cell of the title merge.
        Dim i, inIniExp As Integer
        Dim inIniGrade As Double
        Dim intIIBC As Integer
        Dim WpagExc As Integer
        Dim abriuP As Integer

        Dim aHeader() As String
        Dim cc, iniCCColRow, interLin, col As Integer
        Dim arColPos As List(Of Integer)


        ' Conecta ao Excel aberto
        For Each p As System.Diagnostics.Process In System.Diagnostics.Process.GetProcessesByName("EXCEL")

            ' GetActiveObject does not depend on p, so every iteration binds to the instance Excel
            ' registered as active and rescans its open workbooks for a case-insensitive name
            ' match. With no EXCEL process running, xlApp stays Nothing.
            xlApp = CType(Marshal.GetActiveObject("Excel.Application"), Microsoft.Office.Interop.Excel.Application)

            ' Encontra o Nome
            Dim w As Microsoft.Office.Interop.Excel.Workbook

            For Each w In xlApp.Workbooks

                If w.Name.ToLower = arrArg(0).ToLower Then
                    xlWB = w
                    Exit For
                End If

            Next

        Next

        ' Without a running Excel, a new instance is started; it becomes visible only at the end
        ' of the export.
        If xlApp Is Nothing Then
            xlApp = New Microsoft.Office.Interop.Excel.Application
        End If

        ' Alerts are switched off so Excel raises no confirmation prompts while cells are cleared
        ' and written.
        xlApp.DisplayAlerts = False

        intIIBC = 0
        inIniGrade = 0
        inIniExp = 0
        WpagExc = 0
        abriuP = 0

        ' Val reads leading digits and gives 0 for empty or non-numeric text, so an empty third
        ' entry means captions are written and the title area is cleared.
        inIniExp = Val(arrArg(2))
        inIniGrade = Val(arrArg(4))
        WpagExc = Val(arrArg(5))

        If xlWB Is Nothing Then

            ' pathExcel is concatenated directly with the file name, so it must already end with a
            ' path separator.
            If System.IO.File.Exists(pathExcel & arrArg(0)) Then

                ' Open a file.
                xlWB = xlApp.Workbooks.Open(pathExcel & arrArg(0))
                ' Opening a file from disk requires a sheet named by the second entry. Setting
                ' abriuP = 1 later suppresses AutoFit, so the file's own column widths are kept.
                xlWS = xlWB.Worksheets(arrArg(1))

                abriuP = 1

            Else

                ' A newly created workbook uses its first sheet, and the sheet-name entry is
                ' ignored.
                xlWB = xlApp.Workbooks.Add
                xlWS = xlWB.Worksheets(1)

            End If

        Else

            xlWS = xlWB.Worksheets(arrArg(1))

        End If

        ' The row of the fourth-entry cell is where the summary rows, or else the data rows,
        ' begin.
        intIIBC = xlWS.Range(arrArg(3)).Row

        ' Insere o Cabeçalho da Grade
        aHeader = HText.Split(vbTab)
        cc = aHeader.Count - 1

        cc = IIf(cc = 1, 2, cc)

        ' With a range in the eighth entry, only the block from that range down to the last
        ' contiguous filled cell (End xlDown) is cleared. Without it, the whole sheet's contents
        ' are cleared while its formats are kept.
        If arrArg(7) <> "" Then

            Dim xlw As Microsoft.Office.Interop.Excel.Range = Nothing
            Dim _a() As String

            xlw = xlWS.Range(arrArg(7)).End(Microsoft.Office.Interop.Excel.XlDirection.xlDown)
            xlWS.Range(arrArg(7) & ":" & xlw.Address()).ClearContents()

            If inIniExp = 0 Then

                ' When captions are written, the area from the title cell to the second corner of
                ' the eighth entry is also cleared. The entry must then contain a colon, such as
                ' "A5:F5", or _a(1) is out of range.
                _a = arrArg(7).Split(":")

                ' An empty title cell defaults to $A$1, both here and again before the title is
                ' written.
                If arrArg(6) = "" Then arrArg(6) = "$A$1"
                xlWS.Range(arrArg(6) & ":" & _a(1)).ClearContents()

            End If

            xlw = Nothing

        Else

            xlWS.Rows.ClearContents()

        End If

        ' Holds the last export position, zero-based. It is the grid's column count minus one when
        ' the eighth entry is empty, and otherwise that range's cell count minus one: "A5:F5"
        ' gives 6 - 1 = 5, which is six columns. The check below caps it at the number of visible
        ' columns.
        iniCCColRow = If(arrArg(7) = "", obGrade.Columns.Count, xlWS.Range(arrArg(7)).CountLarge) - 1
        cc = 0
        interLin = 0

        ' Insere as Colunas da Pesquisa
        With obGrade

            ' Visible columns are ordered by their header cell Tag, not by display position, so
            ' callers control the export order through Tag values, which must be mutually
            ' comparable. arColPos maps each export position to a grid column index.
            Dim colb As IEnumerable(Of DataGridViewColumn) = obGrade.Columns.Cast(Of DataGridViewColumn)().Where(Function(column) column.Visible).OrderBy(Function(column) column.HeaderCell.Tag)

            arColPos = colb.[Select](Function(column) column.Index).ToList()

            If iniCCColRow > arColPos.Count - 1 Then
                iniCCColRow = arColPos.Count - 1
            End If

            For i = 0 To iniCCColRow

                cc += 1
                col = arColPos.Item(i)

                ' The Excel column's alignment follows the grid column's default alignment: unset
                ' or middle-left becomes left, middle-right becomes right, and anything else is
                ' centered.
                Select Case .Columns.Item(col).DefaultCellStyle.Alignment
                    Case DataGridViewContentAlignment.NotSet, DataGridViewContentAlignment.MiddleLeft
                        xlWS.Columns(cc).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft
                    Case DataGridViewContentAlignment.MiddleRight
                        xlWS.Columns(cc).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                    Case Else
                        xlWS.Columns(cc).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                End Select

                ' The number format comes from the column's value type; any type not listed gets
                ' "@", so Excel keeps those values as text.
                Select Case .Columns.Item(col).ValueType
                    Case GetType(Decimal), GetType(Double)
                        xlWS.Columns(cc).NumberFormat = "#,##0.00"
                    Case GetType(Int16), GetType(Int32)
                        xlWS.Columns(cc).NumberFormat = "#,0"
                    Case GetType(DateTime)
                        xlWS.Columns(cc).NumberFormat = "General"
                    Case Else
                        xlWS.Columns(cc).NumberFormat = "@"
                End Select

            Next

            ' Captions go on the row given by the sixth entry, and only when the third entry is 0.
            If inIniExp = 0 Then

                cc = 0

                For i = 0 To iniCCColRow

                    cc += 1
                    col = arColPos.Item(i)

                    ' *** Testes de integridade

                    If .Columns.Item(col).HeaderText.GetType = GetType(String) Then
                        ' The leading apostrophe makes Excel store the caption as text instead of
                        ' interpreting it as a number or date.
                        xlWS.Cells(WpagExc, cc).Value = "'" & .Columns.Item(col).HeaderText
                    Else
                        xlWS.Cells(WpagExc, cc).Value = .Columns.Item(col).HeaderText
                    End If

                Next

            End If

        End With

        Dim I2, inIni As Integer
        Dim intLinExc As Integer

        intLinExc = 0

        ' Tipo de Total a ser apurado
        I2 = 0
        inIni = 3

        ' A positive ninth entry enables the second pass that rewrites the leading grid rows
        ' starting at the row in the fifth entry.
        If Val(arrArg(8)) > 0 Then
            intLinExc = 1
            inIniGrade = Int(inIniGrade)
        End If

        If inIniExp = 0 Then
            intIIBC = xlWS.Range(arrArg(3)).Row
        End If

        ' I2 is the first grid row exported by the main pass: "0" gives 0, "1" gives 2, "3" gives
        ' 3, and any other number is used as is, so "2" gives 2. The rows skipped here are the
        ' ones the second pass can write.
        Select Case Val(rowTotal)
            Case 0
                I2 = 0
            Case 1
                I2 = 2
            Case 3
                I2 = 3
            Case Else
                I2 = Val(rowTotal)
        End Select

        ' Insere os Dados

        With obGrade

            ' Insere Linha de Totalização

            If Not obHeader Is Nothing And inIniExp = 0 Then

                ' Summary rows from obHeader are written only when captions are enabled, starting
                ' at the data start row. After them, one row is shrunk to a fifth of its height
                ' and painted light blue as a separator, and the data starts below it.
                With obHeader

                    For g As Integer = 0 To .Rows.Count - 1

                        cc = 0

                        For h As Integer = 0 To arColPos.Count - 1

                            cc += 1
                            ' Unlike the data rows, summary cells are addressed by plain column
                            ' index h. obHeader's columns must therefore line up by position with
                            ' the exported grid columns and number at least arColPos.Count.
                            col = h

                            If Not .Rows(g).Cells(col).EditedFormattedValue = "" Then

                                Select Case .Columns.Item(col).ValueType

                                    Case GetType(Decimal), GetType(Double)
                                        ' Dots are removed before conversion, so a displayed
                                        ' "1.234,56" becomes "1234,56". CDbl then parses it with
                                        ' the current culture, which gives 1234.56 only where the
                                        ' comma is the decimal separator.
                                        xlWS.Cells(intIIBC, cc).Value = CDbl(Replace(.Rows(g).Cells(col).EditedFormattedValue, ".", ""))
                                    Case GetType(Int32)
                                        xlWS.Cells(intIIBC, cc).Value = CInt(Replace(.Rows(g).Cells(col).EditedFormattedValue, ".", ""))
                                    Case GetType(DateTime)
                                        ' A summary date that DateValue cannot parse leaves the
                                        ' cell empty instead of stopping the export.
                                        Try
                                            xlWS.Cells(intIIBC, cc).Value = DateValue(.Rows(g).Cells(col).EditedFormattedValue)
                                        Catch ex As Exception
                                            xlWS.Cells(intIIBC, cc).Value = ""
                                        End Try
                                    Case Else
                                        xlWS.Cells(intIIBC, cc).Value = .Rows(g).Cells(col).EditedFormattedValue.ToString()
                                End Select

                            End If

                        Next

                        intIIBC += 1

                    Next

                    ' Controle das Alturas
                    xlWS.Rows(intIIBC).RowHeight = xlWS.Rows(intIIBC).RowHeight / 5

                    xlWS.Range(xlWS.Cells(intIIBC, 1).address, xlWS.Cells(intIIBC, arColPos.Count).address).Interior.Color = Color.LightBlue

                    intIIBC += 1

                End With

            End If

            ' *** ROWTOTAL

            For i = I2 To .Rows.Count - 1

                cc = 0

                ' A grid row shorter than the row template is treated as a separator: its Excel
                ' row is shrunk to a fifth and tinted instead of being filled with values.
                If .Rows(i).Height < .RowTemplate.Height Then

                    xlWS.Rows(intIIBC).RowHeight = xlWS.Rows(intIIBC).RowHeight / 5

                    xlWS.Range(xlWS.Cells(intIIBC, 1).address, xlWS.Cells(intIIBC, arColPos.Count).address).Interior.Color = Color.LightBlue

                Else

                    For cc1 As Integer = 0 To iniCCColRow

                        cc += 1

                        col = arColPos.Item(cc1)

                        ' An empty display value is written as "", so the cell ends up empty even
                        ' on a sheet reused from an earlier export.
                        If Not .Rows(i).Cells(col).EditedFormattedValue = "" Then

                            Select Case .Columns.Item(col).ValueType
                                Case GetType(Decimal), GetType(Double)
                                    xlWS.Cells(intIIBC, cc).Value = CDbl(Replace(.Rows(i).Cells(col).EditedFormattedValue, ".", ""))
                                Case GetType(Int32)
                                    xlWS.Cells(intIIBC, cc).Value = CInt(Replace(.Rows(i).Cells(col).EditedFormattedValue, ".", ""))
                                Case GetType(DateTime)
                                    ' In data rows, a date that DateValue cannot parse throws and
                                    ' ends the export, unlike in the summary rows.
                                    xlWS.Cells(intIIBC, cc).Value = DateValue(.Rows(i).Cells(col).EditedFormattedValue)
                                Case Else
                                    xlWS.Cells(intIIBC, cc).Value = .Rows(i).Cells(col).EditedFormattedValue.ToString()
                            End Select

                        Else
                            xlWS.Cells(intIIBC, cc).Value = ""
                        End If

                    Next

                End If

                intIIBC += 1

            Next

            ' The second pass restarts at the row in the fifth entry and writes grid rows 0
            ' through Val(rowTotal) - 1; for example, rowTotal "3" writes rows 0 to 2. This pass
            ' reads FormattedValue instead of EditedFormattedValue.
            intIIBC = Val(arrArg(4)) + 0
            I2 = Val(rowTotal) - 1

            If intLinExc > 0 Then

                For r As Integer = 0 To I2
                    cc = 0

                    For cc1 As Integer = 0 To iniCCColRow
                        cc += 1

                        col = arColPos.Item(cc1)

                        If Not .Rows(r).Cells(col).FormattedValue = "" Then

                            Select Case .Columns.Item(col).ValueType
                                Case GetType(Decimal), GetType(Double)
                                    xlWS.Cells(intIIBC, cc).Value = CDbl(Replace(.Rows(r).Cells(col).FormattedValue, ".", ""))
                                Case GetType(Int32)
                                    xlWS.Cells(intIIBC, cc).Value = CInt(Replace(.Rows(r).Cells(col).FormattedValue, ".", ""))
                                Case GetType(DateTime)
                                    xlWS.Cells(intIIBC, cc).Value = DateValue(.Rows(r).Cells(col).FormattedValue)
                                Case Else
                                    xlWS.Cells(intIIBC, cc).Value = .Rows(r).Cells(col).FormattedValue.ToString()
                            End Select

                        Else
                            xlWS.Cells(intIIBC, cc).Value = ""
                        End If

                    Next

                    intIIBC += 1

                Next

            End If

        End With

        If arrArg(6) = "" Then arrArg(6) = "$A$1"

        ' The title is the first tab-separated part of HText. It is merged and centered up to the
        ' cell in the tenth entry when that entry is given.
        xlWS.Range(arrArg(6)).Value = aHeader(0)

        If arrArg(9) <> "" Then

            xlWS.Range(arrArg(6) & ":" & arrArg(9)).MergeCells = True
            xlWS.Range(arrArg(6) & ":" & arrArg(9)).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

        End If

        intIIBC = 1

        ' The remaining HText parts are laid out as label/value pairs, one pair per row below the
        ' title cell. For "T<tab>A<tab>B<tab>C", A and B go on the next row with B one column to
        ' the right, and C sits alone on the row after.
        For i = 1 To aHeader.Count - 1 Step 2

            xlWS.Range(arrArg(6)).Offset(intIIBC).Value = aHeader(i)
            If i + 1 < aHeader.Count Then xlWS.Range(arrArg(6)).Offset(intIIBC).Offset(, 1).Value = aHeader(i + 1)
            intIIBC += 1

        Next

        aHeader = Nothing

        ' AutoFit runs only when the workbook was not opened from disk here, so an existing file
        ' keeps its column widths.
        If abriuP = 0 Then
            xlWS.Cells.EntireColumn.AutoFit()
        End If

        ' Excel is made visible and the sheet activated before the references are released; the
        ' workbook stays open for the user.
        xlApp.Visible = True
        xlWS.Activate()

        ' Releasing the sheet, then the workbook, then the application drops this code's COM
        ' references without closing Excel.
        releaseObject(xlWS)
        releaseObject(xlWB)
        releaseObject(xlApp)

        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

    End Function
    ''' <summary>
    ''' Exports a grid to a new workbook in a new Excel instance with a fixed layout. The title is
    ''' at A1 merged to I1, HText pairs sit below it, column captions go on the row numbered by the
    ''' HText part count (at least 2), then optional obHeader rows, a separator and every grid row.
    ''' fullCol = 0 exports only visible columns, while any other value includes hidden ones, in
    ''' DisplayIndex order either way. Returns 1 when it completes.
    ''' </summary>
    Public Function ExpExcelFull(ByVal obGrade As DataGridView, ByVal HText As String, ByVal pathExcel As String, Optional ByVal fullCol As Integer = 0, Optional ByVal obHeader As DataGridView = Nothing) As Int32

        Dim xlApp As Microsoft.Office.Interop.Excel.Application = Nothing
        Dim xlWB As Microsoft.Office.Interop.Excel.Workbook = Nothing
        Dim xlWS As Microsoft.Office.Interop.Excel.Worksheet = Nothing

        ExpExcelFull = 1

        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.WaitCursor

        ' Planilha Atual

        xlApp = New Microsoft.Office.Interop.Excel.Application
        xlApp.DisplayAlerts = False

        Dim i, j, n As Integer

        ' Insere dados

        i = 0
        j = 2

        xlWB = xlApp.Workbooks.Add
        xlWS = xlWB.Worksheets(1)

        ' limpa spreadsheet

        xlWS.Rows.Clear()

        xlWS.Range("$A$1").Select()

        ' Insere o Cabeçalho da Grade

        Dim aHeader() As String = HText.Split(vbTab)

        ' n places the caption row below the title pairs. Five HText parts put pairs on rows 2 and
        ' 3 and captions on row 5, while a single part puts captions on row 2.
        n = aHeader.Count

        n = IIf(n = 1, 2, n)

        j = n

        Dim arColPos As List(Of Integer)

        Dim cc, col As Integer

        cc = 0
        col = 0

        ' Unlike ExpExcel, the column order here follows DisplayIndex, so the sheet matches what
        ' the user sees in the grid.
        If fullCol = 0 Then

            Dim cola As IEnumerable(Of DataGridViewColumn) = obGrade.Columns.Cast(Of DataGridViewColumn)().Where(Function(column) column.Visible).OrderBy(Function(column) column.DisplayIndex)
            arColPos = cola.[Select](Function(column) column.Index).ToList()

        Else

            Dim cola As IEnumerable(Of DataGridViewColumn) = obGrade.Columns.Cast(Of DataGridViewColumn)().OrderBy(Function(column) column.DisplayIndex)
            arColPos = cola.[Select](Function(column) column.Index).ToList()

        End If

        ' Insere as Colunas da Pesquisa

        With obGrade

            For i = 0 To arColPos.Count - 1

                cc += 1
                col = arColPos.Item(i)

                Select Case .Columns.Item(col).DefaultCellStyle.Alignment
                    Case DataGridViewContentAlignment.NotSet, DataGridViewContentAlignment.MiddleLeft
                        xlWS.Columns(cc).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignLeft
                    Case DataGridViewContentAlignment.MiddleRight
                        xlWS.Columns(cc).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignRight
                    Case Else
                        xlWS.Columns(cc).HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter
                End Select

                Select Case .Columns.Item(col).ValueType
                    Case GetType(Decimal), GetType(Double)
                        xlWS.Columns(cc).NumberFormat = "#,##0.00"
                    Case GetType(Int16), GetType(Int32)
                        xlWS.Columns(cc).NumberFormat = "#,0"
                    Case GetType(DateTime)
                        xlWS.Columns(cc).NumberFormat = "General"
                    Case Else
                        xlWS.Columns(cc).NumberFormat = "@"
                End Select

                ' *** Testes de integridade

                If .Columns.Item(col).HeaderText.GetType = GetType(String) Then
                    xlWS.Cells(j, cc).Value = "'" & .Columns.Item(col).HeaderText
                Else
                    xlWS.Cells(j, cc).Value = .Columns.Item(col).HeaderText
                End If

            Next

        End With

        ' Insere .Rows Subtotal/ Total
        n += 1

        ' Summary rows start on the row right after the captions.
        If Not obHeader Is Nothing Then

            ' These are obHeader's own visible columns in display order. The loop below runs j up
            ' to the main grid's column count, so obHeader needs at least that many visible
            ' columns.
            Dim arColPos1 As List(Of Integer) = obHeader.Columns.Cast(Of DataGridViewColumn)().Where(Function(column) column.Visible).OrderBy(Function(column) column.DisplayIndex).[Select](Function(column) column.Index).ToList()

            With obHeader

                Dim inIni As Boolean = True

                For i = 0 To .Rows.Count - 1

                    cc = 0

                    For j = 0 To arColPos.Count - 1

                        Dim Add As Boolean = False
                        Dim tpColuna As Type

                        cc += 1
                        col = arColPos1.Item(j)
                        tpColuna = .Columns.Item(col).GetType()

                        ' Checkbox columns are always written, even when their formatted value is
                        ' empty, as 1 or 0. CInt(True) is -1 in Visual Basic, so Math.Abs turns
                        ' checked into 1, and an unchecked or Nothing value converts to False and
                        ' gives 0.
                        If tpColuna = GetType(DataGridViewCheckBoxColumn) Then

                            inIni = True
                            Add = True

                        Else

                            inIni = Not .Rows(i).Cells(col).EditedFormattedValue = ""

                        End If

                        If inIni Then

                            Select Case .Columns.Item(col).ValueType
                                Case GetType(Decimal), GetType(Double)
                                    xlWS.Cells(n, cc).Value = CDbl(Replace(.Rows(i).Cells(col).EditedFormattedValue, ".", ""))
                                Case GetType(Int32)
                                    xlWS.Cells(n, cc).Value = CInt(Replace(.Rows(i).Cells(col).EditedFormattedValue, ".", ""))
                                Case GetType(DateTime)
                                    Try
                                        xlWS.Cells(n, cc).Value = DateValue(.Rows(i).Cells(col).EditedFormattedValue)
                                    Catch ex As Exception
                                        xlWS.Cells(n, cc).Value = ""
                                    End Try
                                Case Else
                                    If Not Add Then
                                        xlWS.Cells(n, cc).Value = .Rows(i).Cells(col).EditedFormattedValue.ToString()
                                    Else
                                        xlWS.Cells(n, cc).Value = Math.Abs(CInt(CType(.Rows(i).Cells(col).Value, Boolean)))
                                    End If
                            End Select

                        End If

                    Next

                    n += 1

                Next

                ' One shrunk, light-blue row separates the summary block from the data, and n
                ' moves past it.
                xlWS.Rows(n).RowHeight = xlWS.Rows(n).RowHeight / 5
                xlWS.Range(xlWS.Cells(n, 1).address, xlWS.Cells(n, arColPos.Count).address).Interior.Color = Color.LightBlue
                n += 1

            End With

        End If

        ' *** ROWTOTAL

        With obGrade

            For i = 0 To .Rows.Count - 1

                cc = 0

                ' The same short-row separator rule as ExpExcel applies here, and n still advances
                ' past the separator row.
                If .Rows(i).Height < .RowTemplate.Height Then

                    xlWS.Rows(n).RowHeight = xlWS.Rows(n).RowHeight / 5
                    xlWS.Range(xlWS.Cells(n, 1).address, xlWS.Cells(n, arColPos.Count).address).Interior.Color = Color.LightBlue

                Else

                    For j = 0 To arColPos.Count - 1

                        Dim Add As Boolean = False
                        Dim tpColuna As Type
                        Dim inIni As Boolean = True

                        cc += 1
                        col = arColPos.Item(j)
                        tpColuna = .Columns.Item(col).GetType()

                        If tpColuna = GetType(DataGridViewCheckBoxColumn) Then

                            inIni = True
                            Add = True

                        Else

                            inIni = Not .Rows(i).Cells(col).EditedFormattedValue = ""

                        End If

                        If inIni Then

                            Select Case .Columns.Item(col).ValueType

                                Case GetType(Decimal), GetType(Double)
                                    xlWS.Cells(n, cc).Value = CDbl(Replace(.Rows(i).Cells(col).EditedFormattedValue, ".", ""))
                                Case GetType(Int32)

                                    ' Integer columns are written only when the display text is
                                    ' numeric; otherwise the cell is left untouched.
                                    If IsNumeric(.Rows(i).Cells(col).EditedFormattedValue) Then
                                        xlWS.Cells(n, cc).Value = CInt(Replace(.Rows(i).Cells(col).EditedFormattedValue, ".", ""))
                                    End If

                                Case GetType(DateTime)

                                    Try
                                        xlWS.Cells(n, cc).Value = DateValue(.Rows(i).Cells(col).EditedFormattedValue)
                                    Catch ex As Exception
                                        xlWS.Cells(n, cc).Value = ""
                                    End Try

                                Case Else
                                    If Not Add Then
                                        xlWS.Cells(n, cc).Value = .Rows(i).Cells(col).EditedFormattedValue.ToString()
                                    Else
                                        xlWS.Cells(n, cc).Value = Math.Abs(CInt(CType(.Rows(i).Cells(col).Value, Boolean)))
                                    End If

                            End Select

                        End If

                    Next

                End If

                n += 1

            Next

        End With

        ' The title merge always spans A1 to I1, whatever the number of exported columns.
        xlWS.Range("$A$1").Value = aHeader(0)
        xlWS.Range("$A$1:$I$1").MergeCells = True
        xlWS.Range("$A$1:$I$1").HorizontalAlignment = Microsoft.Office.Interop.Excel.XlHAlign.xlHAlignCenter

        n = 1

        For i = 1 To aHeader.Count - 1 Step 2

            xlWS.Range("$A$1").Offset(n).Value = aHeader(i)
            If i + 1 < aHeader.Count Then xlWS.Range("$A$1").Offset(n).Offset(, 1).Value = aHeader(i + 1)
            n += 1

        Next

        aHeader = Nothing

        ' AutoFit always runs here, because the workbook is always new.
        xlWS.Cells.EntireColumn.AutoFit()

        xlApp.Visible = True

        xlWS.Activate()
        releaseObject(xlWS)
        releaseObject(xlWB)
        releaseObject(xlApp)

        System.Windows.Forms.Cursor.Current = Windows.Forms.Cursors.Default

    End Function

    ''' <summary>
    ''' Drops one COM reference for the passed wrapper and then forces a garbage collection, so
    ''' Excel is not held by lingering wrappers. Any exception from the release is swallowed, so
    ''' cleanup cannot interrupt the end of an export.
    ''' </summary>
    Private Sub releaseObject(ByVal obj As Object)

        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            GC.Collect()
        End Try

    End Sub
    ''' <summary>
    ''' Shows the shared dialog on the AGEMDI form with the given title, folder, filter and preset
    ''' name, and returns the chosen path. The dialog's result code is not consulted, so only a
    ''' changed name counts as a choice. A name equal to the preset File, including choosing that
    ''' same file, or an empty name yields "".
    ''' </summary>
    Public Function DialogFile(ByVal Title As String, Optional ByVal Diretorio As String = "", Optional ByVal Action As String = "", Optional ByVal Filter As String = "", Optional ByVal File As String = "") As String

        DialogFile = ""

        With My.Forms.AGEMDI.MDIDialog

            ' GERAÇÂO DE ARQUIVO DE ENTRADA
            .InitialDirectory = Diretorio
            .Title = Title
            .FileName = File
            .Filter = Filter
            .ShowDialog()

            If .FileName = File Then
                DialogFile = ""
            ElseIf Not .FileName = "" Then
                DialogFile = .FileName.ToString()
            End If

        End With

    End Function
    ''' <summary>
    ''' Reads a window's title text through the Win32 text functions. Returns Nothing for a
    ''' non-positive handle, for a zero text length, or when anything inside the Try fails.
    ''' </summary>
    Public Function GetText(ByVal hWnd As IntPtr) As String
        Dim Txt As String = Nothing
        If (hWnd.ToInt32 > 0) Then
            Try
                Dim ln As Int32 = GetWindowTextLength(hWnd)
                If (ln > 0) Then
                    ' A capacity of ln + 1 leaves room for the terminating null that GetWindowText
                    ' writes, so all ln characters fit.
                    Dim sb As New StringBuilder("", ln + 1)
                    GetWindowText(hWnd, sb, sb.Capacity)
                    Txt = sb.ToString
                    sb = Nothing
                End If
            Catch ex As Exception
            End Try
        End If
        Return Txt
    End Function

    ''' <summary>
    ''' Loads an XML file into a new DataSet, binds the grid to one of its tables, positions,
    ''' reshapes and shows the grid, and returns the DataSet. After the For Each loops, table holds
    ''' the last table enumerated, so with several tables the last one is bound.
    ''' </summary>
    Public Function ConvertXMLtoDataSourse(ByVal obGrade As DataGridView, ByVal Pathxml As String, ByVal X As Int32, ByVal Y As Int32, ByVal H As Int32, ByVal HF As Int32) As DataSet

        Dim set1 As New DataSet()
        Dim table As New DataTable()

        For Each table In set1.Tables
            table.BeginLoadData()
        Next

        set1.ReadXml(Pathxml)
        obGrade.DataSource = Nothing

        For Each table In set1.Tables
            table.EndLoadData()
        Next

        ConvertXMLtoDataSourse = set1

        With obGrade

            .DataSource = table

            ' Vertical placement comes from Y, H and HF. With Y = 100, H = 20 and HF = 110, the
            ' sum 120 exceeds HF and Top = 120 - 110 + 3 = 13; with HF = 300, Top = 120 + 20 + 3 =
            ' 143. Left is 2 in both cases.
            If HF - (Y + H) < 0 Then
                .Left = 2

                ' Parte Abaixo
                .Top = Y + H - HF + 3 ' (3 é a borda negativa de sombra)
            Else
                .Left = 2
                ' Parte Acima
                .Top = (Y + H) + H + 3
            End If
            ' The first column is doubled in width and frozen, and columns 1 to 7 are halved, so
            ' the bound table needs at least eight columns or the indexer throws.
            .Columns(0).Width = .Columns(0).Width * 2
            .Columns(0).Frozen = True

            For i As Integer = 1 To 7
                .Columns(i).Width = .Columns(i).Width / 2
            Next

            .Visible = True
            .Focus()

        End With

    End Function
    ''' <summary>
    ''' Replaces each character of the first list with the character at the same position in the
    ''' second, one Replace pass per pair, using binary, case-sensitive comparison. For example,
    ''' "Ação" becomes "Acao"; ª and º become a and o, ° becomes 0, and § and ¨ become spaces. The
    ''' two lists must stay the same length to keep the pairs aligned.
    ''' </summary>
    Public Function RetiraAcento(ByVal sArg As String) As String

        Dim sArgAcentos As String
        Dim sArgSemAcentos As String
        Dim i As Integer
        Dim nTotal As Integer

        sArgAcentos = "ªº°çÇãÃâÂáÁàÀêÊéÉèÈîÎíÍìÌõÕôÔóÓòÒûÛúÚùÙ§¨"
        sArgSemAcentos = "ao0cCaAaAaAaAeEeEeEiIiIiIoOoOoOoOuUuUuU  "
        nTotal = Len(sArgAcentos)

        For i = 1 To nTotal
            sArg = Replace(sArg, Mid(sArgAcentos, i, 1), Mid(sArgSemAcentos, i, 1), 1, -1, CompareMethod.Binary)
        Next

        RetiraAcento = sArg
    End Function
    ''' <summary>
    ''' Validates check digits by trimmed length. Fourteen characters use the two mod-11 CNPJ
    ''' digits, eight characters use a single doubling-sum digit, and any other length, or text
    ''' whose Val is 0, fails. Flag = 1 shows "Incorreto!" on failure, and "11111111111111" is
    ''' accepted immediately.
    ''' </summary>
    Public Function CheckCgc(ByVal Doc As String, ByVal Flag As Integer) As Boolean

        Dim m_Posicao, numcgc, mult, tot, dgt1, dgt2 As Integer

        numcgc = 0
        m_Posicao = 0
        mult = 0
        tot = 0
        dgt1 = 0
        dgt2 = 0
        CheckCgc = True

        If Doc = "11111111111111" Then
            Exit Function
        End If

        ' In the 8-digit case, positions 1, 3, 5 and 7 are doubled, a two-digit product adds its
        ' digits, and the check digit is 10 minus the sum mod 10, or 0 when that remainder is 0.
        ' For "1234567" the sum is 2+2+6+4+1+6+5 = 26, so the eighth digit must be 4.
        If Len(LTrim(RTrim(Doc))) = 8 And Val(Doc) > 0 Then
            numcgc = 0
            m_Posicao = 0
            dgt1 = 0
            mult = 1
            Do While (mult <= 7)
                numcgc = Val(Mid(Doc, mult, 1))
                If (mult Mod 2) <> 0 Then
                    numcgc = (numcgc * 2)
                End If

                If (numcgc > 9) Then
                    m_Posicao = (m_Posicao + (Int(numcgc / 10)) + (numcgc Mod 10))
                Else
                    m_Posicao = (m_Posicao + numcgc)
                End If
                mult = (mult + 1)
            Loop
            dgt1 = 0
            If (m_Posicao Mod 10) <> 0 Then
                dgt1 = (10 - (m_Posicao Mod 10))
            End If

            If dgt1 <> Val(Mid(Doc, 8, 1)) Then
                CheckCgc = False
                If Flag = 1 Then
                    MsgBox("Incorreto!", MsgBoxStyle.Information, "C.N.P.J")
                End If
            End If
        ElseIf Len(LTrim(RTrim(Doc))) = 14 And Val(Doc) > 0 Then

            numcgc = 0
            mult = 0
            dgt1 = 0
            dgt2 = 0
            'Cálculo do 1º Dígito
            m_Posicao = 5
            ' The first CNPJ digit weights digits 1 to 12 with 5,4,3,2 and then 9 down to 2, as
            ' m_Posicao wraps from 2 back to 9. A remainder of 0 or 1 gives 0, otherwise 11 -
            ' remainder. For "11222333000181" the sum is 102 and 102 mod 11 = 3, so the digit is
            ' 8.
            mult = 1
            Do While (mult <= 12)
                numcgc = (numcgc + (Val(Mid(Doc, mult, 1)) * m_Posicao))
                If m_Posicao > 2 Then
                    m_Posicao = (m_Posicao - 1)
                Else
                    m_Posicao = 9
                End If
                mult = (mult + 1)
            Loop
            numcgc = (numcgc Mod 11)
            dgt1 = 0
            If numcgc > 1 Then
                dgt1 = (11 - numcgc)
            End If

            numcgc = 0
            mult = 0

            'Cálculo do 2º Dígito
            m_Posicao = 6
            ' The second digit starts the weights at 6 and covers digits 1 to 13, including the
            ' first check digit. The example sums to 120, remainder 10, so the digit is 1 and the
            ' number must end in 81.
            mult = 1
            Do While (mult <= 13)
                numcgc = (numcgc + (Val(Mid(Doc, mult, 1)) * m_Posicao))
                If (m_Posicao > 2) Then
                    m_Posicao = (m_Posicao - 1)
                Else
                    m_Posicao = 9
                End If
                mult = (mult + 1)
            Loop
            numcgc = (numcgc Mod 11)
            dgt2 = 0
            If (numcgc > 1) Then
                dgt2 = (11 - numcgc)
            End If

            ' Both computed digits must equal positions 13 and 14; a mismatch in either fails the
            ' whole number.
            If dgt1 = Val(Mid(Doc, 13, 1)) And dgt2 = Val(Mid(Doc, 14, 1)) Then
                CheckCgc = True
            Else
                CheckCgc = False
                If Flag = 1 Then
                    MessageBox.Show("Incorreto!", "C.N.P.J", MessageBoxButtons.OK, MessageBoxIcon.None)
                End If
            End If
        Else
            CheckCgc = False
            If Flag = 1 Then
                MessageBox.Show("Incorreto!", "C.N.P.J", MessageBoxButtons.OK, MessageBoxIcon.None)
            End If
        End If

    End Function
    ''' <summary>
    ''' Validates an 11-character CPF. The first digit comes from digits 1 to 9 weighted 10 down to
    ''' 2, the second from digits 1 to 10 weighted 11 down to 2, and each is 0 for remainders 0 or 1
    ''' and 11 - remainder otherwise. For "111444777" the first sum is 162, remainder 8, digit 3;
    ''' the second sum is 204, remainder 6, digit 5, so "11144477735" passes.
    ''' </summary>
    Public Function CheckCpf(ByVal Doc As String, ByVal Flag As Integer) As Boolean

        Dim m_Posicao, numcpf, mult, dgt1, dgt2 As Integer

        numcpf = 0
        m_Posicao = 0
        mult = 0
        dgt1 = 0
        dgt2 = 0
        numcpf = 0
        m_Posicao = 0
        mult = 0
        dgt1 = 0
        dgt2 = 0

        CheckCpf = True

        ' A wrong trimmed length, or text whose Val is 0 such as all zeros, returns False at once,
        ' with a message when Flag = 1.
        If Len(LTrim(RTrim(Doc))) = 11 And Val(Doc) > 0 Then

            ' Cálculo do 1º Dígito
            mult = 10
            m_Posicao = 1
            Do While (m_Posicao <= 9)
                numcpf = (numcpf + (Val(Mid(Doc, m_Posicao, 1)) * mult))
                mult = (mult - 1)
                m_Posicao = (m_Posicao + 1)
            Loop
            numcpf = (numcpf Mod 11)
            If (numcpf > 1) Then
                dgt1 = (11 - numcpf)
            End If
            ' Cálculo do 2º Dígito
            numcpf = 0
            m_Posicao = 0
            mult = 11
            m_Posicao = 1
            Do While (m_Posicao <= 10)
                numcpf = (numcpf + (Val(Mid(Doc, m_Posicao, 1)) * mult))
                mult = (mult - 1)
                m_Posicao = (m_Posicao + 1)
            Loop
            numcpf = (numcpf Mod 11)
            If (numcpf > 1) Then
                dgt2 = (11 - numcpf)
            End If

            If (dgt1 = Val(Mid(Doc, 10, 1))) And (dgt2 = Val(Mid(Doc, 11, 1))) Then
                CheckCpf = True
            Else
                CheckCpf = False
                If Flag = 1 Then
                    MsgBox("Incorreto!", MsgBoxStyle.Information, "C.P.F")
                End If
            End If
        Else
            CheckCpf = False
            If Flag = 1 Then
                MsgBox("Incorreto!", MsgBoxStyle.Information, "C.P.F")
            End If
        End If

    End Function
    ''' <summary>
    ''' Computes a mod-11 check digit for a digit string, weighting from the rightmost digit with 2
    ''' up to 9 and then wrapping back to 2. Remainders 0 or 1 give 0, otherwise 11 - remainder; for
    ''' "123", 3×2 + 2×3 + 1×4 = 16, 16 mod 11 = 5, result 6. An empty string gives 0, and a
    ''' non-digit character makes the implicit string-to-integer conversion throw.
    ''' </summary>
    Public Function DV11(ByVal Arg As String) As Int32

        Dim ff As String = "98765432"
        Dim Dimensao As Int32 = Arg.Length
        Dim Multi As Double
        Dim result As Int32
        Dim Digito As Int32

        Dim j, K As Int32

        K = 2

        For j = Dimensao To 1 Step -1

            Digito = Arg.Substring(j - 1, 1)

            Multi = Multi + (Digito * K)
            K = K + 1

            If K > 9 Then
                K = 2
            End If

        Next

        result = (Multi Mod 11)

        If Not result > 1 Then

            Return 0

        Else

            Return 11 - result

        End If

    End Function
    ''' <summary>
    ''' When Nr is 0 or more, returns the name whose id equals Nr (0 to 4), or "" when none matches.
    ''' Otherwise it rebinds the grid to the five entries, names and sizes the two generated
    ''' columns, and sets the height to Itens template rows. aPos needs three entries: two column
    ''' widths, where 0 hides that column, and the grid width.
    ''' </summary>
    Public Function SetGPSLocal(ByRef obGrade As DataGridView, ByVal aPos() As Int32, Optional ByVal Itens As Integer = 6, Optional ByVal Nr As Integer = -1) As String

        ' Cria lista e seta tipo do elemento
        Dim ComboNFe As New ArrayList

        ' Popula
        With ComboNFe
            .Add(New ComboEstru("País", 0))
            .Add(New ComboEstru("Estado", 1))
            .Add(New ComboEstru("Município", 2))
            .Add(New ComboEstru("Região", 3))
            .Add(New ComboEstru("Bairro", 4))

        End With

        SetGPSLocal = ""

        If Nr > -1 Then

            ' Load Data
            For i As Integer = 0 To ComboNFe.Count - 1
                ' getid is resolved late-bound against ComboEstru.getId, because ArrayList items
                ' are typed Object and Visual Basic names ignore case.
                If ComboNFe.Item(i).getid = Nr Then
                    SetGPSLocal = ComboNFe.Item(i).getname
                End If
            Next

        Else

            With obGrade


                ' Columns are cleared before binding so the grid regenerates them from
                ' ComboEstru's properties. The code then treats column 0 as the name and column 1
                ' as the id.
                .Columns.Clear()

                .DataSource = ComboNFe

                .Columns(0).Name = "Local"
                .Columns(0).HeaderText = "Nível"
                .Columns(0).Width = aPos(0)
                .Columns(0).Visible = aPos(0) > 0
                .Columns(1).Name = "Nro"
                .Columns(1).HeaderText = "Nº"
                .Columns(1).Width = aPos(1)
                .Columns(1).Visible = aPos(1) > 0

                .Width = aPos(2)
                .Height = .RowTemplate.Height * Itens

            End With

        End If

    End Function
    ''' <summary>
    ''' Fills an unbound two-column grid with six comparison operators, with the label in column 0
    ''' and the symbol in column 1. acol supplies name/caption pairs for both columns and aTam their
    ''' widths, where 0 hides a column. QueryFilter = 0 writes "!=" for Diferente and any other
    ''' value writes "&lt;&gt;". The height allows one template row beyond the six operator rows.
    ''' </summary>
    Public Sub SetOPComparacao(ByRef obGrade As DataGridView, ByVal acol() As String, ByVal aTam() As Int32, Optional ByVal QueryFilter As Int32 = 0)

        With obGrade

            .Rows.Clear()
            .Columns.Clear()
            .DataSource = Nothing

            .Columns.Add(acol(0), acol(1))
            .Columns(0).Width = aTam(0)
            .Columns(0).Visible = aTam(0) > 0
            .Columns.Add(acol(2), acol(3))
            .Columns(1).Width = aTam(1)
            .Columns(1).Visible = aTam(1) > 0

            .Rows.Add(6)
            .Rows(0).Cells(0).Value = "Igual"
            .Rows(0).Cells(1).Value = "="


            .Rows(1).Cells(0).Value = "Diferente"
            .Rows(1).Cells(1).Value = IIf(QueryFilter = 0, "!=", "<>")
            .Rows(2).Cells(0).Value = "Menor"
            .Rows(2).Cells(1).Value = "<"
            .Rows(3).Cells(0).Value = "Menor ="
            .Rows(3).Cells(1).Value = "<="
            .Rows(4).Cells(0).Value = "Maior"
            .Rows(4).Cells(1).Value = ">"
            .Rows(5).Cells(0).Value = "Maior ="
            .Rows(5).Cells(1).Value = ">="

            .Height = (.RowTemplate.Height * 7) + 3
            .Width = (aTam(0) + aTam(1)) + 3

        End With

    End Sub
    ''' <summary>
    ''' Builds a one-column grid holding "!=" and then "="; acol needs a name and a caption, and
    ''' aTam one width. The height allows one template row beyond the two entries.
    ''' </summary>
    Public Sub SinalStrComparacao(ByRef obGrade As DataGridView, ByVal acol() As String, ByVal aTam() As Int32)

        With obGrade

            .Rows.Clear()
            .Columns.Clear()
            .DataSource = Nothing

            .Columns.Add(acol(0), acol(1))
            .Columns(0).Width = aTam(0)

            .Rows.Add(2)
            .Rows(0).Cells(0).Value = "!="

            .Rows(1).Cells(0).Value = "="

            .Height = (.RowTemplate.Height * 3) + 3
            .Width = aTam(0) + 3

        End With

    End Sub
    ''' <summary>
    ''' Follows the same lookup-or-bind pattern as SetGPSLocal, but for emission modes with ids 1 to
    ''' 7 and 9, so ids 0 and 8 return "". This builder sets only the columns and the height (nine
    ''' template rows by default) and leaves the grid width unchanged.
    ''' </summary>
    Public Function SETNFEMissao(ByRef obGrade As DataGridView, ByVal aPos() As Int32, Optional ByVal Itens As Integer = 9, Optional ByVal Nr As Integer = -1) As String

        ' Cria lista e seta tipo do elemento

        Dim ComboNFe As New ArrayList

        ' Popula
        SETNFEMissao = ""

        With ComboNFe

            .Add(New ComboEstru("Normal", 1))
            .Add(New ComboEstru("Contingência FS-IA", 2))
            .Add(New ComboEstru("Contingência SCAN", 3))
            .Add(New ComboEstru("Contingência DPEC", 4))
            .Add(New ComboEstru("Contingência FS-DA", 5))
            .Add(New ComboEstru("Contingência SVC-AN", 6))
            .Add(New ComboEstru("Contingência SVC-RS", 7))
            .Add(New ComboEstru("Contingência Offline NFC-e", 9))

        End With

        If Nr > -1 Then

            ' Load Data
            For i As Integer = 0 To ComboNFe.Count - 1
                If ComboNFe.Item(i).getid = Nr Then
                    SETNFEMissao = ComboNFe.Item(i).getname
                End If
            Next

        Else

            With obGrade

                .Columns.Clear()

                .DataSource = ComboNFe

                .Columns(0).Name = "Emissao"
                .Columns(0).HeaderText = "Emissão"
                .Columns(0).Width = aPos(0)
                .Columns(0).Visible = aPos(0) > 0
                .Columns(1).Name = "EmissaoNr"
                .Columns(1).HeaderText = "Nº"
                .Columns(1).Width = aPos(1)
                .Columns(1).Visible = aPos(1) > 0

                .Height = .RowTemplate.Height * Itens

            End With

        End If

    End Function
    ''' <summary>
    ''' Builds four operator rows (Abaixo &lt;, Acima &gt;, Igual =, Diferente) using the same
    ''' QueryFilter rule for the inequality symbol. The height allows one template row beyond the
    ''' four entries.
    ''' </summary>
    Public Sub SetOPCompEstoque(ByRef obGrade As DataGridView, ByVal acol() As String, ByVal aTam() As Int32, Optional ByVal QueryFilter As Int32 = 0)

        With obGrade

            .Rows.Clear()
            .Columns.Clear()
            .DataSource = Nothing

            .Columns.Add(acol(0), acol(1))
            .Columns(0).Width = aTam(0)
            .Columns(0).Visible = aTam(0) > 0
            .Columns.Add(acol(2), acol(3))
            .Columns(1).Width = aTam(1)
            .Columns(1).Visible = aTam(1) > 0

            .Rows.Add(4)
            .Rows(0).Cells(0).Value = "Abaixo"
            .Rows(0).Cells(1).Value = "<"
            .Rows(1).Cells(0).Value = "Acima"
            .Rows(1).Cells(1).Value = ">"
            .Rows(2).Cells(0).Value = "Igual"
            .Rows(2).Cells(1).Value = "="
            .Rows(3).Cells(0).Value = "Diferente"
            .Rows(3).Cells(1).Value = IIf(QueryFilter = 0, "!=", "<>")
            .Height = (.RowTemplate.Height * 5) + 3
            .Width = (aTam(0) + aTam(1)) + 3

        End With

    End Sub

    ''' <summary>
    ''' An immutable pair of display text and numeric id, used as the item type of the lookup lists.
    ''' Data binding generates grid columns from its two read-only properties, and the lookups match
    ''' on getId.
    ''' </summary>
    Public Structure ComboEstru

        Private ReadOnly Display As String
        Private ReadOnly Member As Integer

        Public Sub New(ByVal nome As String, ByVal id As Integer)
            Display = nome
            Member = id
        End Sub

        Public ReadOnly Property getName() As String
            Get
                Return Display
            End Get
        End Property

        Public ReadOnly Property getId() As Integer
            Get
                Return Member
            End Get
        End Property

    End Structure

    ''' <summary>
    ''' Orders ComboEstru items by display name, ignoring case, for IComparer-based sorts such as
    ''' ArrayList.Sort. Ids play no part in the order, and an item of any other type fails the cast.
    ''' </summary>
    Public Class ComboCompare : Implements System.Collections.IComparer
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare

            Return (New System.Collections.CaseInsensitiveComparer).Compare(CType(x, ComboEstru).getName, CType(y, ComboEstru).getName)
        End Function
    End Class


End Module
