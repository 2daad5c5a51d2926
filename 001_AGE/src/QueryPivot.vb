''' <summary>
''' Builds the period-based column lists used to pivot query results by day, week, month or year,
''' then shapes a DataGridView's columns and an XML column layout to match those pivoted columns.
''' PTColSpan fills a caller-supplied array of query fragments. PTAnoMesDia, PTSemana, PTMes and
''' PTAno each return one bracketed column list whose keys use the same formats as PTColSpan:
''' yyyyMMdd, week number, M-yyyy and yyyy. GradeColSpan copies XML row elements carrying datafield
''' and caption attributes until there is one per DataTable column, then rewrites their captions as
''' period labels. PivotChangeCols and XPivotChangeCols read caption, width, format and alignment
''' from node lists of that row shape, matching them to grid columns by index. The module holds no
''' fields, so all coordination runs through the arguments and the arrays and documents passed in.
''' </summary>
Module QueryPivot


    ''' <summary>
    ''' Appends, for each period from Inicio to Final inclusive, one aggregate expression per value
    ''' column to vSQL(0) and one bracketed column name to each of vSQL(1) through vSQL(nColspan).
    ''' Value column k uses aggregate vComando(k-1) over the period key followed by k-1 underscores.
    ''' Slots 1 and 2 of vSQL and entries 0 and 1 of vComando are written whatever nColspan is, so
    ''' the array needs at least three elements and sComando at least two comma-separated entries.
    ''' The result is always 1.
    ''' </summary>
    Function PTColSpan(ByVal Inicio As Date, ByVal Final As Date,
                        ByVal nTempo As Integer, ByVal nColspan As Integer, ByRef vSQL() As String,
                         ByVal sComando As String) As Integer
        Dim nAno As Integer
        Dim nMes As Integer
        ' The period loops run from 0 to this count inclusive, so 01/01 to 03/01 gives 2 here and
        ' three days of columns.
        Dim nTotal As Integer = DateDiff("d", Inicio, Final)    'Total de dias entre as duas datas 
        Dim nTot As Integer
        Dim Data As Date
        Dim nMAXAno As Integer
        Dim nMINAno As Integer
        Dim nIDAno As Integer
        Dim I As Integer = 0
        Dim ISemana As Integer = 0
        Dim ISemana2 As Integer = 0
        Dim II As Integer = 0
        Dim cSQL As String
        Dim vComando() As String

        nTot = 0
        I = 0
        II = 0
        cSQL = ""
        ' Entry k-1 is the aggregate paired with the value column whose name carries k-1
        ' underscores.
        vComando = sComando.Split(CChar(","))

        ' Keys per period: 1 uses yyyyMMdd, 2 the week-of-year number, 3 M-yyyy, 4 yyyy; any other
        ' value adds nothing before the trimming loop.
        Select Case nTempo
            Case 1  ' dia
                Dim max0_1 = nTotal
                For I = 0 To max0_1
                    Data = DateAdd(DateInterval.Day, I, Inicio)
                    ' For 05/01/2024 with vComando(0) = SUM this adds SUM([20240105]) [20240105],
                    ' and the next line's trailing underscore keeps the second value column's name
                    ' distinct.
                    vSQL(0) = vSQL(0) & vComando(0) & "([" & Data.ToString("yyyyMMdd") & "]) [" & Data.ToString("yyyyMMdd") & "],"
                    vSQL(0) = vSQL(0) & vComando(1) & "([" & Data.ToString("yyyyMMdd") & "_]) [" & Data.ToString("yyyyMMdd") & "_],"

                    vSQL(1) = vSQL(1) & "[" & Data.ToString("yyyyMMdd") & "],"
                    vSQL(2) = vSQL(2) & "[" & Data.ToString("yyyyMMdd") & "_],"

                    Dim max1_1 = nColspan
                    For II = 3 To max1_1
                        ' "____".Substring(0, II - 1) yields II-1 underscores, so II = 3 gives
                        ' [20240105__]; Substring throws once II-1 exceeds 4, which caps nColspan
                        ' at 5.
                        vSQL(0) = vSQL(0) & vComando(II - 1) & "([" & Data.ToString("yyyyMMdd") & "____".Substring(0, II - 1) & "]) [" & Data.ToString("yyyyMMdd") & "____".Substring(0, II - 1) & "],"
                        vSQL(II) = vSQL(II) & "[" & Data.ToString("yyyyMMdd") & "____".Substring(0, II - 1) & "],"
                    Next

                    ' Every fifth period a line break goes into vSQL(0) only; ISemana counts
                    ' periods since the last break.
                    ISemana += 1
                    If ISemana = 5 Then             'Quebra linha para o próximo
                        vSQL(0) = vSQL(0) & vbNewLine
                        ISemana = 0
                    End If
                    If ISemana2 = 10 Then
                        Dim max = nColspan
                        For II = 1 To max
                            vSQL(II) = vSQL(II) & vbNewLine
                        Next

                        ISemana2 = 1
                    End If
                Next

            Case 2  ' semanas
                Dim nSemanaINI As Integer
                Dim nSemanaFIM As Integer

                Dim cData As String = ""
                Dim nAnoInicio As Integer
                Dim nAnoFinal As Integer
                nAnoInicio = CInt(Year(Inicio))
                nAnoFinal = CInt(Year(Final))

                If nAnoFinal > nAnoInicio Then
                    ' When the range crosses a year end, the first pass runs from Inicio's week to
                    ' the week of 31 December of the start year; the CDate text is day-first, so
                    ' it depends on a culture that reads dd/MM/yyyy.
                    nSemanaINI = DatePart("ww", Inicio)     'Retorna a semana do ano para esta data
                    nSemanaFIM = DatePart("ww", CDate("31/12/" & CStr(nAnoInicio)))     'Retorna a semana do ano para esta data
                Else
                    nSemanaINI = DatePart("ww", Inicio)     'Retorna a semana do ano para esta data
                    nSemanaFIM = DatePart("ww", Final)     'Retorna a semana do ano para esta data
                End If

                Dim max1 = nAnoFinal
                ' Week keys carry no year: for 20/12/2023 to 10/01/2024, DatePart with its default
                ' Sunday-first weeks gives 51 to 53 in the first pass and 1 to 2 in the second.
                For nAno = nAnoInicio To max1
                    Dim max2 = nSemanaFIM
                    For I = nSemanaINI To max2
                        vSQL(0) = vSQL(0) & vComando(0) & "([" & CStr(I) & "]) [" & CStr(I) & "],"
                        vSQL(0) = vSQL(0) & vComando(1) & "([" & CStr(I) & "_]) [" & CStr(I) & "_],"
                        vSQL(1) = vSQL(1) & "[" & CStr(I) & "],"
                        vSQL(2) = vSQL(2) & "[" & CStr(I) & "_],"

                        Dim max3 = nColspan
                        For II = 3 To max3
                            vSQL(0) = vSQL(0) & vComando(II - 1) & "([" & CStr(I) & "____".Substring(0, II - 1) & "]) [" & CStr(I) & "____".Substring(0, II - 1) & "],"
                            vSQL(II) = vSQL(II) & "[" & CStr(I) & "____".Substring(0, II - 1) & "],"
                        Next

                        ISemana += 1
                        If ISemana = 5 Then         'Quebra linha para o próximo
                            vSQL(0) = vSQL(0) & vbNewLine
                            ISemana = 0
                        End If
                        If ISemana2 = 10 Then
                            Dim max = nColspan
                            For II = 1 To max
                                vSQL(II) = vSQL(II) & vbNewLine
                            Next

                            ISemana2 = 1
                        End If
                    Next

                    ' After each year the range switches to the final year, from the week of 1
                    ' January of nAnoFinal to Final's week.
                    nSemanaINI = DatePart("ww", "01/01/" & CStr(nAnoFinal))     'Retorna a semana do ano para esta data
                    nSemanaFIM = DatePart("ww", Final)     'Retorna a semana do ano para esta data
                Next


            Case 3  ' meses
                ' DateDiff("m") counts month boundaries and ignores the day, so 15/01/2024 to
                ' 10/03/2024 gives 2 and keys 1-2024, 2-2024 and 3-2024.
                nTotal = CInt(DateDiff("m", Inicio, Final))

                Dim max0 = nTotal
                For I = 0 To max0
                    Data = DateAdd("m", I, Inicio)
                    vSQL(0) = vSQL(0) & vComando(0) & "([" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "]) [" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "],"
                    vSQL(0) = vSQL(0) & vComando(1) & "([" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "_]) [" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "_],"
                    vSQL(1) = vSQL(1) & "[" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "],"
                    vSQL(2) = vSQL(2) & "[" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "_],"

                    Dim max1 = nColspan
                    For II = 3 To max1
                        vSQL(0) = vSQL(0) & vComando(II - 1) & "([" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "____".Substring(0, II - 1) & "]) [" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "____".Substring(0, II - 1) & "],"
                        vSQL(II) = vSQL(II) & "[" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "____".Substring(0, II - 1) & "],"
                    Next

                    ISemana += 1
                    If ISemana = 5 Then             'Quebra linha para o próximo
                        vSQL(0) = vSQL(0) & vbNewLine
                        ISemana = 0
                    End If

                    ' ISemana2 advances here, so after the tenth month, and then after every ninth
                    ' because it restarts at 1, each column list vSQL(1)..vSQL(nColspan) gets a
                    ' line break.
                    ISemana2 += 1
                    If ISemana2 = 10 Then
                        Dim max2 = nColspan
                        For II = 1 To max2
                            vSQL(II) = vSQL(II) & vbNewLine
                        Next

                        ISemana2 = 1
                    End If
                Next

            Case 4  ' anos
                ' DateDiff("yyyy") counts calendar-year boundaries, so 31/12/2023 to 01/01/2024
                ' gives 1 and two keys, 2023 and 2024.
                nTotal = CInt(DateDiff("yyyy", Inicio, Final))

                Dim max0 = nTotal
                For I = 0 To max0
                    Data = DateAdd("yyyy", I, Inicio)
                    vSQL(0) = vSQL(0) & vComando(0) & "([" & CStr(Year(Data)) & "]) [" & CStr(Year(Data)) & "],"
                    vSQL(0) = vSQL(0) & vComando(1) & "([" & CStr(Year(Data)) & "_]) [" & CStr(Year(Data)) & "_],"
                    vSQL(1) = vSQL(1) & "[" & CStr(Year(Data)) & "],"
                    vSQL(2) = vSQL(2) & "[" & CStr(Year(Data)) & "_],"

                    Dim max1 = nColspan
                    For II = 3 To max1
                        vSQL(0) = vSQL(0) & vComando(II - 1) & "([" & CStr(Year(Data)) & "____".Substring(0, II - 1) & "]) [" & CStr(Year(Data)) & "____".Substring(0, II - 1) & "],"
                        vSQL(II) = vSQL(II) & "[" & CStr(Year(Data)) & "____".Substring(0, II - 1) & "],"
                    Next

                    ISemana += 1
                    If ISemana = 5 Then             'Quebra linha para o próximo
                        vSQL(0) = vSQL(0) & vbNewLine
                        ISemana = 0
                    End If
                    ISemana2 += 1
                    If ISemana2 = 10 Then
                        Dim max2 = nColspan
                        For II = 1 To max2
                            vSQL(II) = vSQL(II) & vbNewLine
                        Next

                        ISemana2 = 1
                    End If
                Next
        End Select

        Dim maxFim = nColspan
        ' Strips a trailing line break and then a trailing comma from each slot; a break is always
        ' appended after a comma, so both checks are needed. Substring(Length - 2) throws on a
        ' slot shorter than two characters, so every slot from 0 to nColspan must have received
        ' text.
        For II = 0 To maxFim
            If vSQL(II).Substring(vSQL(II).Length - 2) = vbNewLine Then
                vSQL(II) = vSQL(II).Substring(0, vSQL(II).Length - 2)
            End If

            If vSQL(II).ToString().Last() = "," Then
                vSQL(II) = vSQL(II).Substring(0, vSQL(II).Length - 1)
            End If
        Next

        PTColSpan = 1
        vComando = Nothing
        cSQL = ""
    End Function

    ''' <summary>
    ''' Returns each day from Inicio to Final inclusive as [d-M], e.g. 30/01 to 01/02 gives
    ''' [30-1],[31-1],[1-2]. Left drops the last comma; if Final precedes Inicio, the loop adds
    ''' nothing and Left raises an error on the negative length.
    ''' </summary>
    Function PTMesDia(ByVal Inicio As Date, ByVal Final As Date) As String
        Dim I As Integer
        Dim Data As Date
        Dim nTotal As Integer = DateDiff("d", Inicio, Final)    'Total de dias entre as duas datas 

        PTMesDia = ""
        Data = Inicio
        Dim max = nTotal
        For I = 0 To max
            PTMesDia = PTMesDia & "[" & CStr(Data.Day) & "-" & CStr(Data.Month) & "],"
            Data = DateAdd(DateInterval.Day, 1, Data)
        Next
        PTMesDia = Left(PTMesDia, Len(PTMesDia) - 1)
    End Function

    ''' <summary>
    ''' Same day-by-day walk as PTMesDia but with yyyyMMdd keys, the names PTColSpan builds for
    ''' nTempo 1, e.g. [20240130],[20240131].
    ''' </summary>
    Function PTAnoMesDia(ByVal Inicio As Date, ByVal Final As Date) As String
        Dim I As Integer
        Dim Data As Date
        Dim nTotal As Integer = DateDiff("d", Inicio, Final)    'Total de dias entre as duas datas 

        PTAnoMesDia = ""
        Data = Inicio
        Dim max = nTotal
        For I = 0 To max
            PTAnoMesDia = PTAnoMesDia & "[" & Data.ToString("yyyyMMdd") & "],"
            Data = DateAdd(DateInterval.Day, 1, Data)
        Next
        PTAnoMesDia = Left(PTAnoMesDia, Len(PTAnoMesDia) - 1)
    End Function

    ''' <summary>
    ''' Lists each month from Inicio to Final as [M-yyyy], PTColSpan's month keys; DateAdd clamps
    ''' day 31 to a shorter month's end, which still lands in the intended month.
    ''' </summary>
    Function PTMes(ByVal Inicio As Date, ByVal Final As Date) As String
        Dim nTotal As Integer
        Dim I As Integer = 0
        Dim Data As Date

        PTMes = ""
        nTotal = 0
        PTMes = ""
        nTotal = DateDiff("m", Inicio, Final)
        I = 0
        Dim max = nTotal
        For I = 0 To max
            Data = DateAdd("m", I, Inicio)
            PTMes = PTMes & "[" & CStr(Month(Data)) & "-" & CStr(Year(Data)) & "],"
        Next
        PTMes = Left(PTMes, Len(PTMes) - 1)
    End Function

    ''' <summary>
    ''' Yields PTColSpan's week-number keys: the start year's weeks to its last one, then the final
    ''' year's weeks. Str puts a leading space before positive numbers, which LTrim removes.
    ''' </summary>
    Function PTSemana(ByVal Inicio As Date, ByVal Final As Date) As String
        Dim I As Integer
        Dim nSemanaINI As Integer
        Dim nSemanaFIM As Integer

        Dim cData As String = ""
        Dim nAnoInicio As Integer
        Dim nAnoFinal As Integer
        PTSemana = ""
        nAnoInicio = CInt(Year(Inicio))
        nAnoFinal = CInt(Year(Final))

        If nAnoFinal > nAnoInicio Then
            nSemanaINI = DatePart("ww", Inicio)     'Retorna a semana do ano para esta data
            nSemanaFIM = DatePart("ww", CDate("31/12/" & CStr(nAnoInicio)))     'Retorna a semana do ano para esta data
        Else
            nSemanaINI = DatePart("ww", Inicio)     'Retorna a semana do ano para esta data
            nSemanaFIM = DatePart("ww", Final)     'Retorna a semana do ano para esta data
        End If

        Dim max = nAnoFinal
        For nAno = nAnoInicio To max
            Dim max1 = nSemanaFIM
            For I = nSemanaINI To max1
                PTSemana = PTSemana & "[" & LTrim(Str(I)) & "],"
            Next

            nSemanaINI = DatePart("ww", "01/01/" & CStr(nAnoFinal))     'Retorna a semana do ano para esta data
            nSemanaFIM = DatePart("ww", Final)     'Retorna a semana do ano para esta data
        Next

        PTSemana = Left(PTSemana, Len(PTSemana) - 1)
    End Function

    ''' <summary>
    ''' Lists the start year plus one year per boundary crossed, e.g. 15/06/2022 to 01/02/2024 gives
    ''' [2022],[2023],[2024].
    ''' </summary>
    Function PTAno(ByVal Inicio As Date, ByVal Final As Date) As String
        Dim nTotal As Integer
        Dim I As Integer = 0
        Dim Data As Date

        PTAno = ""
        nTotal = 0
        PTAno = ""
        nTotal = DateDiff("yyyy", Inicio, Final)
        I = 0
        Dim max = nTotal
        For I = 0 To max
            Data = DateAdd("yyyy", I, Inicio)
            PTAno = PTAno & "[" & CStr(Year(Data)) & "],"
        Next

        PTAno = Left(PTAno, Len(PTAno) - 1)
    End Function

    ''' <summary>
    ''' The first elemList.Count columns take caption, width and visibility from the XML entries;
    ''' every column from nColIni onward becomes a right-aligned numeric column of width nWidth. The
    ''' second loop runs last, so a column covered by both gets nWidth and right alignment while
    ''' keeping its XML caption and visibility.
    ''' </summary>
    Sub PivotChangeCols(ByVal obGrade As DataGridView, ByVal nColIni As Integer,
                         ByVal nWidth As Integer, ByVal elemList As Xml.XmlNodeList)
        Dim Linha As Integer
        Dim i As Integer

        ' Columns 0 and 1 are never given the numeric style, whatever the caller passes.
        If nColIni < 2 Then nColIni = 2

        Dim max1 = elemList.Count - 1
        For i = 0 To max1
            obGrade.Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            obGrade.Columns(i).HeaderText = elemList(i).Attributes("caption").InnerText
            ' Val returns 0 for non-numeric text, so a width of 0 or a non-numeric width hides the
            ' column.
            obGrade.Columns(i).Visible = Val(elemList(i).Attributes("width").InnerText) > 0
            obGrade.Columns(i).Width = CInt(Val(elemList(i).Attributes("width").InnerText))
            obGrade.Columns(i).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
            obGrade.Columns(i).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
        Next

        Dim max3 = obGrade.Columns.Count - 1
        For Linha = nColIni To max3
            obGrade.Columns(Linha).SortMode = DataGridViewColumnSortMode.NotSortable
            obGrade.Columns(Linha).Width = nWidth
            obGrade.Columns(Linha).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
            obGrade.Columns(Linha).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
            obGrade.Columns(Linha).DefaultCellStyle.Format = "#,##0.00"
        Next

    End Sub

    ''' <summary>
    ''' Styles a grid whose first nColIni columns are fixed, each taking its own XML entry. The
    ''' remaining columns come in repeating groups of elemList.Count - nColIni, and each group
    ''' reuses the XML entries that follow the fixed ones for width, format and alignment.
    ''' </summary>
    Sub XPivotChangeCols(ByVal obGrade As DataGridView, ByVal nColIni As Integer,
                         ByVal elemList As Xml.XmlNodeList)
        Dim iColunas As Integer
        Dim I As Integer
        Dim II As Integer
        Dim iRows As Integer
        Dim cAlinha As String
        Dim cCAB As String = ""

        Dim max1 = nColIni - 1
        For I = 0 To max1
            obGrade.Columns(I).SortMode = DataGridViewColumnSortMode.NotSortable
            obGrade.Columns(I).HeaderText = elemList(I).Attributes("caption").InnerText
            obGrade.Columns(I).Visible = Val(elemList(I).Attributes("width").InnerText) > 0
            obGrade.Columns(I).Width = CInt(Val(elemList(I).Attributes("width").InnerText))
            cAlinha = elemList(I).Attributes("alinha").Value
            Select Case cAlinha     '0-Esquerda;1-Direita;2-Centro
                Case 1
                    obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                    obGrade.Columns(I).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                Case 2
                    obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    obGrade.Columns(I).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                Case Else
                    obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                    obGrade.Columns(I).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
            End Select
        Next

        Dim max = obGrade.Columns.Count - 1
        ' iColunas is one less than the group size: with 7 entries and nColIni 4 it is 2, so each
        ' group spans three grid columns styled by entries 4, 5 and 6.
        iColunas = elemList.Count - 1 - nColIni   '--> linhas
        iRows = 0
        II = nColIni - 1
        ' Three-column groups get two-line headers, split by vbCr below, so the header row is
        ' doubled in height.
        If iColunas = 2 Then obGrade.ColumnHeadersHeight = obGrade.RowTemplate.Height * 2
        For I = nColIni To max
            Dim maxRows = iColunas
            iRows = 0
            Do While iRows <= maxRows
                obGrade.Columns(I).SortMode = DataGridViewColumnSortMode.NotSortable
                obGrade.Columns(I).Width = CInt(Val(elemList(iRows + nColIni).Attributes("width").InnerText))

                obGrade.Columns(I).DefaultCellStyle.Format = elemList(iRows + nColIni).Attributes("formato").Value
                cAlinha = elemList(iRows + nColIni).Attributes("alinha").Value     '0-Esquerda;1-Direita;2-Centro
                Select Case cAlinha
                    Case 1
                        obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleRight
                        obGrade.Columns(I).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight
                    Case 2
                        obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                        obGrade.Columns(I).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    Case Else
                        obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleLeft
                        obGrade.Columns(I).DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleLeft
                End Select

                If iColunas = 2 Then
                    ' A header with exactly one underscore, such as 20240105_, becomes the key on
                    ' line one and the XML caption on line two; others get a blank first line. So
                    ' in a group named key, key_, key__ only the middle column shows the period.
                    If Len(obGrade.Columns(I).HeaderText) - Len(obGrade.Columns(I).HeaderText.Replace("_", "")) = 1 Then
                        obGrade.Columns(I).HeaderText = obGrade.Columns(I).HeaderText.Replace("_", "") & vbCr & elemList(iRows + nColIni).Attributes("caption").InnerText
                    Else
                        obGrade.Columns(I).HeaderText = vbCr & elemList(iRows + nColIni).Attributes("caption").InnerText
                    End If
                    obGrade.Columns(I).HeaderCell.Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                End If

                iRows += 1
                I += 1
            Loop
            I -= 1
        Next

        ' Mostra linha de totalizadores
        If iColunas > 0 Then
            ' The last column of each group is bolded as a total column; with nColIni 2 and
            ' iColunas 2 that is columns 4, 7, 10 and so on.
            For I = nColIni + iColunas To max Step iColunas + 1
                obGrade.Columns(I).HeaderCell.Style.Font = New Font(obGrade.ColumnHeadersDefaultCellStyle.Font.Name, obGrade.ColumnHeadersDefaultCellStyle.Font.Size, FontStyle.Bold)
                obGrade.Columns(I).DefaultCellStyle.Font = New Font(obGrade.ColumnHeadersDefaultCellStyle.Font.Name, obGrade.ColumnHeadersDefaultCellStyle.Font.Size, FontStyle.Bold)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Expands an XML column layout to match a pivoted DataTable. Row elements after the column
    ''' named nFixed serve as templates, and copies are appended until there is one row per
    ''' DataTable column; datafields then take column names by position. Start picks the captions:
    ''' empty uses names without underscores, "dia" shows yyyyMMdd names as dd/MM/yyyy, and any
    ''' other value is read as the date opening weekly dd/MM-dd/MM ranges, with SFinal closing the
    ''' last one.
    ''' </summary>
    Function GradeColSpan(ByVal xmlDoc As Xml.XmlDocument, ByVal dtCols As DataColumnCollection,
                           nFixed As String, nColSpan As Integer, sColsTotais As Integer,
                           Optional Start As String = "", Optional SFinal As String = "") As Xml.XmlNodeList
        Dim y As Integer
        Dim o_elements As Xml.XmlNodeList
        Dim cFixed As String = nFixed
        Dim nColFixed As Integer
        Dim I As Integer
        Dim Y0 As Integer
        Dim Y1 As Integer
        Dim xNode As Xml.XmlNode
        Dim xCaption As String = ""
        Dim sCaption As String
        Dim IDComp As Integer
        Dim nData As Date
        Dim nAtela As Integer
        Dim cStart As String
        Dim Data1 As Date
        Dim Data2 As Date
        Dim nTot1 As Integer
        Dim nTot2 As Integer
        Dim FT As Integer
        Dim cFT As Integer

        ' The list from GetElementsByTagName tracks the document, so copies appended later are
        ' reachable at indexes past nAtela, which the caption loops rely on up to the last
        ' DataTable column.
        o_elements = xmlDoc.GetElementsByTagName("row")
        ' Row index and DataTable ordinal must line up: the fixed column's ordinal marks the last
        ' fixed row, and Y0 is the first template row.
        nColFixed = dtCols(nFixed).Ordinal
        IDComp = nColFixed
        Y0 = nColFixed + 1
        y = o_elements.Count - 1
        ' nAtela keeps the index of the last row that existed before copying.
        nAtela = y
        Y1 = Y0
        Select Case nColSpan
            Case 1
                '----> Criação de novas colunas 
                nColFixed = y + 1
                y = dtCols.Count - 1
                ' Y1 cycles from Y0 through IDComp + nColSpan, so with nColSpan 1 every copy comes
                ' from row Y0; with nColSpan 3, copies rotate through the three rows after the
                ' fixed one.
                For I = nColFixed To y
                    xNode = o_elements(Y1)
                    ' The datafield is written on the template itself before ImportNode copies it,
                    ' so the copy carries this column's name; the next loop resets the templates'
                    ' own datafields.
                    xNode.Attributes("datafield").Value = dtCols(I).ColumnName
                    xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xNode, True))
                    Y1 += 1
                    If Y1 > nColSpan + IDComp Then Y1 = Y0
                Next
                For I = Y0 To nAtela
                    o_elements(I).Attributes("datafield").Value = dtCols(I).ColumnName
                Next
                cStart = Start
                Select Case cStart
                    Case ""
                        For I = Y0 To y Step nColSpan
                            xCaption = Replace(dtCols(I).ColumnName, "_", "")
                            o_elements(I).Attributes("caption").Value = xCaption
                        Next
                    Case "dia"
                        '+++++++++++++++++ Nova Lógira
                        FT = 0
                        ' cFT skips the first dynamic column when its name is not numeric, so
                        ' ParseExact only sees date names; that column keeps its raw name.
                        cFT = IIf(IsNumeric(dtCols(Y0).ColumnName), 0, 1)
                        o_elements(Y0).Attributes("caption").Value = dtCols(Y0).ColumnName
                        For FT = Y0 + cFT To y - 1 Step nColSpan
                            nData = DateTime.ParseExact(dtCols(FT).ColumnName, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                            o_elements(FT).Attributes("caption").Value = nData.ToString("dd/MM/yyyy")
                        Next
                        ' After the loop, FT is one past the last date row, which with step 1 is
                        ' y; that last row keeps its raw column name.
                        o_elements(FT).Attributes("caption").Value = dtCols(FT).ColumnName

                    Case Else
                        Data1 = Start
                        ' DayOfWeek counts from Sunday, so Data2 is the Saturday closing Start's
                        ' week. Start 03/01/2024, a Wednesday, gives 31/12/2023 and then
                        ' 06/01/2024, for a first caption of 03/01-06/01; each later numeric
                        ' column takes the next Sunday-to-Saturday week.
                        Data2 = Data1.AddDays(-Data1.DayOfWeek)
                        Data2 = Data2.AddDays(6)
                        If SFinal = "" Then SFinal = Start
                        For I = Y0 To y Step nColSpan
                            xCaption = Replace(dtCols(I).ColumnName, "_", "")
                            If IsNumeric(xCaption) Then
                                xCaption = Data1.ToString("dd/MM") & "-" & Data2.ToString("dd/MM")
                                Data1 = Data2.AddDays(1)
                                Data2 = Data1.AddDays(6)
                            End If
                            o_elements(I).Attributes("caption").Value = xCaption
                        Next
                        xCaption = o_elements(I - nColSpan - 1).Attributes("caption").Value
                        xCaption = xCaption.Replace(xCaption.Substring(6, 5), CDate(SFinal).ToString("dd/MM"))

                        o_elements(I - nColSpan - 1).Attributes("caption").Value = xCaption
                End Select
            Case Else
                ' With multi-column groups, every row after the fixed one starts its caption with
                ' a line break, so the period label prefixed below sits on line one and the
                ' original caption on line two.
                For I = nColFixed + 1 To y
                    xNode = o_elements(I)
                    xNode.Attributes("caption").Value = vbCr & xNode.Attributes("caption").Value
                Next
                '----> Criação de novas colunas 
                nColFixed = y + 1
                y = dtCols.Count - 1
                For I = nColFixed To y
                    xNode = o_elements(Y1)
                    xNode.Attributes("datafield").Value = dtCols(I).ColumnName
                    xmlDoc.DocumentElement.AppendChild(xmlDoc.ImportNode(xNode, True))
                    Y1 += 1
                    If Y1 > nColSpan + IDComp Then Y1 = Y0
                Next
                For I = Y0 To nAtela
                    o_elements(I).Attributes("datafield").Value = dtCols(I).ColumnName
                Next
                ' nTot1 picks which column of a group carries the label. CInt rounds halves to
                ' even, so nColSpan 2 gives offset 0, while 3, 4 and 5 each give offset 1.
                nTot1 = CInt(nColSpan / 2)
                nTot2 = 0
                cStart = Start
                Select Case cStart
                    Case ""
                        ' Labels are the underscore-stripped names of the chosen column in each
                        ' group; the loop stops before y.
                        For I = Y0 To y - 1 Step nColSpan
                            nTot2 = I + (nTot1 - 1)
                            xCaption = Replace(dtCols(nTot2).ColumnName, "_", "")
                            o_elements(nTot2).Attributes("caption").Value = xCaption & o_elements(nTot2).Attributes("caption").Value
                        Next
                    Case "dia"
                        FT = 0
                        cFT = IIf(IsNumeric(dtCols(Y0).ColumnName), 0, 1)
                        If nColSpan = 1 Then o_elements(Y0).Attributes("caption").Value = dtCols(Y0).ColumnName.Replace("_", "")
                        ' Here the label comes from the first column of each group, starting one
                        ' column later when Y0's name is not numeric; numeric names become
                        ' dd/MM/yyyy.
                        For FT = Y0 + cFT To y - 1 Step nColSpan
                            xCaption = dtCols(FT).ColumnName.Replace("_", "")
                            If IsNumeric(xCaption) Then xCaption = DateTime.ParseExact(xCaption, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture).ToString("dd/MM/yyyy")
                            o_elements(FT).Attributes("caption").Value = xCaption & o_elements(FT).Attributes("caption").Value
                        Next
                    Case Else
                        Data1 = Start
                        Data2 = Data1.AddDays(-Data1.DayOfWeek)
                        Data2 = Data2.AddDays(6)
                        If SFinal = "" Then SFinal = Start
                        ' Weekly ranges advance one week per group whose chosen column name is
                        ' numeric, as in the single-column branch.
                        For I = Y0 To y Step nColSpan
                            nTot2 = I + (nTot1 - 1)
                            xCaption = Replace(dtCols(nTot2).ColumnName, "_", "")
                            If IsNumeric(xCaption) Then
                                xCaption = Data1.ToString("dd/MM") & "-" & Data2.ToString("dd/MM")
                                Data1 = Data2.AddDays(1)
                                Data2 = Data1.AddDays(6)
                            End If
                            o_elements(nTot2).Attributes("caption").Value = xCaption & o_elements(nTot2).Attributes("caption").Value
                        Next
                        ' nTot2 still points at the last labelled column, so nTot2 - nColSpan is
                        ' the label column of the group before it, and its end date is swapped for
                        ' SFinal's dd/MM. Substring(6, 5) expects that caption to begin with an
                        ' 11-character dd/MM-dd/MM range.
                        xCaption = o_elements(nTot2 - nColSpan).Attributes("caption").Value
                        xCaption = xCaption.Replace(xCaption.Substring(6, 5), CDate(SFinal).ToString("dd/MM"))

                        o_elements(nTot2 - nColSpan).Attributes("caption").Value = xCaption
                End Select
        End Select
        ' The returned list includes the appended copies, in the order the document holds them.
        GradeColSpan = o_elements
    End Function

End Module
