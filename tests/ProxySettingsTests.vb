Imports System.IO
Imports System.Reflection
Imports System.Runtime.ExceptionServices
Imports System.Xml.Linq

' The proxy settings program (ProxySettings). The control runs in an AppDomain whose config file is
' that of a copy of ProxySettings.exe, as the program itself reads its own .exe.config. The tests
' reach the program late bound and by reflection, as they reference no Windows Forms.
Public Class ProxySettingsTests

    Private Shared ReadOnly Exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ProxySettings.exe")

    ' Runs inside the AppDomain of the copied exe.
    Public Class ControlDriver
        Inherits MarshalByRefObject

        Private _saved As Boolean
        Private ReadOnly _boxes As New List(Of String)

        ' A Windows Forms timer on this thread ticks inside a message box's loop, and closes the box
        ' after noting its caption.
        Private Function NewControl() As Object
            Dim control As Object = Activator.CreateInstance(Assembly.Load("ProxySettings").GetType("ProxySettingsControl"))
            Dim timer As Object = Activator.CreateInstance(control.GetType().BaseType.Assembly.GetType("System.Windows.Forms.Timer"))
            timer.Interval = 100
            timer.GetType().GetEvent("Tick").AddEventHandler(timer, New EventHandler(AddressOf CloseBoxes))
            timer.Start()
            Return control
        End Function

        Private Sub CloseBoxes(timer As Object, e As EventArgs)
            Dim application As Type = timer.GetType().Assembly.GetType("System.Windows.Forms.Application")
            For Each box As Object In New ArrayList(DirectCast(application.GetProperty("OpenForms").GetValue(Nothing), ICollection))
                _boxes.Add(box.Text)
                box.Close()
            Next
        End Sub

        Public Function Boxes() As String()
            Return _boxes.ToArray()
        End Function

        Public Function Load() As String()
            Dim control As Object = NewControl()
            control.LoadSettings()
            Return {CStr(control.Controls("cmbUseProxyStates").SelectedItem), CStr(control.Controls("cmbUseCredentialsStates").SelectedItem),
                control.Controls("txtProxyURI").Text, control.Controls("txtUserName").Text, control.Controls("txtPassword").Text}
        End Function

        Public Function Save(proxyState As String, credentialsState As String, url As String, user As String, password As String) As Boolean
            Dim control As Object = NewControl()
            control.LoadSettings()
            control.AddSavedHandler([Delegate].CreateDelegate(control.GetType().GetNestedType("SettingsSavedHandler"), Me, NameOf(OnSaved)))
            control.Controls("cmbUseProxyStates").SelectedItem = proxyState
            control.Controls("cmbUseCredentialsStates").SelectedItem = credentialsState
            control.Controls("txtProxyURI").Text = url
            control.Controls("txtUserName").Text = user
            control.Controls("txtPassword").Text = password
            control.Controls("btnSave").PerformClick()
            Return _saved
        End Function

        Public Sub OnSaved(sender As Object, e As EventArgs)
            _saved = True
        End Sub
    End Class

    ' ProxyCipher is a Friend module of the program.
    Private Shared Function Cipher(name As String, value As String) As String
        Try
            Return CStr(Assembly.Load("ProxySettings").GetType("ProxyCipher").GetMethod(name, BindingFlags.Static Or BindingFlags.NonPublic, Nothing, {GetType(String)}, Nothing).Invoke(Nothing, {value}))
        Catch ex As TargetInvocationException
            ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
            Throw
        End Try
    End Function

    Private Shared Sub WithCopiedExe(body As Action(Of ControlDriver, String))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "proxysettings-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        File.Copy(Exe, Path.Combine(dir, Path.GetFileName(Exe)))
        Dim config As String = Path.Combine(dir, Path.GetFileName(Exe) & ".config")
        File.Copy(Exe & ".config", config)
        Dim setup As New AppDomainSetup() With {.ApplicationBase = AppDomain.CurrentDomain.BaseDirectory, .ConfigurationFile = config}
        Dim domain As AppDomain = AppDomain.CreateDomain("ProxySettings", Nothing, setup)
        Try
            body(DirectCast(domain.CreateInstanceAndUnwrap(GetType(ControlDriver).Assembly.FullName, GetType(ControlDriver).FullName), ControlDriver), config)
        Finally
            AppDomain.Unload(domain)
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub OpenShowsTheConfigSection()
        WithCopiedExe(Sub(driver, config)
                          Assert.Equal({"Don't use a proxy", "Not applicable", "http://localhost:3128/", "", ""}, driver.Load())
                      End Sub)
    End Sub

    <Fact>
    Public Sub SaveWritesTheSectionWithThePasswordEncrypted()
        WithCopiedExe(Sub(driver, config)
                          Assert.True(driver.Save("Use a proxy", "Save credentials", "http://proxy.example.test:8080/", "alice", "s3cret!"))
                          Dim section As XElement = XDocument.Load(config).Root.Element("authProxyConfig")
                          Assert.Equal("Use", section.Attribute("useProxy").Value)
                          Assert.Equal("Save", section.Attribute("useCredentials").Value)
                          Assert.DoesNotContain("s3cret!", section.Attribute("password").Value)
                          Assert.Equal({"Use a proxy", "Save credentials", "http://proxy.example.test:8080/", "alice", "s3cret!"}, driver.Load())
                      End Sub)
    End Sub

    ' A config without the proxy section, or an address that is no absolute URI: Save shows the
    ' error box, writes nothing and raises nothing.
    <Theory>
    <InlineData(True, "http://proxy.example.test:8080/")>
    <InlineData(False, "proxy.example.test")>
    Public Sub SaveRefusesWithAnErrorBox(withoutSection As Boolean, url As String)
        WithCopiedExe(Sub(driver, config)
                          If withoutSection Then
                              Dim document As XDocument = XDocument.Load(config)
                              document.Root.Element("configSections").Remove()
                              document.Root.Element("authProxyConfig").Remove()
                              document.Save(config)
                          End If
                          Dim before As String = File.ReadAllText(config)
                          Assert.False(driver.Save("Use a proxy", "Save credentials", url, "alice", "s3cret!"))
                          Assert.Contains("Error", driver.Boxes())
                          Assert.Equal(before, File.ReadAllText(config))
                      End Sub)
    End Sub

    <Theory>
    <InlineData("s3cret!")>
    <InlineData("pässwörd ¶ with the separator")>
    Public Sub ProxyCipher_RoundTrip(password As String)
        Dim encrypted As String = Cipher("Encrypt", password)
        Assert.NotEqual(password, encrypted)
        Assert.Equal(password, Cipher("Decrypt", encrypted))
    End Sub

    ' A flipped byte in the first or the last block of the ciphertext must not decrypt.
    <Theory>
    <InlineData(0)>
    <InlineData(-1)>
    Public Sub ProxyCipher_TamperedPasswordFails(position As Integer)
        Dim bytes As Byte() = Convert.FromBase64String(Cipher("Encrypt", "s3cret!"))
        Dim index As Integer = If(position < 0, bytes.Length + position, position)
        bytes(index) = bytes(index) Xor CByte(&H55)
        Dim failure As Exception = Record.Exception(Function() Cipher("Decrypt", Convert.ToBase64String(bytes)))
        Assert.Equal("ConfigurationFailedException", failure?.GetType().Name)
    End Sub

End Class
