Imports System.Xml

''' <summary>
''' Builds a rating request, posts it to RateURL() and reads the reply, either for one service
''' (RequestRate) or for all services (RequestRateShop). Problems found in validation, in the reply
''' status or during extraction are reported through IsError and the returned object's error fields.
''' </summary>
Friend Class UpsRateClient
    Private Const _toURL As String = "https://www.ups.com/ups.app/xml/Rate"
    Private Const _toolName As String = "UPS RATING SERVICE"

    ''' <summary>
    ''' _toURL, unless the environment variable UPS_RATE_URL names another address.
    ''' </summary>
    Private Shared Function RateURL() As String
        Return If(Environment.GetEnvironmentVariable("UPS_RATE_URL"), _toURL)
    End Function

#Region " PRIVATE METHODS "
    ''' <summary>
    ''' RETURNS THE PASSED VALUE WITH XML MARKUP CHARACTERS ESCAPED FOR USE AS ELEMENT TEXT
    ''' </summary>
    ''' <param name="value"></param>
    ''' <remarks></remarks>
    Private Shared Function XmlText(ByVal value As String) As String
        If value Is Nothing Then
            ' A null value becomes an empty element instead of an exception; for example, a null
            ' postal code is sent as <PostalCode></PostalCode>.
            Return ""
        End If
        ' SecurityElement.Escape replaces <, >, &, quote and apostrophe with entities, so a city
        ' such as "A & B" is sent as "A &amp; B".
        Return System.Security.SecurityElement.Escape(value)
    End Function
    ''' <summary>
    ''' POPULATES THE PASSED STRINGBUILDER OBJECT WITH THE XML FOR SENDING A RATE REQUEST TO UPS
    ''' </summary>
    ''' <param name="theRatingRecord"></param>
    ''' <param name="theCredentialSet"></param>
    ''' <param name="theToolkit"></param>
    ''' <param name="serviceCode"></param>
    ''' <param name="requestOptionCode"></param>
    ''' <remarks></remarks>
    Private Sub BuildRateRequestXMLString(ByVal theRatingRecord As RatingRecord, _
    ByVal theCredentialSet As UpsLicense, ByVal theToolkit As TransactionResult, _
    ByRef serviceCode As String, ByRef requestOptionCode As String)

        'BUILD THE ACCESS REQUEST XML ELEMENT
        theToolkit.Buffer.Append("<?xml version=""1.0""?>")
        ' The buffer holds two XML documents back to back, each with its own declaration: first
        ' the access block with the credentials, then the rate request. The buffer as a whole is
        ' therefore not one well-formed document and cannot be loaded as one.
        theToolkit.Buffer.Append("<AccessRequest xml:lang=""en-US"">" & _
            "<AccessLicenseNumber>" & XmlText(theCredentialSet.UPSAccessLicenseNumber) & "</AccessLicenseNumber>")
        theToolkit.Buffer.Append("<UserId>" & XmlText(theCredentialSet.UPSUserID) & "</UserId>")
        theToolkit.Buffer.Append("<Password>" & XmlText(theCredentialSet.UPSPassword) & "</Password>")
        theToolkit.Buffer.Append("</AccessRequest>")
        'BUILD THE RATE REQUEST XML DOCUMENT
        theToolkit.Buffer.Append("<?xml version=""1.0""?>")
        theToolkit.Buffer.Append("<RatingServiceSelectionRequest xml:lang=""en-US"">")
        'BUILD THE REQUEST SECTION OF THE RATE REQUEST
        theToolkit.Buffer.Append("<Request>")
        theToolkit.Buffer.Append("<TransactionReference>")
        theToolkit.Buffer.Append("<XpciVersion Version=""1.0001""/>")
        theToolkit.Buffer.Append("</TransactionReference>")

        ' The same action serves both entry points. <RequestOption> holds "rate" or "shop" and
        ' chooses between one service and all.
        theToolkit.Buffer.Append("<RequestAction>rate</RequestAction>")
        theToolkit.Buffer.Append("<RequestOption>" & XmlText(requestOptionCode) & "</RequestOption>")
        theToolkit.Buffer.Append("</Request>")
        'BUILD THE PICKUP TYPE SECTION OF THE RATE REQUEST IF THE PICKUP TYPE CODE IS PROVIDED
        If theRatingRecord.PickUpTypeCode <> RatingRecord.PickUpTypeCodes.None Then
            theToolkit.Buffer.Append("<PickupType>")
            theToolkit.Buffer.Append("<Code>" & theRatingRecord.GetPickUpTypeCodeValue() & "</Code>")
            theToolkit.Buffer.Append("</PickupType>")
        End If
        'BUILD THE CUSTOMER CLASSIFICATION SECTION OF THE RATE REQUEST IF A CLASSIFICATION CODE IS PROVIDED
        If theRatingRecord.ClassificationCode <> RatingRecord.ClassificationCodes.None _
        Then
            theToolkit.Buffer.Append("<CustomerClassification>")
            theToolkit.Buffer.Append("<Code>" & theRatingRecord.GetClassificationCodeValue() & _
            "</Code>")
            theToolkit.Buffer.Append("</CustomerClassification>")
        End If

        'BUILD THE SHIPMENT SECTION OF THE RATE REQUEST
        theToolkit.Buffer.Append("<Shipment>")
        theToolkit.Buffer.Append("<Shipper>")
        '<ShipperNumber>
        If theRatingRecord.ShipperInformation.UPSAccountNumber <> "" Then
            theToolkit.Buffer.Append("<ShipperNumber>" & XmlText(theRatingRecord.ShipperInformation.UPSAccountNumber) & _
            "</ShipperNumber>")
        End If
        '<Address>
        theToolkit.Buffer.Append("<Address>")
        '<City> OPTIONAL FOR SHIPPER PER UPS XML DOCUMENTATION
        If theRatingRecord.ShipperInformation.City <> "" Then
            theToolkit.Buffer.Append("<City>" & XmlText(theRatingRecord.ShipperInformation.City) & "</City>")
        End If
        '<StateProvinceCode> OPTIONAL, BUT APPEARS REQUIRED FOR BUILDING A CORRECT RATE REQUEST
        If theRatingRecord.ShipperInformation.StateProvinceCode <> "" Then
            theToolkit.Buffer.Append("<StateProvinceCode>" & XmlText(theRatingRecord.ShipperInformation.StateProvinceCode) & _
            "</StateProvinceCode>")
        End If
        '<PostalCode>
        theToolkit.Buffer.Append("<PostalCode>" & XmlText(theRatingRecord.ShipperInformation.PostalCode) & _
            "</PostalCode>")
        '<CountryCode>
        theToolkit.Buffer.Append("<CountryCode>" & XmlText(theRatingRecord.ShipperInformation.CountryCode) & _
            "</CountryCode>")
        theToolkit.Buffer.Append("</Address>")
        theToolkit.Buffer.Append("</Shipper>")

        'BUILD THE <SHIPTO> SECTION OF THE RATE REQUEST (DESTINATION ADDRESS)
        theToolkit.Buffer.Append("<ShipTo>")
        theToolkit.Buffer.Append("<Address>")
        '<City> OPTIONAL BUT APPEARS TO BE NECESSARY TO GET A CORRECT RATE RESPONSE
        If theRatingRecord.ConsigneeInformation.City <> "" Then
            theToolkit.Buffer.Append("<City>" & XmlText(theRatingRecord.ConsigneeInformation.City) & "</City>")
        End If
        '<StateProvinceCode> OPTIONAL BUT APPEARS TO BE NECESSARY TO GET A CORRECT RATE RESPONSE
        If theRatingRecord.ConsigneeInformation.StateProvinceCode <> "" Then
            theToolkit.Buffer.Append("<StateProvinceCode>" & XmlText(theRatingRecord.ConsigneeInformation.StateProvinceCode) & _
            "</StateProvinceCode>")
        End If
        '<PostalCode>
        theToolkit.Buffer.Append("<PostalCode>" & XmlText(theRatingRecord.ConsigneeInformation.PostalCode) & _
            "</PostalCode>")
        '<CountryCode>
        theToolkit.Buffer.Append("<CountryCode>" & XmlText(theRatingRecord.ConsigneeInformation.CountryCode) & _
            "</CountryCode>")
        '<ResidentialAddress> OPTIONAL WITH UPS, BUT REQUIRED FOR XML DOCUMENT TO BE VALID
        If theRatingRecord.ConsigneeInformation.ResidentialAddressFlag Then
            ' Written only when the flag is set, so a non-residential address sends no indicator.
            theToolkit.Buffer.Append("<ResidentialAddressIndicator />")
        End If
        theToolkit.Buffer.Append("</Address>")
        theToolkit.Buffer.Append("</ShipTo>")

        'ADD THE SHIPFROM ADDRESS INFORMATION IF ALTERNATE SHIP FROM INFORMATION IS SUPPLIED
        If theRatingRecord.AlternateShipFromInformation.ActivationFlag Then
            theToolkit.Buffer.Append("<ShipFrom>")
            theToolkit.Buffer.Append("<Address>")
            If theRatingRecord.AlternateShipFromInformation.City <> "" Then
                theToolkit.Buffer.Append("<City>" & XmlText(theRatingRecord.AlternateShipFromInformation.City) & "</City>")
            End If
            If theRatingRecord.AlternateShipFromInformation.StateProvinceCode <> "" _
            Then
                theToolkit.Buffer.Append("<StateProvinceCode>" & _
                XmlText(theRatingRecord.AlternateShipFromInformation.StateProvinceCode) & _
                "</StateProvinceCode>")
            End If
            theToolkit.Buffer.Append("<PostalCode>" & XmlText(theRatingRecord.AlternateShipFromInformation.PostalCode) & _
            "</PostalCode>")
            theToolkit.Buffer.Append("<CountryCode>" & XmlText(theRatingRecord.AlternateShipFromInformation.CountryCode) & _
            "</CountryCode>")
            theToolkit.Buffer.Append("</Address>")
            theToolkit.Buffer.Append("</ShipFrom>")
        End If

        ' Empty for a rate shop, so no <Service> is written and all services are quoted.
        If serviceCode <> "" Then
            theToolkit.Buffer.Append("<Service>")
            theToolkit.Buffer.Append("<Code>" & XmlText(serviceCode) & "</Code>")
            theToolkit.Buffer.Append("</Service>")
        End If

        'BUILD THE <PACKAGE> SECTION OF THE DOCUMENT
        Dim packCount As Integer
        Dim aPackage As Package
        ' A shipment with no packages produces no <Package> elements, because the loop body does
        ' not run.
        For packCount = 0 To theRatingRecord.GetPackageCountInShipment - 1
            aPackage = theRatingRecord.GetPackageFromShipment(packCount)
            theToolkit.Buffer.Append("<Package>")
            '<PACKAGING TYPE>
            theToolkit.Buffer.Append("<PackagingType>")
            theToolkit.Buffer.Append("<Code>" & aPackage.TranslatePackageType & "</Code>")
            theToolkit.Buffer.Append("</PackagingType>")
            '<DIMENSIONS>
            If aPackage.ParcelType = Package.ParcelTypes.CustomerSuppliedPackage AndAlso aPackage.CalculatePackageDimensions <> 0 Then
                theToolkit.Buffer.Append("<Dimensions>")
                theToolkit.Buffer.Append("<UnitOfMeasurement>")
                theToolkit.Buffer.Append("<Code>IN</Code>")
                theToolkit.Buffer.Append("</UnitOfMeasurement>")
                theToolkit.Buffer.Append("<Length>" & aPackage.DimensionsLengthInInches.ToString(CultureInfo.InvariantCulture) & _
                "</Length>")
                theToolkit.Buffer.Append("<Width>" & aPackage.DimensionsWidthInInches.ToString(CultureInfo.InvariantCulture) & _
                "</Width>")
                theToolkit.Buffer.Append("<Height>" & aPackage.DimensionsHeightInInches.ToString(CultureInfo.InvariantCulture) & _
                "</Height>")
                theToolkit.Buffer.Append("</Dimensions>")
            End If
            '<PACKAGE WEIGHT>
            theToolkit.Buffer.Append("<PackageWeight>")
            theToolkit.Buffer.Append("<UnitOfMeasurement>")
            theToolkit.Buffer.Append("<Code>" & aPackage.WeightUnitOfMeasure.ToString & "</Code>")
            theToolkit.Buffer.Append("</UnitOfMeasurement>")
            ' Decimal.Round rounds half to even: 12.34 becomes 12.3, 12.25 becomes 12.2 and 12.35
            ' becomes 12.4.
            theToolkit.Buffer.Append("<Weight>" & Decimal.Round(CDec(aPackage.Weight), 1).ToString(CultureInfo.InvariantCulture) _
            & "</Weight>")
            theToolkit.Buffer.Append("</PackageWeight>")

            ' Any indicator other than OS1, OS2 or OS3 leaves out <OversizePackage>.
            If aPackage.OversizeIndicator = Package.OversizeIndicators.OS1 Then
                theToolkit.Buffer.Append("<OversizePackage>1</OversizePackage>")
            ElseIf aPackage.OversizeIndicator = Package.OversizeIndicators.OS2 Then
                theToolkit.Buffer.Append("<OversizePackage>2</OversizePackage>")
            ElseIf aPackage.OversizeIndicator = Package.OversizeIndicators.OS3 Then
                theToolkit.Buffer.Append("<OversizePackage>3</OversizePackage>")
            End If


            If aPackage.AdditionalHandlingFlag Then
                theToolkit.Buffer.Append("<AdditionalHandling />")
            End If
            ' Any one of insured value, delivery confirmation or COD produces the full element.
            ' Otherwise an empty <PackageServiceOptions/> is still written, so every package
            ' carries the element.
            If (aPackage.ServiceOptions.InsuredMonetaryValue <> 0 OrElse aPackage.ServiceOptions.DeliveryConfirmationService <> _PackageServiceOptions.DeliveryConfirmationServices.None OrElse aPackage.ServiceOptions.CODInformation.ActivationFlag) Then
                theToolkit.Buffer.Append("<PackageServiceOptions>")
                '<COD>
                If aPackage.ServiceOptions.CODInformation.ActivationFlag Then
                    theToolkit.Buffer.Append("<COD>")
                    theToolkit.Buffer.Append("<CODFundsCode>" & CStr(aPackage.ServiceOptions.CODInformation.FundType) & "</CODFundsCode>")
                    theToolkit.Buffer.Append("<CODCode>" & aPackage.ServiceOptions.CODInformation.CODCode & "</CODCode>")
                    theToolkit.Buffer.Append("<CODAmount>")
                    ' Rounded to two places with the same half-to-even rule: 10.005 becomes 10.00
                    ' and 10.015 becomes 10.02.
                    theToolkit.Buffer.Append("<MonetaryValue>" & Decimal.Round(CDec(aPackage.ServiceOptions.CODInformation.MonetaryValue), 2).ToString(CultureInfo.InvariantCulture) & "</MonetaryValue>")
                    theToolkit.Buffer.Append("<CurrencyCode>" & aPackage.ServiceOptions.CODInformation.CurrencyCode.ToString & "</CurrencyCode>")
                    theToolkit.Buffer.Append("</CODAmount>")
                    theToolkit.Buffer.Append("</COD>")
                End If

                '<INSURED VALUE>
                If aPackage.ServiceOptions.InsuredMonetaryValue <> 0 Then
                    theToolkit.Buffer.Append("<InsuredValue>")
                    theToolkit.Buffer.Append("<CurrencyCode>" & aPackage.ServiceOptions.InsuredValueCurrencyCode.ToString & "</CurrencyCode>")
                    theToolkit.Buffer.Append("<MonetaryValue>" & Decimal.Round(CDec(aPackage.ServiceOptions.InsuredMonetaryValue), 2).ToString(CultureInfo.InvariantCulture) & "</MonetaryValue>")
                    theToolkit.Buffer.Append("</InsuredValue>")
                End If
                '<DELIVERY CONFIRMATION SERVICE>
                If aPackage.ServiceOptions.DeliveryConfirmationService <> _PackageServiceOptions.DeliveryConfirmationServices.None Then
                    theToolkit.Buffer.Append("<DeliveryConfirmation>")
                    theToolkit.Buffer.Append("<DCISType>" & CStr(aPackage.ServiceOptions.DeliveryConfirmationService) & "</DCISType>")
                    theToolkit.Buffer.Append("</DeliveryConfirmation>")
                End If
                theToolkit.Buffer.Append("</PackageServiceOptions>")
            Else
                theToolkit.Buffer.Append("<PackageServiceOptions/>")
            End If

            theToolkit.Buffer.Append("</Package>")
        Next

        'BUILD THE <SHIPMENTSERVICEOPTIONS> SECTION OF THE DOCUMENT
        theToolkit.Buffer.Append("<ShipmentServiceOptions>")
        'BUILD THE SATURDAY DELIVERY TAG IF NEEDED
        If theRatingRecord.ShipmentServiceOptions.SaturdayDeliveryFlag Then
            theToolkit.Buffer.Append("<SaturdayDelivery />")
        End If
        'BUILD THE SATURDAY PICKUP TAG IF NEEDED
        If theRatingRecord.ShipmentServiceOptions.SaturdayPickupFlag Then
            theToolkit.Buffer.Append("<SaturdayPickup />")
        End If
        '<ON CALL AIR>
        If theRatingRecord.ShipmentServiceOptions.OnCallAirInformation.ActivationFlag _
        Then
            theToolkit.Buffer.Append("<OnCallAir>")
            theToolkit.Buffer.Append("<Schedule>")
            theToolkit.Buffer.Append("<PickupDay>" & theRatingRecord.ShipmentServiceOptions.OnCallAirInformation.GetPickupDayCode() & _
                "</PickupDay>")
            theToolkit.Buffer.Append("<Method>" & theRatingRecord.ShipmentServiceOptions.OnCallAirInformation.GetMethodCode() _
            & "</Method>")
            theToolkit.Buffer.Append("</Schedule>")
            theToolkit.Buffer.Append("</OnCallAir>")
        End If

        '<COD>
        If theRatingRecord.ShipmentServiceOptions.CODInformation.ActivationFlag Then
            theToolkit.Buffer.Append("<COD>")
            theToolkit.Buffer.Append("<CODCode>" & theRatingRecord.ShipmentServiceOptions.CODInformation.CODCode & "</CODCode>")
            theToolkit.Buffer.Append("<CODFundsCode>" & CStr(theRatingRecord.ShipmentServiceOptions.CODInformation.FundType) & "</CODFundsCode>")
            theToolkit.Buffer.Append("<CODAmount>")
            theToolkit.Buffer.Append("<CurrencyCode>" & theRatingRecord.ShipmentServiceOptions.CODInformation.CurrencyCode.ToString & "</CurrencyCode>")
            theToolkit.Buffer.Append("<MonetaryValue>" & Decimal.Round(CDec(theRatingRecord.ShipmentServiceOptions.CODInformation.MonetaryValue), 2).ToString(CultureInfo.InvariantCulture) & "</MonetaryValue>")
            theToolkit.Buffer.Append("</CODAmount>")
            theToolkit.Buffer.Append("</COD>")
        End If

        theToolkit.Buffer.Append("</ShipmentServiceOptions>")

        'BUILD THE NEGOTIATED RATE REQUEST
        If theRatingRecord.RequestNegotiatedRates Then
            theToolkit.Buffer.Append("<RateInformation>")
            theToolkit.Buffer.Append("<NegotiatedRatesIndicator />")
            theToolkit.Buffer.Append("</RateInformation>")
        End If

        theToolkit.Buffer.Append("</Shipment>")
        theToolkit.Buffer.Append("</RatingServiceSelectionRequest>")

    End Sub
    ''' <summary>
    ''' POPULATES A RATERESPONSE OBJECT WITH THE RESULT FROM EXECUTING THE RATE REQUEST XML DOCUMENT
    ''' </summary>
    ''' <param name="theToolkit"></param>
    ''' <param name="theRateResponse"></param>
    ''' <remarks></remarks>
    Private Sub ProcessRateResponse(ByVal theToolkit As TransactionResult, ByRef theRateResponse As RateResponse)
        ' Because the parameter is ByRef, this replaces any response the caller already built,
        ' including extracted charges and the warning from AssignResponseStatus. The caller gets
        ' only the request text, the raw response and the error details.
        theRateResponse = New RateResponse
        theRateResponse._requestXml = theToolkit.Buffer.ToString
        theRateResponse._responseXml = theToolkit.XMLResponse.OuterXml
        theRateResponse._errorMessage = theToolkit.TransactionErrorMessage
        theRateResponse._errorCode = theToolkit.TransactionErrorCode
    End Sub

    ''' <summary>
    ''' POPULATES A RATESHOPRESPONSE WITH THE RESULT FROM EXECUTING THE XML DOCUMENT
    ''' </summary>
    ''' <param name="theToolkit"></param>
    ''' <param name="theRateShopResponse"></param>
    ''' <remarks></remarks>
    Private Sub ProcessRateShopResponse(ByVal theToolkit As TransactionResult, ByRef theRateShopResponse As RateShopResponse)
        ' As in ProcessRateResponse, this replaces the caller's object, so rated shipments added
        ' before an error are lost.
        theRateShopResponse = New RateShopResponse
        theRateShopResponse._requestXml = theToolkit.Buffer.ToString
        theRateShopResponse._responseXml = theToolkit.XMLResponse.OuterXml
        theRateShopResponse._errorMessage = theToolkit.TransactionErrorMessage
        theRateShopResponse._errorCode = theToolkit.TransactionErrorCode
    End Sub

