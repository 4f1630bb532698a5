' Keeps one list of license descriptors in step with what is present on the machine: a hardware
' profile store, one CachedLicenseSession per attached HASP dongle, and one LicenseeLocal per
' license file found in a directory. OnLoad builds the list through BuildItems, and OnStart and
' RefreshAndNotify rerun RefreshAll, which reloads the store and diffs the dongle ids and file
' names against the list. The active machine kind and license bytes come from the store, or from a
' fallback descriptor read when there is no store, and StatusChanged reports them. Callers use the
' lookup methods, which pick a descriptor by matching kind and license bytes, and the
' ApplyDongleLicenses overloads, which hand keys to matching descriptors. Initialize supplies the
' connection that BuildItems passes to new descriptors, so it has to run before the module loads.
Imports TuTNet.Contracts
Imports TuTLogger
Imports LicenseClient.Core

Friend NotInheritable Class LicenseDeviceMonitor
    Inherits LicenseServiceModule
    Implements IStoreHost

    ''' <summary>
    ''' Set by Initialize and registered as a dependency; no other member here reads it.
    ''' </summary>
    Private _context As OperationInstanceContext
    Private _connection As LicenseClientConnection
    ''' <summary>
    ''' Holds every descriptor: the store, the dongle sessions and the local licensees. OnLoad
    ''' creates it, and every other member expects it to exist.
    ''' </summary>
    Private _items As List(Of ItemDescriptor)
    ''' <summary>
    ''' Nothing until it is created and after any DescriptorException from it; RefreshAll tries to
    ''' create it again on each pass.
    ''' </summary>
    Private _store As HardwareProfileStore
    ''' <summary>
    ''' Set False whenever the store is created or reloaded, and set True when a build or refresh
    ''' ends with no descriptors at all.
    ''' </summary>
    Private _isEmpty As Boolean
    ''' <summary>
    ''' Taken from the store when it exists, otherwise from ReadFallbackKind; OnStoreChanged also
    ''' updates it.
    ''' </summary>
    Private _activeLicensee As MachineKind
    ''' <summary>
    ''' Updated together with _activeLicensee, from the store's LicenseData or from ReadFallbackData
    ''' (which may give Nothing).
    ''' </summary>
    Private _licenseData As Byte()
    ''' <summary>
    ''' Passed to each LicenseeLocal when it is created and overwritten by HandleLocalChanged, so
    ''' later licensees get the value from the most recent Changed event.
    ''' </summary>
    Private _timeoutSeconds As Integer

    ''' <summary>
    ''' Raised with the current kind and license bytes: once at the end of every BuildItems, and
    ''' afterwards only when one of the two actually changes.
    ''' </summary>
    Friend Event StatusChanged As IStoreHost.ChangeHandler
    Friend Event IdChanged As DeviceIdChangedHandler

#Region "Construct"

    ''' <summary>
    ''' The check interval and the retry interval come from the configuration and are handed to the
    ''' base module together with the logger.
    ''' </summary>
    Friend Sub New(ByVal log As Logger, ByVal config As LicenseClientConfig)
        MyBase.New(StringTable.GetText(1223363644), log, config, config.GetCheckInterval(), config.GetRetryInterval())

        InitializeModule()

    End Sub

#End Region

#Region "Utilities"

    ''' <summary>
    ''' True only after a build or refresh that left _items empty.
    ''' </summary>
    Friend Function IsEmpty() As Boolean
        Return _isEmpty
    End Function

    ''' <summary>
    ''' Inserts the text from clsAbout.GetInfo into a format string from the string table.
    ''' </summary>
    Friend Function GetDescription() As String

        Dim about = New clsAbout()
        Return String.Format(StringTable.GetText(1223363595), about.GetInfo())

    End Function

    ''' <summary>
    ''' Returns the live list, not a copy, so callers see later additions and removals, and any
    ''' change they make to it affects this class.
    ''' </summary>
    Friend Function GetDevices() As List(Of ItemDescriptor)

        Return _items

    End Function

    ''' <summary>
    ''' The numeric value of the active kind is always present. The store entry is added only when a
    ''' store exists and its lookup gives non-empty text, because AddEntry skips empty values.
    ''' </summary>
    Friend Function BuildStatusReport() As Dictionary(Of String, String)

        Dim info As New Dictionary(Of String, String)

        info.Add(StringTable.GetText(1223363607), CInt(_activeLicensee).ToString())

        If _store IsNot Nothing Then AddEntry(info, StringTable.GetText(1223363810), _store.LookupValue(StringTable.GetText(1223390397), StringTable.GetText(1223392710)))

        Return info

    End Function

#End Region

#Region "Properties"

    Public ReadOnly Property ActiveLicensee As MachineKind
        Get
            Return _activeLicensee
        End Get
    End Property

    Public ReadOnly Property LicenseData As Byte()
        Get
            Return _licenseData
        End Get
    End Property

    Public Function GetTimeoutSeconds() As Integer
        Return _timeoutSeconds
    End Function

    Public Sub SetTimeoutSeconds(ByVal value As Integer)
        _timeoutSeconds = value
    End Sub

    ''' <summary>
    ''' Empty or null values are left out, so the report contains only keys that carry text.
    ''' Dictionary.Add throws on a key that is already present.
    ''' </summary>
    Private Sub AddEntry(ByVal dict As Dictionary(Of String, String), ByVal key As String, ByVal value As String)

        If String.IsNullOrEmpty(value) = True Then Return

        dict.Add(key, value)

    End Sub

    ''' <summary>
    ''' Registered on the store as its change handler. It ignores a callback whose kind and bytes
    ''' both equal the current values, so listeners hear only real changes; the same level with
    ''' different bytes still raises the event.
    ''' </summary>
    Private Sub OnStoreChanged(ByVal level As MachineKind, ByVal data As Byte())

        If (ActiveLicensee = level) AndAlso (ByteArrays.AreEqual(LicenseData, data) = True) Then Return

        _activeLicensee = level
        _licenseData = data

        'wenn ein neues SecurityLevel aktiv wird, anschließend tritt das Event auf ...

        RaiseEvent StatusChanged(ActiveLicensee, LicenseData)

    End Sub

