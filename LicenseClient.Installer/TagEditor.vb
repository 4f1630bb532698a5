''' <summary>
''' Builds, flattens and reads tags in a bracketed text format. The Generate overloads turn values
''' into escaped TagSimple leaves or wrap tag arrays into TagComplex groups, ConvertToString writes
''' a tree back to text, and the Get functions parse a leaf's raw value into a typed result. A
''' TagSimple keeps both its raw value and its escaped text, so writing needs no further escaping.
''' </summary>
Friend Module TagEditor
    Friend Const Separator As Char = "¶"c
    Friend Const LevelSeparatorOpen As Char = "["c
    Friend Const LevelSeparatorClose As Char = "]"c
    Friend Const EscapeChar As Char = "/"c

#Region "Generate"
    Friend Function Generate(value As String) As TagSimple
        If value Is Nothing Then value = String.Empty
        Return _Generate_TagSimple(value)
    End Function
    Friend Function Generate(value As Guid) As TagSimple
        ' The D format gives 32 hex digits in hyphenated groups, which GetGuid parses back.
        Return _Generate_TagSimple(value.ToString("D"))
    End Function
    Friend Function Generate(value As Boolean) As TagSimple
        If value Then
            Return _Generate_TagSimple("1")
        Else
            Return _Generate_TagSimple("0")
        End If
    End Function
    Friend Function Generate(value As Byte()) As TagSimple
        ' Nothing encodes to an empty string and an empty string decodes to Nothing, so an empty
        ' array also reads back as Nothing.
        Return _Generate_TagSimple(ByteToBase64(value))
    End Function
    Friend Function Generate(value As Integer) As TagSimple
        Return _Generate_TagSimple(value.ToString)
    End Function
    Friend Function Generate(value As Long) As TagSimple
        Return _Generate_TagSimple(value.ToString)
    End Function

    Private Function _Generate_TagSimple(value As String) As TagSimple
        ' The escape character is doubled first, because doing it after the other replacements
        ' would double the escapes they add. For example, a/[b becomes a//[b, then a///[b, and
        ' finally a///[b¶.
        Dim tmp As New TagSimple() With {._Value = value, ._StringValue = value.Replace(TagEditor.EscapeChar, EscapeChar & EscapeChar)}
        tmp._StringValue = tmp._StringValue.Replace(TagEditor.LevelSeparatorOpen, EscapeChar & TagEditor.LevelSeparatorOpen)
        tmp._StringValue = tmp._StringValue.Replace(TagEditor.LevelSeparatorClose, EscapeChar & TagEditor.LevelSeparatorClose)
        ' The trailing separator ends the leaf, so concatenated leaves need no delimiter between
        ' them.
        tmp._StringValue = tmp._StringValue.Replace(TagEditor.Separator, EscapeChar & TagEditor.Separator) & TagEditor.Separator
        Return tmp
    End Function

    Friend Function Generate(tags() As String) As TagComplex
        Dim result As New TagComplex
        ' tags must not be Nothing; each string becomes one TagSimple at the same position.
        ReDim result._Value(tags.Length - 1)
        For index = 0 To tags.Length - 1
            result._Value(index) = Generate(tags(index))
        Next
        Return result
    End Function
    Friend Function Generate(tags() As TagBase) As TagComplex
        Return New TagComplex With {._Value = tags}
    End Function
#End Region
    Friend Function ConvertToString(tag As TagBase) As String
        If tag Is Nothing Then
            ' A Nothing child is written as an empty group, so it reads back as an empty
            ' TagComplex rather than Nothing.
            Return ConvertToString()
        ElseIf GetType(TagSimple).IsAssignableFrom(tag.GetType()) Then
            Return ConvertToString(CType(tag, TagSimple))
        ElseIf GetType(TagComplex).IsAssignableFrom(tag.GetType()) Then
            Return ConvertToString(CType(tag, TagComplex))
        Else
            Throw New NotSupportedException(String.Format("Unknown subtype of tagBase. Type found={0}", tag.GetType))
        End If
    End Function
    Friend Function ConvertToString() As String
        Return "["c & "]"c
    End Function
    Friend Function ConvertToString(tag As TagSimple) As String
        Return tag._StringValue
    End Function
    Friend Function ConvertToString(tag As TagComplex) As String
        Dim result As New Text.StringBuilder
        ' For example, leaves a and b inside one group give [a¶b¶], since each leaf's text already
        ' ends in the separator.
        result.Append(LevelSeparatorOpen & "")
        If tag._Value IsNot Nothing Then
            For Each t In tag._Value
                result.Append(ConvertToString(t))
            Next
        End If
        result.Append(LevelSeparatorClose & "")
        Return result.ToString
    End Function

#Region "GetVal"
    Friend Function GetTags(tag As TagComplex) As TagBase()
        Return tag._Value
    End Function

    Friend Function GetString(tag As TagSimple) As String
        Return tag._Value
    End Function
    Friend Function GetGuid(tag As TagSimple) As Guid
        Return Guid.Parse(tag._Value)
    End Function
    Friend Function GetBytes(tag As TagSimple) As Byte()
        Return Base64ToByte(tag._Value)
    End Function
    Friend Function GetBoolean(tag As TagSimple) As Boolean
        ' Only exactly 1 reads as True; any other text, including an empty string, is False.
        Return If(tag._Value = "1", True, False)
    End Function

    Friend Function GetInteger(tag As TagSimple) As Integer
        Return Integer.Parse(tag._Value)
    End Function
    Friend Function GetLong(tag As TagSimple) As Long
        Return Long.Parse(tag._Value)
    End Function

    Friend Function GetEnum(Of E)(tag As TagSimple) As E
        ' Integer.Parse runs outside the Try, so non-numeric text raises its own exception
        ' unwrapped.
        Dim i As Integer = Integer.Parse(tag._Value)
        Try
            Dim r As Object = [Enum].ToObject(GetType(E), i)
            ' IsDefined accepts only values declared in the enum, so a combination of flag values
            ' that is not itself declared is rejected.
            If [Enum].IsDefined(r.GetType, r) Then
                Return CType(r, E)
            Else
                Throw New SerializerException(String.Format("Cannot cast integer to {0}=({1}).", GetType(E), [String].Join("|", [Enum].GetValues(GetType(E)).Cast(Of Object)())), i.ToString)
            End If
        Catch ex As SerializerException
            Throw
        Catch ex As Exception
            Throw New SerializerException(String.Format("Error while casting integer to {0}.", GetType(E)), i.ToString, ex)
        End Try
    End Function
#End Region

    Friend Function CastTag(Of TagType As TagBase)(tagList() As TagBase, position As Integer) As TagType
        ' The type must match exactly, so a subclass of TagType is rejected, and a Nothing entry
        ' raises NullReferenceException.
        If tagList(position).GetType.Equals(GetType(TagType)) Then
            Return CType(tagList(position), TagType)
        Else
            Throw New InvalidCastException(String.Format("Could not build Message from Tag. Expected Type at position {0} = {1}. Found = {2}", position, GetType(TagType), tagList(position).GetType))
        End If
    End Function

#Region "Converter"
    Private Function ByteToBase64(ByVal b() As Byte) As String
        If b Is Nothing Then
            Return String.Empty
        Else
            Return Convert.ToBase64String(b)
        End If
    End Function
    Private Function Base64ToByte(ByVal s As String) As Byte()
        If String.IsNullOrEmpty(s) Then
            Return Nothing
        Else
            Return Convert.FromBase64String(s)
        End If
    End Function

#End Region
End Module
