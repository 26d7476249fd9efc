''' <summary>
''' Carries five text values, each a public property over its own private field with no conversion
''' or checks, and ComClass exposes them to COM clients. It shares property names with
''' RETORNODISTCABECA but has no dhResp or verAplic, and the code does not link the two classes.
''' </summary>
<ComClass()>
Public Class RETORNODistDFe

    Public Property [tpAmb]() As String
        Get
            Return _tpAmb
        End Get
        Set(ByVal Value As String)
            _tpAmb = Value
        End Set
    End Property

    Private _tpAmb As String

    Public Property [cStat]() As String
        Get
            Return _cStat
        End Get
        Set(ByVal Value As String)
            _cStat = Value
        End Set
    End Property

    Private _cStat As String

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
    ''' ultNSU and maxNSU are plain strings, so comparing them compares text, not numbers, unless
    ''' the caller converts them.
    ''' </summary>
    Public Property [ultNSU]() As String
        Get
            Return _ultNSU
        End Get
        Set(ByVal Value As String)
            _ultNSU = Value
        End Set
    End Property

    Private _ultNSU As String

    Public Property [maxNSU]() As String
        Get
            Return _maxNSU
        End Get
        Set(ByVal Value As String)
            _maxNSU = Value
        End Set
    End Property

    Private _maxNSU As String
End Class
