''' <summary>
''' Groups nested data types that the rest of the program fills and reads; the only methods are the
''' two exception constructors. There are configuration bags for grid screens, text-and-number
''' lookup pairs, SQL templates with :Name: tokens, DataGridView colour and font palettes,
''' validation result shapes, and two exception types. Most members are per instance, but APLcls,
''' LNFocus and the palette classes hold Shared fields, so one value is seen by the whole process.
''' The SQL templates must have their tokens replaced by the caller before they are executed.
''' </summary>
Public Class AGEClass

#Region "Classes de De/Para de Rotinas"

    ''' <summary>
    ''' Settings bag for a search grid. Properties without an initializer start as Nothing or 0, so
    ''' colsmsg and changecols must be given a new list before anything is added to them.
    ''' </summary>
    Public Class AGEPesquisa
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
        Public Property wcolresize As Integer
        Public Property report As String
        Public Property xorder As String
        Public Property colsmsg As List(Of String)
        Public Property colspan As Integer
        Public Property comando As String
        Public Property colstotal As Integer
        Public Property callpedido As Integer
        Public Property callop As Integer
        Public Property recalc As Integer
        Public Property changecols As List(Of String)
        Public Property chart As String
        ''' <summary>
        ''' This is the only property here with an initializer, so on a fresh instance it reads as
        ''' an empty string while the other strings are still Nothing.
        ''' </summary>
        Public Property botoeira As String = ""
    End Class

    ''' <summary>
    ''' Same shape as AGEPesquisa with four extra flags (acordo, baixa, boleto, protesto), each
    ''' False until set. It has fixedcaption and msg, and it has no editrow, callpedido or recalc,
    ''' so values cannot be copied member for member between the two.
    ''' </summary>
    Public Class AGEPCobranca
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
        Public Property chart As String
        Public Property botoeira As String = ""
    End Class

    ''' <summary>
    ''' Unlike its siblings, every member except changecols and chart has an initializer, so a new
    ''' instance holds empty strings, zeros and False instead of Nothing.
    ''' </summary>
    Public Class AGEPGestaoNF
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

        Public Property botoeira As String = ""
        Public Property excelparam As String = ""
        Public Property comando As String = ""
        ''' <summary>
        ''' report is a Boolean here, while it is a String in the other grid settings classes.
        ''' </summary>
        Public Property report As Boolean = False
        Public Property xorder As String = ""
        Public Property changecols As List(Of String)
        Public Property chart As String

    End Class

    ''' <summary>
    ''' novisible is a List(Of String) here instead of a String. Export settings are held as two
    ''' ExcelExport objects instead of an excelparam string, and both stay Nothing until assigned.
    ''' </summary>
    Public Class AGERomaneio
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
        Public Property excel As ExcelExport
        Public Property excelproduto As ExcelExport
        Public Property report As String
        Public Property xorder As String
        Public Property grafico As Integer
        Public Property colspan As Integer
        Public Property comando As String
        Public Property colstotal As Integer
        Public Property callpedido As Integer
        Public Property etiqueta As String
        Public Property fecharcarga As Integer
        Public Property colsmsg As List(Of String)
        Public Property changecols As List(Of String)
    End Class

    ''' <summary>
    ''' Three independent flags, all False on a new instance; nothing here stops more than one from
    ''' being True at once.
    ''' </summary>
    Public Class StatusRomaneio
        Public Property Montado As Boolean
        Public Property Liberado As Boolean
        Public Property Embarcado As Boolean
    End Class

    ''' <summary>
    ''' Uses public fields rather than properties. Its strings start as Nothing and somente starts
    ''' at 0.
    ''' </summary>
    Public Class ExcelExport
        Public workbook As String
        Public worksheet As String
        Public somente As Integer
        Public rangeheader As String
        Public rangedados As String
        Public rangeclear As String
        Public cellchange As String
    End Class

    ''' <summary>
    ''' recibo and imprimir start False, and comando, botoeira, callpopafter and excelparam start as
    ''' empty strings. The remaining strings and both lists start as Nothing.
    ''' </summary>
    Public Class AGEPGestaoMDFe
        Public Property layout As String
        Public Property header As String
        Public Property rowtotal As Integer
        Public Property fixedcol As String
        Public Property callfunction As String
        Public Property novisible As String
        Public Property colresize As String = ""
        Public Property colspan As Integer = 0
        Public Property colstotal As Integer = 0

        Public Property report As String
        Public Property xorder As String
        Public Property colsmsg As List(Of String)
        Public Property changecols As List(Of String)

        Public Property recibo As Boolean = False
        Public Property imprimir As Boolean = False
        Public Property comando As String = ""

        Public Property botoeira As String = ""
        Public Property callpopafter As String = ""
        Public Property excelparam As String = ""
    End Class

    ''' <summary>
    ''' Holds a single message text.
    ''' </summary>
    Public Class AGEMDFemsg
        Public Property colmsg As String
    End Class

    ''' <summary>
    ''' Pairs an event name and number with a code and message text. Its last two members match
    ''' AGESefazEvento by name and type.
    ''' </summary>
    Public Class AGESefazMsg
        Public Property Evento As String
        Public Property EventoNr As Integer
        Public Property Codigo As String
        Public Property Mensagem As String
    End Class

    Public Class AGESefazEvento
        Public Property Codigo As String
        Public Property Mensagem As String
    End Class

#End Region

    ''' <summary>
    ''' Display glyphs for comparisons, kept parallel to CompareQuery. The inclusive members are
    ''' named Menor_Igual and Maior_Igual here but MenorIgual and MaiorIgual there, so mapping
    ''' between the two by name must handle that difference. For example, Diferente shows "≠" here
    ''' and becomes "&lt;&gt;" in SQL.
    ''' </summary>
    Public Class CompareSymbol
        Public Property Igual As String = "="
        Public Property Diferente As String = "≠"
        Public Property Menor As String = "<"
        Public Property Maior As String = ">"
        Public Property Menor_Igual As String = "≤"
        Public Property Maior_Igual As String = "≥"
    End Class

    ''' <summary>
    ''' SQL comparison operators that match the CompareSymbol glyphs member for member; only Igual,
    ''' Menor and Maior are the same text in both classes.
    ''' </summary>
    Public Class CompareQuery
        Public Property Igual As String = "="
        Public Property Diferente As String = "<>"
        Public Property Menor As String = "<"
        Public Property Maior As String = ">"
        Public Property MenorIgual As String = "<="
        Public Property MaiorIgual As String = ">="
    End Class

    ''' <summary>
    ''' Five integer fields that run from 0 to 4 in declaration order. They are instance fields, not
    ''' constants, so an object must be created to read them.
    ''' </summary>
    Public Class ACSource
        Public DataType As Integer = 0
        Public DefaltValue As Integer = 1
        Public NullValue As Integer = 2
        Public Formato As Integer = 3
        Public UnFormat As Integer = 4
    End Class

#Region "Classes de consultas a tabelas"

    ''' <summary>
    ''' The T-SQL batch reads the FormQuery row for the given Consulta and Numero and left-joins the
    ''' row of the same Consulta whose Numero equals that row's Modelo. It takes the model's Query
    ''' when there is one, otherwise the row's own query, and then replaces ':Wherex:' in it with
    ''' the row's own Query text, using '' when that is NULL. For example, a model query "Select …
    ''' :Wherex:" with own text "Where X=1" yields "Select … Where X=1". When no row matches, the
    ''' variables keep their '' defaults and one row of empty values is still returned. Callers
    ''' replace :Consulta: and :Numero:, which sit inside quotes.
    ''' </summary>
    Public Class AGEQuery
        Public QueryModel As String = "Declare @FWQuery As varchar(max)='',@FQComps As varchar(max)='',@FQQuery As varchar(max)='',@FQParam As varchar(max)=''" & vbCr &
