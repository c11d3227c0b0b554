Imports System.Xml
''' <summary>
''' A Friend class, since it has no access modifier, holding one transaction's outcome: a text
''' buffer, an error flag, the parsed response XML, and the error code and message. The constructor
''' gives every member a non-Nothing value.
''' </summary>
Class TransactionResult

#Region " Private Members"
    Private m_StringBuilder As System.Text.StringBuilder
    Private m_IsError As Boolean = False
    Private m_ResponseXMLDoc As XmlDocument
    Private m_ErrorMessage As String
    Private m_ErrorCode As String
#End Region

#Region " Constructor "

    Sub New()
        m_StringBuilder = New System.Text.StringBuilder
        m_IsError = False
        m_ResponseXMLDoc = New XmlDocument
        m_ErrorMessage = ""
        m_ErrorCode = ""
    End Sub

#End Region

#Region " Public Properties "
    Property TransactionErrorCode() As String
        Get
            Return m_ErrorCode
        End Get
        Set(ByVal Value As String)
            ' Nothing is ignored here and in the other guarded setters, so the previous value is
            ' kept.
            If Not IsNothing(Value) Then
                m_ErrorCode = Value.Trim
            End If
        End Set
    End Property

    Property TransactionErrorMessage() As String
        Get
            Return m_ErrorMessage
        End Get
        Set(ByVal Value As String)
            If Not IsNothing(Value) Then
                ' Messages are trimmed and uppercased, so " Timeout " is stored as "TIMEOUT";
                ' codes are only trimmed.
                m_ErrorMessage = Value.Trim.ToUpper
            End If
        End Set
    End Property

    Property XMLResponse() As XmlDocument
        Get
            Return m_ResponseXMLDoc
        End Get
        Set(ByVal Value As XmlDocument)
            ' Because Nothing is ignored, XMLResponse keeps returning the previous document, which
            ' starts as an empty XmlDocument.
            If Not IsNothing(Value) Then
                m_ResponseXMLDoc = Value
            End If
        End Set
    End Property

    Property IsError() As Boolean
        Get
            Return m_IsError
        End Get
        Set(ByVal Value As Boolean)
            If Not IsNothing(Value) Then
                m_IsError = Value
            End If
        End Set
    End Property

    Property Buffer() As System.Text.StringBuilder
        Get
            Return m_StringBuilder
        End Get
        Set(ByVal Value As System.Text.StringBuilder)
            ' Unlike the other setters, this one accepts Nothing, so Buffer can become Nothing
            ' after construction.
            m_StringBuilder = Value
        End Set
    End Property

#End Region

End Class
