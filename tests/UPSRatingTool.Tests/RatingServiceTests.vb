''' <summary>
''' Rates through UPSRatingService as a caller does, against the stand-in server. The proxy
''' settings and the address are shared by every request, so these tests share one class and run
''' one at a time.
''' </summary>
Public Class RatingServiceTests
    Implements IClassFixture(Of RatingServerFixture)

    ''' <summary>
    ''' Its Url is what each test restores UPS_RATE_URL to after pointing the variable elsewhere.
    ''' </summary>
    Private ReadOnly m_Server As RatingServerFixture

    Public Sub New(ByVal server As RatingServerFixture)
        m_Server = server
    End Sub

    ''' <summary>
    ''' Tests begin behind the licence check: this sets the stand-in licence's private field.
    ''' </summary>
    Private Shared Function UnlockedService() As UPSRatingService
        Dim service As New UPSRatingService
        ' GetField returns Nothing when no field has that name, so renaming m_License here or
        ' m_Unlocked in the licence class makes this line or the next throw NullReferenceException
        ' before the test sends anything.
        Dim license As Object = GetType(UPSRatingService).GetField("m_License", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(service)
        ' Only this instance's licence is unlocked; a service made with New, as in
        ' LockedToolRefusesAndPostsNothing, stays locked.
        license.GetType().GetField("m_Unlocked", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(license, True)
        Return service
    End Function

    Private Shared Function Credentials() As UpsLicense
        ' All three credentials are non-empty, so the server's credential check passes.
        Return New UpsLicense With {.UPSUserID = "shipper", .UPSPassword = "secret", .UPSAccessLicenseNumber = "ACCESS1"}
    End Function

    ''' <summary>
    ''' A boxed 5 lb package billed on its dimensional weight of 15 lb, insured for 250, and a
    ''' 12.3 lb package with additional handling, to a residential address.
    ''' </summary>
    Private Shared Function DomesticRecord() As RatingRecord
        Dim record As New RatingRecord
        record.ShipperInformation.CountryCode = "US"
        record.ShipperInformation.PostalCode = "10001"
        record.ConsigneeInformation.CountryCode = "US"
        record.ConsigneeInformation.PostalCode = "90001"
        record.ConsigneeInformation.ResidentialAddressFlag = True
        ' Dimensional weight is 20 × 10 × 10 / 139 = 14.39, above the 5 lb actual weight, so the
        ' server bills the ceiling, 15 lb, and adds a warning for package 1.
        Dim boxed As New Package With {.ParcelType = Package.ParcelTypes.CustomerSuppliedPackage, .Weight = 5,
            .DimensionsLengthInInches = 20, .DimensionsWidthInInches = 10, .DimensionsHeightInInches = 10}
        ' Insurance costs 0.50 for each started 100: 250 / 100 = 2.5, ceiling 3, so 1.50.
        boxed.ServiceOptions.InsuredMonetaryValue = 250
        record.AddPackageToShipment(boxed)
        ' No dimensions, so its dimensional weight is 0 and 12.3 lb is billed rounded up to 13;
        ' additional handling adds 15.00, and with the residential 4.00 the record's options come
        ' to 1.50 + 15.00 + 4.00 = 20.50.
        record.AddPackageToShipment(New Package With {.ParcelType = Package.ParcelTypes.CustomerSuppliedPackage,
            .Weight = 12.3, .AdditionalHandlingFlag = True})
        Return record
    End Function

    <Fact>
    Public Sub RateOneServicePricesTheShipmentAndEachPackage()
        Dim record As RatingRecord = DomesticRecord()
        ' With this pickup type and an active OnCallAir the request carries
        ' ShipmentServiceOptions/OnCallAir, which the server charges 5.00, raising the options to
        ' 25.50.
        record.PickUpTypeCode = RatingRecord.PickUpTypeCodes.OnCallAir
        record.ShipmentServiceOptions.OnCallAirInformation.ActivationFlag = True
        record.ShipmentServiceOptions.OnCallAirInformation.PickupDay = _OnCallAir.PickupDays.FutureDay
        record.ShipmentServiceOptions.OnCallAirInformation.MethodScheduled = _OnCallAir.MethodsScheduled.Phone
        ' A shipper number together with RequestNegotiatedRates makes the server add a negotiated
        ' total at 90 percent rounded to cents, 58.30 × 0.9 = 52.47; without the number the tool
        ' refuses the request.
        record.ShipperInformation.UPSAccountNumber = "A1B2C3"
        record.RequestNegotiatedRates = True

        Dim rate As RateResponse = UnlockedService().RequestRate(Credentials(), record, UPSRatingService.Services.Ground)

        Assert.True(rate.TransactionSuccessful, rate.TransactionErrorMessage)
        Assert.Contains("<PickupType><Code>07</Code></PickupType>", rate.RequestXMLDoc)
        Assert.Contains("<PickupDay>02</PickupDay><Method>02</Method>", rate.RequestXMLDoc)
        Assert.Equal("Ground", rate.ServiceDescription)
        Assert.True(rate.IsServiceAvailableFlag)
        ' Ground: 8.00 a package and 0.60 a billed pound; options 1.50 insurance, 15.00 handling,
        ' 4.00 residential and 5.00 on-call air.
        Assert.Equal(32.8, rate.TransportationCharge, 2)
        ' Transport is 17.00 + 15.80 = 32.80 for 15 and 13 billed pounds, the service charge is
        ' the record's 20.50 plus 5.00 on-call, and the trailing 2 compares to two decimal places.
        Assert.Equal(25.5, rate.ServiceCharge, 2)
        Assert.Equal(58.3, rate.TotalCharge, 2)
        Assert.Equal("USD", rate.TotalChargeCurrencyCode)
        Assert.Equal(52.47, rate.NegotiatedRatesTotalCharge, 2)
        ' The billed pounds 15 + 13 are summed, not the 12.3 lb actual weight of package 2.
        Assert.Equal(28.0, rate.BillingWeight)
        ' The server sends an empty GuaranteedDaysToDelivery for Ground, which the response reads
        ' as 0.
        Assert.Equal(0, rate.GuaranteedDaysToDelivery)
        ' The server's warning text arrives upper-cased and with its trailing space trimmed.
        Assert.Equal("PACKAGE 1 IS BILLED ON ITS DIMENSIONAL WEIGHT.", rate.TransactionWarningMessage)
        Assert.Equal(2, rate.RatedPackages.Length)
        Assert.Equal(15.0, rate.RatedPackages(0).BillingWeight)
        ' Package 1: 8.00 + 0.60 × 15 = 17.00 transport plus 1.50 insurance.
        Assert.Equal(18.5, rate.RatedPackages(0).TotalCharge, 2)
        Assert.Equal(13.0, rate.RatedPackages(1).BillingWeight)
        ' Package 2: 8.00 + 0.60 × 13 = 15.80, and 15.80 + 15.00 handling = 30.80.
        Assert.Equal(15.8, rate.RatedPackages(1).TransportationCharge, 2)
        Assert.Equal(30.8, rate.RatedPackages(1).TotalCharge, 2)
    End Sub

    <Fact>
    Public Sub RateShopGivesEveryServiceOfTheRoute()
        ' No service is named, and the server answers with every service it offers between the two
        ' countries, here the seven domestic ones since both addresses are in US.
        Dim shop As RateShopResponse = UnlockedService().RequestRateShop(Credentials(), DomesticRecord())

        Assert.True(shop.TransactionSuccessful, shop.TransactionErrorMessage)
        Dim domestic As UPSRatingService.Services() = {UPSRatingService.Services.NextDayAir, UPSRatingService.Services.SecondDayAir,
            UPSRatingService.Services.Ground, UPSRatingService.Services.ThreeDaySelect, UPSRatingService.Services.NextDayAirSaver,
            UPSRatingService.Services.NextDayAirEAM, UPSRatingService.Services.SecondDayAirEAM}
        For Each service As UPSRatingService.Services In domestic
            ' The indexer takes a Services value and returns that service's RatedShipment.
            Assert.True(shop(service).IsServiceAvailableFlag, service.ToString())
            Assert.Equal(service.ToString(), shop(service).ServiceDescription)
            Assert.Equal(2, shop(service).RatedPackages.Length)
        Next
        ' The enumerator yields only shipments in the reply, so its count checks that nothing
        ' outside the route was added.
        Dim count As Integer = 0
        Dim shipments As IDictionaryEnumerator = shop.GetRatedShipmentsEnumerator
        While shipments.MoveNext()
            count += 1
        End While
        Assert.Equal(domestic.Length, count)

        ' Next Day Air: 25.00 a package and 2.50 a billed pound, plus 20.50 in options.
        Dim nextDay As RatedShipment = shop(UPSRatingService.Services.NextDayAir)
        ' 25.00 + 2.50 × 15 = 62.50 and 25.00 + 2.50 × 13 = 57.50 give 120.00 transport, plus
        ' 20.50 options is 140.50; the day and time come from the server's table.
        Assert.Equal(140.5, nextDay.TotalCharge, 2)
        Assert.Equal(1, nextDay.GuaranteedDaysToDelivery)
        Assert.Equal("10:30 A.M.", nextDay.ScheduledDeliveryTime)

        ' World Wide Express is not offered from US to US, yet the indexer still returns a
        ' shipment for it: unavailable, named after the enum member and with a zero charge.
        Dim offRoute As RatedShipment = shop(UPSRatingService.Services.WorldWideExpress)
        Assert.False(offRoute.IsServiceAvailableFlag)
        Assert.Equal("WorldWideExpress", offRoute.ServiceDescription)
        Assert.Equal(0.0, offRoute.TotalCharge)
    End Sub

    <Fact>
    Public Sub AmountsAreWrittenAndReadWithPointDecimalsUnderACommaCulture()
        Dim record As RatingRecord = DomesticRecord()
        Dim boxed As Package = record.GetPackageFromShipment(0)
        ' 20.5 × 10 × 10 / 139 = 14.75 still rounds up to 15 lb, so the total stays 32.80
        ' transport + 20.50 options = 53.30.
        boxed.DimensionsLengthInInches = 20.5
        ' GetPackageFromShipment returns a copy, so the change reaches the record only through
        ' UpdatePackageInShipment.
        record.UpdatePackageInShipment(0, boxed)
        Dim culture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        Try
            ' de-DE writes decimals with a comma, while the server parses with the invariant
            ' culture, where a comma is a thousands separator, so "12,3" would be read as 123 and
            ' billed at 123 lb; the 13.0 checks below catch that.
            Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Dim service As UPSRatingService = UnlockedService()
            Dim rate As RateResponse = service.RequestRate(Credentials(), record, UPSRatingService.Services.Ground)
            Assert.True(rate.TransactionSuccessful, rate.TransactionErrorMessage)
            Assert.Contains("<Length>20.5</Length>", rate.RequestXMLDoc)
            Assert.Contains("<Weight>12.3</Weight>", rate.RequestXMLDoc)
            ' The reply's amounts are written with a point, so this also checks that they are read
            ' correctly under the comma culture.
            Assert.Equal(53.3, rate.TotalCharge, 2)
            Assert.Equal(13.0, rate.RatedPackages(1).BillingWeight)

            ' The rate-shop request is checked too, under the same culture, through its Ground
            ' shipment.
            Dim ground As RatedShipment = service.RequestRateShop(Credentials(), record)(UPSRatingService.Services.Ground)
            Assert.Equal(53.3, ground.TotalCharge, 2)
            Assert.Equal(13.0, ground.RatedPackages(1).BillingWeight)
        Finally
            ' CurrentCulture belongs to the thread, so restoring it keeps the comma culture out of
            ' later tests on this thread.
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub MarkupIsEscapedOnceAndTheCallersObjectsKeepTheirValues()
        Dim record As RatingRecord = DomesticRecord()
        ' Each value holds & and <, which must appear in the request escaped exactly once; a
        ' second escaping would show &amp;amp; and fail the Contains checks.
        record.ConsigneeInformation.City = "A & <B"
        record.ShipperInformation.UPSAccountNumber = "AB&<1"
        Dim license As UpsLicense = Credentials()
        license.UPSPassword = "p&<ss"

        Dim rate As RateResponse = UnlockedService().RequestRate(license, record, UPSRatingService.Services.Ground)

        Assert.True(rate.TransactionSuccessful, rate.TransactionErrorMessage)
        Assert.Contains("<City>A &amp; &lt;B</City>", rate.RequestXMLDoc)
        Assert.Contains("<ShipperNumber>AB&amp;&lt;1</ShipperNumber>", rate.RequestXMLDoc)
        Assert.Contains("<Password>p&amp;&lt;ss</Password>", rate.RequestXMLDoc)
        ' Escaping must happen only in the request text, never written back into the record or the
        ' licence.
        Assert.Equal("A & <B", record.ConsigneeInformation.City)
        Assert.Equal("AB&<1", record.ShipperInformation.UPSAccountNumber)
        Assert.Equal("p&<ss", license.UPSPassword)
    End Sub

    <Fact>
    Public Sub LockedToolRefusesAndPostsNothing()
        ' Made with New, not UnlockedService, so its licence stays locked.
        Dim locked As New UPSRatingService
        Dim rate As RateResponse = locked.RequestRate(Credentials(), DomesticRecord(), UPSRatingService.Services.Ground)
        Assert.False(rate.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", rate.TransactionErrorMessage)
        ' An empty RequestXMLDoc shows that no request was built, so nothing reached the server.
        Assert.Equal("", rate.RequestXMLDoc)

        Dim shop As RateShopResponse = locked.RequestRateShop(Credentials(), DomesticRecord())
        Assert.False(shop.TransactionSuccessful)
        Assert.Equal("DLL HAS NOT BEEN UNLOCKED", shop.TransactionErrorMessage)
        Assert.Equal("", shop.RequestXMLDoc)
    End Sub

    <Fact>
    Public Sub WhatCannotBeRatedIsRefusedBeforeSending()
        Dim service As UPSRatingService = UnlockedService()
        ' Each case asserts failure and an empty RequestXMLDoc, meaning the tool refused before
        ' posting, and returns the message; each record below differs from DomesticRecord in one
        ' way only.
        Dim Refusal = Function(record As RatingRecord, license As UpsLicense) As String
                          Dim rate As RateResponse = service.RequestRate(license, record, UPSRatingService.Services.Ground)
                          Assert.False(rate.TransactionSuccessful)
                          Assert.Equal("", rate.RequestXMLDoc)
                          Return rate.TransactionErrorMessage
                      End Function

        Dim empty As RatingRecord = DomesticRecord()
        empty.RemoveAllPackagesFromShipment()
        Assert.Equal("NO PACKAGES TO RATE", Refusal(empty, Credentials()))

        Dim noCountry As RatingRecord = DomesticRecord()
        noCountry.ShipperInformation.CountryCode = ""
        Assert.Equal("SHIPPER COUNTRY CODE IS REQUIRED", Refusal(noCountry, Credentials()))

        Dim negotiated As RatingRecord = DomesticRecord()
        ' Negotiated rates are asked for while UPSAccountNumber stays unset.
        negotiated.RequestNegotiatedRates = True
        Assert.Equal("UPS SHIPPER NUMBER REQUIRED WHEN REQUESTING NEGOTIATED RATES", Refusal(negotiated, Credentials()))

        Assert.Equal("INVALID UPS PASSWORD IN LICENSE OBJECT",
            Refusal(DomesticRecord(), New UpsLicense With {.UPSUserID = "shipper", .UPSAccessLicenseNumber = "ACCESS1"}))

        ' Connection returns RatingHelpers.Connection, not a per-instance object, so ProxyEnabled
        ' is turned off again in Finally; left on, later tests would go through this proxy.
        Try
            service.Connection.ProxyEnabled = True
            service.Connection.ProxyID = ""
            service.Connection.ProxyPassword = "secret"
            service.Connection.ProxyAddress = "localhost"
            ' The rate-shop call is refused the same way, so the proxy check covers that path too.
            Dim shop As RateShopResponse = service.RequestRateShop(Credentials(), DomesticRecord())
            Assert.False(shop.TransactionSuccessful)
            Assert.Equal("PROXY ID IS REQUIRED WHEN PROXY IS ENABLED", shop.TransactionErrorMessage)
        Finally
            service.Connection.ProxyEnabled = False
        End Try
    End Sub

    <Fact>
    Public Sub ServerFailuresAreReported()
        Dim service As UPSRatingService = UnlockedService()
        Dim abroad As RatingRecord = DomesticRecord()
        ' With the consignee in Canada the server offers only international services; Ground, code
        ' 03, is not among them, so the server answers with error 9003.
        abroad.ConsigneeInformation.CountryCode = "CA"
        abroad.ConsigneeInformation.PostalCode = "M5V 2T6"
        Dim rate As RateResponse = service.RequestRate(Credentials(), abroad, UPSRatingService.Services.Ground)
        Assert.False(rate.TransactionSuccessful)
        Assert.Equal("THE REQUESTED SERVICE IS NOT OFFERED BETWEEN THESE COUNTRIES", rate.TransactionErrorMessage)
        ' The server's error code is passed through unchanged while its message arrives
        ' upper-cased.
        Assert.Equal("9003", rate.TransactionErrorCode)

        Try
            ' FreePort stops its probe listener before returning, so nothing listens on that port
            ' and the connection fails.
            Environment.SetEnvironmentVariable("UPS_RATE_URL", "http://localhost:" & RatingServerFixture.FreePort() & "/ups.app/xml/Rate")
            Dim shop As RateShopResponse = service.RequestRateShop(Credentials(), DomesticRecord())
            Assert.False(shop.TransactionSuccessful)
            Assert.Equal("ERROR COMMUNICATING WITH UPS", shop.TransactionErrorMessage)
        Finally
            ' UPS_RATE_URL is process-wide, so the fixture's address is restored for the tests
            ' that follow.
            Environment.SetEnvironmentVariable("UPS_RATE_URL", m_Server.Url)
        End Try
    End Sub

    <Fact>
    Public Sub RequestsGoThroughTheProxySet()
        Dim service As UPSRatingService = UnlockedService()
        Try
            ' A name under .invalid never resolves, so success here means the request went to the
            ' proxy, the fixture's server at localhost on Port, whose wildcard prefix serves it.
            Environment.SetEnvironmentVariable("UPS_RATE_URL", "http://ups-rating.invalid/ups.app/xml/Rate")
            service.Connection.ProxyEnabled = True
            service.Connection.ProxyID = "proxyuser"
            service.Connection.ProxyPassword = "secret"
            service.Connection.ProxyAddress = "localhost"
            service.Connection.ProxyPort = m_Server.Port
            Dim rate As RateResponse = service.RequestRate(Credentials(), DomesticRecord(), UPSRatingService.Services.Ground)
            Assert.True(rate.TransactionSuccessful, rate.TransactionErrorMessage)
            ' Same record and service as the comma-culture test, so the same 53.30.
            Assert.Equal(53.3, rate.TotalCharge, 2)
        Finally
            service.Connection.ProxyEnabled = False
            Environment.SetEnvironmentVariable("UPS_RATE_URL", m_Server.Url)
        End Try
    End Sub

End Class
