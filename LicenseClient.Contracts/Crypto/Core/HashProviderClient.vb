' Produces SHA-512 hashes of strings as Base64 text, either for one message or element by element
' for an array. The public GenerateHash overloads all funnel into two private workers. The generic
' worker takes a ToStringConverter, so any element type can be hashed once it is turned into text,
' and the String() overload passes an identity converter. All members are shared, and the
' protected constructor lets only derived classes such as HashProviderServer be created.
Imports System.Security.Cryptography

Namespace Crypto.Core

    Friend Class HashProviderClient

#Region "Nested classes"

        ''' <summary>
        ''' Turns an array element into the text whose bytes are hashed.
        ''' </summary>
        Friend Delegate Function ToStringConverter(Of T)(ByVal t As T) As String

#End Region

#Region "Subs and functions"

#Region "Create Hash"

        Friend Shared Function GenerateHash(ByVal msg As String) As String
            Return _GenerateHash(msg)
        End Function

        Friend Shared Function GenerateHash(ByVal msg As String()) As String()
            Return GenerateHash(msg, AddressOf StringToStringConverter)
        End Function

        Friend Shared Function GenerateHash(Of T)(ByVal msg As T(), ByVal tConverter As ToStringConverter(Of T)) As String()
            Return _GenerateHash(Of T)(msg, tConverter)
        End Function

#End Region

#Region "Underlying subs"

        ''' <summary>Creates the hash of the provided msg</summary>
        Private Shared Function _GenerateHash(ByVal msg As String) As String
            Try
                Using hash As SHA512 = SHA512.Create()
                    Return Converter.ByteToBase64(hash.ComputeHash(Converter.StringToByte(msg)))
                End Using
            Catch ex As Exception
                Throw New ExLogger.LoggerException_PlainText("Unexpected Exception in Hash-Generator", ex)
            End Try
        End Function

        ''' <summary>Creates the hashes of the provided msgs</summary>
        Private Shared Function _GenerateHash(Of T)(ByVal msg As T(), ByVal tConverter As ToStringConverter(Of T)) As String()
            Try
                Using hash As SHA512 = SHA512.Create()
                    ' An empty input array gives an empty result, and output order matches input
                    ' order. One SHA512 instance serves every element because ComputeHash hashes
                    ' each buffer independently.
                    Dim output(msg.Length - 1) As String
                    For i As Integer = 0 To msg.Length - 1
                        output(i) = Converter.ByteToBase64(hash.ComputeHash(Converter.StringToByte(tConverter(msg(i)))))
                    Next
                    Return output
                End Using
            Catch ex As Exception
                Throw New ExLogger.LoggerException_PlainText("Unexpected Exception in Hash-Generator for Lists", ex)
            End Try
        End Function

#End Region

        Private Shared Function StringToStringConverter(ByVal t As String) As String
            Return t
        End Function

        Protected Sub New()
        End Sub

#End Region

    End Class

End Namespace
