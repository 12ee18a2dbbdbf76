' Acts as the device server for the runtime: it turns the base transaction server's read and write
' command lists into runtime communication requests and serves data-model and state queries to GUI
' observers. Each list goes one of two ways, chosen by IsComplete. Complete lists go through the
' runtime's OnlineParameters upload/download. All other lists go through a transaction group
' stored in m_TransGroups under the list's ServerInvokeId. The runtime reports back through the
' IRTProgress callbacks, which route to the matching finish handler; that handler maps the status,
' calls ExecuteCompleted and resets the GUI communication counter that was set when the request
' started. Start must run before any transaction group is used, because it creates m_TransGroups,
' the event log and the version description that CreateModelBase passes on; GUI queries open a
' short-lived model base and close it again.
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting.IGUIObserver
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.CommunicationModel
Imports ICS.Libraries.VirtDatabase
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports MIDETRA.DTM.PrivateFunctions

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports System.Reflection
Imports System.IO
Imports System.Reflection.Assembly
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices

''' <summary>
''' Server context class for the fdt profile 1.2 dll
''' </summary>
''' <remarks></remarks>
<ComVisible(False)> _
Public Class CDtmServer
    Inherits CTransServer
    Implements IGUIDataServer, IRTProgress

    ''' <summary>
    ''' Flag values are combined with a bitwise And in DoSaveRequest. UpDownLoad is the bit checked
    ''' against the configured auto-save level: a configured value of 5 gives 5 And 4 = 4, so saves
    ''' after transfers go ahead, while 0 or 1 blocks them.
    ''' </summary>
    <Flags()> _
    Public Enum AutoSaveRequestLevels
        None = 0
        UpDownLoad = 4
    End Enum

    ''' <summary>
    ''' Joined to the XML form path in the constructor to locate the data model file, then stored
    ''' relative to the application root.
    ''' </summary>
    Private Const DATAMODELFILENAME As String = "DTMDataModel.xml"

    ''' <summary>
    ''' Set from StartThread's result in Start and cleared in Stop; while it is False, Stop does
    ''' nothing, so calling Stop twice has no further effect.
    ''' </summary>
    Private m_IsStarted As Boolean = False
    Private m_RtContext As CRTContext = Nothing
    ''' <summary>
    ''' LCID from the last SetLanguage call; each model base created afterwards is built with it.
    ''' </summary>
    Private m_CurrentLanguage As Integer = 0
    ''' <summary>
    ''' Maps a ServerInvokeId string to its CRTTransactionGroup. It is created in Start, and entries
    ''' are removed when a group finishes or fails to start.
    ''' </summary>
    Private m_TransGroups As Hashtable = Nothing

    ''' <summary>
    ''' Its two flags are changed only through the write-only properties ParameterLoadedFromDevice
    ''' and InstanceDataSetLoaded, which also notify the GUI.
    ''' </summary>
    Private m_DataState As CDtmDataState = Nothing                      'Current RT data state information of the device dtm
    Private m_RootPath As String = String.Empty
    ''' <summary>
    ''' Full data-model path with the root path text cut out, so it becomes relative when the model
    ''' lies under the application folder.
    ''' </summary>
    Private m_DataModelPath As String = String.Empty
    Private m_VersionDesc As CVersionDesc = Nothing                     'Current data model hardware version identification information
    ''' <summary>
    ''' Assigned only in SetGUIObserver. Most helpers check it for Nothing, but observer
    ''' registration and RegisteredGuiCount use it directly, so SetGUIObserver has to come first.
    ''' </summary>
    Private m_GuiObserver As CDtmGUIObserver = Nothing                  'Reference to observer adm to the data server
    ''' <summary>
    ''' Created in Start and set back to Nothing in Stop; exposed through the EventLog override and
    ''' handed to each model base.
    ''' </summary>
    Private m_EventLog As IEventLog = Nothing                           'Reference to the event log for communication tasks


    '---------------------- methods -------------------------------
    Public Sub New(ByVal aRtContext As CRTContext)
        MyBase.New()

        m_RtContext = aRtContext

        ' Wraps the runtime's own data state object so this server and the GUI share one view of
        ' it.
        m_DataState = New CDtmDataState(aRtContext.DtmDataState)
        Try
            ' Without XML helpers both paths stay empty, and the model base is then created with
            ' empty paths.
            If (Not aRtContext.XmlHelpers Is Nothing) Then
                m_RootPath = aRtContext.XmlHelpers.AppPath
                ' Example: with AppPath "C:\App\" and XMLFormPath "C:\App\Forms\", the full path
                ' is "C:\App\Forms\DTMDataModel.xml" and the stored value is
                ' "Forms\DTMDataModel.xml". GetFullPath also collapses any ".." segments before
                ' the root text is removed.
                Dim strPath As String = Path.GetFullPath(aRtContext.XmlHelpers.XMLFormPath & DATAMODELFILENAME)
                m_DataModelPath = strPath.Replace(m_RootPath, String.Empty)
            End If
        Catch ex As Exception
            ' A failure here is only traced, so construction still succeeds and any path not yet
            ' assigned stays empty.
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Passes the start state to the observer's in-progress counter and broadcasts the Boolean it
    ''' returns as aeCommInProgress. Every code path that calls this has a matching
    ''' ResetGuiCommInProgress, either on immediate failure or in the finish handler.
    ''' </summary>
    Private Sub SetGuiCommInProgress()
        If (m_GuiObserver Is Nothing) Then
            Return
        End If

        Try
            Dim bCommInProgress As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.CommunicationStart)
            m_GuiObserver.GUIEvent(GuiManEventType.aeCommInProgress, bCommInProgress)
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Counterpart of SetGuiCommInProgress: passes NoOrder and broadcasts whatever in-progress flag
    ''' the observer now reports, so the GUI sees the combined state rather than a plain False.
    ''' </summary>
    Private Sub ResetGuiCommInProgress()
        If (m_GuiObserver Is Nothing) Then
            Return
        End If

        Try
            Dim bCommInProgress As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.NoOrder)
            m_GuiObserver.GUIEvent(GuiManEventType.aeCommInProgress, bCommInProgress)
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Forwards runtime progress unchanged to the GUI; it is only called for transaction-group
    ''' lists, from OnProcessProgress.
    ''' </summary>
    Private Sub GuiProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aIsCyclic As Boolean)
        If (m_GuiObserver Is Nothing) Then
            Return
        End If

        Try
            m_GuiObserver.GUIEvent(GuiManEventType.aeCommProgress, aInvokeId, aPercent, aIsCyclic)
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Sends the same aeCommProgress event as GuiProcessProgress but with a percent of -1, which is
    ''' how the end of a transfer is signalled to the GUI.
    ''' </summary>
    Private Sub GuiProcessFinished(ByVal aInvokeId As String, ByVal aIsCyclic As Boolean, ByVal bSetParameterLoadedFromDevice As Boolean)
        If (m_GuiObserver Is Nothing) Then
            Return
        End If
        Try
            m_GuiObserver.GUIEvent(GuiManEventType.aeCommProgress, aInvokeId, CShort(-1), aIsCyclic)
            'set ParameterLoadedFromDevice while com was OK
            If bSetParameterLoadedFromDevice Then
                ' Goes through the property so the GUI gets aeDeviceDirtyState only when the flag
                ' actually changes.
                ParameterLoadedFromDevice = True
            End If
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try
    End Sub

    ''' <summary>
    ''' Resolves an icon path against the application path and returns it only if the file exists. A
    ''' missing file is logged with the key and table name; both that case and an exception return
    ''' an empty string, which callers treat as "no icon".
    ''' </summary>
    Private Function GetTableIconPath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
        Try
            Dim strPath As String = CDtmTranslator.GetAbsolutePath(m_RtContext.XmlHelpers.AppPath, aPath)

            If (File.Exists(strPath) = True) Then
                Return strPath
            Else
                Dim strTrace As String = String.Format(GetLanguageText("GuiIdMsgNoImagePath"), aKey, aTable)
                m_RtContext.LogErrorMessage(strTrace)
                Return String.Empty
            End If

        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Same resolution and logging as GetTableIconPath, used for the company and device images
    ''' taken from the main table.
    ''' </summary>
    Private Function GetTableImagePath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
        Try
            Dim strPath As String = CDtmTranslator.GetAbsolutePath(m_RtContext.XmlHelpers.AppPath, aPath)

            If (File.Exists(strPath) = True) Then
                Return strPath
            Else
                Dim strTrace As String = String.Format(GetLanguageText("GuiIdMsgNoImagePath"), aKey, aTable)
                m_RtContext.LogErrorMessage(strTrace)
                Return String.Empty
            End If

        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try

        Return String.Empty
    End Function

    Private Function GetTableImageUrlPath(ByVal aPath As String, ByVal aKey As String, ByVal aTable As String) As String
        ' Empty input or the "#NDEF#" marker gives an empty result before any URI parsing is
        ' attempted.
        If (aPath = String.Empty Or aPath = "#NDEF#") Then Return String.Empty

        Try
            ' Only absolute URIs with the http scheme are passed through unchanged; https and
            ' other schemes return empty, and a relative string makes the Uri constructor throw,
            ' which is traced and also returns empty.
            Dim uri As New Uri(aPath)
            If (uri.Scheme = Uri.UriSchemeHttp) Then Return aPath

        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Maps an order to the runtime transaction state using two facts: direction (IsRead) and
    ''' whether validation is enabled. Read with validation gives ValidateUpload, read without gives
    ''' UploadData, and the same pattern gives ValidateDownload or DownloadData for writes.
    ''' </summary>
    Private Function GetTransactionStateFromOrder(ByVal aOrder As COrder) As CRTOnlineParameters.RTOnlineTransactionState
        Dim bValidate As Boolean = (aOrder.ValidateType <> COrder.eValidateType.Disabled)
        If (aOrder.IsRead) Then
            If (bValidate) Then
                Return CRTOnlineParameters.RTOnlineTransactionState.ValidateUpload
            Else
                Return CRTOnlineParameters.RTOnlineTransactionState.UploadData
            End If
        End If
        If (bValidate) Then
            Return CRTOnlineParameters.RTOnlineTransactionState.ValidateDownload
        Else
            Return CRTOnlineParameters.RTOnlineTransactionState.DownloadData
        End If
    End Function

    ''' <summary>
    ''' Picks the message for a failed order. Validation takes priority over direction, so a
    ''' validating read still reports the device-validation error rather than the upload error.
    ''' </summary>
    Private Sub ShowCommErrorMessage(ByVal aOrder As COrder)
        Dim bValidate As Boolean = (aOrder.ValidateType <> COrder.eValidateType.Disabled)

        Dim strMessageKey As String = String.Empty
        If (bValidate) Then
            strMessageKey = "comm_err_at_device_validation"
        Else
            If (aOrder.IsRead) Then
                strMessageKey = "comm_err_at_param_upload"
            Else
                strMessageKey = "comm_err_at_param_download"
            End If
        End If

        Dim strMessageText As String = m_RtContext.GetRuntimeDictionaryMessage(strMessageKey)

        'Set Progress in OrderControl to 100 & Red
        Dim Progress As IWorkProgress = aOrder.Progress
        ' The order's progress bar is set to 100 and carries the error text, even when no dialog
        ' is shown.
        If (Not Progress Is Nothing) Then
            Progress.SetMessage(100, strMessageText)
        End If

        'wait dedicated error dialogue
        If (m_RtContext.FDTContainer.LogErrorsMode = CRTFdtContainerInterface.RTLogErrorsMode.LoggingErrors) Then  'show dialog only in the errors mode
            m_RtContext.DisplayMessage(strMessageText & Environment.NewLine & Environment.NewLine & m_RtContext.GetRuntimeDictionaryMessage("comm_recover_hint"), Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        End If
    End Sub


    '------------------ Online Parameters ---------------------
    Private Function ExecuteOnlineParameters(ByVal aCommandList As CAsyncCommandList) As Boolean
        ' Direction comes from the order; the start-dialog flag is true only when the list's phase
        ' is StartDialog.
        Dim bUpload As Boolean = aCommandList.Order.IsRead
        Dim bStartDialog As Boolean = (aCommandList.Phase = CCommunicationProgress.ePhase.StartDialog)
        Dim commandlistAdapter As IRTCommandList = New CDtmCommandList(aCommandList, CommunicationModule, m_RtContext)
        Dim strInvokeId As String = String.Empty
        ' Private-function lists run with an empty client invoke id. CancelExecutingCommandList
        ' applies the same rule, so a later cancel names the same request.
        If (Not aCommandList.IsPrivateFunc) Then
            strInvokeId = aCommandList.ClientInvokeId
        End If

        ' Counter is raised before the request. After a successful start it is lowered in
        ' OnOnlineParametersFinished; after a refusal it is lowered below.
        SetGuiCommInProgress()

        If (bUpload) Then
            ' Me is passed as the progress sink and aCommandList as extra data, which is what
            ' OnProcessProgress and OnProcessFinished later receive back.
            If (m_RtContext.OnlineParameters.UploadRequest(strInvokeId, commandlistAdapter, bStartDialog, True, Me, aCommandList)) Then
                Return True
            End If
        Else
            If (m_RtContext.OnlineParameters.DownloadRequest(strInvokeId, commandlistAdapter, bStartDialog, True, Me, aCommandList)) Then
                Return True
            End If
        End If

        ' Reached only when the runtime refused the request: no finish callback will come, so the
        ' list is completed as Failed and the counter is reset here.
        ExecuteCompleted(aCommandList, CCommandList.eTransResult.Failed)
        ResetGuiCommInProgress()
        Return False
    End Function

    Private Sub OnOnlineParametersFinished(ByVal aInvokeId As String, ByVal aAsyncCommandList As CAsyncCommandList)
        ' Callbacks whose invoke id does not match the current online-parameters group id are
        ' ignored, so no completion or counter reset happens for them.
        If (Not CRTContext.GuidStringsMatch(aInvokeId, m_RtContext.OnlineParameters.GroupId)) Then
            Return
        End If

        Try
            Dim commandResult As CRTTransactionGroup.RTTransactionGroupStatus
            Dim transResult As CCommandList.eTransResult
            Dim command As CDtmCommand
            Dim request As CRTTransaction

            ' Each runtime request's status code is passed back to its command before completion,
            ' so per-command results are set before ExecuteCompleted assigns the default error to
            ' commands left without a status.
            For Each request In m_RtContext.Communicator.GetDataExchangeRequests(m_RtContext.OnlineParameters.GroupId)
                command = CType(request.Command, CDtmCommand)
                command.EvaluateTransactionStatusCode(request.StatusCode)
            Next

            'Evaluate the result state
            transResult = CCommandList.eTransResult.Undefined
            ' Maps the group status: Done gives Done, TextInfoOK gives Failed, InappropriateData
            ' gives FailedInvalidData, and every other status leaves Undefined.
            commandResult = m_RtContext.OnlineParameters.LastResultStatus
            If (commandResult = CRTTransactionGroup.RTTransactionGroupStatus.Done) Then
                transResult = CCommandList.eTransResult.Done
            ElseIf (commandResult = CRTTransactionGroup.RTTransactionGroupStatus.TextInfoOK) Then
                transResult = CCommandList.eTransResult.Failed
            ElseIf (commandResult = CRTTransactionGroup.RTTransactionGroupStatus.InappropriateData) Then
                transResult = CCommandList.eTransResult.FailedInvalidData
            End If

            'Execute Completed
            ExecuteCompleted(aAsyncCommandList, transResult)

        Finally
            ' The counter is lowered even if evaluating or completing the list throws.
            ResetGuiCommInProgress()
        End Try
    End Sub

    ''' <summary>
    ''' Handles the end of a complete (online-parameter) order. A cancelled order shows the error
    ''' and raises aeCanceled without ending the runtime process. Otherwise, a failed order shows
    ''' the error. A validating order ends the process only on error, with EndProcess(True). A
    ''' non-validating order always ends it with EndProcess(False) and requests an auto-save when it
    ''' succeeded.
    ''' </summary>
    Private Sub CancelPendingOnlineParameters(ByVal aOrder As COrder)
        Dim bValidate As Boolean = (aOrder.ValidateType <> COrder.eValidateType.Disabled)
        Dim bError As Boolean = Not aOrder.IsSucceeded
        Dim transProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)
        If (transProgress.State = CCommunicationProgress.eState.Canceled) Then
            bError = True
            ShowCommErrorMessage(aOrder)
            If (Not m_GuiObserver Is Nothing) Then
                m_GuiObserver.GUIEvent(GuiManEventType.aeCanceled, Nothing)
            End If
        Else
            If (bError) Then
                ShowCommErrorMessage(aOrder)
            End If
            If (bValidate) Then
                If (bError) Then
                    m_RtContext.OnlineParameters.EndProcess(True)
                End If
            Else
                m_RtContext.OnlineParameters.EndProcess(False)
                If (Not bError) Then
                    ' This save still depends on the configured auto-save level and on the data
                    ' being dirty; see both DoSaveRequest overloads.
                    DoSaveRequest(AutoSaveRequestLevels.UpDownLoad)
                End If
            End If
        End If

        ' The loaded-from-device flag is set only for a successful, non-validating transfer.
        GuiProcessFinished(transProgress.InvokeId, transProgress.IsCyclic, (Not bError) And (Not bValidate))
    End Sub


    '------------------ Transaction groups ------------------------
    Private Function ExecuteTransGroup(ByVal aCommandList As CAsyncCommandList) As Boolean
        'NOTE: The transaction group for the primary protocol is
        ' implemented as a specific CRTTransactionGroup class which
        ' must reside in the RT environment. The idea is that CFF
        ' defines, what a transaction group is for a given device
        ' and can identify the relevant commands that need to be
        ' executed in order. Currently, this method is used for
        ' CFF checking.

        Dim bStarted As Boolean = False
        ' Counter is raised first. It is lowered in OnTransGroupFinished after a successful start,
        ' or in the failure branch at the end of this method.
        SetGuiCommInProgress()

        Try
            'Setting up the transactiongroup, identical ServerInvokeIds will always reuse the same transaction group here
            Dim commandList As New CDtmCommandList(aCommandList, CommunicationModule, m_RtContext)
            Dim rtResult As CRTTransactionGroup.RTTransactionGroupStatus
            Dim strServerInvokeId As String = aCommandList.ServerInvokeId
            Dim transGroup As CRTTransactionGroup
            ' A group left over for the same ServerInvokeId is reused after its old requests are
            ' removed; otherwise a new group is created and registered.
            If (m_TransGroups.Contains(strServerInvokeId)) Then
                transGroup = CType(m_TransGroups.Item(strServerInvokeId), CRTTransactionGroup)
                transGroup.RemoveRequests()
            Else
                transGroup = New CRTTransactionGroup(m_RtContext)
                m_TransGroups.Add(strServerInvokeId, transGroup)
            End If

            'Assign groupId
            transGroup.AssignGroupId(strServerInvokeId)

            'Open the connection and start the requests
            rtResult = transGroup.OpenConnection()

            'Add requests
            If (rtResult = CRTTransactionGroup.RTTransactionGroupStatus.Done) Then
                ' Requests are added only after the connection opened with Done, and executed only
                ' if adding also returned Done; the first non-Done status skips the remaining
                ' steps.
                rtResult = transGroup.AddRequests(commandList)

                'Start processing
                If (rtResult = CRTTransactionGroup.RTTransactionGroupStatus.Done) Then
                    ' Me and aCommandList are handed over so the runtime reports progress and
                    ' completion to OnProcessProgress and OnProcessFinished with this list as
                    ' extra data.
                    rtResult = transGroup.ExecuteRequests(Me, aCommandList, True, True, True, False)
                End If
            End If

            'Check result
            If (rtResult = CRTTransactionGroup.RTTransactionGroupStatus.Done) Then
                ' On success the group stays registered, because OnTransGroupFinished and
                ' CancelExecutingCommandList look it up by the same id.
                bStarted = True
                Return True
            Else
                'Clean up transaction group
                transGroup.Clear()
                m_TransGroups.Remove(strServerInvokeId)
            End If

        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod())
        End Try

        ' Reached after a non-Done status or an exception. The list is completed as Failed and the
        ' counter lowered, because no finish callback is pending.
        If (Not bStarted) Then
            ExecuteCompleted(aCommandList, CCommandList.eTransResult.Failed)
            ResetGuiCommInProgress()
        End If
        Return bStarted
    End Function

    Private Sub OnTransGroupFinished(ByVal aInvokeId As String, ByVal aAsyncCommandList As CAsyncCommandList)
        Dim strServerInvokeId As String = aAsyncCommandList.ServerInvokeId
        ' Groups are keyed by ServerInvokeId and given that id as group id, so a finished callback
        ' is expected to carry the same id; unknown ids are ignored.
        If (Not m_TransGroups.Contains(aInvokeId)) Then
            Return
        End If
        Dim transGroup As CRTTransactionGroup = CType(m_TransGroups.Item(aInvokeId), CRTTransactionGroup)
        Try
            Dim result As CRTTransactionGroup.RTTransactionGroupStatus
            Dim command As CDtmCommand
            Dim transResult As CCommandList.eTransResult
            Dim request As CRTTransaction
            ' Status codes are pushed back to the commands before completion, as in
            ' OnOnlineParametersFinished.
            For Each request In m_RtContext.Communicator.GetDataExchangeRequests(transGroup.GroupId)
                command = CType(request.Command, CDtmCommand)
                command.EvaluateTransactionStatusCode(request.StatusCode)
            Next

            'Evaluate the result state
            result = transGroup.LastResultStatus
            ' Same status mapping as for online parameters: Done, Failed, FailedInvalidData,
            ' otherwise Undefined.
            transResult = CCommandList.eTransResult.Undefined
            If (result = CRTTransactionGroup.RTTransactionGroupStatus.Done) Then
                transResult = CCommandList.eTransResult.Done
            ElseIf (result = CRTTransactionGroup.RTTransactionGroupStatus.TextInfoOK) Then
                transResult = CCommandList.eTransResult.Failed
            ElseIf (result = CRTTransactionGroup.RTTransactionGroupStatus.InappropriateData) Then
                transResult = CCommandList.eTransResult.FailedInvalidData
            End If

            ' Only an unmapped (Undefined) status shows the communication error message; Failed
            ' and FailedInvalidData go straight to completion.
            If (transResult = CCommandList.eTransResult.Undefined) Then
                ShowCommErrorMessage(aAsyncCommandList.Order)
            End If


            m_RtContext.Tracer.ReportMessage(String.Format("Communication task with {0} commands is processed and will be commited to data model.", aAsyncCommandList.Count), ITracer.RTSeverity.ieInfo)

            'Execute Completed
            ExecuteCompleted(aAsyncCommandList, transResult)

        Finally
            'Clear transaction group
            ResetGuiCommInProgress()
            ' Whatever the outcome, the group is unregistered and cleared here, so its id can be
            ' reused by the next ExecuteTransGroup call.
            m_TransGroups.Remove(aInvokeId)
            transGroup.Clear()
        End Try
    End Sub

    ''' <summary>
    ''' For transaction groups the base's cancel path only tells the GUI the transfer ended. The
    ''' loaded-from-device flag is set only when the order succeeded and is not validating.
    ''' </summary>
    Private Sub CancelPendingTransGroup(ByVal aOrder As COrder)
        Dim bValidate As Boolean = (aOrder.ValidateType <> COrder.eValidateType.Disabled)
        Dim bError As Boolean = Not aOrder.IsSucceeded
        Dim transProgress As CCommunicationProgress = CCommunicationProgress.TryCast(aOrder.Progress)

        GuiProcessFinished(transProgress.InvokeId, transProgress.IsCyclic, (Not bError) And (Not bValidate))
    End Sub


    '------------------------------------------------------------------------------------------------
