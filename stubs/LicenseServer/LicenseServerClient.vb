' Stand-in for the licence server behind the WCF ServiceReference1 of the licence client service.
' No licence server can be had here, so every operation is refused: the call throws and says which
' operation was refused for which client. It grants, signs and returns nothing.

Public Class LicenseServerClient

    ''' <summary>Sends one operation for a client to the licence server; always refused.</summary>
    Public Function Send(operation As String, client As String, data As String) As String
        Throw New InvalidOperationException(String.Format("The licence server refused {0} for '{1}': no licence server is reachable from this build.", operation, client))
    End Function

End Class
