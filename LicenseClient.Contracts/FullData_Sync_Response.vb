Imports TuTNet.Contracts

''' <summary>
''' Outcome flags of one full data sync. The constructor starts every flag at False and
''' abortMoment at NoAbort.
''' </summary>
Friend Class FullData_Sync_Response

#Region "Properties"

	'Communication Object has been generated
	Friend successCommunication As Boolean
	'TCP Connection
	Friend successResponseHandling As Boolean
	'Application Evaluation
	Friend successEvaluation As Boolean

	'Exception that stoped the process.
	Friend funcException As String

	Friend timedOut As Boolean

	'Evaluation of the Response has overwhelmed the app (e.g. File Not Found Exception due to Path that is not regarded) thrown and the local store have not been successfully applied.
	Friend abortMoment As EvalMoment

	Friend newAct As Boolean
	Friend delAct As Boolean
	Friend updateDongle As Boolean
	Friend newCorrespondence As Boolean
#End Region

	''' <summary>
	''' Writes a pipe-separated summary such as "comm=True|Resp=True|Eval=False|abort=0|...".
	''' funcException and timedOut are not part of it.
	''' </summary>
	Friend Sub toString(ByRef sb As System.Text.StringBuilder)

		sb.Append("comm=")
		sb.Append(successCommunication)

		sb.Append("|Resp=")
		sb.Append(successResponseHandling)

		sb.Append("|Eval=")
		sb.Append(successEvaluation)

		sb.Append("|abort=")
		' The abort moment is written as its numeric value, not its name.
		sb.Append(CByte(abortMoment))

		sb.Append("|newAct=")
		sb.Append(newAct)

		sb.Append("|delAct=")
		sb.Append(delAct)

		sb.Append("|updDong=")
		sb.Append(updateDongle)

		sb.Append("|corr=")
		sb.Append(newCorrespondence)

	End Sub

#Region "Construct"
	''' <summary>
	''' Sets all flags and values to default values
	''' </summary>
	''' <remarks></remarks>
	Friend Sub New()
		successCommunication = False
		successResponseHandling = False
		successEvaluation = False

		funcException = Nothing

		timedOut = False
		abortMoment = EvalMoment.NoAbort

		newAct = False
		delAct = False
		updateDongle = False
		newCorrespondence = False
	End Sub

#End Region

End Class

Friend Class FullData_Sync_Response(Of T)
	Inherits FullData_Sync_Response

	Friend param As T

#Region "Construct"
	''' <summary>
	''' Sets all flags and values to default values
	''' </summary>
	''' <remarks></remarks>
	Friend Sub New()
		MyBase.New()

		' For a value type T this gives its default, e.g. 0 for Integer.
		param = Nothing
	End Sub

	''' <summary>
	''' Overloads hides rather than overrides, so a call through a FullData_Sync_Response
	''' reference prints without the param part.
	''' </summary>
	Friend Overloads Sub toString(ByRef sb As System.Text.StringBuilder)

		MyBase.toString(sb)

		sb.Append("|param=")
		' A Nothing param appends nothing, so the text ends in "|param=".
		sb.Append(param)

	End Sub

	''' <summary>
	''' Copies each field of data by hand. A field added to the base class has to be copied here
	''' as well, or it keeps its default.
	''' </summary>
	Friend Sub New(data As FullData_Sync_Response, param As T)
		MyBase.New()

		Me.successCommunication = data.successCommunication
		Me.successResponseHandling = data.successResponseHandling
		Me.successEvaluation = data.successEvaluation

		Me.funcException = data.funcException

		Me.timedOut = data.timedOut
		Me.abortMoment = data.abortMoment

		Me.newAct = data.newAct
		Me.delAct = data.delAct
		Me.updateDongle = data.updateDongle
		Me.newCorrespondence = data.newCorrespondence

		Me.param = param
	End Sub


#End Region

End Class
