' Keeps the program's shared state in module-level fields: data tables, a reader, the DataEnv
' record EPC, three EDecimais settings and the Mulas record Mula, all visible to every file
' without qualification. The window helpers take a handle, resolve it with Control.FromHandle and
' act on the control found. They return 0 when the handle belongs to no control of this program.
' GetWindowText and GetWindowTextLength share one lookup, so their lengths agree for the same
' handle.
Imports System.Data.SqlClient
Imports System.Text

Module AGEDeclares

    Public tbForms As DataTable
    Public dtQuery As DataTable
    Public dtTeclado As DataTable
    Public rsreader As SqlDataReader
    ''' <summary>
    ''' In Windows messaging, WM_NCLBUTTONDOWN sent with HTCAPTION as wParam reports a left-button
    ''' press on a window's title bar.
    ''' </summary>
    Public Const HTCAPTION = 2
    Public Const WM_NCLBUTTONDOWN = &HA1
    Public Const WM_KEYDOWN As Int32 = &H100

    Public Mula As Mulas
    Public EPC As DataEnv
    Public SDec As EDecimais
    Public EDec As EDecimais
    Public curDec As EDecimais

    Public mdiRect As Rectangle
    Public mdiTopClient As Integer

    ''' <summary>
    ''' The window calls reach the program's own windows through their controls, so they work where there is no user32.
    ''' </summary>
    Public Function SendMessage(ByVal hwnd As IntPtr, ByVal wMsg As Integer, ByVal wParam As Integer, ByVal lParam As String) As Integer
        ' Val reads the leading number of lParam and CInt rounds it, so "12abc" sends 12 and text
        ' with no leading digits sends 0. A value outside the Integer range throws
        ' OverflowException.
        Return Galdenix.Label.SendMessage(hwnd, wMsg, wParam, CInt(Val(lParam)))
    End Function
    Public Sub ReleaseCapture()
        Galdenix.Label.ReleaseCapture()
    End Sub
    Public Function PutFocus(ByVal hwnd As IntPtr) As Long
        Dim c As Control = Control.FromHandle(hwnd)
        ' Returns 1 only when the handle maps to a control and Focus reports success; otherwise it
        ' returns 0.
        Return If(c IsNot Nothing AndAlso c.Focus(), 1, 0)
    End Function
    Public Function SetWindowText(ByVal hwnd As IntPtr, ByVal lpString As String) As Long
        Dim c As Control = Control.FromHandle(hwnd)
        If c Is Nothing Then Return 0
        ' Assigning Text raises the control's TextChanged handlers, as typing would.
        c.Text = lpString
        Return 1
    End Function

    Public Declare Function ConsisteInscricaoEstadual Lib "DllInscE32.dll" (ByVal Insc As String, ByVal UF As String) As Integer

    Public Function GetWindowText(ByVal hWnd As IntPtr, ByVal prmstrString As StringBuilder, ByVal nMaxCount As Integer) As Long
        ' Keeps at most nMaxCount - 1 characters, leaving room for a terminator as the Windows
        ' call does. For example, nMaxCount 5 with text "Relatorio" appends "Rela" and returns 4.
        ' nMaxCount must be at least 1, since Left rejects a negative length.
        Dim t As String = Left(GetWindowTextString(hWnd), nMaxCount - 1)
        ' Appends rather than replaces, so any text already in the builder stays in front of the
        ' new text.
        prmstrString.Append(t)
        Return t.Length
    End Function
    Public Function GetWindowTextLength(hWnd As IntPtr) As Long
        Return GetWindowTextString(hWnd).Length
    End Function
    Private Function GetWindowTextString(hWnd As IntPtr) As String
        Dim c As Control = Control.FromHandle(hWnd)
        ' An unknown handle reads as empty text, so both public callers return 0 for it.
        Return If(c Is Nothing, "", c.Text)
    End Function

    Public ACBoleto As New ACBrLib.Boleto.ACBrBoleto("[Memory]")
    Public loginVendedor As Integer = 0
    Public loginNomeCurto As String = ""
    ''' <summary>
    ''' What Mula.var holds before CallFunctions fills it with the key material.
    ''' </summary>
    Public AGECOManus As String = ""

    Enum ETNFe
        TChave = 44
        IAno = 2
        TAno = 2
        IMes = 4
        TMes = 2
        INFNr = 25
        TNFNr = 9
        ISerie = 22
        TSerie = 3
        ICNPJ = 6
        TCNPJ = 14
    End Enum

    Enum CasaDec
        decFator = 9
    End Enum
    Public Const MargemFator As Decimal = 0.000002D

    ''' <summary>
    ''' pt-BR writes 1234.5 as "1234,5" and en-US writes it as "1234.5". A value parsed with a
    ''' culture other than the one it was written in is misread.
    ''' </summary>
    Public CultureUser As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("pt-BR")
    Public CultureBD As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CreateSpecificCulture("en-US")

    ''' <summary>
    ''' DataEnv, EDecimais and Mulas are structures, so copying one into a local and changing it
    ''' leaves the module field unchanged.
    ''' </summary>
    Structure DataEnv
        Dim User As String
        Dim UserNr As Double
        Dim UserName As String
        Dim Computer As String
        Dim IDNome As String
        Dim IDCod As String
        Dim IDSys As String
        Dim IDExpira As Date
        Dim IDPWDDB As String
        Dim IDCPUs As Integer
        Dim MoedaSig As String
        Dim NegSig As String
        Dim NegSigN As String
        Dim PathDB As String
        Dim sepPath As Char
        Dim IDApl As String
        Dim IDOpcoes As Integer
        Dim IDUso As String
        Dim IDVEmpresa As Integer
        Dim IDLic As String
        Dim WPlat As Integer
        Dim AplMode As Integer
        Dim PrecoCusto As Boolean
        Dim PathRep As String
        Dim CDC As Double
        Dim AnoCorrente As Double
        Dim EhGerente As Integer
        Dim FCDC As String
        Dim FProjeto As String
        Dim UCProduto As Integer
        Dim MembroNr As Double
        Dim FConta As String
        Dim Adm As Integer
        Dim DashboardNr As Integer
    End Structure
    Structure EDecimais
        Dim Unitario As Integer
        Dim Desconto As Integer
        Dim Comissao As Integer
        Dim Frete As Integer
        Dim Tributo As Integer
        Dim Qtde As Integer
        Dim Peso As Integer
        Dim Total As Integer
    End Structure
    ''' <summary>
    ''' Mula is a single shared instance, so a field set by one caller stays visible to the next
    ''' until it is overwritten.
    ''' </summary>
    Structure Mulas
        Dim Focar As Boolean
        Dim Sucesso As Boolean
        Dim var As String
        Dim validar As String
        Dim DBCon As String
        Dim CallEndereco As Boolean
        Dim CallControl As Control
        Dim CallForm As Control
        Dim key As Integer
        Dim Pos As Double
        Dim FindControl As Control
        Dim FocusControl As Control
        Dim prgActive As Integer
        Dim argReport As String
        Dim actPoint As Point
    End Structure

End Module
