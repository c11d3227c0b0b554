Imports UPSRatingTool.UPSRatingService
<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class RatingRecord

#Region " Private Members "

    ''' <summary>
    ''' The constructor creates the party data objects, and they are exposed only through read-only
    ''' properties, so callers edit them in place and can never replace them with Nothing.
    ''' </summary>
    Private m_Consignee As _ConsigneeData
    Private m_Shipper As _ShipperData
    Private m_AltShipFromData As _AltShipFromData
    ''' <summary>
    ''' Holds copies of Package, never the caller's instances, because every add, update, get and
    ''' remove goes through Package.Clone.
    ''' </summary>
    Private m_Packages As System.Collections.ArrayList
    Private m_CustomerClassificationCode As ClassificationCodes
    Private m_ShipmentServiceOptions As _ShipmentServiceOptions
    Private m_PickUpTypeCode As PickUpTypeCodes
    Private m_AdditionalHandlingRequired As Boolean
    Private m_ReqNegotiatedRates As Boolean

#End Region

#Region " Enumerations "
    ''' <summary>
    ''' The member values match the two-digit strings GetPickUpTypeCodeValue returns, except None,
    ''' which maps to an empty string.
    ''' </summary>
    Enum PickUpTypeCodes
        None = 0
        DailyPickup = 1
        CustomerCounter = 3
        OneTimePickup = 6
        OnCallAir = 7
        SuggestedRetailRates = 11
        LetterCenter = 19
        AirServiceCenter = 20
    End Enum

    Enum ClassificationCodes
        None = 0
        Wholesale = 1
        Occasional = 3
        Retail = 4
    End Enum
#End Region

#Region " Public Constructor "
    Public Sub New()
        m_Packages = New System.Collections.ArrayList
        m_ShipmentServiceOptions = New _ShipmentServiceOptions
        m_AdditionalHandlingRequired = False

        m_PickUpTypeCode = PickUpTypeCodes.None
        m_CustomerClassificationCode = ClassificationCodes.None
        m_Consignee = New _ConsigneeData
        m_Shipper = New _ShipperData
        m_AltShipFromData = New _AltShipFromData
        m_ReqNegotiatedRates = False
    End Sub
#End Region

#Region " Public properties "

    Public ReadOnly Property AlternateShipFromInformation() As _AltShipFromData
        Get
            Return m_AltShipFromData
        End Get
    End Property

    Public ReadOnly Property ShipperInformation() As _ShipperData
        Get
            Return m_Shipper
        End Get
    End Property

    Public ReadOnly Property ConsigneeInformation() As _ConsigneeData
        Get
            Return m_Consignee
        End Get
    End Property

#End Region

