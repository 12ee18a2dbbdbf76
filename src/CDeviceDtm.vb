' Abstract device-level DTM business object. Create builds the data model, its server and the
' function manager, and publishes them on the runtime context. DtmEvent then routes runtime events
' to the GUI observer, the data mirror and the data state. IDtm_SetCommunication and
' IDtm_ReleaseCommunication attach and detach one protocol object. Create must run before the
' other members, because each of them dereferences m_DataModel. m_CommObj and m_Aborted carry
' communication state between those calls and the event handler.
#Region "Imports"
Imports MIDETRA.DTM.DeviceDTM.Business.Remoting
Imports System.Runtime.InteropServices
Imports System.Reflection
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Remoting
Imports MIDETRA.DTM.GUI.Interface.Remoting
#End Region

<ComVisible(False)> _
Public MustInherit Class CDeviceDtm '29.08.2012: made abstract
  Inherits CDtmBusiness

#Region "Members"
  ''' <summary>
  ''' Not Nothing only while a communication is attached. SetCommunication ignores a second call
  ''' while it is set, and every failure path and Release reset it to Nothing.
  ''' </summary>
  Private m_CommObj As CRTCommProtocol 'This object holds the communication type specific logic for the DTM
  Private m_DataModel As CDtmDataModel 'DTM data model
  ''' <summary>
  ''' Set by OnAbort and reported to the GUI on each communication state event. It is cleared only
  ''' once the communicator reports idle.
  ''' </summary>
  Private m_Aborted As Boolean 'communication was aborted
#End Region

