' Stand-in for the tracing and event log assemblies (MIDETRA.DTM.Global.Tracing,
' ICS.Libraries.EventLog) and for the FDT 1.x COM interfaces (Jigfdt.Fdt100). Messages are kept
' in memory and written to System.Diagnostics.Trace.

Namespace MIDETRA.DTM.Global.Tracing

    Public Class CTraceService
        Public Enum TraceDestination
            LogForget
            LogFile
        End Enum
    End Class

    ''' <summary>Trace sink of the runtime. It keeps every message it is given.</summary>
    Public Class ITracer

        Public Enum RTSeverity
            Debug
            Diagnostic
            Information
            RTInfo
            ieInfo
            IMPORTANT
            WarningMsg
            ieWarning
            [Error]
            ieError
            Critical
            Fatal
        End Enum

        Private ReadOnly m_Messages As New List(Of String)

        Public Sub TraceMessage(ByVal astrText As String, ByVal aSeverity As RTSeverity, ByVal astrSource As String)
            Dim lLine As String = String.Format("{0} [{1}] {2}", aSeverity, astrSource, astrText)
            SyncLock m_Messages
                m_Messages.Add(lLine)
            End SyncLock
            Trace.WriteLine(lLine)
        End Sub

        ''' <summary>Every traced line, as "severity [source] text".</summary>
        Public ReadOnly Property Messages() As List(Of String)
            Get
                SyncLock m_Messages
                    Return New List(Of String)(m_Messages)
                End SyncLock
            End Get
        End Property
    End Class

End Namespace

Namespace ICS.Libraries.EventLog

    Public Enum EventLogLevel
        None
        Debug
        Information
        Notification
        NotificationWithPopup
        ModuleDefinedInfo
        ErrorAction
        ModuleDefinedError
    End Enum

    Public Class CEventMessage
        Private ReadOnly m_Level As EventLogLevel
        Private ReadOnly m_Text As String

        Public Sub New(ByVal aLevel As EventLogLevel, ByVal astrText As String)
            m_Level = aLevel
            m_Text = astrText
        End Sub

        Public ReadOnly Property Level() As EventLogLevel
            Get
                Return m_Level
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return m_Text
            End Get
        End Property
    End Class

    Public Interface IEventLog
        Sub Report(ByVal aMessage As CEventMessage)
    End Interface

    ''' <summary>Writes messages to an event log; without a log they go to Trace only.</summary>
    Public Class CTraceLog

        Public Shared Sub Trace(ByVal astrText As String)
            System.Diagnostics.Trace.WriteLine(astrText)
        End Sub

        Public Shared Sub TraceErrorCC(ByVal aLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Report(aLog, EventLogLevel.ErrorAction, String.Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceWarningCC(ByVal aLog As IEventLog, ByVal astrFormat As String, ByVal ParamArray aArgs() As Object)
            Report(aLog, EventLogLevel.Notification, String.Format(astrFormat, aArgs))
        End Sub

        Public Shared Sub TraceErrorExceptionCC(ByVal aLog As IEventLog, ByVal aException As Exception)
            Report(aLog, EventLogLevel.ErrorAction, aException.ToString())
        End Sub

        Private Shared Sub Report(ByVal aLog As IEventLog, ByVal aLevel As EventLogLevel, ByVal astrText As String)
            If aLog Is Nothing Then
                Trace(astrText)
            Else
                aLog.Report(New CEventMessage(aLevel, astrText))
            End If
        End Sub
    End Class

End Namespace

Namespace Jigfdt.Fdt100

    Public Interface IDtmActiveXControl
    End Interface

    ''' <summary>The frame's communication channel to the device.</summary>
    Public Interface IFdtCommunication
        Function GetSupportedProtocols() As String
        ''' <summary>
        ''' Reads (abWrite False) or writes one device parameter. Returns 0 on success, otherwise the
        ''' communication error number (2 busy, 4 no connection, 9 device specific, ...).
        ''' </summary>
        Function TransactionRequest(ByVal abWrite As Boolean, ByVal astrParameter As String, ByRef aValue As String) As Integer
    End Interface

End Namespace
