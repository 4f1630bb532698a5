' Abstract base for readers that wrap a Channel built by the subclass's CreateChannel, forward
' text decoding to that channel and dispose it along with themselves. The constructor passes the
' inherited bcu and bcs to CreateChannel and then clears bcu. Any failure is rethrown through
' ErrorMapper.arw, with non-license exceptions first wrapped in a LicenseException. DecodeBytes
' and EncodeText turn the channel's ByRef error into a thrown exception when the channel returns
' Nothing.
Imports System.IO

Friend MustInherit Class ReaderBase
    Inherits ProtocolBase
    Implements IDisposable

    ''' <summary>
    ''' Maximum text length EncodeText accepts: 1048576 characters, which is 1024 × 1024.
    ''' </summary>
    Private Const MaxInputLength As Integer = 1048576

    Protected _reader As Channel
    Protected _errorReporter As Action(Of String)
    Private m_Disposed As Boolean

    Protected MustOverride Function CreateChannel(ByVal certificate As CertificateRecord, ByVal stream As Stream, ByVal options As ConnectionOptions) As Channel

    Protected Sub New(ByVal name As String, ByVal data As Byte(), ByVal stream As Stream, ByVal errorReporter As Action(Of String))
        MyBase.New(name, data)
        Try
            Me._errorReporter = errorReporter
            ' CreateChannel is overridable and runs inside the base constructor, before the
            ' subclass constructor body, so subclass fields assigned there are not yet set when it
            ' runs.
            Me._reader = Me.CreateChannel(bcu, stream, bcs)
            ' Cleared right after the channel is created, so this object no longer holds the
            ' certificate record.
            bcu = Nothing
        Catch ex As LicenseException
            Throw ErrorMapper.arw(ex)
        Catch ex As Exception
            Throw ErrorMapper.arw(New LicenseException(StringTable.axx(1223372042), ex))
        End Try
    End Sub

    Friend Function BuildHeader() As Header
        Return New Header(bcs.aye(2))
    End Function

    Friend Function GetFooter() As Header
        Return bcq
    End Function

    Protected Function DecodeText(ByVal text As String, ByRef decodeError As LicenseException) As String
        Return Me._reader.__n0fbbf9ce2e4cea9928a2e2c2(text, decodeError)
    End Function

    Protected Function DecodeTextAlternate(ByVal text As String, ByRef decodeError As LicenseException) As String
        Return Me._reader.__nc7c8179a7f3909767ae23775(text, decodeError)
    End Function

    ''' <summary>
    ''' Converts the node to text with CellConverter.amf and decodes it with the channel's first
    ''' routine. A Nothing result throws the LicenseException that the channel supplied.
    ''' </summary>
    Protected Function DecodeBytes(ByVal node As FieldNode) As String
        Dim encoded As String = CellConverter.amf(node)
        Dim decodeError As LicenseException = Nothing
        Dim decoded As String = Me.DecodeText(encoded, decodeError)
        If decoded IsNot Nothing Then
            Return decoded
        Else
            Throw decodeError
        End If
    End Function

    ''' <summary>
    ''' Text of 1048577 characters throws before the channel is called, while exactly 1048576
    ''' passes. The channel's alternate routine then processes the text, and TreeParser.ParseText
    ''' turns the result into a FieldNode.
    ''' </summary>
    Protected Function EncodeText(ByVal text As String) As FieldNode
        Dim decodeError As LicenseException = Nothing
        If text.Length > MaxInputLength Then
            Throw New LicenseException(String.Format(StringTable.axx(1223371975), MaxInputLength.ToString()))
        End If
        Dim decoded As String = Me.DecodeTextAlternate(text, decodeError)
        If decoded IsNot Nothing Then
            Return TreeParser.ParseText(decoded)
        Else
            Throw decodeError
        End If
    End Function

    ''' <summary>
    ''' m_Disposed means the channel is disposed at most once, and only on a call with disposing
    ''' True.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.m_Disposed Then
            If disposing Then
                Me._reader.Dispose()
            End If
        End If
        Me.m_Disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
    End Sub
End Class
