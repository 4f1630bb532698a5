' Specific handler that carries a shared object of type T and passes it to its subclass's request,
' response and error handling. The three inherited Handle methods are sealed here. Each checks
' that ReferenceObject is set and calls the matching overload with it, or returns an error
' response when it is missing. The object must therefore be assigned before messages of this
' handler's type arrive.
Imports TuTNet.Contracts

Public MustInherit Class MessageHandlerSpecificGeneric(Of T)
    Inherits MessageHandlerSpecific

    ''' <summary>
    ''' Read and written both by the worker task that runs the handlers and by whoever sets the
    ''' property.
    ''' </summary>
    Private mRefObject As T

    Public Property ReferenceObject As T
        Get
            Return mRefObject
        End Get
        Set(ByVal value As T)
            mRefObject = value
        End Set
    End Property

    ''' <summary>
    ''' Receives ReferenceObject ByRef; because it is a property, Visual Basic copies any value
    ''' assigned to referenceObject back through the setter after the call.
    ''' </summary>
    Protected MustOverride Overloads Function HandleRequest(ByVal flags As Byte(),
                                                            ByVal data As String,
                                                            ByRef referenceObject As T,
                                                            ByRef stream As BaseProtocolStream
                                                           ) As ResponseBase

    Protected MustOverride Overloads Function HandleResponse(ByVal flags As Byte(),
                                                            ByVal data As String,
                                                            ByRef referenceObject As T,
                                                            ByRef stream As BaseProtocolStream
                                                           ) As ResponseBase

    Protected MustOverride Overloads Function HandleError(ByVal flags As Byte(),
                                                          ByVal data As String,
                                                          ByRef referenceObject As T
                                                         ) As ResponseBase

    Protected Sub New(ByVal type As Byte, ByVal flagLengthRequest As Integer, ByVal flagLengthResponse As Integer, ByVal flagLengthError As Integer, ByVal callTimeout As Integer, ByVal HandleException As MsgHandler_HandleException)
        MyBase.New(type, flagLengthRequest, flagLengthResponse, flagLengthError, callTimeout, HandleException)
    End Sub

    ''' <summary>
    ''' For a value type T the IsNot Nothing test always passes. For reference types, a missing
    ''' object sets err and returns an error response without calling the overload; on success err
    ''' is left untouched.
    ''' </summary>
    Protected NotOverridable Overloads Overrides Function HandleRequest(ByVal flags() As Byte, ByVal data As String, ByRef stream As BaseProtocolStream, ByRef err As Exception) As ResponseBase
        If ReferenceObject IsNot Nothing Then
            Return HandleRequest(flags, data, ReferenceObject, stream)
        Else
            err = New MessageHandlerException(My.Resources.SpecificGeneric_No_ReferenceObject)
            Return CreateErrorResponse(My.Resources.SpecificGeneric_No_Reference_FailedHandleRequest, err)
        End If
    End Function

    Protected NotOverridable Overloads Overrides Function HandleResponse(ByVal flags() As Byte, ByVal data As String, ByRef stream As BaseProtocolStream, ByRef err As Exception) As ResponseBase
        If ReferenceObject IsNot Nothing Then
            Return HandleResponse(flags, data, ReferenceObject, stream)
        Else
            err = New MessageHandlerException(My.Resources.SpecificGeneric_No_ReferenceObject)
            Return CreateErrorResponse(My.Resources.SpecificGeneric_No_Reference_FailedHandleResponse, err)
        End If
    End Function

    ''' <summary>
    ''' Same check as HandleRequest; the error overload gets no stream.
    ''' </summary>
    Protected NotOverridable Overloads Overrides Function HandleError(ByVal flags() As Byte, ByVal data As String, ByRef err As Exception) As ResponseBase
        If ReferenceObject IsNot Nothing Then
            Return HandleError(flags, data, ReferenceObject)
        Else
            err = New MessageHandlerException(My.Resources.SpecificGeneric_No_ReferenceObject)
            Return CreateErrorResponse(My.Resources.SpecificGeneric_No_Reference_FailedHandleError, err)
        End If
    End Function
End Class