#End Region

#Region "Methods"

#Region "Compartments"

    ''' <summary>
    ''' Requires _store to be set. On a successful document load it sends the store's kind, the
    ''' license bytes and the returned reason and section to the server, and it returns the server's
    ''' success flag; a failed load gives False without sending anything.
    ''' </summary>
    Friend Function ValidateLicense() As Boolean

        Dim result As Boolean

        Dim reason As String = Nothing
        Dim section As String = Nothing

        If _store.TryLoadDocument(reason, section) = True Then

            Dim op As ReportItem
            op = New ReportItem
            op.Kind = _store.Kind
            op.Payload = _store.LicenseData
            op.Title = reason
            op.Label = section

            result = _connection.Send(op).IsSuccess

        Else

            result = False

        End If

        Return result

    End Function

    ''' <summary>
    ''' Each descriptor adds its entries to the caller's res and packs lists through Load. A
    ''' descriptor whose Load returns False is logged and lowers the result, and the loop still
    ''' fills the remaining descriptors.
    ''' </summary>
    Friend Function ProcessDeviceEntries(ByRef res As List(Of Item2), ByRef packs As List(Of Tuple(Of Guid, HardwareKind, Byte()))) As Boolean

        Dim result As Boolean

        Dim p As ItemDescriptor

        Try

            'alle Kapseln durchlaufen
            result = True
            ' The result starts True and is only ever lowered, so one failing descriptor fails the
            ' whole call.
            ' Over a copy: HandleDescriptorException removes the failed descriptor from _items.
            For Each p In _items.ToList()
                'jede Kapsel füllen
                Try
                    If p.Load(res, packs) = False Then
                        CurrentLogger().Log(Level.Warnung, Target.Direkt, 4, Nothing, StringTable.GetText(1223363831), String.Empty, String.Empty, String.Empty)
                        result = False
                    End If
                Catch ex As DescriptorException
                    ' HandleDescriptorException returns True only for the hardware store; the
                    ' store has then been removed and the call ends at once. For any other kind
                    ' only that descriptor has been removed, and the loop goes on with the result
                    ' left as it was.
                    If HandleDescriptorException(ex) = True Then
                        CurrentLogger().Log(Level.Warnung, Target.Direkt, 4, Nothing, StringTable.GetText(1223364460), String.Empty, String.Empty, String.Empty)
                        Return False
                    End If
                End Try
            Next p

            Return result

        Catch ex As Exception

            ' Any exception other than DescriptorException ends the whole pass. It is written to
            ' the event log, and the caller gets False.
            CurrentLogger().Log(Level.Fehler, Target.Ereignisprotokoll, 2, ex, StringTable.GetText(1223364411), String.Empty, String.Empty, String.Empty)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Each descriptor receives the keys whose kind matches its own and whose data bytes equal its
    ''' LicenseData; keys with Nothing data never match. FindAll returns an empty list rather than
    ''' Nothing, so LoadItems is called for every descriptor, possibly with no keys.
    ''' </summary>
    Friend Function ApplyDongleLicenses(ByVal productKeys As List(Of RecordKey)) As Boolean

        Dim result As Boolean

        Try
            result = True
            ' The loop runs over a copy because HandleDescriptorException can remove descriptors
            ' from _items while it runs.
            For Each produkt As ItemDescriptor In _items.ToList()

                Dim q As List(Of RecordKey)
                q = productKeys.FindAll(Function(pk) pk.Kind = produkt.Kind And pk.Data IsNot Nothing AndAlso ByteArrays.AreEqual(pk.Data, produkt.LicenseData))
                If q Is Nothing = False Then

                    Try

                        If produkt.LoadItems(q) = False Then
                            CurrentLogger().Log(Level.Warnung, Target.Direkt, 4, Nothing, StringTable.GetText(1223364597), String.Empty, String.Empty, String.Empty)
                            result = False
                        End If

                    Catch ex As DescriptorException
                        ' As in ProcessDeviceEntries, a failure of the hardware store stops the
                        ' call with False, while a failing other descriptor is only dropped.
                        If HandleDescriptorException(ex) = True Then
                            CurrentLogger().Log(Level.Warnung, Target.Direkt, 4, Nothing, StringTable.GetText(1223364460), String.Empty, String.Empty, String.Empty)
                            Return False
                        End If
                    End Try

                End If

            Next produkt

            Return result

        Catch ex As Exception

            CurrentLogger().Log(Level.Fehler, Target.Direkt, 2, ex, StringTable.GetText(1223364499), String.Empty, String.Empty, String.Empty)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Works like the RecordKey overload, matching on the key in Item1 and passing the paired
    ''' string along to LoadItems.
    ''' </summary>
    Friend Function ApplyDongleLicenses(ByVal roleKeys As List(Of Tuple(Of RecordKey, String))) As Boolean

        Dim result As Boolean

        Try
            result = True
            For Each produkt As ItemDescriptor In _items.ToList()

                Dim q As List(Of Tuple(Of RecordKey, String))
                q = roleKeys.FindAll(Function(pk) pk.Item1.Kind = produkt.Kind And pk.Item1.Data IsNot Nothing AndAlso ByteArrays.AreEqual(pk.Item1.Data, produkt.LicenseData))
                If q Is Nothing = False Then

                    Try

                        If produkt.LoadItems(q) = False Then
                            CurrentLogger().Log(Level.Warnung, Target.Direkt, 4, Nothing, StringTable.GetText(1223364142), String.Empty, String.Empty, String.Empty)
                            result = False
                        End If

                    Catch ex As DescriptorException
                        If HandleDescriptorException(ex) = True Then
                            CurrentLogger().Log(Level.Warnung, Target.Direkt, 4, Nothing, StringTable.GetText(1223364460), String.Empty, String.Empty, String.Empty)
                            Return False
                        End If
                    End Try

                End If

            Next produkt

            Return result

        Catch ex As Exception

            CurrentLogger().Log(Level.Fehler, Target.Ereignisprotokoll, 2, ex, StringTable.GetText(1223364292), String.Empty, String.Empty, String.Empty)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Finds the first descriptor whose kind and license bytes equal those of the item's
    ''' descriptor. When there is none, it logs an error with the item's name and returns Nothing.
    ''' </summary>
    Friend Function FindDevice(ByVal res As Item2) As ValueHolder

        Dim p As ItemDescriptor
        p = _items.Find(Function(cga) cga.Kind = res.GetDescriptor().GetKind() And ByteArrays.AreEqual(cga.LicenseData, res.GetDescriptor().GetData()))
        If p Is Nothing = True Then
            CurrentLogger().Log(Level.Fehler, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223364231), res.GetDescriptor().GetName()), String.Empty, String.Empty, String.Empty)
        End If

        Return p

    End Function

    ''' <summary>
    ''' Returns Nothing when no descriptor matches; FindDevice has already logged that case.
    ''' </summary>
    Friend Function GetDeviceValue(ByVal res As Item2) As Object

        Dim result As Object

        Dim licensee As ValueHolder
        licensee = FindDevice(res)
        If licensee Is Nothing = False Then
            result = licensee.GetValue(res)
        Else
            result = Nothing
        End If

        Return result

    End Function

    ''' <summary>
    ''' When no descriptor matches, nothing is set and the caller is not told; the return value of
    ''' SetValue is ignored.
    ''' </summary>
    Friend Sub SetDeviceValue(ByVal res As Item2, ByVal prop As Object)

        ' 1. Lizenznehmer holen
        Dim licensee As ValueHolder
        licensee = FindDevice(res)

        ' 2. Eigenschaftenwert hinzufügen
        If licensee Is Nothing = False Then
            licensee.SetValue(prop)
        End If

    End Sub

    ''' <summary>
    ''' AndAlso keeps SetValue from being called when no descriptor matches. The result is True only
    ''' when a match exists and SetValue accepts the value.
    ''' </summary>
    Friend Function TrySetDeviceValue(ByVal res As Item2, ByVal prop As Object) As Boolean

        '1. Lizenznehmer holen
        Dim licensee As ValueHolder
        licensee = FindDevice(res)
        '2. Eigenschaftenwert hinzufügen
        If licensee Is Nothing = False AndAlso licensee.SetValue(prop) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Uses the same match as FindDevice but without logging or a Nothing check, so it expects a
    ''' matching descriptor to exist.
    ''' </summary>
    Friend Function QueryDeviceStatus(ByVal res As Item2, ByVal mgr As KeyManager) As Integer

        ' nur die Kapsel des entsprechenden Produktes befüllen
        Return _items.Find(Function(cga) cga.Kind = res.GetDescriptor().GetKind() And ByteArrays.AreEqual(cga.LicenseData, res.GetDescriptor().GetData())).Resolve(res, mgr)

    End Function

    ''' <summary>
    ''' Only matching descriptors of kind Dongle receive the code through TryAcceptCode; matching
    ''' descriptors of other kinds are skipped without a log entry. The result starts False and
    ''' turns True if any dongle accepts a code, so an empty key list gives False.
    ''' </summary>
    Friend Function ApplyDongleLicenses(ByVal productKeys As List(Of Tuple(Of Key, String))) As Boolean

        Dim result As Boolean = False

        Dim licensee As ItemDescriptor
        Dim dongle As CachedLicenseSession

        For Each gp As Tuple(Of Key, String) In productKeys

            'Die Kapsel finden
            licensee = (From cga In _items
                        Where ByteArrays.AreEqual(cga.LicenseData, gp.Item1.Data) And cga.Kind = gp.Item1.Kind
                        Select cga).FirstOrDefault

            If licensee Is Nothing = False Then

                If licensee.Kind = HardwareKind.Dongle Then
                    ' The cast relies on every Dongle-kind entry in _items being a
                    ' CachedLicenseSession, which FindDongleChanges also assumes.
                    dongle = CType(licensee, CachedLicenseSession)
                    ' Or, not OrElse, so every remaining matching dongle is still offered its code
                    ' after an earlier one has accepted.
                    result = result Or dongle.TryAcceptCode(gp.Item2)
                End If

            Else

                ' A key with no matching descriptor is logged with its data bytes turned to text
                ' and then skipped.
                CurrentLogger().Log(Level.Warnung, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223362883), SummaryPacket.ToText(gp.Item1.Data)), String.Empty, String.Empty, String.Empty)

            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Continues only when UpdateFeatures reports BytesAreEmpty. Any other status yields Nothing,
    ''' and ScanDevices then leaves the dongle out of the server query.
    ''' </summary>
    Private Function ReadDongleInfo(ByVal p As Integer) As Tuple(Of Integer, String, String)

        Dim status As ProtocolConstants.HaspStatus

        '1. Aktualisierung der Features des Dongles
        Call HaspAccess.UpdateFeatures(p, status)
        If status <> ProtocolConstants.HaspStatus.BytesAreEmpty Then Return Nothing

        _logger.Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223362820), String.Format(StringTable.GetText(1223363040), p), String.Empty, String.Empty)

        Dim record As ProtocolConstants.DongleRecord
        record = HaspAccess.ReadRecord(p, status)
        ' A failed record read is only logged; the tuple below is still built from whatever
        ' ReadRecord returned.
        If CInt(status) <> 0 Then
            _logger.Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223363061), String.Format(StringTable.GetText(1223363025), p), String.Empty, String.Empty)
        End If

        '2. Schlüsselname abfragen
        Dim keyName As String
        keyName = HaspAccess.ReadKeyName(p, status)
        ' A missing key name is logged, and the tuple then carries Nothing in its third item.
        If keyName Is Nothing Then
            _logger.Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223363061), String.Format(StringTable.GetText(1223362959), p), String.Empty, String.Empty)
        End If

        Return New Tuple(Of Integer, String, String)(p, record._label, keyName)

    End Function

    ''' <summary>
    ''' Reads each attached dongle, sends its id, label and key name to the server, and writes a
    ''' successful server answer back to the dongle with ApplyUpdate. For example, with dongles 5
    ''' and 7 where only dongle 5's update is applied, the result holds (reply, 5) and (reply, -1).
    ''' </summary>
    Friend Function ScanDevices() As List(Of Envelope(Of Integer))

        '1. Aktualisierung der Hardware-Dongles
        Dim infos As New List(Of Tuple(Of Integer, String, String))
        Dim dongles As List(Of Integer) = GetDongleIds()
        If dongles Is Nothing = False Then
            For Each dongle In dongles
                Dim info = ReadDongleInfo(dongle)
                If info Is Nothing = False Then
                    infos.Add(info)
                End If
            Next
        End If

        '2. Abfrage Server
        Dim result As New List(Of Envelope(Of Integer))
        For Each tup In infos
            ' Becomes True only after ApplyUpdate reports status 0; otherwise the envelope for
            ' this dongle carries -1 in place of the id.
            Dim securedHasp As Boolean = False
            Dim op As Envelope(Of String)
            op = _connection.Send(tup.Item1, tup.Item2, tup.Item3)
            If op.IsSuccess = True Then
                If op.Value Is Nothing = False Then
                    Dim status As ProtocolConstants.HaspStatus
                    status = ProtocolConstants.HaspStatus.StatusOk
                    Call HaspAccess.ApplyUpdate(op.Value, status)
                    If CInt(status) = 0 Then
                        _logger.Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223362670), String.Format(StringTable.GetText(1223363040), tup.Item1), String.Empty, String.Empty)
                        securedHasp = True
                    Else
                        _logger.Log(Level.Warnung, Target.Direkt, 5, Nothing, StringTable.GetText(1223363061), String.Format(StringTable.GetText(1223362672), status), String.Empty, String.Empty)
                    End If
                Else
                    ' The server reported success but returned no update, so nothing is written to
                    ' the dongle.
                    _logger.Log(Level.Warnung, Target.Direkt, 5, Nothing, StringTable.GetText(1223363061), StringTable.GetText(1223362606), String.Empty, String.Empty)
                End If
            Else
                _logger.Log(Level.Warnung, Target.Direkt, 5, Nothing, StringTable.GetText(1223363061), StringTable.GetText(1223362566), String.Empty, String.Empty)
            End If
            ' Adds one envelope for each dongle that was queried, in the order of the ids,
            ' whatever the server's answer was.
            result.Add(New Envelope(Of Integer)(op, If(securedHasp = True, tup.Item1, -1)))
        Next tup

        '3. Anreicherung der Kapseln um die Dongles
        RefreshDongles()

        Return result

    End Function

