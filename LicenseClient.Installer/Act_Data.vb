''' <summary>
''' Holds a read-only file extension, dot included, and a file-name prefix.
''' </summary>
Friend Module Act_Data

  Friend ReadOnly Property FileExtension As String = ".akt"
  Friend ReadOnly Property FilePrefix As String = "Aktivierung"

End Module
