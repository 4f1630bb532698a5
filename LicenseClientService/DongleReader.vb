' Reads license data from HASP dongles through the Aladdin.HASP API. ReadDongleData and
' ReadCounterDifference parse the XML that Hasp.GetInfo returns, ReadDongleBytes fetches a raw
' 4000-byte block, and the session methods log in to single features. Every method reports the
' outcome through a ByRef status, so callers must inspect status, not only the return value. A
' Hasp from OpenDongle stays logged in until it is passed to CloseDongle, while CheckFeature logs
' in and out by itself. Feature numbers come from ProtocolConstants: MaxPayloadLength for the
' session and timestamp feature, and offsets of HalfPayloadLength for range and counter features.
Imports Aladdin.HASP

Friend NotInheritable Class DongleReader
    Inherits md

    'Format used when querying the dongle information
    Private Shared InfoFormat As String = StringTable.axx(1223386977)

#Region " Dongle data "
    ''' <summary>
    ''' Builds one RecordSet.Record per product element, holding date and range entries keyed by
    ''' feature number plus a Timestamp. Any malformed feature returns Nothing with status
    ''' InvalidXML and a formatted errorMessage, discarding records already built. On a GetInfo
    ''' failure the API status is returned as is.
    ''' </summary>
    Friend Shared Function ReadDongleData(ByVal dongleIndex As Integer,
                                          ByRef status As ProtocolConstants.HaspStatus,
                                          ByRef errorMessage As String) As RecordSet
        Dim featureNumber As Integer
        Dim entryType As String

        Dim scope As String = ProtocolConstants.bge(dongleIndex)
        Dim info As String = Nothing
        status = Hasp.GetInfo(scope, InfoFormat, ProtocolConstants.ProfileKey, info)
        If status <> 0 Then
            Return Nothing
        End If

        Try
            Dim result As New RecordSet
            ' Initialised here so that info with no product elements yields an empty, non-null
            ' list.
            result.Records = New List(Of RecordSet.Record)

            Dim productElements = From element In XElement.Parse(info).Descendants(XName.Get(StringTable.axx(1223387034), String.Empty))
                                  Select element

            For Each productElement As XElement In productElements
                Dim record As New RecordSet.Record With {.Entries = New List(Of RecordSet.Entry)}
                ' Value is the text of the first matching child; CInt raises InvalidCastException
                ' on non-numeric text, which the handler below maps to InvalidCast_DongleInfo.
                Dim recordId As Integer = CInt(productElement.Elements(XName.Get(StringTable.axx(1223386560), String.Empty)).Value)
                record.Id = recordId

                Dim featureElements As IEnumerable(Of XElement) = productElement.Elements(XName.Get(StringTable.axx(1223386273), String.Empty))
                For Each featureElement As XElement In featureElements
                    featureNumber = CInt(featureElement.Elements(XName.Get(StringTable.axx(1223386560), String.Empty)).Value)
                    entryType = featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386728), String.Empty)).Value

                    ' Feature MaxPayloadLength never becomes an entry: it must be date-typed and
                    ' supplies the record's Timestamp, and any other type for it rejects the data.
                    If featureNumber = ProtocolConstants.MaxPayloadLength Then
                        If entryType = StringTable.axx(1223386747) Then
                            record.Timestamp = ProtocolConstants.cdg(CInt(featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386692), String.Empty)).Value))
                            Continue For
                        End If
                        status = ProtocolConstants.HaspStatus.InvalidXML
                        errorMessage = String.Format(StringTable.axx(1223386715), recordId)
                        Return Nothing
                    End If

                    ' Date-typed features get OptionalDate and range-typed features get
                    ' OptionalStart and OptionalEnd; any third type rejects the data.
                    If entryType = StringTable.axx(1223386747) Then
                        Dim dateEntry As New RecordSet.Entry
                        dateEntry.Number = featureNumber
                        dateEntry.OptionalDate = ProtocolConstants.cdg(CInt(featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386692), String.Empty)).Value))
                        record.Entries.Add(dateEntry)
                    ElseIf entryType = StringTable.axx(1223386634) Then
                        Dim rangeEntry As New RecordSet.Entry
                        rangeEntry.Number = featureNumber
                        rangeEntry.OptionalStart = CInt(featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386245), String.Empty)).Value)
                        rangeEntry.OptionalEnd = CInt(featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386263), String.Empty)).Value)
                        record.Entries.Add(rangeEntry)
                    Else
                        status = ProtocolConstants.HaspStatus.InvalidXML
                        errorMessage = String.Format(StringTable.axx(1223386651), featureNumber, entryType)
                        Return Nothing
                    End If
                Next

                'Merge the range entries into their date entries
                Dim linkedEntries = (From baseEntry In record.Entries, linkedEntry In record.Entries
                                     Where linkedEntry.OptionalStart.HasValue And linkedEntry.Number - ProtocolConstants.HalfPayloadLength = baseEntry.Number
                                     Select baseEntry, linkedEntry).ToArray()

                ' The pairs were materialised with ToArray because this loop removes items from
                ' record.Entries, and changing a list that a live query is still enumerating would
                ' throw. A range entry numbered N + HalfPayloadLength folds into entry N, which
                ' gains its start and end while the range entry is removed. A range entry with no
                ' entry N stays in the list unchanged.
                For Each link In linkedEntries
                    ' The partner must carry a date, so if entry N is itself a range entry, the
                    ' data is rejected.
                    If Not link.baseEntry.OptionalDate.HasValue Then
                        status = ProtocolConstants.HaspStatus.InvalidXML
                        errorMessage = String.Format(StringTable.axx(1223386826), link.linkedEntry.Number)
                        Return Nothing
                    End If
                    With link.baseEntry
                        .OptionalStart = link.linkedEntry.OptionalStart
                        .OptionalEnd = link.linkedEntry.OptionalEnd
                    End With
                    record.Entries.Remove(link.linkedEntry)
                Next

                ' A Timestamp still at Date.MinValue, as when no MaxPayloadLength feature set it,
                ' rejects the product.
                If record.Timestamp <> Date.MinValue Then
                    result.Records.Add(record)
                Else
                    status = ProtocolConstants.HaspStatus.InvalidXML
                    errorMessage = String.Format(StringTable.axx(1223386807), recordId)
                    Return Nothing
                End If
            Next

            Return result
        Catch ex As InvalidCastException
            status = ProtocolConstants.HaspStatus.InvalidCast_DongleInfo
            Return Nothing
        Catch ex As Exception
            status = ProtocolConstants.HaspStatus.UnknownEx_DongleInfo
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Passes a 4000-element buffer (upper bound 3999) to md.bbo and returns it when that call
    ''' returns True. A buffer that is still all zeros counts as no data and gives BytesAreEmpty. A
    ''' False result returns Nothing with whatever status bbo set.
    ''' </summary>
    Friend Shared Function ReadDongleBytes(ByVal dongleIndex As Integer,
                                           ByRef status As ProtocolConstants.HaspStatus) As Byte()
        Dim buffer(3999) As Byte
        If md.bbo(dongleIndex, True, buffer, status) Then
            If buffer.All(Function(value) value = 0) Then
                status = ProtocolConstants.HaspStatus.BytesAreEmpty
                Return Nothing
            End If
            Return buffer
        End If
        Return Nothing
    End Function
#End Region

#Region " Dongle session "
    ''' <summary>
    ''' Logs in to feature MaxPayloadLength in the scope from bge(dongleIndex, featureIndex) and
    ''' returns the open Hasp. TooManyUsers returns Nothing with isFault False, separating a busy
    ''' dongle from a fault; every other non-zero status sets isFault.
    ''' </summary>
    Friend Shared Function OpenDongle(ByVal dongleIndex As Integer,
                                      ByVal featureIndex As Integer,
                                      ByRef status As ProtocolConstants.HaspStatus,
                                      ByRef isFault As Boolean) As Hasp
        isFault = False
        Dim dongle As New Hasp(HaspFeature.FromFeature(ProtocolConstants.MaxPayloadLength))
        status = dongle.Login(ProtocolConstants.ProfileKey, ProtocolConstants.bge(dongleIndex, featureIndex))
        If status = 0 Then
            Return dongle
        ElseIf status = ProtocolConstants.HaspStatus.TooManyUsers Then
            Return Nothing
        Else
            isFault = True
            Return Nothing
        End If
    End Function

    Friend Shared Function CloseDongle(ByVal dongle As Hasp,
                                       ByRef status As ProtocolConstants.HaspStatus) As Boolean
        status = dongle.Logout()
        Return status = ProtocolConstants.HaspStatus.StatusOk
    End Function

    ''' <summary>
    ''' The clock value is discarded; only whether GetRtc succeeded is returned.
    ''' </summary>
    Friend Shared Function ReadClock(ByVal dongle As Hasp,
                                     ByRef status As ProtocolConstants.HaspStatus) As Boolean
        Dim clock As Date
        status = dongle.GetRtc(clock)
        Return status = ProtocolConstants.HaspStatus.StatusOk
    End Function

    ''' <summary>
    ''' Tests feature featureOffset + HalfPayloadLength by logging in and straight out again. A
    ''' successful login returns True even when the logout fails, which only sets isFault.
    ''' FeatureExpired returns False without a fault; any other status returns False with isFault
    ''' set.
    ''' </summary>
    Friend Shared Function CheckFeature(ByVal dongleIndex As Integer,
                                        ByVal featureIndex As Integer,
                                        ByVal featureOffset As Integer,
                                        ByRef status As ProtocolConstants.HaspStatus,
                                        ByRef isFault As Boolean) As Boolean
        isFault = False
        Dim dongle As New Hasp(HaspFeature.FromFeature(featureOffset + ProtocolConstants.HalfPayloadLength))
        status = dongle.Login(ProtocolConstants.ProfileKey, ProtocolConstants.bge(dongleIndex, featureIndex))
        If status = 0 Then
            status = dongle.Logout()
            If status <> 0 Then
                isFault = True
            End If
            Return True
        ElseIf status = ProtocolConstants.HaspStatus.FeatureExpired Then
            Return False
        Else
            isFault = True
            Return False
        End If
    End Function
#End Region

#Region " Counters "
    ''' <summary>
    ''' Returns start minus end of feature counterOffset + HalfPayloadLength in the product whose id
    ''' is counterIndex; start 100 and end 40 give 60. Ids are compared as text against the
    ''' integers' ToString, and the first match wins. Failures return -1, except a GetInfo failure,
    ''' which returns 0. A real difference can also be 0 or -1, so callers must read status, which
    ''' keeps GetInfo's success value when a difference is returned.
    ''' </summary>
    Friend Shared Function ReadCounterDifference(ByVal dongleIndex As Integer,
                                                 ByVal counterIndex As Integer,
                                                 ByVal counterOffset As Integer,
                                                 ByRef status As ProtocolConstants.HaspStatus,
                                                 ByRef isFault As Boolean) As Integer
        Dim scope As String = ProtocolConstants.bge(dongleIndex)
        Dim info As String = Nothing
        status = Hasp.GetInfo(scope, InfoFormat, ProtocolConstants.ProfileKey, info)
        If status <> 0 Then
            Return 0
        End If

        Try
            Dim counter = (From productElement In XElement.Parse(info).Descendants(XName.Get(StringTable.axx(1223387034), String.Empty)),
                                featureElement In productElement.Elements(XName.Get(StringTable.axx(1223386273), String.Empty))
                           Where productElement.Elements(XName.Get(StringTable.axx(1223386560), String.Empty)).Value = counterIndex.ToString() And
                                 featureElement.Elements(XName.Get(StringTable.axx(1223386560), String.Empty)).Value = (counterOffset + ProtocolConstants.HalfPayloadLength).ToString()
                           Select StartValue = featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386245), String.Empty)).Value,
                                  EndValue = featureElement.Elements(XName.Get(StringTable.axx(1223386295), String.Empty)).Elements(XName.Get(StringTable.axx(1223386263), String.Empty)).Value).FirstOrDefault()

            If counter IsNot Nothing Then
                Dim startCount, endCount As Integer
                ' And rather than AndAlso means both values are parsed; either one failing reports
                ' InvalidCast_DongleInfo.
                If Integer.TryParse(counter.StartValue, startCount) And Integer.TryParse(counter.EndValue, endCount) Then
                    Return startCount - endCount
                End If
                status = ProtocolConstants.HaspStatus.InvalidCast_DongleInfo
                Return -1
            End If

            status = ProtocolConstants.HaspStatus.CounterNotFound
            Return -1
        Catch ex As InvalidCastException
            status = ProtocolConstants.HaspStatus.InvalidCast_DongleInfo
            Return -1
        Catch ex As Exception
            status = ProtocolConstants.HaspStatus.UnknownEx_DongleInfo
            Return -1
        End Try
    End Function
#End Region

End Class
