' Option settings for a rating request at two levels. Shipment options cover Saturday pickup and
' delivery, on-call air pickup and shipment COD; package options cover delivery confirmation,
' insured value and package COD, all exposed to COM through AutoDual class interfaces. Nested
' option objects are created with their owner and reached through read-only properties, so callers
' change them in place but cannot replace or clear them. Each Clone builds a new object and also
' clones the nested objects, so the copy shares no mutable option object with its source. Money is
' stored as Decimal but read and written as Double, and negative input is stored as zero.
Imports System.Runtime.InteropServices
Imports UPSRatingTool.UPSRatingService

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ShipmentServiceOptions

#Region " Constructor(s) / Termination "

    Public Sub New()

    End Sub

#End Region

#Region " Method(s) "

    ''' <summary>
    ''' The nested COD and on-call objects are cloned rather than copied by reference, so changing
    ''' the copy's COD amount leaves the original unchanged.
    ''' </summary>
    Friend Function Clone() As _ShipmentServiceOptions

        Dim aNewServiceOptions As New _ShipmentServiceOptions()
        With aNewServiceOptions
            .mSaturdayDeliveryFlag = Me.mSaturdayDeliveryFlag
            .mSaturdayPickupFlag = Me.mSaturdayPickupFlag
            .mOnCallAirInformation = Me.mOnCallAirInformation.Clone()
            .mCODInformation = Me.mCODInformation.Clone()
        End With
        Return aNewServiceOptions

    End Function

#End Region

#Region " Member Variables "

    Private mSaturdayPickupFlag As Boolean = False
    Private mSaturdayDeliveryFlag As Boolean = False
    Private mOnCallAirInformation As New _OnCallAir
    Private mCODInformation As New _ShipmentCOD

#End Region

#Region " Properties "

    ''' <summary>
    ''' Returns the live nested object: setting its members changes this options object and is not
    ''' carried into earlier clones.
    ''' </summary>
    Public ReadOnly Property CODInformation() As _ShipmentCOD
        Get
            Return mCODInformation
        End Get
    End Property

    Public ReadOnly Property OnCallAirInformation() As _OnCallAir
        Get
            Return mOnCallAirInformation
        End Get
    End Property

    Public Property SaturdayDeliveryFlag() As Boolean
        Get
            Return mSaturdayDeliveryFlag
        End Get
        Set(value As Boolean)
            If Not IsNothing(value) Then
                Me.mSaturdayDeliveryFlag = value
            End If
        End Set
    End Property

    Public Property SaturdayPickupFlag() As Boolean
        Get
            Return mSaturdayPickupFlag
        End Get
        Set(value As Boolean)
            If Not IsNothing(value) Then
                Me.mSaturdayPickupFlag = value
            End If
        End Set
    End Property

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _ShipmentCOD

#Region " Enumerations "

    ''' <summary>
    ''' Explicit, non-sequential values; a cast to Integer yields these numbers, not the member's
    ''' position.
    ''' </summary>
    Public Enum CODFundTypes
        Cash = 1
        AllOtherFunds = 9
    End Enum

#End Region

#Region " Constructor(s) / Termination "

    Public Sub New()

    End Sub

#End Region

#Region " Method(s) "

    Friend Function Clone() As _ShipmentCOD

        Dim aNewCOD As New _ShipmentCOD()
        With aNewCOD
            .mCurrencyCode = Me.mCurrencyCode
            .mFundType = Me.mFundType
            .mMonetaryValue = Me.mMonetaryValue
            .mActivationFlag = Me.mActivationFlag
        End With
        Return aNewCOD

    End Function

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Defaults describe an inactive COD of zero in USD until callers set them.
    ''' </summary>
    Private mFundType As CODFundTypes = CODFundTypes.Cash
    Private mMonetaryValue As Decimal = 0
    Private mCurrencyCode As CurrencyCodes = UPSRatingTool.UPSRatingService.CurrencyCodes.USD
    Private mActivationFlag As Boolean = False

#End Region

#Region " Constants "

    ''' <summary>
    ''' Holds the same constant as _PackageCOD, exposed only inside the assembly through CODCode.
    ''' </summary>
    Private Const mCODCode As Integer = 3                       ' COD

#End Region

