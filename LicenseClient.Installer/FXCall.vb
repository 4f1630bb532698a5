''' <summary>
''' Identifies one call by SourcePlugin, SourceFX, TargetPlugin and TargetFX; equality, hashing and
''' ordering all rest on these four. CompareTo orders by them in that sequence, and Equals requires
''' all four to match. SourceInt and TargetInt pack two bytes from each side into one Integer for
''' ToString. FXCall_Serializer stores the four ValueByte arrays in tag slots 0–3, and its TagCount
''' of 4 sets the offsets that CallPermission_Serializer builds on.
''' </summary>
Friend Class FXCall
  Implements IComparable(Of FXCall)
  Implements IEquatable(Of FXCall)

  Friend SourcePlugin As ID
  Friend SourceFX As ID
  Friend TargetPlugin As ID
  Friend TargetFX As ID

  ''' <summary>
  ''' Takes bytes 1 and 0 of each value, so each pair is read big-endian, and every ValueByte needs
  ''' at least two bytes. On a little-endian machine, SourcePlugin bytes {&amp;H12, &amp;H34} and
  ''' SourceFX bytes {&amp;H56, &amp;H78} give &amp;H56781234, with the plugin in the low half.
  ''' </summary>
  Friend ReadOnly Property SourceInt As Integer
    Get
      Return BitConverter.ToInt32({SourcePlugin.ValueByte(1), SourcePlugin.ValueByte(0), SourceFX.ValueByte(1), SourceFX.ValueByte(0)}, 0)
    End Get
  End Property

  Friend ReadOnly Property TargetInt As Integer
    Get
      Return BitConverter.ToInt32({TargetPlugin.ValueByte(1), TargetPlugin.ValueByte(0), TargetFX.ValueByte(1), TargetFX.ValueByte(0)}, 0)
    End Get
  End Property

  Friend Function CompareTo(other As FXCall) As Integer Implements IComparable(Of FXCall).CompareTo
    Dim compare = 0

    compare = Me.SourcePlugin.CompareTo(other.SourcePlugin)
    If compare <> 0 Then
      Return compare
    Else
      compare = Me.SourceFX.CompareTo(other.SourceFX)
      If compare <> 0 Then
        Return compare
      Else
        compare = Me.TargetPlugin.CompareTo(other.TargetPlugin)
        If compare <> 0 Then
          Return compare
        Else
          compare = Me.TargetFX.CompareTo(other.TargetFX)
          Return compare
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' And evaluates all four comparisons rather than stopping early; a Nothing argument gives False.
  ''' </summary>
  Friend Overloads Function Equals(other As FXCall) As Boolean Implements IEquatable(Of FXCall).Equals
    Return If(other IsNot Nothing,
      Me.SourcePlugin.Equals(other.SourcePlugin) And
      Me.SourceFX.Equals(other.SourceFX) And
      Me.TargetPlugin.Equals(other.TargetPlugin) And
      Me.TargetFX.Equals(other.TargetFX),
      False
    )
  End Function

  ''' <summary>
  ''' Any object that is not an FXCall compares unequal; an FXCall goes to the typed overload.
  ''' </summary>
  Public Overrides Function Equals(obj As Object) As Boolean
    If obj Is Nothing Then
      Return False
    End If
    Dim fxObj = TryCast(obj, FXCall)
    If fxObj Is Nothing Then
      Return False
    Else
      Return Equals(fxObj)
    End If
  End Function

  ''' <summary>
  ''' Equal calls hash alike because the hash is a sum of the four; swapping values between
  ''' positions can also give the same hash.
  ''' </summary>
  Public Overrides Function GetHashCode() As Integer
    Return Me.SourcePlugin.GetHashCode + Me.SourceFX.GetHashCode + Me.TargetPlugin.GetHashCode + Me.TargetFX.GetHashCode
  End Function

  Public Overrides Function ToString() As String
    Return $"({Me.SourceInt}|{Me.TargetInt})=({Me.SourcePlugin}.{Me.SourceFX}->{Me.TargetPlugin}.{Me.TargetFX})"
  End Function

  Friend Sub New(
    SourcePlugin As ID,
    SourceFX As ID,
    TargetPlugin As ID,
    TargetFX As ID
  )
    Me.SourceFX = SourceFX
    Me.SourcePlugin = SourcePlugin
    Me.TargetFX = TargetFX
    Me.TargetPlugin = TargetPlugin
  End Sub

End Class

Friend Class FXCall_Serializer
  Inherits Serializer(Of FXCall)

#Region "Public Methods"

  Friend Function Pub_FromTagArray(tags() As TagBase) As FXCall
    Return FromTagArray(tags)
  End Function

  Friend Sub Pub_FillTagArray(item As FXCall, ByRef tags() As TagBase)
    FillTagArray(item, tags)
  End Sub

#End Region

  ''' <summary>
  ''' Slots 0–3 follow the fixed order SourcePlugin, SourceFX, TargetPlugin, TargetFX, matching
  ''' FillTagArray.
  ''' </summary>
  Protected Overrides Function FromTagArray(tags() As TagBase) As FXCall
    Return New FXCall(
      New ID(GetBytes(CastTag(Of TagSimple)(tags, 0))),
      New ID(GetBytes(CastTag(Of TagSimple)(tags, 1))),
      New ID(GetBytes(CastTag(Of TagSimple)(tags, 2))),
      New ID(GetBytes(CastTag(Of TagSimple)(tags, 3)))
    )
  End Function

  Protected Overrides Sub FillTagArray(item As FXCall, ByRef tags() As TagBase)
    tags(0) = Generate(item.SourcePlugin.ValueByte)
    tags(1) = Generate(item.SourceFX.ValueByte)
    tags(2) = Generate(item.TargetPlugin.ValueByte)
    tags(3) = Generate(item.TargetFX.ValueByte)
  End Sub

  Friend Sub New()
    MyBase.New(TagCount)
  End Sub

  ''' <summary>
  ''' CallPermission_Serializer places its own fields right after these 4 slots.
  ''' </summary>
  Friend Shared ReadOnly Property TagCount As Integer = 4

End Class
