Imports ExampleDtm
Imports FdtFrame
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' The tests drive a TestFrame through attaching and releasing the frame's channel, and read the
''' results from the communicator, the GUI events recorded by the frame and the traced messages.
''' </summary>
Public Class CommunicationTests

    ''' <summary>
    ''' This data model always reports its communication parameters as modified, so that a test can
    ''' check that Attach is refused in that state.
    ''' </summary>
    Private Class ModifiedParametersModel
        Inherits CDtmDataModel

        Public Sub New(ByVal aContext As CRTContext)
            MyBase.New(aContext)
        End Sub

        Public Overrides Function IsCommunicationParameterModified() As Boolean
            Return True
        End Function
    End Class

    <Fact>
    Public Sub AttachReleaseAndAttachAgain()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        Assert.True(lFrame.Attach())
        Assert.NotNull(lFrame.Context.Communicator.ProtocolObject)
        ' Two retries and stop-on-error are the expected settings after an attach. The last test
        ' shows that the retry count is looked up as COMM_ERR_RETRIES in the _SDC_ table of the
        ' data model.
        Assert.Equal(2, lFrame.Context.Communicator.CommunicationErrorRetries)
        Assert.Equal(CRTCommunicator.RTCommunicationErrorBehavior.eSTOP_ON_ERROR, lFrame.Context.Communicator.ErrorBehavior)
        Assert.False(lFrame.Attach())
        Assert.True(lFrame.Dtm.ReleaseCommunication())
        Assert.Null(lFrame.Context.Communicator.FdtCommunication)
        Assert.True(lFrame.Attach())
        Dim lSet As List(Of Object()) = lFrame.EventsOf(IGUIObserver.GuiManEventType.eCommunicationSet)
        Assert.Equal({True, False, True}, lSet.Select(Function(a) CBool(a(0))))
    End Sub

    <Fact>
    Public Sub AFrameWithoutAMatchingBusCategoryIsRefused()
        Dim lFrame As New TestFrame()
        ' The channel is built with a protocol id the DTM does not support. The refusal is traced
        ' and leaves no FdtCommunication behind, and the ordinary Attach afterwards still
        ' succeeds, so the failed attempt must not leave partial state.
        Assert.False(lFrame.Dtm.SetCommunication(New CFdtChannel(lFrame.Device, "036D1691-387B-11D4-86E1-00E0987270B9")))
        Assert.Contains("Error [Runtime] The frame offers no protocol this DTM supports.", lFrame.Messages)
        Assert.Null(lFrame.Context.Communicator.FdtCommunication)
        Assert.True(lFrame.Attach())
    End Sub

    <Fact>
    Public Sub AttachIsRefusedWhileCommunicationParametersAreModified()
        ' The factory argument swaps in the data model above, and the constructor gets the frame's
        ' context.
        Dim lFrame As New TestFrame(aModel:=Function(c) New ModifiedParametersModel(c))
        Assert.False(lFrame.Attach())
        Assert.Contains("Error [Runtime] Communication cannot be set while communication parameters are modified.", lFrame.Messages)
    End Sub

    <Fact>
    Public Sub AnAbortIsReportedUntilTheCommunicatorIsIdle()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        lFrame.Attach()
        ' Three eCommunicationAborted events are expected. The flag stays True for the abort
        ' itself and for the state event raised while still attached, and turns False only at the
        ' state event after the release.
        lFrame.Dtm.OnAbort("ref")
        lFrame.Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.eCommunicationState)
        lFrame.Dtm.ReleaseCommunication()
        lFrame.Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.eCommunicationState)
        Dim lAborted As List(Of Object()) = lFrame.EventsOf(IGUIObserver.GuiManEventType.eCommunicationAborted)
        Assert.Equal({True, True, False}, lAborted.Select(Function(a) CBool(a(0))))
    End Sub

    <Fact>
    Public Sub MissingSdcSettingsAreLoggedAndCommunicationStillWorks()
        ' A fresh folder under the temp path keeps this test's copy of the data model apart from
        ' the shared one in the build output.
        Dim lAppPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "dtm-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(lAppPath, "Forms"))
        Dim lModel As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Forms", "DTMDataModel.xml"))
        ' Renaming the _SDC_ table makes every setting lookup in it fail while leaving the rest of
        ' the model intact.
        IO.File.WriteAllText(IO.Path.Combine(lAppPath, "Forms", "DTMDataModel.xml"), lModel.Replace("<Table name=""_SDC_"">", "<Table name=""_UNUSED_"">"))
        Dim lFrame As New TestFrame(astrAppPath:=lAppPath)
        lFrame.Device.BusyAnswers = 1
        ' The attach must still succeed even though the COMM_ERR_RETRIES lookup fails and is
        ' traced.
        Assert.True(lFrame.Attach())
        Assert.Contains("Error [Runtime] Cannot get setting COMM_ERR_RETRIES from table _SDC_.", lFrame.Messages)
        ' The DEVICE_BUSY_RETRIES error only appears once a read is made. After the device is set
        ' to give one busy answer, the read of group 10 is expected to leave LEVEL with the busy
        ' error text.
        lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False)
        Assert.Contains("Error [Runtime] Cannot get setting DEVICE_BUSY_RETRIES from table _SDC_.", lFrame.Messages)
        Assert.Equal("The device is busy.", lFrame.Mirror.GetParameter("LEVEL").StateErrorText)
        IO.Directory.Delete(lAppPath, True)
    End Sub

End Class
