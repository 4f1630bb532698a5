' Loads certificates with private keys from a password-protected file into an
' X509Certificate2Collection and picks the result through _Get_SingleCert inherited from
' CertReader_Public. Path and FileInfo overloads funnel into two helpers, one of which also passes
' a thumbprint along. Keys are imported as exportable, so the returned certificate's private key
' can be exported again.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates

Partial Friend Class CertReader_Private
  Inherits CertReader_Public

  Friend Function ReadFile_PrivateCert(fileName As String, certKey As String, thumbPrint As String) As X509Certificate2
    Return _Read_PrivateCert(New FileInfo(fileName), certKey, thumbPrint)
  End Function

  Friend Function ReadFile_PrivateCert([file] As FileInfo, certKey As String, thumbPrint As String) As X509Certificate2
    Return _Read_PrivateCert([file], certKey, thumbPrint)
  End Function

  Friend Function ReadFile_PrivateCert(fileName As String, certKey As String) As X509Certificate2
    Return _Read_PrivateCert(New FileInfo(fileName), certKey)
  End Function

  Friend Function ReadFile_PrivateCert([file] As FileInfo, certKey As String) As X509Certificate2
    Return _Read_PrivateCert([file], certKey)
  End Function

  Private Function _Read_PrivateCert(certFile As FileInfo, key As String) As X509Certificate2
    Dim certs = New X509Certificate2Collection()
    ' Import throws CryptographicException when the password is wrong or the file cannot be
    ' parsed, and nothing here catches it.
    certs.Import(certFile.FullName, key, X509KeyStorageFlags.Exportable)
    Return _Get_SingleCert(certFile, certs)
  End Function

  Protected Function _Read_PrivateCert(certFile As FileInfo, key As String, thumbPrint As String) As X509Certificate2
    Dim certs = New X509Certificate2Collection()
    certs.Import(certFile.FullName, key, X509KeyStorageFlags.Exportable)
    Return _Get_SingleCert(certFile, certs, thumbPrint)
  End Function

End Class
