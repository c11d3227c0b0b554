''' <summary>
''' Read-only view of one package's rating result. It holds the billing weight and its unit, the
''' actual weight, and the transportation, service and total charges, each paired with a currency
''' code. The values sit in Friend Decimal fields that code in the assembly fills, and the getters
''' widen them to Double, so callers may see small binary rounding differences from the stored
''' decimal. A new instance reports zeros and empty strings until it is populated.
''' </summary>
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class RatedPackage

#Region " Private Members "
    Friend _serviceChargeCurrency As String = ""
    ''' <summary>
    ''' Kept as Decimal so amounts stay exact until a getter converts them.
    ''' </summary>
    Friend _serviceCharge As Decimal = 0
    Friend _transportationCharge As Decimal = 0
    Friend _totalCharge As Decimal = 0
    Friend _totalChargeCurrency As String = ""
    Friend _transportationCurrency As String = ""
    Friend _weight As Decimal = 0
    Friend _billingWeight As Decimal = 0
    Friend _billingWeightUnit As String = ""
#End Region

#Region " Public Properties "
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

    Public ReadOnly Property Weight() As Double
        Get
            Return _weight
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
#End Region

#Region " Constructors "
    Public Sub New()

    End Sub

#End Region
End Class
