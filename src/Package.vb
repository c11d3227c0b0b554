Imports UPSRatingTool.UPSRatingService
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class Package

#Region " Private Members "
    ''' <summary>
    ''' A new package starts as a letter or express envelope with zero size and weight, measured in
    ''' pounds, with no oversize indicator.
    ''' </summary>
    Private m_ParcelType As ParcelTypes = ParcelTypes.LetterOrExpressEnvelope
    Private m_Height As Decimal = 0
    Private m_Width As Decimal = 0
    Private m_Length As Decimal = 0
    Private m_WeightInLbs As Decimal = 0
    Private m_WeightUnitOfMeasure As WeightUnitOfMeasures = WeightUnitOfMeasures.LBS
    Private m_OversizeIndicator As OversizeIndicators = OversizeIndicators.None
    ''' <summary>
    ''' Each package holds its own options object, and Clone sets the copy's options to the result
    ''' of the options' own Clone rather than to the same reference.
    ''' </summary>
    Private m_PackageServiceOptions As _PackageServiceOptions = New _PackageServiceOptions()
    Private m_AdditionalHandlingFlag As Boolean = False
#End Region

#Region " Enumerations "
    ''' <summary>
    ''' TranslatePackageType emits these numeric values, so changing a member's number changes the
    ''' code that is sent for it.
    ''' </summary>
    Enum ParcelTypes
        LetterOrExpressEnvelope = 1
        CustomerSuppliedPackage = 2
        Tube = 3
        Pak = 4
        ExpressBox = 21
        TenKGBox = 25
        TwentyFiveKGBox = 24
    End Enum

    Enum OversizeIndicators
        None = 0
        OS1 = 1
        OS2 = 2
        OS3 = 3
    End Enum
#End Region

#Region " Constructors "
    Sub New()

    End Sub

    ''' <summary>
    ''' Copies the fields one by one. RatingRecord stores and returns only these copies, so changes
    ''' a caller makes to its own Package after adding it do not reach the stored one.
    ''' </summary>
    Public Function Clone() As Package
        Dim pack As New Package

        pack.m_AdditionalHandlingFlag = m_AdditionalHandlingFlag
        pack.m_OversizeIndicator = m_OversizeIndicator
        pack.m_Height = m_Height
        pack.m_Length = m_Length
        pack.m_Width = m_Width
        pack.m_WeightInLbs = m_WeightInLbs
        pack.m_ParcelType = m_ParcelType
        pack.m_PackageServiceOptions = m_PackageServiceOptions.Clone()
        pack.m_WeightUnitOfMeasure = m_WeightUnitOfMeasure

        Return pack
    End Function
#End Region

#Region " Public properties "
    ''' <summary>
    ''' Formats the parcel type as a two-character code. Members 1 to 4 get a leading zero ("01" to
    ''' "04"). ExpressBox gives "21", TwentyFiveKGBox gives "24" and TenKGBox gives "25".
    ''' </summary>
    Friend ReadOnly Property TranslatePackageType() As String
        Get
            Select Case m_ParcelType
                Case ParcelTypes.CustomerSuppliedPackage, ParcelTypes.Pak, ParcelTypes.LetterOrExpressEnvelope, ParcelTypes.Tube
                    Return "0" & CStr(CInt(m_ParcelType))
                ' Any other value, including an integer not named in the enum, is emitted without
                ' padding, so 7 becomes "7".
                Case Else
                    Return CStr(CInt(m_ParcelType))
            End Select
        End Get
    End Property

    Public ReadOnly Property CalculatePackageDimensions() As Integer
        Get
            ' Adds twice the sum of width and height to the length, then rounds up to a whole
            ' number. For L 10, W 5.5 and H 4.25 the sum is 10 + 2 × 9.75 = 29.5, which is
            ' returned as 30.
            Return CInt(Math.Ceiling(CDbl(((m_Width + m_Height) * 2) + m_Length)))
        End Get
    End Property

    Public Property AdditionalHandlingFlag() As Boolean
        Get
            Return m_AdditionalHandlingFlag
        End Get
        Set(ByVal Value As Boolean)
            ' Value is a Boolean, so IsNothing is never True and every assignment is stored; the
            ' same holds for the enum setters below.
            If Not IsNothing(Value) Then
                m_AdditionalHandlingFlag = Value
            End If
        End Set
    End Property


    Public ReadOnly Property ServiceOptions() As _PackageServiceOptions
        Get
            Return m_PackageServiceOptions
        End Get
    End Property

    Public Property OversizeIndicator() As OversizeIndicators
        Get
            Return m_OversizeIndicator
        End Get
        Set(ByVal Value As OversizeIndicators)
            If Not IsNothing(Value) Then
                m_OversizeIndicator = Value
            End If
        End Set
    End Property

    Public Property WeightUnitOfMeasure() As WeightUnitOfMeasures
        Get
            Return m_WeightUnitOfMeasure
        End Get
        Set(ByVal Value As WeightUnitOfMeasures)
            If Not IsNothing(Value) Then
                m_WeightUnitOfMeasure = Value
            End If
        End Set
    End Property

    Public Property Weight() As Double
        Get
            Return Me.m_WeightInLbs
        End Get
        Set(ByVal Value As Double)
            ' Negative weights are clamped to 0. Unlike the dimensions, the weight is stored
            ' without rounding. CDec throws OverflowException for NaN and for values outside the
            ' Decimal range.
            If IsNothing(Value) OrElse Value < 0 Then
                Me.m_WeightInLbs = 0
            Else
                Me.m_WeightInLbs = CDec(Value)
            End If
        End Set
    End Property

    Public Property DimensionsLengthInInches() As Double
        Get
            Return m_Length
        End Get
        Set(ByVal Value As Double)
            If IsNothing(Value) OrElse Value < 0 Then
                Me.m_Length = 0
            Else
                ' Decimal.Round uses banker's rounding, so 10.125 is stored as 10.12 and 10.135 as
                ' 10.14. Width and height follow the same rule.
                Me.m_Length = Decimal.Round(CDec(Value), 2)
            End If
        End Set
    End Property

    Public Property DimensionsWidthInInches() As Double
        Get
            Return m_Width
        End Get
        Set(ByVal Value As Double)
            If IsNothing(Value) OrElse Value < 0 Then
                Me.m_Width = 0
            Else
                Me.m_Width = Decimal.Round(CDec(Value), 2)
            End If
        End Set
    End Property

    Public Property DimensionsHeightInInches() As Double
        Get
            Return m_Height
        End Get
        Set(ByVal Value As Double)
            If IsNothing(Value) OrElse Value < 0 Then
                Me.m_Height = 0
            Else
                Me.m_Height = Decimal.Round(CDec(Value), 2)
            End If
        End Set
    End Property

    Public Property ParcelType() As ParcelTypes
        Get
            Return m_ParcelType
        End Get
        Set(ByVal Value As ParcelTypes)
            ' Any integer cast to ParcelTypes is accepted here, so TranslatePackageType can
            ' receive values that are not listed.
            If Not IsNothing(Value) Then
                m_ParcelType = Value
            End If
        End Set
    End Property
#End Region

End Class
