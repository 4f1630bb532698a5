' Stand-in for the HASP dongle runtime (Aladdin.HASP): only what the licence client service calls.
' No dongle driver or key can be had here, so a query finds no dongle matching any scope.

Public Enum HaspStatus
    StatusOk = 0
    ScopeResultsEmpty = 50
End Enum

Public Class Hasp

    ''' <summary>Queries the attached dongles matching scope; none is ever attached here.</summary>
    Public Shared Function GetInfo(scope As String, format As String, vendorCode As String, ByRef info As String) As HaspStatus
        info = Nothing
        Return HaspStatus.ScopeResultsEmpty
    End Function

End Class
