' Reads an NFe XML file into flat properties. The access key comes from the infNFe Id attribute;
' issue date, emission type, note number and environment come from ide; name, CNPJ, IE, state and
' e-mail come from dest. Nfe sets key, environment and type to "0" first, then overwrites
' properties as it walks the document, so when several matching elements exist the last one wins.
' StringXmlToStream is a separate helper that turns an XML string into a UTF-8 stream.
Imports System
Imports System.Text
Imports System.Xml
Imports System.IO
<Microsoft.VisualBasic.ComClass()>
Public Class TELVARIX_LerXML

    Private _Nota As String
    ''' <summary>
    ''' Public field backing both ID and ChaveNFe, so setting either property changes the other.
    ''' </summary>
    Public _ChaveNFe As String
    Private _email As String
    Private _IE As String
    Private _CNPJ As String
    Private _EstadoCliente As String
    Public _ClienteDescricao As String
    Public _dEmi As DateTime
    Public _tpEmis As String
    Private _ChaveNFex As String
    Private _Ambiente As String
    Public oDadosRec As New DadosRecClass

    Public Class DadosRecClass
    End Class

    Public Property Nota() As String
        Get
            Return _Nota
        End Get
        Set(ByVal value As String)
            _Nota = value
        End Set
    End Property
    Public Property ID() As String
        Get
            Return _ChaveNFe
        End Get
        Set(ByVal value As String)
            _ChaveNFe = value
        End Set
    End Property
    Public Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal value As String)
            _email = value
        End Set
    End Property
    Public Property IE() As String
        Get
            Return _IE
        End Get
        Set(ByVal value As String)
            _IE = value
        End Set
    End Property
    Public Property CNPJ() As String
        Get
            Return _CNPJ
        End Get
        Set(ByVal value As String)
            _CNPJ = value
        End Set
    End Property
    Public Property EstadoCliente() As String
        Get
            Return _EstadoCliente
        End Get
        Set(ByVal value As String)
            _EstadoCliente = value
        End Set
    End Property
    Public Property ClienteDescricao() As String
        Get
            Return _ClienteDescricao
        End Get
        Set(ByVal value As String)
            _ClienteDescricao = value
        End Set
    End Property
    Public Property dEmi() As DateTime
        Get
            Return _dEmi
        End Get
        Set(ByVal value As DateTime)
            _dEmi = value
        End Set
    End Property
    Public Property tpEmis() As String
        Get
            Return _tpEmis
        End Get
        Set(ByVal value As String)
            _tpEmis = value
        End Set
    End Property
    Public Property ChaveNFe() As String
        Get
            Return _ChaveNFe
        End Get
        Set(ByVal value As String)
            _ChaveNFe = value
        End Set
    End Property
    Public Property Ambiente() As String
        Get
            Return _Ambiente
        End Get
        Set(ByVal value As String)
            _Ambiente = value
        End Set
    End Property

    Public Sub Nfe(ByVal cArquivoXML As String)
        ' These defaults survive only when the file has no infNFe or ide element; dest fields are
        ' not reset and keep values from an earlier call if the file has no dest.
        ChaveNFe = "0"
        Ambiente = "0"
        tpEmis = "0"

        Try

            Dim oDoc As New XmlDocument
            oDoc.Load(cArquivoXML)

            Dim nodoLoteNFe As XmlNodeList = oDoc.GetElementsByTagName("infNFe")
            For Each node As XmlNode In nodoLoteNFe
                Dim elem As XmlElement = CType(node, XmlElement)
                If elem.HasAttributes Then
                    ' Mid from position 4 drops the first three characters of Id, e.g. "XYZ0001"
                    ' yields "0001"; an infNFe with attributes but no Id attribute throws a
                    ' NullReferenceException.
                    ChaveNFe = Mid(elem.Attributes("Id").InnerText, 4, 255)
                    ID = Mid(elem.Attributes("Id").InnerText, 4, 255)
                End If
                Dim nodeList As XmlNodeList = elem.GetElementsByTagName("ide")
                For Each node2 As XmlNode In nodeList
                    Dim oElemDest As XmlElement = CType(node2, XmlElement)
                    ' Indexing GetElementsByTagName with (0) gives Nothing when the tag is
                    ' missing, so an ide without dhEmi, tpEmis, nNF or tpAmb ends in a
                    ' NullReferenceException rethrown to the caller; Convert.ToDateTime parses the
                    ' text with the current culture.
                    dEmi = Convert.ToDateTime(oElemDest.GetElementsByTagName("dhEmi")(0).InnerText)
                    tpEmis = oElemDest.GetElementsByTagName("tpEmis")(0).InnerText
                    Nota = oElemDest.GetElementsByTagName("nNF")(0).InnerText
                    Ambiente = oElemDest.GetElementsByTagName("tpAmb")(0).InnerText

                Next

            Next
            Dim nodoLoteNFe1 As XmlNodeList = oDoc.GetElementsByTagName("enviNFe")
            For Each node1 As XmlNode In nodoLoteNFe1
                Dim elem1 As XmlElement = CType(node1, XmlElement)
            Next

            Dim xmldoc As XmlNodeList = oDoc.GetElementsByTagName("dest")
            For Each nodeTst As XmlNode In xmldoc
                Dim elemTst As XmlElement = CType(nodeTst, XmlElement)
                ' The indexer looks only at direct children of dest, while the value is read from
                ' the first descendant with that name.
                If elemTst("xNome") IsNot Nothing Then
                    ClienteDescricao = elemTst.GetElementsByTagName("xNome")(0).InnerText
                Else
                    ClienteDescricao = ""
                End If
                If elemTst("CNPJ") IsNot Nothing Then
                    CNPJ = elemTst.GetElementsByTagName("CNPJ")(0).InnerText
                Else
                    CNPJ = ""
                End If
                ' Like the other dest fields, IE is cleared when the tag is absent.
                If elemTst("IE") IsNot Nothing Then
                    IE = elemTst.GetElementsByTagName("IE")(0).InnerText
                Else
                    IE = ""
                End If
                ' UF is tested with GetElementsByTagName, so unlike the other dest fields it is
                ' found at any depth below dest.
                If elemTst.GetElementsByTagName("UF").Count > 0 Then
                    EstadoCliente = elemTst.GetElementsByTagName("UF")(0).InnerText
                Else
                    EstadoCliente = ""
                End If
                If elemTst("email") IsNot Nothing Then
                    email = elemTst.GetElementsByTagName("email")(0).InnerText
                Else
                    email = ""
                End If

            Next
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' UTF8Encoding keeps every character, such as accented letters, when the stream is built.
    ''' </summary>
    Public Shared Function StringXmlToStream(strXml As String) As MemoryStream
        Dim bytesXml As Byte() = New Byte(strXml.Length - 1) {}
        Dim encoding As New System.Text.UTF8Encoding()
        ' GetBytes returns the UTF-8 byte count, which can exceed strXml.Length when accented
        ' letters are present.
        bytesXml = encoding.GetBytes(strXml)
        Dim memoryStream As New MemoryStream(bytesXml)
        ' The stream is returned at position zero so a reader sees the whole document.
        memoryStream.Seek(0, SeekOrigin.Begin)
        Return memoryStream
    End Function

End Class
