' Defines a report with a fixed layout of eight sections, each pairing a section key with the
' field keys it holds, and post-processes the sections that the base class fills from a value
' dictionary. A Boolean flag, which the constructor clears, picks one of two rewrites. When the
' flag is set, the date in one section is reformatted with one format and a field is removed from
' every row of another section. When it is clear, only the date is reformatted, with a different
' format. Each rewrite step runs in its own Try block, so a failure leaves that step's data as the
' base class built it and the later steps still run.
Imports System.Globalization
Imports System.Management

Friend NotInheritable Class DateAdjustedReport
    Inherits ReportBase

    Private m_Enabled As Boolean

    Friend Sub New(ByVal first As String, ByVal second As String, ByVal third As String)
        MyBase.New(first, second, third)
        awk = StringTable.axx(1223412731)
        ' Every instance starts in the disabled mode. GetSections(values) reads the flag each time
        ' it is called, so SetEnabled(True) must come before that call to get the other branch.
        Me.SetEnabled(False)
    End Sub

    Friend Function GetEnabled() As Boolean
        Return Me.m_Enabled
    End Function

    Friend Sub SetEnabled(ByVal value As Boolean)
        Me.m_Enabled = value
    End Sub

    ''' <summary>
    ''' Each ReportSection pairs a section key with the ordered field keys collected for it, and
    ''' several field keys are shared by more than one section. GetSections(values) looks up two of
    ''' these sections by key, so those entries must stay in this list for its rewrites to find
    ''' anything.
    ''' </summary>
    Protected Overrides Function GetSections() As List(Of ReportSection)
        Return New List(Of ReportSection) From {
            New ReportSection(StringTable.axx(1223393133), New List(Of String) From {StringTable.axx(1223370535), StringTable.axx(1223412680), StringTable.axx(1223412697)}),
            New ReportSection(StringTable.axx(1223392966), New List(Of String) From {StringTable.axx(1223370334), StringTable.axx(1223370284), StringTable.axx(1223370272), StringTable.axx(1223412651)}),
            New ReportSection(StringTable.axx(1223390397), New List(Of String) From {StringTable.axx(1223370334), StringTable.axx(1223370291), StringTable.axx(1223412667), StringTable.axx(1223390857), StringTable.axx(1223390870), StringTable.axx(1223412614), StringTable.axx(1223370272), StringTable.axx(1223392710), StringTable.axx(1223412627), StringTable.axx(1223412349), StringTable.axx(1223412338), StringTable.axx(1223412312), StringTable.axx(1223412265)}),
            New ReportSection(StringTable.axx(1223393242), New List(Of String) From {StringTable.axx(1223392799), StringTable.axx(1223393194), StringTable.axx(1223370272)}),
            New ReportSection(StringTable.axx(1223392772), New List(Of String) From {StringTable.axx(1223370269), StringTable.axx(1223392799), StringTable.axx(1223370272), StringTable.axx(1223392710)}),
            New ReportSection(StringTable.axx(1223370469), New List(Of String) From {StringTable.axx(1223370535), StringTable.axx(1223412239)}),
            New ReportSection(StringTable.axx(1223370485), New List(Of String) From {StringTable.axx(1223370434), StringTable.axx(1223412249), StringTable.axx(1223370535), StringTable.axx(1223412462)}),
            New ReportSection(StringTable.axx(1223370412), New List(Of String) From {StringTable.axx(1223370535), StringTable.axx(1223370334), StringTable.axx(1223370426)})
        }
    End Function

    ''' <summary>
    ''' Takes the list the base class built from values, rewrites entries in place and returns that
    ''' same list.
    ''' </summary>
    Friend Overrides Function GetSections(ByVal values As Dictionary(Of String, String)) As List(Of ReportSection)
        Dim sections As List(Of ReportSection) = MyBase.GetSections(values)
        Dim parsedDate As Date
        Dim removeSection As ReportSection
        If Me.GetEnabled() Then
            Try
                ' If no section matches, Find returns Nothing and the next line throws. The Catch
                ' then leaves the list as it was.
                Dim dateSection As ReportSection = sections.Find(Function(section) section.anc() = StringTable.axx(1223390397))
                ' Only the first row of the section is read. Its value must be in the DMTF
                ' datetime text form that ManagementDateTimeConverter.ToDateTime parses
                ' (yyyymmddHHMMSS.mmmmmmsUUU), and it is converted to a local Date.
                parsedDate = ManagementDateTimeConverter.ToDateTime(dateSection.cay()(0)(StringTable.axx(1223370291)))
                ' Overwrites the raw value under the same key. The invariant culture keeps the
                ' output independent of the machine's regional settings.
                dateSection.cay()(0)(StringTable.axx(1223370291)) = parsedDate.ToString(StringTable.axx(1223383893), CultureInfo.InvariantCulture)
            Catch ex As Exception
            End Try
            Try
                removeSection = sections.Find(Function(section) section.anc() = StringTable.axx(1223370412))
                ' Removes one field key from every row of this section. Dictionary.Remove returns
                ' False instead of failing when a row lacks the key.
                For Each row As Dictionary(Of String, String) In removeSection.cay()
                    row.Remove(StringTable.axx(1223370334))
                Next
            Catch ex As Exception
            End Try
        Else
            ' In the disabled mode the date is reformatted with a different format string and no
            ' rows are changed.
            Try
                Dim dateSection As ReportSection = sections.Find(Function(section) section.anc() = StringTable.axx(1223390397))
                Dim sectionDate As Date = ManagementDateTimeConverter.ToDateTime(dateSection.cay()(0)(StringTable.axx(1223370291)))
                dateSection.cay()(0)(StringTable.axx(1223370291)) = sectionDate.ToString(StringTable.axx(1223412477), CultureInfo.InvariantCulture)
            Catch ex As Exception
            End Try
        End If
        Return sections
    End Function
End Class
