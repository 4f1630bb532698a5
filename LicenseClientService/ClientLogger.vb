''' <summary>
''' Configures the logger base with a fixed name and a log file in a subfolder of the application's
''' directory. The file name is formatted from that same name, and two text replacement pairs are
''' also handed to the base.
''' </summary>
Friend NotInheritable Class ClientLogger
    Inherits TuTLogger.LoggerRoot

    Friend Sub New()
        MyBase.New(StringTable.GetText(1223377372))
    End Sub

    Protected Overrides Function ConfigurePath() As IO.FileInfo
        Return New IO.FileInfo(IO.Path.Combine(AppEnvironment.Application.Info.DirectoryPath, StringTable.GetText(1223367970), String.Format(StringTable.GetText(1223367991), StringTable.GetText(1223377372))))
    End Function

    Protected Overrides Function ConfigureReplacements() As Tuple(Of String, String)()
        Return New Tuple(Of String, String)() {New Tuple(Of String, String)(StringTable.GetText(1223367966), StringTable.GetText(1223368164)), New Tuple(Of String, String)(StringTable.GetText(1223368140), StringTable.GetText(1223368158))}
    End Function

End Class