#Region "Framework Inheritance"

    Protected ReadOnly Property RtContext() As CRTContext
        Get
            Return m_RtContext
        End Get
    End Property

    ''' <summary>
    ''' Nothing before Start and after Stop.
    ''' </summary>
    Protected Overrides ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

    ''' <summary>
    ''' Adds two rules on top of the base completion. Commands still without a status get a
    ''' communication error 101 status with its dictionary text. Success additionally requires a
    ''' Done result and a zero communication status on the order. Example: the base returns True for
    ''' a FailedInvalidData result, and this method then returns False.
    ''' </summary>
    Protected Overrides Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
        If (aAsyncCommandList Is Nothing) Then
            Return False
        End If

        'Add new error mapping (19.06.2006)
        Dim strErr101 As String = DtmMirror.GetDictonaryText(CCommErrorTable.GetCommErrorKey(101))
        Dim status101 As CCommandStatus = New CCommErrorCommandStatus(101, strErr101)
        aAsyncCommandList.SetUnassignedStatus(status101)

        Dim Order As COrder = aAsyncCommandList.Order
        ' The order is captured before the base call so its error code can be checked afterwards.
        Dim bSuccess As Boolean = MyBase.ExecuteCompleted(aAsyncCommandList, aResult)

        'AutoSave after successful manual transaction
        If (bSuccess) Then
            If ((aResult = CCommandList.eTransResult.Done) _
                AndAlso (Order.ErrorCode.CommunicationStatus = 0)) Then
                bSuccess = True
            Else
                bSuccess = False
            End If
        End If
        ' Only a successful list that changed at least one value marks the data dirty; that dirty
        ' state is what DoSaveRequest later checks.
        If ((bSuccess) AndAlso (aAsyncCommandList.Changed > 0)) Then
            m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.tdsDirty
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Builds a new model base on each call from the root path, the relative data-model path, the
    ''' version description from Start, the current language, the event log and the protocol's
    ''' database creators. Every caller opens it and closes it again.
    ''' </summary>
    Protected Overrides Function CreateModelBase() As CProcessModelBase

        Return New CTrovisModelBase(m_RootPath, m_DataModelPath, m_VersionDesc, m_CurrentLanguage, m_EventLog, CType(RtContext.DataModel, CDtmDataModel).ProtocolFactory.GetDatabaseCreators)
    End Function

    Protected Overrides Function OpenConnection() As Boolean
        ' A failed connection is reported to the user with a dialog before returning False.
        If (Not m_RtContext.Communicator.OpenConnection()) Then
            m_RtContext.DisplayMessage(m_RtContext.GetRuntimeDictionaryMessage("cannot_con_to_dev"), Nothing, MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, Nothing, Nothing)
            Return False
        End If

        Return True
    End Function

    Protected Overrides Sub CloseConnection()
        m_RtContext.Communicator.ReleaseConnection()
    End Sub

    ''' <summary>
    ''' Dispatches on IsComplete: complete lists go to OnlineParameters, others to a transaction
    ''' group. Any exception is traced and yields False, and the Finally keeps the tracer's
    ''' enter/leave calls paired.
    ''' </summary>
    Protected Overrides Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        m_RtContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        m_RtContext.Tracer.ReportMessage(String.Format("Communication task for read of {0} commands is received and will be processed.", aCommandList.Count), ITracer.RTSeverity.ieInfo)
        Try
            If (aCommandList.IsComplete) Then
                'It`s a set of online parameters
                Return ExecuteOnlineParameters(aCommandList)
            Else
                'It`s a collection of regular commands
                Return ExecuteTransGroup(aCommandList)
            End If
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod)
        Finally
            m_RtContext.Tracer.LeaveMethod(MethodBase.GetCurrentMethod)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Write-side twin of ReadCommandList. Direction is not passed on here; it is read again from
    ''' the order's IsRead in ExecuteOnlineParameters.
    ''' </summary>
    Protected Overrides Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        m_RtContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        m_RtContext.Tracer.ReportMessage(String.Format("Communication task for write of {0} commands is received and will be processed.", aCommandList.Count), ITracer.RTSeverity.ieInfo)
        Try
            'If the aCommandList.IsComplete property is true, it means that
            'the instance is generated as execution of updating dirty from device request.
            'In this cases CAsyncCommandList contains commands for a single file only.
            'See MIDETRA.DTM.Model.CommunicationModel.CDtmDataStateResolveModule
            'for more details
            If (aCommandList.IsComplete) Then
                Return ExecuteOnlineParameters(aCommandList)
            Else
                Return ExecuteTransGroup(aCommandList)
            End If
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod)
        Finally
            m_RtContext.Tracer.LeaveMethod(MethodBase.GetCurrentMethod)
        End Try
        Return False
    End Function

    Protected Overrides Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Dim strInvokeId As String = aCommandList.ServerInvokeId
        ' Online parameter lists are cancelled through OnlineParameters with the client id they
        ' were started with; private functions use the empty id. Transaction groups are
        ' cancelled only if still registered, and an unknown id returns False.
        If (aCommandList.IsComplete) Then
            strInvokeId = aCommandList.ClientInvokeId
            If (aCommandList.IsPrivateFunc) Then
                strInvokeId = String.Empty
            End If
            m_RtContext.OnlineParameters.CancelUpDownload(strInvokeId)
        Else
            If (Not m_TransGroups.Contains(strInvokeId)) Then
                Return False
            End If

            Dim transGroup As CRTTransactionGroup = CType(m_TransGroups.Item(strInvokeId), CRTTransactionGroup)
            ' The group stays registered here; it is removed only when its finish callback runs in
            ' OnTransGroupFinished.
            transGroup.CancelRequests()
        End If
        Return True
    End Function

    Protected Overrides Function CreateMirror() As CProcessMirror
        ' The mirror gets a reference back to this server; DtmMirror casts the base's Mirror to
        ' CDtmMirror.
        Return New CDtmMirror(m_RtContext, Me)
    End Function

    Protected Overrides Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
        ' When the base declines the transaction, True is returned without opening a connection;
        ' otherwise the result follows OpenConnection.
        If (Not MyBase.IDeviceProvider_OnDoTransaction(aProgress)) Then Return True
        If (Not OpenConnection()) Then Return False
        Return True
    End Function

    Protected Overrides Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
        ' The connection is released only when the base accepts the completion.
        If (Not MyBase.IDeviceProvider_OnTransactionDone(aProgress)) Then Return False
        CloseConnection()
        Return True
    End Function

    Protected Overrides Sub IDeviceProvider_CancelPendingTransaction(ByVal aOrder As COrder)
        ' Uses the same IsComplete split as reading and writing, so each order is cancelled
        ' through the path that started it.
        If (aOrder.IsComplete()) Then
            CancelPendingOnlineParameters(aOrder)
        Else
            CancelPendingTransGroup(aOrder)
        End If
    End Sub

#End Region

    '------------------------------------------------------------------------------------------------
#Region "Public Members"
    ''' <summary>
    ''' Without a mirror nothing is loaded and the data state is left unchanged; after loading, the
    ''' instance-data flag notifies the GUI if it changed.
    ''' </summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
        Dim mirror As CDtmMirror = DtmMirror
        If (mirror Is Nothing) Then Return
        mirror.ReadFromPropBag(aPropBag)
        InstanceDataSetLoaded = True
    End Sub

    ''' <summary>
    ''' After saving, the data is treated as persisted instance data: loaded-from-device is cleared
    ''' and instance-data-set-loaded is set, and each change notifies the GUI.
    ''' </summary>
    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
        Dim mirror As CDtmMirror = DtmMirror
        If (mirror Is Nothing) Then Return
        mirror.WriteToPropBag(aPropBag)
        ParameterLoadedFromDevice = False
        InstanceDataSetLoaded = True
    End Sub

    ''' <summary>
    ''' Without a mirror the observer is not stored either, so all GUI notifications stay disabled.
    ''' </summary>
    Public Sub SetGUIObserver(ByVal aGUIObserver As CDtmGUIObserver)
        Dim mirror As CDtmMirror = DtmMirror
        If (mirror Is Nothing) Then Return
        mirror.SetGUIObserver(aGUIObserver)
        m_GuiObserver = aGUIObserver
    End Sub

    Public Overrides Function SetLanguage(ByVal anLCID As Integer) As Boolean
        ' The LCID is stored before the base call, so later model bases use it even if the base
        ' rejects the language; the GUI is told only on success.
        m_CurrentLanguage = anLCID

        If (Not MyBase.SetLanguage(anLCID)) Then Return False


        If (Not m_GuiObserver Is Nothing) Then
            m_GuiObserver.GUIEvent(GuiManEventType.aeLanguageChanged, anLCID)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Looks up each key in the mirror's main table and returns key to value. A key repeated in the
    ''' arguments makes Hashtable.Add throw an ArgumentException.
    ''' </summary>
    Public Function GetMainTableValuesByKeys(ByVal ParamArray astrKeys() As String) As Hashtable

        Dim htItems As Hashtable = New Hashtable
        Dim strValue As String
        Dim strKey As String
        For Each strKey In astrKeys
            strValue = DtmMirror.GetMainTableItem(strKey)
            htItems.Add(strKey, strValue)
        Next
        Return htItems
    End Function

    ''' <summary>
    ''' gets hashtable of entries, which have keys aKeys from table aTableName, where aColumn will be value and row key will be key
    ''' </summary>
    ''' <param name="aTableName"></param>
    ''' <param name="aKeys"></param>
    ''' <param name="aColumn"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTableEntriesByKeys(ByVal aTableName As String, ByVal aKeys() As String, ByVal aColumn As String) As Hashtable
        ' Returns Nothing when the model base cannot be opened, and an empty table when the named
        ' table cannot be opened; otherwise each key maps to that key's entry in the given column.
        Dim aModelBase As CModelBase = DirectCast(CreateModelBase(), CModelBase)
        If Not aModelBase.Open() Then Return Nothing
        Dim aHashTable As New Hashtable()
        Dim aTable As New CDtmTable()
        If (aTable.TryOpen(aModelBase.ModelDatabase, aTableName)) Then
            Dim i As Integer
            Dim aValue As String
            For i = 0 To aKeys.Length - 1
                aValue = aTable.GetEntryByKey(aKeys(i), aColumn)
                aHashTable.Add(aKeys(i), aValue)
            Next i
        End If
        aModelBase.Close()
        Return aHashTable
    End Function

    ''' <summary>
    ''' Returns Nothing if the model base cannot be opened, and an empty table if the table does not
    ''' exist or reading it throws; a read error is traced with the table name.
    ''' </summary>
    Private Function GetTableEntries(ByVal aTableName As String) As Hashtable
        Dim aModelBase As CModelBase = DirectCast(CreateModelBase(), CModelBase)
        If Not aModelBase.Open() Then Return Nothing
        Dim aHashTable As New Hashtable
        Dim aCTable As CTrovisTable = CType(aModelBase.ModelDatabase.GetCommonTable(aTableName), CTrovisTable)

        If Not (aCTable Is Nothing) Then
            Dim aTable As New CDtmTable(aCTable)
            Try
                aHashTable = aTable.GetEntries(True)
            Catch ex As Exception
                m_RtContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod(), Nothing, " ERROR in table '" + aTableName + "': " + ex.Message, ITracer.RTSeverity.ieError)
            End Try
        End If

        aModelBase.Close()

        Return aHashTable
    End Function

    Private Function GetMainTableEntries() As Hashtable
        Return DtmMirror.GetMainTableItems(True)
    End Function

    ''' <summary>
    ''' The main table's HELP value names a table whose rows become help menu entries. A Name or
    ''' File value starting with "$" is treated as a dictionary key: "$Manual" is looked up as
    ''' "Manual". Each file is resolved against the application path, and only rows whose file
    ''' exists are returned, keyed by row index as a string. Each value is a two-element array
    ''' holding the caption and the path.
    ''' </summary>
    Public Function GetHelpMenuEntries() As Hashtable
        Dim astrHelpKeys() As String = New String() {"HELP"}
        Dim htHelpKeys As Hashtable = GetMainTableValuesByKeys(astrHelpKeys)
        Dim strHelp As String = htHelpKeys.Item("HELP").ToString

        'Create model base
        Dim aModelBase As CModelBase = DirectCast(CreateModelBase, CModelBase)
        If Not aModelBase.Open() Then Return Nothing

        Dim htHelpFiles As Hashtable = New Hashtable
        ' "#NDEF#" or an empty value means no help table, which gives an empty result rather than
        ' Nothing.
        If Not (strHelp.Equals("#NDEF#") Or strHelp.Equals(String.Empty)) Then

            'strHelp points to tablename
            Dim aHelpTable As CDtmTable = New CDtmTable
            If (aHelpTable.TryOpen(aModelBase.ModelDatabase, strHelp)) Then

                Dim strEntryCaption As String
                Dim strEntryFile As String
                Dim astrHelpEntry() As String

                Dim ii As Integer 'one row could be one entry in the help dropdown menu
                For ii = 0 To (aHelpTable.RowCount - 1)

                    ' A new array is allocated for each row, so entries already stored in the
                    ' hashtable are not overwritten by later rows.
                    ReDim astrHelpEntry(1)
                    strEntryCaption = aHelpTable.GetItemString(ii, "Name")
                    strEntryFile = aHelpTable.GetItemString(ii, "File")

                    'Translate menu entry
                    If (strEntryCaption.StartsWith("$")) Then
                        strEntryCaption = strEntryCaption.Remove(0, 1)
                        astrHelpEntry(0) = GetAllDictonaryText(strEntryCaption)
                    Else
                        astrHelpEntry(0) = strEntryCaption
                    End If

                    'Extract & translate help file
                    If (strEntryFile.StartsWith("$")) Then
                        strEntryFile = strEntryFile.Remove(0, 1)
                        astrHelpEntry(1) = GetAllDictonaryText(strEntryFile)
                    Else
                        astrHelpEntry(1) = strEntryFile
                    End If

                    Try
                        'start test if file exists
                        astrHelpEntry(1) = CDtmTranslator.GetAbsolutePath(m_RtContext.XmlHelpers.AppPath, astrHelpEntry(1))
                        If (File.Exists(astrHelpEntry(1)) = True) Then
                            ' Keys are row indexes, so a row with a missing file leaves a gap; for
                            ' example, the result may hold keys "0" and "2" but not "1".
                            htHelpFiles.Add(ii.ToString, astrHelpEntry)
                        Else
                            Dim strTrace As String = String.Format(GetLanguageText("MsgFileNotExists"), astrHelpEntry(1))
                            m_RtContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod(), strTrace, "", ITracer.RTSeverity.ieWarning)
                        End If
                    Catch ex As Exception
                        Dim strTrace As String = String.Format(GetLanguageText("MsgFileNotExists"), astrHelpEntry(1))
                        m_RtContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod(), strTrace & "; Exception:" & ex.Message, "", ITracer.RTSeverity.ieError)
                    End Try
                Next

            Else
                Dim strTrace As String = String.Format(GetLanguageText("MsgTableNotExists"), strHelp)
                m_RtContext.Tracer.ReportMessage(MethodBase.GetCurrentMethod(), strTrace, "", ITracer.RTSeverity.ieWarning)
            End If
        End If

        aModelBase.Close()

        Return htHelpFiles
    End Function

    ''' <summary>
    ''' Returns icon ID to icon name from the icon table referenced by the main table. The model
    ''' base is closed on every exit, and Nothing is returned if the database, the main table or the
    ''' icon table is unavailable.
    ''' </summary>
    Public Function GetIconList() As Hashtable
        Dim aModelBase As CModelBase = DirectCast(CreateModelBase(), CModelBase)
        If Not aModelBase.Open() Then Return Nothing

        Dim aMainTable As New CTrovisMainTable
        If Not aMainTable.Open(aModelBase.ModelDatabase()) Then
            aModelBase.Close()
            Return Nothing
        End If
        Dim aIconTable As CTrovisIconTable = aMainTable.GetIconTable(aModelBase.ModelDatabase)
        If aIconTable Is Nothing Then
            aModelBase.Close()
            Return Nothing
        End If

        Dim aHashTable As New Hashtable
        Dim i As Integer
        Dim aRowName As String

        For i = 0 To aIconTable.RowCount - 1
            aRowName = aIconTable.GetName(i)
            ' A duplicate icon ID makes Hashtable.Add throw an ArgumentException.
            aHashTable.Add(aIconTable.GetID(i), aRowName)
        Next i

        aModelBase.Close()

        Return aHashTable
    End Function

    ''' <summary>
    ''' Returns the requested column of the model's version table, written into aString by
    ''' GetVersionString; the result is empty when the model base or the version table is
    ''' unavailable.
    ''' </summary>
    Public Function GetVersionEntry(ByVal aColumn As String) As String
        Dim aString As String = String.Empty

        Dim aModelBase As CModelBase = CType(CreateModelBase, CModelBase)
        If Not aModelBase.Open Then Return aString

        Dim aDatabase As CTrovisModelDatabase = CType(aModelBase.ModelDatabase, CTrovisModelDatabase)
        Dim aVersionTable As CTrovisVersionTable = aDatabase.Database.GetThisVersionTable
        If aVersionTable Is Nothing Then
            aModelBase.Close()
            Return aString
        End If

        aVersionTable.GetVersionString(aColumn, aString)
        aModelBase.Close()

        Return aString
    End Function

    Public Function DoSaveRequest(ByVal aRequestedBy As AutoSaveRequestLevels) As Boolean
        Dim environment As CDtmAppEnvironment = CType(DtmMirror.Environment, CDtmAppEnvironment)
        If (Not environment Is Nothing) Then
            ' The configured value is parsed as an integer flag set; a non-numeric setting makes
            ' Integer.Parse throw a FormatException. Example: a setting of "4" lets UpDownLoad
            ' through, while "0" returns False here.
            Dim levels As AutoSaveRequestLevels = CType(Integer.Parse(CType(environment.GetConfigValue(FDT_AUTO_SAVE_REQUEST_KEY, FDT_AUTO_SAVE_REQUEST_DEF), String)), AutoSaveRequestLevels)
            If ((levels And aRequestedBy) = 0) Then
                Return False
            End If
        End If

        ' None is refused even when no environment is available and the flag check above was
        ' skipped.
        Select Case aRequestedBy
            Case AutoSaveRequestLevels.None
                Return False
            Case Else
                'continue
        End Select

        Return DoSaveRequest()
    End Function

    ''' <summary>
    ''' Asks the FDT container to save only when the data is dirty and the data set state is
    ''' defined. With clean data, or an undefined set state, it returns False without contacting the
    ''' container.
    ''' </summary>
    Public Function DoSaveRequest() As Boolean
        Dim dataState As CRTDtmDataState = m_RtContext.DtmDataState
        If ((dataState.DataPersistState = IRTPersist.RTDataPersistState.tdsDirty) _
                And (Not (dataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssUndefined)) _
           ) Then
            Return m_RtContext.FDTContainer.SaveRequest(m_RtContext.SystemTag)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Write-only; an unchanged value returns early, so the GUI gets aeDeviceDirtyState only on a
    ''' real change.
    ''' </summary>
    Public WriteOnly Property ParameterLoadedFromDevice() As Boolean
        Set(ByVal bValue As Boolean)
            If (m_DataState.LoadedfromDevice = bValue) Then Return
            m_DataState.LoadedfromDevice = bValue
            If (Not (m_GuiObserver Is Nothing)) Then
                m_GuiObserver.GUIEvent(GuiManEventType.aeDeviceDirtyState, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as ParameterLoadedFromDevice, raising aeInstanceDataSetLoaded on change.
    ''' </summary>
    Public WriteOnly Property InstanceDataSetLoaded() As Boolean
        Set(ByVal bValue As Boolean)
            If (m_DataState.InstanceDataSetLoaded = bValue) Then Return
            m_DataState.InstanceDataSetLoaded = bValue
            If (Not (m_GuiObserver Is Nothing)) Then
                m_GuiObserver.GUIEvent(GuiManEventType.aeInstanceDataSetLoaded, Nothing)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing when no mirror exists yet.
    ''' </summary>
    Public Function GetRootNode() As IGUINavigationNode
        Dim mirror As CDtmMirror = DtmMirror
        If (mirror Is Nothing) Then Return Nothing
        Return mirror.GetRootGroup()
    End Function

    Public Function GetNode(ByVal aNodeId As String) As IGUINavigationNode
        Dim mirror As CDtmMirror = DtmMirror
        If (mirror Is Nothing) Then Return Nothing
        Return mirror.GetGroup(aNodeId)
    End Function

    ''' <summary>
    ''' Start the transaction server. After succesfully starting the server it allows the user
    ''' communicate with the device.
    ''' </summary>
    ''' <param name="aDtmInit">FDT Class that contains device name, device version,
    ''' protocol and other device identification information</param>
    ''' <returns>True in case the transaction server is successfully started</returns>
    ''' <remarks></remarks>
    Public Function Start(ByVal aDtmInit As CRTDtmInit) As Boolean
        ' Device identification from the init data fixes the version description that later model
        ' bases are created with.
        m_VersionDesc = New CVersionDesc(aDtmInit.DeviceVersion, aDtmInit.ManufacturerId, aDtmInit.DeviceTypeId, aDtmInit.SubDeviceType)
        ' A new table is created on each Start, so groups registered before a restart are no
        ' longer reachable.
        m_TransGroups = New Hashtable

        m_EventLog = New CDtmEventTracer(m_RtContext.Tracer.TraceService)

        CTraceLog.Trace("Starting transactionserver")
        ' The result of StartThread becomes the started flag, so a failed start also leaves Stop
        ' with nothing to do.
        m_IsStarted = StartThread()
        If Not m_IsStarted Then
            CTraceLog.Trace("Error starting transactionserver")
        End If

        Return m_IsStarted
    End Function

    ''' <summary>
    ''' Stop the running transaction server
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub [Stop]()
        If Not m_IsStarted Then
            Return
        End If

        CTraceLog.Trace("Start terminating Server ...")
        ' The base server is stopped before the flag and the event log are cleared.
        MyBase.Stop()
        m_IsStarted = False
        CTraceLog.Trace("Server terminated ...")

        m_EventLog = Nothing
    End Sub


    Public Function GetParameters() As ArrayList

        Return DtmMirror.GetParameters("_PARAMETER")

    End Function

    Public Function GetParameter(ByVal aName As String) As CDtmParameter

        Return DtmMirror.GetParameter(aName)

    End Function

    Public Function IsReferencedMainParameter(ByVal aName As String) As Boolean

        Return DtmMirror.IsReferencedMainParameter(aName)

    End Function

    ''' <summary>
    ''' Casts the base Mirror to CDtmMirror; if no mirror exists the property returns Nothing.
    ''' </summary>
    Public ReadOnly Property DtmMirror() As CDtmMirror
        Get
            Return CType(Mirror, CDtmMirror)
        End Get
    End Property

    Public ReadOnly Property CommunicationModule() As CCommunicationModule
        Get
            ' The field comes from the base class; it is the module each CDtmCommandList adapter
            ' is built with.
            Return m_ComModule
        End Get
    End Property

#End Region 'properties and methods

    '------------------------------------------------------------------------------------------------
#Region "Private IRTProgress Members"
    ''' <summary>
    ''' aExtraData is the command list registered with the request, so missing extra data ends here.
    ''' The list always records the percent, but only transaction-group lists forward progress to
    ''' the GUI, together with their cyclic flag.
    ''' </summary>
    Public Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object) Implements IRTProgress.OnProcessProgress
        If (aExtraData Is Nothing) Then Return

        Dim cmdlist As CAsyncCommandList = CType(aExtraData, CAsyncCommandList)
        cmdlist.Progress = aPercent
        If (Not cmdlist.IsComplete) Then
            Dim transState As CCommunicationProgress = CCommunicationProgress.TryCast(cmdlist.Order.Progress)
            GuiProcessProgress(aInvokeId, aPercent, transState.IsCyclic)
        End If
    End Sub

    ''' <summary>
    ''' Routes the finished callback to the handler for the path that started the list; an exception
    ''' from either handler is traced rather than passed to the runtime.
    ''' </summary>
    Public Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object) Implements IRTProgress.OnProcessFinished
        m_RtContext.Tracer.EnterMethod(MethodBase.GetCurrentMethod())
        Try
            Dim cmdlist As CAsyncCommandList = CType(aExtraData, CAsyncCommandList)
            If (cmdlist.IsComplete) Then
                'It`s a set of online parameters
                OnOnlineParametersFinished(aInvokeId, cmdlist)
            Else
                'It`s a collection of regular commands
                OnTransGroupFinished(aInvokeId, cmdlist)
            End If
        Catch ex As Exception
            Me.m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod)
        Finally
            m_RtContext.Tracer.LeaveMethod(MethodBase.GetCurrentMethod)
        End Try
    End Sub
