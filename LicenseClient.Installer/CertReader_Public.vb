' Loads X.509 certificates from files, either requiring exactly one certificate per file,
' optionally picked by thumbprint, or gathering every certificate from a set of files into one
' collection. The Friend methods build the file paths and pass them to the Protected readers. The
' readers import the whole file with X509Certificate2Collection.Import and then apply a count
' rule. Breaking a count rule throws a plain Exception that names the file, so one bad file stops
' a whole list read.
Imports System.Security.Cryptography.X509Certificates

Friend Class CertReader_Public

    Friend Function ReadFile_PublicCert(file As IO.FileInfo) As X509Certificate2

        Return _Read_PublicCert(file)

    End Function

    Friend Function ReadFile_PublicCert(file As IO.FileInfo, thumbPrint As String) As X509Certificate2

        Return _Read_PublicCert(file, thumbPrint)

    End Function

    ''' <summary>
    ''' The path is directoryPath, dirName and the file name combined, with extension appended as
    ''' given, so extension must include its own dot; "C:\certs", "a", "root", ".cer" gives
    ''' C:\certs\a\root.cer. Every directory is paired with every name, so 2 directories and 3 names
    ''' read 6 files, and each must hold at least one certificate.
    ''' </summary>
    Friend Function ReadFile_PublicCert_List(directoryPath As String, directories As String(), fileNames As String(), extension As String) As X509Certificate2Collection

        Dim result = New X509Certificate2Collection

        For Each dirName In directories

            For Each Fil In fileNames

                Dim file As New IO.FileInfo(String.Format("{0}{1}", IO.Path.Combine(directoryPath, dirName, Fil), extension))
                result.AddRange(_Read_PublicCert_List(file))

            Next

        Next

        Return result

    End Function

    ''' <summary>
    ''' Same accumulation, but with no subdirectory or extension; each name is combined with
    ''' directoryPath exactly as given.
    ''' </summary>
    Friend Function ReadFile_PublicCert_List(directoryPath As String, fileNames As String()) As X509Certificate2Collection

        Dim result = New X509Certificate2Collection

        For Each Fil In fileNames

            Dim file As New IO.FileInfo(IO.Path.Combine(directoryPath, Fil))
            result.AddRange(_Read_PublicCert_List(file))

        Next

        Return result

    End Function

    Protected Function _Read_PublicCert(certFile As IO.FileInfo) As X509Certificate2

        Dim certs = New X509Certificate2Collection
        ' One file can hold several certificates, so the imported collection goes through the
        ' count check instead of being returned directly.
        certs.Import(certFile.FullName)

        Return _Get_SingleCert(certFile, certs)

    End Function

    Protected Function _Read_PublicCert(certFile As IO.FileInfo, thumbPrint As String) As X509Certificate2

        Dim certs = New X509Certificate2Collection
        certs.Import(certFile.FullName)

        Return _Get_SingleCert(certFile, certs, thumbPrint)

    End Function

    ''' <summary>
    ''' Zero certificates and more than one are both errors; the first certificate is never picked
    ''' silently.
    ''' </summary>
    Protected Function _Get_SingleCert(fileName As IO.FileInfo, certList As X509Certificate2Collection) As X509Certificate2

        If certList.Count = 1 Then
            Return certList(0)
        ElseIf certList.Count < 1 Then
            Throw New Exception(String.Format("File {0} does not contain matching certificate.", fileName.FullName))
        Else
            Throw New Exception(String.Format("File {0} contains multiple certificates.", fileName.FullName))
        End If

    End Function

    Protected Function _Get_SingleCert(fileName As IO.FileInfo, certList As X509Certificate2Collection, thumbPrint As String) As X509Certificate2

        ' validOnly is False, so expired or untrusted certificates still match; the thumbprint
        ' string is passed to Find unchanged.
        Dim foundList = certList.Find(X509FindType.FindByThumbprint, thumbPrint, False)

        If foundList.Count = 1 Then
            Return foundList(0)
        ElseIf foundList.Count < 1 Then
            Throw New Exception(String.Format("File {0} does not contain matching certificate.", fileName.FullName))
        Else
            Throw New Exception(String.Format("File {0} contains multiple matching certificates.", fileName.FullName))
        End If

    End Function

    Protected Function _Read_PublicCert_List(certFile As IO.FileInfo) As X509Certificate2Collection

        Dim certs = New X509Certificate2Collection
        certs.Import(certFile.FullName)

        ' A file that imports no certificates throws instead of adding nothing, so the list
        ' methods never return a silent gap.
        If certs.Count > 0 Then
            Return certs
        Else
            Throw New Exception(String.Format("File {0} does not contain certificate.", certFile.FullName))
        End If

    End Function

End Class
