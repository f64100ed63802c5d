' Parses the body of one message after MessageHandlerGeneral has consumed its type bytes, then
' hands the parts to a derived class. HandleIncoming reads, in this order, a fixed number of flag
' bytes chosen per inner type, an Int32 byte count, and the text of that many bytes in
' MessageIOBase.Encoding. WorkOnIncomingMessage then runs the abstract HandleRequest,
' HandleResponse or HandleError on the thread pool under _callTimeout. Every read failure becomes
' an error response from CreateErrorResponse, plus an exception in the ByRef error argument, and
' passes the stream through CreateProtocolStreamException. MessageHandlerSpecificGeneric adds a
' ReferenceObject that is handed to its own handler overloads and must be set before a message is
' dispatched.
Imports System.Text

''' <summary>
''' Specific Message Handler in order to implement a specific logic that links a request, a response and potential errors.
''' </summary>
Public MustInherit Class MessageHandlerSpecific
    Inherits MessageHandlerBase

    ''' <summary>
    ''' Signature of the callback that ThrowException forwards to.
    ''' </summary>
    Public Delegate Sub MsgHandler_HandleException(ByVal ex As Exception)
    ''' <summary>
    ''' Number of flag bytes read before the length for each inner type; checked by
    ''' MessageObject.ValidateFlagLength in the constructor, and 0 means no flag bytes are read and
    ''' flags stays Nothing.
    ''' </summary>
    Private _flagLengthRequest As Int32
    Private _flagLengthResponse As Int32
    Private _flagLengthError As Int32
    ''' <summary>
    ''' Milliseconds WorkOnIncomingMessage waits for a derived handler; it is passed to Task.Wait,
    ''' where -1 means no limit.
    ''' </summary>
    Private _callTimeout As Int32
    ''' <summary>
    ''' Key under which MessageHandlerGeneral.Register stores this handler, so it must match the
    ''' first byte of the messages it should receive.
    ''' </summary>
    Private _type As Byte
    Protected _On_HandleException As MsgHandler_HandleException

    Public ReadOnly Property Type As Byte
        Get
            Return _type
        End Get
    End Property

#Region "Define Behaviour of MessageHandlerSpecific"
    ''' <summary>
    ''' Processes the Request
    ''' </summary>
    Protected MustOverride Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef stream As Contracts.BaseprotocolStream, ByRef err As Exception) As ResponseBase
    ''' <summary>
    ''' Processes a Response
    ''' </summary>
    Protected MustOverride Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef stream As Contracts.BaseprotocolStream, ByRef err As Exception) As ResponseBase
    ''' <summary>
    ''' Processes an Error
    ''' </summary>
    Protected MustOverride Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef err As Exception) As ResponseBase
#End Region 'Define Behaviour of MessageHandlerSpecific