#End Region

    '------------------------------------------------------------------------------------------------
#Region "Public IRTOnlineParameters Members"

    ''' <summary>
    ''' Starts an online-parameter transfer on request from the GUI. It builds a validated read or
    ''' write list for the invoke id, marks the order submitted and waiting, raises the
    ''' communication counter and sends the request with this server as progress sink. The validate
    ''' flag is passed as the third argument. A missing list returns False before the counter is
    ''' touched.
    ''' </summary>
    Public Function TriggerUpDownload(ByVal astrInvokeId As String, ByVal astrParameterPath As String, ByVal abDownload As Boolean) As Boolean
        Dim cmdlist As CAsyncCommandList = Nothing
        If (abDownload) Then
            cmdlist = GetWriteValidatedCommandList(astrInvokeId, String.Empty, True)
            If (cmdlist Is Nothing) Then Return False
            Dim bIsValidate As Boolean = (cmdlist.Order.ValidateType <> COrder.eValidateType.Disabled)

            'Mark order as in progresss
            cmdlist.Order.SetSubmitted()
            cmdlist.Order.SetWaitProcessed()

            SetGuiCommInProgress()

            Dim commandlistAdapter As IRTCommandList = New CDtmCommandList(cmdlist, CommunicationModule, m_RtContext)
            If (m_RtContext.OnlineParameters.DownloadRequest(astrInvokeId, commandlistAdapter, bIsValidate, True, Me, cmdlist)) Then
                Return True
            End If
        Else
            cmdlist = GetReadValidatedCommandList(astrInvokeId, String.Empty, True)
            If (cmdlist Is Nothing) Then Return False
            Dim bIsValidate As Boolean = (cmdlist.Order.ValidateType <> COrder.eValidateType.Disabled)

            'Mark order as in progresss
            cmdlist.Order.SetSubmitted()
            cmdlist.Order.SetWaitProcessed()

            SetGuiCommInProgress()

            Dim commandlistAdapter As IRTCommandList = New CDtmCommandList(cmdlist, CommunicationModule, m_RtContext)
            If (m_RtContext.OnlineParameters.UploadRequest(astrInvokeId, commandlistAdapter, bIsValidate, True, Me, cmdlist)) Then
                Return True
            End If
        End If

        ' Only reached after the runtime refused the request, with a list that exists; it is
        ' failed and the counter lowered, since no finish callback will come.
        ExecuteCompleted(cmdlist, CCommandList.eTransResult.Failed)
        ResetGuiCommInProgress()
        Return False
    End Function

    Public Function CancelUpDownload(ByVal astrInvokeId As String) As Boolean
        Return m_RtContext.OnlineParameters.CancelUpDownload(astrInvokeId)
    End Function

#End Region

    '------------------------------------------------------------------------------------------------
#Region "Explicit Interface Members of IGUIDataServer"
    Public ReadOnly Property IsRemote() As Boolean Implements IGUIDataServer.IsRemote
        Get
            ' Always False: this data server runs in the same process as its GUI.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' A trigger is registered for every context. For SystemContainerOnly the method stops there
    ''' and returns True; otherwise the observer is also added to the GUI observer list.
    ''' </summary>
    Private Function IGUIDataServer_RegisterGuiObserver(ByVal anContext As eControlingContext, _
                                                        ByVal aGuiObserver As IGUIObserver) As Boolean _
                                                        Implements IGUIDataServer.RegisterGuiObserver
        'enable RT triggers
        Dim trigger As CDtmTrigger = New CDtmTrigger(aGuiObserver)
        RegisterGlobalUpdate(anContext, trigger)
        If (anContext = eControlingContext.SystemContainerOnly) Then
            'AX container receives only rt triggers but no observers
            Return True
        End If
        'register gui observer
        Return m_GuiObserver.Register(aGuiObserver)
    End Function

    ''' <summary>
    ''' Reverses registration in the same order: the trigger first, then the observer, except for
    ''' SystemContainerOnly, which only had a trigger.
    ''' </summary>
    Private Function IGUIDataServer_DeregisterGuiObserver(ByVal anContext As eControlingContext, _
                                                          ByVal aGuiObserver As IGUIObserver) _
                                                          As Boolean Implements IGUIDataServer.DeregisterGuiObserver
        'deregister RT triggers
        Dim trigger As CDtmTrigger = New CDtmTrigger(aGuiObserver)
        DeregisterGlobalUpdate(anContext, trigger)

        If (anContext = eControlingContext.SystemContainerOnly) Then
            'AX container receives only rt triggers but no observers
            Return True
        End If
        'deregister gui observer
        Return m_GuiObserver.Deregister(aGuiObserver)
    End Function

    Public ReadOnly Property RegisteredGuiCount() As Integer Implements IGUIDataServer.RegisteredGuiCount
        Get
            Return m_GuiObserver.RegisteredGuiCount()
        End Get
    End Property

    Private ReadOnly Property IGUIDataServer_Mirror() As IGUIMirror Implements IGUIDataServer.Mirror
        Get
            Return DtmMirror
        End Get
    End Property

    Private Function IGUIDataServer_GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String() Implements IGUIDataServer.GetDictionaryTexts
        Return GetDictionaryTexts(astrDictionary, astrKeys)
    End Function

    Private Function IGUIDataServer_GetLanguageText(ByVal astrKey As String) As String Implements IGUIDataServer.GetLanguageText
        Return MyBase.GetLanguageText(astrKey)
    End Function

    Private Function IGUIDataServer_GetTableEntries(ByVal astrTableName As String) As Hashtable Implements IGUIDataServer.GetTableEntries
        Return GetTableEntries(astrTableName)
    End Function

    Private Function IGUIDataServer_GetMainTableEntries() As Hashtable Implements IGUIDataServer.GetMainTableEntries
        Return GetMainTableEntries()
    End Function

    Private Function IGUIDataServer_GetHelpMenuEntries() As Hashtable Implements IGUIDataServer.GetHelpMenuEntries
        Return GetHelpMenuEntries()
    End Function

    ''' <summary>
    ''' Builds icon ID to absolute file path for icons whose file exists; missing files are logged
    ''' and left out, and the icon name serves as both path and log key. The
    ''' show-invisible-parameters setting is read from configuration and converted with CBool.
    ''' </summary>
    Private ReadOnly Property IGUIDataServer_ApplicationData() As IGUIApplicationArea Implements IGUIDataServer.ApplicationData
        Get
            'Collect icons
            Dim tableIcon As Hashtable = New Hashtable()
            Dim tableIconList As Hashtable = GetIconList()
            If (Not tableIconList Is Nothing) Then
                Dim key As String
                Dim name As String
                Dim path As String
                For Each key In tableIconList.Keys
                    name = CType(tableIconList.Item(key), String)
                    path = GetTableIconPath(name, name, "ICONLIST")
                    If (path <> String.Empty) Then
                        tableIcon.Add(key, path)
                    End If
                Next
            End If

            Dim showInvisibleParameters As Boolean = CBool(DtmMirror.Environment.GetConfigValue(GUI_SHOW_INVISIBLE_PARAMETER_KEY, GUI_SHOW_INVISIBLE_PARAMETER_DEF))

            Return New CGUIApplicationData(tableIcon, showInvisibleParameters)
        End Get
    End Property

    ''' <summary>
    ''' Collects identification for the GUI from the main table. Image entries become absolute paths
    ''' only when the file exists, URL entries are kept only for absolute http URIs, and the extra
    ''' info line is taken as stored. Device name and descriptor come from the runtime device info.
    ''' </summary>
    Private ReadOnly Property IGUIDataServer_IdentificationData() As IGUIIdentificationData Implements IGUIDataServer.IdentificationData
        Get
            Dim aHash As Hashtable = GetMainTableValuesByKeys( _
                "COMPANY_IMAGE", _
                "DEVICE_IMAGE", _
                "COMPANY_IMAGE_URL", _
                "DEVICE_IMAGE_URL", _
                "ADDITIONAL_INFO_LINE")

            'fetch company icon
            Dim strCompanyImage As String = String.Empty
            Dim strDeviceImage As String = String.Empty
            Dim strCompanyImageUrl As String = String.Empty
            Dim strDeviceImageUrl As String = String.Empty
            Dim strAdditionalInfoLine As String = String.Empty
            If (Not aHash Is Nothing) Then
                If (aHash.Contains("COMPANY_IMAGE")) Then
                    strCompanyImage = GetTableImagePath(CStr(aHash("COMPANY_IMAGE")), "COMPANY_IMAGE", "Maintable")
                End If

                If (aHash.Contains("DEVICE_IMAGE")) Then
                    strDeviceImage = GetTableImagePath(CStr(aHash("DEVICE_IMAGE")), "DEVICE_IMAGE", "Maintable")
                End If

                If (aHash.Contains("COMPANY_IMAGE_URL")) Then
                    strCompanyImageUrl = GetTableImageUrlPath(CStr(aHash("COMPANY_IMAGE_URL")), "COMPANY_IMAGE_URL", "Maintable")
                End If

                If (aHash.Contains("DEVICE_IMAGE_URL")) Then
                    strDeviceImageUrl = GetTableImageUrlPath(CStr(aHash("DEVICE_IMAGE_URL")), "DEVICE_IMAGE_URL", "Maintable")
                End If

                If (aHash.Contains("ADDITIONAL_INFO_LINE")) Then
                    strAdditionalInfoLine = CStr(aHash("ADDITIONAL_INFO_LINE"))
                End If
            End If

            Return New CGUIIdentificationData(m_RtContext.DtmDeviceInfo.DeviceName, _
                                              m_RtContext.DtmDeviceInfo.DeviceDescriptor, _
                                              strAdditionalInfoLine, _
                                              strCompanyImage, _
                                              strDeviceImage, _
                                              strCompanyImageUrl, _
                                              strDeviceImageUrl)
        End Get
    End Property

    Private Function IGUIDataServer_IsDeviceDataSource() As Boolean Implements IGUIDataServer.IsDeviceDataSource
        ' Any state that involves the device, including dirty and conflict states, counts as a
        ' device data source; all other states return False.
        Select Case m_DataState.DataSourceState
            Case DataSourceStates.Device, _
                 DataSourceStates.DeviceValidFile, _
                 DataSourceStates.DeviceConflictFile, _
                 DataSourceStates.DeviceInvalidFile, _
                 DataSourceStates.Dirty, _
                 DataSourceStates.Conflict
                Return True

            Case Else
                Return False
        End Select
    End Function

    Private ReadOnly Property IGUIDataServer_Communicator() As IGUICommunicator Implements IGUIDataServer.Communicator
        Get
            ' A new communicator wrapper is created on each access, around the same runtime
            ' communicator.
            Return New CDtmCommunicator(m_RtContext.Communicator)
        End Get
    End Property

    Private ReadOnly Property IGUIDataServer_DataState() As IGUIDataState Implements IGUIDataServer.DataState
        Get
            ' Returns the same data state object the write-only properties change, so the GUI sees
            ' their updates directly.
            Return m_DataState
        End Get
    End Property

    Private Function IGUIDataServer_GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall Implements IGUIDataServer.GetFunctionCall
        Return New CDtmFunctionCall(m_RtContext, astrFunctionCall)
    End Function

    Private Function IGUIDataServer_SetDataSetModified(ByVal astrFuncId As String) As Boolean Implements IGUIDataServer.SetDataSetModified
        'BugFix21: change root cause - set datainvalid or dataValid respectively in DirectoryFolderSheet.NodeModified()
        'Original BugFix53: even if data is currently valid, we must not reset this state unless necessary
        Dim node As IGUINavigationNode = DtmMirror.GetRootGroupOfFunction(astrFuncId)
        ' User level limits which nodes the validity checks consider.
        Dim nUserLevel As Integer = DtmMirror.UserLevel

        'check validity of subset root node of associated function (even if not active)
        Dim bInvalid As Boolean = node.IsInvalidModified(True, nUserLevel)
        Dim bValid As Boolean = node.IsValidModified(True, nUserLevel)

        ' Any modification marks the data dirty; then the set state is chosen. Invalid
        ' modifications win, then valid ones. If neither applies, an invalid state is cleared to
        ' valid only when the whole root group has no invalid modifications left. Example: a
        ' function whose subtree has no pending changes, after another function's bad value was
        ' corrected, turns the set back to valid. The method always returns True.
        m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.tdsDirty
        If (bInvalid) Then
            m_RtContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssInvalid
        ElseIf (bValid) Then
            m_RtContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValid
        Else
            If ((m_RtContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssInvalid) _
                AndAlso (Not DtmMirror.GetRootGroup().IsInvalidModified(True, nUserLevel))) Then
                m_RtContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssValid
            End If
        End If
        Return True
    End Function

    Private Function IGUIDataServer_OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.OnTerminateGUI
        ' The base GUI termination runs before the container is told the application closed for
        ' this invoke id.
        OnTerminateGUI()
        m_RtContext.FDTContainer.OnApplicationClosed(astrInvokeId)
        Return True
    End Function

    Private Function IGUIDataServer_DoSaveRequest() As Boolean Implements IGUIDataServer.DoSaveRequest
        Return DoSaveRequest()
    End Function

    Private Function IGUIDataServer_CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean Implements IGUIDataServer.CloseActiveXControlRequest
        ' Passed straight to the FDT container with the same invoke id.
        Return m_RtContext.FDTContainer.CloseActiveXControlRequest(astrInvokeId)
    End Function

#End Region

End Class
