' Checks whether a set of eight group fingerprints still unlocks encrypted files in a directory,
' and writes those files. Each raw fingerprint is hashed with a keyed hash, the hashes are
' concatenated into a master fingerprint, and _GetKey turns that into the current master key.
' TestFingerprints first decrypts the certificate with that key, then tries the tolerated
' fingerprint files, and then rebuilds a combination key from fragment files, each unlocked by a
' single group fingerprint. Every read or write uses a SymCryptoProvider that is disposed at once,
' and its logger exception is folded into ioErr flags that callers branch on.
Imports LicenseClient.Installer.Crypto
Imports LicenseClient.Installer.Crypto.Core
Imports LicenseClient.Installer.Crypto.ExLogger
Imports LicenseClient.Installer.Crypto.DataStore
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

Friend MustInherit Class FP_HW_Base_Sym : Inherits FP_Base_Sym(Of String())

    ''' <summary>
    ''' Flags are combined by SelectLexType, and any failure sets err: a failed read gives err alone
    ''' (1), err Or fileNotFound (3) or err Or keyMismatch (5). A bare keyMismatch (4) is returned
    ''' directly only by Tolerated_Read and Fragments_Read when nothing matched, and callers rely on
    ''' telling 4 apart from 5.
    ''' </summary>
    <Flags>
    Protected Enum ioErr As Byte
        noErr = 0
        err = 1
        fileNotFound = 2
        keyMismatch = 4
    End Enum


#Region "Protected Section"

#Region "Common Functions"

#Region "File Information"


    ''' <summary>
    ''' The certificate is stored as Hardware.cert, encrypted with the master key derived from all
    ''' eight fingerprints.
    ''' </summary>
    Protected Const CertFileName As String = "Hardware"
    Protected Const CertFileExtension As String = "cert"

    ''' <summary>
    ''' Tolerated and combination files share the Con prefix and differ only by extension, so file
    ''' searches must always include the extension.
    ''' </summary>
    Protected Const ToleratedFileName As String = "Con"
    Protected Const ToleratedFileExtension As String = "tol"

    Protected Const FragmentFileName As String = "Group"
    Protected Const FragmentFileExtension As String = "fra"

    Protected Const CombinationFileName As String = "Con"
    Protected Const CombinationFileExtension As String = "mst"

    Protected Const RawFingerprintFileName As String = "Rfp"
    Protected Const RawFingerprintFileExtension As String = "fpc"

#End Region

