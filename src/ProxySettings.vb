''' <summary>
''' Holds proxy connection settings. The setters trim strings and ignore Nothing, so every string
''' field stays a non-Nothing, trimmed value, and a value of only spaces becomes "". Validate
''' applies only when the proxy is enabled. It then requires the ID, the password and the address,
''' in that order, and reports the first one that is empty. Domain and port are never checked.
''' </summary>
Public Class ProxySettings
    Dim m_ProxyEnabled As Boolean = False
    Dim m_ProxyID As String = ""
    Dim m_ProxyPassword As String = ""
    Dim m_ProxyDomain As String = ""
    Dim m_ProxyAddress As String = ""
    Dim m_ProxyPort As Integer = 0

    Property ProxyPort() As Integer
        Get
            Return m_ProxyPort
        End Get
        Set(ByVal Value As Integer)
            ' A negative port is ignored and the previous value, 0 by default, is kept. IsNothing
            ' on an Integer is never True.
            If Not IsNothing(Value) AndAlso Value >= 0 Then
                m_ProxyPort = Value
            End If
        End Set
    End Property

    Property ProxyAddress() As String
        Get
            Return m_ProxyAddress
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_ProxyAddress = Value.Trim
            End If
        End Set
    End Property

    Property ProxyDomain() As String
        Get
            Return m_ProxyDomain
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_ProxyDomain = Value.Trim
            End If
        End Set
    End Property

    Property ProxyPassword() As String
        Get
            Return m_ProxyPassword
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_ProxyPassword = Value.Trim
            End If
        End Set
    End Property

    Property ProxyID() As String
        Get
            Return m_ProxyID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_ProxyID = Value.Trim
            End If
        End Set
    End Property

    Property ProxyEnabled() As Boolean
        Get
            Return m_ProxyEnabled
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                m_ProxyEnabled = Value
            End If
        End Set
    End Property

    Friend Function Validate(ByRef IsNotValidReason As String) As Boolean
        ' A disabled proxy passes without touching IsNotValidReason, so whatever the caller passed
        ' in is left there.
        If Not m_ProxyEnabled Then Return True

        If m_ProxyID = "" Then
            IsNotValidReason = "Proxy ID is required when proxy is enabled"
        ElseIf m_ProxyPassword = "" Then
            IsNotValidReason = "Proxy Password is required when proxy is enabled"
        ElseIf m_ProxyAddress = "" Then
            IsNotValidReason = "Proxy Address is required"
        Else
            Return True
        End If
        ' Reached only from one of the three failure branches, each of which has already set the
        ' reason.
        Return False
    End Function

End Class
