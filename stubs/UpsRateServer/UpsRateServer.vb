' STAND-IN for the UPS rating server, which can't be reached here. It serves rate requests on a
' port of this machine, also when it is reached as the caller's HTTP proxy, and prices each
' posted request itself from the small table below. Its codes, charges and texts are its own.
' Run: dotnet run --project stubs/UpsRateServer -- PORT

Public Class UpsRateServer

    ' Base charge per package, charge per billed pound, guaranteed days and delivery time.
    Private Shared ReadOnly Rates As New Dictionary(Of String, (Base As Decimal, PerPound As Decimal, Days As String, Time As String)) From {
        {"01", (25D, 2.5D, "1", "10:30 A.M.")}, {"02", (14D, 1.4D, "2", "END OF DAY")},
        {"03", (8D, 0.6D, "", "")}, {"12", (11D, 0.95D, "3", "END OF DAY")},
        {"13", (22D, 2.2D, "1", "3:00 P.M.")}, {"14", (55D, 2.75D, "1", "8:00 A.M.")},
        {"59", (17D, 1.6D, "2", "10:30 A.M.")}, {"07", (60D, 4.5D, "2", "10:30 A.M.")},
        {"08", (45D, 3.5D, "5", "")}, {"11", (20D, 1.2D, "", "")},
        {"54", (90D, 5D, "1", "8:30 A.M.")}, {"65", (50D, 4D, "3", "END OF DAY")}}
    Private Shared ReadOnly DomesticServices As String() = {"01", "02", "03", "12", "13", "14", "59"}
    Private Shared ReadOnly InternationalServices As String() = {"07", "08", "11", "54", "65"}

    ' Option charges, each for the element found at its path below a Package or the Shipment.
    Private Shared ReadOnly PackageOptionCharges As New Dictionary(Of String, Decimal) From {
        {"PackageServiceOptions/COD", 12D}, {"AdditionalHandling", 15D},
        {"PackageServiceOptions/DeliveryConfirmation[DCISType='2']", 4.5D},
        {"PackageServiceOptions/DeliveryConfirmation[DCISType='3']", 5.5D},
        {"OversizePackage[.='1']", 10D}, {"OversizePackage[.='2']", 20D}, {"OversizePackage[.='3']", 30D}}
    Private Shared ReadOnly ShipmentOptionCharges As New Dictionary(Of String, Decimal) From {
        {"ShipTo/Address/ResidentialAddressIndicator", 4D}, {"ShipmentServiceOptions/SaturdayDelivery", 16D},
        {"ShipmentServiceOptions/SaturdayPickup", 12D}, {"ShipmentServiceOptions/OnCallAir", 5D},
        {"ShipmentServiceOptions/COD", 12D}}
    Private Const InsuredPerHundred As Decimal = 0.5D
    Private Const DimensionalDivisor As Decimal = 139D
    Private Const NegotiatedShare As Decimal = 0.9D

    Private ReadOnly m_Listener As New HttpListener

    ''' <summary>
    ''' Requests are served over plain HTTP on the given port, with no TLS handshake. The public UPS
    ''' rating service is reached over HTTPS.
    ''' </summary>
    Public Sub New(ByVal port As Integer)
        ' A wildcard host, so that a request that names another host through a proxy is served too.
        m_Listener.Prefixes.Add("http://+:" & port & "/")
    End Sub

    Public Sub Start()
        m_Listener.Start()
        Dim worker As New Threading.Thread(AddressOf Serve) With {.IsBackground = True}
        worker.Start()
    End Sub

    Public Sub [Stop]()
        m_Listener.Close()
    End Sub

    Private Sub Serve()
        Do
            Dim context As HttpListenerContext
            Try
                context = m_Listener.GetContext()
            Catch ex As Exception
                Exit Do ' stopped
            End Try
            Dim reply As Byte()
            Try
                Using reader As New StreamReader(context.Request.InputStream, Encoding.UTF8)
                    reply = Encoding.UTF8.GetBytes(Answer(reader.ReadToEnd()).ToString())
                End Using
                context.Response.ContentType = "text/xml"
            Catch ex As Exception
                context.Response.StatusCode = 400
                reply = Encoding.UTF8.GetBytes(ex.Message)
            End Try
            context.Response.OutputStream.Write(reply, 0, reply.Length)
            context.Response.Close()
        Loop
    End Sub

    ''' <summary>
    ''' The reply to a posted body: the AccessRequest document followed by the
    ''' RatingServiceSelectionRequest document, each with its own declaration.
    ''' </summary>
    Private Shared Function Answer(ByVal body As String) As XElement
        Dim parts As String() = body.Split(New String() {"<?xml"}, StringSplitOptions.RemoveEmptyEntries)
        Dim access As New XmlDocument, request As New XmlDocument
        access.LoadXml("<?xml" & parts(0))
        request.LoadXml("<?xml" & parts(1))

        For Each credential As String In {"AccessLicenseNumber", "UserId", "Password"}
            If Text(access.DocumentElement, credential) = "" Then Return Failure("9001", "Missing credential: " & credential)
        Next
        Dim shipment As XmlNode = request.SelectSingleNode("/RatingServiceSelectionRequest/Shipment")
        For Each address As XmlNode In shipment.SelectNodes("Shipper/Address|ShipTo/Address|ShipFrom/Address")
            If IsDomestic(Text(address, "CountryCode")) AndAlso Text(address, "PostalCode") = "" Then
                Return Failure("9002", "A postal code is required for an address in " & Text(address, "CountryCode"))
            End If
        Next

        Dim offered As String() = If(IsDomestic(Text(shipment, "Shipper/Address/CountryCode")) AndAlso
            IsDomestic(Text(shipment, "ShipTo/Address/CountryCode")), DomesticServices, InternationalServices)
        Dim quoted As String() = offered
        If Text(request.DocumentElement, "Request/RequestOption").ToLower() <> "shop" Then
            quoted = {Text(shipment, "Service/Code")}
            If Array.IndexOf(offered, quoted(0)) < 0 Then Return Failure("9003", "The requested service is not offered between these countries")
        End If

        ' What does not depend on the service: billed weight, option charges and the warning.
        Dim packages As XmlNodeList = shipment.SelectNodes("Package")
        Dim billed(packages.Count - 1) As Decimal, options(packages.Count - 1) As Decimal
        Dim warning As String = ""
        For i As Integer = 0 To packages.Count - 1
            Dim weight As Decimal = Number(packages(i), "PackageWeight/Weight")
            Dim dimensional As Decimal = Number(packages(i), "Dimensions/Length") * Number(packages(i), "Dimensions/Width") *
                Number(packages(i), "Dimensions/Height") / DimensionalDivisor
            billed(i) = Math.Max(1D, Math.Ceiling(Math.Max(weight, dimensional)))
            If dimensional > weight Then warning &= "Package " & (i + 1) & " is billed on its dimensional weight. "
            options(i) = Math.Ceiling(Number(packages(i), "PackageServiceOptions/InsuredValue/MonetaryValue") / 100D) * InsuredPerHundred +
                Charges(packages(i), PackageOptionCharges)
        Next
        Dim shipmentOptions As Decimal = options.Sum() + Charges(shipment, ShipmentOptionCharges)
        Dim negotiated As Boolean = shipment.SelectSingleNode("RateInformation/NegotiatedRatesIndicator") IsNot Nothing AndAlso
            Text(shipment, "Shipper/ShipperNumber") <> ""

        Dim reply As XElement = <RatingServiceSelectionResponse>
                                    <Response>
                                        <ResponseStatusCode>1</ResponseStatusCode>
                                        <ResponseStatusDescription>Success</ResponseStatusDescription>
                                    </Response>
                                </RatingServiceSelectionResponse>
        For Each code As String In quoted
            Dim rate = Rates(code)
            Dim packageTransport As Decimal() = billed.Select(Function(w) rate.Base + rate.PerPound * w).ToArray()
            Dim transport As Decimal = packageTransport.Sum()
            Dim total As Decimal = transport + shipmentOptions
            Dim shipped As XElement = <RatedShipment>
                                          <Service><Code><%= code %></Code></Service>
                                          <%= If(warning = "", Nothing, <RatedShipmentWarning><%= warning.Trim() %></RatedShipmentWarning>) %>
                                          <%= Weight("BillingWeight", billed.Sum()) %>
                                          <%= Money("TransportationCharges", transport) %>
                                          <%= Money("ServiceOptionsCharges", shipmentOptions) %>
                                          <%= Money("TotalCharges", total) %>
                                          <GuaranteedDaysToDelivery><%= rate.Days %></GuaranteedDaysToDelivery>
                                          <ScheduledDeliveryTime><%= rate.Time %></ScheduledDeliveryTime>
                                      </RatedShipment>
            For i As Integer = 0 To packages.Count - 1
                shipped.Add(<RatedPackage>
                                <%= Money("TransportationCharges", packageTransport(i)) %>
                                <%= Money("ServiceOptionsCharges", options(i)) %>
                                <%= Money("TotalCharges", packageTransport(i) + options(i)) %>
                                <Weight><%= Text(packages(i), "PackageWeight/Weight") %></Weight>
                                <%= Weight("BillingWeight", billed(i)) %>
                            </RatedPackage>)
            Next
            If negotiated Then
                shipped.Add(<NegotiatedRates><NetSummaryCharges>
                                <%= Money("GrandTotal", Math.Round(total * NegotiatedShare, 2)) %>
                            </NetSummaryCharges></NegotiatedRates>)
            End If
            reply.Add(shipped)
        Next
        Return reply
    End Function

    Private Shared Function Failure(ByVal code As String, ByVal description As String) As XElement
        Return <RatingServiceSelectionResponse>
                   <Response>
                       <ResponseStatusCode>0</ResponseStatusCode>
                       <ResponseStatusDescription>Failure</ResponseStatusDescription>
                       <Error>
                           <ErrorSeverity>Hard</ErrorSeverity>
                           <ErrorCode><%= code %></ErrorCode>
                           <ErrorDescription><%= description %></ErrorDescription>
                       </Error>
                   </Response>
               </RatingServiceSelectionResponse>
    End Function

    Private Shared Function IsDomestic(ByVal country As String) As Boolean
        Return country = "US" OrElse country = "PR"
    End Function

    Private Shared Function Charges(ByVal node As XmlNode, ByVal table As Dictionary(Of String, Decimal)) As Decimal
        Return table.Where(Function(entry) node.SelectSingleNode(entry.Key) IsNot Nothing).Sum(Function(entry) entry.Value)
    End Function

    Private Shared Function Text(ByVal node As XmlNode, ByVal path As String) As String
        Dim found As XmlNode = node.SelectSingleNode(path)
        Return If(found Is Nothing, "", found.InnerText.Trim())
    End Function

    Private Shared Function Number(ByVal node As XmlNode, ByVal path As String) As Decimal
        Dim value As String = Text(node, path)
        Return If(value = "", 0D, Decimal.Parse(value, CultureInfo.InvariantCulture))
    End Function

    Private Shared Function Money(ByVal name As String, ByVal amount As Decimal) As XElement
        Return <<%= name %>>
                   <CurrencyCode>USD</CurrencyCode>
                   <MonetaryValue><%= amount.ToString("0.00", CultureInfo.InvariantCulture) %></MonetaryValue>
               </>
    End Function

    Private Shared Function Weight(ByVal name As String, ByVal pounds As Decimal) As XElement
        Return <<%= name %>>
                   <UnitOfMeasurement><Code>LBS</Code></UnitOfMeasurement>
                   <Weight><%= pounds.ToString("0.0", CultureInfo.InvariantCulture) %></Weight>
               </>
    End Function

End Class

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = CInt(args(0))
        Dim server As New UpsRateServer(port)
        server.Start()
        Console.WriteLine("Stand-in UPS rating server on port " & port & ". Ctrl+C stops it.")
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub
End Module
