Namespace Crypto.DataStore

    Friend Module Reader_MsgCert

        Friend MsgCert_Extension As String = ".msgcert"

        ''' <summary>
        ''' Appends ".msgcert" to fileName and loads through LoadCry_Object. On success the logger
        ''' has also been initialized by MsgCert_Serializer.
        ''' </summary>
        Friend Function Load(hddCrypter As Core.ICryptoProvider, fileName As String, ByRef logger As ExLogger.LoggerExceptionGenerator, ByRef lex As ExLogger.LoggerException_PlainText) As MsgCert
            Return LoadCry_Object(Of MsgCert, MsgCert_Serializer)(New MsgCert_Serializer(logger), hddCrypter, $"{fileName}{MsgCert_Extension}", lex)
        End Function

    End Module

End Namespace
