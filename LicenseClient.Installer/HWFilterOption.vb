''' <summary>
''' Derives three feature switches from the InstallVersion value in the first component of the
''' "Reg-LicenseClient" group. Each switch turns on when that version is at least its
''' SpecialVersions threshold. All switches start off, and any failure, such as a missing group, an
''' empty list or an unparsable version, leaves the rest as they stood.
''' </summary>
Friend Class HWFilterOption
    Friend ReadOnly Property Sort As Boolean
        Get
            Return _Sort
        End Get
    End Property
    Private _Sort As Boolean = False

    Friend ReadOnly Property OSFormatInstallDateVCOmitCaption As Boolean
        Get
            Return _OSFormatInstallDateVCOmitCaption
        End Get
    End Property
    Private _OSFormatInstallDateVCOmitCaption As Boolean = False

    Friend ReadOnly Property NAOmitVirtual As Boolean
        Get
            Return _NAOmitVirtual
        End Get
    End Property
    Private _NAOmitVirtual As Boolean = False

    Friend Sub New(fingerprints As ComponentGroup_Base())
        Dim regInfo = fingerprints.ToList.Find(Function(x) x.Name = "Reg-LicenseClient")
        Try
            If regInfo IsNot Nothing Then
                Dim instvers = ""
                ' A missing key leaves instvers as Nothing, and New Version then throws. The empty
                ' Catch below absorbs this, as it does an empty component list.
                regInfo.ComponentList(0).TryGetValue("InstallVersion", instvers)
                Dim version As New Version(instvers)

                ' threshold.CompareTo(version) <= 0 means the installed version is at or above the
                ' threshold, e.g. installed 2.0 against threshold 1.5 turns the switch on.
                If SpecialVersions.LC_Nov2021_FilteredFP_Sorted_Version.CompareTo(version) <= 0 Then
                    _Sort = True
                End If

                If SpecialVersions.LC_Nov2021_FilteredFP_OSFormatInstallDateVCOmitCaption_Version.CompareTo(version) <= 0 Then
                    _OSFormatInstallDateVCOmitCaption = True
                End If

                If SpecialVersions.LC_Apr2022_FilteredFP_NAOmitVirtual_Version.CompareTo(version) <= 0 Then
                    _NAOmitVirtual = True
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
