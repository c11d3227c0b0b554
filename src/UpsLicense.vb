''' <summary>
''' Holds login credentials: a user ID, an access license number and a password. Each is trimmed on
''' assignment and Nothing is ignored, so a value of only spaces is stored as "". Validate checks
''' them in that order and reports only the first empty one through IsNotValidReason. When all three
''' are present it returns True without touching the reason.
''' </summary>
Public Class UpsLicense
    Dim m_UserID As String = ""
    Dim m_AccessLicenseNumber As String = ""
    Dim m_Password As String = ""

    Property UPSUserID() As String
        Get
            Return m_UserID
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_UserID = Value.Trim
            End If
        End Set
    End Property

    Property UPSAccessLicenseNumber() As String
        Get
            Return m_AccessLicenseNumber
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_AccessLicenseNumber = Value.Trim
            End If
        End Set
    End Property

    Property UPSPassword() As String
        Get
            Return m_Password
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                m_Password = Value.Trim
            End If
        End Set
    End Property

    Friend Function Validate(ByRef IsNotValidReason As String) As Boolean
        ' The fields start as "", so a new license fails first on the user ID.
        If m_UserID = "" Then
            IsNotValidReason = "INVALID UPS USER ID IN LICENSE OBJECT"
        ElseIf m_AccessLicenseNumber = "" Then
            IsNotValidReason = "INVALID UPS ACCESS LICENSE NUMBER IN LICENSE OBJECT"
        ElseIf m_Password = "" Then
            IsNotValidReason = "INVALID UPS PASSWORD IN LICENSE OBJECT"
        Else
            Return True
        End If
        Return False

    End Function

End Class
