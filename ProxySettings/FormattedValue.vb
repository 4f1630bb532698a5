''' <summary>
''' Pairs a value with a formatter delegate, so ToString shows the formatted text while equality and
''' hashing depend only on the wrapped value. The formatter runs on every ToString call and is
''' ignored by Equals and GetHashCode, so two instances with different formatters but equal values
''' compare equal. The typed Equals treats two Nothing values as equal and a single Nothing as
''' unequal before deferring to the value's own Equals. The Object overload funnels into it after a
''' type check.
''' </summary>
Public NotInheritable Class FormattedValue(Of T)
    Implements IEquatable(Of FormattedValue(Of T))

    Private _formatter As Func(Of T, String)
    Private _value As T

    Public Sub New(value As T, formatter As Func(Of T, String))
        _value = value
        _formatter = formatter
    End Sub

    Public Function GetValue() As T
        Return _value
    End Function

    Public Overrides Function ToString() As String
        Return _formatter(GetValue())
    End Function

    Public Overloads Function Equals(other As FormattedValue(Of T)) As Boolean Implements IEquatable(Of FormattedValue(Of T)).Equals
        Dim result As Boolean
        If other Is Nothing Then
            result = False
        ElseIf other.GetValue() Is Nothing Xor GetValue() Is Nothing Then
            result = False
        ElseIf other.GetValue() Is Nothing And GetValue() Is Nothing Then
            result = True
        Else
            result = GetValue().Equals(other.GetValue())
        End If
        Return result
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim result As Boolean
        If obj Is Nothing Then
            result = False
        Else
            Dim other As FormattedValue(Of T) = TryCast(obj, FormattedValue(Of T))
            If other Is Nothing Then
                result = False
            Else
                result = Equals(other)
            End If
        End If
        Return result
    End Function

    Public Overrides Function GetHashCode() As Integer
        Dim result As Integer
        If GetValue() Is Nothing Then
            result = 0
        Else
            result = _value.GetHashCode()
        End If
        Return result
    End Function
End Class