#Region "Incoming"
    ''' <summary>
    ''' Parses a request body with the request flag length and, only when every part was read, runs
    ''' HandleRequest with the flags, the text and the underlying stream; otherwise it returns the
    ''' error response the reader built.
    ''' </summary>
    Friend Function ReadRequest(ByVal reader As ByteReaderBase, ByRef error_object As Exception) As ResponseBase
        Dim isComplete As Boolean
        Dim flags() As Byte = Nothing
        Dim data As String = String.Empty
        Dim ErrorResponse As ErrorResponse = Nothing

        isComplete = HandleIncoming(reader,
                                    _flagLengthRequest,
                                    flags,
                                    data,
                                    ErrorResponse,
                                    error_object)

        If isComplete Then
            ' The lambda captures flags and data, which are complete here because HandleIncoming
            ' has already returned.
            Return WorkOnIncomingMessage(New Func(Of Exception, ResponseBase)(Function(exUse As Exception) HandleRequest(flags, data, reader.GetStream(), exUse)), "{EDAF7DD0-8AD6-460B-BEB2-CC0BF1A7BCC3}", error_object)
        Else
            Return ErrorResponse
        End If
    End Function

    ''' <summary>
    ''' Same sequence as ReadRequest, with the response flag length and HandleResponse.
    ''' </summary>
    Friend Function ReadResponse(ByVal reader As ByteReaderBase, ByRef error_object As Exception) As ResponseBase
        Dim isComplete As Boolean
        Dim flags() As Byte = Nothing
        Dim data As String = String.Empty
        Dim ErrorResponse As ErrorResponse = Nothing

        isComplete = HandleIncoming(reader, _flagLengthResponse, flags, data, ErrorResponse, error_object)
        If isComplete Then
            Return WorkOnIncomingMessage(New Func(Of Exception, ResponseBase)(Function(exUse As Exception) HandleResponse(flags, data, reader.GetStream(), exUse)), "{3384C628-94F1-4E7C-A325-6733878CEE02}", error_object)
        Else
            Return ErrorResponse
        End If
    End Function

    ''' <summary>
    ''' Same sequence with the error flag length; HandleError is not given the stream.
    ''' </summary>
    Friend Function ReadError(ByVal reader As ByteReaderBase, ByRef error_object As Exception) As ResponseBase
        Dim isComplete As Boolean
        Dim flags() As Byte = Nothing
        Dim data As String = String.Empty

        Dim ErrorResponse As ErrorResponse = Nothing

        isComplete = HandleIncoming(reader, _flagLengthError, flags, data, ErrorResponse, error_object)
        If isComplete Then
            Return WorkOnIncomingMessage(New Func(Of Exception, ResponseBase)(Function(exUse As Exception) HandleError(flags, data, exUse)), "{C5A44442-3948-433A-B894-35FD7E40A886}", error_object)
        Else
            Return ErrorResponse
        End If
    End Function
#End Region 'Incoming

    ''' <summary>
    ''' Runs the handler on a thread-pool task and waits at most _callTimeout ms. On timeout it sets
    ''' error_object and returns an error response while the task keeps running; otherwise it
    ''' returns the task's result. The handler gets a copy of error_object, so an exception it
    ''' assigns to its err argument is not passed back here. Example: _callTimeout 5000 and a
    ''' handler needing 7000 ms give the timeout response after 5000 ms.
    ''' </summary>
    Private Function WorkOnIncomingMessage(ByVal callHandler As Func(Of Exception, ResponseBase),
                                           ByVal functionname As String, ByRef error_object As Exception) As ResponseBase
        Dim exInput As Exception = error_object
        Dim runTask As Task(Of ResponseBase) = Task.Run(Function() callHandler(exInput))
        Try
            ' If the handler throws, Wait raises an AggregateException that the catch below does
            ' not take, so it reaches the outer catch in MessageHandlerGeneral.HandleMessage.
            If runTask.Wait(_callTimeout) = False Then
                error_object = New MessageHandlerException($"{functionname}{{42F58975-1AD5-47AA-8423-BBC58B54545F}}" + _callTimeout.ToString + "{867DF12C-3882-4E30-8F6B-188BA4317BFD}")
                Return CreateErrorResponse($"{{C1EDE791-6BE6-4980-8467-A77277B236BA}}{functionname}", error_object)
            End If
        Catch ex2 As OperationCanceledException

        End Try
        Return runTask.Result
    End Function

    ''' <summary>
    ''' Stops at the first failed part and returns False, with ErrorResponse and doException
    ''' describing it; on True, flags and data hold the parsed values.
    ''' </summary>
    Private Function HandleIncoming(ByVal reader As ByteReaderBase, ByVal flagLength As Int32, ByRef flags() As Byte, ByRef data As String, ByRef ErrorResponse As ErrorResponse, ByRef doException As Exception) As Boolean
        flags = ReadFlags(reader, flagLength, ErrorResponse, doException)
        ' Failure is read from ErrorResponse because Nothing is also the normal result of
        ' ReadFlags for zero flag bytes.
        If ErrorResponse IsNot Nothing Then Return False

        Dim intLengthMsg As Int32 = -1
        If Not ReadMSGLength(intLengthMsg, reader, ErrorResponse, doException) Then Return False

        data = ReadMsgString(reader, intLengthMsg, ErrorResponse, doException)
        If ErrorResponse IsNot Nothing Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Reads exactly cntFlags bytes; a zero count reads nothing and returns Nothing.
    ''' </summary>
    Private Function ReadFlags(ByVal reader As ByteReaderBase, ByVal cntFlags As Int32, ByRef ErrorResponse As ErrorResponse, ByRef doException As Exception) As Byte()
        If cntFlags = 0 Then
            Return Nothing
        Else
            Dim rtnBytes() As Byte
            Try
                rtnBytes = reader.ReadExact(cntFlags)
            Catch ex As ByteReaderException
                'MessageHandler is the receiver
                Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
                ' The reader's failure and the exception from draining and closing the stream are
                ' kept together.
                doException = New MessageHandlerAggregateException("{E40E96BB-EB3E-4D1A-93D8-D2C7F5BB3678}", {ex, exContainer})
                ErrorResponse = CreateErrorResponse(doException.Message, doException)
                Return Nothing
            End Try

            Return rtnBytes
        End If
    End Function

    ''' <summary>
    ''' Returns False with an error response when no Int32 can be read, when the reader throws, or
    ''' when the value lies outside 0 to MaxMsgLength; on True, intLengthMsg holds the byte count of
    ''' the text. Example: -1 and 2,000,000 are both rejected.
    ''' </summary>
    Private Function ReadMSGLength(ByRef intLengthMsg As Int32, ByVal reader As ByteReaderBase, ByRef ErrorResponse As ErrorResponse, ByRef doException As Exception) As Boolean
        Try
            If reader.TryReadInt32(intLengthMsg) = False Then
                Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
                doException = New MessageHandlerException("{5351E0AD-5996-4259-B2ED-B9FE0C962D7C}", exContainer)
                ErrorResponse = CreateErrorResponse(doException.Message, doException)
                Return False
            End If
        Catch ex As ByteReaderException
            Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
            doException = New MessageHandlerAggregateException("{D9E2CAC1-4063-41AE-AA49-EC9E1ED7B81C}", {ex, exContainer})
            ErrorResponse = CreateErrorResponse(doException.Message, doException)
            Return False
        End Try

        ' From 0 up to 1,048,576 bytes, which is 524,288 UTF-16 code units of text.
        If intLengthMsg >= 0 AndAlso intLengthMsg <= MaxMsgLength Then
            Return True
        Else
            Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
            doException = New MessageHandlerException($"{{7848C0CA-3D5F-4ACA-8409-2F7ECC1B5109}}{intLengthMsg}{{80323F9C-8F92-4A65-876D-DEB71D42972F}}{MaxMsgLength}{{BE8C6D9A-5C1F-4481-95A9-B71A7BC8D9A1}}", exContainer)
            ErrorResponse = CreateErrorResponse(doException.Message, doException)
            Return False
        End If

    End Function

    ''' <summary>
    ''' The length counts bytes of the encoding, two per UTF-16 code unit, so 10 bytes decode to 5
    ''' characters; on a read failure it returns Nothing and sets ErrorResponse.
    ''' </summary>
    Private Function ReadMsgString(ByVal reader As ByteReaderBase, ByVal intMSGLength As Int32, ByRef ErrorResponse As ErrorResponse, ByRef doException As Exception) As String
        Dim bytMsg() As Byte = {}
        Try
            ' ReadExact reads at least one byte, so an empty text is not read at all.
            If intMSGLength > 0 Then bytMsg = reader.ReadExact(intMSGLength)
        Catch ex As ByteReaderException
            'MessageHandler is the receiver
            Dim exContainer As MessageHandlerException = CreateProtocolStreamException(reader.GetStream())
            doException = New MessageHandlerAggregateException("{DAACF706-3E60-4094-BCE8-02119B64DA40}", {ex, exContainer})
            ErrorResponse = CreateErrorResponse(doException.Message, doException)
            Return Nothing
        End Try

        Return MessageIOBase.Encoding.GetString(bytMsg)
    End Function