#End Region

#Region "Kapseln ..."

    ''' <summary>
    ''' Runs in a fixed order: store, then active kind and data, then dongles, then license files.
    ''' StatusChanged is raised once at the end so that listeners see the state that the store or
    ''' the fallback produced.
    ''' </summary>
    Private Sub BuildItems()

        CurrentLogger().Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223362794), String.Empty, String.Empty, String.Empty)

        'Online ...

        Try

            ' If the store constructor or CreateReport throws, DropStore clears it, and the
            ' fallback descriptor below supplies the kind and data.
            _store = New HardwareProfileStore(CurrentLogger(), _connection)
            _store.CreateReport()
            _isEmpty = False
            _items.Add(_store)
            ' Attached only after the store is in the list, so later store changes reach
            ' OnStoreChanged.
            _store.AddChangeHandler(AddressOf OnStoreChanged)

            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223362805), _store.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)

        Catch ex As DescriptorException

            DropStore(ex)

            CurrentLogger().Log(Level.Warnung, Target.Ereignisprotokoll, 5, Nothing, StringTable.GetText(1223362733), String.Empty, String.Empty, String.Empty)

        End Try

        If _store Is Nothing = False Then
            _activeLicensee = _store.ActiveLicensee
            _licenseData = _store.LicenseData
        Else
            _activeLicensee = ReadFallbackKind()
            _licenseData = ReadFallbackData()
        End If

        'Kapseln erzeugen
        Dim dongles As List(Of Integer)
        dongles = GetDongleIds()
        If dongles Is Nothing = False Then
            For Each p As Integer In dongles
                Try
                    Dim licensee As CachedLicenseSession
                    ' A session whose CreateReport throws is never added and is discarded
                    ' silently; RefreshDongles will later see its id as new and try again.
                    licensee = New CachedLicenseSession(CurrentLogger(), Me, p)
                    licensee.CreateReport()
                    _items.Add(licensee)

                    CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223362719), licensee.Kind.ToDisplayName(), licensee.GetFeatureId()), String.Empty, String.Empty, String.Empty)

                Catch ex As DescriptorException

                End Try
            Next p
        End If

        'Verzeichnis der Lizenzdateien bilden
        Dim lkc As String
        ' The license directory comes from the configuration; when that is empty, a path is
        ' formatted from the application's directory.
        If String.IsNullOrEmpty(_config.LicenseDirectory) = True Then
            lkc = String.Format(StringTable.GetText(1223389740), AppEnvironment.Application.Info.DirectoryPath)
        Else
            lkc = _config.LicenseDirectory
        End If

        Dim names As List(Of String)
        names = GetLicenseFileNames(lkc)

        For Each name In names
            Try

                Dim cmp As LicenseeLocal
                cmp = New LicenseeLocal(CurrentLogger(), Me, name, lkc, _connection, GetTimeoutSeconds())
                cmp.CreateReport()
                _items.Add(cmp)
                ' Detached again in RefreshLocalFiles when the file disappears; it forwards the
                ' licensee's value to HandleLocalChanged.
                AddHandler cmp.Changed, AddressOf HandleLocalChanged

                CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223363406), cmp.GetFileName()), String.Empty, String.Empty, String.Empty)

            Catch ex2 As DescriptorException

            End Try

        Next name

        ' Raised here without comparing against any earlier state, unlike RefreshAll.
        RaiseEvent StatusChanged(ActiveLicensee, LicenseData)

        'ohne Kapseln ist keine Lizenzierung möglich
        If _items.Count = 0 Then _isEmpty = True

        CurrentLogger().Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223363384), String.Empty, String.Empty, String.Empty)

    End Sub

#End Region

#Region "Kapselung der Securing"

    ''' <summary>
    ''' Returns True if the reload of an existing store reports True, or if the dongle set or the
    ''' file set changed. A store that is only now being created does not set the result.
    ''' </summary>
    Private Function RefreshAll() As Boolean

        Dim result As Boolean

        CurrentLogger().Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223363339), String.Empty, String.Empty, String.Empty)

        result = False

        'Früheren Zustand merken
        Dim levelBeforeSecure As MachineKind
        levelBeforeSecure = _activeLicensee
        Dim dataBeforeSecure As Byte()
        dataBeforeSecure = _licenseData
        ' The store is Nothing when its creation failed earlier or it was dropped, so each refresh
        ' tries to create it again.
        If _store Is Nothing = True Then
            Try
                _store = New HardwareProfileStore(CurrentLogger(), _connection)
                _store.CreateReport()
                _isEmpty = False
                _items.Add(_store)
                _store.AddChangeHandler(AddressOf OnStoreChanged)
            Catch ex As DescriptorException
                DropStore(ex)
                CurrentLogger().Log(Level.Warnung, Target.Ereignisprotokoll, 5, Nothing, StringTable.GetText(1223363563), String.Empty, String.Empty, String.Empty)
            End Try
        Else
            Try
                result = _store.CreateReport()
                _isEmpty = False
                ' The snapshot is taken again from the store after CreateReport, so the comparison
                ' below measures against the reloaded store values rather than against the state
                ' before this pass.
                levelBeforeSecure = _store.ActiveLicensee
                dataBeforeSecure = _store.LicenseData
            Catch ex As DescriptorException
                DropStore(ex)
                CurrentLogger().Log(Level.Warnung, Target.Ereignisprotokoll, 5, Nothing, StringTable.GetText(1223363563), String.Empty, String.Empty, String.Empty)
            End Try
        End If
        If _store Is Nothing = False Then
            _activeLicensee = _store.ActiveLicensee
            _licenseData = _store.LicenseData
        Else
            _activeLicensee = ReadFallbackKind()
            _licenseData = ReadFallbackData()
        End If
        If ActiveLicensee <> levelBeforeSecure OrElse ByteArrays.AreEqual(LicenseData, dataBeforeSecure) = False Then RaiseEvent StatusChanged(ActiveLicensee, LicenseData)

        ' Or, not OrElse, so the dongle refresh and the file refresh always run even when result
        ' is already True.
        result = result Or RefreshDongles()

        'Verzeichnis der Lizenzdateien bilden
        Dim lkc As String
        If String.IsNullOrEmpty(_config.LicenseDirectory) = True Then
            lkc = String.Format(StringTable.GetText(1223389740), AppEnvironment.Application.Info.DirectoryPath)
        Else
            lkc = _config.LicenseDirectory
        End If
        result = result Or RefreshLocalFiles(lkc)

        'ohne Kapseln ist keine Lizenzierung möglich
        If _items.Count = 0 Then _isEmpty = True

        CurrentLogger().Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223363499), String.Empty, String.Empty, String.Empty)

        Return result

    End Function

#End Region

    ''' <summary>
    ''' Returns True when FindDongleChanges found new, unplugged or faulted dongles. It adds
    ''' sessions for new ids, retries CreateReport on faulted ones, only logs healthy ones and
    ''' removes unplugged ones; the four lists never overlap, so the order of these steps does not
    ''' matter.
    ''' </summary>
    Private Function RefreshDongles() As Boolean
        'Hardware-Dongles ...
        '1. neue Dongles finden
        '2. alte Dongles löschen
        '3. vorhandene Dongles aktualisieren

        CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223363467), String.Empty, String.Empty, String.Empty)

        Dim changed As List(Of Integer) = Nothing
        Dim removedDongles As List(Of CachedLicenseSession) = Nothing
        Dim faultedDongles As List(Of CachedLicenseSession) = Nothing
        Dim otherDongles As List(Of CachedLicenseSession) = Nothing

        If FindDongleChanges(changed, removedDongles, faultedDongles, otherDongles) = True Then

            Dim nd As CachedLicenseSession
            If changed Is Nothing = False Then
                For Each n As Integer In changed
                    ' The session is built outside the Try, and only a failing CreateReport keeps
                    ' it out of _items. That id then counts as new again on the next pass.
                    nd = New CachedLicenseSession(CurrentLogger(), Me, n)
                    Try
                        nd.CreateReport()
                        _items.Add(nd)

                        CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223363182), nd.GetFeatureId(), nd.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)

                    Catch ex As DescriptorException

                    End Try

                Next n
            End If

            If otherDongles Is Nothing = False Then
                For Each nd In otherDongles

                    CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223363159), nd.GetFeatureId(), nd.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)

                Next nd
            End If

            If faultedDongles Is Nothing = False Then
                For Each nd In faultedDongles
                    ' As for new dongles: one that fails again stays faulted for the next pass.
                    Try
                        nd.CreateReport()

                        CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223363094), nd.GetFeatureId(), nd.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)

                    Catch ex As DescriptorException

                    End Try
                Next nd
            End If

            If removedDongles Is Nothing = False Then
                For Each nd In removedDongles

                    CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223363291), nd.GetFeatureId(), nd.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)
                    ' Removing the dongle from _items is all that happens here; no other cleanup
                    ' is done for the dropped session.
                    _items.Remove(nd)

                Next nd
            End If

            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223363224), String.Empty, String.Empty, String.Empty)

            Return True

        Else

            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223361891), String.Empty, String.Empty, String.Empty)
            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223363224), String.Empty, String.Empty, String.Empty)

            Return False

        End If

    End Function

    ''' <summary>
    ''' Splits the dongle entries by feature id against the attached ids. For example, with sessions
    ''' for 3 and 5 and attached ids 5 and 8, changed is [8], removed is [3], and 5 is put in
    ''' faulted or other depending on IsFaulted. The return is True only for new, removed or faulted
    ''' dongles, so healthy ones alone report no change.
    ''' </summary>
    Private Function FindDongleChanges(ByRef changed As List(Of Integer), ByRef removedDongles As List(Of CachedLicenseSession), ByRef faultedDongles As List(Of CachedLicenseSession), ByRef otherDongles As List(Of CachedLicenseSession)) As Boolean

        '1. Dongles in der Liste
        Dim dongles As List(Of CachedLicenseSession)
        Dim ids As List(Of Integer)
        dongles = (From cga In _items
                   Where cga.Kind = HardwareKind.Dongle
                   Select CType(cga, CachedLicenseSession)).ToList
        '2. angeschlossene Dongles
        ids = GetDongleIds()

        If ids Is Nothing = False Then

            'neue Dongles finden
            changed = (From p In ids
                       Where Not (From d In dongles Select d.GetFeatureId()).Contains(p)
                       Select p).ToList
            'nicht mehr gefundene (gezogene) Dongles finden
            removedDongles = (From d In dongles
                              Where Not (From i In ids Select i).Contains(d.GetFeatureId())
                              Select d).ToList
            ' q holds the sessions whose id is still attached; it is a deferred query and is
            ' evaluated once for each of the two lists below.
            Dim q = From d In dongles
                    Where (From i In ids Select i).Contains(d.GetFeatureId())
                    Select d
            faultedDongles = (From r In q
                              Where r.IsFaulted()).ToList

            otherDongles = (From r In q
                            Where r.IsFaulted() = False).ToList

            Return (changed.Count > 0) Or (removedDongles.Count > 0) Or (faultedDongles.Count > 0)

        Else
            'keine Dongles angeschlossen
            If dongles.Count > 0 Then
                ' GetDongleIds gives Nothing both when no dongle is attached and when enumeration
                ' fails, so either case removes every dongle session. changed, faulted and other
                ' stay Nothing, and RefreshDongles checks for that.
                removedDongles = dongles.ToList
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Status 0 returns the enumerated ids, and EmptyScopeResults returns Nothing without logging.
    ''' Every other status is logged as a warning and also gives Nothing, so callers cannot tell an
    ''' error from having no dongles.
    ''' </summary>
    Private Function GetDongleIds() As List(Of Integer)

        Dim result As List(Of Integer)

        Dim status As ProtocolConstants.HaspStatus
        status = ProtocolConstants.HaspStatus.StatusOk
        Dim dongles As List(Of Integer)
        dongles = HaspAccess.EnumerateDongles(status)

        If CInt(status) = 0 Then

            result = dongles

        ElseIf status = ProtocolConstants.HaspStatus.EmptyScopeResults Then

            result = Nothing

        Else

            CurrentLogger().Log(Level.Warnung, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223361873), status), String.Empty, String.Empty, String.Empty)

            result = Nothing

        End If

        Return result

    End Function

    ''' <summary>
    ''' Mirrors RefreshDongles for license files: it adds a LicenseeLocal for each new file name and
    ''' removes the licensees whose file is gone, attaching and detaching the Changed handler along
    ''' the way. It returns True only if something was added or removed.
    ''' </summary>
    Private Function RefreshLocalFiles(ByVal lkc As String) As Boolean

        CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223361793), String.Empty, String.Empty, String.Empty)

        Dim newNames As List(Of String)
        Dim deletedNames As List(Of LicenseeLocal)

        newNames = Nothing
        deletedNames = Nothing

        If FindFileChanges(lkc, newNames, deletedNames) = True Then

            Dim n As String
            Dim l As LicenseeLocal
            If newNames IsNot Nothing AndAlso newNames.Count > 0 Then

                For Each n In newNames
                    ' As with dongles, a licensee whose CreateReport throws is not kept, so its
                    ' file is found as new again on the next refresh.
                    l = New LicenseeLocal(CurrentLogger(), Me, n, lkc, _connection, GetTimeoutSeconds())
                    Try
                        l.CreateReport()
                        _items.Add(l)
                        AddHandler l.Changed, AddressOf HandleLocalChanged

                        CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223362040), l.GetFileName(), l.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)

                    Catch ex As DescriptorException

                    End Try

                Next n

            End If

            ' Whenever FindFileChanges returns True it has set deletedNames, so only newNames
            ' needs a Nothing check.
            If deletedNames.Count > 0 Then

                For Each l In deletedNames

                    CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223361929), l.GetFileName(), l.Kind.ToDisplayName()), String.Empty, String.Empty, String.Empty)
                    _items.Remove(l)
                    RemoveHandler l.Changed, AddressOf HandleLocalChanged

                Next l

            End If

            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223361622), String.Empty, String.Empty, String.Empty)

            Return True

        Else

            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223361549), String.Empty, String.Empty, String.Empty)
            CurrentLogger().Log(Level.Info, Target.Direkt, 0, Nothing, StringTable.GetText(1223361622), String.Empty, String.Empty, String.Empty)

            Return False

        End If

    End Function

    ''' <summary>
    ''' Compares the Online-kind entries, which the cast expects to be LicenseeLocal instances, with
    ''' the file names now in the directory. Names are compared with default string equality, so the
    ''' match is case-sensitive. An empty or missing directory marks every local licensee as
    ''' deleted.
    ''' </summary>
    Private Function FindFileChanges(ByVal lkc As String, ByRef newNames As List(Of String), ByRef deletedNames As List(Of LicenseeLocal)) As Boolean

        '1. lokale Lizenznehmer in der Liste
        Dim locals As List(Of LicenseeLocal)
        Dim fileNames As List(Of String)
        locals = (From cga In _items
                  Where cga.Kind = HardwareKind.Online
                  Select CType(cga, LicenseeLocal)).ToList

        '2. Einträge im Verzeichnis
        fileNames = GetLicenseFileNames(lkc)

        ' GetLicenseFileNames never returns Nothing, so an empty list here covers both an empty
        ' directory and a missing one.
        If fileNames.Count > 0 Then
            'neue Einträge finden
            newNames = (From p In fileNames
                        Where Not (From l In locals Select l.GetFileName()).Contains(p)
                        Select p).ToList
            'nicht mehr gefundene Einträge finden
            deletedNames = (From d In locals
                            Where Not (From f In fileNames Select f).Contains(d.GetFileName())
                            Select d).ToList

            Return (newNames.Count > 0) Or (deletedNames.Count > 0)
        Else
            'keine Einträge mehr vorhanden
            If locals.Count > 0 Then
                deletedNames = locals
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Searches only the top level of the directory with a pattern from the string table and
    ''' returns names without their extension. A missing directory is logged and gives an empty
    ''' list.
    ''' </summary>
    Private Function GetLicenseFileNames(ByVal lkc As String) As List(Of String)

        Dim result As New List(Of String)

        Dim directory As New IO.DirectoryInfo(lkc)
        If directory.Exists = True Then

            Dim files() As IO.FileInfo
            files = directory.GetFiles(String.Format(StringTable.GetText(1223361783), StringTable.GetText(1223389920)), IO.SearchOption.TopDirectoryOnly)

            For Each f In files

                result.Add(IO.Path.GetFileNameWithoutExtension(f.Name))

            Next f

        Else

            CurrentLogger().Log(Level.Warnung, Target.Direkt, 0, Nothing, String.Format(StringTable.GetText(1223361739), lkc), String.Empty, String.Empty, String.Empty)

        End If

        Return result

    End Function

    ''' <summary>
    ''' Used when there is no store: it reads a descriptor with empty arguments and derives the kind
    ''' with HardwareProfileStore's shared method, giving Unknown when no descriptor is read.
    ''' </summary>
    Private Function ReadFallbackKind() As MachineKind

        Dim result As MachineKind

        Dim o As New DescriptorReader
        Dim op As ModuleDescriptor = o.ReadDescriptor(String.Empty, String.Empty, String.Empty)

        If op Is Nothing Then

            result = MachineKind.Unknown

        Else

            result = HardwareProfileStore.DetectMachineKind(op)

        End If

        Return result

    End Function

    ''' <summary>
    ''' Reads the descriptor again on its own instead of sharing it with ReadFallbackKind; when no
    ''' descriptor is read, the license data is Nothing.
    ''' </summary>
    Private Function ReadFallbackData() As Byte()

        Dim result As Byte()

        Dim o As New DescriptorReader
        Dim op As ModuleDescriptor = o.ReadDescriptor(String.Empty, String.Empty, String.Empty)

        If op Is Nothing Then

            result = Nothing

        Else

            result = HardwareProfileStore.ComputeFingerprint(op)

        End If

        Return result

    End Function

    ''' <summary>
    ''' Always logs first. A hardware-kind failure removes the whole store and returns True so that
    ''' callers stop their pass; any other kind removes only that descriptor and returns False.
    ''' </summary>
    Private Function HandleDescriptorException(ByVal ex As DescriptorException) As Boolean

        LogDescriptorException(ex)

        If ex.Descriptor.Kind = HardwareKind.Hardware Then

            RemoveStore()
            Return True

        Else

            RemoveItem(ex.Descriptor)
            Return False

        End If

    End Function

    Private Sub DropStore(ByVal ex As DescriptorException)

        LogDescriptorException(ex)

        RemoveStore()

    End Sub

    ''' <summary>
    ''' The handler is detached first so the discarded store no longer drives OnStoreChanged. When
    ''' _store is already Nothing, the Remove call finds nothing to remove.
    ''' </summary>
    Private Sub RemoveStore()

        If _store Is Nothing = False Then _store.RemoveChangeHandler(AddressOf OnStoreChanged)
        _items.Remove(_store)
        _store = Nothing

    End Sub

    Private Sub RemoveItem(ByVal p As ItemDescriptor)

        _items.Remove(p)

    End Sub

    ''' <summary>
    ''' Builds the message from a start text, the descriptor's kind when one is attached, and the
    ''' payload items joined with a separator and closed with a parenthesis. The full exception goes
    ''' into the detail text.
    ''' </summary>
    Private Sub LogDescriptorException(ByVal ex As DescriptorException)

        Dim mess As New Text.StringBuilder(StringTable.GetText(1223361718))
        If ex.Descriptor Is Nothing = False Then

            mess.Append(" "c)
            mess.Append(ex.Descriptor?.Kind)

        End If

        If ex.Payload Is Nothing = False Then

            mess.Append(StringTable.GetText(1223391049))
            mess.Append(String.Join(StringTable.GetText(1223391627), ex.Payload))
            mess.Append(")"c)

        End If

        _logger.Log(Level.Fehler, Target.Direkt, 0, ex, mess.ToString, ExceptionFormatter.FormatException(ex), String.Empty, String.Empty)

    End Sub

    ''' <summary>
    ''' The value from a local licensee's Changed event becomes the timeout given to licensees
    ''' created later, and it is passed on to IdChanged listeners.
    ''' </summary>
    Private Sub HandleLocalChanged(ByVal state As Integer)

        SetTimeoutSeconds(state)

        RaiseEvent IdChanged(state)

    End Sub

    ''' <summary>
    ''' Lizenzklient anmelden
    ''' </summary>
    Friend Sub Initialize(ByVal appContext As OperationInstanceContext, ByVal clientSide As LicenseClientConnection)

        '1. aktuellen Lizenzkontext
        _context = appContext
        '2. Verbindung
        _connection = clientSide

        ' Registers the context and the connection as dependencies of this module with the base
        ' class.
        AddDependencies(New ServiceModule() {_context, _connection})

    End Sub

    ''' <summary>
    ''' Starts from a fresh list and the Unknown kind before BuildItems fills them in.
    ''' </summary>
    Protected Overrides Sub OnLoad()

        _items = New List(Of ItemDescriptor)
        _activeLicensee = MachineKind.Unknown

        BuildItems()

    End Sub

    Protected Overrides Sub OnUnload()
    End Sub

#Region "SECURING"

    Friend Event LicenseChanged As LicenseChangedHandler

    ''' <summary>
    ''' Raises LicenseChanged after every refresh, whether or not RefreshAll found a change, and
    ''' logs the refresh result.
    ''' </summary>
    Friend Function RefreshAndNotify() As Boolean

        CurrentLogger().Log(Level.Info, Target.Direkt, 5, Nothing, StringTable.GetText(1223363339), String.Empty, String.Empty, String.Empty)

        Dim result As Boolean = RefreshAll()

        RaiseEvent LicenseChanged(Me)

        CurrentLogger().Log(Level.Info, Target.Direkt, 5, Nothing, String.Format(StringTable.GetText(1223361690), result), String.Empty, String.Empty, String.Empty)

        Return result

    End Function

    ''' <summary>
    ''' The refresh runs before the base module's start logic.
    ''' </summary>
    Protected Overrides Sub OnStart()

        RefreshAndNotify()

        MyBase.OnStart()

    End Sub

    Protected Overrides Sub OnStop()

        Call MyBase.OnStop()

    End Sub

#End Region

#Region "Activations"

    ''' <summary>
    ''' Refreshes only the dongles, leaving the store and the license files alone, and raises
    ''' LicenseChanged only when the dongle set changed.
    ''' </summary>
    Friend Sub Update()

        If RefreshDongles() = True Then RaiseEvent LicenseChanged(Me)

    End Sub

#End Region

#End Region

#Region "Events"

    ''' <summary>
    ''' Carries the integer that HandleLocalChanged receives from a local licensee.
    ''' </summary>
    Friend Delegate Sub DeviceIdChangedHandler(ByVal deviceId As Integer)

    Friend Delegate Sub LicenseChangedHandler(ByVal sender As ServiceModule)

#End Region

End Class
