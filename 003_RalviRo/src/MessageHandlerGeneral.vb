''' <summary>
''' Receives Messages and reacts according to the MessageHandlerSpecific-Collection
''' </summary>
Public Class MessageHandlerGeneral
    Inherits MessageHandlerBase

    ''' <summary>
    ''' Builds the error response from the text ConvertErrorResponseToString produced; it is
    ''' supplied to the constructor and used by CreateErrorResponse.
    ''' </summary>
    Friend Delegate Function ErrorResponseFactory(ByVal errorMessage As String) As ErrorResponse

    ''' <summary>
    ''' Handlers keyed by their Type byte, which is matched against the first byte of each message;
    ''' Register uses Add, so a second handler with the same Type throws ArgumentException.
    ''' </summary>
    Private _handlers As New Dictionary(Of Byte, MessageHandlerSpecific)
    ''' <summary>
    ''' Inner type codes this instance accepts; a code must be in this list and also be 0, 1 or 255
    ''' to reach a handler.
    ''' </summary>
    Private _acceptedInnerTypes() As Int32
    Private _errorResponseFactory As ErrorResponseFactory
    Friend Sub New(ByVal errorResponseFactory As ErrorResponseFactory, ByVal acceptedInnerTypes() As Int32)
        If errorResponseFactory Is Nothing Then Throw New System.Exception("{F8C2DF3A-E603-412C-813A-D4665F9BEC86}")
        _errorResponseFactory = errorResponseFactory

        If acceptedInnerTypes Is Nothing Then Throw New System.Exception("{28040D1C-4E19-4098-A6A8-2C5BE0DFD147}")
        _acceptedInnerTypes = acceptedInnerTypes
    End Sub

    Protected Overrides Function CreateErrorResponse(message As String, ex As Exception) As ErrorResponse
        Return _errorResponseFactory(ConvertErrorResponseToString(message, ex))
    End Function

    Friend Sub Register(ByVal newItem As MessageHandlerSpecific)
        _handlers.Add(newItem.Type, newItem)
    End Sub

#Region "Handle incoming requests"
    ''' <summary>
    ''' Reads two bytes from the stream: the first selects the registered handler, and the second
    ''' selects ReadRequest (0), ReadResponse (1) or ReadError (255) on it. Failures are not thrown
    ''' but returned as an error response with error_object set, and the stream is drained and
    ''' closed through CreateProtocolStreamException. Example: bytes 7, 1 with a handler of Type 7
    ''' and 1 accepted call ReadResponse on that handler.
    ''' </summary>
    Friend Function HandleMessage(ByVal stream As Contracts.BaseprotocolStream, ByRef error_object As Exception) As ResponseBase
        Try
            Dim innerType As Byte
            Dim streamReader As New ByteReaderBlocking(stream)

            Dim specificMsgHandler As MessageHandlerSpecific = Nothing
            Dim ErrorResponse As ErrorResponse = Nothing
            ' GetMsgHandlerSpecific reports failure through ErrorResponse, not through its Nothing
            ' return, so that is what is checked.
            specificMsgHandler = GetMsgHandlerSpecific(streamReader, ErrorResponse, error_object)

            If ErrorResponse IsNot Nothing Then
                Return ErrorResponse
            End If

            innerType = 0
            Try
                innerType = streamReader.ReadSingleByte()
            Catch ex As ByteReaderException
                Dim exContainer As MessageHandlerException = CreateProtocolStreamException(stream)
                error_object = New MessageHandlerAggregateException("{DBBC16AE-D9DE-49A6-9E09-5DDFA35A9CDB}", {ex, exContainer})
                Return CreateErrorResponse(error_object.Message, error_object)
            End Try

            ' The byte is widened to Int32 for the LINQ Contains over the accepted list.
            If Not _acceptedInnerTypes.Contains(innerType) Then
                Dim exContainer As MessageHandlerException = CreateProtocolStreamException(stream)
                error_object = New MessageHandlerException($"{{AEF1981B-F958-4E0A-82F7-B729DED11C25}}{innerType}", exContainer)
                Return CreateErrorResponse(error_object.Message, error_object)
            End If

            Select Case innerType
                Case 0
                    Return specificMsgHandler.ReadRequest(streamReader, error_object)
                Case 1
                    Return specificMsgHandler.ReadResponse(streamReader, error_object)
                Case 255
                    Return specificMsgHandler.ReadError(streamReader, error_object)
                Case Else
                    Dim exContainer As MessageHandlerException = CreateProtocolStreamException(stream)
                    error_object = New MessageHandlerException($"{{7358FAD9-17D0-4438-93D2-B927DB979BC0}}{innerType}", exContainer)
                    Return CreateErrorResponse(error_object.Message, error_object)
            End Select
        Catch ex As Exception
            ' Anything else thrown in the Try ends up here, including a derived handler's
            ' exception rethrown by the Wait in WorkOnIncomingMessage.
            Dim exContainer As MessageHandlerException = CreateProtocolStreamException(stream)
            error_object = New MessageHandlerAggregateException("{66486A3B-C05F-4798-8105-84FAA159B4B0}", {ex, exContainer})
            Return CreateErrorResponse(error_object.Message, error_object)
        End Try
    End Function

    ''' <summary>
    ''' Reads the message type byte and looks up its handler. A read failure goes through the error
    ''' response factory, while an unknown type builds a RalviRo_ServerErrorResponse directly and
    ''' uses the stream exception alone as error_object.
    ''' </summary>
    Private Function GetMsgHandlerSpecific(ByVal reader As ByteReaderBase, ByRef ErrorResponse As ErrorResponse, ByRef error_object As Exception) As MessageHandlerSpecific
        Dim msgType As Byte = 0
        Try
            msgType = reader.ReadSingleByte()
        Catch ex As ByteReaderException
            Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
            error_object = New MessageHandlerAggregateException("{26371023-D455-4A5F-83A6-0D19A1A6C40E}", {ex, exContainer})
            ErrorResponse = CreateErrorResponse(error_object.Message, error_object)
            Return Nothing
        End Try

        Dim handler As MessageHandlerSpecific = Nothing
        If _handlers.TryGetValue(msgType, handler) Then
            Return handler
        Else
            Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
            error_object = exContainer
            ErrorResponse = New RalviRo_ServerErrorResponse("{03C50E04-6DAB-4773-8DB8-3030FF0C3036}" + msgType.ToString + "{61779D1C-5F7E-486D-8BFD-F79BA8A7FBEE}")
            Return Nothing
        End If
    End Function
#End Region
End Class
