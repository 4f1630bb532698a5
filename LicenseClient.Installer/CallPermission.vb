''' <summary>
''' Describes permission for one call: an FXCall with an expiration time, a maximum count and a
''' limiter, ordered by the call alone. CallPermission_Dynamic adds a mutable Counter. The
''' serializers nest. CallPermission_Serializer lets FXCall_Serializer fill slots 0–3 of the same
''' tag array and appends three simple tags. CallPermission_Dynamic_Serializer reuses that and
''' appends the counter, giving 7 and 8 slots.
''' </summary>
Friend Class CallPermission
  Implements IComparable(Of CallPermission)

  Friend ReadOnly Property FxCall As FXCall

  Friend ReadOnly Property ExpirationTime As DateTime
  Friend ReadOnly Property MaxCounter As Integer
  Friend ReadOnly Property Limiter As Integer

  ''' <summary>
  ''' Permissions with the same call but different limits or times compare as 0, so sorting leaves
  ''' their relative order undecided by those values.
  ''' </summary>
  Friend Function CompareTo(other As CallPermission) As Integer Implements IComparable(Of CallPermission).CompareTo
    Return Me.FxCall.CompareTo(other.FxCall)
  End Function

  Friend Sub New(
    fxCall As FXCall,
    ExpirationTime As DateTime,
    Limiter As Integer,
    MaxCounter As Integer
  )
    _FxCall = fxCall
    _ExpirationTime = ExpirationTime
    _Limiter = Limiter
    _MaxCounter = MaxCounter
  End Sub

End Class

Friend Class CallPermission_Dynamic
  Inherits CallPermission
  Implements IComparable(Of CallPermission_Dynamic)

  ''' <summary>
  ''' The only mutable member; it is stored in the slot right after all CallPermission fields.
  ''' </summary>
  Friend Property Counter As Integer

  '//=== Vergleicht nur FXCall
  Friend Shadows Function CompareTo(other As CallPermission_Dynamic) As Integer Implements IComparable(Of CallPermission_Dynamic).CompareTo
    Return MyBase.CompareTo(other)
  End Function

  Friend Sub New(
    CallPermission As CallPermission,
    Counter As Integer
  )
    ' Copies the four base values out of the given permission rather than keeping a reference to
    ' it.
    MyBase.New(CallPermission.FxCall, CallPermission.ExpirationTime, CallPermission.Limiter, CallPermission.MaxCounter)
    Me.Counter = Counter
  End Sub

  Friend Sub New(
    fxCall As FXCall,
    ExpirationTime As DateTime,
    Limiter As Integer,
    MaxCounter As Integer,
    counter As Integer
  )
    MyBase.New(fxCall, ExpirationTime, Limiter, MaxCounter)
    Me.Counter = counter
  End Sub

End Class
Friend Class CallPermission_Serializer
  Inherits Serializer(Of CallPermission)

  ''' <summary>
  ''' Runs before TagCount is first read: 4 slots for the call plus MaxCounter, ExpirationTime and
  ''' Limiter gives 7.
  ''' </summary>
  Shared Sub New()
    TagCount = FXCall_Serializer.TagCount + 3
  End Sub
  Friend Shared ReadOnly Property TagCount As Integer

  Dim FxCallSerializer As FXCall_Serializer

#Region "Public Methods"

  ''' <summary>
  ''' Lets CallPermission_Dynamic_Serializer reach this serializer's protected conversions.
  ''' </summary>
  Friend Function Pub_FromTagArray(tags() As TagBase) As CallPermission
    Return FromTagArray(tags)
  End Function

  Friend Sub Pub_FillTagArray(item As CallPermission, ByRef tags() As TagBase)
    FillTagArray(item, tags)
  End Sub

#End Region

  ''' <summary>
  ''' Slots 4, 5 and 6 hold MaxCounter, ExpirationTime and Limiter. That order differs from the
  ''' constructor's parameters, so each value is read into its own variable first.
  ''' </summary>
  Protected Overrides Function FromTagArray(tags() As TagBase) As CallPermission
    Dim tmpFxCall = FxCallSerializer.Pub_FromTagArray(tags)
    Dim tmpMaxCallCount = GetInteger(CastTag(Of TagSimple)(tags, FXCall_Serializer.TagCount + 0))
    Dim tmpExpirationTime = DateTime.FromBinary(GetLong(CastTag(Of TagSimple)(tags, FXCall_Serializer.TagCount + 1)))
    Dim tmpLimiter = GetInteger(CastTag(Of TagSimple)(tags, FXCall_Serializer.TagCount + 2))
    Return New CallPermission(tmpFxCall, tmpExpirationTime, tmpLimiter, tmpMaxCallCount)
  End Function

  ''' <summary>
  ''' Slot order must match FromTagArray exactly: the call in 0–3, then MaxCounter, ExpirationTime
  ''' and Limiter.
  ''' </summary>
  Protected Overrides Sub FillTagArray(item As CallPermission, ByRef tags() As TagBase)
    FxCallSerializer.Pub_FillTagArray(item.FxCall, tags)
    tags(FXCall_Serializer.TagCount + 0) = Generate(item.MaxCounter)
    tags(FXCall_Serializer.TagCount + 1) = Generate(item.ExpirationTime.ToBinary)
    tags(FXCall_Serializer.TagCount + 2) = Generate(item.Limiter)
  End Sub

  ''' <summary>
  ''' The nested call serializer is created after the base constructor and is needed by both
  ''' conversions.
  ''' </summary>
  Friend Sub New()
    MyBase.New(TagCount)
    FxCallSerializer = New FXCall_Serializer
  End Sub

End Class

Friend Class CallPermission_Dynamic_Serializer
  Inherits Serializer(Of CallPermission_Dynamic)

  Dim CallPermission_Serializer As CallPermission_Serializer

#Region "Public Methods"

  ''' <summary>
  ''' The counter sits at index TagCount, 7, right after the seven CallPermission slots.
  ''' </summary>
  Protected Overrides Function FromTagArray(tags() As TagBase) As CallPermission_Dynamic
    Dim tmpPermission = Me.CallPermission_Serializer.Pub_FromTagArray(tags)
    Dim tmpCounter = GetInteger(CastTag(Of TagSimple)(tags, CallPermission_Serializer.TagCount))
    Return New CallPermission_Dynamic(tmpPermission.FxCall, tmpPermission.ExpirationTime, tmpPermission.Limiter, tmpPermission.MaxCounter, tmpCounter)
  End Function

  Protected Overrides Sub FillTagArray(item As CallPermission_Dynamic, ByRef tags() As TagBase)
    ' The dynamic item is passed as a CallPermission, so slots 0–6 are filled before the counter
    ' goes to 7.
    Me.CallPermission_Serializer.Pub_FillTagArray(item, tags)
    tags(CallPermission_Serializer.TagCount) = Generate(item.Counter)
  End Sub

#End Region

  Friend Sub New()
    MyBase.New(CallPermission_Serializer.TagCount + 1)
    Me.CallPermission_Serializer = New CallPermission_Serializer
  End Sub

End Class
