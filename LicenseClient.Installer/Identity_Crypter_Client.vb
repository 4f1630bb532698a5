' Encrypts and decrypts strings through crypters supplied by fingerprint objects, and turns each
' failure into an exception built by one LoggerExceptionGenerator. Each Read or Write method
' returns True on success, or False with err set, instead of throwing the caught error. The crypto
' provider is created and disposed on every call, while the generator lives until Dispose. The
' remaining types hold fingerprint data: named component groups whose values can be sorted into an
' order-independent form, and plain records for aggregate fingerprints and state.
Imports System.Text
Imports LicenseClient.Installer.Crypto.Core
Imports System.Security.Cryptography.X509Certificates
Imports LicenseClient.Installer.Crypto.DataStore
Imports LicenseClient.Installer.Crypto.ExLogger

Friend Class Identity_Crypter_Client : Implements IDisposable


    ''' <summary>
    ''' Built once in the constructor with its own SymCryptoProvider, and disposed together with
    ''' this object.
    ''' </summary>
    Private _ExLogger As LoggerExceptionGenerator

    Friend Sub New()
        _ExLogger = New LoggerExceptionGenerator(New SymCryptoProvider(Converter.Base64ToByte("<EXCEPTION_LOGGER_KEY_BASE64>")))
    End Sub


    ''' <summary>
    ''' Encrypts data with the crypter's symmetric provider. A logger exception reported by the
    ''' writer and an unexpected exception both end as False, with err built by the generator.
    ''' result is assigned before lex is checked, so callers should use it only when True is
    ''' returned.
    ''' </summary>
    Friend Function WriteSym(ByVal crypter As IFingerprintCrypter, ByVal data As String, ByRef result As String, ByRef err As Exception) As Boolean
        Try
            Using ic As SymCryptoProvider = crypter.GetSymCrypter()
                Dim lex As LoggerException_PlainText = Nothing
                result = BasicIO_Crypt.WriteCry_PlainText(ic, data, lex)
                If lex Is Nothing = False Then
                    err = _ExLogger.Generate(lex)
                    Return False
                End If
                Return True
            End Using
        Catch ex As Exception
            ' The caught exception becomes the inner exception, so its details reach the
            ' generator.
            err = _ExLogger.Generate(New LoggerException_PlainText("Unexpected error occurred while in WriteSym.", ex))
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Mirror of WriteSym for decryption, using the same symmetric provider from the crypter.
    ''' </summary>
    Friend Function ReadSym(ByVal crypter As IFingerprintCrypter, ByVal data As String, ByRef result As String, ByRef err As Exception) As Boolean
        Try
            Using ic As SymCryptoProvider = crypter.GetSymCrypter()
                Dim lex As LoggerException_PlainText = Nothing
                result = BasicIO_Crypt.ReadCry_PlainText(ic, data, lex)
                If lex Is Nothing = False Then
                    err = _ExLogger.Generate(lex)
                    Return False
                End If
                Return True
            End Using
        Catch ex As Exception
            err = _ExLogger.Generate(New LoggerException_PlainText("Unexpected error occurred while in ReadSym.", ex))
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Same flow as ReadSym, but decrypts with the asymmetric decrypter from an
    ''' IFingerprintDecrypter; no asymmetric write exists here.
    ''' </summary>
    Friend Function ReadASym(ByVal crypter As IFingerprintDecrypter, ByVal data As String, ByRef result As String, ByRef err As Exception) As Boolean
        Try
            Using ic As ASymDecrypterSigning = crypter.GetASymDecrypter()
                Dim lex As LoggerException_PlainText = Nothing
                result = BasicIO_Crypt.ReadCry_PlainText(ic, data, lex)
                If lex Is Nothing = False Then
                    err = _ExLogger.Generate(lex)
                    Return False
                End If
                Return True
            End Using
        Catch ex As Exception
            err = _ExLogger.Generate(New LoggerException_PlainText("Unexpected error occurred while in ReadASym.", ex))
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Lets other code turn its own logger exceptions into exceptions through the same generator.
    ''' </summary>
    Friend Function CryptException(ByVal lex As LoggerException_PlainText) As Exception
        Return _ExLogger.Generate(lex)
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean

    ''' <summary>
    ''' The generator is released only when disposing is True. disposedValue makes repeated calls do
    ''' nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me._ExLogger.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Friend Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region

End Class

''' <summary>
''' Plain data holder for raw component groups, a hash string and derived fingerprints; nothing here
''' fills or checks them.
''' </summary>
Friend Class AggregateFingerprint
    Friend RawFingerprints() As ComponentGroup_Base
    Friend RawFingerprintHash As String
    Friend Fingerprints() As String
End Class

''' <summary>
''' The parameterless constructor leaves the defaults: False, False and Date.MinValue.
''' </summary>
Friend Class FingerprintState
    Friend FingerprintNew As Boolean
    Friend FingerprintChanged As Boolean
    Friend ActiveSince As Date

    Friend Sub New()

    End Sub
    Friend Sub New(ByVal fingerprintNew As Boolean, ByVal fingerprintChanged As Boolean, activeSince As Date)
        Me.FingerprintNew = fingerprintNew
        Me.FingerprintChanged = fingerprintChanged
        Me.ActiveSince = activeSince
    End Sub

