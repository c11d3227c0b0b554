Imports UPSRatingTool.UPSRatingService

<System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)> Public Class RateShopResponse
#Region " Private Members "
    ''' <summary>
    ''' Rated shipments keyed by the Services enum value. Each key holds at most one shipment,
    ''' because a Hashtable rejects a duplicate key on Add and overwrites it on Item assignment.
    ''' </summary>
    Friend _ratedShipments As System.Collections.Hashtable = New System.Collections.Hashtable
    Friend _errorMessage As String = ""
    Friend _transactionSuccessful As Boolean = False
    Friend _warningMessage As String = ""
    Friend _errorCode As String = ""
    Friend _requestXml As String = ""
    Friend _responseXml As String = ""
#End Region

#Region " Public Properties "
    Public ReadOnly Property ResponseXMLDoc() As String
        Get
            Return _responseXml
        End Get
    End Property

    Public ReadOnly Property RequestXMLDoc() As String
        Get
            Return _requestXml
        End Get
    End Property

    Public ReadOnly Property TransactionErrorCode() As String
        Get
            Return _errorCode
        End Get
    End Property

    Public ReadOnly Property TransactionWarningMessage() As String
        Get
            Return _warningMessage
        End Get
    End Property

    Public ReadOnly Property TransactionSuccessful() As Boolean
        Get
            Return _transactionSuccessful
        End Get
    End Property

    Public ReadOnly Property TransactionErrorMessage() As String
        Get
            Return _errorMessage
        End Get
    End Property

    ''' <summary>
    ''' Each entry exposes Key, the service, and Value, the RatedShipment. Hashtable enumeration
    ''' order is unspecified, so callers should not rely on the order of services.
    ''' </summary>
    Public ReadOnly Property GetRatedShipmentsEnumerator() As IDictionaryEnumerator
        Get
            Return _ratedShipments.GetEnumerator
        End Get
    End Property

    ''' <summary>
    ''' This is the default property, so callers can write response(service). A service with no
    ''' entry yields a new RatedShipment whose description is the enum member name and whose
    ''' availability flag is False, rather than an exception.
    ''' </summary>
    Default Public ReadOnly Property GetRatedShipment(ByVal Service As UPSRatingService.Services) As RatedShipment
        Get
            Try
                If _ratedShipments.ContainsKey(Service) Then
                    Return CType(_ratedShipments.Item(Service), RatedShipment)
                Else
                    Dim RatedShip As New RatedShipment
                    RatedShip._serviceDescription = Service.ToString
                    Return RatedShip
                End If
            Catch ex As Exception
                Return New RatedShipment
            End Try
        End Get
    End Property
#End Region


End Class