#Region "Helperfunctions"

    ''' <summary>
    ''' Passes the caller's message, the expected flags as ByteToString text and the received object
    ''' as MsgObjectToString text to String.Format, for a derived handler's error text.
    ''' </summary>
    Protected Function UnknownFlagToString(ByVal message As String, ByVal obj As MessageObject, ByVal expectedFlags() As Byte) As String
        Return String.Format("{58C1BBE7-4E6A-430F-A0E2-9328C2D3A38C}",
                             message,
                             ByteToString(expectedFlags),
                             MsgObjectToString(obj))
    End Function

    ''' <summary>
    ''' Writes the bytes in decimal between parentheses, separated by bars, so {1, 20, 3} gives
    ''' (1|20|3); Nothing puts the marker string between the parentheses instead.
    ''' </summary>
    Private Function ByteToString(ByVal bytes() As Byte) As String
        Dim builder As New StringBuilder()
        builder.Append("("c)

        If bytes IsNot Nothing Then
            builder.Append(bytes(0).ToString())

            For j = 1 To bytes.Length - 1
                builder.Append("|"c)
                builder.Append(bytes(j).ToString())
            Next
        Else
            builder.Append("{37E69030-646F-4E91-A46C-1C07A25E48F6}")
        End If

        builder.Append(")"c)

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' Appends a labelled OuterType, InnerType, flags (omitted when Nothing) and Data after the
    ''' opening text, or the same marker as ByteToString when obj is Nothing, then a closing
    ''' parenthesis.
    ''' </summary>
    Protected Function MsgObjectToString(ByVal obj As MessageObject) As String
        Dim builder As New StringBuilder("{DA13D6E0-A0DA-4BC1-96A8-305A1810B0B0}")

        If obj IsNot Nothing Then
            builder.Append("{E4AE3CB3-2A93-4EBB-86AE-A81544CC49E0}")
            builder.Append(obj.OuterType)

            builder.Append("{96D3C27A-626F-498F-8E89-D18F42137033}")
            builder.Append(obj.InnerType)

            builder.Append("{2904DEE4-CA9E-45AB-8CA8-B7A9F6D9867F}")
            If obj.Flags IsNot Nothing Then
                builder.Append(ByteToString(obj.Flags))
            End If

            builder.Append("{56D8CBDA-9BF3-4376-BF6B-405C147DBFDD}")
            builder.Append(obj.Data)
        Else
            builder.Append("{37E69030-646F-4E91-A46C-1C07A25E48F6}")
        End If

        builder.Append(")"c)
        Return builder.ToString
    End Function

    ''' <summary>
    ''' Does not throw: it only passes ex to the callback given to the constructor, which decides
    ''' what happens with it.
    ''' </summary>
    Protected Sub ThrowException(ByVal ex As Exception)
        _On_HandleException(ex)
    End Sub
#End Region 'Helperfunctions

#Region "Constructors - Destructors - Dispose() - IDisposable"
    ''' <summary>
    ''' Stores type, timeout and callback as given, then validates the three flag lengths in order;
    ''' the first one ValidateFlagLength rejects throws, with ValidateFlagLength's exception as the
    ''' inner exception.
    ''' </summary>
    Protected Sub New(ByVal type As Byte, ByVal flagLengthRequest As Int32, ByVal flagLengthResponse As Int32, ByVal flagLengthError As Int32, ByVal callTimeout As Int32, ByVal HandleException As MsgHandler_HandleException)
        Dim exTmp As Exception = Nothing
        _type = type
        _callTimeout = callTimeout
        _On_HandleException = HandleException

        If MessageObject.ValidateFlagLength(flagLengthRequest, exTmp) Then
            _flagLengthRequest = flagLengthRequest
        Else
            Throw New Exception("{C37F855D-A6B9-4BC5-B45D-BB41E6A92C50}", exTmp)
        End If

        If MessageObject.ValidateFlagLength(flagLengthResponse, exTmp) Then
            _flagLengthResponse = flagLengthResponse
        Else
            Throw New Exception("{E01F315D-E844-4BEC-B1B7-AC41003437F3}", exTmp)
        End If

        If MessageObject.ValidateFlagLength(flagLengthError, exTmp) Then
            _flagLengthError = flagLengthError
        Else
            Throw New Exception("{600AF856-7EE8-491D-8C58-2ED161D9DA1B}", exTmp)
        End If
    End Sub
