' Adapts the generic application environment to one runtime context: every member delegates to the
' context passed to the constructor, for configuration, message display, error logging and the
' application path. The event log is created lazily, only while the data-model trace setting is
' true, and is then cached. Message display falls back to logging when no FDT container is
' present.
Option Explicit On

Imports System.Windows.Forms
Imports MIDETRA.DTM.FDT.Runtime
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmAppEnvironment
    Inherits CAppEnvironment
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIAppEnvironment

    ''' <summary>
    ''' Shared runtime context that every member dereferences, so the constructor must receive a
    ''' non-null one.
    ''' </summary>
    Protected m_RtContext As CRTContext = Nothing

    Private m_EventLog As IEventLog = Nothing

    Public Overrides ReadOnly Property EventLog() As IEventLog
        Get

            ' Once created, the tracer is reused, so a later change to the trace setting no longer
            ' disables it.
            If Not m_EventLog Is Nothing Then
                Return m_EventLog
            End If

            ' While the flag is false nothing is cached, so the setting is read again on each
            ' access.
            Dim bFlag As Boolean = CBool(GetConfigValue(TRACE_TRACE_DATAMODEL_ERRORS_KEY, TRACE_TRACE_DATAMODEL_ERRORS_DEF))
            If Not bFlag Then
                Return Nothing
            End If

            m_EventLog = New CDtmEventTracer(m_RtContext.Tracer.TraceService)

            Return m_EventLog

        End Get
    End Property

    Public Overrides Function ShowMessage(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As System.Windows.Forms.MessageBoxButtons, ByVal aIcon As System.Windows.Forms.MessageBoxIcon, ByVal aDefButton As System.Windows.Forms.MessageBoxDefaultButton) As System.Windows.Forms.DialogResult
        ' Forwards without a help file or help context.
        Return DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, Nothing, Nothing)
    End Function

    Public Overrides ReadOnly Property PrivateDialogEnabled() As Boolean
        Get
            Return m_RtContext.PrivateDialogEnabled
        End Get
    End Property

    Public Overrides ReadOnly Property MainAssemblyName() As String
        Get
            ' Simple name of the assembly that defines the runtime type of DtmInterface, not of
            ' this class.
            Return System.Reflection.Assembly.GetAssembly(m_RtContext.DtmInterface.GetType).GetName.Name
        End Get
    End Property

    Public Sub New( _
        ByVal astrLanguage As String, _
        ByVal anUserLevel As Integer, _
        ByVal aRtContext As CRTContext)
        MyBase.New(astrLanguage, anUserLevel)
        m_RtContext = aRtContext
    End Sub

    Public Function DisplayMessage( _
       ByVal aMsgText As String, _
       Optional ByVal aTitle As String = Nothing, _
       Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
       Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, _
       Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
       Optional ByVal aHelpFile As String = Nothing, _
       Optional ByVal aHelpContext As String = Nothing) As System.Windows.Forms.DialogResult Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIAppEnvironment.DisplayMessage

        ' Without a container the message cannot be shown, so the text is logged and
        ' DialogResult.None tells callers that no button was pressed.
        If m_RtContext.FDTContainer Is Nothing OrElse m_RtContext.FDTContainer.FdtContainer Is Nothing Then
            Me.LogErrorMessage(aMsgText)
            Return DialogResult.None
        End If

        Return m_RtContext.DisplayMessage(aMsgText, aTitle, aButtons, aIcon, aDefButton, aHelpFile, aHelpContext)
    End Function

    Public Overrides Sub LogErrorMessage(ByVal aMsgText As String)
        m_RtContext.LogErrorMessage(aMsgText)
    End Sub

    Public Overrides ReadOnly Property AppPath() As String
        Get
            Return m_RtContext.XmlHelpers.AppPath
        End Get
    End Property

    Public Overrides Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        ' DtmInterface must be a CDtmBusiness, because CType throws an InvalidCastException for
        ' any other type.
        Return CType(m_RtContext.DtmInterface, CDtmBusiness).DTMConfigFile.GetConfigValue(aKey, aDefaultValue)
    End Function

    ''' <summary>
    ''' Exposes the same value as PrivateDialogEnabled to callers that use the GUI interface.
    ''' </summary>
    ReadOnly Property PrivateDialogEnabled1() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUIAppEnvironment.PrivateDialogEnabled
        Get
            Return m_RtContext.PrivateDialogEnabled
        End Get
    End Property
End Class
