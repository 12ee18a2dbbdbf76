Imports ExampleDtm
Imports FdtFrame
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

Public Class CommunicationTests

    Private Class ModifiedParametersDtm
        Inherits CExampleDtm

        Public Sub New(ByVal aContext As CDtmContext)
            MyBase.New(aContext, AppDomain.CurrentDomain.BaseDirectory)
        End Sub

        Protected Overrides Function CreateDataModel(ByVal aRtContext As CRTContext) As CDtmDataModel
            Return New ModifiedParametersModel(aRtContext)
        End Function
    End Class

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
        Assert.False(lFrame.Dtm.SetCommunication(New CFdtChannel(lFrame.Device, "036D1691-387B-11D4-86E1-00E0987270B9")))
        Assert.Contains("Error [Runtime] The frame offers no protocol this DTM supports.", lFrame.Messages)
        Assert.Null(lFrame.Context.Communicator.FdtCommunication)
        Assert.True(lFrame.Attach())
    End Sub

    <Fact>
    Public Sub AttachIsRefusedWhileCommunicationParametersAreModified()
        Dim lContext As New CDtmContext(AppDomain.CurrentDomain.BaseDirectory, New CRTDeviceInfo("PA", "PA", TestFrame.PROFIBUS_PA), Nothing, "LT-1", 1033)
        Dim lDtm As New ModifiedParametersDtm(lContext)
        lDtm.Create()
        CType(lContext.DataModel, IRTPersist).CreateDataModel(New CRTDtmInit("1", "2", "3", "1.0", TestFrame.PROFIBUS_PA))
        Assert.False(lDtm.SetCommunication(New CFdtChannel(New CSimulatedDevice, TestFrame.PROFIBUS_PA)))
        Assert.Contains("Error [Runtime] Communication cannot be set while communication parameters are modified.", lContext.Tracer.TraceService.Messages)
    End Sub

    <Fact>
    Public Sub AnAbortIsReportedUntilTheCommunicatorIsIdle()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        lFrame.Attach()
        lFrame.Dtm.OnAbort("ref")
        lFrame.Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.eCommunicationState)
        lFrame.Dtm.ReleaseCommunication()
        lFrame.Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.eCommunicationState)
        Dim lAborted As List(Of Object()) = lFrame.EventsOf(IGUIObserver.GuiManEventType.eCommunicationAborted)
        Assert.Equal({True, True, False}, lAborted.Select(Function(a) CBool(a(0))))
    End Sub

    <Fact>
    Public Sub MissingSdcSettingsAreLoggedAndCommunicationStillWorks()
        Dim lAppPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "dtm-" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(IO.Path.Combine(lAppPath, "Forms"))
        Dim lModel As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Forms", "DTMDataModel.xml"))
        IO.File.WriteAllText(IO.Path.Combine(lAppPath, "Forms", "DTMDataModel.xml"), lModel.Replace("<Table name=""_SDC_"">", "<Table name=""_UNUSED_"">"))
        Dim lContext As New CDtmContext(lAppPath, New CRTDeviceInfo("PA", "PA", TestFrame.PROFIBUS_PA), Nothing, "LT-1", 1033)
        Dim lDtm As New CExampleDtm(lContext, lAppPath)
        lDtm.Create()
        CType(lContext.DataModel, IRTPersist).CreateDataModel(New CRTDtmInit("1", "2", "3", "1.0", TestFrame.PROFIBUS_PA))
        Dim lDevice As New CSimulatedDevice
        lDevice.Value("TB.LEVEL") = "3"
        lDevice.BusyAnswers = 1
        Assert.True(lDtm.SetCommunication(New CFdtChannel(lDevice, TestFrame.PROFIBUS_PA)))
        Assert.Contains("Error [Runtime] Cannot get setting COMM_ERR_RETRIES from table _SDC_.", lContext.Tracer.TraceService.Messages)
        lDtm.DataServer.Mirror.ReadGroupParameter("GUI1", "10", "", False)
        Assert.Contains("Error [Runtime] Cannot get setting DEVICE_BUSY_RETRIES from table _SDC_.", lContext.Tracer.TraceService.Messages)
        Assert.Equal("The device is busy.", lDtm.DataServer.Mirror.GetParameter("LEVEL").StateErrorText)
        IO.Directory.Delete(lAppPath, True)
    End Sub

End Class