#End Region 'Constructors - Destructors - Dispose() - IDisposable
End Class

''' <summary>
''' More specific Msg-Handler
''' Provide an additional Reference-Type in order to processes stuff like Validations,
''' LoginTokens etc., before Messages are dispatched
''' </summary>
''' <remarks>Holds a Referenceobject in order to pass it to the Request/Response/Error-Handling</remarks>
Public MustInherit Class MessageHandlerSpecificGeneric(Of T)
    Inherits MessageHandlerSpecific
    ''' <summary>
    ''' One context value shared by every message this instance handles; set from outside through
    ''' ReferenceObject and read on each dispatch.
    ''' </summary>
    Private _referenceObject As T

#Region "Define Behaviour of MessageHandlerSpecific"
    ''' <summary>
    ''' Processes the Request
    ''' </summary>
    ''' <param name="referenceObject">Information to process the request, or transaction-token if context-related behavior is needed</param>
    Protected MustOverride Overloads Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef referenceObject As T, ByRef stream As Contracts.BaseprotocolStream) As ResponseBase
    ''' <summary>
    ''' Processes a Response
    ''' </summary>
    ''' <param name="referenceObject">MUST be null if there are information to process the response, else it should contain information which makes the protocol context-related</param>
    Protected MustOverride Overloads Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef referenceObject As T, ByRef stream As Contracts.BaseprotocolStream) As ResponseBase
    ''' <summary>
    ''' Processes an Error
    ''' </summary>
    ''' <param name="referenceObject">information to process the request, or transaction-token if context-related behavior is needed</param> 
    Protected MustOverride Overloads Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef referenceObject As T) As ResponseBase
