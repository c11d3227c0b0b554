''' <summary>
''' Read-only result for one shipping service. It holds the total, transportation, service and
''' negotiated charges with their currency codes, the billing weight, the guaranteed days, the
''' scheduled delivery time, an availability flag and the per-package breakdown. Code in the
''' assembly fills the Friend fields, and the getters expose them, widening charges from Decimal to
''' Double. RateShopResponse holds one per service, and RateResponse inherits from it for
''' single-service results.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class RatedShipment

#Region " Private Members "
    Friend _totalCharge As Decimal = 0
    Friend _totalChargeCurrency As String = ""
    Friend _guaranteedDays As Integer = 0
    Friend _serviceChargeCurrency As String = ""
    Friend _serviceCharge As Decimal = 0
    Friend _scheduledDeliveryTime As String = ""
    ''' <summary>
    ''' Defaults to False, so a placeholder shipment, like the one RateShopResponse creates for a
    ''' missing service, reads as unavailable.
    ''' </summary>
    Friend _serviceAvailable As Boolean = False
    Friend _serviceDescription As String = ""
    Friend _transportationCharge As Decimal = 0
    Friend _transportationCurrency As String = ""
    ''' <summary>
    ''' Starts as an empty array rather than Nothing, so until it is replaced callers can loop over
    ''' RatedPackages or read its Length without a null check.
    ''' </summary>
    Friend _ratedPackages As RatedPackage() = New RatedPackage() {}
    Friend _billingWeight As Decimal = 0
    Friend _billingWeightUnit As String = ""
    ''' <summary>
    ''' Like the other charges, this stays 0 with an empty currency code until it is set.
    ''' </summary>
    Friend _negotiatedTotal As Decimal = 0
    Friend _negotiatedCurrency As String = ""
#End Region

#Region " Public Properties "

    Public ReadOnly Property NegotiatedRatesTotalChargeCurrencyCode() As String
        Get
            Return _negotiatedCurrency
        End Get
    End Property

    Public ReadOnly Property NegotiatedRatesTotalCharge() As Double
        Get
            Return _negotiatedTotal
        End Get
    End Property

    Public ReadOnly Property BillingWeightUnitOfMeasure() As String
        Get
            Return _billingWeightUnit
        End Get
    End Property

    Public ReadOnly Property BillingWeight() As Double
        Get
            Return _billingWeight
        End Get
    End Property

    ''' <summary>
    ''' The getter returns the array itself, so a change a caller makes to an element is visible to
    ''' anyone else holding this shipment.
    ''' </summary>
    Public ReadOnly Property RatedPackages() As RatedPackage()
        Get
            Return _ratedPackages
        End Get
    End Property

    Public ReadOnly Property TransportationChargeCurrencyCode() As String
        Get
            Return _transportationCurrency
        End Get
    End Property

    Public ReadOnly Property TransportationCharge() As Double
        Get
            Return _transportationCharge
        End Get
    End Property

    Public ReadOnly Property ServiceDescription() As String
        Get
            Return _serviceDescription
        End Get
    End Property

    Public ReadOnly Property IsServiceAvailableFlag() As Boolean
        Get
            Return _serviceAvailable
        End Get
    End Property

    Public ReadOnly Property ScheduledDeliveryTime() As String
        Get
            Return _scheduledDeliveryTime
        End Get
    End Property

    Public ReadOnly Property TotalChargeCurrencyCode() As String
        Get
            Return _totalChargeCurrency
        End Get
    End Property

    Public ReadOnly Property TotalCharge() As Double
        Get
            Return _totalCharge
        End Get
    End Property

    Public ReadOnly Property ServiceCharge() As Double
        Get
            Return _serviceCharge
        End Get
    End Property

    Public ReadOnly Property ServiceChargeCurrencyCode() As String
        Get
            Return _serviceChargeCurrency
        End Get
    End Property

    Public ReadOnly Property GuaranteedDaysToDelivery() As Integer
        Get
            Return _guaranteedDays
        End Get
    End Property

#End Region

#Region " Constructors "
    Public Sub New()

    End Sub

#End Region

End Class
