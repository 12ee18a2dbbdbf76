Imports System.IO
Imports ExampleDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' The tests raise frame events directly on the DTM and check their effects through the mirror, the
''' container stub and the GUI events the frame records.
''' </summary>
Public Class FrameEventTests

    ''' <summary>
    ''' The helper forwards to DtmEvent. When no argument is given, the event parameter is Nothing.
    ''' </summary>
    Private Shared Sub Raise(ByVal aFrame As TestFrame, ByVal aEvent As CRTDtmInterface.RTDtmEventType, Optional ByVal aParameter As Object = Nothing)
        aFrame.Dtm.DtmEvent(aEvent, aParameter)
    End Sub

    <Fact>
    Public Sub AFrameTransactionRollsBackOrCommits()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        Dim lMax As IGUIParameter = lFrame.Mirror.GetParameter("MAX_LEVEL")
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameBegin)
        lFrame.Mirror.SetParameterValue(lMax, 4, "15")
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameEnd, False)
        Assert.Equal("10", lMax.Value)
        Assert.Empty(lFrame.Container.SaveRequests)

        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameBegin)
        lFrame.Mirror.SetParameterValue(lMax, 4, "15")
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameEnd, True)
        Assert.Equal("15", lMax.Value)
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssUnChanged, lFrame.Context.DtmDataState.DataSetState)
        Assert.Equal({"LT-101"}, lFrame.Container.SaveRequests)

        ' From here on the container refuses saving. The third transaction ends with no argument.
        lFrame.Container.AcceptSaveRequests = False
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameBegin)
        lFrame.Mirror.SetParameterValue(lMax, 4, "25")
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFEFdtFrameEnd)
        ' With the save refused, the data set and MAX_LEVEL are both expected to end up invalid.
        ' Exactly one eIdentify event is expected by then.
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssInvalid, lFrame.Context.DtmDataState.DataSetState)
        Assert.Equal(ParameterState.Invalid, lMax.State)
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.eIdentify))
    End Sub

    <Fact>
    Public Sub FrameNotificationsReachTheGuis()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eIdentify)
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eScan)
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eUnlockAll)
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eCommunicationStart)
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eCommunicationEnd, "done")
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.eIdentify))
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.eScan))
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.eUnlockAll))
        Assert.Equal({True, False}, lFrame.EventsOf(IGUIObserver.GuiManEventType.eCommunicationInProgressChanged).Select(Function(a) CBool(a(0))))
        Assert.Equal("done", lFrame.EventsOf(IGUIObserver.GuiManEventType.eCommunicationEnd).Single()(0))
        ' The active GUI is expected to be registered as an application-closed task named "GUI1"
        ' until the server terminates that GUI, after which the list is expected to be empty.
        Dim lTasks As CRTTaskList = lFrame.Context.FDTContainer.AppClosedTasks
        Assert.Equal({"GUI1"}, lTasks.Tasks)
        lFrame.Server.OnTerminateGUI(False, "GUI1")
        Assert.Empty(lTasks.Tasks)
    End Sub

    <Fact>
    Public Sub ALanguageChangeSwitchesTheTexts()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        ' The language id is set on the context before the event is raised, and the event alone is
        ' expected to switch both the parameter labels and the group texts. The GUI event is
        ' expected to carry the new id, 1031.
        lFrame.Context.CurrentLanguageId = 1031
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eHCFLanguageChanged)
        Assert.Equal("Maximaler Füllstand", lFrame.Mirror.GetParameter("MAX_LEVEL").Label)
        Assert.Equal("Messung", lFrame.Mirror.GetGroup("10").Text)
        Assert.Equal(1031, lFrame.EventsOf(IGUIObserver.GuiManEventType.aeLanguageChanged).Single()(0))
    End Sub

    <Fact>
    Public Sub DocumentActivationAndClosing()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        lFrame.ActivateWithGui()
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.eInitiationDone))
        Assert.Equal("LT-101:PA Level Transmitter", lFrame.Model.DtmMirror.InstanceInfo)
        lFrame.Attach()
        lFrame.Device.Value("TB.LEVEL") = "1"
        lFrame.Device.Value("TB.MAX_LEVEL") = "2"
        lFrame.Device.Value("TB.UNIT_MODE") = "0"
        ' A cyclic refresh of group 10 is started for the device values set above. After the
        ' document-closed state event, no further refresh events are expected.
        lFrame.Mirror.CyclicRefreshGroupParameter(20, "GUI1", "10", "", False)
        Raise(lFrame, CRTDtmInterface.RTDtmEventType.eFdtStateChanged, CRTDtmInterface.RTDtmFdtState.eDocumentClosed)
        ' The count is taken right after the close, and waiting 100 ms gives a refresh that was
        ' still running time to raise more events. An unchanged count shows that the refresh
        ' stopped.
        Dim lCount As Integer = lFrame.EventsOf(IGUIObserver.GuiManEventType.EvCyclicRefresh).Count
        Threading.Thread.Sleep(100)
        Assert.Equal(lCount, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvCyclicRefresh).Count)
    End Sub

    <Fact>
    Public Sub ConfigSetsTheUserRoleAndTheValidationSwitch()
        Dim lFrame As New TestFrame()
        Assert.True(lFrame.Dtm.Config("<UserInformation administrator=""true""/>"))
        Assert.Equal(UserRoleStates.Administrator, lFrame.Mirror.UserRole)
        Assert.Equal(6, lFrame.Mirror.UserLevel)
        Assert.True(lFrame.Dtm.Config("<UserInformation userLevel=""dtmProcess""/>"))
        Assert.Equal(UserRoleStates.Operator, lFrame.Mirror.UserRole)
        Assert.Equal(1, lFrame.Mirror.UserLevel)
        Assert.False(lFrame.Dtm.Config("no user information"))
        Assert.Equal(1, lFrame.Mirror.UserLevel)
        ' In this configuration the download key operation is expected not to be prohibited.
        Assert.False(lFrame.Dtm.ProhibitKeyOperation(CRTDtmInterface.RTKeyOperation.RT_DOWNLOAD))
    End Sub

    <Fact>
    Public Sub ValidationCanBeSwitchedOffByConfiguration()
        Dim lInstall As String = Path.Combine(Path.GetTempPath(), "dtm-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(lInstall)
        File.WriteAllText(Path.Combine(lInstall, "DTMConfig.cfg"), "Model.SuppressValidation=true")
        Dim lAppPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim lContext As New CDtmContext(lAppPath, New CRTDeviceInfo("PA", "PA", TestFrame.PROFIBUS_PA), Nothing, "LT-1", 1033)
        Dim lDtm As New CExampleDtm(lContext, lInstall)
        lDtm.Create()
        ' The data model is created explicitly, because nothing else in this test does so before
        ' the mirror is used.
        CType(lContext.DataModel, IRTPersist).CreateDataModel(New CRTDtmInit("1", "2", "3", "1.0", TestFrame.PROFIBUS_PA))
        Assert.True(lDtm.Config("<UserInformation userLevel=""dtmPlanning""/>"))
        Dim lMirror As IGUIMirror = lDtm.DataServer.Mirror
        lMirror.SetParameterValue(lMirror.GetParameter("MAX_LEVEL"), 4, "25")
        lMirror.DoGlobalValidate()
        ' With validation suppressed, a global validation is expected to leave MAX_LEVEL as
        ' Modified after it is set to "25".
        Assert.Equal(ParameterState.Modified, lMirror.GetParameter("MAX_LEVEL").State)
        Directory.Delete(lInstall, True)
    End Sub

End Class