#Region " Properties "

    Public Property FundType() As CODFundTypes
        Get
            Return mFundType
        End Get
        Set(value As CODFundTypes)
            If Not IsNothing(value) Then
                Me.mFundType = value
            End If
        End Set
    End Property

    Public Property ActivationFlag() As Boolean
        Get
            Return mActivationFlag
        End Get
        Set(value As Boolean)
            If Not IsNothing(value) Then
                Me.mActivationFlag = value
            End If
        End Set
    End Property

    Public Property CurrencyCode() As CurrencyCodes
        Get
            Return mCurrencyCode
        End Get
        Set(value As CurrencyCodes)
            If Not IsNothing(value) Then
                Me.mCurrencyCode = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Stored as Decimal, so the Double read back may differ slightly from the value set.
    ''' </summary>
    Public Property MonetaryValue() As Double
        Get
            Return Convert.ToDouble(mMonetaryValue)
        End Get
        Set(value As Double)
            ' Negative input stores 0; for example, -5 reads back as 0 and 12.5 as 12.5. NaN or a
            ' value beyond the Decimal range is not caught here, and Convert.ToDecimal throws
            ' OverflowException for it.
            If IsNothing(value) OrElse value < 0 Then
                Me.mMonetaryValue = 0
            Else
                Me.mMonetaryValue = Convert.ToDecimal(value)
            End If
        End Set
    End Property

    Friend ReadOnly Property CODCode() As Integer
        Get
            Return mCODCode
        End Get
    End Property

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _OnCallAir

#Region " Enumerations "

    Public Enum PickupDays
        SameDay = 1
        FutureDay = 2
    End Enum

    Public Enum MethodsScheduled
        Internet = 1
        Phone = 2
    End Enum

#End Region

#Region " Constructor(s) / Termination "

    Public Sub New()

    End Sub

#End Region

#Region " Member Variables "

    ''' <summary>
    ''' Defaults are the first member of each enum, giving codes "01" and "01" below.
    ''' </summary>
    Private mPickupDayCode As PickupDays = PickupDays.SameDay
    Private mMethodScheduledCode As MethodsScheduled = MethodsScheduled.Internet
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


    Friend Function Clone() As _OnCallAir

        Dim aNewOnCallAir As New _OnCallAir()
        With aNewOnCallAir
            .mMethodScheduledCode = Me.mMethodScheduledCode
            .mPickupDayCode = Me.mPickupDayCode
            .mActivationFlag = Me.mActivationFlag
        End With
        Return aNewOnCallAir

    End Function

    Public Property MethodScheduled() As MethodsScheduled
        Get
            Return mMethodScheduledCode
        End Get
        Set(value As MethodsScheduled)
            If Not IsNothing(value) Then Me.mMethodScheduledCode = value
        End Set
    End Property

    ''' <summary>
    ''' Prefixes "0" to the numeric value, so Phone (2) gives "02"; a value of 10 or more cast into
    ''' the enum would give three characters, such as "010".
    ''' </summary>
    Friend Function GetMethodCode() As String
        Return "0" & CInt(Me.mMethodScheduledCode).ToString()
    End Function

    Public Property PickupDay() As PickupDays
        Get
            Return mPickupDayCode
        End Get
        Set(value As PickupDays)
            If Not IsNothing(value) Then Me.mPickupDayCode = value
        End Set
    End Property

    ''' <summary>
    ''' Same two-character rule: FutureDay (2) gives "02".
    ''' </summary>
    Friend Function GetPickupDayCode() As String
        Return "0" & CInt(Me.mPickupDayCode).ToString()
    End Function

#End Region


End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _PackageServiceOptions

#Region " Enumerations "

    ''' <summary>
    ''' None is 0, the default, and there is no member for 1.
    ''' </summary>
    Public Enum DeliveryConfirmationServices
        None = 0
        SignatureRequired = 2
        AdultSignatureRequired = 3
    End Enum

#End Region

#Region " Constructor(s) / Termination "

    Public Sub New()

    End Sub

