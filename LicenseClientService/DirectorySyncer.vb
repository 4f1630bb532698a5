' Builds a store from an existing directory: it passes the parameters, the directory and one of
' two inherited parameter sets to zt, then branches on the Status of the returned FileEntry. Four
' statuses each run an Apply routine that sets m_State and appends to m_Log, while an err status
' raises a LicenseException that carries the entry's error. m_Directory and the inherited
' Certificate are assigned only by ApplyOriginal and by a successful ApplyTolerated. GetOutputPath
' uses m_Directory, so it depends on one of those paths having run.
Imports System.IO
Imports System.Text

Friend NotInheritable Class DirectorySyncer
    Inherits StoreBase

    Private m_Directory As DirectoryInfo
    Private m_State As SyncState
    Private m_Log As StringBuilder

    Friend Sub New(ByVal parameters As String(), ByVal directoryPath As String, ByVal usePrimary As Boolean)
        Me.m_Log = New StringBuilder()
        Dim folder As New DirectoryInfo(directoryPath)
        ' Every branch inside returns or throws, so the FileNotFoundError at the end is reached
        ' only when the directory does not exist.
        If folder.Exists Then
            Dim parameterSet As KeyParams
            ' usePrimary selects the inherited PrimaryParams; otherwise SecondaryParams is used.
            If usePrimary Then
                parameterSet = PrimaryParams
            Else
                parameterSet = SecondaryParams
            End If
            Dim entry As FileEntry = zt(parameters, folder, parameterSet)
            Select Case entry.Status
                Case FileEntry.FileStatus.original
                    Me.ApplyOriginal(entry, parameters)
                    Me.m_Log.AppendLine(String.Format(StringTable.axx(1223386087), entry.Status))
                    Return
                Case FileEntry.FileStatus.tolerated
                    Me.ApplyTolerated(entry, parameters)
                    Me.m_Log.AppendLine(String.Format(StringTable.axx(1223386087), entry.Status))
                    Return
                Case FileEntry.FileStatus.newTolerated
                    Me.ApplyNewTolerated(entry, parameters)
                    Me.m_Log.AppendLine(String.Format(StringTable.axx(1223386087), entry.Status))
                    Return
                ' The unknown status passes no entry data, so m_Directory stays Nothing.
                Case FileEntry.FileStatus.unknown
                    Me.ApplyUnknown(parameters)
                    Me.m_Log.AppendLine(String.Format(StringTable.axx(1223386087), entry.Status))
                    Return
                Case FileEntry.FileStatus.err
                    Throw New LicenseException(StringTable.axx(1223386096), entry.Error)
                ' Any other status returns with m_State unassigned and nothing logged.
                Case Else
                    Return
            End Select
        End If
        Throw New FileNotFoundError(String.Format(StringTable.axx(1223386017), directoryPath))
    End Sub

    Friend Function GetState() As SyncState
        Return Me.m_State
    End Function

    Friend Function GetLog() As String
        Return Me.m_Log.ToString()
    End Function

    ''' <summary>
    ''' Returns outputPath only when the zs call yields 0; any nonzero ErrorFlags gives Nothing. The
    ''' call uses m_Directory, which is Nothing after the unknown path.
    ''' </summary>
    Friend Function GetOutputPath() As String
        Dim outputPath As String = Nothing
        Dim result As ErrorFlags = zs(Me.m_Directory, bug(), outputPath)
        If result = 0 Then
            Return outputPath
        Else
            Return Nothing
        End If
    End Function

    Private Sub ApplyOriginal(ByVal entry As FileEntry, ByVal parameters As String())
        Me.m_State = SyncState.original
        Me.m_Directory = entry.Directory
        Certificate = entry.Signer
        bzf(parameters)
        Me.m_Log.AppendLine(StringTable.axx(1223386006))
    End Sub

    ''' <summary>
    ''' Runs the tolerated path first. Only if that succeeds does it make a further zs call with the
    ''' entry's directory, hash and file name, and it logs the resulting ErrorFlags whether or not
    ''' that call returns 0.
    ''' </summary>
    Private Sub ApplyNewTolerated(ByVal entry As FileEntry, ByVal parameters As String())
        If Me.ApplyTolerated(entry, parameters) Then
            Dim result As ErrorFlags = zs(entry.Directory, entry.Hash, entry.FileName)
            If result = 0 Then
                Me.m_Log.AppendLine(String.Format(StringTable.axx(1223385697), result))
                Return
            End If
            Me.m_Log.AppendLine(String.Format(StringTable.axx(1223385646), result))
            Return
        End If
        ' Reached when ApplyTolerated returned False. By then it has already run ApplyUnknown, so
        ' m_State is unknown.
        Me.m_Log.AppendLine(StringTable.axx(1223385620))
    End Sub

    Private Function ApplyTolerated(ByVal entry As FileEntry, ByVal parameters As String()) As Boolean
        ' A result of 0 accepts the entry. Any other result falls back to ApplyUnknown, so a
        ' rejected tolerated entry ends in the unknown state instead of throwing.
        Dim result As ErrorFlags = zs(entry.Directory, buh(entry.FileName), entry.Signer)
        If result = 0 Then
            Me.m_State = SyncState.tolerated
            Me.m_Directory = entry.Directory
            Certificate = entry.Signer
            zs(entry.FileName)
            Me.m_Log.AppendLine(String.Format(StringTable.axx(1223385802), result))
            Return True
        Else
            Me.ApplyUnknown(parameters)
            Me.m_Log.AppendLine(String.Format(StringTable.axx(1223385771), result))
            Return False
        End If
    End Function

    ''' <summary>
    ''' Leaves m_Directory untouched and applies only the parameters.
    ''' </summary>
    Private Sub ApplyUnknown(ByVal parameters As String())
        bzf(parameters)
        Me.m_State = SyncState.unknown
        Me.m_Log.AppendLine(StringTable.axx(1223385733))
    End Sub
End Class
