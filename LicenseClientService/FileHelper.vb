' Wraps file writing, reading and deleting so that the caught failures come back through a ByRef
' IOException and a False or Nothing result instead of being thrown. Each wrapped error puts the
' path in its message and keeps the original exception as its inner exception. ioError is assigned
' only on failure.
Imports System.IO
Imports System.Security

Friend Module FileHelper

    ''' <summary>
    ''' Creates the parent directory when it is missing, then creates or overwrites the file. Only
    ''' IOException is caught here.
    ''' </summary>
    Friend Function TryWriteAllText(ByVal text As String, ByVal filePath As String, ByRef ioError As IOException) As Boolean
        Try
            Dim file As New FileInfo(filePath)
            If Not file.Directory.Exists Then
                file.Directory.Create()
            End If
            Using writer As StreamWriter = file.CreateText()
                writer.Write(text)
            End Using
        Catch ex As IOException
            ioError = New IOException(String.Format(StringTable.axx(1223383455), filePath), ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' A missing file gives Nothing with a FileNotFoundException, so a Nothing result, not the
    ''' text's content, is what signals failure.
    ''' </summary>
    Friend Function TryReadAllText(ByVal filePath As String, ByRef ioError As IOException) As String
        If Not (New FileInfo(filePath)).Exists Then
            ioError = New FileNotFoundException(StringTable.axx(1223383152), filePath)
            Return Nothing
        Else
            Try
                Using reader As New StreamReader(filePath)
                    Return reader.ReadToEnd()
                End Using
            Catch ex As IOException
                ioError = New IOException(String.Format(StringTable.axx(1223383134), filePath), ex)
                Return Nothing
            End Try
        End If
    End Function

    ''' <summary>
    ''' Besides IOException, maps SecurityException and UnauthorizedAccessException to IOException,
    ''' each with its own message. A missing file returns False without attempting a delete.
    ''' </summary>
    Friend Function TryDeleteFile(ByVal filePath As String, ByRef ioError As IOException) As Boolean
        Dim file As New FileInfo(filePath)
        If Not file.Exists Then
            ioError = New FileNotFoundException(StringTable.axx(1223383152), filePath)
            Return False
        Else
            Try
                file.Delete()
                Return True
            Catch ex As IOException
                ioError = New IOException(String.Format(StringTable.axx(1223383134), filePath), ex)
                Return False
            Catch ex As SecurityException
                ioError = New IOException(String.Format(StringTable.axx(1223383094), filePath), ex)
                Return False
            Catch ex As UnauthorizedAccessException
                ioError = New IOException(String.Format(StringTable.axx(1223383269), filePath), ex)
                Return False
            End Try
        End If
    End Function

End Module
