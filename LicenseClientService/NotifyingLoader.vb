''' <summary>
''' Loads one ListRecord's PageData through a license request. LoadPage writes the record to text,
''' passes it in a LicenseRequest to LicenseValidator.TryValidate and parses the response; a refused
''' call, a null parse result or an exception while parsing sets failed and returns Nothing, and
''' each path is logged. ForwardKey and PassThroughData hand their input back unchanged. The
''' constructor sets CompletedAction to Deliver. Deliver first logs the task's outcome through
''' ValidateResult, which checks AbortMode, then LastException, then IsFailed and stops at the first
''' that applies. It then invokes the caller's callback when one was given.
''' </summary>
Friend NotInheritable Class NotifyingLoader(Of TTask As AbortableTask(Of PageData))
    Inherits LoaderBase(Of ListRecord, ListRecord, PageData, PageData, TTask)

    Protected Logger As TuTLogger.Logger
    Protected Callback As Action(Of TTask)

    Friend Sub New(record As ListRecord, task As TTask, onCompleted As Action(Of TTask), queue As AsyncWorkQueue, id As Integer, parentLogger As TuTLogger.Logger)
        MyBase.New(record, task, Nothing, queue, id)
        Logger = parentLogger
        Callback = onCompleted
        CompletedAction = New Action(Of TTask)(AddressOf Deliver)
    End Sub

    Protected Overrides Function ForwardKey(record As ListRecord, ByRef failed As Boolean) As ListRecord
        Return record
    End Function

    Protected Overrides Function LoadPage(record As ListRecord, ByRef failed As Boolean) As PageData
        Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 4, Nothing, StringTable.GetString(1223384069), String.Empty, String.Empty, String.Empty)
        Dim request As String = SerializeKey(record)
        Dim validator As New LicenseValidator(Logger)
        Dim response As String = Nothing
        If Not validator.TryValidate(response, New LicenseRequest(request, 2)) Then
            failed = True
            Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 4, Nothing, StringTable.GetString(1223384297), String.Empty, String.Empty, String.Empty)
            Return Nothing
        End If
        Try
            Dim page As PageData = DeserializeData(response)
            If page Is Nothing Then
                failed = True
                Logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.EventLog, 2, Nothing, StringTable.GetString(1223378381), String.Empty, String.Empty, String.Empty)
                Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 4, Nothing, StringTable.GetString(1223384297), String.Empty, String.Empty, String.Empty)
                Return Nothing
            End If
            Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 4, Nothing, StringTable.GetString(1223384281), String.Empty, String.Empty, String.Empty)
            Return page
        Catch ex As Exception
            failed = True
            Logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.EventLog, 2, ex, StringTable.GetString(1223384430), String.Empty, String.Empty, String.Empty)
            Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 4, Nothing, StringTable.GetString(1223384253), String.Empty, String.Empty, String.Empty)
            Return Nothing
        End Try
    End Function

    Friend Sub ValidateResult(task As TTask)
        Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 5, Nothing, StringTable.GetString(1223384937), String.Empty, String.Empty, String.Empty)
        If task.AbortMode <> 0 Then
            Logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.File, 5, Nothing, String.Format(StringTable.GetString(1223384902), task.AbortMode), String.Empty, String.Empty, String.Empty)
            Return
        End If
        If task.LastException IsNot Nothing Then
            Logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.File, 5, task.LastException, StringTable.GetString(1223384862), String.Empty, String.Empty, String.Empty)
            Return
        End If
        If task.IsFailed Then
            Logger.Log(TuTLogger.Level.Warning, TuTLogger.Target.File, 5, Nothing, StringTable.GetString(1223385042), String.Empty, String.Empty, String.Empty)
            Return
        End If
        Logger.Log(TuTLogger.Level.Debug, TuTLogger.Target.File, 5, Nothing, StringTable.GetString(1223384977), String.Empty, String.Empty, String.Empty)
    End Sub

    Protected Sub Deliver(task As TTask)
        ValidateResult(task)
        If Callback IsNot Nothing Then
            Callback.Invoke(task)
        End If
    End Sub

    Protected Overrides Function PassThroughData(data As PageData, ByRef failed As Boolean) As PageData
        Return data
    End Function

    Friend Function SerializeKey(record As ListRecord) As String
        Dim writer As New RowWriterWithList()
        Return CellConverter.ToText(writer.Serialize(record))
    End Function

    Friend Function DeserializeData(text As String) As PageData
        Dim serializer As New StatusSerializer()
        Return serializer.Deserialize(TreeParser.ParseText(text))
    End Function

End Class
