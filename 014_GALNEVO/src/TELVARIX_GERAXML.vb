' Collects references to other fiscal documents (ECF coupons, NF-e access keys and producer notes)
' and builds a 44-character NF-e access key with its check digit. Each TELVARIX_REF_* call fills
' one new record and appends it to the list of its kind, so repeated calls add entries and never
' replace them. TELVARIX_ChaveNFE pads and joins the key fields, appends the digit from
' Calculo_DV11 and stores that digit in DV.
Imports System.IO
Imports System.Runtime.InteropServices

Imports System.Data.SqlClient
Imports System.Math
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Pkcs
Imports System.Security.Cryptography
Imports System.Drawing.Imaging
Imports System.Security.Cryptography.Xml
Imports System.Xml.XPath
Imports System.Xml.Schema
Imports System.Windows.Forms

<ComClass()>
Partial Public Class TELVARIX_GERAXML
    Dim SW As StreamWriter
    ''' <summary>
    ''' These lists are created with the instance and only grow through the Add calls below.
    ''' </summary>
    Private REF_Ecf As New TELVARIX_LISTA
    Private REF_NFe As New TELVARIX_LISTA
    Private REF_Produtor As New TELVARIX_LISTA
    Private ObterXml As New TELVARIX_LISTA
    Private Combust As New TELVARIX_COMBUSTIVEL

    Private Function VerificaPastaArquivo(ByVal sPasta As String) As String
        ' Appending "" turns a Nothing argument into an empty string before trimming; backslashes
        ' are removed after TiraPonto runs.
        Return Trim(Replace(TiraPonto(Trim(sPasta & "")), "\", ""))
    End Function

    Dim sChaveGerada As String
    Dim sChaveGeradaDV As String

    Public Property ChaveGerada() As String
        Get
            Return sChaveGerada
        End Get
        Set(ByVal Valor As String)
            sChaveGerada = Valor
        End Set
    End Property

    Public Property DV() As String
        Get
            Return sChaveGeradaDV
        End Get
        Set(ByVal Valor As String)
            sChaveGeradaDV = Valor
        End Set
    End Property

    Public Sub TELVARIX_REF_ECF(RefECF_MOD As String,
                           Numero_ECF As String,
                           Numero_COO As String)
        Dim RefECF As New TELVARIX_REF_ECF

        RefECF.Numero_COO = Numero_COO
        RefECF.Numero_ECF = Numero_ECF
        RefECF.MODELO = RefECF_MOD

        REF_Ecf.RefECF.Add(RefECF)

    End Sub

    Public Sub TELVARIX_REF_NFe(ByVal ChaveAcesso As String, Optional cUF As String = "", Optional AAMM As String = "", Optional CNPJ As String = "", Optional Modelo As String = "", Optional Serie As String = "", Optional nNF As String = "")
        Dim RefNFe As New TELVARIX_REF_NFE

        RefNFe.ChaveAcesso = ChaveAcesso
        RefNFe.cUF = cUF
        RefNFe.AAMM = AAMM
        RefNFe.CNPJ = CNPJ
        RefNFe.mod = Modelo
        RefNFe.serie = Serie
        RefNFe.nNF = nNF

        REF_NFe.RefNFe.Add(RefNFe)

    End Sub
    Public Sub TELVARIX_REF_Produtor(Optional cUF As String = "", Optional AAMM As String = "", Optional CNPJCPF As String = "", Optional IE As String = "", Optional Modelo As String = "", Optional Serie As String = "", Optional nNF As String = "")
        Dim RefProdutor As New TELVARIX_REF_PRODUTOR

        RefProdutor.cUF = cUF
        RefProdutor.AAMM = AAMM
        ' The trimmed length decides the field: an 11-digit CPF goes to CPF, while a 14-digit CNPJ
        ' goes to CNPJ.
        If Len(Trim(CNPJCPF)) > 12 Then
            RefProdutor.CNPJ = CNPJCPF
        Else
            RefProdutor.CPF = CNPJCPF
        End If
        RefProdutor.IE = IE
        RefProdutor.mod = Modelo
        RefProdutor.serie = Serie
        RefProdutor.nNF = nNF

        REF_Produtor.RefProdutor.Add(RefProdutor)

    End Sub

    'Função para gerar a chave de acesso com o DV
    Public Function TELVARIX_ChaveNFE(cUF As Byte, CodNumerico As String,
                                  DataEmissao As String, CNPJ As String,
                                  Modelo As String, Serie As String, NumeroNF As String,
                                  FormaEmissao As eTipoEmissao) As String

        TELVARIX_ChaveNFE = ""
        Try

            ' Each part is converted to a number and zero-padded to a fixed width, so Modelo "55"
            ' stays "55", Serie "1" becomes "001" and NumeroNF "123" becomes "000000123". A
            ' non-numeric value throws and lands in the Catch.
            Modelo = CDbl(Modelo).ToString("00")
            Serie = CDbl(Serie).ToString("000")
            NumeroNF = CDbl(NumeroNF).ToString("000000000")

            CodNumerico = CDbl(CodNumerico).ToString("00000000")

            ' With a two-digit cUF and a 14-digit CNPJ, the parts are 2+4+14+2+3+9+1+8 = 43
            ' characters, and the check digit makes 44.
            Dim sChave As String = Trim(cUF & Format(CDate(DataEmissao), "yyMM") & CNPJ & Modelo & Serie & NumeroNF & FormaEmissao & CodNumerico)
            Dim sDigito As String = Calculo_DV11(sChave)
            TELVARIX_ChaveNFE = sChave & sDigito
            ' DV is set before the length check, so it keeps the digit even when the key is then
            ' cleared.
            DV = sDigito

            ' If any part has an unexpected width, the user sees a message and the function
            ' returns an empty string.
            If Len(TELVARIX_ChaveNFE) <> 44 Then
                MsgBox("Erro ao gerar a chave de acesso.", vbCritical, "TELVARIX")
                TELVARIX_ChaveNFE = ""
            End If

        Catch ex As Exception
            ' After an exception the function also returns "", the value assigned at its start.
            MsgBox(ex.Message, vbCritical, sTitulo)
        End Try

    End Function

End Class
