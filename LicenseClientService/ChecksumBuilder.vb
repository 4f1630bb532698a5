' Builds a module descriptor from an array of errors. Its name is a Base64 SHA-512 hash over the
' text every error appends, and its tags come from the detail values of the first error only.
' ComputeHash is shared, so it can hash error arrays without a descriptor.
Imports System.Security.Cryptography
Imports System.Text

Friend NotInheritable Class ChecksumBuilder

    Friend Function BuildChecksum(errors As ErrorBase()) As ModuleDescriptor
        Dim descriptor As New ModuleDescriptor()
        ' Only errors(0) feeds the tags, so an empty or Nothing array throws here before any field
        ' is set.
        Dim tags As String() = CollectTags(New ErrorBase() {errors(0)})
        descriptor._modules = errors
        descriptor._name = ComputeHash(descriptor._modules)
        descriptor._tags = Flatten(New List(Of String()) From {tags}).ToArray()
        Return descriptor
    End Function

    Friend Shared Function ComputeHash(errors As ErrorBase()) As String
        Dim builder As New StringBuilder()
        For Each item As ErrorBase In errors
            item.AppendTo(builder)
        Next
        Return HashText(builder.ToString())
    End Function

    Private Shared Function HashText(value As String) As String
        Try
            Using hasher As New SHA512Cng()
                ' Encoding.Unicode is UTF-16 little-endian, so anyone who recomputes this hash to
                ' compare names must encode the text the same way.
                Return Convert.ToBase64String(hasher.ComputeHash(Encoding.Unicode.GetBytes(value)))
            End Using
        Catch ex As Exception
            ' Any hashing failure is rethrown with the original kept as the inner exception.
            Throw New Exception(StringTable.Get(1223389114), ex)
        End Try
    End Function

    Private Function Flatten(lists As List(Of String())) As List(Of String)
        Dim result As New List(Of String)
        For Each items As String() In lists
            result.AddRange(items)
        Next
        Return result
    End Function

    Private Function CollectTags(errors As ErrorBase()) As String()
        Dim result As New List(Of String)
        For Each item As ErrorBase In errors
            result.Add(Describe(item))
        Next
        Return result.ToArray()
    End Function

    Private Function Describe(item As ErrorBase) As String
        Dim result As String = String.Empty
        For Each details As Dictionary(Of String, String) In item.GetDetails()
            ' Values from every details dictionary are joined in enumeration order with no
            ' separator, and keys are dropped.
            result &= JoinValues(details)
        Next
        Return result
    End Function

    Private Function JoinValues(details As Dictionary(Of String, String)) As String
        Dim builder As New StringBuilder()
        For Each pair As KeyValuePair(Of String, String) In details
            builder.Append(pair.Value)
        Next
        Return builder.ToString()
    End Function
End Class
