''' <summary>
''' The tool's public entry point, and the enumerations that the other public classes use.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> _
Public Class UPSRatingService

#Region " Private Members "
    Private m_Client As New UpsRateClient
    Private m_License As New ToolLicense
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' Each value equals its UPS service code: Ground is 3 for "03".
    ''' </summary>
    Public Enum Services
        NextDayAir = 1
        SecondDayAir = 2
        Ground = 3
        WorldWideExpress = 7
        WorldWideExpedited = 8
        Standard = 11
        ThreeDaySelect = 12
        NextDayAirSaver = 13
        NextDayAirEAM = 14
        WorlWideExpressPlus = 54
        SecondDayAirEAM = 59
        ExpressSaver = 65
    End Enum

    ''' <summary>
    ''' The member's name is written into the request as the currency code.
    ''' </summary>
    Public Enum CurrencyCodes
        USD
    End Enum

    ''' <summary>
    ''' The member's name is written into the request as the weight unit.
    ''' </summary>
    Public Enum WeightUnitOfMeasures
        LBS
    End Enum
#End Region

#Region " Public Properties "
    ''' <summary>
    ''' The proxy settings shared by every request.
    ''' </summary>
    Public ReadOnly Property Connection() As ProxySettings
        Get
            Return RatingHelpers.Connection
        End Get
    End Property
#End Region

#Region " Public Methods "
    Public Function RequestRate(ByVal theCredentialSet As UpsLicense, ByVal theRatingRecord As RatingRecord, ByVal theService As Services) As RateResponse
        Return m_Client.RequestRate(theCredentialSet, theRatingRecord, CInt(theService).ToString("00"), m_License)
    End Function

    Public Function RequestRateShop(ByVal theCredentialSet As UpsLicense, ByVal theRatingRecord As RatingRecord) As RateShopResponse
        Return m_Client.RequestRateShop(theCredentialSet, theRatingRecord, m_License)
    End Function
#End Region

End Class