#End Region

#Region " PUBLIC METHODS "

    ''' <summary>
    ''' Rates one service. serviceCode is a UPS service code such as "03". theDLL is unlocked
    ''' before any validation runs.
    ''' </summary>
    Public Function RequestRate(ByVal theCredentialSet As UpsLicense, ByVal theRatingRecord As RatingRecord, ByVal serviceCode As String, ByVal theDLL As ToolLicense) As RateResponse

        Dim theRateResponse As RateResponse = Nothing
        Dim ubrToolkit As New TransactionResult
        ' This value is written as <RequestOption>, and serviceCode becomes <Service><Code>.
        Dim theRequestOption As String = "rate"

        'UNLOCK THE DLL IF IT IS NOT ALREADY
        theDLL.UnlockDLL()


        'ISNOTHING ON A BASE DATATYPE DID NOT WORK
        If IsNothing(theRatingRecord) Then
            ' Must stay first, because the next branch calls a method on theRatingRecord. The
            ' ElseIf chain stops at the first failing check, so only one error is reported.
            ubrToolkit.IsError = True
            ubrToolkit.TransactionErrorMessage = "INVALID RATING RECORD OBJECT"
        ElseIf Not theRatingRecord.ValidateForRating(ubrToolkit.TransactionErrorMessage) Then
            ubrToolkit.IsError = True
        ElseIf Not theCredentialSet.Validate(ubrToolkit.TransactionErrorMessage) Then
            ubrToolkit.IsError = True
        ElseIf Not RatingHelpers.Connection.Validate(ubrToolkit.TransactionErrorMessage) Then
            'THE CONNECTION SETTINGS ARE NOT VALID
            ubrToolkit.IsError = True
        ElseIf Not theDLL.IsDLLUnlocked Then
            'IF THE DLL IS NOT UNLOCKED EXIT OUT
            ubrToolkit.IsError = True
            ' UnlockDLL runs before the chain, so this branch is reached only when that call did
            ' not unlock and every earlier check passed.
            ubrToolkit.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
        Else
            ' Created only after every check passes. On a validation failure the returned object
            ' comes from ProcessRateResponse instead.
            theRateResponse = New RateResponse()

            'BUILD THE XML REQUEST DOCUMENT
            BuildRateRequestXMLString(theRatingRecord, theCredentialSet, ubrToolkit, serviceCode, theRequestOption)

            'SEND THE DOCUMENT TO UPS AND GET A RESPONSE
            RatingHelpers.PostUpsRequest(ubrToolkit, RateURL())

            'ASSIGN THE RESPONSE STATUS AND ANY WARNING
            AssignResponseStatus(ubrToolkit, theRateResponse._warningMessage)

            'EXTRACT RESPONSE
            Me.ExtractRateResponse(theRateResponse, serviceCode, ubrToolkit, theRatingRecord)
        End If

        ' IsError can come from the checks above, from a non-success status in
        ' AssignResponseStatus, or from the catch in ExtractRateResponse. In each case the
        ' response is rebuilt from the toolkit alone.
        If ubrToolkit.IsError Then
            'STORE ERROR INFORMATION
            ProcessRateResponse(ubrToolkit, theRateResponse)
        Else
            'STORE RESPONSE INFORMATION
            theRateResponse._requestXml = ubrToolkit.Buffer.ToString
            theRateResponse._responseXml = ubrToolkit.XMLResponse.OuterXml
            ' The only place this flag becomes true, and only when no step set IsError.
            theRateResponse._transactionSuccessful = True
        End If

        Return theRateResponse
    End Function

    ''' <summary>
    ''' POPULATES A RATE RESPONSE WITH ALL INFORMATION PASSED BACK FROM UPS DURING RATE REQUEST
    ''' </summary>
    ''' <param name="theRateResponse"></param>
    ''' <param name="serviceCode"></param>
    ''' <param name="theToolkit"></param>
    ''' <remarks></remarks>
    Private Sub ExtractRateResponse(ByVal theRateResponse As RateResponse, ByRef serviceCode As String, ByVal theToolkit As TransactionResult, ByVal theRatingRecord As RatingRecord)

        Dim ratedShipmentResponseNode As XmlNode
        Dim ratedShipmentResponseNodes As XmlNodeList

        ' serviceCode must be numeric text: "03" converts to 3 and names the matching Services
        ' member. The conversion runs inside the Try, so empty or non-numeric text is reported in
        ' the response.
        Dim theServiceIfKnown As UPSRatingService.Services

        If theToolkit.IsError Then
            Exit Sub
        End If

        ' A missing required node such as TotalCharges gives a null reference, and unparseable
        ' text fails in Decimal.Parse. Both are caught here and turned into one generic message,
        ' and the exception details are dropped.
        Try
            theServiceIfKnown = CType(Convert.ToInt32(serviceCode), UPSRatingService.Services)
            'CHECK BILLING WEIGHT      
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment/BillingWeight/Weight").Count <> 0 Then
                theRateResponse._billingWeight = Decimal.Parse(theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/RatedShipment/BillingWeight/Weight").InnerText, CultureInfo.InvariantCulture)
            End If
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment/BillingWeight/UnitOfMeasurement/Code").Count <> 0 Then
                theRateResponse._billingWeightUnit = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/RatedShipment/BillingWeight/UnitOfMeasurement/Code").InnerText
            End If

            'CHECK NEGOTIATED RATES INFORMATION
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment/NegotiatedRates/NetSummaryCharges/GrandTotal/MonetaryValue").Count <> 0 Then
                theRateResponse._negotiatedTotal = Decimal.Parse(theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/RatedShipment/NegotiatedRates/NetSummaryCharges/GrandTotal/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
            End If
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment/NegotiatedRates/NetSummaryCharges/GrandTotal/CurrencyCode").Count <> 0 Then
                theRateResponse._negotiatedCurrency = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/RatedShipment/NegotiatedRates/NetSummaryCharges/GrandTotal/CurrencyCode").InnerText
            End If

            theRateResponse._serviceDescription = theServiceIfKnown.ToString
            ' Takes the first RatedShipment in the document, since a single-service reply carries
            ' one. TotalCharges below is read without a presence check, so if it is absent,
            ' extraction ends through the catch.
            ratedShipmentResponseNode = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/RatedShipment")

            ' Set before the charge reads. If those reads fail, RequestRate rebuilds the response,
            ' so this flag does not reach the caller on error.
            theRateResponse._serviceAvailable = True
            theRateResponse._totalCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./TotalCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
            theRateResponse._totalChargeCurrency = ratedShipmentResponseNode.SelectSingleNode("./TotalCharges/CurrencyCode").InnerText

            'RETURN DELIVERY DAY COUNT IF THERE WAS ONE
            If ratedShipmentResponseNode.SelectNodes("./GuaranteedDaysToDelivery").Count <> 0 Then
                'BUG UPS-481 DON'T WANT TO SET VALUE TO 0 IF IT'S MISSING
                If ratedShipmentResponseNode.SelectSingleNode("./GuaranteedDaysToDelivery").InnerText.Trim <> "" Then
                    ' The blank check matters because CInt of empty text throws, which would turn
                    ' a missing day count into a whole-response error. A blank value leaves the
                    ' default in place.
                    theRateResponse._guaranteedDays = CInt(ratedShipmentResponseNode.SelectSingleNode("./GuaranteedDaysToDelivery").InnerText)
                End If
            End If

            'RETURN DELIVERY TIME IF THERE WAS ONE
            If ratedShipmentResponseNode.SelectNodes("./ScheduledDeliveryTime").Count <> 0 Then
                ' Upper-cased here, but only trimmed in ExtractRateSuccess, so the same delivery
                ' time can differ in case between a single rate and a rate shop.
                theRateResponse._scheduledDeliveryTime = ratedShipmentResponseNode.SelectSingleNode("./ScheduledDeliveryTime").InnerText.Trim.ToUpper
            End If

            'RETURN SERVICE CHARGE IF POPULATED
            If ratedShipmentResponseNode.SelectNodes("./ServiceOptionsCharges/CurrencyCode").Count <> 0 Then
                theRateResponse._serviceChargeCurrency = ratedShipmentResponseNode.SelectSingleNode("./ServiceOptionsCharges/CurrencyCode").InnerText
            End If
            If ratedShipmentResponseNode.SelectNodes("./ServiceOptionsCharges/MonetaryValue").Count <> 0 Then
                theRateResponse._serviceCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./ServiceOptionsCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
            End If

            'ASSIGN TRANSPORTATION CHARGE IF PRESENT
            If ratedShipmentResponseNode.SelectNodes("./TransportationCharges/CurrencyCode").Count <> 0 Then
                theRateResponse._transportationCurrency = ratedShipmentResponseNode.SelectSingleNode("./TransportationCharges/CurrencyCode").InnerText
            End If
            If ratedShipmentResponseNode.SelectNodes("./TransportationCharges/MonetaryValue").Count <> 0 Then
                theRateResponse._transportationCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./TransportationCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
            End If

            Dim aRatedPackage As RatedPackage

            ' Per-package charges are read only when both shipper and consignee are "US" or "PR".
            ' For any other route _ratedPackages is not set here. The comparison is exact, so "us"
            ' does not match.
            If theRatingRecord.ConsigneeInformation.CountryCode = "US" OrElse theRatingRecord.ConsigneeInformation.CountryCode = "PR" Then
                If theRatingRecord.ShipperInformation.CountryCode = "US" OrElse _
                theRatingRecord.ShipperInformation.CountryCode = "PR" Then
                    ' Absolute path over the whole reply. With the single RatedShipment of a
                    ' one-service reply, these are that shipment's packages.
                    ratedShipmentResponseNodes = theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment/RatedPackage")
                    ' With no RatedPackage nodes the array is not created and the loop below does
                    ' not run.
                    If ratedShipmentResponseNodes.Count <> 0 Then
                        '0 IS THE LOWEST INDEX IN AN ARRAY
                        theRateResponse._ratedPackages = New RatedPackage(ratedShipmentResponseNodes.Count - 1) {}
                    End If
                    Dim counter As Integer
                    For counter = 0 To ratedShipmentResponseNodes.Count - 1
                        aRatedPackage = New RatedPackage()
                        ' Reuses the shipment node variable for each package. Nothing after the
                        ' loop reads it, so any later shipment-level read would have to select the
                        ' node again.
                        ratedShipmentResponseNode = ratedShipmentResponseNodes.Item(counter)
                        aRatedPackage._totalCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./TotalCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
                        aRatedPackage._totalChargeCurrency = ratedShipmentResponseNode.SelectSingleNode("./TotalCharges/CurrencyCode").InnerText

                        'RETURN SERVICE CHARGE IF POPULATED
                        If ratedShipmentResponseNode.SelectNodes("./ServiceOptionsCharges/CurrencyCode").Count <> 0 Then
                            aRatedPackage._serviceChargeCurrency = ratedShipmentResponseNode.SelectSingleNode("./ServiceOptionsCharges/CurrencyCode").InnerText
                        End If
                        If ratedShipmentResponseNode.SelectNodes("./ServiceOptionsCharges/MonetaryValue").Count <> 0 Then
                            aRatedPackage._serviceCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./ServiceOptionsCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
                        End If

                        'ASSIGN TRANSPORTATION CHARGE IF PRESENT
                        If ratedShipmentResponseNode.SelectNodes("./TransportationCharges/CurrencyCode").Count <> 0 Then
                            aRatedPackage._transportationCurrency = ratedShipmentResponseNode.SelectSingleNode("./TransportationCharges/CurrencyCode").InnerText
                        End If
                        If ratedShipmentResponseNode.SelectNodes("./TransportationCharges/MonetaryValue").Count <> 0 Then
                            aRatedPackage._transportationCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./TransportationCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
                        End If
                        'ASSIGN Weight of Item
                        If ratedShipmentResponseNode.SelectNodes("./Weight").Count <> 0 Then
                            aRatedPackage._weight = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./Weight").InnerText, CultureInfo.InvariantCulture)
                        End If
                        ' UNIT OF MEASUREMENT
                        If ratedShipmentResponseNode.SelectNodes("./BillingWeight/UnitOfMeasurement/Code").Count <> 0 Then
                            aRatedPackage._billingWeightUnit = ratedShipmentResponseNode.SelectSingleNode("./BillingWeight/UnitOfMeasurement/Code").InnerText
                        End If
                        'BILLING WEIGHT
                        If ratedShipmentResponseNode.SelectNodes("./BillingWeight/Weight").Count <> 0 Then
                            aRatedPackage._billingWeight = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./BillingWeight/Weight").InnerText, CultureInfo.InvariantCulture)
                        End If
                        ' Slots follow the document order of the RatedPackage nodes. The upper
                        ' bound is Count - 1, so 3 nodes give slots 0 to 2.
                        theRateResponse._ratedPackages(counter) = aRatedPackage
                    Next

                End If
            End If


        Catch ex As Exception
            ' Overwrites any earlier message. With IsError set, RequestRate then discards the
            ' partly filled response.
            theToolkit.IsError = True
            theToolkit.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM UPS"
        End Try

    End Sub

    ''' <summary>
    ''' executes the ratesshop page
    ''' </summary>
    ''' <param name="theCredentialSet">credential set object</param>
    ''' <param name="theRatingRecord">rating record object</param>
    ''' <returns></returns>
    ''' <remarks>serviceCode MUST REMAIN AS AN EMPTY STRING FOR A RATE-SHOP REQUEST TO NOT SEND IT TO RATE REQUEST</remarks>
    Public Function RequestRateShop(ByVal theCredentialSet As UpsLicense, _
    ByVal theRatingRecord As RatingRecord, ByVal theDLL As ToolLicense) As RateShopResponse
        Dim theRateShopResponse As RateShopResponse = Nothing

        Dim ubrToolkit As New TransactionResult
        ' Left empty so no <Service> element is written. Together with "shop", this asks for every
        ' available service instead of one.
        Dim theServiceCode As String = ""
        Dim theRequestOption As String = "shop"

        'UNLOCK THE DLL IF IT IS NOT ALREADY
        theDLL.UnlockDLL()

        'ISNOTHING ON A BASE DATATYPE DID NOT WORK
        If IsNothing(theRatingRecord) Then
            ubrToolkit.IsError = True
            ubrToolkit.TransactionErrorMessage = "INVALID RATING RECORD OBJECT"
        ElseIf Not theRatingRecord.ValidateForRating(ubrToolkit.TransactionErrorMessage) Then
            ubrToolkit.IsError = True
        ElseIf Not theCredentialSet.Validate(ubrToolkit.TransactionErrorMessage) Then
            ubrToolkit.IsError = True
        ElseIf Not RatingHelpers.Connection.Validate(ubrToolkit.TransactionErrorMessage) Then
            'THE CONNECTION SETTINGS ARE NOT VALID
            ubrToolkit.IsError = True
        ElseIf Not theDLL.IsDLLUnlocked Then
            'IF THE DLL IS NOT UNLOCKED EXIT OUT
            ubrToolkit.IsError = True
            ubrToolkit.TransactionErrorMessage = "DLL HAS NOT BEEN UNLOCKED"
        Else
            ' Created only after every check passes. On failure ProcessRateShopResponse supplies
            ' the returned object.
            theRateShopResponse = New RateShopResponse

            'CREATE AN ACCESS AND REQUEST XML DOCUMENT FOR UPS
            BuildRateRequestXMLString(theRatingRecord, theCredentialSet, ubrToolkit, theServiceCode, theRequestOption)

            'EXECUTE A RATE REQUEST AGAINST UPS XML SERVER
            RatingHelpers.PostUpsRequest(ubrToolkit, RateURL())

            'ASSIGN THE RESPONSE STATUS AND ANY WARNING
            AssignResponseStatus(ubrToolkit, theRateShopResponse._warningMessage)

            'UNLESS AN ERROR OCCURRED BUILD A RESPONSE CONTAINING ALL AVAILABLE RATES
            ExtractRateShopResponse(theRateShopResponse, ubrToolkit, theRatingRecord)
        End If

        If ubrToolkit.IsError Then
            'STORE ERROR INFORMATION
            ProcessRateShopResponse(ubrToolkit, theRateShopResponse)
        Else
            'STORE RESPONSE INFORMATION
            theRateShopResponse._requestXml = ubrToolkit.Buffer.ToString
            theRateShopResponse._responseXml = ubrToolkit.XMLResponse.OuterXml
            theRateShopResponse._transactionSuccessful = True
        End If

        Return theRateShopResponse
    End Function
    ''' <summary>
    ''' creates a rated shipment object
    ''' </summary>
    ''' <param name="ratedShipmentResponseNode"></param>
    ''' <param name="serviceName">name of service</param>
    ''' <param name="theRatingRecord">rating record object</param>
    ''' <returns></returns>
    ''' <remarks>Generic structure of rate shop and single service rate requests lend themselves to being shared</remarks>
    Private Function ExtractRateSuccess(ByRef ratedShipmentResponseNode As XmlNode, _
    ByVal serviceName As String, ByVal theRatingRecord As RatingRecord) As RatedShipment

        Dim ratedPackageResponses As XmlNodeList


        ' Called once per RatedShipment with relative paths, so values from other services do not
        ' mix in. TotalCharges is required, and its absence throws to the caller's catch.
        Dim aRatedShipment As New RatedShipment
        'SET THE TRANSACTION PROCESSED FLAG TO TRUE WHICH IS USED BY THE UPS RATING TOOLKIT TO ESTABLISH SUCCESS
        aRatedShipment._serviceAvailable = True

        'POPULATE RESPONSE INFORMATION INCLUDING TOTAL CHARGES AND CURRENCY CODE
        aRatedShipment._totalCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./TotalCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
        aRatedShipment._totalChargeCurrency = ratedShipmentResponseNode.SelectSingleNode("./TotalCharges/CurrencyCode").InnerText

        ' The Services member name is stored, for example "Ground" for code "03", not the code
        ' itself.
        aRatedShipment._serviceDescription = serviceName
        'ASSIGN BILLING WEIGHT IF PRESENT
        If ratedShipmentResponseNode.SelectNodes("./BillingWeight/Weight").Count <> 0 Then
            aRatedShipment._billingWeight = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./BillingWeight/Weight").InnerText, CultureInfo.InvariantCulture)
        End If
        If ratedShipmentResponseNode.SelectNodes("./BillingWeight/UnitOfMeasurement/Code").Count <> 0 Then
            aRatedShipment._billingWeightUnit = ratedShipmentResponseNode.SelectSingleNode("./BillingWeight/UnitOfMeasurement/Code").InnerText
        End If

        'ASSIGN NEGOTIATED RATE INFORMATION IF IT WAS SUBMITTED
        If ratedShipmentResponseNode.SelectNodes("./NegotiatedRates/NetSummaryCharges/GrandTotal/MonetaryValue").Count <> 0 Then
            aRatedShipment._negotiatedTotal = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./NegotiatedRates/NetSummaryCharges/GrandTotal/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
        End If
        If ratedShipmentResponseNode.SelectNodes("./NegotiatedRates/NetSummaryCharges/GrandTotal/CurrencyCode").Count <> 0 Then
            aRatedShipment._negotiatedCurrency = ratedShipmentResponseNode.SelectSingleNode("./NegotiatedRates/NetSummaryCharges/GrandTotal/CurrencyCode").InnerText
        End If


        'RETURN DELIVERY DAY COUNT IF THERE WAS ONE
        If ratedShipmentResponseNode.SelectNodes("./GuaranteedDaysToDelivery").Count <> 0 Then
            'BUG UPS-481 DON'T WANT TO SET VALUE TO 0 IF IT'S MISSING
            If ratedShipmentResponseNode.SelectSingleNode("./GuaranteedDaysToDelivery").InnerText.Trim <> "" Then
                aRatedShipment._guaranteedDays = CInt(ratedShipmentResponseNode.SelectSingleNode("./GuaranteedDaysToDelivery").InnerText)
            End If
        End If

        'RETURN DELIVERY TIME IF THERE WAS ONE
        If ratedShipmentResponseNode.SelectNodes("./ScheduledDeliveryTime").Count <> 0 Then
            aRatedShipment._scheduledDeliveryTime = ratedShipmentResponseNode.SelectSingleNode("./ScheduledDeliveryTime").InnerText.Trim
        End If

        'RETURN SERVICE CHARGE IF POPULATED
        If ratedShipmentResponseNode.SelectNodes("./ServiceOptionsCharges/CurrencyCode").Count <> 0 Then
            aRatedShipment._serviceChargeCurrency = ratedShipmentResponseNode.SelectSingleNode("./ServiceOptionsCharges/CurrencyCode").InnerText
        End If
        If ratedShipmentResponseNode.SelectNodes("./ServiceOptionsCharges/MonetaryValue").Count <> 0 Then
            aRatedShipment._serviceCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode("./ServiceOptionsCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
        End If

        'ASSIGN TRANSPORTATION CHARGE IF PRESENT
        If ratedShipmentResponseNode.SelectNodes("./TransportationCharges/CurrencyCode").Count <> 0 Then
            aRatedShipment._transportationCurrency = ratedShipmentResponseNode.SelectSingleNode( _
            "./TransportationCharges/CurrencyCode").InnerText
        End If
        If ratedShipmentResponseNode.SelectNodes("./TransportationCharges/MonetaryValue").Count <> 0 Then
            aRatedShipment._transportationCharge = Decimal.Parse(ratedShipmentResponseNode.SelectSingleNode( _
            "./TransportationCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
        End If

        If theRatingRecord.ConsigneeInformation.CountryCode = "US" OrElse theRatingRecord.ConsigneeInformation.CountryCode = "PR" Then
            If theRatingRecord.ShipperInformation.CountryCode = "US" OrElse _
            theRatingRecord.ShipperInformation.CountryCode = "PR" Then
                'BUILD A LIST OF ALL PACKAGES IN THE DOCUMENT AND ASSIGN PRICING TO THEM
                ratedPackageResponses = ratedShipmentResponseNode.SelectNodes("./RatedPackage")
                'SET THE SIZE OF THE PACKAGES TO BE BUILT
                If ratedPackageResponses.Count <> 0 Then
                    '0 IS THE LOWEST INDEX IN AN ARRAY
                    aRatedShipment._ratedPackages = New RatedPackage(ratedPackageResponses.Count - 1) {}
                End If
                Dim counter As Integer
                Dim aRatedPackage As RatedPackage
                Dim aRatedPackageResponseNode As XmlNode
                ' With no RatedPackage nodes the array is not created and this loop does not run.
                For counter = 0 To ratedPackageResponses.Count - 1
                    aRatedPackage = New RatedPackage()
                    aRatedPackageResponseNode = ratedPackageResponses.Item(counter)

                    'BUILD THE PACKAGE
                    aRatedPackage._totalCharge = Decimal.Parse(aRatedPackageResponseNode.SelectSingleNode("./TotalCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
                    aRatedPackage._totalChargeCurrency = aRatedPackageResponseNode.SelectSingleNode("./TotalCharges/CurrencyCode").InnerText
                    'RETURN SERVICE CHARGE IF POPULATED
                    If aRatedPackageResponseNode.SelectNodes("./ServiceOptionsCharges/CurrencyCode").Count <> 0 Then
                        aRatedPackage._serviceChargeCurrency = aRatedPackageResponseNode.SelectSingleNode("./ServiceOptionsCharges/CurrencyCode").InnerText
                    End If
                    If aRatedPackageResponseNode.SelectNodes("./ServiceOptionsCharges/MonetaryValue").Count <> 0 Then
                        aRatedPackage._serviceCharge = Decimal.Parse(aRatedPackageResponseNode.SelectSingleNode("./ServiceOptionsCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
                    End If

                    'ASSIGN TRANSPORTATION CHARGE IF PRESENT
                    If aRatedPackageResponseNode.SelectNodes("./TransportationCharges/CurrencyCode").Count <> 0 Then
                        aRatedPackage._transportationCurrency = aRatedPackageResponseNode.SelectSingleNode( _
                        "./TransportationCharges/CurrencyCode").InnerText
                    End If
                    If aRatedPackageResponseNode.SelectNodes("./TransportationCharges/MonetaryValue").Count <> 0 Then
                        aRatedPackage._transportationCharge = Decimal.Parse(aRatedPackageResponseNode.SelectSingleNode( _
                        "./TransportationCharges/MonetaryValue").InnerText, CultureInfo.InvariantCulture)
                    End If
                    'ASSIGN Weight of Item
                    If aRatedPackageResponseNode.SelectNodes("./Weight").Count <> 0 Then
                        aRatedPackage._weight = Decimal.Parse(aRatedPackageResponseNode.SelectSingleNode("./Weight").InnerText, CultureInfo.InvariantCulture)
                    End If
                    'ASSIGN UNITS OF MEASUREMENT
                    If aRatedPackageResponseNode.SelectNodes("./BillingWeight/UnitOfMeasurement/Code").Count <> 0 Then
                        aRatedPackage._billingWeightUnit = aRatedPackageResponseNode.SelectSingleNode("./BillingWeight/UnitOfMeasurement/Code").InnerText
                    End If
                    ' ASSIGN Billing Weight
                    If aRatedPackageResponseNode.SelectNodes("./BillingWeight/Weight").Count <> 0 Then
                        aRatedPackage._billingWeight = Decimal.Parse(aRatedPackageResponseNode.SelectSingleNode("./BillingWeight/Weight").InnerText, CultureInfo.InvariantCulture)
                    End If
                    'CREATE INDEX POSITIONS IN PACKAGE ARRAY FOR ALL PACKAGES
                    aRatedShipment._ratedPackages(counter) = aRatedPackage
                Next counter

            End If
        End If

        Return aRatedShipment


    End Function

    ''' <summary>
    ''' Returns all rate shop rate values from an activated rate shop
    ''' </summary>
    ''' <param name="theRateShopResponse"></param>
    ''' <param name="theToolkit"></param>
    ''' <remarks></remarks>
    Private Sub ExtractRateShopResponse(ByVal theRateShopResponse As RateShopResponse, ByVal theToolkit As TransactionResult, ByVal theRatingRecord As RatingRecord)

        If theToolkit.IsError Then
            Exit Sub
        End If

        Dim ratedShipmentResponseNode As XmlNode
        Dim ratedShipmentResponseNodes As XmlNodeList
        Dim serviceName As String

        Try
            ratedShipmentResponseNodes = theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment")
            'PULL RESPONSES FOR SERVICES
            If ratedShipmentResponseNodes.Count > 0 Then
                For Each ratedShipmentResponseNode In ratedShipmentResponseNodes
                    ' Service/Code is read without a presence check. A shipment lacking it throws,
                    ' the catch below marks the whole response an error, and the remaining
                    ' shipments are not read.
                    serviceName = ratedShipmentResponseNode.SelectSingleNode("./Service/Code").InnerText
                    'IF THE RATE RESPONSE DOCUMENT IS GROWN THEN ADD IT HERE BY ADDING A CASE
                    Select Case serviceName

                        Case "01"
                            'ADD THE SHIPPING METHOD TO THE COLLECTION IN THEIR OWN GROUP FOR EASE OF UNDERSTANDING
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.NextDayAir, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.NextDayAir.ToString, theRatingRecord))
                        Case "02"
                            'ADD THE SHIPPING METHOD TO THE COLLECTION IN THEIR OWN GROUP FOR EASE OF UNDERSTANDING
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.SecondDayAir, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.SecondDayAir.ToString, theRatingRecord))
                        Case "03"
                            'ADD THE SHIPPING METHOD TO THE COLLECTION IN THEIR OWN GROUP FOR EASE OF UNDERSTANDING
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.Ground, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.Ground.ToString, theRatingRecord))
                        Case "07"
                            'ADD THE SHIPPING METHOD TO THE COLLECTION IN THEIR OWN GROUP FOR EASE OF UNDERSTANDING
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.WorldWideExpress, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.WorldWideExpress.ToString, theRatingRecord))
                        Case "08"
                            'ADD THE SHIPPING METHOD TO THE COLLECTION IN THEIR OWN GROUP FOR EASE OF UNDERSTANDING
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.WorldWideExpedited, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.WorldWideExpedited.ToString, theRatingRecord))
                        Case "11"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.Standard, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.Standard.ToString, theRatingRecord))
                        Case "12"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.ThreeDaySelect, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.ThreeDaySelect.ToString, theRatingRecord))
                        Case "13"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.NextDayAirSaver, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.NextDayAirSaver.ToString, theRatingRecord))
                        Case "14"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.NextDayAirEAM, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.NextDayAirEAM.ToString, theRatingRecord))
                        Case "54"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.WorlWideExpressPlus, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.WorlWideExpressPlus.ToString, theRatingRecord))
                        Case "59"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.SecondDayAirEAM, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.SecondDayAirEAM.ToString, theRatingRecord))
                        Case "65"
                            theRateShopResponse._ratedShipments.Add(UPSRatingService.Services.ExpressSaver, ExtractRateSuccess(ratedShipmentResponseNode, UPSRatingService.Services.ExpressSaver.ToString, theRatingRecord))

                    End Select

                Next ratedShipmentResponseNode
            End If

        Catch ex As Exception
            ' An exception from any one ExtractRateSuccess call lands here, so one unreadable
            ' shipment fails the whole rate shop.
            theToolkit.IsError = True
            theToolkit.TransactionErrorMessage = "ERROR EXTRACTING RESPONSE FROM UPS"
        End Try


    End Sub


    ''' <summary>
    ''' EXTRACTS ERROR DESCRIPTIONS AND RATE SHOP WARNINGS THAT MAY OCCUR IN A RATE-REQUEST AND TAKES THE APPROPRIATE ACTION.  ALL ERRORS WILL BE POPULATED IN THE TransactionErrorMessage AND TransactionErrorCode proprties of theToolkit.  A RATED SHIPMENT WARNING IS RETURNED IN theStatusWarningMessage
    ''' </summary>
    ''' <param name="theToolkit"></param>
    ''' <param name="theStatusWarningMessage"></param>
    ''' <remarks></remarks>
    Private Sub AssignResponseStatus(ByVal theToolkit As TransactionResult, ByRef theStatusWarningMessage As String)

        ' Skips the status checks when posting already failed, keeping that error message.
        If theToolkit.IsError Then
            Exit Sub
        End If

        'IF NO STATUS DESCRIPTION IN RESPONSE IS PRESENT MARK AS AN ERROR CONDITION
        If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/Response/ResponseStatusDescription").Count = 0 Then
            theToolkit.IsError = True
            theToolkit.TransactionErrorMessage = "RESPONSE STATUS DESCRIPTION NOT FOUND"
            Exit Sub
        End If

        'IF THE STATUS DESCRIPTION WAS PRESENT TAKE ACTION ACCORDINGLY
        Dim responseSuccessNode As XmlNode = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/Response/ResponseStatusDescription")
        ' Compared case-insensitively, so "Success" passes, but surrounding whitespace is not
        ' trimmed.
        If responseSuccessNode.InnerText.ToUpper <> "SUCCESS" Then
            'HANDLE EXCEPTIONS MESSAGES IN RESPONSE DOCUMENT AND RETURN AN ERROR STATUS WITH ERROR MESSAGES FOR NON RATE REQUEST
            theToolkit.IsError = True
            ' Only the first Error's description and code are taken. If the reply has none, the
            ' message and code keep whatever they held.
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/Response/Error/ErrorDescription").Count <> 0 Then
                theToolkit.TransactionErrorMessage = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/Response/Error/ErrorDescription").InnerText.Trim.ToUpper
            End If
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/Response/Error/ErrorCode").Count <> 0 Then
                theToolkit.TransactionErrorCode = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/Response/Error/ErrorCode").InnerText.Trim
            End If
        Else
            'CHECK FOR RATE SHOP ERROR/WARNING MESSAGES AND ASSIGN THOSE CUSTOM ERRORS TOO
            If theToolkit.XMLResponse.SelectNodes("//RatingServiceSelectionResponse/RatedShipment/RatedShipmentWarning").Count <> 0 Then
                theStatusWarningMessage = theToolkit.XMLResponse.SelectSingleNode("//RatingServiceSelectionResponse/RatedShipment/RatedShipmentWarning").InnerText.Trim.ToUpper
            End If
        End If

    End Sub


#End Region

End Class
