Imports System.Xml.Linq

''' <summary>
''' The fiscal document screens through their own handlers: a field is left as the program leaves it
''' (OForm.Funcs.VDActiveControl), a button runs its OnClick handler and a look-up list is answered
''' by picking its row (ETLBrowse). Each test makes its own company data (a CNPJ of its own, so the
''' authority's records of other runs never collide), customers in the states YA and YB, products,
''' tax rules and orders, and removes them; the DF-e files go to a folder of its own.
''' </summary>
Public Class FiscaldocTests
    ' A1 certificate of the tests (PIN 1234), self-signed.
    Private Const Certificado As String = "MIIGMQIBAzCCBfcGCSqGSIb3DQEHAaCCBegEggXkMIIF4DCCAt8GCSqGSIb3DQEHBqCCAtAwggLMAgEAMIICxQYJKoZIhvcNAQcBMBwGCiqGSIb3DQEMAQMwDgQIMiIZsI7+zS0CAggAgIICmOcg+VKpruNEQ7ljB34sYxNzSgGlDhk5BxLMjM/GrfTwbrn/LNUx+0+aCBu6ma9rqZMG1H13iYZiAL6/sTi4JX5D9cq5+EvfdAQ1ggF8M+DonYsJ+YyF5NHnWchxPZEq/XlJUgWL3We7fgmgehnphHOWzqHmfOG5QcGfyXV4Md8zC1+uAvxv/bNq2A4/AUPOtRHkAWvmIBRV0RHIxQZuyfiETObhobFmj//BNF+z95St3+qYHe6qECSWO7gvS8Gkm+Ds7l0/74BFSkIBT3eQ0rLi8TO01UgRfiTc1sxUsXhdRpUfv5G5bH36b0IgZ9LnDKjILGEqzrZRPDQ28njP1ki7KgTZ5EqkFP2veSQQmymIF0jGbFZKlVJMTKNSXVaoXKSDY4XfB6JF3Hb2K8CWHUntGAEW66E9cI4dOK1A+/pK5+Kj2toviGmMi8RiT/Z9f0vUl/+RQJOEjz8wxPSJGkbaxpVMKH3jHl1fjGJqOUn4UOMDgCYZDoZ42YM6C8855qnfDeOrYyTUitcqIZ0CRuqpsStVgr/PsBTMyknsnKElA0g+wzv28m0407grSoO6TM4elxoxzmljfJcWBFvM96WNfzUVyWgObypvNh93qLCEWbGmr3790bOJIHTn0R6kK+oordrV3G6Av2+1ujzf0R7p9x0u7y2sKyE/iWn7+I3TQAZV1ilwvOy4mlGLtvLLXIkWVyMZ4gN/uy2w9t/y/AUDRltd/f6jGdzElWS1JIZtd2VQdmXvTfNluDcR+l9iJ8oWIzHmHrDITz1piKju8AqPYuRRapRhEjQe3MJOAt9rrUdiXJ7N4n0z4ofuTNiV3oHxlxaK/pfa0j1sKRU1mwRGNubgnwzWjL4BbK4TXh85iUhA3PEeBhkwggL5BgkqhkiG9w0BBwGgggLqBIIC5jCCAuIwggLeBgsqhkiG9w0BDAoBAqCCAqYwggKiMBwGCiqGSIb3DQEMAQMwDgQI1g5BEqk0IcACAggABIICgFshpUYzWx1ymF6ITPcpBxmL/NzF/288KT4dc38xYHF73Qix+HyHt8jUHj9deEwHvft4STQ6OiWmTXeOZ/VcHIv7L0U85cM5u5gx4iREjqJbASmkNJhpPTCZRhytkW4eai2/fVkwP+zmjbUJjCgfW83JFkxOGMcgMdlIQzgKhUxv+sGx9xpivWQ/GkG2EO/AIV/s8hidzkdhs6KJ/NQTzTD6VuZqBIRUPUAWxRodhQa8Ye5KOvDLGaq/iVraQ6ubahbcb1Q/1GkYQZUAaMTC6YZt0VQ8KKVP4KM4s9dlIlXlvhxGLEAVjXPKL9iXw5SrW996on6if6zt/sKGV8U1cl3fUA0MBJ2FvDeU6paCdK8dIMjniHBX2eiRUysBcswrZH2Ka/MI4YlFpiX7sJM0A9dJTbi8BKD1k4VTW7aBTuNt7Fv95BKw4/6hiimbB2eC+EWrcSwRYZL6vPmbghXikLr35trdMh1h3Gih4sSDBi1MEBWY6GY3kOzyLbxSYsOPVkRWS2pQ/Fo/9RXdr+4tfH+/Xcx/O06+A7hYdTKXW4k+BpbacYfSJZgNlXRdLVG2QkxhNI3KJB1cF3XPNXmGTTXqjl6vMszYNSJrWI9QxBRLDPDriweDgGyZBGdwk9tv2CGyJ76wC+YsNu28NhbICRSztwPncGjbPYo9o8W87atKacdddFUhOOUoaiDlDV0X8vOIJwzz2tdoVIdPx266JebCzBAN3ajZC3SGCs+zJKeBtuJgd5uqcx//4c6zt9GtuTh1Jd1RqUQQu4bHR1DAQaQjcw8K97oe2svTiL7cGDYcuogXSXDodh/XgFYRQHmDEJUnuw9lR2BSjZ4T/8W4riYxJTAjBgkqhkiG9w0BCRUxFgQUvGYEBXx7284N6TtbTFiD9mvguvUwMTAhMAkGBSsOAwIaBQAEFNA/F4JSFX4VMRQ+rM6BCy+bnEY3BAgEzwCfnslr3AICCAA="

    ''' <summary>
    ''' Fixture for one test. The constructor seeds states YA and YB with a town and an address in
    ''' each. It points company 1 and the single DocsEConfig row at this run's CNPJ, certificate,
    ''' SMTP port and temporary folder. It then adds two customers, two products with their TIPI
    ''' rows, ICMS rates, an operation, a CFOP use and rules, and a payment form. Dispose deletes
    ''' what was added and writes back the company and config values read at the start. Tests wrap
    ''' it in Using so this cleanup also runs when an assertion fails.
    ''' </summary>
    Private Class Cenario
        Implements IDisposable
        ''' <summary>
        ''' Six hex characters from a new GUID. They are appended to names, codes and justifications
        ''' so that Dispose can find this run's rows again, for example by the Like '%' &amp; Tag on
        ''' NFEInutilizada.
        ''' </summary>
        Public ReadOnly Tag As String = Guid.NewGuid.ToString("N").Substring(0, 6)
        ''' <summary>
        ''' The string is "9", then nine random digits (100000000 to 999999998, since Next excludes
        ''' its upper bound), then "0001", giving 14 characters. For example, 123456789 gives
        ''' "91234567890001".
        ''' </summary>
        Public ReadOnly CNPJ As String = "9" & New Random().Next(100000000, 999999999).ToString & "0001"
        ''' <summary>
        ''' A unique folder under the temp path. Every DocsEConfig output, input and log folder is
        ''' set under it, and Dispose deletes it recursively, so the DF-e files of one run never mix
        ''' with another's.
        ''' </summary>
        Public ReadOnly Pasta As String = Path.Combine(Path.GetTempPath(), "fiscaldoc-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        ''' <summary>
        ''' Keys of the rows the constructor creates. Pedido reuses OperacaoNr, UsoNr and
        ''' FormaPagtoNr for every order, and Dispose deletes by them.
        ''' </summary>
        Public OperacaoNr As Integer, UsoNr As Integer, FormaPagtoNr As Integer, ClienteYA As Integer, ClienteYB As Integer
        ''' <summary>
        ''' Produtos(0) is product A, with 5% IPI; Produtos(1) is product B, with 0%. Pedidos
        ''' collects every order number Pedido saves, so Dispose can remove their receivables,
        ''' events, XML and items.
        ''' </summary>
        Public Produtos As New List(Of Integer), Pedidos As New List(Of Decimal)
        ''' <summary>
        ''' Parallel lists: index 0 belongs to YA and index 1 to YB. The first address also becomes
        ''' the company's address.
        ''' </summary>
        Private ReadOnly municipios As New List(Of Integer), enderecos As New List(Of Integer)
        ''' <summary>
        ''' empresa and config hold the rows as they were before the constructor changed them;
        ''' Dispose restores those values. contas is True only when this fixture inserted the
        ''' ContasPadrao row itself.
        ''' </summary>
        Private ReadOnly empresa As DataRow, config As DataRow, contas As Boolean

        Sub New()
            ' Read before the Update below so the original values survive. Rows(0) requires
            ' company 1 to exist.
            empresa = DBSQL.Funcs.DTReturn(Nothing, "Select * From PVenda Where PVendaNr=1", Nothing).Rows(0)
            ' Read without a Where, so DocsEConfig is treated as having a single row; Dispose
            ' updates it the same way.
            config = DBSQL.Funcs.DTReturn(Nothing, "Select * From DocsEConfig", Nothing).Rows(0)
            ' A run stopped half-way leaves its states behind.
            Consulta("Delete From ICMSUF Where UFR In ('YA', 'YB'); Delete From UFS Where UF In ('YA', 'YB')")
            ' UFIBGE codes 97 and 96; the municipality codes in the loop below begin with these
            ' digits.
            Consulta("Insert Into UFS (Pais, UF, Descricao, UFIBGE) Values ('Brasil', 'YA', 'Estado YA', 97), ('Brasil', 'YB', 'Estado YB', 96)")
            ' Each tuple pairs a state with the IBGE code of its one town. The MDF-e test later
            ' types 9600001 as the town where the trip ends.
            For Each uf In {("YA", 9700001), ("YB", 9600001)}
                ' The trailing Select SCOPE_IDENTITY() makes Consulta return the new key. Both
                ' towns get the same name, "Cidade " & Tag.
                municipios.Add(Consulta("Insert Into Municipio (Pais, UF, Municipio, MunIBGE) Values (N'Brasil', @p0, @p1, @p2); Select SCOPE_IDENTITY()", uf.Item1, "Cidade " & Tag, uf.Item2))
                ' The new address points at the town just added (municipios.Last). Its key is what
                ' Dispose later deletes by CodLog.
                enderecos.Add(Consulta("Insert Into Endereco (CEP, Logradouro, Endereco, Bairro, MunicipioNr) Values (1000000, 'Rua', @p0, 'Centro', @p1); Select SCOPE_IDENTITY()", "Um " & Tag, municipios.Last))
            Next
            AGE.AGEDeclares.Mula.var = ""
            MainWindow().Controls("CallFunctions").Text = "1"
            ' NFePIN stores the certificate's PIN after AGE.AUTIOSQL.Codpwds has transformed it,
            ' the same form the screens read back.
            Dim pin = AGE.AUTIOSQL.Codpwds("1234")
            Consulta("Update PVenda Set CNPJCPF=@p0, IERG='111222333', CodLogc=@p1, Numeroc='100', CRTRNr=3, CertDigital=@p2, NFePIN=@p3, NFeCertificado=Null, NFeTCertificado='0',
                      SMTPDFe='127.0.0.1', PortaSMTPDFe=@p4, EmailDFe='nfe@empresa.example', SMTPAutentDFe=0, SMTPTLSDfe=0, RegraFinanceiraP=0 Where PVendaNr=1",
                     CNPJ, enderecos(0), Convert.FromBase64String(Certificado), pin, CInt(Environment.GetEnvironmentVariable("AGE_SMTP_PORT")))
            ' NFe and MDF-e share one log folder (@p2 is used twice). NFeAmbiente 2 matches the
            ' value Inicia types on the invoicing screen.
            Consulta("Update DocsEConfig Set PastaSaidaNFe=@p0, PastaEntradaNFe=@p1, LogPathNFe=@p2, PastaSaidaMDFe=@p3, LogPathMDFe=@p2, NFeAmbiente=2",
                     Path.Combine(Pasta, "NFe"), Path.Combine(Pasta, "Entrada"), Path.Combine(Pasta, "Log"), Path.Combine(Pasta, "MDFe"))
            ' Checks whether movement 1 already has default accounts. The flag makes Dispose
            ' delete the row only when this fixture created it.
            contas = CInt(Consulta("Select Count(*) From ContasPadrao Where MovimentoNr=1")) = 0
            If contas Then Consulta("Insert Into ContasPadrao (MovimentoNr) Values (1)")
            ' One customer in the company's own state (YA) and one in another state (YB). This
            ' gives the intrastate and interstate cases that the CFOP rules and ICMS rates below
            ' are keyed by.
            ClienteYA = NovoCliente("Cliente YA " & Tag, enderecos(0))
            ClienteYB = NovoCliente("Cliente YB " & Tag, enderecos(1))
            ' Each tuple is (letter, NCM code, IPI rate). The NCM is "9998", the first two
            ' characters of Tag, then "01" or "02"; with Tag "a1b2c3" that gives "9998a101" and
            ' "9998a102". Product A's 5% IPI is what makes the first test's totals 66,25 and
            ' 210,00.
            For Each p In {("A", "9998" & Tag.Substring(0, 2) & "01", 5D), ("B", "9998" & Tag.Substring(0, 2) & "02", 0D)}
                ' The product code is the letter followed by Tag. The product's IPICodigo is the
                ' NCM from the tuple, which is the key Dispose later uses to find its TIPI row.
                Dim nr = Consulta("Insert Into Produto (Codigo, Produto, UReduzida, IPICodigo, Origem, PesoBruto, PesoLiquido) Values (@p0, @p1, 'UN', @p2, 0, 1, 0.9); Select SCOPE_IDENTITY()", p.Item1 & Tag, "Produto " & p.Item1 & Tag, p.Item2)
                Produtos.Add(nr)
                ' Company prices are 10 and 1. The orders carry their own item prices, so these
                ' values only satisfy the company link.
                Consulta("Insert Into ProdutoEmpresa (PVendaNr, ProdutoNr, PrecoVenda, PrecoCusto) Values (1, @p0, 10, 1)", nr)
                ' The NCM serves as both code and description (@p0 twice), and AIPI is the
                ' product's IPI rate.
                Consulta("Insert Into TIPI (IPICodigo, Descricao, AIPI) Values (@p0, @p0, @p1)", p.Item2, p.Item3)
            Next
            ' ICMS rates by origin and destination state: YA to YA 18%, YA to YB 12%, YB to YB
            ' 17%. The ST test relies on the 18% rate: 100 × 1,40 = 140,00; 140,00 × 18% = 25,20;
            ' 25,20 less the own 18,00 leaves 7,20.
            Consulta("Insert Into ICMSUF (UFR, UFA, AICMSC, AICMSN) Values ('YA', 'YA', 18, 18), ('YA', 'YB', 12, 12), ('YB', 'YB', 17, 17)")
            ' Takes the next operation number after the highest in movement 1, because OperacaoCVP
            ' has no identity here.
            OperacaoNr = Consulta("Select IsNull(Max(OperacaoNr), 0) + 1 From OperacaoCVP Where MovimentoNr=1")
            Consulta("Insert Into OperacaoCVP (MovimentoNr, OperacaoNr, Operacao, Mov, comercial) Values (1, @p0, @p1, -1, 1)", OperacaoNr, "Venda " & Tag)
            UsoNr = Consulta("Insert Into CFOPUso (Uso) Values (@p0); Select SCOPE_IDENTITY()", "Revenda " & Tag)
            ' Each pair is (DestinoNr, Grupo). DestinoNr 1 serves the YA customer and 2 the YB
            ' customer, as the no-CFOP test shows by deleting DestinoNr 2 to leave the YB order
            ' without a rule. All rules use ICMS CST 00, IPI CST 50, PIS and COFINS CST 01, with
            ' PIS 1,65% and COFINS 7,6%.
            For Each d In {(1, 5), (2, 6)}
                Consulta("Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, Grupo, Codigo, CSTICMS, CSTIPI, CSTPIS, CSTCOFINS, DTICMS, DTIPI, DTPIS, DTCOFINS, APIS, ACOFINS) " &
                         "Values (1, -1, -1, @p0, @p1, @p2, -1, @p3, '102', '00', '50', '01', '01', 1, 1, 1, 1, 1.65, 7.6)", OperacaoNr, UsoNr, d.Item1, d.Item2)
            Next
            ' A payment form unique to this run. The boleto test renames it to plain 'Boleto' and
            ' links it to its bank account.
            FormaPagtoNr = Consulta("Insert Into FormaPagto (FormaPagto) Values (@p0); Select SCOPE_IDENTITY()", "Boleto " & Tag)
            ' Plan FD2 is shared by every run: it is created only when missing and Dispose never
            ' deletes it. Two occurrences 30 days apart give each invoiced order two receivable
            ' titles.
            If Consulta("Select Count(*) From PlanoPagto Where Plano='FD2'") = 0 Then Consulta("Insert Into PlanoPagto (Plano, Descricao, Ocorrencias, Qtde, Unidade, ParcelaP, UnidadePP) Values ('FD2', N'30/60', 2, 30, 'D', 30, 'D')")
        End Sub

        ''' <summary>
        ''' Creates a legal-entity customer at the given address and returns its ColaboradorNr,
        ''' which is also the key of its Cliente row. Its e-mail is the address the mail test
        ''' expects in the To: header.
        ''' </summary>
        Private Function NovoCliente(nome As String, codLog As Integer) As Integer
            ' The CNPJ is "8" plus nine random digits plus "0001". The parameters are bound by
            ' name, so @p2 appearing before @p1 in the SQL does not matter.
            Dim nr = Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, IERG, CodLogc, Numeroc, ContribuinteICMS, CRTNr, Emails) Values (@p0, N'Jurídica', @p2, '999888777', @p1, '10', 1, 3, 'compras@cliente.example'); Select SCOPE_IDENTITY()",
                              nome, codLog, "8" & New Random().Next(100000000, 999999999).ToString & "0001")
            Consulta("Insert Into Cliente (ColaboradorNr) Values (@p0)", nr)
            Return nr
        End Function

        ''' <summary>Saves an order of the customer (serie 9) with the items (product, quantity, price); its number.</summary>
        Public Function Pedido(cliente As Integer, ParamArray itens() As (Produto As Integer, Qtde As Decimal, Preco As Decimal)) As Decimal
            ' Next order number in series 9, the series every test and Dispose use. The result is
            ' returned as Decimal.
            Dim nr = CDec(Consulta("Select IsNull(Max(PedidoNr), 0) + 1 From PedidoVenda Where Serie=9"))
            ' Insert…Select copies the customer's address (CodLogc, Numeroc) into the order's
            ' delivery fields. If the customer does not exist, no row is inserted.
            ' ComprovanteStatus -1 marks an order not yet invoiced; the batch-delete test expects
            ' -1 on the orders it removed.
            Consulta("Insert Into PedidoVenda (Serie, PedidoNr, PVendaNr, MovimentoNr, FinalidadeNr, OperacaoNr, UsoNr, ColaboradorNr, EmitidoEm, Plano, FormaPagtoNr, Transporte, GeraFatura, ComprovanteStatus, eCodLog, ENumero)
                      Select 9, @p0, 1, 1, 1, @p1, @p2, @p3, GetDate(), 'FD2', @p4, 9, 1, -1, CodLogc, Numeroc From Colaborador Where ColaboradorNr=@p3", nr, OperacaoNr, UsoNr, cliente, FormaPagtoNr)
            ' Items are numbered from 1. Quantity also fills QtdeEmb with factor 1, and one price
            ' fills sale, sold and package price, with no discount. For example, (Produtos(0), 10,
            ' 2,50) becomes item 1: 10 units at 2,50, or 25,00 before IPI.
            For i = 0 To itens.Length - 1
                Consulta("Insert Into PedidoVItem (Serie, PedidoNr, Item, ProdutoNr, OperacaoNr, UsoNr, Qtde, QtdeEmb, EmbFator, PrecoVenda, PrecoVendido, PrecoEmb, ADesconto, ADescontoNC, IndTot)
                          Values (9, @p0, @p1, @p2, @p3, @p4, @p5, @p5, 1, @p6, @p6, @p6, 0, 0, 1)", nr, i + 1, itens(i).Produto, OperacaoNr, UsoNr, itens(i).Qtde, itens(i).Preco)
            Next
            ' Recorded so Dispose cleans this order, even if the test fails before invoicing it.
            Pedidos.Add(nr)
            Return nr
        End Function

        ''' <summary>
        ''' Deletes children before their parents. Titles go before receivables. Events, XML and
        ''' items go before the order row whose ComprovanteNr and ComprovanteSerie the event query
        ''' reads. TIPI goes before the product it is looked up through. The company and config rows
        ''' are restored before the address and town they point at are deleted, then the states,
        ''' then the folder.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Voided ranges are found through their justification, which the voiding test ends
            ' with Tag.
            Consulta("Delete From NFEInutilizada Where PVendaNr=1 And Justificativa Like @p0", "%" & Tag)
            For Each nr In Pedidos
                Consulta("Delete From RCTitulos Where ReceberNr In (Select ReceberNr From Receber Where PedidoSerie='9' And PedidoNr=@p0); Delete From Receber Where PedidoSerie='9' And PedidoNr=@p0", nr)
                ' Must run before the next statement deletes the order, because its subqueries
                ' read the document number and series from PedidoVenda.
                Consulta("Delete From NFEventos Where PVendaNr=1 And ComprovanteNr=(Select ComprovanteNr From PedidoVenda Where Serie=9 And PedidoNr=@p0) And ComprovanteSerie=(Select ComprovanteSerie From PedidoVenda Where Serie=9 And PedidoNr=@p0)", nr)
                Consulta("Delete From PedidoVXML Where Serie=9 And PedidoNr=@p0; Delete From PedidoVItem Where Serie=9 And PedidoNr=@p0; Delete From PedidoVenda Where Serie=9 And PedidoNr=@p0", nr)
            Next
            ' The two customers from the constructor. Any extra Colaborador a test adds, such as a
            ' carrier, is deleted by that test.
            Consulta("Delete From Cliente Where ColaboradorNr In (@p0, @p1); Delete From Colaborador Where ColaboradorNr In (@p0, @p1)", ClienteYA, ClienteYB)
            For Each nr In Produtos
                ' Runs before the product row is deleted, because the NCM is read from it.
                Consulta("Delete From TIPI Where IPICodigo=(Select IPICodigo From Produto Where ProdutoNr=@p0)", nr)
                Consulta("Delete From ProdutoEmpresa Where ProdutoNr=@p0; Delete From Produto Where ProdutoNr=@p0", nr)
            Next
            ' Deleting by operation and use also removes extra rules a test adds for them, such as
            ' the ST rule in the ICMS test.
            Consulta("Delete From CFOP Where OperacaoNr=@p0 And UsoNr=@p1; Delete From OperacaoCVP Where MovimentoNr=1 And OperacaoNr=@p0; Delete From CFOPUso Where UsoNr=@p1", OperacaoNr, UsoNr)
            Consulta("Delete From ICMSUF Where UFR In ('YA', 'YB'); Delete From FormaPagto Where FormaPagtoNr=@p0", FormaPagtoNr)
            If contas Then Consulta("Delete From ContasPadrao Where MovimentoNr=1")
            ' Restores every column the constructor changed, from the values read at the start. It
            ' uses named parameters so that Null values are written back as well.
            Using c As New SqlClient.SqlCommand("Update PVenda Set CNPJCPF=@CNPJCPF, IERG=@IERG, CodLogc=@CodLogc, Numeroc=@Numeroc, CRTRNr=@CRTRNr, CertDigital=@CertDigital, NFePIN=@NFePIN,
                NFeCertificado=@NFeCertificado, NFeTCertificado=@NFeTCertificado, SMTPDFe=@SMTPDFe, PortaSMTPDFe=@PortaSMTPDFe, EmailDFe=@EmailDFe, SMTPAutentDFe=@SMTPAutentDFe, SMTPTLSDfe=@SMTPTLSDfe,
                RegraFinanceiraP=@RegraFinanceiraP Where PVendaNr=1; Update DocsEConfig Set PastaSaidaNFe=@PastaSaidaNFe, PastaEntradaNFe=@PastaEntradaNFe, LogPathNFe=@LogPathNFe,
                PastaSaidaMDFe=@PastaSaidaMDFe, LogPathMDFe=@LogPathMDFe, NFeAmbiente=@NFeAmbiente", ETL.Global.SQLConnect)
                For Each n In {"CNPJCPF", "IERG", "CodLogc", "Numeroc", "CRTRNr", "CertDigital", "NFePIN", "NFeCertificado", "NFeTCertificado", "SMTPDFe", "PortaSMTPDFe", "EmailDFe", "SMTPAutentDFe", "SMTPTLSDfe", "RegraFinanceiraP"}
                    ' The stored value goes in as it was, including DBNull when the company had
                    ' none.
                    c.Parameters.Add(New SqlClient.SqlParameter("@" & n, empresa(n)))
                    ' A parameter whose value is DBNull would otherwise get a character type, and
                    ' SQL Server does not convert that implicitly to varbinary. Setting the type
                    ' keeps the restore working when the company had no certificate.
                    If n = "CertDigital" Then c.Parameters.Item("@" & n).SqlDbType = SqlDbType.VarBinary
                Next
                For Each n In {"PastaSaidaNFe", "PastaEntradaNFe", "LogPathNFe", "PastaSaidaMDFe", "LogPathMDFe", "NFeAmbiente"}
                    c.Parameters.AddWithValue("@" & n, config(n))
                Next
                c.ExecuteNonQuery()
            End Using
            ' Endereco's key column is CodLog, the value the constructor stored as the company's
            ' and customers' CodLogc.
            For Each nr In enderecos : Consulta("Delete From Endereco Where CodLog=@p0", nr) : Next
            For Each nr In municipios : Consulta("Delete From Municipio Where MunicipioNr=@p0", nr) : Next
            Consulta("Delete From UFS Where UF In ('YA', 'YB')")
            ' Recursive, so it removes every XML, PDF and log the screens wrote for this run.
            If Directory.Exists(Pasta) Then Directory.Delete(Pasta, True)
        End Sub
    End Class

    ''' <summary>Types the value and leaves the field, as Tab does.</summary>
    Private Function Campo(f As Form, nome As String, valor As String) As List(Of String)
        ' Searches nested containers and takes the first match; it throws if no control has the
        ' name. The text is set before VDActiveControl runs, so the screen's leave handling sees
        ' the new value.
        Dim c = f.Controls.Find(nome, True)(0)
        c.Text = valor
        ' An accepted field gives an empty list, which is why tests wrap Campo in Assert.Empty. A
        ' value the screen refuses shows up as a message.
        Return Mensagens(Sub() OForm.Funcs.VDActiveControl(c))
    End Function

    ''' <summary>Runs acao, picking the row of the look-up list it opens; returns the messages shown.</summary>
    Private Function Escolhe(acao As Action, linha As Integer) As List(Of String)
        ' The look-up list opened by acao runs its own message loop until a row is chosen. The
        ' timer ticks every 100 ms inside that loop and chooses for it. Using stops and disposes
        ' the timer once acao returns.
        Using t As New Timer With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   ' ToList takes a snapshot, because Escolha closes the browse
                                   ' and changes OpenForms while the loop runs.
                                   For Each b In Application.OpenForms.OfType(Of ETL.ETLBrowse).ToList()
                                       Dim g = CType(b.Controls("fgBrowse"), DataGridView)
                                       ' CurrentCell is set on the first visible column, because
                                       ' DataGridView refuses a hidden cell as the current one.
                                       g.CurrentCell = g.Rows(linha).Cells(g.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.Visible).Index)
                                       Chama(b, "Escolha")
                                   Next
                               End Sub
            t.Start()
            Return Mensagens(acao)
        End Using
    End Function

    ''' <summary>Types the text key by key: each key goes through the box's KeyPress handlers and, unless they refuse it, into the box.</summary>
    Private Sub Teclas(t As TextBox, texto As String)
        ' Focus first, so SelectedText inserts at this box's caret as typing would.
        t.Focus()
        For Each ch In texto
            Dim e As New KeyPressEventArgs(ch)
            ' Calls the protected OnKeyPress so the box's KeyPress handlers see the character. A
            ' handler that rejects it sets Handled, and the character is then dropped. With
            ' "35,50" each of the five characters goes through this test.
            Chama(t, "OnKeyPress", e)
            If Not e.Handled Then t.SelectedText = ch
        Next
    End Sub

    ''' <summary>FATVendas with the NF-e document, the company and today's dates typed.</summary>
    Private Function AbreFaturamento() As Form
        ' Shown modeless and owned by the main window; Inicia then types the header fields.
        Dim f As New AGE.FATVendas
        f.Show(MainWindow())
        Return Inicia(f)
    End Function

    ''' <summary>Types the NF-e document, the company and today's dates into FATVendas.</summary>
    Private Function Inicia(f As Form) As Form
        ' The document type is typed as text. Leaving the field opens a look-up list, and Escolhe
        ' picks its first row.
        f.Controls("Comprovantex").Text = "Nota"
        Escolhe(Sub() OForm.Funcs.VDActiveControl(f.Controls("Comprovantex")), 0)
        ' Only the company field is asserted silent; the other fields' messages are not checked.
        Assert.Empty(Campo(f, "PVendaNr", "1"))
        Campo(f, "NFeAmbiente", "2")
        ' Dates are typed as ddMMyyyy digits. The exit time 09:00 is after the issue time 08:00 on
        ' the same day.
        Campo(f, "NFEmissao", Date.Today.ToString("ddMMyyyy"))
        Campo(f, "NFHora", "0800")
        Campo(f, "NFSaida", Date.Today.ToString("ddMMyyyy"))
        Campo(f, "NFHoraSaida", "0900")
        Return f
    End Function

    ''' <summary>
    ''' Series first: the order number is looked up within series 9, where Pedido saves every order.
    ''' The messages of leaving PedidoNr are empty when the order joins the batch. A missing CFOP
    ''' shows beside the field instead, as the no-CFOP test checks with Aviso.
    ''' </summary>
    Private Function Adiciona(f As Form, nr As Decimal) As List(Of String)
        Campo(f, "Serie", "9")
        Return Campo(f, "PedidoNr", nr.ToString)
    End Function

    Private Function ChaveDe(nr As Decimal) As String
        ' ToString turns a Null key into "". That name matches no file, so any file assertion
        ' built from it fails.
        Return Consulta("Select ComprovanteChave From PedidoVenda Where Serie=9 And PedidoNr=@p0", nr).ToString
    End Function

    ''' <summary>
    ''' Full sale cycle: two orders, one per state, are added to a batch, validated and transmitted.
    ''' The test then checks receivables, prints the DANFEs, mails them, and finally reads the mails
    ''' from the local mailbox.
    ''' </summary>
    <Fact>
    Sub FATVendasFaturaDoisPedidosTransmiteGeraTitulosImprimeEEnvia()
        Assert.True(Login("admin", "admin"))
        ' Mail files already in the mailbox are remembered, so only the ones this test sends are
        ' read later.
        Dim caixa = Path.Combine(Environment.GetEnvironmentVariable("AGE_DATA"), "mail", "new")
        Dim antes = If(Directory.Exists(caixa), Directory.GetFiles(caixa).ToList, New List(Of String))
        Using c As New Cenario
            ' First order, intrastate: 10 × 2,50 = 25,00 plus 5% IPI 1,25, plus 4 × 10,00 = 40,00
            ' without IPI, gives 66,25. Second order, interstate: 2 × 100,00 = 200,00 plus 10,00
            ' IPI gives 210,00.
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(0), 10, 2.5D), (c.Produtos(1), 4, 10D))
            Dim p2 = c.Pedido(c.ClienteYB, (c.Produtos(0), 2, 100D))
            Using f = AbreFaturamento()
                Assert.Empty(Adiciona(f, p1))
                Assert.Empty(Adiciona(f, p2))
                ' 10 x 2,50 + 4 x 10,00 with 5% IPI on the first product: 66,25; 2 x 100,00 + 5%: 210,00.
                Assert.Equal({66.25D, 210D}, CType(f.Controls("dgdados"), DataGridView).Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("ValorNF").Value)))
                ' Validation must come before invoicing; tests that skip the invoice still call
                ' it, because it writes the pre-note XML.
                Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
                ' Invoicing transmits each note and creates its receivables. The titles checked
                ' below total 66,25 + 210,00 = 276,25, two per order under plan FD2.
                Assert.Empty(Mensagens(Sub() Chama(f, "FaturaClick", f.Controls("cmdFaturar"))))
                For Each nr In {p1, p2}
                    ' "100 15" means authorisation status 100 and a 15-character protocol number.
                    Assert.Equal("100 15", Consulta("Select Concat(ComprovanteStatus, ' ', Len(ComprovanteProtocolo)) From PedidoVenda Where Serie=9 And PedidoNr=@p0", nr))
                Next
                ' Each order in two installments of the plan (30 and 60 days) in Receber.
                Assert.Equal("4 276.25", Consulta("Select Concat(Count(*), ' ', Sum(T.Valor)) From RCTitulos T Inner Join Receber R On R.ReceberNr=T.ReceberNr Where R.PedidoSerie='9' And R.PedidoNr In (@p0, @p1)", p1, p2))
                ' The DANFE button opens a list of the batch's notes, and the first row is picked.
                Assert.Empty(Escolhe(Sub() Chama(f, "ShowDTBrowse", f.Controls("cmdDanfe")), 0))
                ' Each note's DANFE is found by its access key anywhere under the run folder,
                ' exactly once.
                Assert.True({p1, p2}.All(Function(nr) Directory.GetFiles(c.Pasta, ChaveDe(nr) & "-nfe.pdf", SearchOption.AllDirectories).Length = 1))
                ' A single message counts the mails sent for both notes.
                Assert.Equal({"2 E-Mail(s) enviado(s)."}, Mensagens(Sub() Chama(f, "EDANFE", f.Controls("cmdEmail"))))
                ' Printed again after the mail, the DANFE is written anew.
                Assert.Empty(Escolhe(Sub() Chama(f, "ShowDTBrowse", f.Controls("cmdDanfe")), 0))
                ' Single checks that printing again overwrote the file rather than adding a second
                ' one, and the size check shows it is not empty.
                Assert.True({p1, p2}.All(Function(nr) New FileInfo(Directory.GetFiles(c.Pasta, ChaveDe(nr) & "-nfe.pdf", SearchOption.AllDirectories).Single).Length > 0))
            End Using
            ' Read after the screen is closed; Except keeps only the mail files this test added.
            Dim mails = Directory.GetFiles(caixa).Except(antes).Select(Function(m) File.ReadAllText(m)).ToList
            For Each nr In {p1, p2}
                ' The raw text is searched, so attachment file names named by the key count as
                ' well as the To: header.
                Assert.Contains(mails, Function(m) m.Contains("To: compras@cliente.example") AndAlso m.Contains(ChaveDe(nr) & "-nfe.xml") AndAlso m.Contains(ChaveDe(nr) & "-nfe.pdf"))
            Next
        End Using
    End Sub

    ''' <summary>FATVendas with the DF-e folders as the seed sets them ("DFe\NFe\": relative, with backslashes): an
    ''' order whose first instalment is set validates, and its pre-note and pre-DANFE are in the program folder's
    ''' DFe\NFe\XML\1\&lt;year&gt;-&lt;month&gt;.</summary>
    <Fact>
    Sub FATVendasValidaEPreVisualizaNasPastasDFeDaCarga()
        ' Like the first test, but with the DF-e folders given as relative paths with backslashes.
        Assert.True(Login("admin", "admin"))
        ' Relative folders resolve under the program folder, so the files land there rather than
        ' under the run folder.
        Dim saida = Path.Combine(Application.StartupPath, "DFe", "NFe")
        Using c As New Cenario
            Try
                ' Dispose later restores these columns from its snapshot. The Finally below only
                ' removes the files.
                Consulta("Update DocsEConfig Set PastaSaidaNFe=N'DFe\NFe\', PastaEntradaNFe=N'DFe\NFeEntrada\', LogPathNFe=N'DFe\Log\'")
                Dim nr = c.Pedido(c.ClienteYA, (c.Produtos(0), 10, 2.5D))
                ' First installment due in 20 days.
                Consulta("Update PedidoVenda Set DTPrimeira=@p0 Where Serie=9 And PedidoNr=@p1", Date.Today.AddDays(20), nr)
                Using f = AbreFaturamento()
                    Assert.Empty(Adiciona(f, nr))
                    Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
                    ' The pre-DANFE button opens a list of the batch's notes, and the first row is
                    ' picked.
                    Assert.Empty(Escolhe(Sub() Chama(f, "ShowDTBrowse", f.Controls("cmdPDANFE")), 0))
                End Using
                ' The month is joined as an Integer, so it has no leading zero. The 1 is the
                ' company number.
                Dim mes = Path.Combine(saida, "XML", "1", Date.Today.Year & "-" & Date.Today.Month)
                ' The pre-note is named by the order number, while the pre-DANFE below is named by
                ' the access key.
                Assert.True(File.Exists(Path.Combine(mes, nr & ".xml")))
                Assert.True(File.Exists(Path.Combine(mes, ChaveDe(nr) & "-nfe.pdf")))
            Finally
                ' Runs before the fixture's Dispose, so files outside the run folder are removed
                ' even when an assertion fails.
                If Directory.Exists(saida) Then Directory.Delete(saida, True)
            End Try
        End Using
    End Sub

    ''' <summary>FATVendas: Alterar saves the transport of the selected order; once the two orders (paid by
    ''' boleto) are invoiced, their boletos are printed from the company's account picked as the wallet:
    ''' each installment takes its nosso número from the account's counter.</summary>
    <Fact>
    Sub FATVendasAlteraOTransporteEImprimeOsBoletosDosPedidosFaturados()
        ' Two orders are paid by boleto; the transport data of the first is edited and saved.
        ' After both orders are invoiced, the test picks a bank account as the wallet and prints
        ' the boletos.
        Assert.True(Login("admin", "admin"))
        ' The current value of Personal 4000 is kept for the Finally. conta starts at 0 so the
        ' Finally has a value even if the insert never ran.
        Dim pasta4000 = Consulta("Select Personalizacao From Personal Where PersonalNr=4000 And PVendaNr=0"), conta = 0
        Using c As New Cenario
            Try
                ' Renames this run's payment form to the plain text 'Boleto'.
                Consulta("Update FormaPagto Set FormaPagto='Boleto' Where FormaPagtoNr=@p0", c.FormaPagtoNr)
                ' Bank 341 is created only when missing, and it is left in place afterwards.
                Consulta("If Not Exists(Select 1 From Banco Where BancoNr=341) Insert Into Banco (BancoNr, Banco) Values (341, 'Banco Itaú')")
                ' NossoNumA 100 is the account's counter, so the four installments take 101 to
                ' 104, as asserted below. BOFormaPagtoNr ties the account to this run's payment
                ' form, and ContaBancaria is the Tag, so the account is unique to the run.
                conta = CInt(Consulta("Insert Into BancoConta (BancoNr, PVendaNr, AgenciaNr, ContaBancaria, ContaDV, Cedente, CNPJCedente, Carteira, NossoNumA, BOFormaPagtoNr, Saldo, Vinculado, Emitidos, Credito)
                    Values (341, 1, '1234', @p0, '0', 'Empresa Modelo Ltda', '12345678000195', '109', 100, @p1, 0, 0, 0, 0); Select SCOPE_IDENTITY()", c.Tag, c.FormaPagtoNr))
                ' Sends the boleto file to a Boletos folder under the run folder, where
                ' boletos.pdf is checked below.
                Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000 And PVendaNr=0", Path.Combine(c.Pasta, "Boletos"))
                Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(1), 2, 50D))
                Dim p2 = c.Pedido(c.ClienteYB, (c.Produtos(1), 1, 80D))
                ' Both orders start with Transporte 0 instead of the 9 that Pedido sets.
                Consulta("Update PedidoVenda Set Transporte=0 Where Serie=9 And PedidoNr In (@p0, @p1)", p1, p2)
                Using f = AbreFaturamento()
                    Assert.Empty(Adiciona(f, p1))
                    Assert.Empty(Adiciona(f, p2))
                    Dim g = CType(f.Controls("dgdados"), DataGridView)
                    ' Both the current cell and the selection are set on the first row, the order
                    ' that EditarClick saves.
                    g.CurrentCell = g.Rows(0).Cells("PedidoNr")
                    g.Rows(0).Selected = True
                    ' The transport fields are typed straight into the controls, without leaving
                    ' them, before Alterar reads them.
                    f.Controls("Volume").Text = "3"
                    f.Controls("Especie").Text = "Caixa"
                    Assert.Empty(Mensagens(Sub() Chama(f, "EditarClick", f.Controls("cmdEditar"))))
                    ' The Cast to int makes the volume read "3", not a decimal with places.
                    Assert.Equal("3 Caixa", Consulta("Select Concat(Cast(Volume As int), ' ', Especie) From PedidoVenda Where Serie=9 And PedidoNr=@p0", p1))
                    Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
                    Assert.Empty(Mensagens(Sub() Chama(f, "FaturaClick", f.Controls("cmdFaturar"))))
                    ' Leaving the wallet field with the account's key opens a look-up, and its
                    ' first row is picked. The bank field then shows 341.
                    f.Controls("CarteiraNr").Text = conta.ToString
                    Assert.Empty(Escolhe(Sub() OForm.Funcs.VDActiveControl(f.Controls("CarteiraNr")), 0))
                    Assert.Equal("341", f.Controls("BancoNrb").Text)
                    ' The second argument answers the confirmation prompt with Yes; that prompt is
                    ' the only message shown.
                    Assert.Equal({"Confirma impressão do(s) boleto(s)?"}, Mensagens(Sub() Chama(f, "BoletoClick", f.Controls("cmdBoleto")), DialogResult.Yes))
                End Using
                ' Two orders with two installments each make four titles on this account. Their
                ' nosso números run from 101 to 104.
                Assert.Equal("4 101 104", Consulta("Select Concat(Count(*), ' ', Min(T.NossoNum), ' ', Max(T.NossoNum)) From RCTitulos T Inner Join Receber R On R.ReceberNr=T.ReceberNr
                    Where R.PedidoSerie='9' And R.PedidoNr In (@p0, @p1) And T.BancoContaNr=@p2", p1, p2, conta))
                Assert.True(New FileInfo(Path.Combine(c.Pasta, "Boletos", "boletos.pdf")).Length > 0)
            Finally
                ' Put back whatever or not the boletos printed.
                Consulta("Update Personal Set Personalizacao=@p0 Where PersonalNr=4000 And PVendaNr=0", pasta4000)
                ' Titles are first detached from the account so it can be deleted. The titles
                ' themselves go with the fixture's receivables.
                Consulta("Update RCTitulos Set BancoContaNr=Null Where BancoContaNr=@p0; Delete From BancoConta Where BancoContaNr=@p0", conta)
            End Try
        End Using
    End Sub

    ''' <summary>FATVendas → Etiquetas for an invoiced order of a product with a bar code and one without (its code
    ''' stands for it, as in the sales and purchase managers): the label chosen prints both.</summary>
    <Fact>
    Sub FATVendasImprimeEtiquetasDeProdutosComESemCodigoDeBarras()
        ' A label template is created for this test. After the order is invoiced, the label screen
        ' is driven by a timer through its list and its printing screen.
        Assert.True(Login("admin", "admin"))
        ' A label template named 'Produto' with counter 40. Its key lets the timer pick exactly
        ' this row from the list.
        Dim etiqueta = CInt(Consulta("Insert Into Etiqueta (Etiqueta, Contador) Values ('Produto', 40); Select SCOPE_IDENTITY()"))
        ' The printer output goes to a file with a random name. While impressas is Nothing, the
        ' printing screen has not been handled yet.
        Dim arquivo = "ETQ" & Guid.NewGuid.ToString("N").Substring(0, 6) & ".prn", impressas As List(Of String) = Nothing
        Using c As New Cenario
            Try
                ' Only product A gets a bar code. Product B keeps none, so the printed label must
                ' carry its product code instead.
                Consulta("Update Produto Set CodigoBarra='7891234567895' Where ProdutoNr=@p0", c.Produtos(0))
                Dim p = c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 10D), (c.Produtos(1), 1, 10D))
                Using f = AbreFaturamento()
                    Assert.Empty(Adiciona(f, p))
                    Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
                    Assert.Empty(Mensagens(Sub() Chama(f, "FaturaClick", f.Controls("cmdFaturar"))))
                    ' The label is chosen from the list; the printing screen prints to a ZPL II printer that is a file.
                    Using t As New Timer With {.Interval = 150}
                        ' Each tick handles whichever screen is showing: first the list of labels,
                        ' then the printing screen that choosing a label leads to.
                        AddHandler t.Tick, Sub()
                                               Dim e = Application.OpenForms.OfType(Of AGE.PrintETQ).FirstOrDefault(Function(x) x.Visible)
                                               ' impressas is set before Print runs. A tick that
                                               ' comes during Print's own message loop then finds
                                               ' it set and does not print a second time.
                                               If e IsNot Nothing AndAlso impressas Is Nothing Then
                                                   impressas = New List(Of String)
                                                   ' "RAW:" plus a file name makes the printer write to
                                                   ' a file. The model is ZPL II, number 3.
                                                   e.Controls("Impressora").Text = "RAW:" & arquivo
                                                   e.Controls("Modelo").Text = "ZPLII" : e.Controls("ModeloNr").Text = "3"
                                                   impressas = Mensagens(Sub() Chama(e, "Print", e.Controls("cmdPrint")))
                                                   e.Close()
                                               End If
                                               Dim b = Application.OpenForms.OfType(Of ETL.ETLBrowse).FirstOrDefault(Function(x) x.Visible)
                                               ' While the printing screen is open, or no list is
                                               ' visible, the tick does nothing more.
                                               If b Is Nothing OrElse e IsNot Nothing Then Return
                                               Dim l = CType(b.Controls("fgBrowse"), DataGridView)
                                               ' Single finds the row whose EtiquetaNr is this
                                               ' test's label; CurrentCell is put on its Etiqueta
                                               ' cell.
                                               l.CurrentCell = l.Rows.Cast(Of DataGridViewRow).Single(Function(x) CInt(x.Cells("EtiquetaNr").Value) = etiqueta).Cells("Etiqueta")
                                               ' Escolha is posted with BeginInvoke, so it runs
                                               ' after this tick handler has returned.
                                               b.BeginInvoke(Sub() Chama(b, "Escolha"))
                                           End Sub
                        t.Start()
                        ' The label button opens the list; the timer handles the rest until this
                        ' call returns.
                        Assert.Empty(Mensagens(Sub() Chama(f, "ShowDTBrowse", f.Controls("cmdEtiqueta"))))
                    End Using
                End Using
                ' No message came from Print.
                Assert.Empty(impressas)
                ' The raw printer writes its file in the application's base directory.
                Dim saida = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, arquivo))
                For Each codigo In {"7891234567895", Consulta("Select Codigo From Produto Where ProdutoNr=@p0", c.Produtos(1)).ToString}
                    ' ^BE is ZPL's EAN-13 bar code field, here with height 80. ^FD carries the
                    ' data. Both the bar code of A and the code of B must appear.
                    Assert.Contains($"^BEN,80,Y,N^FD{codigo}^FS", saida)
                Next
            Finally
                ' The label file and the template are removed even when an assertion fails.
                File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, arquivo))
                Consulta("Delete From Etiqueta Where EtiquetaNr=@p0", etiqueta)
            End Try
        End Using
    End Sub

    ''' <summary>Invoices the orders in FATVendas (validate and transmit) and closes it.</summary>
    Private Sub Fatura(ParamArray pedidos() As Decimal)
        ' Add, validate and transmit; each step must be silent. Tests call it when invoicing is
        ' only their setup.
        Using f = AbreFaturamento()
            For Each nr In pedidos : Assert.Empty(Adiciona(f, nr)) : Next
            Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
            Assert.Empty(Mensagens(Sub() Chama(f, "FaturaClick", f.Controls("cmdFaturar"))))
        End Using
    End Sub

    ''' <summary>GestaoNF searching the company's sales documents (the prompt about orders without receivables answered No).</summary>
    Private Function AbreGestao() As Form
        ' The screen asks about orders without receivables when it is shown; Mensagens answers No.
        Dim g As New AGE.GestaoNF
        Mensagens(Sub() g.Show(MainWindow()), DialogResult.No)
        ' A search for company 1 fills FGrade. Find searches nested controls, because GestaoNF's
        ' controls are inside containers.
        Campo(g, "PVendaNr", "1")
        Assert.Empty(Mensagens(Sub() Chama(g, "GetPesquisa", g.Controls.Find("cmdPesquisar", True)(0))))
        Return g
    End Function

    ''' <summary>The control seen at the middle of c: the topmost visible child of its parent there.</summary>
    Private Function NoTopo(c As Control) As Control
        ' The point is the middle of c in its parent's coordinates, using integer halves. For
        ' example, Left 10, Width 200, Top 20, Height 100 gives (110, 70). Invisible children are
        ' skipped, so a panel hidden behind another visible control fails Assert.Same.
        Return c.Parent.GetChildAtPoint(New Drawing.Point(c.Left + c.Width \ 2, c.Top + c.Height \ 2), GetChildAtPointSkip.Invisible)
    End Function

    ''' <summary>Makes the order's document the current and only selected row of the search.</summary>
    Private Function Seleciona(g As Form, nr As Decimal) As DataGridViewRow
        Dim grade = CType(g.Controls.Find("FGrade", True)(0), DataGridView)
        ' Single throws unless exactly one series-9 row has the order number.
        Dim r = grade.Rows.Cast(Of DataGridViewRow).Single(Function(x) CDec(x.Cells("PedidoNr").Value) = nr AndAlso CInt(x.Cells("Serie").Value) = 9)
        ' CurrentCell is set first, because moving it can change the selection. ClearSelection
        ' then drops every other row before this one is selected.
        grade.CurrentCell = r.Cells("ComprovanteNr")
        grade.ClearSelection()
        r.Selected = True
        Return r
    End Function

    ''' <summary>
    ''' Two notes are invoiced. The first is cancelled and its receivables are marked cancelled. The
    ''' second receives a correction letter, its DANFE and correction are printed, and it is mailed.
    ''' The first is then queried at the authority, and the search's report is checked.
    ''' </summary>
    <Fact>
    Sub GestaoNFCancelaUmaNotaEEnviaCartaDeCorrecaoDaOutra()
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 50D))
            Dim p2 = c.Pedido(c.ClienteYB, (c.Produtos(1), 3, 20D))
            Fatura(p1, p2)
            Using g = AbreGestao()
                Seleciona(g, p1)
                Dim cancela = g.Controls.Find("NFeCancelar", True)(0)
                ' Cancelar opens the NFeCancelar panel. The two asserts below check that it is
                ' visible and on top of the screen.
                Assert.Empty(Mensagens(Sub() Chama(g, "ICancelar", g.Controls.Find("Cancelar", True)(0))))
                Assert.True(cancela.Visible)
                Assert.Same(cancela, NoTopo(cancela))
                cancela.Controls("Motivo").Text = "Cliente desistiu da compra"
                ' The authority registers the cancellation event, and this is the message shown.
                Assert.Equal({"Evento registrado e vinculado ao documento"}, Mensagens(Sub() Chama(g, "AddCancelar", cancela.Controls("OKCancelar"))))
                ' Status 101 is the cancelled note.
                Assert.Equal(101, CInt(Consulta("Select ComprovanteStatus From PedidoVenda Where Serie=9 And PedidoNr=@p0", p1)))
                ' Min over the receivables is 1 only when every receivable of the order has
                ' Cancelado = 1.
                Assert.Equal(1, CInt(Consulta("Select Min(Cancelado) From Receber Where PedidoSerie='9' And PedidoNr=@p0", p1)))
                Dim r2 = Seleciona(g, p2)
                Dim carta = g.Controls.Find("CartaCorrecao", True)(0)
                ' CC-e opens the correction panel. Its sequence 1 shows that this note has no
                ' correction yet.
                Assert.Empty(Mensagens(Sub() Chama(g, "ICCe", g.Controls.Find("CCe", True)(0))))
                Assert.Same(carta, NoTopo(carta))
                Assert.Equal("1", carta.Controls("Sequencia").Text)
                carta.Controls("Justifica").Text = "Corrige o endereço de entrega"
                Assert.Equal({"Evento registrado e vinculado ao documento"}, Mensagens(Sub() Chama(g, "AddCCe", carta.Controls("OKCCe"))))
                ' The event row is found through the document number that the order holds.
                Assert.Equal("Corrige o endereço de entrega", Consulta("Select Texto From NFEventos Where PVendaNr=1 And Evento='teCCe' And ComprovanteNr=(Select ComprovanteNr From PedidoVenda Where Serie=9 And PedidoNr=@p0)", p2))
                ' The grid row itself shows the correction count, without a new search.
                Assert.Equal(1, CInt(r2.Cells("CCe").Value))
                ' The DANFE and the CC-e of the second note as PDF; its e-mail with the XML.
                Assert.True(Chama(g, "IDANFE"))
                ' 110110 is the CC-e event code of the NF-e standard. The correction's PDF carries
                ' it in its name, as asserted below.
                Assert.True(Chama(g, "EventoPrint", 110110, ".cc."))
                Dim chave2 = ChaveDe(p2)
                Assert.Single(Directory.GetFiles(c.Pasta, chave2 & "-nfe.pdf", SearchOption.AllDirectories))
                Assert.Single(Directory.GetFiles(c.Pasta, chave2 & "-110110-evento.pdf", SearchOption.AllDirectories))
                ' Only the second note is selected, so one mail is sent.
                Assert.Equal({"1 E-Mail(s) enviado(s)."}, Mensagens(Sub() Chama(g, "EDANFE", g.Controls.Find("EMail", True)(0))))
                ' The authority's answer for the cancelled key.
                Seleciona(g, p1)
                ' The query for the cancelled key updates the order's status.
                Assert.Equal({"Pedido atualizado com o Status Cancelado"}, Mensagens(Sub() Chama(g, "ConsultaSefaz", g.Controls.Find("Consulta", True)(0))))
                ' The search's report: its documents.
                Assert.Equal({CType(g.Controls.Find("FGrade", True)(0), DataGridView).Rows.Count}, Relatorio(Sub() Chama(g, "ShowReport", g.Controls.Find("cmdReport", True)(0))))
            End Using
        End Using
    End Sub

    ''' <summary>The correction panel opened for one note checks its sequence against that note, not the row clicked meanwhile.</summary>
    <Fact>
    Sub GestaoNFCartaDeCorrecaoValeParaANotaDoPainelMesmoComOutraLinhaSelecionada()
        ' Checks that the correction panel keeps the note it was opened for, even when another row
        ' is clicked before sending.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 50D))
            Dim p2 = c.Pedido(c.ClienteYB, (c.Produtos(1), 3, 20D))
            Fatura(p1, p2)
            Using g = AbreGestao()
                Dim carta = g.Controls.Find("CartaCorrecao", True)(0)
                ' Selects the note, opens the correction panel for it and types the text. This is
                ' done once for each note.
                Dim abre = Sub(nr As Decimal, texto As String)
                               Seleciona(g, nr)
                               Assert.Empty(Mensagens(Sub() Chama(g, "ICCe", g.Controls.Find("CCe", True)(0))))
                               carta.Controls("Justifica").Text = texto
                           End Sub
                ' The second note gets correction 1 first.
                abre(p2, "Corrige o endereço de entrega")
                Assert.Equal({"Evento registrado e vinculado ao documento"}, Mensagens(Sub() Chama(g, "AddCCe", carta.Controls("OKCCe"))))
                abre(p1, "Corrige a quantidade de volumes")
                ' The panel opened for the first note shows sequence 1, because that note has no
                ' correction yet.
                Assert.Equal("1", carta.Controls("Sequencia").Text)
                ' The user clicks the other note, which already has correction 1, and then sends.
                Seleciona(g, p2)
                ' Sent while the second note is selected; it must still register for the first
                ' note, as the query below shows.
                Assert.Equal({"Evento registrado e vinculado ao documento"}, Mensagens(Sub() Chama(g, "AddCCe", carta.Controls("OKCCe"))))
                Assert.Equal("Corrige a quantidade de volumes", Consulta("Select Texto From NFEventos Where PVendaNr=1 And Evento='teCCe' And ComprovanteNr=(Select ComprovanteNr From PedidoVenda Where Serie=9 And PedidoNr=@p0)", p1))
            End Using
        End Using
    End Sub

    ''' <summary>GestaoNF's Filtrar on the customer's cell, the name with an apostrophe: the search keeps its document.</summary>
    <Fact>
    Sub GestaoNFFiltraPeloClienteComApostrofo()
        ' Checks that GestaoNF's Filtrar on a customer name containing an apostrophe still keeps
        ' that customer's document.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p = c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 50D))
            ' The apostrophe is the case under test.
            Dim nome = "Padaria D'Ávila " & c.Tag
            Consulta("Update Colaborador Set Colaborador=@p0 Where ColaboradorNr=@p1", nome, c.ClienteYA)
            ' Marks the order as an authorized document (status 100, number 900000 plus the order
            ' number) without transmitting it, so the search lists it.
            Consulta("Update PedidoVenda Set ComprovanteSerie=9, ComprovanteNr=@p1, ComprovanteDT=GetDate(), ComprovanteStatus=100 Where Serie=9 And PedidoNr=@p0", p, 900000 + p)
            Using g = AbreGestao()
                Dim grade = CType(g.Controls.Find("FGrade", True)(0), DataGridView)
                ' Filtrar takes its value from the current cell, here the customer's name.
                grade.CurrentCell = Seleciona(g, p).Cells("Colaborador")
                Assert.Empty(Mensagens(Sub() Chama(g, "FilterTable", g.Controls.Find("Filtrar", True)(0))))
                ' Distinct must give just the name: every row left has it, and at least one row is
                ' left.
                Assert.Equal({nome}, grade.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("Colaborador").Value.ToString).Distinct)
            End Using
        End Using
    End Sub

    ''' <summary>Presses GestaoNF's Imprimir and clicks the item of the menu it opens.</summary>
    Private Sub Imprime(g As Form, item As String)
        ' Imprimir shows the print menu.
        Chama(g, "ShowPrint", g.Controls.Find("Imprimir", True)(0))
        ' The menu is shown on its own, as no form's child: Mono's ToolStripManager holds every ToolStrip made.
        Dim todas = CType(GetType(ToolStripManager).GetField("toolstrips", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing), List(Of WeakReference))
        ' Last picks the newest visible menuPrint, the one just opened.
        Dim menu = todas.Select(Function(w) TryCast(w.Target, ContextMenuStrip)).Last(Function(m) m IsNot Nothing AndAlso m.Name = "menuPrint" AndAlso m.Visible)
        ' Single requires exactly one item with that text. PerformClick runs its handler as a
        ' click would.
        menu.Items.Cast(Of ToolStripItem).Single(Function(i) i.Text = item).PerformClick()
        menu.Close()
    End Sub

    ''' <summary>GestaoNF with the XML kept on disk (SalvarBDNFe 0) in the folders as the seed sets them ("DFe\NFe\"):
    ''' two authorised notes each have their DANFE printed through Imprimir → DANFE, and both are mailed.</summary>
    <Fact>
    Sub GestaoNFImprimeEEnviaDANFEsComXMLNaPastaDFeDaCarga()
        ' GestaoNF with the XML kept on disk and the relative seed folders. Each of two authorized
        ' notes has its DANFE printed from the menu, and then both notes are mailed together.
        Assert.True(Login("admin", "admin"))
        ' The stored SalvarBDNFe value is kept so the Finally can put it back. The folder columns
        ' are restored by the fixture.
        Dim saida = Path.Combine(Application.StartupPath, "DFe", "NFe"), bd = Consulta("Select SalvarBDNFe From DocsEConfig")
        Using c As New Cenario
            Try
                ' SalvarBDNFe 0 makes the DANFE read its XML from the files, not from the
                ' database.
                Consulta("Update DocsEConfig Set PastaSaidaNFe=N'DFe\NFe\', PastaEntradaNFe=N'DFe\NFeEntrada\', LogPathNFe=N'DFe\Log\', SalvarBDNFe=0")
                Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 50D)), p2 = c.Pedido(c.ClienteYB, (c.Produtos(1), 3, 20D))
                Fatura(p1, p2)
                Using g = AbreGestao()
                    For Each nr In {p1, p2}
                        Seleciona(g, nr)
                        ' Each DANFE is printed with only its own note selected.
                        Assert.Empty(Mensagens(Sub() Imprime(g, "DANFE")))
                        ' The relative folder resolves under the program folder.
                        Assert.Single(Directory.GetFiles(saida, ChaveDe(nr) & "-nfe.pdf", SearchOption.AllDirectories))
                    Next
                    ' Seleciona clears the selection each time, so the first row is selected again
                    ' by hand. Both notes are then selected, with the second as the current row.
                    Dim r1 = Seleciona(g, p1)
                    Seleciona(g, p2)
                    r1.Selected = True
                    ' One message counts both mails.
                    Assert.Equal({"2 E-Mail(s) enviado(s)."}, Mensagens(Sub() Chama(g, "EDANFE", g.Controls.Find("EMail", True)(0))))
                End Using
            Finally
                ' Runs before Dispose restores the folders and deletes the files.
                Consulta("Update DocsEConfig Set SalvarBDNFe=@p0", bd)
                If Directory.Exists(saida) Then Directory.Delete(saida, True)
            End Try
        End Using
    End Sub

    <Fact>
    Sub InutilizaSeqNFeInutilizaFaixaERecusaFaixaComNotaAutorizada()
        ' One note is invoiced. The numbers after it are voided, and a range that holds it is
        ' refused.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(1), 1, 30D))
            Fatura(p1)
            ' The number the authority authorized for this note.
            Dim nf = CInt(Consulta("Select ComprovanteNr From PedidoVenda Where Serie=9 And PedidoNr=@p0", p1))
            Using f As New AGE.InutilizaSeqNFe
                f.Show(MainWindow())
                Assert.Empty(Campo(f, "PVendaNr", "1"))
                ' Sets series 1 and the range. The justification ends with Tag so that Dispose
                ' deletes the voided range.
                Dim faixa = Sub(ini As Integer, fim As Integer)
                                f.Controls("Serie").Text = "1" : f.Controls("NumIni").Text = ini.ToString : f.Controls("NumFim").Text = fim.ToString
                                f.Controls("Justificativa").Text = "Numeração pulada " & c.Tag
                            End Sub
                ' The three numbers after the authorized note are unused.
                faixa(nf + 1, nf + 3)
                ' The authority's answer to an accepted voiding is the only message.
                Assert.Equal({"Inutilização de número homologado"}, Mensagens(Sub() Chama(f, "InsDoc", f.Controls("cmdInutilizar"))))
                Assert.Equal(1, CType(f.Controls("dgDados"), DataGridView).Rows.Count)
                ' The range is recorded with its end number.
                Assert.Equal(nf + 3, CInt(Consulta("Select NumFim From NFEInutilizada Where PVendaNr=1 And Serie=1 And NumIni=@p0", nf + 1)))
                ' The XML is stored compressed. Once decompressed, it carries the range's end in
                ' nNFFin.
                Assert.Contains("<nNFFin>" & (nf + 3) & "</nNFFin>", AGE.AGECompress.StringCompressor.DecompressString(Consulta("Select XML From NFEInutilizada Where PVendaNr=1 And Serie=1 And NumIni=@p0", nf + 1)))
                ' A range holding the authorized note is refused by the authority and not recorded.
                faixa(nf, nf)
                ' A range that holds the authorized number is rejected, and the authority's
                ' rejection is shown.
                Assert.Equal({"Rejeição: Um número da faixa já foi utilizado"}, Mensagens(Sub() Chama(f, "InsDoc", f.Controls("cmdInutilizar"))))
                ' Nothing is recorded for the rejected range.
                Assert.Equal(0, CInt(Consulta("Select Count(*) From NFEInutilizada Where PVendaNr=1 And Serie=1 And NumIni=@p0", nf)))
            End Using
        End Using
    End Sub

    <Fact>
    Sub ConsultaDFeBaixaAsNotasEmitidasParaAEmpresaManifestaCadaUmaEImprime()
        ' Checks ConsultaDFe: with no download folder the screen closes. Then the company takes on
        ' the customer's CNPJ, downloads its notes, acknowledges each one, downloads XML and
        ' DANFE, and deletes a later note it did not acknowledge.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Without the folder of the downloaded XML the screen says so and closes, and the session goes on.
            Consulta("Update DocsEConfig Set PastaEntradaNFe=''")
            ' Showing the screen with no download folder gives one message and disposes it.
            Using f As New AGE.ConsultaDFe
                Assert.Equal({"Pasta download de XML da NFe não definida."}, Mensagens(Sub() f.Show(MainWindow())))
                Assert.True(f.IsDisposed)
            End Using
            ' Sets the download folder back to this run's Entrada folder.
            Consulta("Update DocsEConfig Set PastaEntradaNFe=@p0", Path.Combine(c.Pasta, "Entrada"))
            ' All three orders go to the YA customer; p3 is invoiced later, while the screen is
            ' open.
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(1), 2, 15D)), p2 = c.Pedido(c.ClienteYA, (c.Produtos(1), 1, 20D))
            Dim p3 = c.Pedido(c.ClienteYA, (c.Produtos(1), 3, 10D))
            Fatura(p1, p2)
            Dim chaves = {ChaveDe(p1), ChaveDe(p2)}
            ' The customer's company reads what the authority holds for its CNPJ, from NSU 0.
            Consulta("Update PVenda Set CNPJCPF=(Select CNPJCPF From Colaborador Where ColaboradorNr=@p0) Where PVendaNr=1", c.ClienteYA)
            ' The NSU counter and the current directory are saved and restored in the Finally,
            ' whatever the steps below change.
            Dim nsu = Consulta("Select Contador From Contadores Where PVendaNr=1 And Doc='NSU'"), pasta = Environment.CurrentDirectory
            Try
                Using f As New AGE.ConsultaDFe
                    f.Show(MainWindow())
                    Assert.Empty(Campo(f, "PVendaNr", "1"))
                    ' Search from NSU 0, so every note the authority holds for the CNPJ is
                    ' returned.
                    f.Controls("NSU").Text = "0"
                    Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", f.Controls("cmdPesquisar"))))
                    Dim g = CType(f.Controls("dgDados"), DataGridView)
                    ' The grid must show exactly the two invoiced keys; both sides are sorted,
                    ' because row order is not fixed.
                    Assert.Equal(chaves.OrderBy(Function(x) x), g.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("ComprovanteChave").Value.ToString).OrderBy(Function(x) x))
                    ' The first note's value: 2 × 15,00 = 30,00 of product B, which has no IPI.
                    Assert.Equal(30D, CDec(Consulta("Select ValorNF From NFEntrada Where PVendaNr=1 And ComprovanteChave=@p0", chaves(0))))
                    ' Each note manifested on its own, one after the other in the same session.
                    For Each ch In chaves
                        ' Selects only this note's row and makes it current before it is
                        ' acknowledged.
                        Dim r = g.Rows.Cast(Of DataGridViewRow).Single(Function(x) x.Cells("ComprovanteChave").Value.ToString = ch)
                        g.ClearSelection()
                        g.CurrentCell = r.Cells("ComprovanteNr") : r.Selected = True
                        ' Event 2 shows as "Ciência da Emissão" once the field is left.
                        Campo(f, "EventoNr", "2")
                        Assert.Equal("Ciência da Emissão", f.Controls("Evento").Text)
                        Assert.Empty(Mensagens(Sub() Chama(f, "Manifestar", f.Controls("cmdManifestar"))))
                        ' Manifesto 2 and status 135 show that the event was registered for this
                        ' note.
                        Assert.Equal("2 135", Consulta("Select Concat(Manifesto, ' ', Status) From NFEntrada Where ComprovanteChave=@p0", ch))
                    Next
                    ' The message reports one DANFE downloaded; the XML checked next is the second
                    ' key's.
                    Assert.Equal({"1, DANFE(s) baixado(s)"}, Mensagens(Sub() Chama(f, "Downxml", f.Controls("cmdXML"))))
                    ' The downloaded XML ends in -NFe.xml with capitals, unlike the -nfe.pdf of
                    ' printed DANFEs.
                    Assert.Single(Directory.GetFiles(Path.Combine(c.Pasta, "Entrada", "XML", "1"), chaves(1) & "-NFe.xml", SearchOption.AllDirectories))
                    Assert.Empty(Mensagens(Sub() Chama(f, "ShowDANFE", f.Controls("cmdDANFE"))))
                    Assert.Single(Directory.GetFiles(c.Pasta, chaves(1) & "-nfe.pdf", SearchOption.AllDirectories))
                    ' A later note, not manifested, is deleted with Excluir; the grid goes on with the others.
                    Fatura(p3)
                    ' The NSU is cleared before the new search that brings in the third note.
                    f.Controls("NSU").Text = ""
                    Assert.Empty(Mensagens(Sub() Chama(f, "GetPesquisa", f.Controls("cmdPesquisar"))))
                    ' Only the current cell is moved to the third note's row.
                    g.CurrentCell = g.Rows.Cast(Of DataGridViewRow).Single(Function(x) x.Cells("ComprovanteChave").Value.ToString = ChaveDe(p3)).Cells("ComprovanteNr")
                    ' Enter on the Excluir button triggers it.
                    Assert.Empty(Mensagens(Sub() Tecla(f.Controls("cmdNaoManifestar"), Keys.Enter)))
                    ' Consulta gives Nothing when no row matches, so the note has been deleted.
                    Assert.Null(Consulta("Select ComprovanteChave From NFEntrada Where ComprovanteChave=@p0", ChaveDe(p3)))
                    ' The two acknowledged notes are left in the grid.
                    Assert.Equal(chaves.OrderBy(Function(x) x), g.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("ComprovanteChave").Value.ToString).OrderBy(Function(x) x))
                End Using
            Finally
                Environment.CurrentDirectory = pasta
                ' Deletes the three downloaded entries and puts the NSU counter back to its saved
                ' value.
                Consulta("Delete From NFEntrada Where ComprovanteChave In (@p0, @p1, @p3); Update Contadores Set Contador=@p2 Where PVendaNr=1 And Doc='NSU'", chaves(0), chaves(1), nsu, ChaveDe(p3))
            End Try
        End Using
    End Sub

    ''' <summary>The message the screen shows beside the field (its ErrorProvider).</summary>
    Private Function Aviso(f As Form, campo As String) As String
        ' Reads the screen's private ErrorProvider field. GetError gives "" when the field has no
        ' message.
        Dim n = CType(f.GetType.GetField("Noticia", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), ErrorProvider)
        Return n.GetError(f.Controls(campo))
    End Function

    <Fact>
    Sub FATVendasRecusaPedidoSemCFOP()
        ' Without an interstate CFOP rule, the YB order is refused beside the order field and
        ' validation stays disabled.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' No CFOP rule for interstate sales: the order to the customer in YB has none.
            Consulta("Delete From CFOP Where OperacaoNr=@p0 And UsoNr=@p1 And DestinoNr=2", c.OperacaoNr, c.UsoNr)
            ' The order goes to the YB customer, which needs the interstate rule deleted just
            ' before.
            Dim p1 = c.Pedido(c.ClienteYB, (c.Produtos(0), 1, 10D))
            Using f = AbreFaturamento()
                ' The refusal shows no message box; it appears beside the field, read below
                ' through Aviso.
                Assert.Empty(Adiciona(f, p1))
                Assert.Equal(0, CType(f.Controls("dgdados"), DataGridView).Rows.Count)
                Assert.StartsWith("CFOP não definido.", Aviso(f, "PedidoNr"))
                Assert.Contains("Origem/Destino: Interestadual", Aviso(f, "PedidoNr"))
                ' Validar stays disabled with an empty batch.
                Assert.False(f.Controls("cmdValidar").Enabled)
            End Using
        End Using
    End Sub

    ''' <summary>FATVendas: Delete (the grid's key handling) on the middle order of three and then on the first removes
    ''' each; the one left is validated and invoiced.</summary>
    <Fact>
    Sub FATVendasDeleteTiraPedidosDoLoteEFaturaORestante()
        ' Delete on the grid removes the middle of three orders and then the first; the one left
        ' is validated and invoiced.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Three orders of 1, 2 and 3 units.
            Dim p = {c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 10D)), c.Pedido(c.ClienteYA, (c.Produtos(0), 2, 10D)), c.Pedido(c.ClienteYA, (c.Produtos(0), 3, 10D))}
            Using f = AbreFaturamento()
                For Each nr In p : Assert.Empty(Adiciona(f, nr)) : Next
                Dim g = CType(f.Controls("dgdados"), DataGridView)
                ' Deleting row 1 first leaves row 0 as the first order, so deleting row 0 next
                ' leaves only the third order.
                For Each r In {1, 0}
                    g.CurrentCell = g.Rows(r).Cells("Colaborador")
                    ' Tecla sends the key to the grid with a cell current, as the user would.
                    Assert.Empty(Mensagens(Sub() Tecla(g, Keys.Delete)))
                Next
                Assert.Equal({p(2)}, g.Rows.Cast(Of DataGridViewRow).Select(Function(r) CDec(r.Cells("PedidoNr").Value)))
                Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
                Assert.Empty(Mensagens(Sub() Chama(f, "FaturaClick", f.Controls("cmdFaturar"))))
            End Using
            ' The removed orders keep -1, never invoiced, and the one left is authorized (100).
            Assert.Equal({"-1", "-1", "100"}, p.Select(Function(nr) Consulta("Select ComprovanteStatus From PedidoVenda Where Serie=9 And PedidoNr=@p0", nr).ToString))
        End Using
    End Sub

    ''' <summary>FATVendas: Delete on the only order of the batch, and F3 with an order loaded, clear the screen; a new
    ''' batch then starts in the same window (the company is found for the user and the order loads again).</summary>
    <Fact>
    Sub FATVendasDeleteNoUnicoPedidoEF3LimpamATelaParaUmNovoLote()
        ' Delete on the only order, and F3 with an order loaded, each empty the screen; the same
        ' window then starts a new batch.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p = c.Pedido(c.ClienteYA, (c.Produtos(0), 1, 10D))
            ' Each key runs in a fresh window.
            For Each k In {Keys.Delete, Keys.F3}
                Using f = AbreFaturamento()
                    Assert.Empty(Adiciona(f, p))
                    Dim g = CType(f.Controls("dgdados"), DataGridView)
                    g.CurrentCell = g.Rows(0).Cells("Colaborador")
                    Assert.Empty(Mensagens(Sub() Tecla(g, k)))
                    Assert.Equal(0, g.Rows.Count)
                    ' The document type is cleared as well, so Inicia must type it again.
                    Assert.Equal("", f.Controls("Comprovantex").Text)
                    ' The same window must accept the header again and load the same order.
                    Inicia(f)
                    Assert.Empty(Adiciona(f, p))
                    Assert.Equal(1, g.Rows.Count)
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Sub FATVendasMontaOsGruposDaNFeComICMSSTIPIETotais()
        ' Product B is put under ICMS ST in YA. The test validates a mixed order and reads its XML
        ' to check ICMS, IPI, ST, totals and the access key's check digit.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Product B under ST in YA (MVA 40%): its rule gives CST 10.
            Dim ncmB = Consulta("Select IPICodigo From Produto Where ProdutoNr=@p0", c.Produtos(1))
            ' MVA 40% for product B's NCM on sales from YA to YA, under CRT 3.
            Consulta("Insert Into ICMSIncentivos (CRTNr, UFR, IPICodigo, UFA, MVA) Values (3, 'YA', @p0, 'YA', 40)", ncmB)
            ' A second intrastate rule with RST 1: Grupo 5 and Codigo 405 give CFOP 5405, with
            ' ICMS CST 10 and ST applied. Dispose deletes it together with the fixture's rules.
            Consulta("Insert Into CFOP (MovimentoNr, CRTRNr, CRTANr, OperacaoNr, UsoNr, DestinoNr, FabricadoPor, RST, Grupo, Codigo, CSTICMS, CSTIPI, CSTPIS, CSTCOFINS, DTICMS, DTIPI, DTST, DTPIS, DTCOFINS, APIS, ACOFINS) " &
                     "Values (1, -1, -1, @p0, @p1, 1, -1, 1, 5, '405', '10', '50', '01', '01', 1, 1, 1, 1, 1, 1.65, 7.6)", c.OperacaoNr, c.UsoNr)
            Try
                ' Item 1: 10 × 10,00 = 100,00 of A. Item 2: 5 × 20,00 = 100,00 of B.
                Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(0), 10, 10D), (c.Produtos(1), 5, 20D))
                Using f = AbreFaturamento()
                    Assert.Empty(Adiciona(f, p1))
                    Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
                End Using
                Dim ns As XNamespace = "http://www.portalfiscal.inf.br/nfe"
                ' Validation writes the pre-note named by the order number somewhere under the run
                ' folder.
                Dim nfe = XElement.Load(Directory.GetFiles(c.Pasta, p1.ToString & ".xml", SearchOption.AllDirectories).Single)
                ' The items in the order they appear in the XML, the same as the order's items.
                Dim det = nfe.Descendants(ns + "det").ToList
                ' Item 1: 100,00 taxed in full (CST 00, 18%) with 5% IPI.
                Dim icms1 = det(0).Element(ns + "imposto").Element(ns + "ICMS").Element(ns + "ICMS00")
                ' 18% of 100,00 is 18,00.
                Assert.Equal({"18.00", "18.00"}, {icms1.Element(ns + "pICMS").Value, icms1.Element(ns + "vICMS").Value})
                Dim ipi1 = det(0).Descendants(ns + "IPITrib").Single
                ' IPI base 100,00 at 5% gives 5,00; product B's line has no IPI value.
                Assert.Equal({"100.00", "5.00", "5.00"}, {ipi1.Element(ns + "vBC").Value, ipi1.Element(ns + "pIPI").Value, ipi1.Element(ns + "vIPI").Value})
                ' Item 2: 100,00 under ST (CST 10): base 140,00 at 18% = 25,20 less the own 18,00.
                Dim icms2 = det(1).Element(ns + "imposto").Element(ns + "ICMS").Element(ns + "ICMS10")
                ' The ST rule's CFOP, 5405.
                Assert.Equal("5405", det(1).Element(ns + "prod").Element(ns + "CFOP").Value)
                ' MVA 40%, ST base 140,00 and ST value 7,20.
                Assert.Equal({"40.00", "140.00", "7.20"}, {icms2.Element(ns + "pMVAST").Value, icms2.Element(ns + "vBCST").Value, icms2.Element(ns + "vICMSST").Value})
                Dim tot = nfe.Descendants(ns + "ICMSTot").Single
                ' vICMS 36,00 is 18,00 for each item. vNF = 200,00 + 7,20 ST + 5,00 IPI = 212,20.
                Assert.Equal({"200.00", "36.00", "7.20", "5.00", "212.20"}, {"vProd", "vICMS", "vST", "vIPI", "vNF"}.Select(Function(n) tot.Element(ns + n).Value))
                ' The key: its 43 digits give the check digit (module 11, weights 2 to 9 from the right).
                Dim chave = ChaveDe(p1), soma = 0
                ' i counts from the rightmost of the 43 digits, and the weight is 2 + i Mod 8,
                ' cycling 2 to 9. Digit 42 gets 2, digit 35 gets 9 and digit 34 gets 2 again.
                For i = 0 To 42 : soma += CInt(chave(42 - i).ToString) * (2 + i Mod 8) : Next
                ' With r = soma Mod 11, the check digit is 11 − r, or 0 when that is 10 or 11. For
                ' example, soma 105 gives r = 6 and digit 5; soma 100 gives r = 1, then 10, so
                ' digit 0.
                Assert.Equal(If(11 - soma Mod 11 >= 10, 0, 11 - soma Mod 11), CInt(chave(43).ToString))
                ' The infNFe Id is "NFe" followed by the 44-digit key.
                Assert.Equal("NFe" & chave, nfe.Element(ns + "infNFe").Attribute("Id").Value)
            Finally
                ' The MVA row is not deleted by Dispose, so it is removed here.
                Consulta("Delete From ICMSIncentivos Where IPICodigo=@p0", ncmB)
            End Try
        End Using
    End Sub

    ''' <summary>FATVendas on an order invoiced by product line (FATLinha) whose items carry a customer's order
    ''' number with an apostrophe: it validates, the two items of the line in one NF-e item.</summary>
    <Fact>
    Sub FATVendasAgrupaPorLinhaComApostrofoNoPedidoDoCliente()
        ' An order invoiced by product line, whose items carry a customer order number with an
        ' apostrophe, validates into a single NF-e item.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' Two items of the same product: 10 and 5 units at 10,00, 150,00 together.
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(0), 10, 10D), (c.Produtos(0), 5, 10D))
            ' Inside the SQL literal the doubled quote stores one apostrophe: OC D'Avila.
            Consulta("Update PedidoVenda Set FATLinha=1 Where Serie=9 And PedidoNr=@p0; Update PedidoVItem Set PedidoCliente=N'OC D''Avila' Where Serie=9 And PedidoNr=@p0", p1)
            Using f = AbreFaturamento()
                Assert.Empty(Adiciona(f, p1))
                Assert.Empty(Mensagens(Sub() Chama(f, "ValidarClick", f.Controls("cmdValidar"))))
            End Using
            Dim ns As XNamespace = "http://www.portalfiscal.inf.br/nfe"
            Dim nfe = XElement.Load(Directory.GetFiles(c.Pasta, p1.ToString & ".xml", SearchOption.AllDirectories).Single)
            ' Single shows the two items became one det, with vProd 150,00.
            Assert.Equal("150.00", nfe.Descendants(ns + "det").Single.Element(ns + "prod").Element(ns + "vProd").Value)
        End Using
    End Sub

    <Fact>
    Sub SEFAZRecusaNumeroJaAutorizadoECancelamentoDeChaveDesconhecida()
        ' A number already authorized is refused as a duplicate and creates no receivables.
        ' Cancelling a key the authority does not hold is refused and leaves the status alone.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p1 = c.Pedido(c.ClienteYA, (c.Produtos(1), 1, 40D))
            Dim p2 = c.Pedido(c.ClienteYA, (c.Produtos(1), 2, 40D))
            Fatura(p1)
            ' The counter handed out again the number just authorized: the authority refuses it.
            Dim nf = CDec(Consulta("Select ComprovanteNr From PedidoVenda Where Serie=9 And PedidoNr=@p0", p1))
            ' The counter is read first so the Finally can restore it.
            Dim proximo = CDec(Consulta("Select Contador From Contadores Where PVendaNr=1 And Doc='nfe' And Serie=1"))
            Consulta("Update Contadores Set Contador=@p0 Where PVendaNr=1 And Doc='nfe' And Serie=1", nf)
            Try
                Fatura(p2)
                ' The refused note keeps status 0 and the rejection text.
                Assert.Equal("0 Rejeição: Duplicidade de NF-e", Consulta("Select Concat(ComprovanteStatus, ' ', MsgStatus) From PedidoVenda Where Serie=9 And PedidoNr=@p0", p2))
                ' A refused note creates no receivables.
                Assert.Equal(0, CInt(Consulta("Select Count(*) From Receber Where PedidoSerie='9' And PedidoNr=@p0", p2)))
            Finally
                ' Runs even when the asserts fail, so later notes do not reuse the number.
                Consulta("Update Contadores Set Contador=@p0 Where PVendaNr=1 And Doc='nfe' And Serie=1", proximo)
            End Try
            ' A note whose key the authority does not hold cannot be cancelled.
            Dim chave = ChaveDe(p1)
            ' Replaces the key's 35th character with "9". The length stays 44, but the key is one
            ' the authority never received.
            Consulta("Update PedidoVenda Set ComprovanteChave=@p0 Where Serie=9 And PedidoNr=@p1", chave.Substring(0, 34) & "9" & chave.Substring(35), p1)
            Using g = AbreGestao()
                Seleciona(g, p1)
                ' Only the panel is opened here; its messages are not checked.
                Chama(g, "ICancelar", g.Controls.Find("Cancelar", True)(0))
                Dim cancela = g.Controls.Find("NFeCancelar", True)(0)
                cancela.Controls("Motivo").Text = "Cliente desistiu da compra"
                Assert.Equal({"Rejeição: Documento não consta na base de dados da SEFAZ"}, Mensagens(Sub() Chama(g, "AddCancelar", cancela.Controls("OKCancelar"))))
                ' The note stays authorized (100) after the refusal.
                Assert.Equal(100, CInt(Consulta("Select ComprovanteStatus From PedidoVenda Where Serie=9 And PedidoNr=@p0", p1)))
            End Using
        End Using
    End Sub
    ''' <summary>An old-style field (FormControls): focused, typed and left with Enter; returns the messages shown.</summary>
    Private Function Sai(f As Form, nome As String, valor As String) As List(Of String)
        ' Sets ActiveControl, the text and the key. SelectNextControl then leaves the field the
        ' way Enter would.
        Dim c = f.Controls(nome)
        f.ActiveControl = c
        c.Text = valor
        ' The field's leave handling reads the pressed key from Mula.key. It is reset to 0 in the
        ' Finally, so later code does not see a stale Enter.
        AGE.AGEDeclares.Mula.key = Keys.Enter
        Try
            ' The arguments mean: forward, Tab-stop controls only, nested controls included, and
            ' wrap around at the end.
            Return Mensagens(Sub() f.SelectNextControl(c, True, True, False, True))
        Finally
            AGE.AGEDeclares.Mula.key = 0
        End Try
    End Function

    <Fact>
    Sub ConfigDFeMostraAsPastasDerivaXMLEWSDaSaidaRecusaPastaInexistenteEGrava()
        ' Checks that ConfigDFe shows the stored folders, derives the XML and web-service folders
        ' from the output folder, refuses a folder that does not exist, and saves with F5.
        Assert.True(Login("admin", "admin"))
        ' A snapshot of the configuration: it is compared with what is saved and restored in the
        ' Finally.
        Dim antes = DBSQL.Funcs.DTReturn(Nothing, "Select * From DocsEConfig", Nothing).Rows(0)
        ' A real folder under the temp path, so the check for an existing folder accepts it.
        Dim pasta = Path.Combine(Path.GetTempPath(), "fiscaldoc-cfg-" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(pasta)
        Try
            Using f As New AGE.ConfigDFe
                f.Show(MainWindow())
                Assert.Equal(antes("PastaSaidaNFe").ToString, f.Controls("PastaSaidaNFe").Text)
                ' The XML folder shown is the output folder plus "XML\".
                Assert.Equal(antes("PastaSaidaNFe").ToString & "XML\", f.Controls("XMLNFe").Text)
                Assert.Equal(CInt(antes("TentativasNFe")).ToString, f.Controls("TentativasNFe").Text)
                ' The checkbox mirrors SalvarBDNFe.
                Assert.Equal(CInt(antes("SalvarBDNFe")) <> 0, CType(f.Controls("SalvarBDNFe"), CheckBox).Checked)
                ' A folder that does not exist is refused and the field keeps what it had.
                Assert.Equal({"Pasta não encontrada."}, Sai(f, "PastaSaidaNFe", Path.Combine(pasta, "nenhuma")))
                ' The refused value does not stay in the field.
                Assert.Equal(antes("PastaSaidaNFe").ToString, f.Controls("PastaSaidaNFe").Text)
                ' The output folder gives the XML and web-service folders, with one trailing separator.
                Assert.Empty(Sai(f, "PastaSaidaNFe", pasta & "\\"))
                ' VB strings have no escapes, so pasta & "\\" ends in two backslashes; the screen
                ' keeps just one.
                Assert.Equal(pasta & "\", f.Controls("PastaSaidaNFe").Text)
                Assert.Equal(pasta & "\XML\", f.Controls("XMLNFe").Text)
                Assert.Equal(pasta & "\WS\", f.Controls("WSNFe").Text)
                ' Typed without a trailing separator; the WS folder below still gets one.
                Assert.Empty(Sai(f, "PastaSaidaMDFe", pasta))
                Assert.Equal(pasta & "\WS\", f.Controls("WSMDFe").Text)
                Sai(f, "TentativasNFe", "7")
                ' The checkbox is flipped so the save is visible whatever the stored value was.
                CType(f.Controls("SalvarArqNFe"), CheckBox).Checked = Not CType(f.Controls("SalvarArqNFe"), CheckBox).Checked
                Dim arq = CType(f.Controls("SalvarArqNFe"), CheckBox).Checked
                ' F5 goes through the screen's key handler, which saves.
                Assert.Equal({"Configurações gravadas com sucesso."}, Mensagens(Sub() Chama(f, "TeclasAcao", Keys.F5)))
                Dim depois = DBSQL.Funcs.DTReturn(Nothing, "Select * From DocsEConfig", Nothing)
                ' Saving updates the single row and adds none.
                Assert.Equal(1, depois.Rows.Count)
                Assert.Equal(pasta & "\", depois.Rows(0)("PastaSaidaNFe").ToString)
                Assert.Equal(pasta & "\", depois.Rows(0)("PastaSaidaMDFe").ToString)
                Assert.Equal(7, CInt(depois.Rows(0)("TentativasNFe")))
                Assert.Equal(If(arq, 1, 0), CInt(depois.Rows(0)("SalvarArqNFe")))
                ' Columns that were not edited keep their values.
                Assert.Equal(antes("PastaEntradaNFe").ToString, depois.Rows(0)("PastaEntradaNFe").ToString)
                Assert.Equal(CInt(antes("PCorrecaoNFe")), CInt(depois.Rows(0)("PCorrecaoNFe")))
            End Using
        Finally
            ' Restores only the columns this test changed, with named parameters so that Nulls are
            ' written back as well.
            Using c As New SqlClient.SqlCommand("Update DocsEConfig Set PastaSaidaNFe=@p0, PastaSaidaMDFe=@p1, TentativasNFe=@p2, SalvarArqNFe=@p3", ETL.Global.SQLConnect)
                c.Parameters.AddWithValue("@p0", antes("PastaSaidaNFe")) : c.Parameters.AddWithValue("@p1", antes("PastaSaidaMDFe"))
                c.Parameters.AddWithValue("@p2", antes("TentativasNFe")) : c.Parameters.AddWithValue("@p3", antes("SalvarArqNFe"))
                c.ExecuteNonQuery()
            End Using
            Directory.Delete(pasta, True)
        End Try
    End Sub

    ''' <summary>ConfigDFe takes a relative folder under the program folder, as the engines do: the seeded DFe\NFe
    ''' typed again and another existing folder are saved with F5, a missing one is refused.</summary>
    <Fact>
    Sub ConfigDFeGravaPastasRelativasDaPastaDoProgramaERecusaInexistente()
        ' Relative folders under the program folder are accepted and saved with F5, and a missing
        ' relative folder is refused.
        Assert.True(Login("admin", "admin"))
        Dim antes = Consulta("Select PastaSaidaNFe From DocsEConfig")
        ' Both folders are created first so the check for an existing folder accepts them.
        Dim nfe = Path.Combine(Application.StartupPath, "DFe", "NFe"), outra = Path.Combine(Application.StartupPath, "DFe2")
        Directory.CreateDirectory(nfe) : Directory.CreateDirectory(Path.Combine(outra, "NFe"))
        Try
            Using f As New AGE.ConfigDFe
                f.Show(MainWindow())
                ' One path without a trailing separator and one with it.
                For Each relativa In {"DFe\NFe", "DFe2\NFe\"}
                    Assert.Empty(Sai(f, "PastaSaidaNFe", relativa))
                    Assert.Equal({"Configurações gravadas com sucesso."}, Mensagens(Sub() Tecla(f.Controls("PastaSaidaNFe"), Keys.F5)))
                    ' Both are saved with exactly one trailing backslash: "DFe\NFe" becomes
                    ' "DFe\NFe\", and "DFe2\NFe\" stays as it is.
                    Assert.Equal(relativa.TrimEnd("\"c) & "\", Consulta("Select PastaSaidaNFe From DocsEConfig"))
                Next
                ' DFe3 is never created, so it is refused.
                Assert.Equal({"Pasta não encontrada."}, Sai(f, "PastaSaidaNFe", "DFe3\NFe"))
            End Using
        Finally
            ' The folders made for the test are removed even when an assert fails.
            Consulta("Update DocsEConfig Set PastaSaidaNFe=@p0", antes)
            Directory.Delete(nfe, True) : Directory.Delete(outra, True)
        End Try
    End Sub

    <Fact>
    Sub MDFeTransmiteEncerraEReabreManifestoComUmaNFeERecusaSemCondutor()
        ' An MDF-e is built for one interstate note. It is refused without a driver, then
        ' transmitted with a seal, insurance and toll vouchers. A driver is added, the trip is
        ' closed, and the manifest is reopened by its number.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            ' The note goes to YB, the manifest's destination state.
            Dim p = c.Pedido(c.ClienteYB, (c.Produtos(0), 2, 100D))
            Fatura(p)
            ' A carrier at the company's address; it is deleted with its vehicle in the Finally.
            Dim transp = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, IERG, CodLogc) Values (@p0, N'Jurídica', '77666555000144', '555444333', (Select CodLogc From PVenda Where PVendaNr=1)); Select SCOPE_IDENTITY()", "Transportes " & c.Tag))
            ' "T" plus the Tag in upper case, seven characters; the cancellation test uses "C".
            Dim placa = "T" & c.Tag.Substring(0, 6).ToUpper
            Consulta("Insert Into Veiculos (ColaboradorNr, ChapaVeiculo, UF, Renavam, TpRod, TpCar, Tara, CapKG, CapM3) Values (@p0, @p1, 'YA', '12345678901', '03', '02', 8000, 20000, 60)", transp, placa)
            ' Empty until a number is assigned, so the Finally deletes by -1, which matches
            ' nothing.
            Dim mdfe As String = ""
            Try
                Using f As New AGE.MDFe
                    Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                    Assert.Empty(Campo(f, "PVendaNr", "1"))
                    ' Leaving the company field fills in its name.
                    Assert.NotEqual("", f.Controls("PVenda").Text)
                    Campo(f, "UFDestino", "YB")
                    ' The search lists the invoiced notes to YB; the first row must be this note.
                    Assert.Empty(Mensagens(Sub() Chama(f, "Pesquisar", f.Controls("cmdPesquisar"))))
                    Assert.Equal(ChaveDe(p), CType(f.Controls.Find("FGrade", True)(0), DataGridView).Rows(0).Cells("ComprovanteChave").Value)
                    Assert.Empty(Campo(f, "TransportadoraNr", transp.ToString))
                    Assert.Empty(Campo(f, "ChapaVeiculo", placa))
                    ' Kept as a lambda because it is transmitted twice: once without a driver,
                    ' once complete.
                    Dim transmite = Sub() Chama(f, "Transmitir", f.Controls("cmdTransmitir"))
                    Assert.Equal({"Necessário informar ao menos um condutor."}, Mensagens(transmite))
                    Dim condutores = f.Controls("dkCondutores")
                    condutores.Controls("Condutor").Text = "Motorista " & c.Tag
                    condutores.Controls("CPF").Text = "12345678909"
                    ' The add button copies the typed driver into its grid.
                    Chama(f, "InsControlsGrid", condutores.Controls("addfgCondutores"))
                    ' Its seal, cargo insurance without averbação (optional) and two toll vouchers, their values typed.
                    Dim lacres = f.Controls("dklacres"), seguros = f.Controls("dkSeguros"), pedagios = f.Controls("dkPedagios")
                    ' The seal number is the Tag after "L", so it can be checked below.
                    lacres.Controls("Lacre").Text = "L" & c.Tag
                    Chama(f, "InsControlsGrid", lacres.Controls("addfgLacres"))
                    ' The insurance is in the company's name, with no averbação number.
                    For Each v In {("CNPJCPFResp", c.CNPJ), ("xSeg", "Seguradora " & c.Tag), ("CNPJSeg", "11222333000181"), ("nApol", "AP" & c.Tag)}
                        seguros.Controls(v.Item1).Text = v.Item2
                    Next
                    Chama(f, "InsControlsGrid", seguros.Controls("addfgSeguros"))
                    ' Two vouchers with comma decimals, typed key by key. The field's KeyPress
                    ' handlers see every character, as they would when a user types.
                    For Each vale In {("VP", "35,50"), ("VQ", "12,00")}
                        For Each v In {("CNPJForn", "11222333000181"), ("CNPJCPFPg", c.CNPJ), ("nCompra", vale.Item1 & c.Tag)}
                            pedagios.Controls(v.Item1).Text = v.Item2
                        Next
                        Teclas(pedagios.Controls("vValePed"), vale.Item2)
                        Chama(f, "InsControlsGrid", pedagios.Controls("addfgPedagios"))
                    Next
                    Dim msgs = Mensagens(transmite)
                    ' One message starting "100 -"; the message list is shown if the assert fails.
                    Assert.True(msgs.Count = 1 AndAlso msgs(0).StartsWith("100 -"), String.Join("|", msgs))
                    mdfe = f.Controls("MDFeNr").Text
                    ' Status 100, one document, and a 44-character key.
                    Assert.Equal("100 1 44", Consulta("Select Concat(Status, ' ', qDocs, ' ', Len(ChaveAcesso)) From MDFe Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", mdfe))
                    ' The note's Entregue reads -1 while the manifest is open, and 1 once the trip
                    ' is closed.
                    Assert.Equal(-1, CInt(Consulta("Select Entregue From PedidoVenda Where Serie=9 And PedidoNr=@p0", p)))
                    ' The seal and the policy were saved with the manifest.
                    Assert.Equal("L" & c.Tag & " AP" & c.Tag, Consulta("Select Concat((Select Lacre From MDFeLacres Where PVendaNr=1 And Serie=1 And MDFeNr=@p0), ' ', (Select nApol From MDFeSeguro Where PVendaNr=1 And Serie=1 And MDFeNr=@p0))", mdfe))
                    Dim chave = f.Controls("dkNFe").Controls("ChaveAcesso").Text
                    ' The manifest the authority received carries the vouchers' values.
                    Dim ns As XNamespace = "http://www.portalfiscal.inf.br/mdfe"
                    ' The AGE_SEFAZ folder holds the XML the authority received, named by key,
                    ' with decimal points: 35.50 and 12.00.
                    Assert.Equal({"35.50", "12.00"}, XElement.Load(Path.Combine(Environment.GetEnvironmentVariable("AGE_SEFAZ"), chave & ".xml")).Descendants(ns + "vValePed").Select(Function(v) v.Value))
                    Assert.Empty(Mensagens(Sub() Chama(f, "Imprimir", f.Controls("cmdImprimir"))))
                    ' One PDF whose name begins with the key.
                    Assert.Single(Directory.GetFiles(c.Pasta, chave & "*.pdf", SearchOption.AllDirectories))
                    ' A second driver joins the authorized manifest (event at the authority).
                    Dim inclui = f.Controls("dkAddCondutor")
                    inclui.Controls("AddCondutor").Text = "Segundo " & c.Tag
                    inclui.Controls("AddCPF").Text = "98765432100"
                    Mensagens(Sub() Chama(f, "InsAddCondutor", inclui.Controls("cmdAddCondutor")))
                    ' Two drivers, and the highest event is 110114, the inclusion of a driver.
                    Assert.Equal("2 110114", Consulta("Select Concat((Select Count(*) From MDFeCondutor Where PVendaNr=1 And Serie=1 And MDFeNr=@p0), ' ', Max(Evento)) From MDFeEventos Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", mdfe))
                    ' The trip closed in the unloading town.
                    Dim fim = f.Controls("dkFinalizar")
                    ' The trip ends today in the YB town, code 9600001 from the fixture.
                    fim.Controls("dtFimViagem").Text = Date.Today.ToString("dd/MM/yyyy")
                    fim.Controls("MunFimViagem").Text = "Cidade " & c.Tag
                    fim.Controls("cMunFimViagem").Text = "9600001"
                    ' The Assert sits inside Mensagens so the True result of FinalizaViagem is
                    ' checked while any messages are collected.
                    Mensagens(Sub() Assert.True(Chama(f, "FinalizaViagem", fim.Controls("cmdEncerrar"))))
                    ' Status 132 and the town where the trip ended.
                    Assert.Equal("132 9600001", Consulta("Select Concat(Status, ' ', cMunFimViagem) From MDFe Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", mdfe))
                    Assert.Equal(1, CInt(Consulta("Select Entregue From PedidoVenda Where Serie=9 And PedidoNr=@p0", p)))
                    f.Close()
                End Using
                ' Consulta takes the first row, the first voucher by Item: 35,50.
                Assert.Equal(35.5D, CDec(Consulta("Select vValePed From MDFeValePedagio Where PVendaNr=1 And Serie=1 And MDFeNr=@p0 Order By Item", mdfe)))
                ' Reopened by its number, with the insurance and the voucher as saved, and closed.
                Using f As New AGE.MDFe
                    ' A new window shows the manifest loaded by its number.
                    Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                    Assert.Empty(Campo(f, "PVendaNr", "1"))
                    Assert.Empty(Campo(f, "MDFeNr", mdfe))
                    Dim seguro = CType(f.Controls.Find("fgSeguros", True)(0), DataGridView).Rows(0), pedagio = CType(f.Controls.Find("fgPedagios", True)(0), DataGridView).Rows(0)
                    ' The policy number, an empty averbação and the first voucher formatted with a
                    ' comma.
                    Assert.Equal({"AP" & c.Tag, "", "35,50"}, {seguro.Cells("nApol").FormattedValue, seguro.Cells("nAver").FormattedValue, pedagio.Cells("vValePed").FormattedValue})
                    f.Close()
                End Using
            Finally
                ' Child tables first, then MDFe itself; the -1 matches nothing when no number was
                ' assigned.
                For Each t In {"MDFeCondutor", "MDFeLacres", "MDFeSeguro", "MDFeValePedagio", "MDFeDocs", "MDFeEventos", "MDFeMunCarrega", "MDFeMunDescarga", "MDFeXML", "MDFeUnidTransp", "MDFeUnidCarga", "MDFe"}
                    Consulta("Delete From " & t & " Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", If(mdfe = "", -1, CDec(mdfe)))
                Next
                Consulta("Delete From Veiculos Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p0", transp)
            End Try
        End Using
    End Sub

    ''' <summary>An authorized manifest cancelled through its Cancelar panel is stored as cancelled (101).</summary>
    <Fact>
    Sub MDFeCanceladoFicaComStatusCancelado()
        ' An authorized manifest cancelled through its Cancelar panel is stored with status 101.
        Assert.True(Login("admin", "admin"))
        Using c As New Cenario
            Dim p = c.Pedido(c.ClienteYB, (c.Produtos(0), 1, 100D))
            Fatura(p)
            Dim transp = CInt(Consulta("Insert Into Colaborador (Colaborador, Pessoa, CNPJCPF, IERG, CodLogc) Values (@p0, N'Jurídica', '77666555000144', '555444333', (Select CodLogc From PVenda Where PVendaNr=1)); Select SCOPE_IDENTITY()", "Transportes " & c.Tag))
            ' A plate different from the one in the other MDF-e test.
            Dim placa = "C" & c.Tag.Substring(0, 6).ToUpper
            Consulta("Insert Into Veiculos (ColaboradorNr, ChapaVeiculo, UF, Renavam, TpRod, TpCar, Tara, CapKG, CapM3) Values (@p0, @p1, 'YA', '12345678901', '03', '02', 8000, 20000, 60)", transp, placa)
            Dim mdfe As String = ""
            Try
                Using f As New AGE.MDFe
                    Assert.Empty(Mensagens(Sub() f.Show(MainWindow())))
                    Assert.Empty(Campo(f, "PVendaNr", "1"))
                    Campo(f, "UFDestino", "YB")
                    Assert.Empty(Mensagens(Sub() Chama(f, "Pesquisar", f.Controls("cmdPesquisar"))))
                    Assert.Empty(Campo(f, "TransportadoraNr", transp.ToString))
                    Assert.Empty(Campo(f, "ChapaVeiculo", placa))
                    Dim condutores = f.Controls("dkCondutores")
                    condutores.Controls("Condutor").Text = "Motorista " & c.Tag
                    condutores.Controls("CPF").Text = "12345678909"
                    Chama(f, "InsControlsGrid", condutores.Controls("addfgCondutores"))
                    Dim msgs = Mensagens(Sub() Chama(f, "Transmitir", f.Controls("cmdTransmitir")))
                    Assert.True(msgs.Count = 1 AndAlso msgs(0).StartsWith("100 -"), String.Join("|", msgs))
                    mdfe = f.Controls("MDFeNr").Text
                    ' Opens the cancellation panel.
                    Chama(f, "ShowPanel", f.Controls.Find("sopCancelar", True)(0))
                    Dim cancela = f.Controls("dkCancelar")
                    cancela.Controls("Justificativa").Text = "Viagem desfeita pelo cliente"
                    ' The authority's 135 answer.
                    Assert.Equal({"135 - Evento registrado e vinculado ao documento"}, Mensagens(Sub() Chama(f, "MDFeCancela", cancela.Controls("cmdCancelar"))))
                    ' Status 101 and the last event 110111, the cancellation.
                    Assert.Equal("101 110111", Consulta("Select Concat(Status, ' ', (Select Max(Evento) From MDFeEventos Where PVendaNr=1 And Serie=1 And MDFeNr=@p0)) From MDFe Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", mdfe))
                    f.Close()
                End Using
            Finally
                ' Fewer tables than the other MDF-e test, because this manifest has no seal,
                ' insurance or vouchers.
                For Each t In {"MDFeCondutor", "MDFeDocs", "MDFeEventos", "MDFeMunCarrega", "MDFeMunDescarga", "MDFeXML", "MDFeUnidTransp", "MDFeUnidCarga", "MDFe"}
                    Consulta("Delete From " & t & " Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", If(mdfe = "", -1, CDec(mdfe)))
                Next
                Consulta("Delete From Veiculos Where ColaboradorNr=@p0; Delete From Colaborador Where ColaboradorNr=@p0", transp)
            End Try
        End Using
    End Sub

    <Fact>
    Sub GestaoMDFeEncontraOManifestoDaEmpresaERecusaPesquisaSemEmpresa()
        ' A closed manifest inserted straight into MDFe is found only once a company is given;
        ' searching without one gives a message.
        Assert.True(Login("admin", "admin"))
        ' A random number from 900001 to 999998, so manifests of other runs do not collide.
        Dim nr = 900000 + New Random().Next(1, 99999)
        ' Status 132, and a 44-character key: "9" and the number padded to 43. For example, 912345
        ' becomes "9", then 37 zeros, then 912345.
        Consulta("Insert Into MDFe (PVendaNr, Serie, MDFeNr, UFDestino, dhEmi, qDocs, qCarga, vCarga, Status, ChaveAcesso) Values (1, 1, @p0, 'YB', GetDate(), 2, 150.5, 3200, 132, @p1)", nr, "9" & nr.ToString.PadLeft(43, "0"c))
        Try
            Using f As New AGE.GestaoMDFe
                f.Show(MainWindow())
                ' A lambda, because the search is run twice: without a company and with company 1.
                Dim pesquisa = Function() Mensagens(Sub() Chama(f, "ShowPesquisa", f.Controls.Find("cmdManifestos", True)(0)))
                Assert.Equal({"Consulta Manifestos_0, não disponível."}, pesquisa())
                Campo(f, "PVendaNr", "1")
                Assert.Empty(pesquisa())
                ' Rows with no MDFeNr value are skipped before the comparison; Single requires
                ' exactly one row for this manifest.
                Dim r = CType(f.Controls.Find("dgDados", True)(0), DataGridView).Rows.Cast(Of DataGridViewRow).Single(Function(x) x.Cells("MDFeNr").Value IsNot Nothing AndAlso x.Cells("MDFeNr").Value IsNot DBNull.Value AndAlso CDec(x.Cells("MDFeNr").Value) = nr)
                ' Status 132 is shown as "Encerrado".
                Assert.Equal({"YB", "Encerrado"}, {r.Cells("UFDestino").Value.ToString, r.Cells("Situacao").Value.ToString})
                Assert.StartsWith("Manifestos - ", f.Controls.Find("HGrade", True)(0).Text)
            End Using
        Finally
            ' The inserted manifest is deleted even when an assert fails.
            Consulta("Delete From MDFe Where PVendaNr=1 And Serie=1 And MDFeNr=@p0", nr)
        End Try
    End Sub

End Class
