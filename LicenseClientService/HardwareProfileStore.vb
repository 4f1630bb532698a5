''' <summary>
''' Represents the license files stored for the hardware key.
''' </summary>
Friend NotInheritable Class HardwareProfileStore
    Inherits ItemDescriptor
    Implements IStoreHost

    ''' <summary>
    ''' Logger which use this class.
    ''' </summary>
    Private ReadOnly _logger As TuTLogger.Logger

    ''' <summary>
    ''' Path to folder with license files.
    ''' </summary>
    Private ReadOnly _folderPath As String

    ''' <summary>
    ''' Supplies the connected devices. Load asks it for the devices that entries need, and Resolve
    ''' asks it for a destination slot.
    ''' </summary>
    Private ReadOnly _policy As DevicePolicy

    ''' <summary>
    ''' Destination key serial number constained in the license file.
    ''' </summary>
    Private _keySerialNumber As Byte() = Nothing

    ''' <summary>
    ''' Set once in the constructor to Hardware. The folder path, logger name, report and every
    ''' failure tuple use it.
    ''' </summary>
    Private ReadOnly _hardwareKind As HardwareKind

    ''' <summary>
    ''' Derived from the license by DetectMachineKind on each read. VerifyEntry rejects entries
    ''' whose machine kind differs from this value.
    ''' </summary>
    Private _machineKind As MachineKind

    ''' <summary>
    ''' Vendor code constained in the license file.
    ''' </summary>
    Private _vendorCode As String = String.Empty

    ''' <summary>
    ''' Subsidiary code constained in the license file.
    ''' </summary>
    Private _subsidiaryCode As String = String.Empty

    ''' <summary>
    ''' Indicates whether invalid license files are deleted.
    ''' </summary>
    Private _cleanupInvalidFiles As Boolean = False

    ''' <summary>
    ''' One lock object shared by every configuration. GetSyncRoot always hands out this same
    ''' instance.
    ''' </summary>
    Private ReadOnly _syncRoot As Object

    ''' <summary>
    ''' Stores information constained in the license file.
    ''' </summary>
    Private _license As ModuleDescriptor

    ''' <summary>
    ''' Initialize new instance.
    ''' </summary>
    ''' <param name="logger">Logger.</param>
    ''' <param name="policy">A policy which provides the devices.</param>
    Friend Sub New(ByVal logger As TuTLogger.Logger, ByVal policy As DevicePolicy)
        MyBase.New()
        Me._policy = policy
        Me._syncRoot = New Object
        ' Must be assigned before the folder path is built, because GetHardwareKind reads it in
        ' the next statement.
        Me._hardwareKind = HardwareKind.Hardware

        Me._folderPath = String.Format(StringTable.GetString(1223390347), AppEnvironment.Instance.Info.DirectoryPath, Me.GetHardwareKind)
        Me._logger = logger.CreateSubLogger(String.Format(StringTable.GetString(1223391358), Me._hardwareKind.ToString), TuTLogger.Level.Required)
    End Sub

    ''' <summary>
    ''' Event fires when the license file has been read.
    ''' </summary>
    Friend Event Issuable As IStoreHost.ChangeHandler Implements IStoreHost.Issuable

    ''' <summary>
    ''' Gets the summary of the license.
    ''' </summary>
    ''' <returns>Summary information.</returns>
    Friend Overrides Function CreateReport() As SummaryPacket
        ' The key serial number is Nothing until Validate has read a license, so a report taken
        ' earlier carries no serial.
        Return New SummaryPacket(Me._hardwareKind, Me._keySerialNumber, Me._hardwareKind.ToString)
    End Function

    Friend Overrides Function GetHardwareKind() As HardwareKind
        Return Me._hardwareKind
    End Function

    Friend Overrides Function GetKeySerialNumber() As Byte()
        Return Me._keySerialNumber
    End Function

    Friend Overrides Function GetMachineKind() As MachineKind
        Return Me._machineKind
    End Function

    Friend Overrides Function GetVendorCode() As String
        Return Me._vendorCode
    End Function

    Friend Overrides Function GetName() As String
        Return Me._subsidiaryCode
    End Function

    ''' <summary>
    ''' Check whether the license file is restorable.
    ''' </summary>
    ''' <param name="product">Product name constained in the backup file.</param>
    ''' <param name="configuration">Configuration information constained in the backup file.</param>
    ''' <returns>True if the license file is restorable, otherwise False.</returns>
    Friend Function TryLoadDocument(ByRef product As String, ByRef configuration As String) As Boolean
        Try
            ' A non-Nothing buffer tells Validate to return the output path through it. IsStored
            ' passes Nothing, which skips that.
            product = String.Empty
            Me.Validate(product)

            If product IsNot Nothing Then
                ' Inspect product name.
                Dim member As New ValueEncoder(Of ErrorBase)(New SettingsLoader)
                ' Only reached when Validate did not throw. Any failure there is logged below and
                ' reported as False.
                Dim results() As ErrorBase = member.Decode(TreeParser.ParseText(product))

                configuration = ConfigurationFormatter.Format(results)
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, ex, StringTable.GetString(1223391084), String.Empty, String.Empty, String.Empty)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Obtains the value of the specified configuration.
    ''' </summary>
    ''' <param name="configuration">Name of the configuration to obtain the value.</param>
    ''' <param name="id">ID of the value.</param>
    ''' <returns>The value found.</returns>
    Friend Function LookupValue(ByVal configuration As String, ByVal id As String) As String
        If Me._license Is Nothing Then
            Return String.Empty
        End If

        Dim value As String = String.Empty
        ' Only the first module whose code matches is searched.
        Dim target As ErrorBase = Me._license._modules.Where(Function(ByVal key As ErrorBase) As Boolean
                                                                   Return key.GetCode() = configuration
                                                               End Function).FirstOrDefault
        If target IsNot Nothing Then
            ' Dictionaries are searched in order, and the first one holding the id wins. If the
            ' module exists but none holds the id, the failed TryGetValue leaves value as Nothing
            ' rather than String.Empty.
            For Each entry As Dictionary(Of String, String) In target.GetParameters()
                If entry.TryGetValue(id, value) Then
                    Exit For
                End If
            Next
        End If

        Return value
    End Function

    ''' <summary>
    ''' Check whether the license file is stored.
    ''' </summary>
    ''' <returns>True if the license file is stored, otherwise False.</returns>
    Friend Overrides Function IsStored() As Boolean
        ' Nothing means the output path is not wanted. A failed read throws DescriptorException
        ' instead of returning False.
        Dim dummy As String = Nothing
        Return Me.Validate(dummy)
    End Function

    ''' <summary>
    ''' Loads and verifys the license file.
    ''' </summary>
    ''' <param name="buffer">Stores the output read from the license file when the license checks pass. This parameter is optional.</param>
    ''' <returns>False if the license file is bound to the same key as before, otherwise True.</returns>
    ''' <exception cref="DescriptorException">Thrown when fail to load or verify the license file.</exception>
    Private Function Validate(ByRef buffer As String) As Boolean
        ' A serial number of the key to which the license file is bound.
        Dim prevKeySerialNumber As Byte() = Me._keySerialNumber

        Try
            ' Reset first so that a read failure leaves deletion of invalid files switched off for
            ' the next Load.
            Me._cleanupInvalidFiles = False
            Dim decryptor As New LicenseReader
            Me._license = decryptor.Read(String.Empty, String.Empty, String.Empty)

            Dim stateNormal As Boolean = Not LicenseReader.IsDegraded(Me._license)
            Me._cleanupInvalidFiles = LicenseReader.RequiresCleanup(Me._license)

            Me._subsidiaryCode = Me._license._name

            With New ValueEncoder(Of ErrorBase)(New SettingsLoader)
                ' The vendor code is the text form of all modules encoded together.
                Me._vendorCode = CellConverter.ToText(.Encode(Me._license._modules.ToArray))
            End With

            Dim syncer As New DirectorySyncer(Me._license._tags, Me._folderPath, stateNormal)
            If buffer IsNot Nothing Then
                buffer = syncer.GetOutputPath
            End If

            ' The key serial number is replaced here, before the sync state is checked. It
            ' therefore follows the new license even when the check below throws.
            Me._keySerialNumber = DirectCast(syncer, KeyedPayloadBase(Of String())).GetPayload
            Me._machineKind = HardwareProfileStore.DetectMachineKind(Me._license)

            ' Subscribers are notified before the sync state is checked, so they also hear about a
            ' license that the next check rejects.
            RaiseEvent Issuable(Me.GetKeySerialNumber, Me.GetMachineKind)

            ' Only the original and tolerated states produce a signer, which VerifyEntry and
            ' TryReadValue need to read entries. Any other state dumps diagnostics, logs and
            ' throws.
            If syncer.GetState = SyncState.original Or syncer.GetState = SyncState.tolerated Then
                Me._owner = New CertificateSigner(syncer, syncer.GetBinding)
            Else
                Dim failure As Exception
                Using report As New LicenseVerifier
                    Dim ex As Exception
                    Dim text As New Text.StringBuilder
                    Try
                        ' Dump current environment.
                        Dim currentFolder As New IO.DirectoryInfo(Me._folderPath)

                        text.Append(currentFolder.FullName)
                        text.Append(StringTable.GetString(1223391049))
                        text.Append(currentFolder.Attributes.ToString)
                        text.Append(")"c)
                        text.Append(StringTable.GetString(1223376899))
                        For Each item As IO.FileSystemInfo In currentFolder.GetFileSystemInfos
                            text.Append(item.FullName)
                            text.Append(StringTable.GetString(1223391049))
                            text.Append(item.Attributes.ToString)
                            text.Append(")"c)
                            text.Append(StringTable.GetString(1223376899))
                        Next

                        ex = New Exception(text.ToString)
                    Catch ex2 As Exception
                        text.AppendLine(ExceptionFormatter.FormatException(ex2))
                        ex = New Exception(text.ToString, ex2)
                    End Try

                    failure = report.ConvertError(New LicenseException(
                                                  String.Format(
                                                  StringTable.GetString(1223391042),
                                                  String.Join(StringTable.GetString(1223391627), Me._license._tags)),
                                                  ex))
                End Using

                Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, failure, String.Format(
                               StringTable.GetString(1223391011),
                               syncer.GetState,
                               syncer.GetLog), String.Empty, String.Empty, String.Empty)

                Throw New DescriptorException(Me, prevKeySerialNumber, String.Format(
                                              StringTable.GetString(1223391270),
                                              syncer.GetState))
            End If
        Catch ex As DescriptorException
            Throw
        Catch ex As FileNotFoundError
            ' Clears the identity taken from the license, so no vendor code, subsidiary code or
            ' signer remains after the file is not found.
            Me._vendorCode = String.Empty
            Me._subsidiaryCode = String.Empty
            Me._owner = Nothing
            Dim converted As Exception
            Using report As New LicenseVerifier
                converted = report.ConvertError(ex)
            End Using
            Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, converted, StringTable.GetString(1223391217), String.Empty, String.Empty, String.Empty)

            Throw New DescriptorException(Me, prevKeySerialNumber, StringTable.GetString(1223391154))
        Catch ex As Exception
            Me._vendorCode = String.Empty
            Me._subsidiaryCode = String.Empty
            Me._owner = Nothing
            Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, ex, StringTable.GetString(1223390838), String.Empty, String.Empty, String.Empty)

            Throw New DescriptorException(Me, prevKeySerialNumber, StringTable.GetString(1223390759))
        End Try

        ' A first read (previous serial Nothing) or a different key returns True. The same key as
        ' before returns False.
        If (prevKeySerialNumber IsNot Nothing) AndAlso ByteComparer.AreEqual(prevKeySerialNumber, Me._keySerialNumber) Then
            Me._logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.All, 6, Nothing, StringTable.GetString(1223390738), String.Empty, String.Empty, String.Empty)
            Return False
        Else
            Me._logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.All, 6, Nothing, StringTable.GetString(1223390943), String.Empty, String.Empty, String.Empty)
            Return True
        End If
    End Function

    ''' <summary>
    ''' Obtains the machine kind represented by the license file.
    ''' </summary>
    ''' <param name="license">The representative of the license file.</param>
    ''' <returns>Machine kind.</returns>
    Friend Shared Function DetectMachineKind(ByVal license As ModuleDescriptor) As MachineKind
        ' Only the first module with the matching code is used.
        Dim definition As ErrorBase = (From item As ErrorBase In
                                       license._modules
                                       Where item.GetCode() = StringTable.GetString(1223390397)
                                       Select item).FirstOrDefault
        If definition Is Nothing Then
            Return MachineKind.Unknown
        ElseIf definition.GetParameters() Is Nothing Then
            Return MachineKind.Unknown
        ElseIf definition.GetParameters().Count <= 0 Then
            Return MachineKind.Unknown
        End If

        ' Only the first parameter dictionary is read. Both values must be present and parse as
        ' integers, otherwise the result is Unknown.
        Dim [global] As Dictionary(Of String, String) = definition.GetParameters().Item(0)
        Dim numberData As String = Nothing
        Dim typeDataMain As String = Nothing
        Dim num As Integer
        Dim type As Integer
        ' Or does not short-circuit, so both lookups always run. Either one missing gives Unknown.
        If Not [global].TryGetValue(StringTable.GetString(1223390857), numberData) _
            Or Not [global].TryGetValue(StringTable.GetString(1223390870), typeDataMain) Then
            Return MachineKind.Unknown
        ElseIf Not Integer.TryParse(numberData, num) _
            Or Not Integer.TryParse(typeDataMain, type) Then
            Return MachineKind.Unknown
        End If

        ' Bit i of num is Item(i): Item(4) is the 16 bit and Item(8) is the 256 bit.
        Dim primaryProducts As New BitArray({num})
        ' Type 1 with the 256 bit gives Desktop. For a type above 1, the 16 bit is tested before
        ' the 256 bit. So num 272 (256 + 16) with type 2 gives TerminalServer, and num 256 with
        ' type 3 gives Server. A type of 0 or below always gives Unknown.
        If (1 = type) And primaryProducts.Item(8) Then
            Return MachineKind.Desktop
        ElseIf (1 < type) And primaryProducts.Item(4) Then
            Return MachineKind.TerminalServer
        ElseIf (1 < type) And primaryProducts.Item(8) Then
            Return MachineKind.Server
        Else
            Return MachineKind.Unknown
        End If
    End Function

    ''' <summary>
    ''' Obtains a fingerprint from specified license.
    ''' </summary>
    ''' <param name="license">The characteristic license.</param>
    ''' <returns>A fingerprint.</returns>
    Friend Shared Function ComputeFingerprint(ByVal license As ModuleDescriptor) As Byte()
        ' Builds the same folder path as the constructor, with HardwareKind.Hardware and a normal
        ' state. The payload therefore comes from the given license alone, without the state held
        ' by any store.
        Return DirectCast(New DirectorySyncer(license._tags,
                                              String.Format(StringTable.GetString(1223390347), AppEnvironment.Instance.Info.DirectoryPath, HardwareKind.Hardware),
                                              True), KeyedPayloadBase(Of String())).
            GetPayload
    End Function

    ''' <summary>
    ''' Gets the configuration about the license files.
    ''' </summary>
    ''' <param name="configurations">The configuration of each license file is stored in this argument with a list.</param>
    ''' <param name="decryptedKey">The license files which fail are stored in this argument with a list.</param>
    ''' <returns>True is any files fetched contain valid signature and encrypted properly, otherwise False. Also with an empty file it returns True.</returns>
    Friend Overrides Function Load(ByRef configurations As List(Of Item2), ByRef decryptedKey As List(Of Tuple(Of Guid, HardwareKind, Byte()))) As Boolean
        ' Obtain the license files in stored directory.
        Dim fileList As IO.FileInfo() = Nothing
        ' Only the top directory is searched. A missing folder throws DescriptorException from
        ' TryGetFiles.
        If Me.TryGetFiles(fileList, String.Format(StringTable.GetString(1223389536), StatusLabels.PrimaryLabel), False) Then
            ' Determine whether the fetch is a success.
            Dim succeeded As Boolean = True

            Using report As New LicenseVerifier
                Dim decoder As New EntryDecoder
                Dim validList As New List(Of EntryRecord)

                ' Inspect each files and collect the structures to the list.
                For Each file As IO.FileInfo In fileList
                    Dim streamId As Guid = Guid.Empty
                    ' The file name, without its extension and minus the SecondaryLabel prefix,
                    ' must be the stream GUID. This matches the names that the restore overload of
                    ' LoadItems writes.
                    If Guid.TryParse(IO.Path.GetFileNameWithoutExtension(file.FullName).Remove(0, StatusLabels.SecondaryLabel.Length), streamId) Then
                        Dim readError As IO.IOException = Nothing
                        Dim text As String = FileHelper.TryReadAllText(file.FullName, readError)
                        If readError Is Nothing Then
                            Dim entry As LoadResult = Me.VerifyEntry(text, streamId, decoder, report, String.Format(StringTable.GetString(1223389563), file.FullName))
                            If entry.Entry IsNot Nothing Then
                                validList.Add(entry.Entry)
                            Else
                                ' With cleanup on, a failing file is recorded as failed only when
                                ' its deletion succeeded. A deletion error is logged and the file
                                ' is left out of the list. Either way the load counts as failed.
                                If Me._cleanupInvalidFiles Then
                                    Dim exBackingUp As IO.IOException = Nothing
                                    FileHelper.TryDeleteFile(file.FullName, exBackingUp)
                                    If exBackingUp IsNot Nothing Then
                                        ' Just logging.
                                        Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, exBackingUp,
                                                       String.Format(StringTable.GetString(1223389514), file.FullName), String.Empty, String.Empty, String.Empty)
                                    Else
                                        decryptedKey.Add(entry.Failure)
                                    End If
                                Else
                                    decryptedKey.Add(entry.Failure)
                                End If

                                succeeded = False
                            End If
                        Else
                            Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, readError,
                                           String.Format(StringTable.GetString(1223389498), file.FullName, Me.GetHardwareKind), String.Empty, String.Empty, String.Empty)

                            ' This license is invalid, add it to decryption failure list.
                            decryptedKey.Add(New Tuple(Of Guid, HardwareKind, Byte())(streamId, Me.GetHardwareKind, Me.GetKeySerialNumber))
                            succeeded = False
                        End If
                    Else
                        Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing,
                                       String.Format(StringTable.GetString(1223389679), file.FullName), String.Empty, String.Empty, String.Empty)
                        succeeded = False
                    End If
                Next

                ' Separate the structures which need devices.
                Dim filteredList As New List(Of EntryRecord)
                Dim unfilteredList As New List(Of EntryRecord)
                ' An entry with any slot other than -1 needs a device. An entry whose slots are
                ' all -1 needs none.
                For Each item As EntryRecord In validList
                    With item.GetEntries().GetSlots()
                        If .Exists(Function(key As SlotEntry) As Boolean
                                       Return Not (key.GetSlot() = -1)
                                   End Function) Then
                            unfilteredList.Add(item)
                        Else
                            filteredList.Add(item)
                        End If
                    End With
                Next

                ' Entries needing no device are added first, with every slot ranked -1.
                For Each item As EntryRecord In filteredList
                    With item.GetEntries().GetSlots()
                        Dim invalidElements As List(Of RankedRecord) = .ConvertAll(Function(key As SlotEntry) As RankedRecord
                                                                                       Return New RankedRecord(key, -1)
                                                                                   End Function)
                        configurations.Add(New Item2(item.GetHeader(), item.GetDetails(), New RecordList(Of RankedRecord)(invalidElements)))
                    End With
                Next

                If 0 < unfilteredList.Count Then
                    Dim accessors() As Element = Me._policy.Allocate(Me)
                    ' If no device is allocated, the entries that need devices are logged and left
                    ' out of configurations entirely. The value of succeeded is not changed.
                    If (accessors IsNot Nothing) AndAlso (0 < accessors.Length) Then
                        Dim accessorList As New List(Of Element)(accessors)

                        ' Consolidate the structures - check every device is present.
                        For Each item As EntryRecord In unfilteredList
                            Dim validElements As New List(Of RankedRecord)
                            For Each slot As SlotEntry In item.GetEntries().GetSlots()
                                If slot.GetSlot() = -1 Then
                                    validElements.Add(New RankedRecord(slot, -1))
                                Else
                                    ' Existence inspection
                                    Dim match As Element = accessorList.Find(Function(d As Element) As Boolean
                                                                                 ' A device matches only when vendor, model, serial
                                                                                 ' and revision all agree and its owner id equals the
                                                                                 ' entry's target id.
                                                                                 Return slot.GetKey().Vendor.Equals(d.Vendor) _
                                                                                 And slot.GetKey().Model.Equals(d.Model) _
                                                                                 And slot.GetKey().Serial.Equals(d.Serial) _
                                                                                 And slot.GetKey().Revision.Equals(d.Revision) _
                                                                                 And (item.GetHeader().GetTargetId() = d.OwnerId)
                                                                             End Function)
                                    If match IsNot Nothing Then
                                        validElements.Add(New RankedRecord(slot, match.Slot))
                                    Else
                                        ' A missing device gets rank 0, and the entry is still
                                        ' added.
                                        validElements.Add(New RankedRecord(slot, 0))
                                        Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing,
                                                       StringTable.GetString(1223389640),
                                                       String.Format(StringTable.GetString(1223389606),
                                                                     slot.GetKey().Vendor, slot.GetKey().Model, slot.GetKey().Serial, slot.GetKey().Revision),
                                                       String.Empty, String.Empty)
                                    End If
                                End If
                            Next

                            configurations.Add(New Item2(item.GetHeader(), item.GetDetails(), New RecordList(Of RankedRecord)(validElements)))
                        Next
                    Else
                        Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing,
                                       StringTable.GetString(1223389574),
                                       String.Format(StringTable.GetString(1223389226), String.Join(StringTable.GetString(1223391627), unfilteredList.Select(Function(ByVal target As EntryRecord) As String
                                                                                                                                                                     Return target.GetHeader().GetStreamId().ToString
                                                                                                                                                                 End Function))),
                                       String.Empty, String.Empty)
                    End If
                End If
            End Using

            Return succeeded
        Else
            ' Access failure.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Verifies and convert the structure from specified string value.
    ''' </summary>
    ''' <param name="text">String value.</param>
    ''' <param name="id">Stream ID of the license data.</param>
    ''' <param name="unit">Object used by converting alphanumeric string to structure.</param>
    ''' <param name="report">Verifier of the license data.</param>
    ''' <param name="fi">Full name of the file, use to identify the error.</param>
    ''' <returns>Converted structure object.</returns>
    Private Function VerifyEntry(ByVal text As String, ByVal id As Guid, ByVal unit As EntryDecoder, ByVal report As LicenseVerifier, ByVal fi As String) As LoadResult
        Dim ex As Exception = Nothing
        Dim s As String = Nothing
        ' Checks run in order: signature and decryption through the signer set by Validate, then
        ' the key serial number, then the machine kind. Validate must have succeeded before this
        ' is called.
        If report.TryReadLicense(Me._owner, text, s, ex) Then
            Dim element As EntryRecord = unit.Decode(TreeParser.ParseText(s))
            If ByteComparer.AreEqual(element.GetHeader().GetKeySerialNumber(), Me.GetKeySerialNumber) Then
                If element.GetHeader().GetMachineKind() = Me._machineKind Then
                    Me._logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.All, 6, Nothing, String.Format(StringTable.GetString(1223389196), fi), String.Empty, String.Empty, String.Empty)
                    Return New LoadResult With {.Entry = element}
                Else
                    Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, String.Format(StringTable.GetString(1223389412), Me._machineKind, element.GetHeader().GetMachineKind(), fi), String.Empty, String.Empty, String.Empty)
                    Return New LoadResult With {.Failure = New Tuple(Of Guid, HardwareKind, Byte())(id, Me.GetHardwareKind, Me.GetKeySerialNumber)}
                End If
            Else
                Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, String.Format(StringTable.GetString(1223389364), fi), String.Empty, String.Empty, String.Empty)
                Return New LoadResult With {.Failure = New Tuple(Of Guid, HardwareKind, Byte())(id, Me.GetHardwareKind, Me.GetKeySerialNumber)}
            End If
        Else
            Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, ex, String.Format(StringTable.GetString(1223390051), fi, Me.GetHardwareKind), String.Empty, String.Empty, String.Empty)
            Return New LoadResult With {.Failure = New Tuple(Of Guid, HardwareKind, Byte())(id, Me.GetHardwareKind, Me.GetKeySerialNumber)}
        End If
    End Function

    ''' <summary>
    ''' Deletes multiple license files.
    ''' </summary>
    ''' <param name="list">List of the license file to delete.</param>
    ''' <returns>True when all files are successfully deleted, otherwise False.</returns>
    ''' <exception cref="DescriptorException">Thrown when the license folder does not exist.</exception>
    Friend Overrides Function LoadItems(ByVal list As List(Of RecordKey)) As Boolean
        ' An empty list succeeds without touching the folder.
        If 0 < list.Count Then
            Dim t As Boolean = True
            For Each item As RecordKey In list
                Dim file As IO.FileInfo = Nothing
                Dim target As String = String.Format(StringTable.GetString(1223383932), StatusLabels.SecondaryLabel, item.StreamId, StatusLabels.PrimaryLabel)
                If Me.TryGetFile(file, target) Then
                    ' TryGetFile returns True with Nothing when the folder exists but the file
                    ' does not. That counts as a failure and the loop continues. A missing folder
                    ' throws.
                    If file IsNot Nothing Then
                        ' Errors from Delete are not caught here and leave the method.
                        file.Delete()
                    Else
                        t = False
                        Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, String.Format(StringTable.GetString(1223390038), target), String.Empty, String.Empty, String.Empty)
                    End If
                Else
                    Return False
                End If
            Next

            Return t
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Restores the specified backup files.
    ''' </summary>
    ''' <param name="paths">List of the backup files to copy.</param>
    ''' <returns>True when all files are successfully added, otherwise False.</returns>
    Friend Overrides Function LoadItems(ByVal paths As List(Of Tuple(Of RecordKey, String))) As Boolean
        If 0 < paths.Count Then
            Dim t As Boolean = True
            For Each item As Tuple(Of RecordKey, String) In paths
                ' A Guid.Empty stream id gives no name that Load would accept, so the item is
                ' skipped and counted as failed.
                If Not item.Item1.StreamId.Equals(Guid.Empty) Then
                    Dim ex As IO.IOException = Nothing
                    ' The file name uses the same format as the delete overload, so restored files
                    ' can be found again by stream id.
                    FileHelper.TryWriteAllText(item.Item2,
                                               IO.Path.Combine(Me._folderPath,
                                                               String.Format(StringTable.GetString(1223383932), StatusLabels.SecondaryLabel, item.Item1.StreamId, StatusLabels.PrimaryLabel)),
                                               ex)
                    If ex IsNot Nothing Then
                        t = False
                        Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, String.Format(StringTable.GetString(1223389973), item.Item1.StreamId), String.Empty, String.Empty, String.Empty)
                    End If
                Else
                    t = False
                    ' Only the hash code of the content is logged, not the content itself.
                    Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, String.Format(StringTable.GetString(1223390172), item.Item2.GetHashCode.ToString), String.Empty, String.Empty, String.Empty)
                End If
            Next

            Return t
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Add new license to the key.
    ''' </summary>
    ''' <param name="configuration">Configuration value to restore to.</param>
    ''' <param name="key">Key object.</param>
    ''' <returns>Destination key ID of the license.</returns>
    Friend Overrides Function Resolve(ByVal configuration As Item2, ByVal key As KeyInfo) As Integer
        ' The device is described by the key's vendor, model, serial and revision, and is owned by
        ' the configuration's target id. These are the same fields that Load matches on.
        Dim target As New Element(configuration.GetHeader().GetTargetId(), key.Vendor, key.Model, key.Serial, key.Revision, 0)
        Return Me._policy.Allocate(Me, target)
    End Function

    ''' <summary>
    ''' Assign device object to process to the key.
    ''' </summary>
    ''' <param name="configuration">Configuration value to restore to.</param>
    ''' <returns>Device object to process.</returns>
    Friend Overrides Function GetSyncRoot(ByVal configuration As Item2) As Object
        Return Me._syncRoot
    End Function

    ''' <summary>
    ''' Release device object processed to the key.
    ''' </summary>
    ''' <param name="device">Device object to process.</param>
    Friend Overrides Sub ReleaseSyncRoot(ByVal device As Object)
        ' Do nothing.
    End Sub

    ''' <summary>
    ''' Indicates the license object holds the device object.
    ''' </summary>
    ''' <param name="device">Device object to process.</param>
    ''' <returns>This method always returns True.</returns>
    Friend Overrides Function OwnsSyncRoot(ByVal device As Object) As Boolean
        ' Every sync root handed out is this store's single lock object, so ownership is always
        ' claimed.
        Return True
    End Function

    ''' <summary>
    ''' Looks up the specified license file in this container.
    ''' </summary>
    ''' <param name="output">The file found, otherwise Nothing.</param>
    ''' <param name="target">Name of the file.</param>
    ''' <returns>True if the license folder exists.</returns>
    ''' <exception cref="DescriptorException">Thrown when the license folder does not exist.</exception>
    Private Function TryGetFile(ByRef output As IO.FileInfo, ByVal target As String) As Boolean
        ' There are three outcomes. If the file exists, the result is True with the file. If the
        ' folder exists but the file does not, it is logged and the result is True with Nothing.
        ' If the folder is missing, it is logged and DescriptorException is thrown.
        Dim result As New IO.FileInfo(
            IO.Path.Combine(
                Me._folderPath,
                target))

        If result.Exists Then
            output = result
            Return True
        Else
            output = Nothing
            If result.Directory.Exists Then
                Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, String.Format(StringTable.GetString(1223390134), result.FullName), String.Empty, String.Empty, String.Empty)
                Return True
            Else
                Dim text As String = String.Format(StringTable.GetString(1223390098), result.Directory.FullName)
                Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, text, String.Empty, String.Empty, String.Empty)

                Throw New DescriptorException(Me, Me._keySerialNumber, text)
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up all license files matching the pattern in this container.
    ''' </summary>
    ''' <returns>True if the license folder exists.</returns>
    ''' <exception cref="DescriptorException">Thrown when the license folder does not exist.</exception>
    Private Function TryGetFiles(ByRef output() As IO.FileInfo, ByVal target As String, ByVal recursive As Boolean) As Boolean
        ' A missing folder is logged and throws rather than returning False.
        Dim result As New IO.DirectoryInfo(Me._folderPath)
        If result.Exists Then
            If recursive Then
                output = result.GetFiles(target, IO.SearchOption.AllDirectories)
            Else
                output = result.GetFiles(target, IO.SearchOption.TopDirectoryOnly)
            End If

            Return True
        Else
            Dim text As String = String.Format(StringTable.GetString(1223390098), result.FullName)
            Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, Nothing, text, String.Empty, String.Empty, String.Empty)

            Throw New DescriptorException(Me, Me._keySerialNumber, text)
        End If
    End Function

    ''' <summary>
    ''' Check the specified license is present.
    ''' </summary>
    ''' <param name="buffer">String format of the specified license file.</param>
    ''' <param name="configuration">The License object constained in the license file.</param>
    ''' <param name="exception">The exception which is raised in this method.</param>
    ''' <returns>True if the file is present, otherwise False.</returns>
    Friend Function TryReadValue(ByVal buffer As String, ByRef configuration As String, ByRef exception As Exception) As Boolean
        Using x As New LicenseVerifier
            ' Uses the signer set by the last successful Validate.
            If x.TryReadLicense(Me._owner, buffer, configuration, exception) Then
                Return True
            Else
                Me._logger.Log(TuTLogger.Level.Error, TuTLogger.Target.All, 5, exception, StringTable.GetString(1223389760), String.Empty, String.Empty, String.Empty)

                Return False
            End If
        End Using
    End Function

    ''' <summary>
    ''' VerifyEntry sets exactly one of Entry or Failure. Load tests Entry for Nothing to tell the
    ''' two apart.
    ''' </summary>
    Private Structure LoadResult
        Public Entry As EntryRecord
        Public Failure As Tuple(Of Guid, HardwareKind, Byte())
    End Structure
End Class
