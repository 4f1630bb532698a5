Imports System.IO
Imports LicenseClient.Core

' The licence client service's settings file (LicenseClient.config, "name=value" lines).
Public Class LicenseClientConfigTests

    <Fact>
    Public Sub ShippedFileIsReadAndMissingFileGivesNothing()
        Dim shipped As LicenseClientConfig = LicenseClientConfig.Prepare()
        Assert.NotNull(shipped)
        Assert.Equal("127.0.0.1", shipped.RequestAddress.ToString())
        Assert.Null(LicenseClientConfig.Prepare(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".config")))
    End Sub

    <Fact>
    Public Sub NamedValuesOverrideDefaults()
        Dim file As String = Path.GetTempFileName()
        Try
            IO.File.WriteAllLines(file, {"# comment", "", " RequestPort = 50123", "CallTimeout=200"})
            Dim config As LicenseClientConfig = LicenseClientConfig.Prepare(file)
            Assert.Equal(50123, config.RequestPort)
            Assert.Equal(200, config.CallTimeout)
            Assert.Equal(5000, config.TCPTimeout)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Theory>
    <InlineData("RequestPort")>
    <InlineData("RequestPort=x")>
    <InlineData("Port=50100")>
    <InlineData("RequestAddress=localhost")>
    Public Sub IllFormedLineThrows(line As String)
        Dim file As String = Path.GetTempFileName()
        Try
            IO.File.WriteAllLines(file, {line})
            Assert.Throws(Of FormatException)(Function() LicenseClientConfig.Prepare(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

End Class
