Imports FdtFrame
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

Public Class TransferTests

    ''' <summary>
    ''' Activates, registers the GUI and attaches, then fills the simulated device; nothing is read
    ''' yet, so local values are still the model's own.
    ''' </summary>
    Private Shared Function StartedFrame() As TestFrame
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        lFrame.Attach()
        lFrame.Device.Value("TB.LEVEL") = "7.5"
        lFrame.Device.Value("TB.MAX_LEVEL") = "12"
        lFrame.Device.Value("TB.UNIT_MODE") = "1"
        Return lFrame
    End Function

    ''' <summary>
    ''' Reads through IRTParameter to get the typed runtime value (a Single for numbers) instead of
    ''' the GUI's text.
    ''' </summary>
    Private Shared Function ValueOf(ByVal aFrame As TestFrame, ByVal astrName As String) As Object
        Return CType(aFrame.Mirror.GetParameter(astrName), IRTParameter).Value
    End Function

    <Fact>
    Public Sub AGroupIsReadFromTheDevice()
        Dim lFrame As TestFrame = StartedFrame()
        Assert.True(lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False))
        Assert.Equal(7.5F, ValueOf(lFrame, "LEVEL"))
        Assert.Equal(12.0F, ValueOf(lFrame, "MAX_LEVEL"))
        ' A group read marks the data set as new from the device and the persist state as Dirty.
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.DataNewFromDevice, lFrame.Context.DtmDataState.DataSetState)
        Assert.Equal(IRTPersist.RTDataPersistState.tdsDirty, lFrame.Context.DtmDataState.DataPersistState)
        Assert.Equal({"GUI1", True}, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvReadGroupPara).Single())
        ' The second item of each progress event holds the percentage.
        Dim lProgress As IEnumerable(Of Short) = lFrame.EventsOf(IGUIObserver.GuiManEventType.aeCommProgress).Select(Function(a) CShort(a(1)))
        ' Three rising values match the three parameter items of group "10", followed by -1.
        Assert.Equal(New Short() {33, 66, 100, -1}, lProgress)
        ' The communicator is Disconnected again once the read has finished.
        Assert.Equal(CRTCommunicator.RTCommunicatorCommState.Disconnected, lFrame.Context.Communicator.CommState)
    End Sub

    <Fact>
    Public Sub AChangedGroupIsWrittenToTheDevice()
        Dim lFrame As TestFrame = StartedFrame()
        Assert.True(lFrame.Mirror.SetParameterValue(lFrame.Mirror.GetParameter("MAX_LEVEL"), 4, "15"))
        Assert.True(lFrame.Mirror.WriteGroupParameter("GUI1", "10", "", False))
        Assert.Equal("15", lFrame.Device.Value("TB.MAX_LEVEL"))
        ' UNIT_MODE is written as "0", the local value, overwriting the device's "1", while LEVEL
        ' keeps the device's "7.5"; so the write sends group values but not every parameter.
        Assert.Equal("0", lFrame.Device.Value("TB.UNIT_MODE"))
        Assert.Equal("7.5", lFrame.Device.Value("TB.LEVEL"))
        Assert.Equal(IRTPersist.RTDataPersistState.tdsDirty, lFrame.Context.DtmDataState.DataPersistState)
        Assert.Equal({"GUI1", True}, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvWriteGroupPara).Single())
        Assert.Equal(MIDETRA.DTM.GUI.Interface.ParameterState.Valid, lFrame.Mirror.GetParameter("MAX_LEVEL").State)
    End Sub

    <Fact>
    Public Sub OnlineUploadAndDownloadEndTheProcessAndAskForASave()
        Dim lFrame As TestFrame = StartedFrame()
        lFrame.Device.Value("_MAIN.DEVICE_ADDRESS") = "9"
        lFrame.Device.Value("_MAIN.DEVICE_TAG") = "LT-9"
        lFrame.Device.Value("_MAIN.API") = "0"
        lFrame.Device.Value("_MAIN.BMCP") = ""
        lFrame.Device.Value("TB.ALARMS") = "1"
        ' An upload of "UP1" fetches the _MAIN data as well, so DeviceData then gives the uploaded
        ' address.
        Assert.True(lFrame.Context.DataModel.TriggerUpDownload("UP1", "", False))
        Assert.Equal(9, lFrame.Context.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress))
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.DataNewFromDeviceComplete, lFrame.Context.DtmDataState.DataSetState)
        ' The save request uses the context's tag "LT-101", not the uploaded "LT-9".
        Assert.Equal({"LT-101"}, lFrame.Container.SaveRequests)
        Assert.True(lFrame.Server.DataState.LoadedfromDevice)

        lFrame.Context.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceTag) = "LT-10"
        lFrame.Device.Value("TB.RESET") = "0"
        Assert.True(lFrame.Context.DataModel.TriggerUpDownload("DN1", "", True))
        Assert.Equal("LT-10", lFrame.Device.Value("_MAIN.DEVICE_TAG"))
        ' Both the upload and the download end their online process, each with False, and each
        ' asks for a save.
        Assert.Equal({False, False}, lFrame.Context.OnlineParameters.EndedProcesses)
        Assert.Equal(2, lFrame.Container.SaveRequests.Count)
    End Sub

    <Fact>
    Public Sub AFailingDeviceGivesTheDictionaryErrorText()
        Dim lFrame As TestFrame = StartedFrame()
        lFrame.Device.FailCode = CSimulatedDevice.DEVICE_SPECIFIC
        ' The read call still returns True; the failure shows up on the parameter, in the event's
        ' False flag, and in the untouched persist and data set states.
        Assert.True(lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False))
        Dim lLevel As IGUIParameter = lFrame.Mirror.GetParameter("LEVEL")
        Assert.Equal("The device rejected the request.", lLevel.StateErrorText)
        Assert.True(lLevel.IsDeviceError)
        Assert.Equal(MIDETRA.DTM.GUI.Interface.ParameterState.Invalid, lLevel.State)
        Assert.Equal({"GUI1", False}, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvReadGroupPara).Single())
        Assert.Equal(IRTPersist.RTDataPersistState.dpsPersistent, lFrame.Context.DtmDataState.DataPersistState)
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssUndefined, lFrame.Context.DtmDataState.DataSetState)
        ' The rest of the group is not asked for once a command failed.
        Assert.Equal(1, lFrame.Device.Requests)
    End Sub

    <Fact>
    Public Sub AnOfflineDeviceIsRetriedAndShowsTheCommunicationError()
        Dim lFrame As TestFrame = StartedFrame()
        lFrame.Device.Offline = True
        Assert.True(lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False))
        ' An offline device is asked three times before the read gives up, and the failure is
        ' reported once to the frame.
        Assert.Equal(3, lFrame.Device.Requests)
        Assert.True(lFrame.Mirror.GetParameter("LEVEL").IsCommunicationError)
        Assert.Equal("The transfer was aborted.", lFrame.Mirror.GetParameter("MAX_LEVEL").StateErrorText)
        Assert.Equal({"Communication error while reading parameters." & Environment.NewLine & Environment.NewLine & "Check the connection and try again."}, lFrame.Container.Messages)
    End Sub

    <Fact>
    Public Sub BusyAnswersAreRetriedUpToTheConfiguredCount()
        Dim lFrame As TestFrame = StartedFrame()
        lFrame.Device.BusyAnswers = 3
        ' Three busy answers are absorbed and the value arrives; four are not, and LEVEL then
        ' shows the busy text.
        Assert.True(lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False))
        Assert.Equal(7.5F, ValueOf(lFrame, "LEVEL"))
        lFrame.Device.BusyAnswers = 4
        lFrame.Mirror.ReadGroupParameter("GUI2", "10", "", False)
        Assert.Equal("The device is busy.", lFrame.Mirror.GetParameter("LEVEL").StateErrorText)
    End Sub

    <Fact>
    Public Sub AnActionWithoutValueReadsItsNotRequestedPartFirst()
        Dim lFrame As TestFrame = StartedFrame()
        lFrame.Device.Value("TB.RESET") = "1"
        ' The action costs two requests: the part not requested is read before the write.
        Assert.True(lFrame.Mirror.DoParameterAction("GUI1", lFrame.Mirror.GetParameter("RESET")))
        Assert.Equal(2, lFrame.Device.Requests)
        Assert.Equal({"GUI1", True}, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvWriteParameter).Single())
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.EvStartAdjustCompleted))
    End Sub

    <Fact>
    Public Sub TransfersWithoutCommunicationAreRefused()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        ' Without Attach, a read is refused with the dictionary message; an upload and an unknown
        ' group are refused as well.
        Assert.False(lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False))
        Assert.Equal({"Cannot connect to the device."}, lFrame.Container.Messages)
        Assert.False(lFrame.Context.DataModel.TriggerUpDownload("UP1", "", False))
        Assert.False(lFrame.Mirror.ReadGroupParameter("GUI1", "NO_GROUP", "", False))
    End Sub

    <Fact>
    Public Sub CyclicRefreshRunsUntilItIsStopped()
        Dim lFrame As TestFrame = StartedFrame()
        Assert.True(lFrame.Mirror.CyclicRefreshGroupParameter(20, "GUI1", "10", "", False))
        Dim lWatch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' Polls for at least two refresh events, for at most 5 seconds, so a slow machine does not
        ' hang the test.
        While lFrame.EventsOf(IGUIObserver.GuiManEventType.EvCyclicRefresh).Count < 2 AndAlso lWatch.ElapsedMilliseconds < 5000
            Threading.Thread.Sleep(10)
        End While
        ' Interval 0 stops the refresh; the count is then taken and checked again after 100 ms to
        ' show that no more events arrive, and a second stop returns False.
        Assert.True(lFrame.Mirror.CyclicRefreshGroupParameter(0, "GUI1", "10", "", False))
        Dim lCount As Integer = lFrame.EventsOf(IGUIObserver.GuiManEventType.EvCyclicRefresh).Count
        Threading.Thread.Sleep(100)
        Assert.True(lCount >= 2)
        Assert.Equal(lCount, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvCyclicRefresh).Count)
        Assert.False(lFrame.Mirror.CyclicRefreshGroupParameter(0, "GUI1", "10", "", False))
        Assert.Equal({"GUI1", True, True}, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvCyclicRefresh).First())
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.EvStartCyclicRefresh))
    End Sub

    <Fact>
    Public Sub ARunningGroupReadIsCancelled()
        Dim lFrame As TestFrame = StartedFrame()
        ' The hook runs before each device request and cancels when the second one starts, so that
        ' request is the last and the rest of the group is aborted.
        lFrame.Device.BeforeRequest = Sub(aName As String) If lFrame.Device.Requests = 2 Then lFrame.Mirror.CancelReadWriteParameter("GUI1")
        Assert.True(lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False))
        Assert.Equal(2, lFrame.Device.Requests)
        Assert.Equal("The transfer was aborted.", lFrame.Mirror.GetParameter("UNIT_MODE").StateErrorText)
        Assert.Equal({"GUI1", False}, lFrame.EventsOf(IGUIObserver.GuiManEventType.EvReadGroupPara).Single())
    End Sub

    <Fact>
    Public Sub ARunningUploadIsCancelled()
        Dim lFrame As TestFrame = StartedFrame()
        ' Cancelling on the first request leaves one aeCanceled event and no ended process, and a
        ' second cancel finds nothing running.
        lFrame.Device.BeforeRequest = Sub(aName As String) lFrame.Context.DataModel.CancelUpDownload("UP1")
        Assert.True(lFrame.Context.DataModel.TriggerUpDownload("UP1", "", False))
        Assert.Equal(1, lFrame.Device.Requests)
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.aeCanceled))
        Assert.Empty(lFrame.Context.OnlineParameters.EndedProcesses)
        Assert.False(lFrame.Context.DataModel.CancelUpDownload("UP1"))
        ' Without a GUI observer the cancelled upload still ends with the error message.
        Dim lAlone As New TestFrame()
        lAlone.Attach()
        lAlone.Device.BeforeRequest = Sub(aName As String) lAlone.Context.DataModel.CancelUpDownload("UP1")
        Assert.True(lAlone.Context.DataModel.TriggerUpDownload("UP1", "", False))
        Assert.Equal({"Communication error while reading parameters." & Environment.NewLine & Environment.NewLine & "Check the connection and try again."}, lAlone.Container.Messages)
    End Sub

End Class
