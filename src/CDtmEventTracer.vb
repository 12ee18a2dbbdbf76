' Forwards event-log messages to a tracer, translating each event level into a tracer severity and
' tagging every trace with the fixed "Datamodel" source. With no tracer set, reports are dropped.
Option Explicit On
Option Strict On
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Global.Tracing
Imports System.Diagnostics

Public Class CDtmEventTracer
	Inherits CEventTracer

	'Constants
	Private Const TraceMessageSource As String = "Datamodel"

	'Locals
	Private m_Tracer As ITracer = Nothing

#Region ".structorsection"
	''' <summary>
	''' The parameterless constructor leaves the tracer unset, so every report from such an instance
	''' is ignored.
	''' </summary>
	Protected Sub New()

	End Sub
	Public Sub New(ByVal aTracer As ITracer)
		MyBase.New()
		m_Tracer = aTracer
	End Sub
#End Region

#Region ".members"
	Protected Overrides Sub IEventLog_Report(ByVal aEventMsg As ICS.Libraries.EventLog.CEventMessage)
		Dim leventType As EventLogLevel = aEventMsg.Level
		If Not (m_Tracer Is Nothing) Then
			' A level equal to the enum's zero value is skipped without tracing.
			If leventType = Nothing Then
				Exit Sub
			End If
			' Levels not named below keep this Information default.
			Dim MessageType As ITracer.RTSeverity = ITracer.RTSeverity.Information
			Select Case leventType
				Case EventLogLevel.Debug
					MessageType = ITracer.RTSeverity.Debug
				Case EventLogLevel.Information, EventLogLevel.Notification
					MessageType = ITracer.RTSeverity.Diagnostic
				Case EventLogLevel.ModuleDefinedInfo
					MessageType = ITracer.RTSeverity.Diagnostic
				Case EventLogLevel.NotificationWithPopup
					MessageType = ITracer.RTSeverity.Information
				Case EventLogLevel.ErrorAction, EventLogLevel.ModuleDefinedError
					MessageType = ITracer.RTSeverity.Error
			End Select
			m_Tracer.TraceMessage(aEventMsg.Text, MessageType, TraceMessageSource)
		End If
	End Sub

#End Region

End Class
