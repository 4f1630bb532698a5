' Periodically trims the application's log folder from an override of a base-class step, recording
' in afh.bxw the day of the last successful cleanup. A cleanup is due once afh.bxv days have
' passed since that day, and it keeps the afh.bxu newest files by creation time.
Imports DalleZaLogger

Friend NotInheritable Class LogCleaner
    Inherits rd

    Friend Sub New(ByVal logger As Logger, ByVal config As LicenseClient.Core.LicenseClientConfig)
        MyBase.New(StringTable.axx(1223366097), logger, config, config.bxd(), config.bxe())
        Me.bzv()
    End Sub

    Friend Sub Execute()
        Me.afm()
    End Sub

    Protected Overrides Sub __n6d1a2c807e59ee200694a585()
    End Sub

    Protected Overrides Sub __naeb4680fbf8786628501af56()
    End Sub

    Protected Overrides Sub __nee9577843587f1b07034f6c9()
        MyBase.__nee9577843587f1b07034f6c9()

        Dim nextCleanup As Date = Me.afh.bxw.AddDays(Me.afh.bxv)
        Dim today As Date = Date.Today
        ' bxw advances only when deletion succeeds, so a missing folder or a caught failure leaves
        ' the cleanup due again on the next pass.
        If nextCleanup <= today AndAlso Me.DeleteOldLogFiles() Then
            Me.afh.bxw = Date.Today
        End If
    End Sub

    'Keeps only the newest log files
    Private Function DeleteOldLogFiles() As Boolean
        Try
            Dim logPath As String = IO.Path.Combine(My.Application.Info.DirectoryPath, StringTable.axx(1223367970), StringTable.axx(1223366072), StringTable.axx(1223367970))
            Dim logDirectory As New IO.DirectoryInfo(logPath)
            If Not logDirectory.Exists Then
                Return False
            End If

            Dim logFiles As IO.FileInfo() = logDirectory.GetFiles(StringTable.axx(1223366066))
            If logFiles.Length <= Me.afh.bxu Then
                Return True
            End If

            ' Negating the comparison sorts newest first; with bxu at 5 and 8 files, indices 5 to
            ' 7, the three oldest, are deleted.
            Array.Sort(logFiles, Function(firstFile As IO.FileInfo, secondFile As IO.FileInfo) -firstFile.CreationTimeUtc.CompareTo(secondFile.CreationTimeUtc))

            For index As Integer = Me.afh.bxu To logFiles.Length - 1
                logFiles(index).Delete()
            Next

            Return True
        Catch ex As Exception
            ' Files deleted before the exception stay deleted, yet the result is False, so the
            ' whole cleanup runs again next time.
            Me.afl().Log(Level.Error, Target.File, 0, ex, String.Format(StringTable.axx(1223366022), ex.Message), String.Empty, String.Empty, String.Empty)
            Return False
        End Try
    End Function

End Class
