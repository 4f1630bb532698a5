''' <summary>
''' Immutable message value holding an outer type, an inner type, optional flag bytes and text data,
''' validated once in the constructor and exposed through read-only properties.
''' </summary>
Public MustInherit Class MessageObject
    Private mInnerType As Byte
    Private mOuterType As Byte
    Private mFlags As Byte()
    Private mFlagLength As Integer
    Private mData As String

    ''' <summary>
    ''' flagLength must be 0 to 4. When it is not 0, the flags array needs between 1 and flagLength
    ''' elements; e.g. flagLength 2 accepts {7} and rejects {}. With flagLength 0 the passed flags
    ''' are ignored and Flags stays Nothing.
    ''' </summary>
    Protected Sub New(ByVal outerType As Byte, ByVal innerType As Byte, ByVal flags As Byte(), ByVal flagLength As Integer, ByVal data As String)
        mFlagLength = flagLength
        If flagLength < 0 Or flagLength > 4 Then
            Throw New Exception(String.Format(My.Resources.FlagsLength_must_have_value_between_And_But_is,
                                              (4).ToString(), flagLength.ToString))
        Else
            If flagLength <> 0 Then
                If flags.Length > 0 And flags.Length <= flagLength Then
                    mFlags = flags
                Else
                    Throw New Exception(String.Format(My.Resources.FlagsArray_must_contain_between_And_Elements_But,
                                                      flagLength.ToString, flags.Length.ToString))
                End If
            End If
            mInnerType = innerType
            mOuterType = outerType
            mData = data
        End If
    End Sub

    Public ReadOnly Property OuterType As Byte
        Get
            Return mOuterType
        End Get
    End Property

    Public ReadOnly Property InnerType As Byte
        Get
            Return mInnerType
        End Get
    End Property

    Public ReadOnly Property Flags As Byte()
        Get
            Return mFlags
        End Get
    End Property

    ''' <summary>
    ''' Builds a new BitArray on each call, starting with the least significant bit of the first
    ''' byte; e.g. flags {5} give bits 0 and 2 set.
    ''' </summary>
    Public ReadOnly Property FlagBools As Collections.BitArray
        Get
            Return New Collections.BitArray(mFlags)
        End Get
    End Property

    Public ReadOnly Property Data As String
        Get
            Return mData
        End Get
    End Property

    ''' <summary>
    ''' Accepts 0 to 255, the flag lengths a handler may declare; validationError is set only on
    ''' failure and otherwise left as it was.
    ''' </summary>
    Friend Shared Function IsValidFlagLength(ByVal flagLength As Integer, ByRef validationError As Exception) As Boolean
        If flagLength >= Byte.MinValue And flagLength <= Byte.MaxValue Then
            Return True
        Else
            validationError = New Exception(String.Format(My.Resources.Illegal_Value_For_FlagSize, Byte.MinValue.ToString,
                                             Byte.MaxValue.ToString, flagLength.ToString))
            Return False
        End If
    End Function
End Class
