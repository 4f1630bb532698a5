''' <summary>
''' Chained exception for a missing file; both constructors put the message or file name in a "[File
''' Not Found :: …]" prefix, dropping the original exception.
''' </summary>
Friend NotInheritable Class ConfigFileMissingException
    Inherits ChainedException

#Region "CTor"

    Friend Sub New(message As String)
        MyBase.New(String.Format("[File Not Found :: {0}]", message))
    End Sub

    Friend Sub New(ex As System.IO.FileNotFoundException)
        MyBase.New(String.Format("[File Not Found :: {0}]", ex.FileName))
    End Sub

#End Region

End Class
