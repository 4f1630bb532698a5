' Converts full-data sync responses to and from a flat tag array. The base class owns the ten
' fields that every such response shares, always at indexes 0 to 9. It leaves creating the
' concrete object and handling any extra fields to subclasses, through three abstract hooks.
' Decoding first builds an empty instance with CreateInstance, fills the shared fields and then
' calls _FromTagArray; encoding follows the same order with _FillTagArray. Subclasses pass their
' extra field count to the constructor so the array is sized for both parts.
Imports TuTNet

Friend MustInherit Class FullData_Sync_Response_Serializer_Base(Of Response As FullData_Sync_Response)
    Inherits Serializer(Of Response)

    Protected MustOverride Function CreateInstance() As Response
    Protected MustOverride Sub _FromTagArray(ByVal registration As Response, ByVal tags() As TagBase)
    Protected MustOverride Sub _FillTagArray(ByVal item As Response, ByVal tags() As TagBase)
    ''' <summary>
    ''' Count of shared fields; subclasses place their own fields starting at this index, so their
    ''' slots follow automatically if a shared field is added here.
    ''' </summary>
    Protected Shared TagCount As Integer = 10

    Protected Overrides Function FromTagArray(ByVal tags() As TagBase) As Response
        Dim instance = CreateInstance()
        instance.successCommunication = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 0))
        instance.successResponseHandling = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 1))
        instance.successEvaluation = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 2))
        instance.funcException = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 3))
        instance.timedOut = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 4))
        instance.abortMoment = TagEditor.GetEnum(Of EvalMoment)(TagEditor.CastTag(Of TagSimple)(tags, 5))
        instance.newAct = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 6))
        instance.delAct = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 7))
        instance.updateDongle = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 8))
        instance.newCorrespondence = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 9))
        ' Runs after the shared fields are set, so the hook can rely on them being filled.
        _FromTagArray(instance, tags)
        Return instance
    End Function

    Protected Overrides Sub FillTagArray(ByVal item As Response, ByRef tags() As TagBase)
        tags(0) = TagEditor.Generate(item.successCommunication)
        tags(1) = TagEditor.Generate(item.successResponseHandling)
        tags(2) = TagEditor.Generate(item.successEvaluation)
        tags(3) = TagEditor.Generate(item.funcException)
        tags(4) = TagEditor.Generate(item.timedOut)
        tags(5) = TagEditor.Generate(item.abortMoment)
        tags(6) = TagEditor.Generate(item.newAct)
        tags(7) = TagEditor.Generate(item.delAct)
        tags(8) = TagEditor.Generate(item.updateDongle)
        tags(9) = TagEditor.Generate(item.newCorrespondence)
        ' Subclass fields are written last, into the indexes from TagCount onward.
        _FillTagArray(item, tags)
    End Sub
    ''' <summary>
    ''' Total slots are the shared fields plus the subclass extras; for example, the generic
    ''' serializer passes 1, giving 10 + 1 = 11 tags.
    ''' </summary>
    Protected Sub New(ByVal additionalFieldCount As Integer)
        MyBase.New(TagCount + additionalFieldCount)
    End Sub
End Class

Friend Class FullData_Sync_Response_Serializer
    Inherits FullData_Sync_Response_Serializer_Base(Of FullData_Sync_Response)
    Protected Overrides Function CreateInstance() As FullData_Sync_Response
        Return New FullData_Sync_Response
    End Function
    ''' <summary>
    ''' The plain response has nothing beyond the shared ten fields, so both hooks are empty and the
    ''' constructor passes 0.
    ''' </summary>
    Protected Overrides Sub _FromTagArray(ByVal registration As FullData_Sync_Response, ByVal tags() As TagBase)

    End Sub

    Protected Overrides Sub _FillTagArray(ByVal item As FullData_Sync_Response, ByVal tags() As TagBase)

    End Sub

    Friend Sub New()
        MyBase.New(0)
    End Sub

End Class

Friend Class FullData_Sync_Response_Serializer(Of T)
    Inherits FullData_Sync_Response_Serializer_Base(Of FullData_Sync_Response(Of T))

    ''' <summary>
    ''' Turns the payload of type T into a single TagSimple and back; it is assigned only in the
    ''' constructor.
    ''' </summary>
    Protected TSerializer As ISerializerGeneric(Of T, TagSimple)

    Protected Overrides Function CreateInstance() As FullData_Sync_Response(Of T)
        Return New FullData_Sync_Response(Of T)
    End Function

    Protected Overrides Sub _FromTagArray(ByVal registration As FullData_Sync_Response(Of T), ByVal tags() As TagBase)
        ' The payload sits right after the shared fields, at index 10, which is the one extra slot
        ' this serializer requests.
        registration.param = TSerializer.FromTag(TagEditor.CastTag(Of TagSimple)(tags, TagCount + 0))
    End Sub

    Protected Overrides Sub _FillTagArray(ByVal item As FullData_Sync_Response(Of T), ByVal tags() As TagBase)
        tags(TagCount + 0) = TSerializer.ToTag(item.param)
    End Sub

    Friend Sub New(ByVal TSerializer As ISerializerGeneric(Of T, TagSimple))
        MyBase.New(1)
        Me.TSerializer = TSerializer
    End Sub
End Class