#Region "Interface"
  Public Sub New(ByVal aRtContext As CDtmContext _
                      , ByVal aInstallationPath As String)
    MyBase.New(aRtContext, aInstallationPath)

    ' Both interfaces are built on the runtime context passed in, before any derived construction
    ' runs.
    RTContext.Communicator.CommunicationSink = New CDtmFdtCommunicationInterface(RTContext)
    RTContext.FDTContainer = New CDtmFdtContainerInterface(RTContext)

    'Do not reg here, the objects state is not valid yet. ->Create
  End Sub

  'overload this for DTM specific data model
  Protected Overridable Function CreateDataModel(ByVal aRtContext As CRTContext) As CDtmDataModel
    ' Called once from Create. The result becomes both m_DataModel and RTContext.DataModel.
    Return New CDtmDataModel(aRtContext)
  End Function

  'overload this for DTM specific function manager
  Protected Overridable Function CreateFunctionMan(ByVal aRtContext As CRTContext, _
                                                   ByVal aDataModel As CDtmDataModel) As CDtmFunctionMan
    ' Receives the model Create has just stored, so an override can rely on m_DataModel already
    ' being assigned.
    Return New CDtmFunctionMan(aRtContext, aDataModel)
  End Function
  'overload this for DTM specific server
  Protected Overridable Function CreateServer(ByVal aRtContext As CRTContext) As CDtmServer
    ' The returned server is handed straight to the data model's Create and is reached later only
    ' through m_DataModel.DtmDataServer.
    Return New CDtmServer(aRtContext)
  End Function

  ''' <summary>
  ''' If the model fails to create, the function manager is still created and registered, and the
  ''' result is False with a fatal trace.
  ''' </summary>
  Public Function Create() As Boolean
    Dim tRet As Boolean = True
    'Create data model and function manager
    m_DataModel = CreateDataModel(RTContext)
    RTContext.DataModel = m_DataModel
    ' Registered under the runtime type's full name, so a derived model registers under its own
    ' type name, not the base one.
    RTContext.DtmDataState.RegisterPersistObject(m_DataModel, m_DataModel.GetType.FullName)
    'Create the data model with the DTM server
    If Not m_DataModel.Create(CreateServer(RTContext)) Then
      tRet = False
    End If
    RTContext.FunctionMan = CreateFunctionMan(RTContext, m_DataModel)

    If Not tRet Then
      Tracer.ReportMessage("Fatal error: data model creation failed", ITracer.RTSeverity.Fatal)
    End If
    Return tRet
  End Function


  Public Overrides ReadOnly Property DataServer() As IGUIDataServer
    Get
      Return m_DataModel.DtmDataServer
    End Get
  End Property
  Public Overrides ReadOnly Property RemoteDataServer() As CRemoteStub
    Get
      ' Builds a new remote stub around the current data server on every read.
      Return New CRemoteDataServer(m_DataModel.DtmDataServer)
    End Get
  End Property
  Public Overrides Function ProhibitKeyOperation(ByVal aOperationKey As CRTDtmInterface.RTKeyOperation) As Boolean
    Select Case aOperationKey
      Case CRTDtmInterface.RTKeyOperation.RT_DOWNLOAD
    End Select
    ' Returns False for every key, so no key operation is prohibited at this level.
    Return False
  End Function

  Public Overrides Sub DtmEvent(ByVal aEvent As CRTDtmInterface.RTDtmEventType, _
                                Optional ByVal aEventParameter As Object = Nothing)
    ' May be Nothing. Only the frame-end and document-activated branches check it before use.
    Dim dtmServer As CDtmServer = m_DataModel.DtmDataServer
    Select Case aEvent
      Case CRTDtmInterface.RTDtmEventType.ePreferencesChanged
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.ePreferencesChanged)
      Case CRTDtmInterface.RTDtmEventType.eDebugButtonEnabled
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eDebugButtonEnabled)
      Case CRTDtmInterface.RTDtmEventType.eHCFEDataObjectExport
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eHCFEDataObjectExport)
      Case CRTDtmInterface.RTDtmEventType.eHCFEDataObjectImport
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eHCFEDataObjectImport)
      Case CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameBegin
        ' Frame begin and frame end share the recording name "FdtFrame", so the end branch
        ' restores or stops the recording started here.
        m_DataModel.DtmMirror.StartRecording("FdtFrame")
      Case CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameEnd
        ' The frame is committed unless the parameter is explicitly False: Nothing gives commit,
        ' True gives commit, False gives rollback.
        Dim aCommit As Boolean = If(aEventParameter IsNot Nothing AndAlso Not CBool(aEventParameter), False, True)
        If Not aCommit Then
          m_DataModel.DtmMirror.RestoreRecorded("FdtFrame")
        Else
          m_DataModel.DtmMirror.StopRecording("FdtFrame", True)
          ' Without a server, the recording has already been stopped, but validation and data
          ' state updates are skipped.
          If dtmServer Is Nothing Then
            Exit Sub
          End If
          ' Global validation runs before IsInvalidModified is read, so the data set state
          ' reflects this validation.
          dtmServer.DoGlobalValidate(CCallContext.eAction.eGlobalValidate) 'validate complete DTM

          If m_DataModel.DtmMirror.IsInvalidModified Then
            'at least one invalid object was modified within FDT -> INVALID
            RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssInvalid
          Else
            'no invalid objects were modified within FDT -> UNCHANGED
            RTContext.DtmDataState.DataSetState = CRTDtmDataState.RTDtmDataSetState.dssUnChanged
          End If
          ' The persist state is marked modified whether the data set turned out invalid or
          ' unchanged.
          RTContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsModified
          ' When the save request returns False, the GUI is sent an identify event instead.
          If Not dtmServer.DoSaveRequest Then
            If m_GuiObserver IsNot Nothing Then
              m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eIdentify)
            End If
          End If
        End If
      Case CRTDtmInterface.RTDtmEventType.eIdentify
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eIdentify)
      Case CRTDtmInterface.RTDtmEventType.eUnlockAll
        ' The invoke id of each registered GUI is queued as an app-closed task before the unlock
        ' event is sent.
        For Each aObserver As IGUIObserver In m_GuiObserver.RegisteredGuis
          RTContext.FDTContainer.AppClosedTasks.AddTask(aObserver.InvokeId)
        Next
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eUnlockAll)
      Case CRTDtmInterface.RTDtmEventType.eScan
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eScan)
      Case CRTDtmInterface.RTDtmEventType.eHCFLanguageChanged
        ' The model switches language before the base class handles the same event.
        m_DataModel.SetLanguage(RTContext.CurrentLanguageId)
        MyBase.DtmEvent(aEvent, aEventParameter)
      Case CRTDtmInterface.RTDtmEventType.eCommunicationStart
        ' Communication and comm-operation start/end all go through the same in-progress setter,
        ' and the returned flag is forwarded to the GUI.
        Dim bInProgress As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.eInProgress)
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationInProgressChanged, bInProgress)
      Case CRTDtmInterface.RTDtmEventType.eCommunicationEnd
        Dim bInProgress As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.eFinished)
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationInProgressChanged, bInProgress)
        ' End events also pass the caller's parameter on to the GUI.
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationEnd, aEventParameter)
      Case CRTDtmInterface.RTDtmEventType.eCommOperationStart
        Dim bInProgress As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.eInProgress)
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationInProgressChanged, bInProgress)
      Case CRTDtmInterface.RTDtmEventType.eCommOperationEnd
        Dim bInProgress As Boolean = m_GuiObserver.SetCommunicationInProgressCounter(CommunicationInProgressStates.eFinished)
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationInProgressChanged, bInProgress)
        m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommOperationEnd, aEventParameter)
      Case Else
        ' The base class handles the event first. Only then does this class react to FDT state
        ' changes and communication state.
        MyBase.DtmEvent(aEvent, aEventParameter)

        Select Case aEvent
          Case CRTDtmInterface.RTDtmEventType.eFdtStateChanged
            ' FdtState is read after the base class has processed the event.
            Select Case FdtState
              Case CRTDtmInterface.RTDtmFdtState.eDocumentActivated
                Dim dtmMirror As CDtmMirror = m_DataModel.DtmMirror
                If dtmMirror IsNot Nothing Then
                  ' On activation, the mirror receives the system tag and device name and the
                  ' server receives the GUI observer, before the GUI is told initiation is done.
                  dtmMirror.SetInstanceInfo(RTContext.SystemTag, RTContext.DtmDeviceInfo.DeviceName)
                End If
                If dtmServer IsNot Nothing Then
                  dtmServer.SetGUIObserver(m_GuiObserver)
                End If
                m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eInitiationDone)
              Case CRTDtmInterface.RTDtmFdtState.eDocumentClosed
                ' Closing the document clears the model's data.
                m_DataModel.Clear()
              Case CRTDtmInterface.RTDtmFdtState.eDocumentInImport
                ' Import and open both refresh the communication parameter locks. Create does
                ' nothing here.
                m_DataModel.UpdateCommuncicationParameterLocks()
              Case CRTDtmInterface.RTDtmFdtState.eDocumentInOpen
                m_DataModel.UpdateCommuncicationParameterLocks()
              Case CRTDtmInterface.RTDtmFdtState.eDocumentInCreate
            End Select
          Case CRTDtmInterface.RTDtmEventType.eCommunicationState
            ' The abort flag survives until the communicator is idle. Because the GUI gets the
            ' current flag on every state event, the first idle event after an abort reports
            ' False.
            If m_Aborted And RTContext.Communicator.CommState = CRTCommunicator.RTCommunicatorCommState.cs_IDLE Then
              m_Aborted = False
            End If
            m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationAborted, m_Aborted)
        End Select
    End Select
  End Sub

  Protected Overrides Function IDtm_SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean
    Tracer.EnterMethod(MethodBase.GetCurrentMethod, communication)
    Dim tRet As Boolean = False
    Try
      ' A call with Nothing, or while a protocol object already exists, returns False and changes
      ' nothing.
      If (Not communication Is Nothing) AndAlso (m_CommObj Is Nothing) Then
        Dim dtmServer As CDtmServer = m_DataModel.DtmDataServer
        If dtmServer Is Nothing Then
          Exit Try
        End If
        ' Communication is refused while communication parameters hold unsaved modifications.
        If (m_DataModel.IsCommunicationParameterModified) Then
          RTContext.LogErrorMessage(dtmServer.GetLanguageText("CommSetFailedDueModParams"))
          'release not needed here, since instance data was never loaded
          Exit Try
        End If
        'Retrieve used communication channels and store into Communicator object

        Dim protocols As New CRTDtmProtocols
        If protocols.ReadXML(communication.GetSupportedProtocols, RTContext) Then
          Dim i, k As Integer
          ' Device bus categories are tried in device order, and the first one the frame also
          ' supports wins. Example: device {A, B}, frame {B, A} gives A.
          For i = 0 To RTContext.DtmDeviceInfo.BusCategories.Length - 1
            Dim busCategory As String = RTContext.DtmDeviceInfo.BusCategories(i)
            For k = protocols.BusCategories.Length - 1 To 0 Step -1
              If CRTContext.GuidStringsMatch(busCategory, protocols.BusCategories(k)) Then
                Exit For
              End If
            Next
            ' k ends at -1 when the inner loop finds no match.
            If k >= 0 Then
              'found a match -> use this bus cat
              m_DataModel.ProtocolFactory.ActiveBusCategory = busCategory
              m_CommObj = m_DataModel.ProtocolFactory.CreateCommProtocolObject 'Create specific protocol class here
              Exit For
            End If
          Next
        End If

        ' Covers both no common bus category and failed module creation. Either way the object is
        ' dropped and an error is logged.
        If m_CommObj Is Nothing OrElse Not dtmServer.CreateCommunicationModule Then
          m_CommObj = Nothing
          RTContext.LogErrorMessage(dtmServer.DtmMirror.GetDictonaryText("Not_supported_protocol"))
          Exit Try
        End If

        ' Set before the base SetCommunication, so construction of the protocol layers sees it.
        m_CommObj.ValidateDevice = True
        'Call Construct for CRTCommProtocol and everything that depends on protocols like serial, tcp etc.
        If Not MyBase.IDtm_SetCommunication(communication) Then
          ' If the base setup fails, communication is stopped and the object is dropped, leaving
          ' the DTM as before the call.
          dtmServer.StopCommunication()
          m_CommObj = Nothing
          Exit Try
        End If
        ' From here the result is True. A later exception is only traced and does not turn it back
        ' to False.
        tRet = True
        ' The protocol object is published on the communicator only after the base setup
        ' succeeded.
        RTContext.Communicator.CommProtocolObject = m_CommObj
        ' Proceed-on-error is only switched on here. Otherwise the communicator's error behavior
        ' is left as it is.
        If CBool(DTMConfigFile.GetConfigValue(FDT_COMMUNICATION_PROCEED_ON_ERROR_KEY, FDT_COMMUNICATION_PROCEED_ON_ERROR_DEF)) Then
          RTContext.Communicator.ErrorBehavior = CRTCommunicator.RTCommunicationErrorBehavior.ePROCEED_ON_ERROR
        End If

        'Set communication retry attempts, check existence of table SDC, SDC is checked within dtm start
        Try
          ' A missing or non-numeric setting is logged but does not fail SetCommunication.
          RTContext.Communicator.CommunicationErrorRetries = CInt(m_DataModel.DtmMirror.GetSDCTableItem("COMM_ERR_RETRIES"))
        Catch ex As Exception
          RTContext.LogErrorMessage(String.Format(m_DataModel.DtmMirror.GetDictonaryText("Cannot_get_setting_x_from_table_y"), "COMM_ERR_RETRIES", "_SDC_"))
        End Try
        If m_GuiObserver IsNot Nothing Then
          m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationSet, True) 'enables SCAN button
        End If
      End If
    Catch ex As Exception
      ' Exceptions are traced. The result stays whatever tRet held when the exception was thrown.
      Tracer.ReportException(ex)
    Finally
      Tracer.LeaveMethod(tRet)
    End Try
    Return tRet

  End Function

  ''' <summary>
  ''' Release needs running communication to stop first. If StopCommunication returns False, nothing
  ''' is released and m_CommObj stays set.
  ''' </summary>
  Protected Overrides Function IDtm_ReleaseCommunication() As Boolean
    Tracer.EnterMethod(MethodBase.GetCurrentMethod)
    Dim tRet As Boolean = False
    Try
      Dim dtmServer As CDtmServer = m_DataModel.DtmDataServer
      ' Without a server there is nothing to stop, so release goes straight to the base class.
      If dtmServer Is Nothing OrElse
         dtmServer.StopCommunication() Then  'stop possible communication activities
        If MyBase.IDtm_ReleaseCommunication() Then
          ' The object is cleared only after the base release succeeds, which lets a later
          ' SetCommunication attach again.
          m_CommObj = Nothing
          RTContext.Communicator.CommProtocolObject = Nothing
          If m_GuiObserver IsNot Nothing Then
            m_GuiObserver.GUIEvent(IGUIObserver.GuiManEventType.eCommunicationSet, False) 'disables SCAN button
          End If

          tRet = True
        End If
      End If
    Catch ex As Exception
      Tracer.ReportException(ex)
    Finally
      Tracer.LeaveMethod(tRet)
    End Try
    Return tRet
  End Function

  ''' <summary>
  ''' Configuration fails without a mirror or when the base configuration fails. Otherwise the user
  ''' level and validation suppression are applied.
  ''' </summary>
  Protected Overrides Function IDtm_Config(ByVal userInfo As String) As Boolean
    Tracer.EnterMethod(MethodBase.GetCurrentMethod, userInfo)
    Dim tRet As Boolean = False
    Try
      Dim dtmMirror As CDtmMirror = m_DataModel.DtmMirror
      If dtmMirror Is Nothing Then
        Exit Try
      End If
      If Not MyBase.IDtm_Config(userInfo) Then
        Exit Try
      End If

      ' The GUI user level comes from the FDT user information the base configuration has stored
      ' on the context.
      dtmMirror.SetUserLevelFromUserRole(CDtmMirror.FDTUserRoleToGUIUserRole(RTContext.UserInformation))
      ' Validation suppression comes from the DTM config file, with the default used when the key
      ' is absent.
      dtmMirror.SuppressValidation = CBool(DTMConfigFile.GetConfigValue(MODEL_SUPPRESS_VALIDATION_KEY, MODEL_SUPPRESS_VALIDATION_DEF))

      tRet = True
    Catch ex As Exception
      Tracer.ReportException(ex)
    Finally
      Tracer.LeaveMethod(tRet)
    End Try
    Return tRet
  End Function

  Protected Overrides Sub IFdtCommunicationEvents_OnAbort(ByVal CommunicationReference As String)
    Tracer.EnterMethod(MethodBase.GetCurrentMethod, CommunicationReference)
    Try
      ' Set before the base handler runs, so a communication state event raised during the abort
      ' already reports it.
      m_Aborted = True
      MyBase.IFdtCommunicationEvents_OnAbort(CommunicationReference)
    Catch ex As Exception
      Tracer.ReportException(ex)
    Finally
      Tracer.LeaveMethod()
    End Try
  End Sub

#End Region

End Class
