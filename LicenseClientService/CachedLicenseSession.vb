' Implements a dongle-backed license descriptor. Initialize exports the client license from the
' repository and builds the name, role, groups, client block and the _owner stream. Load then
' reads the key's scope and key list, pairs them into _entries, fills each record from its
' matching group, and adds one Item2 per usable entry. FindHasp, CheckHaspFunction,
' ReleaseHaspFunction and Resolve all work on those _entries. Initialize must succeed before Load,
' because Load needs _groups and _clientBlock, and the key-list decoding goes through _owner.
Imports System.Collections.Generic
Imports System.Linq
Imports TuTLogger

Friend NotInheritable Class CachedLicenseSession
    Inherits ItemDescriptor

    Private _logger As Logger
    Private _clientPath As String
    Private _clientApi As Int32
    Private _clientBlock As Byte()
    ''' <summary>
    ''' Set to Dongle in the constructor and not reassigned in this class; it names the sub-logger
    ''' and is passed into every packet and BufferData built here.
    ''' </summary>
    Private _licensePriority As HardwareKind
    ''' <summary>
    ''' Starts from the store host's mode and is then kept current by UpdateSystemMode; Load reads
    ''' it to decide whether an entry whose slot is -1 is still accepted.
    ''' </summary>
    Private _systemMode As MachineKind
    Private _clientRole As String
    Private _keyName As String
    Private _groups As List(Of ItemGroup)
    ''' <summary>
    ''' TryAcceptCode sets this True whatever the outcome, and a successful Initialize clears it;
    ''' IsFaulted simply reports it.
    ''' </summary>
    Private _isHaspDone As Boolean
    ''' <summary>
    ''' Stays Nothing until Load reaches its join step; while it is Nothing, FindHasp returns
    ''' Nothing and Resolve returns -3.
    ''' </summary>
    Private _entries As List(Of LicenseEntry)

    Friend Sub New(ByVal log As Logger, ByVal storeHost As IStoreHost,
                   ByVal cApi As Int32)
        _isHaspDone = False
        _clientApi = cApi
        _clientBlock = Nothing
        _clientRole = String.Empty
        _keyName = String.Empty
        ' The mode is read right after subscribing, so later changes come through the handler and
        ' the starting value comes from the host.
        AddHandler storeHost.UpdateSystemModeHandler, AddressOf UpdateSystemMode
        _systemMode = storeHost.SystemMode
        _licensePriority = HardwareKind.Dongle
        _clientPath = String.Format(StringTable.GetString(1223391619), My.Application.Info.DirectoryPath)
        ' The sub-logger name is formatted from _licensePriority, so that field must already be
        ' assigned by this point.
        _logger = log.CreateSubLogger(String.Format(StringTable.GetString(1223391358), _licensePriority.ToString()), 0)

    End Sub

    Friend Overrides Function GetClientInfoObject() As SummaryPacket
        ' The priority appears twice, once as the enum and once as its name; the block is Nothing
        ' until Initialize has succeeded.
        Return New SummaryPacket(_licensePriority, _clientBlock, _licensePriority.ToString())
    End Function

    Friend Overrides Function GetKeyPriority() As HardwareKind
        Return _licensePriority
    End Function

    Friend Overrides Function GetClientBlock() As Byte()
        Return _clientBlock
    End Function

    Friend Overrides Function GetClientMode() As MachineKind
        Return _systemMode
    End Function

    ''' <summary>
    ''' Обновление режима работы клиента
    ''' </summary>
    Private Sub UpdateSystemMode(sender As MachineKind, data As Byte())
        ' The sender argument carries the new mode; the data bytes are ignored.
        _systemMode = sender
    End Sub

    Friend Overrides Function GetClientRole() As String
        Return _clientRole
    End Function

    Friend Overrides Function GetName() As String
        Return _keyName
    End Function

    Friend Function GetFeatureId() As Int32
        Return _clientApi
    End Function

    Friend Function IsFaulted() As Boolean
        Return _isHaspDone
    End Function

    Friend Function TryAcceptCode(ByVal sApi As String) As Boolean
        Dim status As ProtocolConstants.HaspStatus = ProtocolConstants.HaspStatus.StatusOk
        ' Only the status that GetClientSettings writes back decides the result; the settings it
        ' returns are not kept.
        GeneralLicenseRepository.GetClientSettings(sApi, status)
        ' The flag is set before the status is checked, so IsFaulted reports True after both
        ' success and failure.
        _isHaspDone = True
        If status <> 0 Then
            _logger.Log(Level.Error, Target.File, 5, Nothing, StringTable.GetString(1223391302),
                        String.Format(StringTable.GetString(1223391270), status), String.Empty, String.Empty)
            Return False
        Else
            Return True
        End If

    End Function

    Friend Overrides Function Initialize() As Boolean
        Dim cStatus As ProtocolConstants.HaspStatus
        ' Captured before the Try, so every DescriptorException carries the block held before this
        ' call; on the first call that is Nothing.
        Dim clientBin As Byte() = _clientBlock
        Try

            Dim licenseEngine = New ReportLocator
            ' The keeper fetched here is needed for the Export call below; any nonzero status at
            ' either step is logged and thrown.
            Dim bufferKeeper = GeneralLicenseRepository.GetClientKeeper(_clientApi, cStatus)
            If cStatus <> 0 Then
                _logger.Log(Level.Error, Target.File, 5, Nothing, StringTable.GetString(1223391286),
                            String.Format(StringTable.GetString(1223391270), cStatus), String.Empty, String.Empty)
                Throw New DescriptorException(Me, clientBin, String.Format(StringTable.GetString(1223391270), cStatus))
            End If

            Dim clientLicense = licenseEngine.Export(_clientApi, bufferKeeper, cStatus)
            If cStatus <> 0 Then
                _logger.Log(Level.Error, Target.File, 5, Nothing, StringTable.GetString(1223391485),
                            String.Format(StringTable.GetString(1223391270), cStatus), String.Empty, String.Empty)
                Throw New DescriptorException(Me, clientBin, String.Format(StringTable.GetString(1223391270), cStatus))
            End If
            _keyName = clientLicense._name
            Dim encoder = New ValueEncoder(Of ErrorBase)(New SettingsLoader())
            Dim moduleNode = encoder.Encode(clientLicense._modules.ToArray())
            ' The module list is encoded into a node and rendered as text, and that text becomes
            ' the role returned by GetClientRole.
            _clientRole = CellConverter.ToText(moduleNode)
            Dim bufferCreator As New ClientBufferCreator(clientLicense._tags, _clientPath)
            _groups = bufferCreator.GetGroups()
            _clientBlock = bufferCreator.GetClientBlock()
            ' This _owner stream is what BinaryToRecords later uses to create its service client.
            _owner = New DataServiceStream(bufferCreator, bufferCreator.GetKeyName())
            _isHaspDone = False
            ' On the success path the method returns False; failures are reported only as a
            ' DescriptorException.
            Return False

        Catch ex As DescriptorException
            ' Rethrowing here stops the DescriptorExceptions raised above from being wrapped a
            ' second time by the general handler below.
            Throw
        Catch ex As Exception
            ' Any other failure, for example in the encoder or in ClientBufferCreator, is wrapped
            ' together with the block captured at the start.
            Throw New DescriptorException(Me, clientBin, StringTable.GetString(1223391404), ex)
        End Try
    End Function

    Friend Overrides Function Load(ByRef items As List(Of Item2),
                                   ByRef clientLicenses As List(Of Tuple(Of Guid, HardwareKind, Byte()))) _
        As Boolean
        ' Returns False if scope or list reading fails, if the counts differ, or if a group is
        ' missing. Returns True with nothing added when the scope is empty, and otherwise True
        ' when items is non-empty; clientLicenses is not touched.
        Dim keys As RecordInfo()
        Dim entry As LicenseEntry
        Dim group As ItemGroup

        Dim recordSet As RecordSet = Nothing

        ' 1. Получение видимоти защиты
        If Not GetHaspScope(recordSet) Then _
            Return False

        ' GetHaspScope turns EmptyScopeResults into Nothing and True, so a key with no scope
        ' counts as success and yields no items.
        If recordSet Is Nothing Then
            _logger.Log(Level.Info, Target.File, 5, Nothing, StringTable.GetString(1223391389),
                        String.Empty, String.Empty, String.Empty)
            Return True
        End If


        ' 2. Получение списка защит
        keys = Nothing
        If Not GetHaspList(keys) Then _
            Return False

        ' 3. Получение списка инфополей защит для чтения
        _entries = (From rec In recordSet.Records
                    From info In keys
                    Where rec.Id = info.Size
                    Select New LicenseEntry(rec, info)).ToList()

        ' Records and infos are joined on rec.Id = info.Size, and all three counts must be equal.
        ' For example, 3 records and 3 infos where two infos share one Size give more than 3
        ' entries, so Load fails. _entries is already assigned when this check fails.
        If Not (recordSet.Records.Count = keys.Length) Or Not (keys.Length = _entries.Count) _
            Then
            _logger.Log(Level.Error, Target.File, 5, Nothing, StringTable.GetString(1223392126),
                        String.Empty, String.Empty, String.Empty)
            Return False
        End If

        For Each entry In _entries

            For Each record As LicenseRecord In entry._records

                ' 4.0. Синхронизация смонтированного ключа с искомым (из базы)
                group = (From g In _groups
                         Where g.Index = record._number
                         Select g).FirstOrDefault()
                ' A single record with no group of the same Index ends the whole Load; items added
                ' for earlier entries stay in the caller's list even though False is returned.
                If group Is Nothing Then
                    _logger.Log(Level.Error, Target.File, 5, Nothing,
                                String.Format(StringTable.GetString(1223392004), record._number),
                                String.Empty, String.Empty, String.Empty)
                    Return False
                End If

                record._label = group.Name
                record._tag = group.Path
                record._level = group.Settings.Level
                record._owner = group.Settings.Owner

                ' Each spec stores the same Header references the group item holds, and Resolve
                ' depends on that because it matches headers with Is.
                record._specs =
                    group.Items.ConvertAll(
                        Function(x) New FeatureSpec With
                                        {.PrimaryKey = x.PrimaryKey,
                                         .SecondaryKey = x.SecondaryKey,
                                         .TertiaryKey = x.TertiaryKey,
                                         .QuaternaryKey = x.QuaternaryKey,
                                         .Flags = x.Flags})
            Next

            ' _slot is a plain Int32, so it widens to a nullable that has a value and comes back
            ' unchanged; -1 here can only come from the stored Revision.
            Dim slot As Int32 = ValueOrDefault(entry._slot)
            ' An entry with slot -1 is logged and skipped unless the mode is Desktop; on Desktop
            ' it is still built, with slot -1.
            If slot = -1 And Not _systemMode = MachineKind.Desktop Then
                _logger.Log(Level.Error, Target.File, 5, Nothing,
                            String.Format(StringTable.GetString(1223392203), _systemMode),
                            String.Empty, String.Empty, String.Empty)
            Else
                ' 5. Сборка объекта лицензии
                Dim bufferKeeper As New BufferData(_clientBlock, _systemMode, _licensePriority, entry._productCode,
                                                   entry._identifier, entry._name, entry._index, entry._version,
                                                   slot, entry._createdAt, entry._expiresAt, entry._description)
                Dim licenseThread As New StringPair(String.Empty, String.Empty)
                ' Builds one ranked record per record and spec pair; for example, two records with
                ' 3 and 1 specs give 4 ranked records.
                Dim rankedRecords As List(Of RankedRecord) = (From r In entry._records
                                                              From spec In r._specs
                                                              Select BuildRankedRecord(r, spec)).ToList()
                items.Add(New Item2(bufferKeeper, licenseThread, New ItemCollection(Of RankedRecord)(rankedRecords)))
            End If
        Next

        ' The count includes anything the caller put in items beforehand, so a non-empty incoming
        ' list gives True even if this call added nothing.
        If items.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    Friend Overrides Function LoadItems(ByVal currentHasps As List(Of RecordKey)) As Boolean
        ' This overload ignores its argument and only logs a warning before returning False; the
        ' overload below does the same.
        _logger.Log(Level.Warning, Target.File, 5, Nothing, StringTable.GetString(1223391844),
                    String.Empty, String.Empty, String.Empty)
        Return False
    End Function

    Friend Overrides Function LoadItems(ByVal licenseKeysData As List(Of Tuple(Of RecordKey, String))) As Boolean
        _logger.Log(Level.Warning, Target.File, 5, Nothing, StringTable.GetString(1223391807),
                    String.Empty, String.Empty, String.Empty)
        Return False
    End Function

    Friend Overrides Function FindHasp(ByVal currentItem As Item2) As Object
        Dim entry As LicenseEntry
        Dim licStatus As ProtocolConstants.HaspStatus
        Dim hasp As Aladdin.HASP.Hasp
        Dim isFailed As Boolean

        If _entries IsNot Nothing Then

            ' Находим заявленный ключ
            entry = (From hk In _entries
                     Where hk._productCode = currentItem.GetData().GetProductCode()
                     Select hk).FirstOrDefault()

            If entry IsNot Nothing Then

                licStatus = ProtocolConstants.HaspStatus.StatusOk
                ' Only isFailed decides the outcome; licStatus is used just for the log text. The
                ' Hasp returned is the object that CheckHaspFunction and ReleaseHaspFunction take.
                hasp = DongleReader.OpenDongle(_clientApi, entry._featureCode, licStatus, isFailed)

                If Not isFailed Then

                    Return hasp

                Else

                    _logger.Log(Level.Error, Target.File, 5, Nothing,
                                String.Format(StringTable.GetString(1223391985), licStatus),
                                String.Empty, String.Empty, String.Empty)
                    Return Nothing

                End If

            Else
                Return Nothing
            End If

        Else
            Return Nothing
        End If
    End Function

    Friend Overrides Sub ReleaseHaspFunction(ByVal currentHasp As Object)
        Dim cHasp As Aladdin.HASP.Hasp = TryCast(currentHasp, Aladdin.HASP.Hasp)
        ' An argument that is not a Hasp is logged but does not stop the call, so CloseDongle then
        ' receives the Nothing that TryCast produced.
        If Not TypeOf currentHasp Is Aladdin.HASP.Hasp Then
            _logger.Log(Level.Error, Target.File, 5, Nothing, StringTable.GetString(1223391918),
                        String.Empty, String.Empty, String.Empty)
        End If

        Dim cErr As ProtocolConstants.HaspStatus = ProtocolConstants.HaspStatus.StatusOk

        If Not DongleReader.CloseDongle(cHasp, cErr) Then
            _logger.Log(Level.Error, Target.File, 5, Nothing,
                        String.Format(StringTable.GetString(1223390560), cErr),
                        String.Empty, String.Empty, String.Empty)
        End If

    End Sub

    Friend Overrides Function CheckHaspFunction(ByVal currentHasp As Object) As Boolean
        Dim cHasp As Aladdin.HASP.Hasp = TryCast(currentHasp, Aladdin.HASP.Hasp)
        ' As in ReleaseHaspFunction, a wrong type is only logged; the result is whether ReadClock
        ' succeeds on cHasp.
        If Not TypeOf currentHasp Is Aladdin.HASP.Hasp Then
            _logger.Log(Level.Error, Target.File, 5, Nothing, StringTable.GetString(1223390558),
                        String.Empty, String.Empty, String.Empty)
        End If

        Dim cErr As ProtocolConstants.HaspStatus = ProtocolConstants.HaspStatus.StatusOk
        Dim cRes = DongleReader.ReadClock(cHasp, cErr)

        If Not cRes Then
            _logger.Log(Level.Error, Target.File, 5, Nothing,
                        String.Format(StringTable.GetString(1223390701), cErr),
                        String.Empty, String.Empty, String.Empty)
        End If

        Return cRes
    End Function

    Friend Overrides Function Resolve(ByVal currentItem As Item2,
                                      ByVal keys As HeaderSet) As Int32
        Dim sStatus As ProtocolConstants.HaspStatus
        Dim nRes As Int32
        Dim isFeatureFailed As Boolean
        Dim isCounterFailed As Boolean

        ' Result codes: -3 means Load has not built entries, -4 means no entry, record and spec
        ' match, -5 means the feature check failed, 0 means the counter read failed, and anything
        ' else is the counter difference.
        If _entries IsNot Nothing Then

            ' Находим заявленный ключ
            Dim h = (From entry In _entries
                     From record In entry._records
                     From spec In record._specs
                     Where entry._productCode = currentItem.GetData().GetProductCode() _
                         And spec.PrimaryKey Is keys.First _
                         And spec.SecondaryKey Is keys.Second _
                         And spec.TertiaryKey Is keys.Third _
                         And spec.QuaternaryKey Is keys.Fourth
                     Select entry, record, spec).FirstOrDefault()

            If h IsNot Nothing Then

                sStatus = ProtocolConstants.HaspStatus.StatusOk
                ' The feature is checked before its counter is read, and sStatus is reused by both
                ' calls; each step is judged only by its own failure flag.
                DongleReader.CheckFeature(_clientApi, h.entry._featureCode, h.record._number, sStatus,
                                          isFeatureFailed)
                If Not isFeatureFailed Then
                    nRes = DongleReader.ReadCounterDifference(_clientApi, h.entry._featureCode,
                                                              h.record._number, sStatus,
                                                              isCounterFailed)
                    If Not isCounterFailed Then
                        Return nRes
                    Else
                        _logger.Log(Level.Error, Target.File, 5, Nothing,
                                    String.Format(StringTable.GetString(1223390656), sStatus),
                                    String.Empty, String.Empty, String.Empty)
                        ' A counter difference that is really 0 is returned through the line above
                        ' and cannot be told apart from this failure value.
                        Return 0
                    End If
                Else
                    _logger.Log(Level.Error, Target.File, 5, Nothing,
                                String.Format(StringTable.GetString(1223390641), sStatus),
                                String.Empty, String.Empty, String.Empty)
                    Return -5
                End If

            Else
                Return -4
            End If
        Else
            Return -3
        End If
    End Function

    ''' <summary>
    ''' Получение скоупа
    ''' </summary>
    Private Function GetHaspScope(ByRef zScope As RecordSet) As Boolean

        Dim cResult As ProtocolConstants.HaspStatus = Nothing
        Dim sResult As String = Nothing
        ' ReadDongleData writes the status and a text; on EmptyScopeResults the scope is forced to
        ' Nothing whatever the reader returned.
        zScope = DongleReader.ReadDongleData(_clientApi, cResult, sResult)

        If cResult = 0 Then
            Return True
        ElseIf cResult = ProtocolConstants.HaspStatus.EmptyScopeResults Then
            zScope = Nothing
            Return True
        End If

        _logger.Log(Level.Error, Target.File, 5, Nothing,
                    String.Format(StringTable.GetString(1223390332), cResult, sResult),
                    String.Empty, String.Empty, String.Empty)
        Return False

    End Function

    ''' <summary>
    ''' Получение списка ключей
    ''' </summary>
    Private Function GetHaspList(ByRef mKey As RecordInfo()) As Boolean

        Dim cResult As ProtocolConstants.HaspStatus
        ' A nonzero status is logged and gives False. Any exception thrown while decoding the
        ' bytes, including a service error raised in BinaryToRecords, is also logged and turned
        ' into False.
        Dim cBinary = DongleReader.ReadDongleBytes(_clientApi, cResult)

        If cResult <> 0 Then

            _logger.Log(Level.Error, Target.File, 5, Nothing,
                        String.Format(StringTable.GetString(1223390241), cResult),
                        String.Empty, String.Empty, String.Empty)
            Return False

        End If

        Try

            mKey = BinaryToRecords(cBinary)
            Return True

        Catch ex As Exception

            _logger.Log(Level.Error, Target.File, 5, ex, StringTable.GetString(1223390446),
                        String.Empty, String.Empty, String.Empty)
            Return False

        End Try

    End Function

    Private Function BinaryToRecords(ByVal cBin As Byte()) As RecordInfo()

        ' Layout: the first 4 bytes hold a length in BitConverter's platform byte order, followed
        ' by that many payload bytes. For example, a length of 10 copies bytes 4 to 13, and
        ' anything after them is ignored. Input that is too short makes Array.Copy throw.
        Dim seatBin As Byte() = New Byte(3) {}
        Array.Copy(cBin, 0, seatBin, 0, 4)
        Dim haspInfoLen As Int32 = BitConverter.ToInt32(seatBin, 0)
        Dim keyBin As Byte() = New Byte(haspInfoLen - 1) {}
        Array.Copy(cBin, 4, keyBin, 0, haspInfoLen)

        Dim keyText = ConfigProvider.Decode(keyBin)
        Dim licenseError As LicenseException = Nothing

        ' _owner is set by Initialize; if Initialize has not succeeded, this call fails and
        ' GetHaspList catches the exception.
        Using serviceClient As SignedPayload = _owner.CreateClient()
            Dim xmlKey As String = serviceClient.GetKeysByFilter(keyText, licenseError)
            If Not licenseError Is Nothing Then
                ' The service reports its error through an out parameter; throwing it sends
                ' control to GetHaspList's catch, which logs it and returns False.
                Throw licenseError
            End If

            Dim decoder = New ValueEncoder(Of RecordInfo)(New RecordLoader())
            Return decoder.Decode(TreeParser.ParseText(xmlKey))

        End Using

    End Function

    Private Function BuildRankedRecord(ByVal record As LicenseRecord, ByVal spec As FeatureSpec) As RankedRecord
        ' Worked example: start 10 and end 3 make endCount 7. If both are missing, both stay -1.
        ' Start 10 with end missing makes endCount 0, while startCount is always passed on
        ' unchanged.
        Dim startCount As Int32 = ValueOrDefault(record._startCount)
        Dim endCount As Int32 = ValueOrDefault(record._endCount)
        If endCount >= 0 And startCount >= 0 Then
            endCount = startCount - endCount
        ElseIf Not (endCount < 0 And startCount < 0) Then
            endCount = 0
        End If
        Return New RankedRecord(New HeaderSet(spec.PrimaryKey, spec.SecondaryKey, spec.TertiaryKey, spec.QuaternaryKey),
                                record._expiry.Value, spec.Flags, startCount, endCount)
    End Function

    ''' <summary>
    ''' Missing values become -1, which BuildRankedRecord treats as absent.
    ''' </summary>
    Private Function ValueOrDefault(ByVal value As Int32?) As Int32
        If value.HasValue Then
            Return value.Value
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Holds the four headers and flags copied from one group item; Resolve needs all four to match
    ''' by reference.
    ''' </summary>
    Private NotInheritable Class FeatureSpec
        Friend PrimaryKey As Header
        Friend SecondaryKey As Header
        Friend TertiaryKey As Header
        Friend QuaternaryKey As Header
        Friend Flags As Int32
    End Class

    ''' <summary>
    ''' Класс лицензии клиента
    ''' </summary>
    Private NotInheritable Class LicenseEntry
        Friend _index As Int32
        Friend _featureCode As Int32
        Friend _name As String
        Friend _version As Int32
        Friend _productCode As Int32
        Friend _identifier As Guid
        Friend _createdAt As Date
        Friend _expiresAt As Date
        Friend _slot As Int32
        Friend _description As String
        Friend _records As List(Of LicenseRecord)

        ''' <summary>
        ''' Built from one scope record and the key info joined to it. _featureCode comes from
        ''' info.Size, the join key, and is later used to open the dongle and check features;
        ''' _createdAt comes from the record and the other fields from the info.
        ''' </summary>
        Public Sub New(ByVal record As RecordSet.Record, ByVal info As RecordInfo)
            _index = info.Index
            _featureCode = info.Size
            _name = info.Name
            _version = info.Flags
            _productCode = info.Kind
            _identifier = info.Token
            _expiresAt = info.Timestamp
            _createdAt = record.Timestamp
            _slot = info.Revision
            _description = info.Label
            _records = record.Entries.ConvertAll(
                Function(x) New LicenseRecord With
                                {._number = x.Number,
                                 ._expiry = x.OptionalDate,
                                 ._startCount = x.OptionalStart,
                                 ._endCount = x.OptionalEnd})
        End Sub
    End Class

    ''' <summary>
    ''' Поле лицензии клиента
    ''' </summary>
    Private NotInheritable Class LicenseRecord
        ''' <summary>
        ''' _number links the record to a group's Index. The label, tag, level, owner and specs are
        ''' Nothing or zero until Load copies them from that group.
        ''' </summary>
        Friend _number As Int32
        Friend _label As String
        Friend _tag As String
        Friend _level As Int32
        Friend _owner As String
        Friend _expiry As Date?
        ''' <summary>
        ''' Nullable counts: when either one is missing, BuildRankedRecord falls back to -1 or 0 as
        ''' traced there.
        ''' </summary>
        Friend _startCount As Int32?
        Friend _endCount As Int32?
        Friend _specs As List(Of FeatureSpec)
    End Class

End Class
