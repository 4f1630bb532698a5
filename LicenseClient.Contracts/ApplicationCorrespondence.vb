Imports System.Text


''' <summary>
''' Immutable message record. All values are set once through the constructor.
''' </summary>
Friend Class ApplicationCorrespondence

#Region "Properties"
	Friend ReadOnly Property ShowingStart As Date
	Friend ReadOnly Property ShowingEnd As Date
	Friend ReadOnly Property StartMoment As Integer
	Friend ReadOnly Property RepeatIntervall As TimeSpan
	Friend ReadOnly Property SuppressRepeat As Boolean
	Friend ReadOnly Property TargetProgramm As Integer
	Friend ReadOnly Property TargetProgrammPart As String

	Friend ReadOnly Property Text As String

#End Region

	Sub New(showingStart As Date, showingEnd As Date,
	  repeatMoment As Integer, repeatIntervall As TimeSpan, suppressRepeat As Boolean,
	  targetProgramm As Integer, targetProgrammPart As String, text As String)

		Me._ShowingStart = showingStart
		Me._ShowingEnd = showingEnd
		' The constructor argument repeatMoment is stored as StartMoment.
		Me._StartMoment = repeatMoment
		Me._RepeatIntervall = repeatIntervall
		Me._SuppressRepeat = suppressRepeat

		Me._TargetProgramm = targetProgramm
		Me._TargetProgrammPart = targetProgrammPart

		Me._Text = text

	End Sub

	''' <summary>This is a Bitmask!</summary>
	''' <remarks>Das Eigentliche Moment, das den Versand auslöst, kommt aus der Versand-Kanal-Konfiguration.
	''' ApplicationCorrespondence.Moment_Office.AfterStop sagt nur, dass die Anwendung AfterStop-Mails von lscore 
	''' weiterleitet (und die restlichen Parameter ausgewertet werden müssen).</remarks>
	Friend Enum Moment_Office
		''' <summary>
		''' BeforeStart is 0, so it cannot be detected by And-ing a mask. Now is &amp;HFF (255),
		''' which includes every other flag: &amp;H1, &amp;H2, &amp;H4, &amp;H10, &amp;H20 and
		''' &amp;H40.
		''' </summary>
		[BeforeStart] = 0
		[AfterStart] = &H1
		[BeforeStop] = &H2
		[AfterStop] = &H4
		[Register] = &H10
		[Activate] = &H20
		[SendLogFile] = &H40
		[Now] = &HFF
	End Enum
	Friend Enum StartMoment_Demo
		''' <summary>TriggerMoment.Activate</summary>
		sofort
		''' <summary>TriggerMoment.AfterStart</summary>
		abErstenLesen
		''' <summary>TriggerMoment.DateSpecific</summary>
		abZeitpunkt
	End Enum
	Friend Enum TargetProgramm_Demo
		''' <summary>Empfänger ist GK9</summary>
		GK9 = 1
		''' <summary>Empfänger ist GK10</summary>
		GK10 = 2
		''' <summary>Empfänger ist GV9</summary>
		GV9 = 101
		''' <summary>Empfänger ist GV10</summary>
		GV10 = 102
		Office = 66
		LicenseClient = 127
	End Enum
End Class

''' <summary>
''' This on is not a full Serializer. Don't use it to its full capability (eg object or inherit from it).
''' </summary>
''' <remarks></remarks>
Friend Class ApplicationCorrespondenceSerializer
	Inherits Serializer(Of ApplicationCorrespondence)

	''' <summary>
	''' Reads the eight tags by position. The indices must match FillTagArray exactly;
	''' reordering only one side shifts every field.
	''' </summary>
	Protected Overrides Function FromTagArray(tags() As TagBase) As ApplicationCorrespondence

		' FromBinary restores the DateTimeKind stored by ToBinary. A Local value is converted
		' to the local time zone of the reading machine.
		Dim sd As Date = Date.FromBinary(TagEditor.GetLong(TagEditor.CastTag(Of TagSimple)(tags, 0)))
		Dim se As Date = Date.FromBinary(TagEditor.GetLong(TagEditor.CastTag(Of TagSimple)(tags, 1)))
		Dim rm As Integer = TagEditor.GetInteger(TagEditor.CastTag(Of TagSimple)(tags, 2))
		' Ticks round-trip the interval exactly, without rounding.
		Dim ri As TimeSpan = TimeSpan.FromTicks(TagEditor.GetLong(TagEditor.CastTag(Of TagSimple)(tags, 3)))
		Dim sr As Boolean = TagEditor.GetBoolean(TagEditor.CastTag(Of TagSimple)(tags, 4))
		Dim tp As Integer = TagEditor.GetInteger(TagEditor.CastTag(Of TagSimple)(tags, 5))
		Dim ts As String = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 6))
		Dim t As String = TagEditor.GetString(TagEditor.CastTag(Of TagSimple)(tags, 7))

		Return New ApplicationCorrespondence(sd, se, rm, ri, sr, tp, ts, t)
	End Function

	Protected Overrides Sub FillTagArray(item As ApplicationCorrespondence, ByRef tags() As TagBase)
		tags(0) = TagEditor.Generate(item.ShowingStart.ToBinary)
		tags(1) = TagEditor.Generate(item.ShowingEnd.ToBinary)
		tags(2) = TagEditor.Generate(item.StartMoment)
		tags(3) = TagEditor.Generate(item.RepeatIntervall.Ticks)
		tags(4) = TagEditor.Generate(item.SuppressRepeat)

		tags(5) = TagEditor.Generate(item.TargetProgramm)
		tags(6) = TagEditor.Generate(item.TargetProgrammPart)

		tags(7) = TagEditor.Generate(item.Text)
	End Sub

	Friend Sub New()
		' Eight tags, indices 0 to 7.
		MyBase.New(8)
	End Sub
End Class
