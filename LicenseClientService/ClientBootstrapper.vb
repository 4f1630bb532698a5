' Starts and stops the license client engine for a host process. The constructor logs the library
' version, loads the configuration and checks that the entry assembly sits beside this library, is
' validly signed and passes the publisher check. Only then does it build the engine. Start and
' Stop both use that engine, so they rely on a constructor that succeeded. Each failure is logged
' as fatal and rethrown inside an outer exception that names the step.
Imports TuTLogger
Imports System.Reflection
Imports LicenseClient.Core

Friend NotInheritable Class ClientBootstrapper
    Private _localLogger As Logger
    Private _config As LicenseClientConfig
    Private _licenseClient As LicenseClientEngine

    Friend Sub New()
        _localLogger = New ConsoleLogger()
        _localLogger.Log(Level.Debug, Target.LocalConsole, 4, Nothing, StringTable.Get(1223383674), String.Empty, String.Empty, String.Empty)
        Try
            'Get the Version number
            _localLogger.Log(Level.Debug, Target.LocalConsole, 1, Nothing, String.Format("Build - Library: {0}", Assembly.GetExecutingAssembly().GetName().Version), String.Empty, String.Empty, String.Empty)

            'Load the Config
            _config = LicenseClientConfig.Prepare()
            ' A configuration of Nothing is treated as fatal and reaches the caller as the inner
            ' exception of "Startup Failed.".
            If _config IsNot Nothing Then
                _localLogger.Log(Level.Debug, Target.LocalConsole, 1, Nothing, "Load Latest Configuration", _config.GetLogInfo(), String.Empty, String.Empty)
            Else
                Throw New System.Exception("Latest Configuration was not found.")
            End If

            If Not CheckAssemblyLocation() Then
                Throw New System.Exception("Assembly Location Check Failed.")
            End If

            'Connect to the server
            _licenseClient = New LicenseClientEngine(_localLogger, _config)

        Catch ex As System.Exception
            ' Wrapping gives every startup failure the same outer message and keeps the real cause
            ' as the inner exception. The Finally log line is written whether or not this runs.
            Dim fullEx As New System.Exception("Startup Failed.", ex)
            LogException(fullEx)
            Throw fullEx
        Finally
            _localLogger.Log(Level.Debug, Target.LocalConsole, 4, Nothing, StringTable.Get(1223383763), String.Empty, String.Empty, String.Empty)
        End Try
    End Sub

    Private Sub LogException(ex As System.Exception)
        _localLogger.Log(Level.Fatal, Target.All, 1, ex, "The startup process failed with an exception.", String.Empty, String.Empty, String.Empty)
    End Sub

    Friend Function GetLicenseState() As Payload
        Return _licenseClient.GetClientInfo().GetStatus()
    End Function

    ''' <summary>
    ''' Returns True only when all four checks pass in order: matching code bases, matching file
    ''' locations, a valid signature on the entry file, and a known publisher.
    ''' </summary>
    Private Function CheckAssemblyLocation() As Boolean
        Dim entryAssemblyValue As Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        Dim libAssemblyValue As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()

        Dim debugFolder As String = "\bin\Debug\"
        Dim debugFile As String = ".dll"
        ' Only the suffix length counts, not its text. The check passes when both paths agree
        ' except for their last 11 characters, or when the entry path without its last 4 equals
        ' the library path without its last 11. A path shorter than the trimmed length throws
        ' here, and the constructor reports that as a startup failure.
        Dim libCodeBase As String = libAssemblyValue.CodeBase.Substring(0, libAssemblyValue.CodeBase.Length - debugFolder.Length)
        Dim entryCodeBase As String = entryAssemblyValue.CodeBase.Substring(0, entryAssemblyValue.CodeBase.Length - debugFolder.Length)
        Dim entryCodeFile As String = entryAssemblyValue.CodeBase.Substring(0, entryAssemblyValue.CodeBase.Length - debugFile.Length)
        If libCodeBase = entryCodeBase Or libCodeBase = entryCodeFile Then
        Else
            Return False
        End If

        Dim libLocation As String = libAssemblyValue.Location.Substring(0, libAssemblyValue.Location.Length - debugFolder.Length)
        Dim entryLocation As String = entryAssemblyValue.Location.Substring(0, entryAssemblyValue.Location.Length - debugFolder.Length)
        Dim entryFileLocation As String = entryAssemblyValue.Location.Substring(0, entryAssemblyValue.Location.Length - debugFile.Length)
        If libLocation = entryLocation Or libLocation = entryFileLocation Then
        Else
            Return False
        End If

        ' The entry assembly's file, not this library, is the one whose signature is validated.
        If CertificateValidator.IsSignedFileValid(entryAssemblyValue.Location) Then
        Else
            Return False
        End If

        ' Both keys are filled from the same two string-table entries, and the entry assembly must
        ' satisfy IsKnownPublisher against that array.
        Dim firstKey As CertificateValidator.PublisherKey
        firstKey.PublicKey = StringTable.Get(1223382308)
        firstKey.PublicKeyToken = StringTable.Get(1223382091)
        Dim secondKey As CertificateValidator.PublisherKey
        secondKey.PublicKey = StringTable.Get(1223382308)
        secondKey.PublicKeyToken = StringTable.Get(1223382091)
        If CertificateValidator.IsKnownPublisher(entryAssemblyValue, New CertificateValidator.PublisherKey() {secondKey, firstKey}) Then
        Else
            Return False
        End If
        Return True
    End Function

    Friend Sub Start()
        Try
            _localLogger.Log(Level.Debug, Target.LocalConsole, 1, Nothing, "Call Start LCS Request Processing on License Client.", String.Empty, String.Empty, String.Empty)
            ' The engine is initialized with the logger before request processing starts. Stop
            ' reverses the order by stopping the wrapper before it shuts the engine down.
            _licenseClient.Initialize(_localLogger)
            _licenseClient.GetClientInfo().StartLCSRequestProcessing()
        Catch ex As System.Exception
            Dim fullEx As New System.Exception("Failed to Start LCS Request Processing.", ex)
            LogException(fullEx)
            Throw fullEx
        Finally
            _localLogger.Log(Level.Debug, Target.LocalConsole, 1, Nothing, StringTable.Get(1223382241), String.Empty, String.Empty, String.Empty)
        End Try
    End Sub

    Friend Sub [Stop]()
        Try
            _localLogger.Log(Level.Debug, Target.LocalConsole, 1, Nothing, "Call Shutdown on the License Client.", String.Empty, String.Empty, String.Empty)
            _licenseClient.GetClientInfo().StopLCSWrapper()
            _licenseClient.Shutdown()
        Catch ex As System.Exception
            Dim fullEx As New System.Exception("Failed to Stop LCS.", ex)
            LogException(fullEx)
            Throw fullEx
        Finally
            _localLogger.Log(Level.Debug, Target.LocalConsole, 1, Nothing, StringTable.Get(1223382167), String.Empty, String.Empty, String.Empty)
        End Try
    End Sub
End Class