#Region "Key Derivation Information"

    ''' <summary>
    ''' Describes how a combination key is cut into FragmentCount pieces and which file numbers a
    ''' setup uses. The start indexes are added to the numbers passed to the path helpers, so two
    ''' setups can share one directory.
    ''' </summary>
    Protected Structure KeySplitParams
        Dim CombinationFileStartIndex As Integer
        Dim CombinationFileCount As Integer
        Dim CombinationKeyLength As Integer

        Dim FragmentCount As Integer

        Dim FragmentFileStartIndex As Integer
        Dim FragmentFileCount As Integer
    End Structure

    ''' <summary>
    ''' Physical setup: combination files Con000 to Con004 and fragment files Group000 to Group007.
    ''' A 32-byte key split into 8 pieces gives 4-byte pieces.
    ''' </summary>
    Protected PhysicalParams As New KeySplitParams With {.CombinationFileStartIndex = 0,
                                                         .CombinationFileCount = 5,
                                                         .CombinationKeyLength = 32,
                                                         .FragmentCount = 8,
                                                         .FragmentFileStartIndex = 0,
                                                         .FragmentFileCount = 8}
    ''' <summary>
    ''' Virtual setup: combination files Con005 to Con010 and fragment files Group008 to Group015,
    ''' so it never touches the physical setup's files.
    ''' </summary>
    Protected VirtualParams As New KeySplitParams With {.CombinationFileStartIndex = 5,
                                                        .CombinationFileCount = 6,
                                                        .CombinationKeyLength = 32,
                                                        .FragmentCount = 8,
                                                        .FragmentFileStartIndex = 8,
                                                        .FragmentFileCount = 8}

    ''' <summary>
    ''' The type tests use IsAssignableFrom, so subclasses of the two specific exceptions still set
    ''' their flag. Any other exception yields err alone.
    ''' </summary>
    Private Function SelectLexType(lex As LoggerException_PlainText) As ioErr
        If lex Is Nothing Then Return ioErr.noErr
        Dim res As ioErr = ioErr.err
        If GetType(LoggerException_FileNotFound).IsAssignableFrom(lex.GetType()) Then
            res = res Or ioErr.fileNotFound
        End If
        If GetType(LoggerException_FalseKey).IsAssignableFrom(lex.GetType()) Then
            res = res Or ioErr.keyMismatch
        End If
        Return res
    End Function


#End Region

#Region "File Operations"

    Friend ReadOnly Property Cert() As X509Certificate2
        Get
            Return _Cert
        End Get
    End Property
    ''' <summary>
    ''' Only derived code can assign this field; nothing in this class sets it, so Cert stays
    ''' Nothing until a derived class does.
    ''' </summary>
    Protected _Cert As X509Certificate2 = Nothing

    ''' <summary>
    ''' Reads Rfp.fpc, decrypted with the given key. Write_RawFingerprint encrypts it with
    ''' GetMasterKey(), so the two keys must match for a clean read.
    ''' </summary>
    Protected Function ReadOldMasterFP(ByVal directory As DirectoryInfo, ByVal currentMasterKey() As Byte, ByRef OldMasterFP As String) As ioErr
        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(currentMasterKey)
            OldMasterFP = DataStoreReader_RawFingerprint.Load(ic, CreateRawFingerprintPath(directory), lex)
        End Using
        Return SelectLexType(lex)
    End Function

    ''' <summary>
    ''' Decrypts Hardware.cert with the key from the current fingerprints. A keyMismatch result here
    ''' is what sends TestFingerprints to the tolerant path.
    ''' </summary>
    Protected Function ReadOriginalCert(ByVal directory As DirectoryInfo,
                                        ByVal currentMasterKey() As Byte,
                                        ByRef cert As X509Certificate2) As ioErr

        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(currentMasterKey)
            cert = DataStoreReader_CryptCert.Load(ic,
                                                  CreateCertPath(directory, CertFileName),
                                                  lex)
        End Using

        Return SelectLexType(lex)
    End Function

    ''' <summary>
    ''' Reads one fragment file with a key from a single group fingerprint. A missing file or wrong
    ''' key is an expected outcome and gives False. Fragments_Read skips a fragment only when the
    ''' returned array is Nothing.
    ''' </summary>
    Protected Function TryRead_FragmentContainer(ByVal directory As DirectoryInfo,
                                                 ByVal fragmentNumber As Integer,
                                                 ByVal fragmentKey() As Byte,
                                                 ByRef oldMasterKeyFragment() As Byte) As Boolean
        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(fragmentKey)
            oldMasterKeyFragment = DataStoreReader_Fragment.Load(ic,
                                                                 CreateFragmentPath(directory, fragmentNumber),
                                                                 lex)
        End Using

        Select Case SelectLexType(lex)
            Case ioErr.noErr
                Return True
            Case ioErr.err Or ioErr.keyMismatch
                Return False
            Case ioErr.err Or ioErr.fileNotFound
                Return False
            Case Else
                ' A plain err (1) or any unlisted flag combination is not an expected mismatch, so
                ' it is raised to the caller instead of being reported as False.
                Throw lex
        End Select
    End Function

    ''' <summary>
    ''' Tries each Con*.tol file with the current master key and stops at the first one that does
    ''' not fail with a wrong key. That includes a successful read, but a missing file or a generic
    ''' error is also returned as it is. If every file has a wrong key, or no file exists, the
    ''' result is bare keyMismatch (4), so the caller moves on to the fragments.
    ''' </summary>
    Protected Function Tolerated_Read(ByVal directory As DirectoryInfo,
                                      ByVal currentMasterKey() As Byte,
                                      ByRef oldMasterFingerPrint As String) As ioErr
        ' read the fp for all tolerated files. performance is bad, but data is small and it should not exists a lot of tolerated files
        Dim files() As FileInfo = directory.GetFiles(String.Format("{0}*.{1}", ToleratedFileName, ToleratedFileExtension))
        For Each tolFile As FileInfo In files
            Dim lex As ioErr = IOBase_Read_FingerPrintContainer(tolFile.FullName, currentMasterKey, oldMasterFingerPrint)
            Select Case lex
                Case ioErr.err Or ioErr.keyMismatch
                    ' fail
                    Continue For
                Case Else
                    Return lex
            End Select
        Next
        Return ioErr.keyMismatch
    End Function


    ''' <summary>
    ''' Adds a new tolerated file numbered one above the highest existing numeric suffix. Example:
    ''' with Con000.tol and Con002.tol present it writes Con003.tol, and with no files it writes
    ''' Con000.tol; gaps are not refilled.
    ''' </summary>
    Protected Function Tolerated_Write(ByVal directory As DirectoryInfo,
                                       ByVal currentMasterKey() As Byte,
                                       ByVal oldMasterFingerPrint As String) As ioErr
        'get the max number for toleratedFiles
        Dim files() As FileInfo = directory.GetFiles(String.Format("{0}*.{1}", ToleratedFileName, ToleratedFileExtension))
        Dim toleratedFilesCount As Integer = 0
        For Each file As FileInfo In files
            Dim tfCount As Integer
            ' Strips the prefix and the dot plus extension. For Con002.tol (10 chars) it takes
            ' Substring(3, 10-3-3-1 = 3) = "002", which gives 2. Names whose middle part does not
            ' parse as an integer are ignored.
            If Integer.TryParse(file.Name.Substring(ToleratedFileName.Length, file.Name.Length - ToleratedFileName.Length - ToleratedFileExtension.Length - 1), tfCount) Then
                If tfCount >= toleratedFilesCount = True Then
                    toleratedFilesCount = tfCount + 1
                End If
            End If
        Next

        Return IOBase_Write_FingerPrintContainer(CreateToleratedPath(directory, toleratedFilesCount), currentMasterKey, oldMasterFingerPrint)
    End Function

    Protected Function TryRead_FingerPrintContainer_Combination(ByVal directory As DirectoryInfo,
                                                                ByVal combinationNumber As Integer,
                                                                ByVal combinationKey() As Byte,
                                                                ByRef oldMasterFingerPrint As String) As ioErr
        Return IOBase_Read_FingerPrintContainer(CreateCombinationPath(directory, combinationNumber), combinationKey, oldMasterFingerPrint)
    End Function

    Private Function IOBase_Write_FingerPrintContainer(ByVal fileName As String, ByVal key() As Byte, ByVal value As String) As ioErr
        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(key)
            DataStoreWriter_Fingerprint.Save(ic, value, fileName, lex)
        End Using

        Return SelectLexType(lex)
    End Function


    Private Function IOBase_Read_FingerPrintContainer(ByVal fileName As String, ByVal key() As Byte, ByRef value As String) As ioErr
        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(key)
            value = DataStoreReader_Fingerprint.Load(ic, fileName, lex)
        End Using

        Return SelectLexType(lex)
    End Function


    ''' <summary>
    ''' Recovers the old master fingerprint through a combination key rebuilt from fragments.
    ''' Fragment file i is decrypted with the key from hashed fingerprint i, so each readable file
    ''' shows that one fingerprint group is unchanged. FragmentFileCount must not exceed the eight
    ''' generated fingerprints.
    ''' </summary>
    Private Function Fragments_Read(ByVal directory As DirectoryInfo,
                                    ByVal newFingerprints() As String,
                                    ByRef oldFingerprint As String,
                                    ByVal param As KeySplitParams) As ioErr
        'New Fingerprints
        Dim newFPs() As String = GenerateFingerprints(newFingerprints)
        'Fragments
        Dim fragments(param.FragmentFileCount - 1)() As Byte
        For i As Integer = 0 To param.FragmentFileCount - 1
            ' The Boolean result is ignored, because a missing or wrong-key fragment just leaves
            ' its slot Nothing. Unexpected errors still throw out of TryRead_FragmentContainer.
            TryRead_FragmentContainer(directory, i + param.FragmentFileStartIndex, _GetKey(newFPs(i)), fragments(i))
        Next

        'Array Init
        Dim combinations(param.CombinationFileCount - 1, param.FragmentCount - 1)() As Byte
        ' With 32-byte keys and 8 pieces, each piece is 4 bytes. A decrypted fragment is read as
        ' records of one header byte followed by 4 key bytes, which is why the loop steps by
        ' fragmentOffset + 1.
        Dim fragmentOffset As Integer = Math.Floor(param.CombinationKeyLength / param.FragmentCount)
        For fileCount As Integer = 0 To param.FragmentFileCount - 1
            If fragments(fileCount) Is Nothing = False Then
                Dim maxIndex As Integer = fragments(fileCount).Length - 1
                For i As Integer = 0 To maxIndex Step fragmentOffset + 1
                    Dim fragmentByte As Byte = fragments(fileCount)(i)
                    ' The header byte places the piece: position = header Mod 8 and combination =
                    ' floor(header / 8). Example: header 19 goes to combination 2, piece 3, and
                    ' header 0 goes to combination 0, piece 0. The header must give a combination
                    ' below CombinationFileCount, each record needs 4 bytes after its header for
                    ' Array.Copy, and a later record for the same slot replaces an earlier one.
                    Dim fragmentPosition As Integer = fragmentByte Mod param.FragmentCount
                    Dim combinationPosition As Integer
                    If fragmentByte <> 0 Then
                        combinationPosition = Math.Floor(fragmentByte / param.FragmentCount)
                    Else
                        combinationPosition = 0
                    End If
                    combinations(combinationPosition, fragmentPosition) = New Byte(fragmentOffset - 1) {}
                    Array.Copy(fragments(fileCount), i + 1, combinations(combinationPosition, fragmentPosition), 0, fragmentOffset)
                Next
            End If
        Next

        ' Only the first combination whose pieces were all recovered is used. Its read result is
        ' returned even when that decryption fails, and later complete combinations are not tried.
        For combinationCount As Integer = 0 To param.CombinationFileCount - 1
            'if combination is complete
            Dim combinationComplete As Boolean = True
            For i As Integer = 0 To param.FragmentCount - 1
                combinationComplete = combinationComplete And combinations(combinationCount, i) Is Nothing = False
            Next
            If (combinationComplete) Then
                Dim combinationKey As New List(Of Byte)
                ' Pieces are joined in position order, which rebuilds the 32-byte key for
                ' combination file number combinationCount + CombinationFileStartIndex.
                For i As Integer = 0 To param.FragmentCount - 1
                    combinationKey.AddRange(combinations(combinationCount, i))
                Next
                Return TryRead_FingerPrintContainer_Combination(directory, combinationCount + param.CombinationFileStartIndex, combinationKey.ToArray(), oldFingerprint)
            End If
        Next
        ' Bare keyMismatch (4): the readable fragments did not complete any combination.
        Return ioErr.keyMismatch
    End Function


    ''' <summary>
    ''' Starts a fresh result for the fallback path. The master key is derived from the current
    ''' fingerprints exactly as in TestFingerprints, and then the tolerated files and fragments are
    ''' tried.
    ''' </summary>
    Protected Function TestFingerprintsTolerant(ByVal filteredFingerprints() As String,
                                                ByVal directory As DirectoryInfo,
                                                ByVal param As KeySplitParams) As TestResult
        TestFingerprintsTolerant = New TestResult
        TestFingerprintsTolerant.State = TestResult.TestFingerprintsState.unknown
        TestFingerprintsTolerant.Directory = directory
        TestFingerprintsTolerant.currentMasterKey = _GetKey(GenerateMasterFingerPrint(GenerateFingerprints(filteredFingerprints)))
        TestFingerprintsTolerant.cert = Nothing
        TestFingerprintsTolerant.oldMasterFingerPrint = Nothing


        _TestFingerprintsTolerant(filteredFingerprints, param, TestFingerprintsTolerant)
        Return TestFingerprintsTolerant
    End Function

    ''' <summary>
    ''' Outcome of a fingerprint test. Because it is a Structure, helpers must take it ByRef to
    ''' update the caller's copy.
    ''' </summary>
    Protected Structure TestResult
        Friend State As TestFingerprintsState

        ' cmp on master key
        Friend Directory As DirectoryInfo
        Friend currentMasterKey As Byte()

        ' if match on master fp -> return the cert
        Friend cert As X509Certificate2

        ' if missmatch on master fp -> try tolerated fp, try fragments and return the fp
        Friend oldMasterFingerPrint As String

        ''' <summary>
        ''' Set only for the errFileNotFound and err states.
        ''' </summary>
        Friend err As LoggerException_PlainText

        ''' <summary>
        ''' unknown means no stored data could be unlocked, original means the certificate
        ''' decrypted, tolerated means a tolerated file matched, and newTolerated means the old
        ''' fingerprint was recovered through fragments.
        ''' </summary>
        Friend Enum TestFingerprintsState As Byte
            unknown = 0
            original = 1
            tolerated = 2
            newTolerated = 3
            err = 4
            errFileNotFound = 5
        End Enum
    End Structure

    ''' <summary>
    ''' Tolerated files are tried first, and fragments only on bare keyMismatch. Tolerated_Read
    ''' never returns err Or keyMismatch (5), so its other failures land in the error branches. On
    ''' the fragment path a wrong key (4 or 5) leaves the state unknown instead of reporting an
    ''' error.
    ''' </summary>
    Protected Sub _TestFingerprintsTolerant(ByVal filteredFingerprints() As String, ByVal param As KeySplitParams, ByRef result As TestResult)
        Select Case Tolerated_Read(result.Directory, result.currentMasterKey, result.oldMasterFingerPrint)
            Case ioErr.keyMismatch
                Select Case Fragments_Read(result.Directory, filteredFingerprints, result.oldMasterFingerPrint, param)
                    Case ioErr.keyMismatch
                        result.State = TestResult.TestFingerprintsState.unknown
                    Case ioErr.err Or ioErr.keyMismatch
                        result.State = TestResult.TestFingerprintsState.unknown
                    Case ioErr.err Or ioErr.fileNotFound
                        result.State = TestResult.TestFingerprintsState.errFileNotFound
                        result.err = New LoggerException_FileNotFound(String.Format("Fp fragments not Found. DirectoryName={0}", result.Directory.FullName))
                    ' Case order matters: the specific flag combinations above are matched first,
                    ' so this catches the rest, such as plain err (1).
                    Case Is > ioErr.noErr
                        result.State = TestResult.TestFingerprintsState.err
                        result.err = New LoggerException_FileNotFound(String.Format("Fp fragments are invalid. DirectoryName={0}", result.Directory.FullName))
                    Case Else
                        result.State = TestResult.TestFingerprintsState.newTolerated
                End Select
            Case ioErr.noErr
                result.State = TestResult.TestFingerprintsState.tolerated
            Case ioErr.err Or ioErr.fileNotFound
                result.State = TestResult.TestFingerprintsState.errFileNotFound
                result.err = New LoggerException_FileNotFound(String.Format("Tolerated FP not Found. DirectoryName={0}", result.Directory.FullName))
            Case Else
                result.State = TestResult.TestFingerprintsState.err
                result.err = New LoggerException_FileNotFound(String.Format("Tolerated FP is invalid. DirectoryName={0}", result.Directory.FullName))
        End Select
    End Sub

    ''' <summary>
    ''' Derives the master key from the current fingerprints and tries Hardware.cert. Only a wrong
    ''' key falls back to TestFingerprintsTolerant, whose result replaces this one entirely; a
    ''' missing or unreadable certificate is reported as an error.
    ''' </summary>
    Protected Function TestFingerprints(ByVal filteredFingerprints() As String,
                                        ByVal directory As DirectoryInfo,
                                        ByVal param As KeySplitParams) As TestResult

        TestFingerprints = New TestResult
        TestFingerprints.State = TestResult.TestFingerprintsState.unknown
        TestFingerprints.Directory = directory
        TestFingerprints.currentMasterKey = _GetKey(GenerateMasterFingerPrint(GenerateFingerprints(filteredFingerprints)))
        TestFingerprints.cert = Nothing

        Select Case ReadOriginalCert(TestFingerprints.Directory,
                                     TestFingerprints.currentMasterKey,
                                     TestFingerprints.cert)
            Case ioErr.err Or ioErr.keyMismatch
                TestFingerprints = TestFingerprintsTolerant(filteredFingerprints, directory, param)
            Case ioErr.err Or ioErr.fileNotFound
                TestFingerprints.State = TestResult.TestFingerprintsState.errFileNotFound
                TestFingerprints.err = New LoggerException_FileNotFound(String.Format("OriginalCert not Found. DirectoryName={0}", TestFingerprints.Directory.FullName))
            Case Is > ioErr.noErr
                TestFingerprints.State = TestResult.TestFingerprintsState.err
                TestFingerprints.err = New LoggerException_FileNotFound(String.Format("OriginalCert invalid . DirectoryName={0}", TestFingerprints.Directory.FullName))
            Case Else
                TestFingerprints.State = TestResult.TestFingerprintsState.original
        End Select
    End Function

#End Region

#Region "Fingerprint Generation Functions"

    ''' <summary>
    ''' Every key derived from fingerprints passes through this one keyed hash.
    ''' </summary>
    Private _FingerprintGenerator As New SymHashProvider(Converter.Base64ToByte("<FINGERPRINT_HASH_KEY_BASE64>"))

    ''' <summary>
    ''' Requires exactly eight group fingerprints and keeps their order. That order decides the
    ''' master fingerprint and which fragment file each hash unlocks.
    ''' </summary>
    Protected Function GenerateFingerprints(ByVal rawGroupFingerprints() As String) As String()
        If rawGroupFingerprints Is Nothing OrElse rawGroupFingerprints.Length <> 8 = True Then Throw New ArgumentException("Invalid values.")
        Dim result(7) As String
        For i As Integer = 0 To rawGroupFingerprints.Length - 1
            result(i) = _FingerprintGenerator.GenerateCryHash(rawGroupFingerprints(i))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Plain concatenation without separators, so order matters: swapping two group hashes gives a
    ''' different master fingerprint and therefore a different key.
    ''' </summary>
    Protected Function GenerateMasterFingerPrint(ByVal fingerprints() As String) As String
        Dim masterFingerprint As New StringBuilder
        For Each fp As String In fingerprints
            masterFingerprint.Append(fp)
        Next
        Return masterFingerprint.ToString()
    End Function

    ''' <summary>
    ''' Computes the master fingerprint exactly as TestFingerprints does for its key.
    ''' </summary>
    Protected Sub SetMasterFingerprint(ByVal rawGroupFingerprints() As String)
        _MasterFingerprint = GenerateMasterFingerPrint(GenerateFingerprints(rawGroupFingerprints))
    End Sub

    ''' <summary>
    ''' Stores an already combined master fingerprint unchanged.
    ''' </summary>
    Protected Sub SetMasterFingerprint(ByVal masterFingerPrint As String)
        _MasterFingerprint = masterFingerPrint
    End Sub

    Private Function CreateCertPath(ByVal directory As DirectoryInfo, ByVal certName As String) As String
        Return Path.Combine(directory.FullName,
                            String.Concat(certName, ".", CertFileExtension))
    End Function

    ''' <summary>
    ''' Numbers are zero padded to three digits: fragment 9 becomes Group009.fra.
    ''' </summary>
    Private Function CreateFragmentPath(ByVal directory As DirectoryInfo, ByVal fragmentNumber As Integer) As String
        Return Path.Combine(directory.FullName,
                            String.Concat(FragmentFileName, fragmentNumber.ToString("D3"), ".", FragmentFileExtension))
    End Function

    Private Function CreateToleratedPath(ByVal directory As DirectoryInfo, ByVal toleratedNumber As Integer) As String
        Return Path.Combine(directory.FullName,
                            String.Concat(ToleratedFileName, toleratedNumber.ToString("D3"), ".", ToleratedFileExtension))
    End Function

    Private Function CreateCombinationPath(ByVal directory As DirectoryInfo, ByVal combinationNumber As Integer) As String
        Return Path.Combine(directory.FullName,
                            String.Concat(CombinationFileName, combinationNumber.ToString("D3"), ".", CombinationFileExtension))
    End Function

    Private Function CreateRawFingerprintPath(ByVal directory As DirectoryInfo) As String
        Return Path.Combine(directory.FullName,
                            String.Concat(RawFingerprintFileName, ".", RawFingerprintFileExtension))
    End Function


#End Region

#End Region

#Region "New Fingerprint Generation Functions"


    ''' <summary>
    ''' The key comes from the base class's GetMasterKey() rather than from a parameter.
    ''' TestFingerprints later reads this file with the key derived from the current fingerprints.
    ''' </summary>
    Protected Function Write_OriginalCert(ByVal directory As DirectoryInfo, ByVal cert As X509Certificate2) As ioErr
        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(GetMasterKey())
            DataStoreWriter_CryptCert.Save(ic, cert,
                                           CreateCertPath(directory, CertFileName),
                                           lex)
        End Using

        Return SelectLexType(lex)
    End Function


    ''' <summary>
    ''' Writes one fragment file. To be usable by Fragments_Read, the data must follow the
    ''' header-plus-4-bytes record layout, and fragmentKey must come from the group fingerprint for
    ''' that file number.
    ''' </summary>
    Protected Function Write_FragmentContainer(ByVal directory As DirectoryInfo,
                                               ByVal fragmentNumber As Integer, ByVal fragmentKey() As Byte,
                                               ByVal oldMasterKeyFragment() As Byte) As ioErr

        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(fragmentKey)
            DataStoreWriter_Fragment.Save(ic, oldMasterKeyFragment,
                                          CreateFragmentPath(directory, fragmentNumber),
                                          lex)
        End Using

        Return SelectLexType(lex)
    End Function


    Protected Function Write_FingerPrintContainer_Combination(ByVal directory As DirectoryInfo,
                                                          ByVal combinationNumber As Integer, ByVal combinationKey() As Byte,
                                                          ByRef oldMasterFingerPrint As String) As ioErr
        Return IOBase_Write_FingerPrintContainer(CreateCombinationPath(directory, combinationNumber), combinationKey, oldMasterFingerPrint)
    End Function


    Protected Function Write_RawFingerprint(ByVal directory As DirectoryInfo, ByVal rawFingerprint As String) As ioErr
        Dim lex As LoggerException_PlainText = Nothing
        Using ic As New SymCryptoProvider(GetMasterKey())
            DataStoreWriter_RawFingerprint.Save(ic, rawFingerprint, CreateRawFingerprintPath(directory), lex)
        End Using
        Return SelectLexType(lex)
    End Function


    ''' <summary>
    ''' Cuts rawData into fragmentCount parts of floor(length / fragmentCount) elements each, and
    ''' leftover elements at the end are dropped. Example: 32 bytes into 8 gives eight 4-byte parts,
    ''' and 34 bytes into 8 also gives eight 4-byte parts, dropping the last two.
    ''' </summary>
    Protected Function SplitToFragments(Of T)(ByVal rawData() As T, ByVal fragmentCount As Integer) As T()()
        If fragmentCount < 1 Then Throw New ArgumentException(String.Format("RawData cannot be divided in an positive Number of Fragments. Number of requested Fragments={0}.", fragmentCount))
        If rawData.Length < fragmentCount Then Throw New ArgumentException(String.Format("RawData can not be divided in less then 1 Fragments. Number of Elements in RawData={0}. Number of requested Fragments={1}.", rawData.Length, fragmentCount))
        Dim splitLength As Integer = Math.Floor(rawData.Count / fragmentCount)
        Dim result(fragmentCount - 1)() As T

        For i As Integer = 0 To fragmentCount - 1
            result(i) = New T(splitLength - 1) {}
            Array.Copy(rawData, i * splitLength, result(i), 0, splitLength)
        Next

        Return result
    End Function

#End Region

#End Region

    ''' <summary>
    ''' Protected because the class is MustInherit; only derived setups construct it.
    ''' </summary>
    Protected Sub New()
        MyBase.New()

    End Sub

End Class
