' Adapts a process-model mirror base class to an FDT runtime context and to a GUI through
' IGUIMirror. Factory overrides make the base build DTM-specific blocks, groups, parameters and
' environments. Completion callbacks for read and write orders update the runtime data-set state
' and forward results to an optional GUI observer. Most IGUIMirror members resolve a group or
' parameter and delegate to base-class transactions. The runtime context is fixed at construction,
' while the observer is attached later through SetGUIObserver; until then, callbacks only trace
' and update state. Print requests are parked in a table by PrintGroupParameter and handed out
' once by GetGUIPrintRequest.
Option Explicit On
Option Strict On

Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.FDT.Runtime
Imports System.Windows.Forms
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.Core
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

Imports MIDETRA.DTM.Global.Tracing.ITracer
''' <summary>
''' The attribute keeps the class hidden from COM clients; GUI code reaches it through the
''' IGUIMirror members at the end of the class.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmMirror
    Inherits CMirror
    Implements IGUIMirror

    ''' <summary>
    ''' Maps the function id read from a print call's XML (a boxed Integer) to the parsed
    ''' CDtmPrintFunctionCall. An entry is added only if its key is absent and is removed when it is
    ''' fetched, so each request is returned at most once.
    ''' </summary>
    Private m_GuiPrintFunctionCall As New Hashtable
    ''' <summary>
    ''' Stays Nothing until SetGUIObserver is called, and every event is raised only after a null
    ''' check, so callbacks work without a GUI.
    ''' </summary>
    Private m_GUIObserver As CDtmGUIObserver = Nothing
    Private m_EventLog As IEventLog = Nothing
    ''' <summary>
    ''' Assigned once in the constructor and used for tracing, messages, data-set state, user
    ''' information and the function manager.
    ''' </summary>
    Protected m_RtContext As CRTContext = Nothing
    ''' <summary>
    ''' Only ValidateParamList reads this flag.
    ''' </summary>
    Private m_bSuppressValidation As Boolean = False

    ''' <summary>
    ''' Administrator takes precedence over OemService, and both take precedence over UserLevel:
    ''' Administrator and OemService both True yields Administrator. A UserLevel outside the four
    ''' cases reaches End Function and returns the enum's default value.
    ''' </summary>
    Public Shared Function FDTUserRoleToGUIUserRole(ByVal aUserInformation As FDT.Runtime.CRTUserInformation) As UserRoleStates
        If aUserInformation.Administrator Then
            Return UserRoleStates.Administrator
        ElseIf aUserInformation.OemService Then
            Return UserRoleStates.OemService
        Else
            Select Case aUserInformation.UserLevel
                Case CRTUserInformation.RTDtmUserLevel.dtmBasic
                    Return UserRoleStates.Service
                Case CRTUserInformation.RTDtmUserLevel.dtmMaintenance
                    Return UserRoleStates.Specialist
                Case CRTUserInformation.RTDtmUserLevel.dtmProcess
                    Return UserRoleStates.Operator
                Case CRTUserInformation.RTDtmUserLevel.dtmPlanning
                    Return UserRoleStates.Planning
            End Select
        End If
    End Function

    ''' <summary>
    ''' The base receives the transaction server, and the event log is captured once here for the
    ''' EventLog override.
    ''' </summary>
    Public Sub New(ByVal aRtContext As CRTContext, ByVal aServer As CTransServer)
        MyBase.New(aServer)
        m_RtContext = aRtContext
        m_EventLog = Environment.EventLog
    End Sub

    ''' <summary>
    ''' stop recording for all childs of node of aNodeId
    ''' </summary>
    Private Sub StopRecordingChilds(ByVal aGuiId As String, ByVal aNodeId As String, ByVal abDelete As Boolean)
        ' Walks the group tree depth-first and stops one recording per descendant, but not one for
        ' aNodeId itself. Each key is the GUI id plus the child's own id, not a nested path: for
        ' G1 with N → C → D, it stops "G1.C" and then "G1.D".
        Dim aNode As CProcessGroup = Me.GetGroup(aNodeId)
        If aNode Is Nothing Then Return
        ' Leaf groups end the recursion here.
        If aNode.ChildCount <= 0 Then Return
        Dim lIdx As Integer
        Dim aChild As CProcessGroup
        For lIdx = 0 To aNode.ChildCount - 1
            aChild = aNode.GetChild(lIdx)
            MyBase.StopRecording(aGuiId & "." & aChild.Id, abDelete)
            StopRecordingChilds(aGuiId, aChild.Id, abDelete)
        Next
    End Sub

    Private Sub StopRecordingCyclicRefreshParameter(ByVal aGuiId As String, ByVal aNodeId As String, ByVal abDelete As Boolean)
        ' Stops the recordings of a group's direct parameter items, keyed as GUI id, node id and
        ' parameter name. For example, G1, N and P give "G1.N.P". Items that are not parameters,
        ' or whose parameter is Nothing or ProtectedByEdit, keep their recording.
        Dim aNodeTreeItem As CDtmGroup = Me.GetGroup(aNodeId)
        If aNodeTreeItem Is Nothing Then Return
        If aNodeTreeItem.GetNodeItems.Count <= 0 Then Return

        Dim aNodeItem As CDtmGroupItem
        For Each aNodeItem In aNodeTreeItem.GetNodeItems
            If aNodeItem.IsParameter Then
                Dim aParameter As IGUIParameter = aNodeItem.GetParameter
                If aParameter Is Nothing Then Continue For
                If aParameter.ProtectedByEdit Then Continue For
                MyBase.StopRecording(aGuiId & "." & aNodeId & "." & aParameter.Name, abDelete)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Failed orders leave the data-set state unchanged. A complete order sets
    ''' DataNewFromDeviceComplete; otherwise an invalid modification sets
    ''' DataNewFromDeviceInconsistent, and anything else sets DataNewFromDevice.
    ''' </summary>
    Private Sub EvaluateDataSetStateFromOrder(ByVal aOrder As COrder)
        If Not aOrder.IsSucceeded Then Return

        Dim NewDataSetState As CRTDtmDataState.RTDtmDataSetState = CRTDtmDataState.RTDtmDataSetState.DataNewFromDevice

        If aOrder.IsComplete Then
            NewDataSetState = CRTDtmDataState.RTDtmDataSetState.DataNewFromDeviceComplete
        ElseIf Me.IsInvalidModified Then
            NewDataSetState = CRTDtmDataState.RTDtmDataSetState.DataNewFromDeviceInconsistent
        End If

        m_RtContext.DtmDataState.DataSetState = NewDataSetState
    End Sub

    ''' <summary>
    ''' Zero turns error logging off, and every other value, including negatives, selects event
    ''' logging.
    ''' </summary>
    Protected Overridable Function LogModeToRTLogErrorsMode(ByVal nLoggingMode As Integer) As CRTFdtContainerInterface.RTLogErrorsMode
        If nLoggingMode = 0 Then
            Return CRTFdtContainerInterface.RTLogErrorsMode.LogErrorsOff
        End If
        Return CRTFdtContainerInterface.RTLogErrorsMode.LogErrorsEvent
    End Function

    Protected Overrides ReadOnly Property EventLog() As IEventLog
        Get
            Return m_EventLog
        End Get
    End Property

    ''' <summary>
    ''' The factory overrides make the base build the DTM subclasses that the typed accessors below
    ''' cast back to.
    ''' </summary>
    Protected Overrides Function CreateBlock() As CProcessBlock
        Return New CDtmBlock(Me)
    End Function

    Protected Overrides Function CreateGroup() As CProcessGroup
        Return New CDtmGroup(Me)
    End Function

    Protected Overrides Function CreateEnvironment() As CAppEnvironment
        ' Language id, user level and runtime context are copied into the environment when it is
        ' created.
        Return New CDtmAppEnvironment(Me.LanguageId, Me.m_nUserLevel, m_RtContext)
    End Function

    Protected Overrides Function CreateIComParameter(ByVal aTransId As IProcessTransId) As CProcessTag
        Return New CDtmParameter(aTransId)
    End Function

    ''' <summary>
    ''' Runs only when the base accepted the completion; a False from the base is passed on without
    ''' a state update or GUI event.
    ''' </summary>
    Protected Overrides Function DoneReadGroup(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneReadGroup(aTransClient, aOrder) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmMirror.DoneReadGroup: Callback of CMirror.ReadNodeParameter called ", RTSeverity.RTInfo)
        ' DirectCast throws if the order is not a COrder, so orders reaching this mirror must be
        ' of that type.
        Dim aDtmOrder As COrder = DirectCast(aOrder, COrder)
        ' The data-set state is updated before the observer check, so it changes even without a
        ' GUI.
        Me.EvaluateDataSetStateFromOrder(aDtmOrder)
        If Not Me.m_GUIObserver Is Nothing Then
            Dim aGroup As CTransGroup = DirectCast(aTransClient, CTransGroup)
            Dim bOrderSucceeded As Boolean = aDtmOrder.IsSucceeded
            If aGroup.IsCyclic = False Then
                Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvReadGroupPara, New Object() {aTransClient.InvokeId, bOrderSucceeded})
            Else
                Dim bStopCyclic As Boolean = False
                If Not aGroup.Job Is Nothing AndAlso aGroup.Job.IsStopped Then bStopCyclic = True
                ' The third value tells the GUI whether to keep refreshing: it is True only if the
                ' order succeeded and the job is not stopped. For example, a stopped job with a
                ' successful order gives {id, True, False}.
                Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvCyclicRefresh, New Object() {aTransClient.InvokeId, bOrderSucceeded, Not bStopCyclic AndAlso bOrderSucceeded})
                ' A failed cyclic read also raises a cancel-message event after the refresh event.
                If bOrderSucceeded = False Then
                    Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvCancelMessage, Nothing)
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Single-parameter reads update the data-set state but raise no GUI event.
    ''' </summary>
    Protected Overrides Function DoneReadParamList(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneReadParamList(aTransClient, aOrder) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmMirror.DoneReadParamList: Callback of CMirror.ReadParameter called ", RTSeverity.RTInfo)
        Me.EvaluateDataSetStateFromOrder(DirectCast(aOrder, COrder))
        Return True
    End Function

    ''' <summary>
    ''' Group writes raise EvWriteGroupPara with the invoke id and the success flag but leave the
    ''' data-set state untouched.
    ''' </summary>
    Protected Overrides Function DoneWriteGroup(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneWriteGroup(aTransClient, aOrder) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmMirror.DoneWriteGroup: Callback of CMirror.WriteNodeParameter called ", RTSeverity.RTInfo)
        If Not Me.m_GUIObserver Is Nothing Then
            Dim aGroup As CTransGroup = DirectCast(aTransClient, CTransGroup)
            Dim aDtmOrder As COrder = DirectCast(aOrder, COrder)
            Dim bIsSucceeded As Boolean = aDtmOrder.IsSucceeded
            Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvWriteGroupPara, New Object() {aTransClient.InvokeId, bIsSucceeded})
        End If
        Return True
    End Function

    ''' <summary>
    ''' Parameter-list writes report to the GUI as EvWriteParameter with the same two values.
    ''' </summary>
    Protected Overrides Function DoneWriteParamList(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
        If Not MyBase.DoneWriteParamList(aTransClient, aOrder) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmMirror.DoneWriteParamList: Callback of CMirror.WriteParameter called ", RTSeverity.RTInfo)
        If Not Me.m_GUIObserver Is Nothing Then
            Dim aInvokeId As String = aTransClient.InvokeId
            Dim aDtmOrder As COrder = DirectCast(aOrder, COrder)
            Dim bIsSucceeded As Boolean = aDtmOrder.IsSucceeded
            Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvWriteParameter, New Object() {aInvokeId, bIsSucceeded})
        End If
        Return True
    End Function

    Protected Overrides Sub SetLogErrorMode(ByVal nLoggingMode As Integer)
        ' Forwards the mapped mode to the FDT container instead of storing it in the mirror.
        m_RtContext.FDTContainer.LogErrorsMode = Me.LogModeToRTLogErrorsMode(nLoggingMode)
    End Sub

    ''' <summary>
    ''' Writeability is checked first, and the invalid-modified check runs only for writeable
    ''' groups, so at most one message is produced.
    ''' </summary>
    Protected Overrides Function CheckGroupWriteCondition(ByVal aGroup As CGroup, ByVal abWriteChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
        Dim aErrorMessage As String = Nothing
        Dim bSucceeded As Boolean = True
        If (aGroup.IsWriteable(Me.UserLevel, abWriteChildren) = False) Then
            aErrorMessage = m_RtContext.GetRuntimeDictionaryMessage("no_commands_for_param_download")
            bSucceeded = False
        ElseIf aGroup.IsInvalidModified(abWriteChildren, Me.UserLevel) Then
            aErrorMessage = m_RtContext.GetRuntimeDictionaryMessage("cannot_start_incon_param_download")
            bSucceeded = False
        End If
        If Not aErrorMessage Is Nothing Then
            ' The progress object must implement IWorkProgress or the cast throws. The message is
            ' posted at 100 and is also shown as a warning box.
            DirectCast(aProgress, IWorkProgress).SetMessage(100, aErrorMessage)
            m_RtContext.DisplayMessage(aErrorMessage, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        End If
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Readability is the only condition; a failure reports through both progress and a message
    ''' box, as in the write check.
    ''' </summary>
    Protected Overrides Function CheckGroupReadCondition(ByVal aGroup As CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
        Dim aErrorMessage As String = Nothing
        Dim bSucceeded As Boolean = True
        If (aGroup.IsReadable(Me.UserLevel, abReadChildren) = False) Then
            aErrorMessage = m_RtContext.GetRuntimeDictionaryMessage("no_commands_for_param_upload")
            bSucceeded = False
        End If
        If Not aErrorMessage Is Nothing Then
            DirectCast(aProgress, IWorkProgress).SetMessage(100, aErrorMessage)
            m_RtContext.DisplayMessage(aErrorMessage, Nothing, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        End If
        Return bSucceeded
    End Function

    ''' <summary>
    ''' Unlike the group check, a refusal here shows only the message box and posts nothing to the
    ''' progress object.
    ''' </summary>
    Protected Overrides Function IsParamListWriteable(ByVal aParamList As CProcessTagList, ByVal aProgress As CCommunicationProgress) As Boolean
        If (MyBase.IsParamListWriteable(aParamList, aProgress)) Then Return True
        m_RtContext.DisplayMessage(m_RtContext.GetRuntimeDictionaryMessage("cannot_start_incon_param_download"), Nothing, MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1, Nothing, Nothing)
        Return False
    End Function

    ''' <summary>
    ''' Returns the runtime context when the key equals the full type name of its class or of any
    ''' base class, while interfaces are not examined. For example, "System.Object" always matches
    ''' because every class chain ends there.
    ''' </summary>
    Public Overrides Function GetGlobalUnkown(ByVal astrKey As String) As Object
        Dim t As Type = m_RtContext.GetType
        While Not t Is Nothing
            If t.ToString = astrKey Then Return m_RtContext
            t = t.BaseType
        End While
        Return Nothing
    End Function


    ''' <summary>
    ''' Replaces any earlier observer; passing Nothing stops GUI events.
    ''' </summary>
    Public Sub SetGUIObserver(ByVal aGUIObserver As CDtmGUIObserver)
        m_GUIObserver = aGUIObserver
    End Sub

    ''' <summary>
    ''' Counts the blocks whose read returned exactly their tag count, so partly restored blocks are
    ''' not counted. With three blocks and one partial, it returns 2. Blocks that are not CDtmBlock
    ''' are skipped.
    ''' </summary>
    Public Function ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) As Integer
        Dim lSucceeded As Integer = 0
        Try
            Me.CallContext.OriginAction = CCallContext.eAction.PropbagRestore
            Dim aBlock As CDtmBlock
            Dim lBlockIdx As Integer
            For lBlockIdx = 0 To Me.Blocks.Count - 1
                aBlock = CDtmBlock.TryCast(Me.Blocks(lBlockIdx))
                If aBlock Is Nothing Then Continue For
                If aBlock.ReadFromPropBag(aPropBag) <> aBlock.Tags.Count Then Continue For
                lSucceeded += 1
            Next
            ' Global validation and tag resolution run only after every block was read. An
            ' exception skips them and returns the count reached so far.
            Me.NotifyGlobalValidate(CCallContext.eAction.PropbagRestore)
            Me.ResolveTagsWait(True)
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(Me.EventLog, ex)
        End Try
        Return lSucceeded
    End Function

    Public Function WriteToPropBag(ByVal aPropBag As CRTPropertyBag) As Integer
        Dim lSucceeded As Integer = 0
        Try
            ' The parameter history is fetched once and shared by every block's write.
            Dim aHistory As IProcessHistory = Me.ParamHistory
            Me.CallContext.OriginAction = CCallContext.eAction.PropbagSave
            Dim aBlock As CDtmBlock
            Dim lBlockIdx As Integer
            For lBlockIdx = 0 To Me.Blocks.Count - 1
                aBlock = CDtmBlock.TryCast(Me.Blocks(lBlockIdx))
                If aBlock Is Nothing Then Continue For
                ' Any block that writes at least one entry counts as saved; no validation follows
                ' a save.
                If aBlock.WriteToPropBag(aHistory, aPropBag) <= 0 Then Continue For
                lSucceeded += 1
            Next
        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(Me.EventLog, ex)
        End Try
        Return lSucceeded
    End Function

    ''' <summary>
    ''' Most common query of all blocks of the dtm will return the parameters
    ''' </summary>
    ''' <remarks>
    ''' As the popup bock belongs to the dtm, but has a tag Scope of 0, it will be avoided to be added to the list
    '''</remarks>
    Public Function GetParameters(ByVal astrParameterPath As String) As ArrayList
        Dim aList As New ArrayList
        Dim aBlock As CDtmBlock
        Dim lBlockIndex As Integer
        For lBlockIndex = 0 To Me.Blocks.Count - 1
            aBlock = CDtmBlock.TryCast(Me.Blocks(lBlockIndex))
            ' The ignore test runs before the null check, and a block is added only when it is a
            ' CDtmBlock and not ignored for this path.
            Dim bIsPopupBlock As Boolean = CDtmBlock.IsIgnoreMainBlock(astrParameterPath, aBlock)
            If Not aBlock Is Nothing AndAlso Not bIsPopupBlock Then aBlock.GetParameters(aList)
        Next
        Return aList
    End Function

    Public Function GetRootGroup() As CDtmGroup
        ' Looks up the root under a fixed key. DirectCast throws if that group is of another type
        ' and passes Nothing through.
        Return DirectCast(MyBase.GetRootGroup("DTMTrovisGroup"), CDtmGroup)
    End Function

    Public Function GetRootGroupOfFunction(ByVal astrFuncId As String) As CDtmGroup
        ' An empty id or an unknown id falls back to the root group; only the unknown case is
        ' traced as a warning.
        If astrFuncId <> String.Empty Then
            Dim aGroup As CDtmGroup = Me.GetGroup(astrFuncId)
            If Not aGroup Is Nothing Then Return aGroup
            CTraceLog.TraceWarningCC(m_EventLog, "No tree item in treetable for dtm function {0} found", astrFuncId)
        End If
        Return Me.GetRootGroup
    End Function

    Public Function GetGroup(ByVal astrGroupId As String) As CDtmGroup
        Return DirectCast(MyBase.GetGroup(astrGroupId), CDtmGroup)
    End Function

    Public Function GetGUIPrintRequest(ByVal aFunctionId As Integer) As CDtmPrintFunctionCall
        ' The key is the function id from the print call's XML, not the node id that
        ' PrintGroupParameter writes into FunctionId.
        If Not m_GuiPrintFunctionCall.ContainsKey(aFunctionId) Then
            Return Nothing
        End If
        Dim aPrintCall As CDtmPrintFunctionCall = DirectCast(m_GuiPrintFunctionCall.Item(aFunctionId), CDtmPrintFunctionCall)
        ' Removing the entry makes the request one-shot, so a second call with the same id returns
        ' Nothing.
        m_GuiPrintFunctionCall.Remove(aFunctionId)
        Return aPrintCall
    End Function

    Public Function GetParameter(ByVal astrName As String) As CDtmParameter
        Return DirectCast(MyBase.GetParameter(astrName), CDtmParameter)
    End Function

    ''' <summary>
    ''' When a Dtm is edited in the context of a project, project DTMs are not propagated back through FdtIndependence interface.
    ''' With the setting of this Flag all validations are suppressed.
    ''' </summary>
    ''' <remarks>!If validations are switched off temporarily, it is essential to switch it on again immediatly</remarks>
    Public Property SuppressValidation() As Boolean
        Get
            Return m_bSuppressValidation
        End Get
        Set(ByVal Value As Boolean)
            m_bSuppressValidation = Value
        End Set
    End Property

    Public Overrides ReadOnly Property ValidateParamList() As CProcessTagList
        Get
            ' A fresh empty list tells callers there is nothing to validate while the flag is set.
            If m_bSuppressValidation Then
                Return New CProcessTagList
            End If
            Return MyBase.ValidateParamList
        End Get
    End Property

    Public Function IsInvalidModified() As Boolean
        Dim aRootGroup As CDtmGroup = Me.GetRootGroup
        ' Without a root group, nothing counts as invalidly modified.
        If aRootGroup Is Nothing Then
            Return False
        End If
        ' Refreshes the state of the whole subtree before the query, so the answer reflects
        ' current parameter values, including children, at the mirror's user level.
        aRootGroup.UpdateState(True)
        Return aRootGroup.IsInvalidModified(True, m_nUserLevel)
    End Function

#Region "IGUIMirror"
    Private ReadOnly Property IGUIMirror_Environment() As IGUIAppEnvironment Implements IGUIMirror.Environment
        Get
            ' Creates a new environment on each access rather than reusing one.
            Return New CDtmAppEnvironment(Me.LanguageId, Me.m_nUserLevel, m_RtContext)
        End Get
    End Property

    Private Sub IGUIMirror_DoGlobalValidate() Implements IGUIMirror.DoGlobalValidate
        ' GUI-triggered global validation is tagged as the end of a GUI edit.
        MyBase.DoGlobalValidate(CCallContext.eAction.GuiEditStop)
    End Sub

    Private Function IGUIMirror_GetGroup(ByVal astrGroupId As String) As IGUINavigationNode Implements IGUIMirror.GetGroup
        Return Me.GetGroup(astrGroupId)
    End Function

    Private Function IGUIMirror_GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode Implements IGUIMirror.GetRootGroupOfFunction
        Return Me.GetRootGroupOfFunction(astrFuncId)
    End Function

    Private Sub IGUIMirror_RestoreRecorded(ByVal astrInvokeId As String) Implements IGUIMirror.RestoreRecorded
        MyBase.RestoreRecorded(astrInvokeId)
    End Sub

    Private Sub IGUIMirror_StartRecording(ByVal astrInvokeId As String) Implements IGUIMirror.StartRecording
        MyBase.StartRecording(astrInvokeId)
    End Sub

    Private Sub IGUIMirror_StopRecording(ByVal astrInvokeId As String, ByVal abDelete As Boolean, ByVal abCyclicRefresh As Boolean) Implements IGUIMirror.StopRecording
        ' A trailing "*" asks for descendants. When both "*" and abCyclicRefresh are given, the
        ' descendant path wins.
        Dim bChilds As Boolean = astrInvokeId.EndsWith("*")
        If bChilds Or abCyclicRefresh = True Then
            If bChilds Then
                astrInvokeId = astrInvokeId.Remove(astrInvokeId.Length - 1, 1)
            End If
            ' Splits at the first dot, so node ids may themselves contain dots. An id without a
            ' dot skips both helpers, and only its "*" is stripped before the base call.
            Dim lPos As Integer = astrInvokeId.IndexOf(".")
            If lPos >= 0 Then
                Dim strGuiId As String = astrInvokeId.Substring(0, lPos)
                Dim strNodeId As String = astrInvokeId.Substring(lPos + 1)
                If bChilds Then
                    ' For "G1.N*", the "*" is stripped, the descendants of N are stopped, and the
                    ' flow falls through to stop "G1.N" itself.
                    StopRecordingChilds(strGuiId, strNodeId, abDelete)
                ElseIf abCyclicRefresh = True Then
                    StopRecordingCyclicRefreshParameter(strGuiId, strNodeId, abDelete)
                    ' The cyclic path stops only parameter recordings and returns without stopping
                    ' the group's own invoke id.
                    Exit Sub
                End If
            End If
        End If
        MyBase.StopRecording(astrInvokeId, abDelete)
    End Sub

    Private ReadOnly Property IGUIMirror_UserLevel() As Integer Implements IGUIMirror.UserLevel
        Get
            Return MyBase.UserLevel
        End Get
    End Property

    Private ReadOnly Property IGUIMirror_UserRole() As UserRoleStates Implements IGUIMirror.UserRole
        Get
            ' Derives the role from the context's current user information on every read.
            Return FDTUserRoleToGUIUserRole(m_RtContext.UserInformation)
        End Get
    End Property

    Private Function IGUIMirror_RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.RegisterGroup
        ' Each call wraps the observer in a new CDtmTrigger.
        Dim aDtmGroupTrigger As New CDtmTrigger(aTrigger)
        Dim bReturn As Boolean = RegisterControling(CParameter.eControlingContext.GuiObserver, astrGroupId, aDtmGroupTrigger)
        ' Or does not short-circuit, so group registration runs even when controlling registration
        ' succeeded; the result is True if either succeeded.
        Return bReturn Or Me.RegisterGroup(astrGroupId, astrAspect, aDtmGroupTrigger, abNotify)
    End Function

    Private Function IGUIMirror_DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean Implements IGUIMirror.DeregisterGroup
        Dim aDtmGroupTrigger As New CDtmTrigger(aTrigger)
        Dim bReturn As Boolean = DeregisterControling(CParameter.eControlingContext.GuiObserver, astrGroupId, aDtmGroupTrigger)
        ' Both deregistrations always run, mirroring RegisterGroup.
        Return bReturn Or Me.DeregisterGroup(astrGroupId, astrAspect, aDtmGroupTrigger, abNotify)
    End Function

    '-> Parameter Actions
    Private Function IGUIMirror_ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.ReadGroupParameter
        ' An unknown group id or a refused read returns False; results arrive later through
        ' DoneReadGroup.
        Dim aGroup As CDtmGroup = Me.GetGroup(astrGroupId)
        If aGroup Is Nothing Then Return False
        If Not Me.ReadGroup(astrGuiId, aGroup, aReadChilds) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmDataModel.ReadNodeParameter: CMirror.ReadGroup  was successful called ", RTSeverity.RTInfo)
        Return True
    End Function

    Private Function IGUIMirror_WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal aAspect As String, ByVal aWriteChilds As Boolean) As Boolean Implements IGUIMirror.WriteGroupParameter
        ' Results of the write arrive later through DoneWriteGroup.
        Dim aGroup As CDtmGroup = Me.GetGroup(astrGroupId)
        If aGroup Is Nothing Then Return False
        If Not Me.WriteGroup(astrGuiId, aGroup, aWriteChilds) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmDataModel.WriteNodeParameter: CMirror.WriteGroup  was successful called ", RTSeverity.RTInfo)
        Return True
    End Function

    Private Function IGUIMirror_DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean Implements IGUIMirror.DoParameterAction
        ' The parameter is written by name. EvStartAdjustCompleted is raised as soon as the write
        ' call returns True, not in a completion callback.
        If Not Me.WriteParameter(astrGuiId, aParameter.Name) Then Return False
        m_RtContext.Tracer.ReportMessage("CDtmDataModel.DoParameterAction: CMirror.WriteParameter was successful called ", RTSeverity.RTInfo)
        If Not Me.m_GUIObserver Is Nothing Then
            Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvStartAdjustCompleted, Nothing)
        End If
        Return True
    End Function

    Private Function IGUIMirror_CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean Implements IGUIMirror.CyclicRefreshGroupParameter
        ' The group must exist even when refreshing is being stopped.
        Dim aGroup As CDtmGroup = Me.GetGroup(astrGroupId)
        If aGroup Is Nothing Then Return False
        If anMilliseconds > 0 Then
            ' A positive interval starts a cyclic read only if the group itself is readable, since
            ' children are not considered. The start event follows a successful start.
            If Not aGroup.IsReadable(m_nUserLevel, False) Then Return False
            If Not (Me.StartReadGroupCyclic(astrGuiId, aGroup, aReadChilds, False, anMilliseconds)) Then Return False
            If Not Me.m_GUIObserver Is Nothing Then Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvStartCyclicRefresh, Nothing)
        Else
            ' Zero or a negative interval stops refreshing. The cancel message is raised before
            ' the stop, so it appears even if stopping fails.
            If Not Me.m_GUIObserver Is Nothing Then Me.m_GUIObserver.GUIEvent(IGUIObserver.GuiManEventType.EvCancelMessage, Nothing)
            If Not Me.StopReadGroupCyclic(astrGuiId, False) Then Return False
        End If
        Return True
    End Function

    Private Function IGUIMirror_PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean Implements IGUIMirror.PrintGroupParameter
        'create variant value
        If astrFunctionCall = String.Empty Then
            Return False
        End If
        ' The node key must parse as an Int32: "12" gives node 12, while an empty or unparsable
        ' key returns False.
        Dim aNodeKey As CVariantValue = CVariantValue.Parse(astrNodeKey, TypeCode.Int32)
        If aNodeKey.IsEmpty Then Return False
        Dim nNodeId As Integer
        If Not aNodeKey.GetValue(nNodeId) Then Return False

        Dim aFCall As New CDtmPrintFunctionCall
        aFCall.ReadXML(astrFunctionCall, m_RtContext)
        Dim lFunctionId As Integer = aFCall.FunctionId
        ' The id from the XML stays the table key, while the stored call carries the node id and
        ' the child flag instead.
        aFCall.FunctionId = nNodeId
        aFCall.PrintChilds = aPrintChilds
        ' A pending request under the same id is kept, and the new one is not stored, though
        ' OnPrint still runs.
        If Not m_GuiPrintFunctionCall.ContainsKey(lFunctionId) Then
            m_GuiPrintFunctionCall.Add(lFunctionId, aFCall)
        End If
        ' The container receives the unmodified XML string, not the adjusted call.
        m_RtContext.FDTContainer.OnPrint(m_RtContext.SystemTag, astrFunctionCall)
        Return True
    End Function

    Private Function IGUIMirror_SetParameterValue(ByVal aParameter As IGUIParameter, ByVal aUserLevel As Integer, ByVal aValue As String) As Boolean Implements IGUIMirror.SetParameterValue
        If aParameter Is Nothing Then Return False

        Dim aDtmParameter As CDtmParameter = DirectCast(aParameter, CDtmParameter)
        ' Comparing the current value as a string skips writes that would not change it and
        ' reports them as False.
        If CStr(aDtmParameter.Value) = aValue Then Return False

        m_RtContext.Tracer.ReportMessage("CDtmDataModel.SetParameterValue vor call mirror.SetValueWait", RTSeverity.RTInfo)
        'No symbolic presentation, always raw text
        Dim aValueToSet As CProcessValue = aDtmParameter.GetClassRawValue(aValue)
        ' The raw-text value is set through the waiting setter. Only on success is the parameter's
        ' error cleared.
        Dim bSucceeded As Boolean = Me.SetValueWait(aDtmParameter, aValueToSet, True)
        If bSucceeded Then aDtmParameter.ClearError()
        Return bSucceeded
    End Function

    Private Function IGUIMirror_IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsFunctionPrintable
        Dim aFuncMan As CRTFunctionMan = m_RtContext.FunctionMan
        If aFuncMan Is Nothing Then Return False
        Dim aDtmFunctionCall As New CRTFunctionCall
        ' Unparsable XML is treated as not printable.
        If Not aDtmFunctionCall.ReadXML(aFunctionCall, m_RtContext) Then Return False
        ' Printability is read from the function manager's cached function information for the
        ' parsed function id.
        Dim aDtmFunctionInfo As CRTDtmFunctions.CRTFunctionInfo = aFuncMan.DtmFunctions.GetCachedFunctionInfo(aDtmFunctionCall.FunctionId)
        Return aDtmFunctionInfo.Printable

    End Function
 
    Private Function IGUIMirror_IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean Implements IGUIMirror.IsValidActiveXFunctionCall
        Dim aFuncMan As CRTFunctionMan = m_RtContext.FunctionMan
        If aFuncMan Is Nothing Then Return False
        Dim aCall As New CRTFunctionCall
        If Not aCall.ReadXML(aFunctionCall, m_RtContext) Then Return False
        ' A call is valid only if the function manager resolves an ActiveX control for it.
        Dim aActiveXControl As CRTActiveXControl = aFuncMan.GetActiveXControl(aCall)
        If aActiveXControl Is Nothing Then Return False
        Return True
    End Function
#End Region

#Region "ICOM access functions for test"
    Private Function IGUIMirror_GetParameter(ByVal astrName As String) As IGUIParameter Implements IGUIMirror.GetParameter
        Return Me.GetParameter(astrName)
    End Function
#End Region

    Private Function IGUIMirror_CancelReadWriteParameter(ByVal astrGuiID As String) As Boolean Implements IGUIMirror.CancelReadWriteParameter
        ' Cancels the transactions under the given GUI id and returns the base result unchanged.
        Return Me.CancelTransaction(astrGuiID)
    End Function
End Class
