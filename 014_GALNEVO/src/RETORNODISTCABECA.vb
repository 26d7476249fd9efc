''' <summary>
''' Holds seven text values, each a public property over its own private field, with nothing between
''' getter, setter and field: no parsing, trimming or checks. ComClass exposes the class and these
''' properties to COM clients.
''' </summary>
<ComClass()>
Public Class RETORNODISTCABECA
    ''' <summary>
    ''' Every value is kept as a string exactly as set, including ones that look numeric, so a
    ''' caller that compares or sums them must convert first.
    ''' </summary>
    Public Property [maxNSU]() As String
        Get
            Return _maxNSU
        End Get
        Set(ByVal Value As String)
            _maxNSU = Value
        End Set
    End Property

    Private _maxNSU As String

    Public Property [ultNSU]() As String
        Get
            Return _ultNSU
        End Get
        Set(ByVal Value As String)
            _ultNSU = Value
        End Set
    End Property

    Private _ultNSU As String

    Public Property [dhResp]() As String
        Get
            Return _dhResp
        End Get
        Set(ByVal Value As String)
            _dhResp = Value
        End Set
    End Property

    Private _dhResp As String

    Public Property [xMotivo]() As String
        Get
            Return _xMotivo
        End Get
        Set(ByVal Value As String)
            _xMotivo = Value
        End Set
    End Property

    Private _xMotivo As String

    ''' <summary>
    ''' Nothing here ties cStat to xMotivo or tpAmb; each is set on its own.
    ''' </summary>
    Public Property [cStat]() As String
        Get
            Return _cStat
        End Get
        Set(ByVal Value As String)
            _cStat = Value
        End Set
    End Property

    Private _cStat As String

    Public Property [verAplic]() As String
        Get
            Return _verAplic
        End Get
        Set(ByVal Value As String)
            _verAplic = Value
        End Set
    End Property

    Private _verAplic As String

    Public Property [tpAmb]() As String
        Get
            Return _tpAmb
        End Get
        Set(ByVal Value As String)
            _tpAmb = Value
        End Set
    End Property

    Private _tpAmb As String
End Class
