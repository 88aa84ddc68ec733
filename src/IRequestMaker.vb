''' <summary>
''' Receives response data by request id and exposes its session and caller type.
''' </summary>
Public Interface IRequestMaker
    Sub ReceiveRequestResponse(RequestId As String, ResponseData As String)
    ReadOnly Property SessionId As String
    ReadOnly Property CallerType As String
End Interface
