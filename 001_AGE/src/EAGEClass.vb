''' <summary>
''' Holds the data shapes and shared settings used across the program: settings bags for several
''' grid screens, small description-and-number pairs, SEFAZ message records, two SQL text templates,
''' grid colour and font presets, and a set of shared strings. Most types carry data only and have
''' no methods, so their rules live in the code that fills and reads them. The SQL templates contain
''' colon-delimited tokens that a caller must replace with real values before running them. Shared
''' fields are public and writable, so one assignment anywhere changes the value for every later
''' reader in the process.
''' </summary>
Public Class EAGEClass

    ''' <summary>
    ''' Settings for a search grid screen. No property has an initializer, so strings start as
    ''' Nothing, numbers as 0, and both lists as Nothing until a caller assigns a new list before
    ''' adding to it.
    ''' </summary>
    Class AGEPesquisa

        Public Property layout As String
        Public Property header As String
        Public Property fixedcol As String
        Public Property rowtotal As Integer
        Public Property callfunction As String
        Public Property novisible As String
        Public Property callpopafter As String
        Public Property editrow As Integer
        Public Property excelparam As String
        Public Property colresize As String
        Public Property report As String
        Public Property xorder As String
        Public Property grafico As Integer
        Public Property colsmsg As List(Of String)
        Public Property colspan As Integer
        Public Property comando As String
        Public Property colstotal As Integer
        Public Property callpedido As Integer
        Public Property callop As Integer
        Public Property recalc As Integer
        Public Property callpagar As Integer
        Public Property changecols As List(Of String)
        Public Property etiqueta As Integer '1 - Permite Imprimir

    End Class

    ''' <summary>
    ''' Collection-screen grid settings. Besides the common grid fields, it carries four Boolean
    ''' switches and a msg text. Like AGEPesquisa, it leaves strings and the list as Nothing until
    ''' they are set.
    ''' </summary>
    Class AGEPCobranca

        Public Property layout As String
        Public Property header As String
        Public Property fixedcol As String
        Public Property rowtotal As Integer
        Public Property callfunction As String
        Public Property novisible As String
        Public Property callpopafter As String
        Public Property fixedcaption As String
        Public Property acordo As Boolean
        Public Property baixa As Boolean
        Public Property boleto As Boolean
        Public Property protesto As Boolean
        Public Property report As String
        Public Property xorder As String
        Public Property colresize As String
        Public Property colspan As Integer
        Public Property colstotal As Integer
        Public Property excelparam As String
        Public Property comando As String
        Public Property msg As String
        Public Property changecols As List(Of String)

    End Class

    ''' <summary>
    ''' NF management grid settings. Unlike the sibling classes, every scalar here has an
    ''' initializer, so a new instance reads "", 0 and False rather than Nothing, and callers can
    ''' concatenate or compare without null checks. changecols is still Nothing.
    ''' </summary>
    Class AGEPGestaoNF

        Public Property layout As String = ""
        Public Property header As String = ""
        Public Property rowtotal As Integer = 0
        Public Property fixedcol As String = ""
        Public Property callfunction As String = ""
        Public Property callpopafter As String = ""
        Public Property novisible As String = ""
        Public Property colresize As String = ""
        Public Property colspan As Integer = 0
        Public Property colstotal As Integer = 0
        Public Property historico As Boolean = False
        Public Property recibo As Boolean = False
        Public Property cancelar As Boolean = False
        Public Property cce As Boolean = False
        Public Property imprimir As Boolean = False
        Public Property email As Boolean = False
        Public Property financeiro As Boolean = False
        Public Property excelparam As String = ""
        Public Property comando As String = ""
        ''' <summary>
        ''' Here report is a Boolean, while the other grid settings classes type it as String, so
        ''' code moved between them must convert it.
        ''' </summary>
        Public Property report As Boolean = False
        Public Property xorder As String = ""
        Public Property changecols As List(Of String)

    End Class

    ''' <summary>
    ''' Romaneio grid settings. Here novisible is a List(Of String) rather than a String as in the
    ''' other classes. Excel export is described by two ExcelExport objects instead of one
    ''' excelparam string.
    ''' </summary>
    Class AGERomaneio

        Public Property layout As String
        Public Property header As String
        Public Property fixedcol As String
        Public Property rowtotal As Integer
        Public Property callfunction As String
        Public Property novisible As List(Of String)
        Public Property callpopafter As String
        Public Property colvalidate As String
        Public Property colresize As String
        Public Property editrow As Integer
        ''' <summary>
        ''' Both export objects start as Nothing, so reading their fields needs a prior assignment.
        ''' </summary>
        Public Property excel As ExcelExport
        Public Property excelproduto As ExcelExport
        Public Property report As String
        Public Property xorder As String
        Public Property grafico As Integer
        Public Property colspan As Integer
        Public Property comando As String
        Public Property colstotal As Integer
        Public Property callpedido As Integer
        Public Property etiqueta As String 'S-sim, N-nao, I-imprimir
        Public Property fecharcarga As Integer '0-NÃo, 1-Sim
        Public Property colsmsg As List(Of String)
        Public Property changecols As List(Of String)

    End Class

    ''' <summary>
    ''' Export target description kept in public fields rather than properties, so reflection or
    ''' binding that enumerates properties will not see them. somente starts at 0 and the strings at
    ''' Nothing.
    ''' </summary>
    Class ExcelExport

        Public workbook As String
        Public worksheet As String
        Public somente As Integer
        Public rangeheader As String
        Public rangedados As String
        Public rangeclear As String
        Public cellchange As String

    End Class

    ''' <summary>
    ''' MDF-e grid settings. Only recibo and imprimir have initializers; the rest start at their
    ''' type defaults.
    ''' </summary>
    Class AGEPGestaoMDFe

        Public Property layout As String
        Public Property header As String
        Public Property rowtotal As Integer
        Public Property fixedcol As String
        Public Property callfunction As String
        Public Property novisible As String
        Public Property colresize As String
        Public Property report As String
        Public Property xorder As String
        Public Property colsmsg As List(Of String)
        Public Property changecols As List(Of String)
        Public Property recibo As Boolean = False
        Public Property imprimir As Boolean = False

    End Class

    Class AGEMDFemsg
        Public Property colmsg As String
    End Class
    ''' <summary>
    ''' A SEFAZ reply message holding event text and number plus a code and message text.
    ''' AGESefazEvento below keeps only the code and message pair.
    ''' </summary>
    Class AGESefazMsg
        Public Property Evento As String
        Public Property EventoNr As Integer
        Public Property Codigo As String
        Public Property Mensagem As String

    End Class

    Class AGESefazEvento
        Public Property Codigo As String
        Public Property Mensagem As String

    End Class

    ''' <summary>
    ''' Five public instance fields hold the consecutive values 0 through 4. Because they are
    ''' neither Shared nor Const, code must create an ACSource instance to read them, and each
    ''' instance can be changed independently.
    ''' </summary>
    Class ACSource
        Public DataType As Integer = 0
        Public DefaltValue As Integer = 1
        Public NullValue As Integer = 2
        Public Formato As Integer = 3
        Public UnFormat As Integer = 4

    End Class

    ''' <summary>
    ''' SQL template that resolves a form query. It takes the FormQuery row matching Consulta and
    ''' Numero and left joins the row of the same Consulta whose Numero equals that row's Modelo. It
    ''' prefers the joined row's Query text and falls back to the row's own.
    ''' </summary>
    Class AGEQuery
        ''' <summary>
        ''' The two tokens sit inside single quotes, so they are replaced as plain text. ':Wherex:'
        ''' in the chosen query is then swapped for the matched row's own Query, or '' when that is
        ''' NULL. Example: a row X/5 with Modelo 1 and Query "A=1", plus a row X/1 holding "Select
        ''' ... :Wherex:", yields "Select ... A=1". If no row matches, the variables keep their
        ''' initial '' and all three returned columns are empty.
        ''' </summary>
        Public QueryModel As String = "Declare @FWQuery As varchar(max)='',@FQComps As varchar(max)='',@FQQuery As varchar(max)='',@FQParam As varchar(max)=''" & vbCr &
            "Select @FWQuery=IsNull(FW.Query,FQ.query),@FQComps=FQ.Componentes,@FQQuery=IsNull(FQ.Query,''),@FQParam=FQ.JSONParam" & vbCr &
            " From FormQuery FQ Left Join FormQuery FW On FW.Consulta=FQ.Consulta And FW.Numero=FQ.Modelo" & vbCr &
            " where FQ.Consulta = ':Consulta:' And FQ.Numero = ':Numero:'" & vbCr &
            "Set @FWQuery=replace(@FWQuery,':Wherex:',@FQQuery)" & vbCr &
            "Select @FWQuery Query,@FQComps Componentes,@FQParam JSONParam"
    End Class

    ''' <summary>
    ''' SQL template listing subroutine access for one user. It first reads the MENU of the
    ''' Aplicacao row whose APLNR is :APLNr:. It then returns SUBROTINA and Acessa from AplUser for
    ''' each application in that menu with a non-empty SUBROTINA, filtered by the :FormName: form
    ''' and the :UserNr: user.
    ''' </summary>
    Class QueryAcesso
        Public QueryAcess As String = "Declare @Menu as varchar(25)" & vbCr &
            "Select @Menu=AP.MENU From Aplicacao AP Where AP.APLNR=:APLNr:Select AP.SUBROTINA, AU.Acessa From Aplicacao AP Inner Join AplUser AU On AU.APLNr=AP.APLNR Where MENU =@Menu and Not SUBROTINA='' And FORM=:FormName: And AU.UserNr=:UserNr:"
    End Class

    ''' <summary>
    ''' Most classes from here to OPIgualcls pair a display text with a code. Nothing ties the two
    ''' together.
    ''' </summary>
    Class Pessoacls
        Public Property Pessoa As String
        Public Property PessoaNr As Integer
    End Class
    Class SobRegimecls
        Public Property SobRegime As String
        Public Property SobRegimeNr As Integer
    End Class
    ''' <summary>
    ''' Carries both CRTNr and CRT as integers plus the CST text, and nothing here keeps them
    ''' consistent.
    ''' </summary>
    Class Regimecls
        Public Property Regime As String
        Public Property CRTNr As Integer
        Public Property CRT As Integer
        Public Property CST As String
    End Class
    Class Tipocls
        Public Property Tipo As String
        Public Property TipoNr As Integer
    End Class

    Class Movimentocls
        Public Property Movimento As String
        Public Property MovimentoNr As Integer
    End Class

    Class Operacaocls
        Public Property Operacao As String
        Public Property OperacaoNr As Integer
    End Class

    Class Usocls
        Public Property Uso As String
        Public Property UsoNr As Integer
    End Class

    Class Destinocls
        Public Property Destino As String
        Public Property DestinoNr As Integer
    End Class

    Class ZFCls
        Public Property Inscricao As String
        Public Property InscricaoNr As Integer
    End Class

    Class Finalidadecls
        Public Property Finalidade As String
        Public Property FinalidadeNr As Integer
    End Class

    Class Fabricacaocls
        Public Property Fabricacao As String
        Public Property FabricacaoNr As Integer
    End Class

    Class IndPrescls
        Public Property DindPres As String
        Public Property Indpres As Integer
    End Class

    Class Transportecls
        Public Property DTransporte As String
        Public Property Transporte As Integer
    End Class

    Class Recursocls
        Public Property Tipo As String
        Public Property TipoNr As Integer
    End Class

    Class Indicecls
        Public Property Indice As String
        Public Property IndiceNr As Integer
    End Class

    Class UNTempo
        Public Property Unidade As String
        Public Property Valor As String
    End Class
    Class NFEventoAcao
        Public Property Acao As String
        Public Property AcaoNr As Integer

    End Class
    Class NFEmissaocls
        Public Property Emissao As String
        Public Property EmissaoNr As Integer
    End Class

    ''' <summary>
    ''' Report entry holding a description, the report identifier and all its parameters as a single
    ''' string.
    ''' </summary>
    Class Reportcls
        Public Property Descricao As String
        Public Property Report As String
        Public Property Params As String

    End Class
    ''' <summary>
    ''' Gravar and Excluir are Integers, not Booleans, so their meaning depends on the code that
    ''' reads them.
    ''' </summary>
    Class Acessocls
        Public Property Gravar As Integer
        Public Property Excluir As Integer

    End Class
    ''' <summary>
    ''' Unlike its neighbours, this pair stores the code as a String.
    ''' </summary>
    Class OPIgualcls
        Public Property OPIgual As String
        Public Property OPIgualNr As String
    End Class

    ''' <summary>
    ''' Process-wide number that reads 0 until assigned; every caller sees the most recent
    ''' assignment.
    ''' </summary>
    Public Class APLcls
        Public Shared APLNr As Int32
    End Class

    ''' <summary>
    ''' dx is a Shared writable value that starts at -3, and any change is seen by all code in the
    ''' process.
    ''' </summary>
    Class LNFocus
        Public Shared dx As Int32 = -3
    End Class

    ''' <summary>
    ''' Integration export settings: the common grid fields plus arqprefixo, expcabecalho (kept as
    ''' an Integer) and delim. No defaults are set.
    ''' </summary>
    Class AGEIntegracao

        Public Property layout As String
        Public Property header As String
        Public Property fixedcol As String
        Public Property rowtotal As Integer
        Public Property callfunction As String
        Public Property novisible As String
        Public Property callpopafter As String
        Public Property editrow As Integer
        Public Property colresize As String
        Public Property colstotal As Integer
        Public Property arqprefixo As String
        Public Property expcabecalho As Integer
        Public Property delim As String

    End Class

    ''' <summary>
    ''' Separator background colours, held as writable Shared fields that can be reassigned for the
    ''' whole application.
    ''' </summary>
    Class DGVSepBlue
        Public Shared Back As Color = Color.FromArgb(66, 148, 229)
    End Class

    Class DGVSepGreen
        Public Shared Back As Color = Color.FromArgb(66, 148, 229)
    End Class

    ''' <summary>
    ''' Grid presets. Font is a single object created when the class is first used and shared by
    ''' every reader, so disposing it through one grid affects every other user. The DFSel and ATSel
    ''' fields give selection back and fore colours.
    ''' </summary>
    Class DGVBlue
        Public Shared Font As Font = New Font("Microsoft Sans Serif", CType(8.25, Single), FontStyle.Regular, GraphicsUnit.Point)
        Public Shared DFSelBack As Color = Color.FromArgb(166, 194, 224)
        Public Shared DFSelFore As Color = Color.FromArgb(0, 0, 0)
        Public Shared ATSelBack As Color = Color.FromArgb(71, 109, 135)
        Public Shared ATSelFore As Color = Color.FromArgb(255, 255, 255)
    End Class
    ''' <summary>
    ''' Same layout as DGVBlue with green selection colours and its own separate Font instance.
    ''' </summary>
    Class DGVGreen
        Public Shared Font As Font = New Font("Microsoft Sans Serif", CType(8.25, Single), FontStyle.Regular, GraphicsUnit.Point)
        Public Shared DFSelBack As Color = Color.FromArgb(163, 199, 163)
        Public Shared DFSelFore As Color = Color.FromArgb(0, 0, 0)
        Public Shared ATSelBack As Color = Color.FromArgb(0, 128, 0)
        Public Shared ATSelFore As Color = Color.FromArgb(255, 255, 255)
    End Class

    ''' <summary>
    ''' One entry from a validation result: the ID, a valido text, error strings, and validation and
    ''' alert items kept as untyped Object lists.
    ''' </summary>
    Class TSNota
        Public Property ID As String
        Public Property valido As String
        Public Property erros As List(Of String)
        Public Property validacao As List(Of Object)
        Public Property alertas As List(Of Object)
    End Class

    Class TSValid
        ''' <summary>
        ''' Container for validation results. tags and helper stay untyped, so readers must cast
        ''' each element.
        ''' </summary>
        Public Property notas As List(Of AGEClass.TSNota)
        Public Property tags As List(Of Object)
        Public Property helper As List(Of Object)
    End Class

    ''' <summary>
    ''' Shared String fields that are writable rather than constant, so an assignment anywhere
    ''' changes them for the whole process.
    ''' </summary>
    Class Exportacao
        Public Shared ExpInt As String = "7e766e32"
        Public Shared ExpLog As String = "7673742e6e6574"
        Public Shared ExpExc As String = "31343139"
        Public Shared ExpGra As String = "343a7763"
        Public Shared ExpAut As String = "6883747881"
        Public Shared ExpFin As String = "303331372a"
        Public Shared ExpAdm As String = "7462323031"
        Public Shared ExpFis As String = "31736f6674"
        Public Shared ExpLim As String = "31313033"
        Public Shared ExpVen As String = "6573233131"
        Public Shared ExpCom As String = "6573747261"
        Public Shared ExpEna As String = "65445647289"
    End Class

End Class
