Imports System.ServiceProcess

Namespace LicenseClient.Core

    ''' <summary>
    ''' The licence client service. OnStart builds a ClientBootstrapper (config, host check, engine)
    ''' and starts it, OnStop stops it, custom command 128 asks it for the licence state. What
    ''' happens is written to the service's EventLog; the console runner (LicenseClientRunner) calls the Pub_
    ''' members and echoes the log.
    ''' </summary>
    Public Class Service1
        Inherits ServiceBase

        Public Const LicenseStateCommand As Integer = 128

        Private _bootstrapper As ClientBootstrapper

        Public Sub New()
            ServiceName = "LicenseClientService"
        End Sub

        Public Sub Pub_OnStart(args As String())
            OnStart(args)
        End Sub

        Public Sub Pub_OnStop()
            OnStop()
        End Sub

        Public Sub Pub_OnCustomCommand(command As Integer)
            OnCustomCommand(command)
        End Sub

        ''' <summary>The help text of the runner's commands.</summary>
        Public Function GetCommands() As String
            Return "Commands:" & vbCrLf &
                "  help          shows these commands" & vbCrLf &
                "  start [args]  starts the service (OnStart) with the given arguments" & vbCrLf &
                "  stop          stops the service (OnStop)" & vbCrLf &
                "  nc N          sends custom command N (OnCustomCommand); " & LicenseStateCommand & " writes the licence state" & vbCrLf &
                "  exit          stops the pipe server and ends the runner"
        End Function

        Protected Overrides Sub OnStart(args As String())
            Try
                EventLog.WriteEntry(String.Format("Starting with arguments: {0}", If(args Is Nothing, String.Empty, String.Join(" ", args))))
                _bootstrapper = New ClientBootstrapper()
                _bootstrapper.Start()
                EventLog.WriteEntry("Service started.")
            Catch ex As Exception
                WriteError(ex)
            End Try
        End Sub

        Protected Overrides Sub OnStop()
            Try
                If _bootstrapper Is Nothing Then
                    EventLog.WriteEntry("Stop: the service is not started.", EventLogEntryType.Warning)
                    Return
                End If
                _bootstrapper.Stop()
                _bootstrapper = Nothing
                EventLog.WriteEntry("Service stopped.")
            Catch ex As Exception
                WriteError(ex)
            End Try
        End Sub

        Protected Overrides Sub OnCustomCommand(command As Integer)
            Try
                If command <> LicenseStateCommand Then
                    EventLog.WriteEntry(String.Format("Custom command {0} is not known.", command), EventLogEntryType.Warning)
                ElseIf _bootstrapper Is Nothing Then
                    EventLog.WriteEntry(String.Format("Custom command {0}: the service is not started.", command), EventLogEntryType.Warning)
                Else
                    EventLog.WriteEntry(String.Format("Licence state: {0}", _bootstrapper.GetLicenseState()))
                End If
            Catch ex As Exception
                WriteError(ex)
            End Try
        End Sub

        ''' <summary>Writes the failure and each cause under it, e.g. "Startup Failed. Cause: ...".</summary>
        Private Sub WriteError(ex As Exception)
            Dim text As String = ex.Message
            Dim inner As Exception = ex.InnerException
            While inner IsNot Nothing
                text &= " Cause: " & inner.Message
                inner = inner.InnerException
            End While
            EventLog.WriteEntry(text, EventLogEntryType.Error)
        End Sub

    End Class

End Namespace
