' Rates a two-package shipment for Ground, then for every service, and prints the results.
Module Program
    ''' <summary>
    ''' The record is filled in place through its ShipperInformation and ConsigneeInformation
    ''' objects, then one UPSRatingService answers both the Ground request and the rate shop.
    ''' </summary>
    Sub Main()
        Dim record As New RatingRecord
        record.ShipperInformation.City = "New York"
        record.ShipperInformation.StateProvinceCode = "NY"
        record.ShipperInformation.PostalCode = "10001"
        record.ShipperInformation.CountryCode = "US"
        record.ConsigneeInformation.City = "Los Angeles"
        record.ConsigneeInformation.StateProvinceCode = "CA"
        record.ConsigneeInformation.PostalCode = "90001"
        record.ConsigneeInformation.CountryCode = "US"
        record.AddPackageToShipment(New Package With {.ParcelType = Package.ParcelTypes.CustomerSuppliedPackage, .Weight = 5,
            .DimensionsLengthInInches = 12, .DimensionsWidthInInches = 10, .DimensionsHeightInInches = 8})
        record.AddPackageToShipment(New Package With {.ParcelType = Package.ParcelTypes.CustomerSuppliedPackage, .Weight = 12})
        record.ShipmentServiceOptions.SaturdayDeliveryFlag = True

        ' Credentials come from environment variables, and an unset one gives Nothing; the tests
        ' show that a license without a password is refused before anything is sent.
        Dim license As New UpsLicense With {
            .UPSUserID = Environment.GetEnvironmentVariable("UPS_USER_ID"),
            .UPSPassword = Environment.GetEnvironmentVariable("UPS_PASSWORD"),
            .UPSAccessLicenseNumber = Environment.GetEnvironmentVariable("UPS_ACCESS_LICENSE")}
        ' The tests show that a service whose licence is not unlocked fails every request with
        ' "DLL HAS NOT BEEN UNLOCKED", and that message appears in the status lines printed below.
        Dim service As New UPSRatingService

        ' Ground has the value 3, which RequestRate formats with "00" into the service code "03".
        Dim rate As RateResponse = service.RequestRate(license, record, UPSRatingService.Services.Ground)
        Console.WriteLine("Ground rate: successful " & rate.TransactionSuccessful & ", error """ &
            rate.TransactionErrorMessage & """ (" & rate.TransactionErrorCode & ")")
        ' Charges are printed only on success; otherwise the message and code above say why.
        If rate.TransactionSuccessful Then
            Console.WriteLine("  " & rate.ServiceDescription & ": " & rate.TotalCharge & " " & rate.TotalChargeCurrencyCode)
        End If

        Dim shop As RateShopResponse = service.RequestRateShop(license, record)
        Console.WriteLine("Rate shop: successful " & shop.TransactionSuccessful & ", error """ &
            shop.TransactionErrorMessage & """ (" & shop.TransactionErrorCode & ")")
        ' Only shipments present in the reply are enumerated; each entry's Value is cast to
        ' RatedShipment and its key is not read.
        Dim shipments As IDictionaryEnumerator = shop.GetRatedShipmentsEnumerator
        While shipments.MoveNext()
            Dim shipment As RatedShipment = CType(shipments.Value, RatedShipment)
            Console.WriteLine("  " & shipment.ServiceDescription & ": " & shipment.TotalCharge & " " & shipment.TotalChargeCurrencyCode)
        End While
    End Sub
End Module
