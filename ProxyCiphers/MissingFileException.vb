Imports System.IO

Friend NotInheritable Class MissingFileException
    Inherits CryptoException

    ''' <summary>
    ''' Creates license file missing error.
    ''' </summary>
    ''' <param name="path"></param>
    Friend Sub New(path As String)
        ' Both constructors build the same message from a path. The FileNotFoundException itself
        ' is not kept as the inner error.
        MyBase.New(String.Format(StringTable.ck(-2140001722), path))
    End Sub

    Friend Sub New(ex As FileNotFoundException)
        MyBase.New(String.Format(StringTable.ck(-2140001722), ex.FileName))
    End Sub
End Class