#End Region 'Define Behaviour of MessageHandlerSpecific

    Protected Sub New(ByVal type As Byte, ByVal flagLengthRequest As Int32, ByVal flagLengthResponse As Int32, ByVal flagLengthError As Int32, ByVal callTimeout As Int32, ByVal HandleException As MsgHandler_HandleException)
        MyBase.New(type, flagLengthRequest, flagLengthResponse, flagLengthError, callTimeout, HandleException)
    End Sub
    ''' <summary>
    ''' Can be used to carry an informationcontext between requests, it is transparent to the Communicator and to the Handlers
    ''' Can be used according to the protocol
    ''' </summary>
    ''' <value>Whatever the protocol needs</value>
    ''' <returns>Whatever the protocol provides to keep the context</returns>
    Public Property ReferenceObject As T
        Get
            Return _referenceObject
        End Get
        Set(value As T)
            _referenceObject = value
        End Set
    End Property

#Region "Access to Incoming()"
    ''' <summary>
    ''' Sealed so derived classes implement only the overloads taking referenceObject.
    ''' ReferenceObject is a property passed ByRef, so Visual Basic writes any value the overload
    ''' assigns back through the setter after the call.
    ''' </summary>
    Protected NotOverridable Overrides Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef stream As Contracts.BaseprotocolStream, ByRef err As Exception) As ResponseBase
        If ReferenceObject IsNot Nothing Then
            Return HandleRequest(flags, data, ReferenceObject, stream)
        Else
            ' The same exception text is used by all three dispatchers; only the error response
            ' text differs.
            err = New MessageHandlerException("{648EEE58-250D-478B-8365-31539ADEC209}")
            Return CreateErrorResponse("{1EF5B686-814E-445A-8AE5-C88161FDD721}", err)
        End If
    End Function

    ''' <summary>
    ''' Same check and property write-back as HandleRequest, for responses.
    ''' </summary>
    Protected NotOverridable Overrides Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef stream As Contracts.BaseprotocolStream, ByRef err As Exception) As ResponseBase
        If ReferenceObject IsNot Nothing Then
            Return HandleResponse(flags, data, ReferenceObject, stream)
        Else
            err = New MessageHandlerException("{648EEE58-250D-478B-8365-31539ADEC209}")
            Return CreateErrorResponse("{8A871963-28B4-4F72-BCF4-C37CE2DFF16A}", err)
        End If
    End Function

    Protected NotOverridable Overrides Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef err As Exception) As ResponseBase
        If ReferenceObject IsNot Nothing Then
            Return HandleError(flags, data, ReferenceObject)
        Else
            err = New MessageHandlerException("{648EEE58-250D-478B-8365-31539ADEC209}")
            Return CreateErrorResponse("{E6AC9DFF-625C-4AA2-8268-D8CF48941CCE}", err)
        End If
    End Function
#End Region 'Access to Incoming()

End Class
