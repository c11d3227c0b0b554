' Address data types exposed to COM through AutoDual class interfaces. A base type holds city,
' postal code, state or province and country code, and three subclasses each add one value: a UPS
' account number, an activation flag or a residential flag. Each string setter trims and
' upper-cases its input and ignores Nothing, so the stored value is never Nothing and keeps its
' last value when Nothing is passed.
Imports System.Runtime.InteropServices
Imports UPSRatingTool.UPSRatingService

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _AddressBase

    ''' <summary>
    ''' Escapes the stored values in place. Rating does not call it: the request escapes each
    ''' value once as it writes it, and the stored values stay as they were set.
    ''' </summary>
    Friend Sub EscapeFields()

        ' Each call escapes the fields again, so calling it twice double-escapes: "&" becomes
        ' "&amp;amp;".
        RatingHelpers.EscapeXml(mCity)
        RatingHelpers.EscapeXml(mPostalCode)
        RatingHelpers.EscapeXml(mStateProvinceCode)
        RatingHelpers.EscapeXml(mCountryCode)

    End Sub

#Region " Member Variables "

    Private mCity As String = ""
    Private mPostalCode As String = ""
    Private mStateProvinceCode As String = ""
    Private mCountryCode As String = ""

#End Region

#Region " Properties "

    Public Property CountryCode() As String
        Get
            Return mCountryCode
        End Get
        Set(value As String)
            ' " us " is stored as "US"; ToUpper follows the current culture.
            If Not IsNothing(value) Then Me.mCountryCode = value.Trim().ToUpper()
        End Set
    End Property

    Public Property StateProvinceCode() As String
        Get
            Return mStateProvinceCode
        End Get
        Set(value As String)
            If Not IsNothing(value) Then Me.mStateProvinceCode = value.Trim().ToUpper()
        End Set
    End Property

    Public Property City() As String
        Get
            Return mCity
        End Get
        Set(value As String)
            If Not IsNothing(value) Then Me.mCity = value.Trim().ToUpper()
        End Set
    End Property

    Public Property PostalCode() As String
        Get
            Return mPostalCode
        End Get
        Set(value As String)
            If Not IsNothing(value) Then Me.mPostalCode = value.Trim().ToUpper()
        End Set
    End Property

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ShipperData
    Inherits _AddressBase

#Region " Member Variables "

    Private mUPSAccountNumber As String = ""

#End Region

#Region " Properties "

    Public Property UPSAccountNumber() As String
        Get
            Return mUPSAccountNumber
        End Get
        Set(value As String)
            ' Normalized like the address fields: trimmed and upper-cased, with Nothing ignored.
            If Not IsNothing(value) Then Me.mUPSAccountNumber = value.Trim().ToUpper()
        End Set
    End Property

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _AltShipFromData
    Inherits _AddressBase

#Region " Member Variables "

    Private mActivationFlag As Boolean = False

#End Region

#Region " Properties "

    Public Property ActivationFlag() As Boolean
        Get
            Return mActivationFlag
        End Get
        Set(value As Boolean)
            If Not IsNothing(value) Then Me.mActivationFlag = value
        End Set
    End Property

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ConsigneeData
    Inherits _AddressBase

#Region " Member Variables "

    Private mResidentialAddressFlag As Boolean = False

#End Region

#Region " Properties "

    Public Property ResidentialAddressFlag() As Boolean
        Get
            Return mResidentialAddressFlag
        End Get
        Set(value As Boolean)
            If Not IsNothing(value) Then Me.mResidentialAddressFlag = value
        End Set
    End Property

#End Region

End Class
