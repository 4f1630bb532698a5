' Abstract descriptor whose identity is its key bytes plus its kind. Equality, hashing and the
' text form all derive from GetKeyBytes and GetKind, while subclasses supply naming, loading and
' resolving of items.
Partial Friend MustInherit Class ItemDescriptor
    Implements IEquatable(Of ItemDescriptor), IDescriptor

    Protected _owner As DisposableBase

    Friend MustOverride Function GetName() As String
    Friend MustOverride Function Load(ByRef items As List(Of Item2), ByRef hardware As List(Of Tuple(Of Guid, HardwareKind, Byte()))) As Boolean
    Friend MustOverride Function LoadItems(ByVal keys As List(Of RecordKey)) As Boolean
    Friend MustOverride Function LoadItems(ByVal names As List(Of Tuple(Of RecordKey, String))) As Boolean
    Friend MustOverride Function Resolve(ByVal item As Item2, ByVal context As ResolveContext) As Integer

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Compares key byte contents through ByteUtil and compares the kinds. Because And does not
    ''' short-circuit, both comparisons run even when the first one fails.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As ItemDescriptor) As Boolean Implements IEquatable(Of ItemDescriptor).Equals
        Dim result As Boolean
        If other IsNot Nothing Then
            result = ByteUtil.AreEqual(GetKeyBytes(), other.GetKeyBytes()) And GetKind() = other.GetKind()
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Any object that is not an ItemDescriptor, including Nothing, is unequal; otherwise the typed
    ''' overload decides.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim result As Boolean
        If obj Is Nothing Then
            result = False
        Else
            Dim descriptor = TryCast(obj, ItemDescriptor)
            If descriptor Is Nothing Then
                result = False
            Else
                result = Equals(descriptor)
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' For example, key bytes {1, 2} become the text 01-02, whose hash is XORed with the kind's
    ''' hash, so two separate arrays with the same bytes give the same hash.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        ' Hashes the key bytes' content, which Equals compares, not the array instance.
        Return BitConverter.ToString(GetKeyBytes()).GetHashCode() Xor GetKind().GetHashCode()
    End Function

    Public Overrides Function ToString() As String
        ' Joins the key bytes as decimal numbers, using a separator taken from the string table.
        Return String.Format(StringTable.Get(1223391658), GetKind(), String.Join(Of Byte)(StringTable.Get(1223391627), GetKeyBytes()))
    End Function
End Class
