''' <summary>
''' Holds one pending request's target app id, caller type and id, request id and data, all set once
''' by the constructor and read back only through read-only properties, where the request data comes
''' back with each tab replaced by a space.
''' </summary>
Public Class clsBridgePendingRequest
    Private mForAppId As String
    Private mCallerType As String
    Private mCallerId As String
    Private mRequestId As String
    Private mRequestData As String

    Public Sub New(pForAppId As String, pCallerType As String, pCallerId As String, pRequestId As String, pRequestData As String)
        mForAppId = pForAppId
        mCallerType = pCallerType
        mCallerId = pCallerId
        mRequestId = pRequestId
        mRequestData = pRequestData
    End Sub


#Region "Properties"

    Public ReadOnly Property RequestId As String
        Get
            Return mRequestId
        End Get
    End Property

    Public ReadOnly Property SafeRequestData As String
        Get
            Return Replace(mRequestData, vbTab, " ")
        End Get
    End Property

    Public ReadOnly Property CallerType As String
        Get
            Return mCallerType
        End Get
    End Property

    Public ReadOnly Property CallerId As String
        Get
            Return mCallerId
        End Get
    End Property


#End Region

End Class
