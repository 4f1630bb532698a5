Namespace LicenseClient.Core

    ''' <summary>
    ''' The service's settings, read from the plain "name=value" file LicenseClient.config that ships
    ''' next to the service's library. Lines that are empty or start with # are skipped.
    ''' </summary>
    Friend NotInheritable Class LicenseClientConfig

        Friend Const FileName As String = "LicenseClient.config"

        Private _path As String
        Friend Property RequestAddress As Net.IPAddress = Net.IPAddress.Loopback
        Friend Property RequestPort As Integer = 50100
        Friend Property TCPTimeout As Integer = 5000
        Friend Property CallTimeout As Integer = 10000

        ''' <summary>
        ''' Reads the file (by default the one next to this library); Nothing when it is missing. A
        ''' line without "=", an unknown name or an ill-formed value throws FormatException.
        ''' </summary>
        Friend Shared Function Prepare(Optional path As String = Nothing) As LicenseClientConfig
            If path Is Nothing Then
                path = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(LicenseClientConfig).Assembly.Location), FileName)
            End If
            If Not IO.File.Exists(path) Then
                Return Nothing
            End If

            Dim config As New LicenseClientConfig With {._path = path}
            For Each line As String In IO.File.ReadAllLines(path).Select(Function(l) l.Trim())
                If line.Length = 0 OrElse line.StartsWith("#") Then Continue For
                Dim at As Integer = line.IndexOf("="c)
                If at < 0 Then Throw New FormatException(String.Format("{0}: ""{1}"" is not name=value.", path, line))
                Dim value As String = line.Substring(at + 1).Trim()
                Select Case line.Substring(0, at).Trim()
                    Case "RequestAddress" : config.RequestAddress = Net.IPAddress.Parse(value)
                    Case "RequestPort" : config.RequestPort = Integer.Parse(value)
                    Case "TCPTimeout" : config.TCPTimeout = Integer.Parse(value)
                    Case "CallTimeout" : config.CallTimeout = Integer.Parse(value)
                    Case Else : Throw New FormatException(String.Format("{0}: unknown setting in ""{1}"".", path, line))
                End Select
            Next
            Return config
        End Function

        Friend Function GetLogInfo() As String
            Return String.Format("{0}: RequestAddress={1}, RequestPort={2}, TCPTimeout={3}, CallTimeout={4}", _path, RequestAddress, RequestPort, TCPTimeout, CallTimeout)
        End Function

    End Class

End Namespace
