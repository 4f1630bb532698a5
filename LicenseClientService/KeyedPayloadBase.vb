''' <summary>
''' Keeps a Secret string and three fn fields: two built in the constructor from ConfigProvider.yg
''' settings, and the protected Cipher. KeyHash passes Secret to ajt on the key field. GetKeyBytes
''' passes it to ajt on the salt field and folds the result with ByteOps.FoldBytes at 256, and
''' CreateDecoder builds its Decoder from those bytes. Dispose frees all three fields and clears
''' Secret, once only.
''' </summary>
Friend MustInherit Class KeyedPayloadBase(Of T0)
    Inherits pb
    Implements IDisposable

    Protected Cipher As fn
    Protected _saltCodec As fn
    Private _keyCodec As fn
    Protected Secret As String
    Private _disposed As Boolean

    Protected Sub New()
        _saltCodec = New fn(ConfigProvider.yg(StringTable.axx(1223385449)))
        _keyCodec = New fn(ConfigProvider.yg(StringTable.axx(1223385428)))
    End Sub

    Friend Overridable ReadOnly Property KeyHash As Byte()
        Get
            Return _keyCodec.ajt(Secret)
        End Get
    End Property

    Protected Function GetSecret() As String
        Return Secret
    End Function

    Friend Function CreateDecoder() As Decoder
        Return New Decoder(GetKeyBytes())
    End Function

    Friend Function GetKeyBytes() As Byte()
        Return HashPassword(Secret)
    End Function

    Protected Function HashPassword(ByVal value As String) As Byte()
        Return ByteOps.FoldBytes(_saltCodec.ajt(value), 256)
    End Function

    Protected Overridable Sub DisposeCore(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                _keyCodec.Dispose()
                _saltCodec.Dispose()
                Cipher.Dispose()
                Secret = Nothing
            End If
        End If

        _disposed = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        DisposeCore(True)
    End Sub
End Class
