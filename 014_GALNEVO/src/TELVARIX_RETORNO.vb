''' <summary>
''' Holds string values, each property a pass-through getter and setter over its own private field,
''' with no validation or conversion. Most fields start as empty strings, but dhRecbto, xMotivo,
''' cStat and tMed start as Nothing, so reading them before assignment gives Nothing rather than an
''' empty string. ComClass exposes only the public members to COM clients.
''' </summary>
<ComClass()>
Public Class TELVARIX_RETORNO
    Private _dhRecbto As String
    ''' <summary>
    ''' Starts as an empty string so it can be compared or concatenated without a Nothing check.
    ''' </summary>
    Private _nProt As String = ""
    Private _nRec As String = ""
    Private _xmotivo As String
    Private _cStat As String
    Private _Sequencia As String = ""
    Private _Evento As String = ""
    Private _NumRecibo As String = ""
    Private _ChaveCCe As String = ""
    Private _ChaveNFe As String = ""
    Private _DataRecibo As String = ""
    Private _cSit As String = ""
    Private _xObs As String = ""
    Private xdhRegEvento As String = ""
    Private xCNPJDest As String = ""
    Private xtMed As String

    Public Property dhRecbto() As String
        Get
            Return (_dhRecbto)
        End Get
        Set(ByVal value As String)
            _dhRecbto = value
        End Set
    End Property
    Public Property nProt() As String
        Get
            Return (_nProt)
        End Get
        Set(ByVal value As String)
            _nProt = value
        End Set
    End Property
    Public Property nRec() As String
        Get
            Return (_nRec)
        End Get
        Set(ByVal value As String)
            _nRec = value
        End Set
    End Property
    Public Property xMotivo() As String
        Get
            Return (_xmotivo)
        End Get
        Set(ByVal value As String)
            _xmotivo = value
        End Set
    End Property
    Public Property cStat() As String
        Get
            Return (_cStat)
        End Get
        Set(ByVal value As String)
            _cStat = value
        End Set
    End Property
    Public Property Sequencia() As String
        Get
            Return (_Sequencia)
        End Get
        Set(ByVal value As String)
            _Sequencia = value
        End Set
    End Property
    Public Property Evento() As String
        Get
            Return (_Evento)
        End Get
        Set(ByVal value As String)
            _Evento = value
        End Set
    End Property
    ''' <summary>
    ''' Private, so it is left out of the COM interface and can't be set from outside the class.
    ''' _NumRecibo therefore keeps its initial empty string unless code inside the class assigns it.
    ''' </summary>
    Private Property NumRecibo() As String
        Get
            Return (_NumRecibo)
        End Get
        Set(ByVal value As String)
            _NumRecibo = value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes _ChaveCCe. The field name doesn't match the property name, so a search for
    ''' ChaveEvento won't find the field.
    ''' </summary>
    Public Property ChaveEvento() As String
        Get
            Return (_ChaveCCe)
        End Get
        Set(ByVal value As String)
            _ChaveCCe = value
        End Set
    End Property
    Public Property ChaveNFe() As String
        Get
            Return (_ChaveNFe)
        End Get
        Set(ByVal value As String)
            _ChaveNFe = value
        End Set
    End Property
    ''' <summary>
    ''' Backed by _DataRecibo despite the property name DataConsulta; a rename of either side must
    ''' keep this pairing.
    ''' </summary>
    Public Property DataConsulta() As String
        Get
            Return (_DataRecibo)
        End Get
        Set(ByVal value As String)
            _DataRecibo = value
        End Set
    End Property
    ''' <summary>
    ''' Private like NumRecibo, so outside callers and COM clients never see cSit.
    ''' </summary>
    Private Property cSit() As String

        Get
            Return (_cSit)
        End Get
        Set(ByVal value As String)
            _cSit = value
        End Set
    End Property
    Public Property xObs() As String
        Get
            Return (_xObs)
        End Get

        Set(ByVal value As String)
            _xObs = value
        End Set
    End Property
    Public Property dhRegEvento As String
        Get
            Return xdhRegEvento
        End Get

        Set(value As String)
            xdhRegEvento = value
        End Set
    End Property
    Public Property CNPJDest As String
        Get
            Return xCNPJDest
        End Get

        Set(value As String)
            xCNPJDest = value
        End Set
    End Property
    Public Property tMed As String
        Get
            Return xtMed
        End Get
        Set(value As String)
            xtMed = value
        End Set
    End Property
End Class