"Select @FWQuery=IsNull(FW.Query,FQ.query),@FQComps=FQ.Componentes,@FQQuery=IsNull(FQ.Query,''),@FQParam=FQ.JSONParam" & vbCr &
" From FormQuery FQ Left Join FormQuery FW On FW.Consulta=FQ.Consulta And FW.Numero=FQ.Modelo" & vbCr &
" where FQ.Consulta = ':Consulta:' And FQ.Numero = ':Numero:'" & vbCr &
"Set @FWQuery=replace(@FWQuery,':Wherex:',@FQQuery)" & vbCr &
"Select @FWQuery Query,@FQComps Componentes,@FQParam JSONParam"
    End Class

    Public Class QueryAcesso
        Public QueryAcess As String = "Declare @Menu as varchar(25)" & vbCr &
"Select @Menu=AP.MENU From Aplicacao AP Where AP.APLNR=:APLNr:Select AP.SUBROTINA From Aplicacao AP Inner Join AplUser AU On AU.APLNr=AP.APLNR Where MENU =@Menu and Not SUBROTINA='' And FORM=:FormName: And AU.UserNr=:UserNr:"
    End Class

    ''' <summary>
    ''' Text and number pair; the lookup classes that follow use the same two-member pattern unless
    ''' noted.
    ''' </summary>
    Public Class Pessoacls
        Public Property Pessoa As String
        Public Property PessoaNr As Integer
    End Class

    Public Class SobRegimecls
        Public Property SobRegime As String
        Public Property SobRegimeNr As Integer
    End Class

    ''' <summary>
    ''' Carries two integer codes, CRTNr and CRT, plus a textual CST, instead of the usual single
    ''' number.
    ''' </summary>
    Public Class Regimecls
        Public Property Regime As String
        Public Property CRTNr As Integer
        Public Property CRT As Integer
        Public Property CST As String
    End Class

    Public Class Tipocls
        Public Property Tipo As String
        Public Property TipoNr As Integer
    End Class

    Public Class Movimentocls
        Public Property Movimento As String
        Public Property MovimentoNr As Integer
    End Class

    Public Class Operacaocls
        Public Property Operacao As String
        Public Property OperacaoNr As Integer
    End Class

    Public Class Usocls
        Public Property Uso As String
        Public Property UsoNr As Integer
    End Class

    Public Class Destinocls
        Public Property Destino As String
        Public Property DestinoNr As Integer
    End Class

    Public Class ZFCls
        Public Property Inscricao As String
        Public Property InscricaoNr As Integer
    End Class

    Public Class Finalidadecls
        Public Property Finalidade As String
        Public Property FinalidadeNr As Integer
    End Class

    Public Class Fabricacaocls
        Public Property Fabricacao As String
        Public Property FabricacaoNr As Integer
    End Class

    ''' <summary>
    ''' The naming is reversed from the other pairs: the D-prefixed member is the text and the plain
    ''' name is the number.
    ''' </summary>
    Public Class IndPrescls
        Public Property DindPres As String
        Public Property Indpres As Integer
    End Class

    ''' <summary>
    ''' Same reversed naming as IndPrescls.
    ''' </summary>
    Public Class Transportecls
        Public Property DTransporte As String
        Public Property Transporte As Integer
    End Class

    Public Class Recursocls
        Public Property Tipo As String
        Public Property TipoNr As Integer
    End Class

    Public Class Indicecls
        Public Property Indice As String
        Public Property IndiceNr As Integer
    End Class

    ''' <summary>
    ''' Both members are strings, so Valor is not numeric here.
    ''' </summary>
    Public Class UNTempo
        Public Property Unidade As String
        Public Property Valor As String
    End Class

    Public Class NFEventoAcao
        Public Property Acao As String
        Public Property AcaoNr As Integer
    End Class

    Public Class NFEmissaocls
        Public Property Emissao As String
        Public Property EmissaoNr As Integer
    End Class

    ''' <summary>
    ''' Three strings: a description, a report identifier and its parameters.
    ''' </summary>
    Public Class Reportcls
        Public Property Descricao As String
        Public Property Report As String
        Public Property Params As String
    End Class

    ''' <summary>
    ''' Read, write and delete levels, all 0 on a new instance.
    ''' </summary>
    Public Class Acessocls
        Public Property Ler As Integer = 0
        Public Property Gravar As Integer = 0
        Public Property Excluir As Integer = 0
    End Class

    ''' <summary>
    ''' OPIgualNr is a String, unlike the integer numbers of the other pairs.
    ''' </summary>
    Public Class OPIgualcls
        Public Property OPIgual As String
        Public Property OPIgualNr As String
    End Class

    Public Class APLcls
        ''' <summary>
        ''' Shared field, so there is one value per process and every part of the program reads and
        ''' overwrites the same number.
        ''' </summary>
        Public Shared APLNr As Integer
    End Class

    Public Class LNFocus
        ''' <summary>
        ''' Shared field with a starting value of -3, which any caller can change for the whole
        ''' process.
        ''' </summary>
        Public Shared dx As Integer = -3
    End Class
#End Region

#Region "Classes de Integrações"
    ''' <summary>
    ''' Grid settings plus file export options: a file prefix, a header flag stored as an Integer,
    ''' and a delimiter.
    ''' </summary>
    Public Class AGEIntegracao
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
#End Region

#Region "ClasssDGVColor"
    '001 - 07/15  - Criada a Classe de Alerta do DGV
    '002 - 03/2020  - Mudança da Cor  Linear
    Public Class DGVSepBlue
        ''' <summary>
        ''' Shared colour that is built once, when the class is first used.
        ''' </summary>
        Public Shared Back As Color = ColorTranslator.FromHtml("#BACFDF")
    End Class
    Public Class DGVSepGreen
        ''' <summary>
        ''' Built from RGB components instead of an HTML string; FromArgb with three arguments gives
        ''' full opacity.
        ''' </summary>
        Public Shared Back As Color = Color.FromArgb(66, 148, 229)
    End Class

    ''' <summary>
    ''' Palette that a grid applies to itself. The fields are grouped by prefix (DCS, CHDCS, RDCS,
    ''' ARCS), and each group has back, fore, selection back and selection fore colours.
    ''' </summary>
    Public Class DGVBlue
        ''' <summary>
        ''' One Shared Font object is handed to every grid that uses it, so no grid may dispose of
        ''' it without breaking the later users. The size is 9.5 points.
        ''' </summary>
        Public Shared Font As Font = New Font("Calibri", 9.5)
        Public Shared GridColor As Color = ColorTranslator.FromHtml("#BACFDF")
        Public Shared BackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared BackgroundColor As Color = ColorTranslator.FromHtml("#F8F9F9")

        Public Shared DCSBackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared DCSForeColor As Color = ColorTranslator.FromHtml("#000000")
        Public Shared DCSSelectionBackColor As Color = ColorTranslator.FromHtml("#EBEDEF")
        Public Shared DCSSelectionForeColor As Color = ColorTranslator.FromHtml("#000000")

        Public Shared CHDCSBackColor As Color = ColorTranslator.FromHtml("#DFE8EE")
        Public Shared CHDCSForeColor As Color = ColorTranslator.FromHtml("#025091")
        Public Shared CHDCSSelectionBackColor As Color = ColorTranslator.FromHtml("#DFE8EE")
        Public Shared CHDCSSelectionForeColor As Color = ColorTranslator.FromHtml("#FFFFFF")

        Public Shared RDCSBackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared RDCSForeColor As Color = ColorTranslator.FromHtml("#000000")
        ''' <summary>
        ''' The member name has a doubled S (RDCSS); code that reads it must use that spelling.
        ''' </summary>
        Public Shared RDCSSSelectionBackColor As Color = ColorTranslator.FromHtml("#00B200")
        Public Shared RDCSSSelectionForeColor As Color = ColorTranslator.FromHtml("#000000")

        Public Shared ARCSBackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared ARCSForeColor As Color = ColorTranslator.FromHtml("#000000")
        Public Shared ARCSSelectionBackColor As Color = ColorTranslator.FromHtml("#8CB9D6")
        Public Shared ARCSSelectionForeColor As Color = ColorTranslator.FromHtml("#000000")
    End Class

    ''' <summary>
    ''' Same member names as DGVBlue, but the two classes share no base type or interface, so
    ''' switching palettes means naming the other class directly.
    ''' </summary>
    Public Class DGVGreen
        Public Shared Font As Font = New Font("Calibri", 9.5)
        Public Shared GridColor As Color = ColorTranslator.FromHtml("#C0D4D6")
        Public Shared BackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared BackgroundColor As Color = ColorTranslator.FromHtml("#F8F9F9")

        Public Shared DCSBackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared DCSForeColor As Color = ColorTranslator.FromHtml("#000000")
        Public Shared DCSSelectionBackColor As Color = ColorTranslator.FromHtml("#CCE3DE")
        Public Shared DCSSelectionForeColor As Color = ColorTranslator.FromHtml("#000000")

        Public Shared CHDCSBackColor As Color = ColorTranslator.FromHtml("#EBEDEF")
        Public Shared CHDCSForeColor As Color = ColorTranslator.FromHtml("#3A6B6D")
        Public Shared CHDCSSelectionBackColor As Color = ColorTranslator.FromHtml("#EBEDEF")
        Public Shared CHDCSSelectionForeColor As Color = ColorTranslator.FromHtml("#FFFFFF")

        Public Shared RDCSBackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared RDCSForeColor As Color = ColorTranslator.FromHtml("#000000")
        Public Shared RDCSSSelectionBackColor As Color = ColorTranslator.FromHtml("#00B200")
        Public Shared RDCSSSelectionForeColor As Color = ColorTranslator.FromHtml("#000000")

        Public Shared ARCSBackColor As Color = ColorTranslator.FromHtml("#F8F9F9")
        Public Shared ARCSForeColor As Color = ColorTranslator.FromHtml("#000000")
        Public Shared ARCSSelectionBackColor As Color = ColorTranslator.FromHtml("#7CA2A3")
        Public Shared ARCSSelectionForeColor As Color = ColorTranslator.FromHtml("#000000")
    End Class

#End Region

#Region "Classe de Validações"
    ''' <summary>
    ''' One validated item: valido is a String rather than a Boolean, and validacao and alertas hold
    ''' untyped objects that readers must cast.
    ''' </summary>
    Public Class TSNota
        Public Property ID As String
        Public Property valido As String
        Public Property erros As List(Of String)
        Public Property validacao As List(Of Object)
        Public Property alertas As List(Of Object)
    End Class

    ''' <summary>
    ''' Wraps a list of TSNota results together with untyped tags and helper lists; all three are
    ''' Nothing until assigned.
    ''' </summary>
    Public Class TSValid
        Public Property notas As List(Of TSNota)
        Public Property tags As List(Of Object)
        Public Property helper As List(Of Object)
    End Class
#End Region


    'Classe que identifica o tipo de motivo para montar linha no grid em Romaneios
    Public Class DataException
        Inherits Exception

        ''' <summary>
        ''' This is the only constructor, so a message is always required and no inner exception can
        ''' be attached; callers tell it apart from OutException by its type.
        ''' </summary>
        Public Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub

    End Class

    'Classe que identifica o tipo de motivo para montar linha no grid em Romaneios
    Public Class OutException
        Inherits Exception

        ''' <summary>
        ''' It mirrors DataException: the text becomes the Message. A Catch block must name the
        ''' exact type, because the two share no base type except Exception.
        ''' </summary>
        Public Sub New(ByVal text As String)
            MyBase.New(text)
        End Sub
    End Class
End Class