#End Region

    ''' <summary>
    ''' Clones the package COD object and copies the other fields, which are value types.
    ''' </summary>
    Friend Function Clone() As _PackageServiceOptions

        Dim aNewServiceOptions As New _PackageServiceOptions()
        With aNewServiceOptions
            .mCODInformation = Me.mCODInformation.Clone()
            .mDeliveryConfirmationService = Me.mDeliveryConfirmationService
            .mInsuredMonetaryValue = Me.mInsuredMonetaryValue
            .mInsuredValueCurrencyCode = Me.mInsuredValueCurrencyCode
        End With
        Return aNewServiceOptions

    End Function

#Region " Member Variables "

    Private mCODInformation As New _PackageCOD
    Private mDeliveryConfirmationService As DeliveryConfirmationServices = DeliveryConfirmationServices.None
    Private mInsuredValueCurrencyCode As CurrencyCodes = UPSRatingTool.UPSRatingService.CurrencyCodes.USD
    Private mInsuredMonetaryValue As Decimal = 0

#End Region

#Region " Properties "

    ''' <summary>
    ''' Zero and negative input both store 0, so -1 reads back as 0.
    ''' </summary>
    Public Property InsuredMonetaryValue() As Double
        Get
            Return Convert.ToDouble(mInsuredMonetaryValue)
        End Get
        Set(value As Double)
            If IsNothing(value) OrElse value <= 0 Then
                Me.mInsuredMonetaryValue = 0
            Else
                Me.mInsuredMonetaryValue = Convert.ToDecimal(value)
            End If
        End Set
    End Property

    Public Property InsuredValueCurrencyCode() As CurrencyCodes
        Get
            Return mInsuredValueCurrencyCode
        End Get
        Set(value As CurrencyCodes)
            If Not IsNothing(value) Then
                Me.mInsuredValueCurrencyCode = value
            End If
        End Set
    End Property

    Public Property DeliveryConfirmationService() As DeliveryConfirmationServices
        Get
            Return mDeliveryConfirmationService
        End Get
        Set(value As DeliveryConfirmationServices)
            If Not IsNothing(value) Then
                Me.mDeliveryConfirmationService = value
            End If
        End Set
    End Property

    Public ReadOnly Property CODInformation() As _PackageCOD
        Get
            Return mCODInformation
        End Get
    End Property

#End Region

End Class

<ClassInterface(ClassInterfaceType.AutoDual)> _
Public Class _PackageCOD

#Region " Enumerations "

    ''' <summary>
    ''' A separate enum from _ShipmentCOD.CODFundTypes despite the same name, so code must use
    ''' _PackageCOD.CODFundTypes here; the two are not interchangeable.
    ''' </summary>
    Public Enum CODFundTypes
        AllFundsAllowed = 0
        CashiersCheckOrMoneyOrder = 8
    End Enum

#End Region

#Region " Constructor(s) / Termination "

    Public Sub New()

    End Sub

#End Region

#Region " Method(s) "

    Friend Function Clone() As _PackageCOD

        Dim aNewPackageCOD As New _PackageCOD()
        With aNewPackageCOD
            .mCurrencyCode = Me.mCurrencyCode
            .mFundType = Me.mFundType
            .mMonetaryValue = Me.mMonetaryValue
            .mActivationFlag = Me.mActivationFlag
        End With
        Return aNewPackageCOD

    End Function

#End Region

#Region " Member Variables "

    Private mActivationFlag As Boolean = False
    ''' <summary>
    ''' The default fund type is AllFundsAllowed (0), unlike the shipment-level COD, which defaults
    ''' to Cash.
    ''' </summary>
    Private mFundType As CODFundTypes = CODFundTypes.AllFundsAllowed
    Private mMonetaryValue As Decimal = 0
    Private mCurrencyCode As CurrencyCodes = UPSRatingTool.UPSRatingService.CurrencyCodes.USD

#End Region

#Region " Constants "

    Private Const mCODCode As Integer = 3                       ' COD

#End Region

#Region " Properties "

    Friend ReadOnly Property CODCode() As Integer
        Get
            Return mCODCode
        End Get
    End Property

    Public Property CurrencyCode() As CurrencyCodes
        Get
            Return mCurrencyCode
        End Get
        Set(value As CurrencyCodes)
            If Not IsNothing(value) Then mCurrencyCode = value
        End Set
    End Property

    Public Property MonetaryValue() As Double
        Get
            Return Convert.ToDouble(mMonetaryValue)
        End Get
        Set(value As Double)
            ' Same clamping as the shipment COD: negative input becomes 0, and NaN or an
            ' out-of-range value throws in Convert.ToDecimal.
            If IsNothing(value) OrElse value < 0 Then
                Me.mMonetaryValue = 0
            Else
                Me.mMonetaryValue = Convert.ToDecimal(value)
            End If
        End Set
    End Property

    Public Property FundType() As CODFundTypes
        Get
            Return mFundType
        End Get
        Set(value As CODFundTypes)
            If Not IsNothing(value) Then
                Me.mFundType = value
            End If
        End Set
    End Property

    Public Property ActivationFlag() As Boolean
        Get
            Return mActivationFlag
        End Get
        Set(value As Boolean)
            If Not IsNothing(value) Then
                Me.mActivationFlag = value
            End If
        End Set
    End Property

#End Region

End Class