#Region " Public Methods "

    Public Function UpdatePackageInShipment(ByVal Index As Integer, ByVal NewPackage As Package) As Boolean

        ' IsNothing on an Integer is never True, so the bounds check does the work; a valid index
        ' runs from 0 to Count - 1.
        If IsNothing(Index) OrElse Index < 0 OrElse Index >= m_Packages.Count OrElse IsNothing(NewPackage) Then
            Return False
        End If

        Try
            ' A clone is stored, so later changes to NewPackage do not affect the shipment. To
            ' change a stored package, call this method again.
            m_Packages.Item(Index) = NewPackage.Clone
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub RemoveAllPackagesFromShipment()
        m_Packages.Clear()
    End Sub

    Public Function RemovePackageFromShipment(ByVal Index As Integer) As Package
        If IsNothing(Index) OrElse Index < 0 OrElse Index >= m_Packages.Count Then
            ' An out-of-range index returns a new default package instead of throwing. Check the
            ' index against GetPackageCountInShipment first if the difference matters.
            Return New Package
        End If
        ' The copy is taken before RemoveAt. Later packages shift down, so with three packages,
        ' removing index 1 returns the second package and the third moves to index 1.
        Dim ToRemove As Package = m_Packages.Item(Index).Clone
        m_Packages.RemoveAt(Index)
        Return ToRemove
    End Function

    Public Function GetPackageFromShipment(ByVal Index As Integer) As Package
        If IsNothing(Index) OrElse Index < 0 OrElse Index >= m_Packages.Count Then
            Return New Package
        End If
        ' Returns a copy, so editing it changes nothing in the shipment until it is passed to
        ' UpdatePackageInShipment.
        Return m_Packages.Item(Index).Clone
    End Function

    Public ReadOnly Property GetPackageCountInShipment() As Integer
        Get
            Return m_Packages.Count
        End Get
    End Property

    Public Function AddPackageToShipment(ByVal PackageToAdd As Package) As Boolean
        If IsNothing(PackageToAdd) Then
            Return False
        End If
        Try
            ' The catch covers a failure in Clone or Add; in either case the list is left
            ' unchanged and False is returned.
            Dim NewPackage As Package = PackageToAdd.Clone
            m_Packages.Add(NewPackage)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public ReadOnly Property ShipmentServiceOptions() As _ShipmentServiceOptions
        Get
            Return m_ShipmentServiceOptions
        End Get
    End Property

    Public Property ClassificationCode() As ClassificationCodes
        Get
            Return m_CustomerClassificationCode
        End Get
        Set(ByVal Value As ClassificationCodes)
            If Not IsNothing(Value) Then
                m_CustomerClassificationCode = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Only Wholesale, Occasional and Retail have codes; None or any other value yields an empty
    ''' string.
    ''' </summary>
    Friend Function GetClassificationCodeValue() As String
        Dim Code As String = ""
        Select Case m_CustomerClassificationCode
            Case ClassificationCodes.Occasional
                Code = "03"
            Case ClassificationCodes.Retail
                Code = "04"
            Case ClassificationCodes.Wholesale
                Code = "01"
        End Select
        Return Code
    End Function

    Friend Function GetPickUpTypeCodeValue() As String
        Dim Code As String = ""
        Select Case m_PickUpTypeCode
            Case PickUpTypeCodes.DailyPickup
                Code = "01"
            Case PickUpTypeCodes.CustomerCounter
                Code = "03"
            Case PickUpTypeCodes.OneTimePickup
                Code = "06"
            Case PickUpTypeCodes.OnCallAir
                Code = "07"
            Case PickUpTypeCodes.SuggestedRetailRates
                Code = "11"
            Case PickUpTypeCodes.LetterCenter
                Code = "19"
            Case PickUpTypeCodes.AirServiceCenter
                Code = "20"
        End Select
        Return Code
    End Function

    Property PickUpTypeCode() As PickUpTypeCodes
        Get
            Return m_PickUpTypeCode
        End Get
        Set(ByVal Value As PickUpTypeCodes)
            If Not IsNothing(Value) Then
                m_PickUpTypeCode = Value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The checks run in a fixed order and only the first failure is reported. The order is shipper
    ''' country, consignee country, the alternate ship-from country when its activation flag is set,
    ''' at least one package, then a shipper account number when negotiated rates are requested.
    ''' </summary>
    Friend Function ValidateForRating(ByRef IsNotValidReason As String) As Boolean
        If m_Shipper.CountryCode = "" Then
            IsNotValidReason = "SHIPPER COUNTRY CODE IS REQUIRED"
        ElseIf m_Consignee.CountryCode = "" Then
            IsNotValidReason = "CONSIGNEE COUNTRY CODE IS REQUIRED"
        ElseIf m_AltShipFromData.ActivationFlag AndAlso m_AltShipFromData.CountryCode = "" Then
            IsNotValidReason = "ALTERNATE SHIP FROM COUNTRY CODE IS REQUIRED WHEN ACTIVATION FLAG IS SET TO TRUE"
        ElseIf m_Packages.Count = 0 Then
            IsNotValidReason = "NO PACKAGES TO RATE"
        ElseIf Me.m_ReqNegotiatedRates AndAlso m_Shipper.UPSAccountNumber = "" Then
            IsNotValidReason = "UPS SHIPPER NUMBER REQUIRED WHEN REQUESTING NEGOTIATED RATES"
        Else
            Dim CurPack As Package

            ' Runs only when every shipment-level check passed, and a weight of 0 fails only for
            ' CustomerSuppliedPackage. With package 1 a Tube of 0 lb and package 2 a
            ' CustomerSuppliedPackage of 0 lb, the reason reads "PACKAGE # 2: ...". Exit For
            ' leaves any later packages unchecked.
            For i As Integer = 0 To m_Packages.Count - 1
                CurPack = CType(m_Packages.Item(i), Package)
                If CurPack.Weight = 0 AndAlso CurPack.ParcelType = Package.ParcelTypes.CustomerSuppliedPackage Then
                    IsNotValidReason = "PACKAGE # " & CStr(i + 1) & ": WEIGHT IS REQUIRED FOR PARCEL TYPE CUSTOMER SUPPLIED PACKAGE"
                    Exit For
                End If
            Next

        End If

        ' Success is judged by the reason being empty, so the caller must pass in an empty string
        ' or Nothing, which VB compares equal to "". A non-empty incoming value makes a record
        ' that passes every check return False.
        Return IsNotValidReason = ""
    End Function

    Property RequestNegotiatedRates() As Boolean
        Get
            Return m_ReqNegotiatedRates
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                m_ReqNegotiatedRates = Value
            End If
        End Set
    End Property

#End Region

End Class
