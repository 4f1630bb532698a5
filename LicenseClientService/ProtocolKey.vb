' Gives value equality over blm, cdw and cdx, with blm compared without regard to letter case
' because Option Compare Text governs = on strings. GetHashCode hashes blm with a case-ignoring
' comparer, so keys that differ only in letter case hash alike and Equals stays consistent with
' GetHashCode.
Option Compare Text

Imports System.Runtime.InteropServices

<ComVisible(False)>
Partial Public NotInheritable Class ProtocolKey
    Implements IEquatable(Of ProtocolKey)

#Region " Constructors "

    Public Sub New()
    End Sub

#End Region

#Region " Public Types "

    Public Enum KeyKind As Byte

        None = 0
        Alpha = 2
        Beta = 3
        Gamma = 4

    End Enum

    Public Enum KeyMode As Byte

        Zero = 0
        One = 1
        Two = 2
        Three = 3
        Four = 4
        Five = 5

    End Enum

#End Region

#Region " Private Fields "

    Private KeyText As String

    Private Kind As KeyKind

    Private Mode As KeyMode

#End Region

#Region " Public Functions "

    Public Overloads Function Equals(other As ProtocolKey) As Boolean Implements IEquatable(Of ProtocolKey).Equals

        If other Is Nothing Then

            Return False

        Else

            ' And evaluates all three comparisons; for example, "ABC" and "abc" with equal cdw and
            ' cdx count as equal.
            Return Me.blm = other.blm _
               And Me.cdw = other.cdw _
               And Me.cdx = other.cdx

        End If

    End Function

    ''' <summary>
    ''' Any object that is not a ProtocolKey, including Nothing, is unequal; a ProtocolKey is passed
    ''' on to the typed overload.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean

        If obj Is Nothing Then

            Return False

        Else

            Dim key As ProtocolKey = TryCast(obj, ProtocolKey)

            If key Is Nothing Then

                Return False

            Else

                Return Me.Equals(key)

            End If

        End If

    End Function

    Public Overrides Function GetHashCode() As Integer

        Return StringComparer.CurrentCultureIgnoreCase.GetHashCode(Me.blm) + Me.cdw.GetHashCode + Me.cdx.GetHashCode

    End Function

#End Region

End Class
