' Shared helpers for producing bank slips (boletos) with ACBrLib. They format strings by a
' width/separator pattern, copy DataRow values into objects either by reflection or through an XML
' column map serialized to JSON, and reset objects to defaults. InitACBoleto uses these to
' configure an ACBrBoleto from a bank-account row. ACInitBoleto turns selected grid rows into
' Titulo objects inside one SQL transaction on the shared ETL.Global.SQLConnect connection. That
' transaction assigns each slip's "nosso número", writes it to RCTitulos and advances the
' account's counter in BancoConta, committing only when every step succeeds.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports AGEClass
Imports System.Windows.Forms
Imports ACBrLib
Imports ACBrLib.Boleto
Imports ACBrLib.Boleto.Modelo
Imports ACBrLib.Core
Imports System.Reflection
Imports System.Globalization
Imports Newtonsoft.Json

Namespace Financeira
''' <summary>
''' Every member is Shared; the only state the class keeps is the NumberFormatInfo property.
''' </summary>
Public Class Bancos
    ''' <summary>
    ''' Pads Valor to the total of the digit groups in FMT, then slices it into those groups with
    ''' the separators between them. FMT ends with the fill character and then the alignment letter.
    ''' For example, "3.3-20E" with Valor "12345" gives total width 8, which pads to "00012345" and
    ''' yields "000.123-45".
    ''' </summary>
    Public Shared Function Formatos(ByVal Valor As String, ByVal FMT As String) As String
        'Recebe o valor e formatos (12;3;3;4;0;0;0E)
        'formatos possíveis: (preenchimento, alinhamento)
        'Retorna uma String conforme FMT 

        If FMT = "" Then Return Valor
        Dim Cut As String = ""
        Dim vNumber As String = ""
        Dim CutSeparator As String = ""
        Dim Filler As String = ""
        Dim FillLen As Integer = 0
        Dim CaracFill As Char
        Dim Align As Char

        ' The last two characters are removed from FMT before parsing, so they are never read as
        ' digit groups or separators.
        Align = FMT.Substring(FMT.Length - 1, 1)
        CaracFill = FMT.Substring(FMT.Length - 2, 1)
        FMT = FMT.Substring(0, FMT.Length - 2)

        'Pegando os números e separadores
        Dim n As Integer
        ' Each run of consecutive digits counts as one group width, so "12" is a single width of
        ' 12. Any other character is stored as a separator.
        For i As Integer = 0 To FMT.Length - 1
            If IsNumeric(FMT.Substring(i, 1)) Then
                vNumber = ""
                For n = i To FMT.Length - 1
                    If Not IsNumeric(FMT.Substring(n, 1)) Then Exit For
                    vNumber += FMT.Substring(n, 1)
                Next n
                FillLen += Val(vNumber)
                Cut += vNumber & vbTab
                ' After the inner loop, n is the index of the first non-digit, or FMT.Length when
                ' the run reaches the end. Setting i to n - 1 lets the outer Next resume exactly
                ' at that character.
                i = n - 1
            Else
                CutSeparator += FMT.Substring(i, 1) & vbTab
            End If
        Next

        CutSeparator = If(CutSeparator Is Nothing, "", CutSeparator)
        Cut = Cut.TrimEnd(vbTab)
        Dim Format() As String = Cut.Split(vbTab)
        ' The trailing tab leaves a final empty entry, so the last group gets "" when separators
        ' run one short of groups, as in "3.3-2".
        Dim Separator() As String = CutSeparator.Split(vbTab)
        ' When Valor is already as long as the total width, no fill is added. Any characters past
        ' the total width are never copied by the slicing loop.
        Dim Fills As Integer = FillLen - Valor.Length
        Dim result As String = ""
        Dim Init As Integer = 0

        'completa o preenchimento(esquerda/direita)
        If Fills < 0 Then Fills = 0
        ' E pads on the left and D pads on the right. Any other letter leaves Valor unpadded, so
        ' it must already be long enough for the slicing.
        Select Case Align
            Case "E", "e"
                Valor = New String(CaracFill, Fills) & Valor
            Case "D", "d"
                Valor += New String(CaracFill, Fills)
        End Select

        'formatando
        For i As Integer = 0 To Format.Length - 1
            ' Init advances by each group width. In the example above, the slices are 0-3, 3-6 and
            ' 6-8 of "00012345".
            result += Valor.Substring(Init, Val(Format(i))) & Separator(i)
            Init += Val(Format(i))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Read by DataRowObject for Decimal and Double parsing. While it is Nothing, those parses use
    ''' the current culture.
    ''' </summary>
    Public Shared Property NumberFormatInfo As NumberFormatInfo

    ''' <summary>
    ''' Sets "." as the group separator and "," as the decimal separator, so "1.234,56" parses as
    ''' 1234.56.
    ''' </summary>
    Private Shared Sub INumberFormatInfo()

        NumberFormatInfo = New NumberFormatInfo
        With NumberFormatInfo
            .NumberGroupSeparator = "."
            .NumberDecimalSeparator = ","
        End With
    End Sub

    ' Método para resetar a classe para seu estado padrão
    Public Shared Sub ACResetClass(ByVal cls As Object)
        ' Only public properties are listed, because GetProperties is called without binding
        ' flags.
        Dim properties_ As System.Reflection.PropertyInfo() = cls.GetType().GetProperties()

        For Each prop In properties_
            ' Verifica se a propriedade possui um método set
            Dim setMethod_ As MethodInfo = prop.GetSetMethod()
            If setMethod_ IsNot Nothing Then
                ' Verifica se o método não é estático
                If Not prop.GetGetMethod().IsStatic Then
                    ' Define um valor padrão com base no tipo da propriedade
                    Try
                        ' The first true case wins. Enums must be tested before IsValueType
                        ' because enums are value types too.
                        Select Case True
                            Case prop.PropertyType Is GetType(String)
                                setMethod_.Invoke(cls, {String.Empty})
                            Case prop.PropertyType Is GetType(Integer)
                                setMethod_.Invoke(cls, {0})
                            ' GetValues returns members ordered by their numeric values, not by
                            ' declaration order.
                            Case prop.PropertyType.IsEnum
                                ' Para enumerações, pode-se usar o primeiro valor da enum como padrão
                                Dim values_ As Array = System.Enum.GetValues(prop.PropertyType)
                                If values_.Length > 0 Then
                                    setMethod_.Invoke(cls, {values_.GetValue(0)})
                                End If
                            Case prop.PropertyType.IsValueType
                                ' Para outros tipos de valor (int, bool, etc.), use o valor padrão do tipo
                                setMethod_.Invoke(cls, {Activator.CreateInstance(prop.PropertyType)})
                            Case Else
                                ' Para tipos de referência (outros objetos), defina como null
                                setMethod_.Invoke(cls, New Object() {Nothing})
                        End Select
                    Catch Ex As Exception
                        ' Em caso de erro, pode ser útil registrar ou lançar uma exceção dependendo do seu caso de uso
                        If prop.Name <> "OrientacaoBanco" Then DGCodes.AGESaveLog("Financeira-ACResetClass", $"Erro ao definir a propriedade '{prop.Name}': {Ex.Message}")
                    End Try
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each child element of Dic names a target property, and its "col" attribute names the DataRow
    ''' column to read. The pairs go into a dictionary, are serialized to JSON and are then applied
    ''' to sender by Json.NET. Two children with the same name make ToDictionary throw.
    ''' </summary>
    Public Shared Sub DRDicToClass(ByVal dr As DataRow, ByVal sender As Object, ByVal Dic As XElement)
        Dim json As String = JsonConvert.SerializeObject(Dic.Elements.ToDictionary(Function(X) X.Name.ToString, Function(X) dr(X.Attribute("col").Value)))
        Dim Setts As New JsonSerializerSettings
        ' JSON nulls are skipped, so their properties keep the values they already had instead of
        ' being overwritten.
        Setts.NullValueHandling = NullValueHandling.Ignore
        JsonConvert.PopulateObject(json, sender, Setts)

    End Sub

    ' Método para definir valores de propriedade com base no DataRow e no objeto
    Public Shared Sub DataRowObject(ByVal dr As DataRow, ByVal sender As Object, Optional ByVal Prefixo As String = "", Optional ByVal boUP As Boolean = False)
        ' Copies non-empty DataRow cells into same-named properties of sender, converting each one
        ' to the property's type. Public and non-public instance properties are both considered.
        Dim ObType As Type = sender.GetType()
        ' One Try surrounds the whole loop, so the first exception stops all remaining properties
        ' from being filled and is only logged.
        Try
            Dim PropValue As New Object
            Dim DRName As String
            ' Itera sobre as propriedades do objeto
            For Each Propert As PropertyInfo In ObType.GetProperties(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
                ' Verifica se a coluna no DataRow corresponde a uma propriedade no objeto
                Select Case True
                    ' A column named with the prefix takes precedence. For example, with Prefixo
                    ' "Conta.", the property Numero reads "Conta.Numero" when that column exists,
                    ' and "Numero" otherwise.
                    Case dr.Table.Columns(Prefixo & Propert.Name) IsNot Nothing
                        DRName = Prefixo & Propert.Name
                    Case dr.Table.Columns(Propert.Name) IsNot Nothing
                        DRName = Propert.Name
                    Case Else
                        Continue For
                End Select
                ' DBNull and empty cells are both skipped, leaving the property at its current
                ' value.
                If String.IsNullOrEmpty(dr(DRName).ToString()) Then
                    Continue For
                End If
                ' PropValue starts as the current value. The ByRef TryParse calls below overwrite
                ' it with the parsed value, or with the type's default when parsing fails.
                PropValue = Propert.GetValue(sender)
                ' Converte o valor da coluna para o tipo da propriedade
                Select Case Propert.PropertyType
                    Case GetType(Integer)
                        Integer.TryParse(dr(DRName), PropValue)
                    Case GetType(Decimal)
                        Decimal.TryParse(dr(DRName), NumberStyles.Number, NumberFormatInfo, PropValue)
                    Case GetType(Double)
                        Double.TryParse(dr(DRName), NumberStyles.Number, NumberFormatInfo, PropValue)
                    Case GetType(Date)
                        ' In the pattern, "/" stands for the date separator of the current
                        ' culture, because no provider is passed.
                        Date.TryParseExact(dr(DRName), {"dd/MM/yyyy"}, Nothing, DateTimeStyles.AssumeLocal, PropValue)
                    Case GetType(String)
                        If Not boUP Then
                            PropValue = dr(DRName).ToString
                        Else
                            PropValue = dr(DRName).ToString.ToUpper
                        End If
                    Case GetType(Boolean)
                        Dim BoolNum As Integer
                        ' Only integer text maps to a Boolean: any nonzero number gives True. Text
                        ' such as "True" fails to parse and gives False.
                        PropValue = Integer.TryParse(dr(DRName), BoolNum) AndAlso BoolNum <> 0
                    Case Else
                        Select Case True
                            ' Enums are read from their numeric value.
                            Case Propert.PropertyType.BaseType Is GetType(System.Enum)
                                Integer.TryParse(dr(DRName), PropValue)
                            ' Nullable(Of Date) and Object properties both satisfy this test, so
                            ' they take the date path rather than the fallbacks below.
                            Case Propert.PropertyType.IsAssignableFrom(GetType(Date))
                                Date.TryParseExact(dr(DRName), {"dd/MM/yyyy"}, Nothing, DateTimeStyles.AssumeLocal, PropValue)

                            Case Propert.PropertyType.IsAssignableFrom(GetType(Decimal))
                                Decimal.TryParse(dr(DRName), NumberStyles.Number, NumberFormatInfo, PropValue)


                            Case Propert.PropertyType.IsAssignableFrom(GetType(Double))
                                Double.TryParse(dr(DRName), NumberStyles.Number, NumberFormatInfo, PropValue)


                            ' Appends to the list the property already holds rather than replacing
                            ' it. Continue For skips SetValue because the list was changed in
                            ' place.
                            Case Propert.PropertyType.IsAssignableFrom(GetType(List(Of String)))
                                If Not boUP Then
                                    CType(PropValue, List(Of String)).Add(dr(DRName).ToString)
                                Else
                                    CType(PropValue, List(Of String)).Add(dr(DRName).ToString.ToUpper)
                                End If

                                Continue For

                            Case Else
                                PropValue = dr(DRName).ToString
                        End Select
                End Select
                ' Define o valor da propriedade no objeto
                Propert.SetValue(sender, PropValue)
            Next
        Catch ex As Exception
            ' Captura e registra qualquer erro que ocorrer durante a execução do método
            DGCodes.AGESaveLog("Financeira-DataRowObject", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the component's title list, then fills its Banco, Cedente, Diretorio and Impressao
    ''' settings from drConta through the "ACBrBoleto" XML map. Returns False after showing and
    ''' logging any exception.
    ''' </summary>
    Public Shared Function InitACBoleto(ByVal drConta As DataRow, ByVal Boleto As ACBrLib.Boleto.ACBrBoleto) As Boolean
        '------ ACBRBoleto -------
        Dim Ret As Boolean = True
        Boleto.LimparLista()
        Dim XElementsBoleto As XElement = OForm.Controls.OpenXElement("ACBrBoleto", ETL.[Global].PathXML)
        Try
            ' Only Banco and Cedente are reset first. Diretorio and Impressao keep any earlier
            ' values that the map leaves null.
            ACResetClass(Boleto.Config.Banco)
            ACResetClass(Boleto.Config.Cedente)
            DRDicToClass(drConta, Boleto.Config.Banco, XElementsBoleto.Element("Banco"))
            DRDicToClass(drConta, Boleto.Config.Cedente, XElementsBoleto.Element("Cedente"))
            DRDicToClass(drConta, Boleto.Config.Diretorio, XElementsBoleto.Element("Diretorio"))
            DRDicToClass(drConta, Boleto.Config.Impressao, XElementsBoleto.Element("Impressao"))
            ' The fixed settings are assigned after mapping, so they override whatever the map
            ' supplied for these properties.
            Boleto.Config.Diretorio.ImprimirMensagemPadrao = True
            Boleto.Config.SoftwareHouse.NomeFantasia = "Orbita Sistemas"
            Boleto.Config.Diretorio.RemoveAcentosArqRemessa = True

            Boleto.Config.Impressao.MostrarPreview = True
            Boleto.Config.Impressao.MostrarProgresso = True
            Boleto.Config.Impressao.SoftwareHouse = "Gerado por: AGE 3.1 - Orbita Sistemas"

        Catch ex As Exception
            Ret = False
            MessageBox.Show(ex.Message, "Boleto")
            DGCodes.AGESaveLog("Financeira-InitACBoleto", ex.Message)
        End Try
        Return Ret
    End Function

    ''' <summary>
    ''' Builds strEndereco + "CNABREM\Bank\Account\Year-Month" and creates the folder if it is
    ''' absent. strEndereco must already end with a separator. For example, with bank 001 and
    ''' account 55 in March 2024, this gives "...CNABREM\001\55\2024-3", since the month is not
    ''' zero-padded.
    ''' </summary>
    Public Shared Function InitPastaBoleto(ByVal strEndereco As String, ByVal BancoNr As String, ByVal Conta As String) As String

        Dim CaminhoPastaBoleto As String = "CNABREM\" & BancoNr & "\" & Conta & "\" & Year(Now.ToShortDateString) & "-" & Month(Now.ToShortDateString)

        ' Made through the VB file system, which maps the path first: Mono's Directory.CreateDirectory
        ' keeps a relative path's backslashes (the seeded Boletos\) in one folder's name, where the
        ' remittance is then written through the mapped path.
        If System.IO.Directory.Exists(strEndereco & CaminhoPastaBoleto) = False Then
            FileIO.FileSystem.CreateDirectory(strEndereco & CaminhoPastaBoleto)
        End If
        Return strEndereco & CaminhoPastaBoleto
    End Function

    ''' <summary>
    ''' Builds one Titulo per row returned by the configured query for each grid row. All row
    ''' updates and the final counter advance share one transaction. On any failure the transaction
    ''' is rolled back, the failing grid cell is marked red with a tooltip, and an empty list is
    ''' returned.
    ''' </summary>
    Public Shared Function ACInitBoleto(ByVal Boleto As ACBrLib.Boleto.ACBrBoleto, ByVal DGVRows As IEnumerable(Of DataGridViewRow), ByVal drConta As DataRow, ByVal ElemCompromisso As XElement, ByVal TEmail As Integer) As List(Of ACBrLib.Boleto.Titulo)
        '------ ACBRBoleto -------
        Dim Ret As Integer = 0
        Dim boRet As Boolean
        Dim XElementsBoleto As XElement = OForm.Controls.OpenXElement("ACBrBoleto", ETL.[Global].PathXML)
        Dim QueryCompromisso As New AGEClass.AGEQuery
        Dim dtCompromisso As New DataTable
        ' The query template is stored in the database: its :Consulta: and :Numero: placeholders
        ' are filled from the get and getcodigo attributes.
        Using sqlA As New SqlClient.SqlDataAdapter(Strings.Replace(Strings.Replace(QueryCompromisso.QueryModel, ":Consulta:", ElemCompromisso.@<get>), ":Numero:", ElemCompromisso.@<getcodigo>), ETL.[Global].SQLConnect)
            sqlA.Fill(dtCompromisso)
        End Using
        If dtCompromisso.Rows.Count = 0 OrElse dtCompromisso.Rows(0).Item("Query").ToString = "" Then Return New List(Of ACBrLib.Boleto.Titulo)

        ' Returns without touching the database whenever CheckNotSelect rejects the stored query
        ' text.
        If DBSQL.Funcs.CheckNotSelect(dtCompromisso.Rows(0).Item("Query").ToString) Then Return New List(Of ACBrLib.Boleto.Titulo)

        Dim MainSQL As String = DBSQL.Funcs.DoisPontosToParameters(dtCompromisso.Rows(0).Item("Query"))
        Dim MainControls As String = dtCompromisso.Rows(0).Item("Componentes").ToString
        dtCompromisso.Rows.Clear()
        dtCompromisso.Dispose()
        Dim dtCtBanco_ As New DataTable
        Dim BancoNossoNum As Decimal = 1
        ' The account's stored NossoNumA is the base for new numbers. When the account row is
        ' absent, the base is 1.
        Using sqlA As New SqlClient.SqlDataAdapter(String.Format("Select NossoNumA NossoNum From BancoConta Where BancoContaNr={0}", Aplicacao.DBNumber(drConta("BancoContaNrB"))), ETL.[Global].SQLConnect)
            sqlA.Fill(dtCtBanco_)
        End Using
        If dtCtBanco_.Rows.Count > 0 Then BancoNossoNum = dtCtBanco_.Rows(0).Item(0)
        Dim lTitulo_ As New List(Of ACBrLib.Boleto.Titulo)
        Dim NN_Retorno As String = ""
        Dim Result As (Integer, String, String) = (0, "", "")
        Dim cmd__ As String
        ' BeginTransaction requires an open connection. From here on, every command on this
        ' connection must carry trans, which is why each adapter and command below sets it.
        Dim trans As SqlTransaction = ETL.[Global].SQLConnect.BeginTransaction

        Try
            For Each DGVR In DGVRows
                Dim ListSqlParm As New List(Of SqlParameter)
                ListSqlParm = AGEControls.StringColCtrlParameters(MainControls, DGVR)
                Dim dtBanco_ As New DataTable
                Using sqlA As New SqlDataAdapter(MainSQL, ETL.[Global].SQLConnect)
                    sqlA.SelectCommand.Transaction = trans
                    sqlA.SelectCommand.Parameters.AddRange(ListSqlParm.ToArray)
                    sqlA.Fill(dtBanco_)
                    sqlA.SelectCommand.Parameters.Clear()
                End Using

                ' A grid row with no match is only marked. Processing continues with the next row
                ' and skips the exit check below.
                boRet = dtBanco_.Rows.Count > 0
                If Not boRet Then
                    DGVR.Cells(ElemCompromisso.@<focusfound>).ToolTipText = "Compromisso não encontrado."
                    DGVR.Cells(ElemCompromisso.@<focusfound>).Style.BackColor = Color.Red
                    Continue For
                Else
                    Dim AGEBank As New AGEBanco
                    For Each drT As DataRow In dtBanco_.Rows
                        ' A row keeps its number only if the number is positive and its BancoNr
                        ' matches this account's bank. Otherwise it takes the next counter value;
                        ' with a base of 100, three such rows get 101, 102 and 103. Because And
                        ' does not short-circuit, both comparisons are always evaluated.
                        boRet = drT("NossoNumero") > 0 And drT("BancoNr") = drConta("Banco.Numero")
                        If Not boRet Then
                            BancoNossoNum += 1
                            drT("NossoNumero") = BancoNossoNum
                        End If
                        ' The message can come from either "Mensagem" or "Titulo.Mensagem", and
                        ' accents are removed before the title is built.
                        If drT.Table.Columns("Mensagem") IsNot Nothing Then
                            drT("Mensagem") = Aplicacao.RemoveAcentos(drT("Mensagem").ToString)
                        Else
                            drT("Titulo.Mensagem") = Aplicacao.RemoveAcentos(drT("Titulo.Mensagem").ToString)
                        End If
                        Dim cTitulo As New ACBrLib.Boleto.Titulo
                        DRDicToClass(drT, cTitulo, XElementsBoleto.Element("Titulo"))
                        DRDicToClass(drT, cTitulo.Sacado, XElementsBoleto.Element("Sacado"))
                        DRDicToClass(drT, cTitulo.Sacado.Avalista, XElementsBoleto.Element("Avalista"))
                        cTitulo.ArquivoLogoEmp = Application.StartupPath.ToString & "\Temp\Logo" & drT("PVendaNr").ToString & ".JPG"
                        cTitulo.Mensagem.Add(drT(If(drT.Table.Columns.Contains("Mensagem"), "Mensagem", "Titulo.Mensagem")))
                        cTitulo.Mensagem.Add($"CÓDIGO DE SEGURANÇA: {drT("nCodigoSeg")}")
                        cTitulo.Detalhamento.Add(drT(If(drT.Table.Columns.Contains("Mensagem"), "Mensagem", "Titulo.Mensagem")))
                        cTitulo.Detalhamento.Add($"CÓDIGO DE SEGURANÇA: {drT("nCodigoSeg")} - Antes de efetuar o pagamento, faça a conferência do código de segurança informado anteriormente. Em caso de dúvida, entre em contato com Cedente")
                        NN_Retorno = drT("BancoNr").ToString.TrimStart(" ")
                        Try
                            ' Calls the method named "Detalhe" plus the bank number, so BancoNr
                            ' "001" calls Detalhe001. A bank with no such method raises
                            ' MissingMemberException, which is ignored, and the title proceeds
                            ' unchanged.
                            CallByName(AGEBank, "Detalhe" & NN_Retorno, CallType.Method, cTitulo, drT)
                        Catch ex As MissingMemberException

                        Catch ex As Exception
                            DGVR.Cells(ElemCompromisso.@<focusfound>).ToolTipText = ex.Message
                            DGVR.Cells(ElemCompromisso.@<focusfound>).Style.BackColor = Color.Red
                            DGCodes.AGESaveLog("Financeira-ACInitBoleto", ex.Message)
                            ' Clearing the list makes the check after the inner loop exit the
                            ' outer loop, which leads to rollback.
                            lTitulo_.Clear()
                            Exit For
                        End Try
                        ' Writes the assigned number into both NossoNum and FormaPagtoDoc, and
                        ' links the installment to this account and payment method. Values are
                        ' formatted into the SQL text through DBNumber.
                        cmd__ = String.Format("UPDate RCTitulos Set NossoNum={0}," &
                                              vbCrLf +
                                              "FormaPagtoNr={1},FormaPagtoDoc='{2}'," &
                                              vbCrLf +
                                              "BancoContaNr={3} Where ReceberNr={4}" &
                                              vbCrLf +
                                              " And Parcela={5}",
                                              drT("NossoNumero"),
                                              Aplicacao.DBNumber(drConta("BOFormaPagtoNr").ToString),
                                              drT("NossoNumero"),
                                              Aplicacao.DBNumber(drConta("BancoContaNrB")),
                                              Aplicacao.DBNumber(drT("ReceberNr").ToString),
                                              Aplicacao.DBNumber(drT("Parcela").ToString))

                        Try
                            Using d = New SqlClient.SqlCommand With {.CommandText = cmd__, .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                                Ret = d.ExecuteNonQuery
                                ' A title is added only after its row is actually updated. Zero
                                ' affected rows is treated as a failure.
                                If Ret = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Titulo")
                            End Using
                            lTitulo_.Add(cTitulo)
                        Catch ex As AGEClass.DataException
                            DGVR.Cells(ElemCompromisso.@<focusfound>).ToolTipText = ex.Message
                            DGVR.Cells(ElemCompromisso.@<focusfound>).Style.BackColor = Color.Red
                            lTitulo_.Clear()
                            Exit For
                        Catch ex As Exception
                            DGVR.Cells(ElemCompromisso.@<focusfound>).ToolTipText = "Não foi possível atualizar Titulo"
                            DGVR.Cells(ElemCompromisso.@<focusfound>).Style.BackColor = Color.Red
                            DGCodes.AGESaveLog("Financeira-ACInitBoleto", ex.Message, cmd__)
                            lTitulo_.Clear()
                            Exit For

                        End Try
                    Next
                End If
                dtBanco_.Rows.Clear()
                dtBanco_.Dispose()
                ' A non-empty list means every row so far succeeded. An empty list here means a
                ' failure cleared it.
                If lTitulo_.Count = 0 Then Exit For
            Next

            If lTitulo_.Count > 0 Then
                ' Stores the last used counter plus one, but only if the stored value is lower.
                ' With the last value at 103, NossoNumA becomes 104. If it is already 104 or
                ' higher, no row changes, and that is treated as a failure that rolls back
                ' everything.
                Dim cmdB = String.Format("UPDate BancoConta Set NossoNumA={0}+1 Where BancoContaNr={1} And NossoNumA<{0}+1", BancoNossoNum, Aplicacao.DBNumber(drConta("BancoContaNrB")))
                Try
                    Using d = New SqlClient.SqlCommand With {.CommandText = cmdB, .Connection = ETL.[Global].SQLConnect, .Transaction = trans}
                        Result.Item1 = d.ExecuteNonQuery
                        If Result.Item1 = 0 Then Throw New AGEClass.DataException("Não foi possível atualizar Nosso Número")
                    End Using
                    trans.Commit()
                Catch ex As AGEClass.DataException
                    trans.Rollback()
                    lTitulo_.Clear()
                    Boleto.LimparLista()
                    Result.Item2 = ex.Message
                Catch ex As Exception
                    trans.Rollback()
                    DGCodes.AGESaveLog("Financeira-ACInitBoleto", ex.Message, cmdB)
                    lTitulo_.Clear()
                    Boleto.LimparLista()
                    Result.Item1 = 0
                    Result.Item2 = "Não foi possível atualizar Nosso Número"
                    Result.Item3 = $"{ex.Message}{vbCr}{cmdB}"
                End Try
            Else
                ' Reached when no title was produced, including an empty DGVRows.
                trans.Rollback()
                lTitulo_.Clear()
                Boleto.LimparLista()
            End If
        Finally
            ' Exceptions not caught above propagate after this. Disposing an uncommitted
            ' SqlTransaction rolls it back.
            trans.Dispose()
        End Try

        ' Messages are shown only after the transaction is closed, so no dialog waits while
        ' database locks are held.
        If Result.Item2 <> "" Then MessageBox.Show(Result.Item2, "Boleto")
        If Result.Item3 <> "" Then DGCodes.AGESaveLog("Financeira-ACInitBoleo", Result.Item3)
        Return lTitulo_
    End Function

End Class

End Namespace
