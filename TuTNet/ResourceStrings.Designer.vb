Namespace My.Resources

'''<summary>
'''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
'''</summary>
<Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
 Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
 Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
Friend Module ResourceStrings

    Private resourceMan As Global.System.Resources.ResourceManager

    Private resourceCulture As Global.System.Globalization.CultureInfo

    '''<summary>
    '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
    '''</summary>
    Friend Function GetResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(resourceMan, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("TuTNet.Resources", GetType(ResourceStrings).Assembly)
            resourceMan = temp
        End If
        Return resourceMan
    End Function

    '''<summary>
    '''  Gibt die Kultur zurück, die die CurrentUICulture-Eigenschaft des aktuellen Threads
    '''  für alle Ressourcenzuordnungen dieser stark typisierten Ressourcenklasse überschreibt.
    '''</summary>
    Friend Function GetCulture() As Global.System.Globalization.CultureInfo
        Return resourceCulture
    End Function

    '''<summary>
    '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
    '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
    '''</summary>
    Friend Sub SetCulture(ByVal value As Global.System.Globalization.CultureInfo)
        resourceCulture = value
    End Sub
    Friend ReadOnly Property DataSize_LargerThanMaxLengthMsgDisc() As String
        Get
            Return GetResourceManager().GetString("DataSize_LargerThanMaxLengthMsgDisc", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Data_in_stream_before_closed() As String
        Get
            Return GetResourceManager().GetString("Data_in_stream_before_closed", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Data_in_stream_before_closed_but_timeout() As String
        Get
            Return GetResourceManager().GetString("Data_in_stream_before_closed_but_timeout", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Data_in_stream_could_not_be_read() As String
        Get
            Return GetResourceManager().GetString("Data_in_stream_could_not_be_read", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Disconnect_During_DataSize_Read_MsgData_Discarded() As String
        Get
            Return GetResourceManager().GetString("Disconnect_During_DataSize_Read_MsgData_Discarded", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Disconnect_During_MsgData_Read() As String
        Get
            Return GetResourceManager().GetString("Disconnect_During_MsgData_Read", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Disconnect_During_Read_MsgData() As String
        Get
            Return GetResourceManager().GetString("Disconnect_During_Read_MsgData", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Exception_During_DataWrite() As String
        Get
            Return GetResourceManager().GetString("Exception_During_DataWrite", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Exception_Wrong_Flaglength_For_Error() As String
        Get
            Return GetResourceManager().GetString("Exception_Wrong_Flaglength_For_Error", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Exception_Wrong_Flaglength_For_Request() As String
        Get
            Return GetResourceManager().GetString("Exception_Wrong_Flaglength_For_Request", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Exception_Wrong_Flaglength_For_Response() As String
        Get
            Return GetResourceManager().GetString("Exception_Wrong_Flaglength_For_Response", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property FlagsArray_must_contain_between_And_Elements_But() As String
        Get
            Return GetResourceManager().GetString("FlagsArray_must_contain_between_And_Elements_But", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property FlagsLength_must_have_value_between_And_But_is() As String
        Get
            Return GetResourceManager().GetString("FlagsLength_must_have_value_between_And_But_is", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property General_Exception_Data_Discarded() As String
        Get
            Return GetResourceManager().GetString("General_Exception_Data_Discarded", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Illegal_Value_For_FlagSize() As String
        Get
            Return GetResourceManager().GetString("Illegal_Value_For_FlagSize", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MHS_Error() As String
        Get
            Return GetResourceManager().GetString("MHS_Error", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MSH_HandlerTimeout() As String
        Get
            Return GetResourceManager().GetString("MSH_HandlerTimeout", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MSH_Timeout_Expired() As String
        Get
            Return GetResourceManager().GetString("MSH_Timeout_Expired", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MessageWriter_Stream_Not_Set() As String
        Get
            Return GetResourceManager().GetString("MessageWriter_Stream_Not_Set", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MsgHandler_HandleResponse() As String
        Get
            Return GetResourceManager().GetString("MsgHandler_HandleResponse", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MsgHandler_HandleResquest() As String
        Get
            Return GetResourceManager().GetString("MsgHandler_HandleResquest", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MsgHndGen_ByteReaderEx_And_MessageHndEx() As String
        Get
            Return GetResourceManager().GetString("MsgHndGen_ByteReaderEx_And_MessageHndEx", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MsgHndGen_Illegal_Type_Message_Discarded() As String
        Get
            Return GetResourceManager().GetString("MsgHndGen_Illegal_Type_Message_Discarded", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property MsgHndGen_No_Handler_With_Type() As String
        Get
            Return GetResourceManager().GetString("MsgHndGen_No_Handler_With_Type", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property No_Creator_For_ErrorResponse_Method() As String
        Get
            Return GetResourceManager().GetString("No_Creator_For_ErrorResponse_Method", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property No_FlagBytes_Received_In_Time() As String
        Get
            Return GetResourceManager().GetString("No_FlagBytes_Received_In_Time", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property No_Mapped_SpecificHandler() As String
        Get
            Return GetResourceManager().GetString("No_Mapped_SpecificHandler", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property No_ValidMessageTypes_Specified() As String
        Get
            Return GetResourceManager().GetString("No_ValidMessageTypes_Specified", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property No_data_in_stream_before_closed() As String
        Get
            Return GetResourceManager().GetString("No_data_in_stream_before_closed", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property ProbablyAlready_disposed() As String
        Get
            Return GetResourceManager().GetString("ProbablyAlready_disposed", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property SpecificGeneric_No_ReferenceObject() As String
        Get
            Return GetResourceManager().GetString("SpecificGeneric_No_ReferenceObject", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property SpecificGeneric_No_Reference_FailedHandleError() As String
        Get
            Return GetResourceManager().GetString("SpecificGeneric_No_Reference_FailedHandleError", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property SpecificGeneric_No_Reference_FailedHandleRequest() As String
        Get
            Return GetResourceManager().GetString("SpecificGeneric_No_Reference_FailedHandleRequest", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property SpecificGeneric_No_Reference_FailedHandleResponse() As String
        Get
            Return GetResourceManager().GetString("SpecificGeneric_No_Reference_FailedHandleResponse", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Stream_Not_WriteAble() As String
        Get
            Return GetResourceManager().GetString("Stream_Not_WriteAble", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Take_down_connection() As String
        Get
            Return GetResourceManager().GetString("Take_down_connection", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property ToString_UnknownFlag() As String
        Get
            Return GetResourceManager().GetString("ToString_UnknownFlag", resourceCulture)
        End Get
    End Property

    Friend ReadOnly Property Type_Not_In_SpecificHandlerDictionary() As String
        Get
            Return GetResourceManager().GetString("Type_Not_In_SpecificHandlerDictionary", resourceCulture)
        End Get
    End Property
End Module
End Namespace