End Class


Friend Class ComponentGroup_Base

    Private _Name As String
    Friend ReadOnly Property Name As String
        Get
            Return _Name
        End Get
    End Property


    Private _ComponentList As List(Of Dictionary(Of String, String))
    Friend Property ComponentList() As List(Of Dictionary(Of String, String))
        Get
            Return _ComponentList
        End Get
        Set(value As List(Of Dictionary(Of String, String)))
            _ComponentList = value
        End Set
    End Property


    ''' <summary>
    ''' Adds an empty component to the list and returns it, so the caller fills the dictionary in
    ''' place after it is already part of the group.
    ''' </summary>
    Friend Function GenerateComponent() As Dictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)
        ComponentList.Add(result)
        Return result
    End Function


    Friend Sub Clear()
        ComponentList.Clear()
    End Sub


    Friend Sub ToString(ByRef sb As StringBuilder)
        ComponentGroup_Printer.toString(Name, ComponentList, sb)
    End Sub


    ''' <summary>
    ''' Builds an order-independent form. For each component, its values are concatenated in sorted
    ''' key order, and then those strings are sorted. Example: components {b:"2", a:"1"} and {a:"0"}
    ''' give ["0", "12"]. Keys are not included and values have no separator, so "1"+"23" and
    ''' "12"+"3" give the same string.
    ''' </summary>
    Friend Function GetSortedRawComponents() As String()
        Dim sortedRawComps As New List(Of String)
        For Each component As Dictionary(Of String, String) In Me.ComponentList
            Dim key() As String = component.Keys.ToArray
            Array.Sort(key)
            Dim rawComp As String = ""
            For Each s As String In key
                rawComp &= component(s)
            Next
            sortedRawComps.Add(rawComp)
        Next
        Dim result() As String = sortedRawComps.ToArray
        Array.Sort(result)
        Return result
    End Function


    Friend Sub New(ByVal name As String)
        _Name = name
        _ComponentList = New List(Of Dictionary(Of String, String))
    End Sub

    ''' <summary>
    ''' Keeps the caller's list object itself, so later changes to that list show up in this group.
    ''' </summary>
    Friend Sub New(ByVal name As String, ByVal componentList As List(Of Dictionary(Of String, String)))
        _Name = name
        _ComponentList = componentList
    End Sub
End Class

Friend Module ComponentGroup_Printer
    ''' <summary>
    ''' Writes &lt;CG=name&gt;, then &lt;C=index&gt; for each component followed by
    ''' &lt;key=value&gt; for each entry, with no closing tags. Example: group Cpu with one
    ''' component {id:"7"} gives &lt;CG=Cpu&gt;&lt;C=0&gt;&lt;id=7&gt;. Entries follow dictionary
    ''' enumeration order and are not sorted, unlike GetSortedRawComponents.
    ''' </summary>
    Friend Sub toString(ByVal name As String, ByVal ComponentList As List(Of Dictionary(Of String, String)), ByRef sb As StringBuilder)
        sb.Append("<CG=")
        sb.Append(name)
        sb.Append(">"c)
        For whichComp As Integer = 0 To ComponentList.Count - 1
            sb.Append("<C=")
            sb.Append(whichComp)
            sb.Append(">"c)
            For Each val As KeyValuePair(Of String, String) In ComponentList(whichComp)
                sb.Append("<"c)
                sb.Append(val.Key)
                sb.Append("="c)
                sb.Append(val.Value)
                sb.Append(">"c)
            Next
        Next
    End Sub
End Module
