Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

Public Class PersistTests

    <Fact>
    Public Sub InstanceDataIsWrittenToTheBagAndReadBack()
        Dim lFrame As New TestFrame()
        Dim lModel As IRTDataModel = lFrame.Context.DataModel
        ' Channels are kept by the data model and persisted under "Channels.*" in the bag.
        lFrame.Model.Channels("PV") = "LEVEL"
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceTag) = "LT-101"
        Dim lBag As New CRTPropertyBag
        ' Properties are named "block.PARAMETER"; ALARMS, never set here, is still written with 5
        ' stored as a Long.
        lFrame.Context.DtmDataState.SaveToPropBag(lBag)
        Assert.Equal("LT-101", lBag.ReadProperty("_MAIN.DEVICE_TAG", Nothing))
        Assert.Equal(5L, lBag.ReadProperty("TB.ALARMS", Nothing))
        Assert.Equal(1, lBag.ReadProperty("Channels.Count", Nothing))

        Dim lLoaded As New TestFrame()
        ' Loading into a fresh frame restores both tag and channel, leaves the state
        ' LocalBusModification and reports DEVICE_TAG as coming from source DT.
        lLoaded.Context.DtmDataState.LoadFromPropBag(lBag)
        Assert.Equal("LT-101", lLoaded.Context.DataModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceTag))
        Assert.Equal("LEVEL", lLoaded.Model.Channels("PV"))
        Assert.Equal(DataSourceStates.LocalBusModification, lLoaded.Server.DataState.DataSourceState)
        Assert.Equal(MIDETRA.DTM.GUI.Interface.ParameterSource.DT, lLoaded.Mirror.GetParameter("DEVICE_TAG").Source)
    End Sub

    <Fact>
    Public Sub NonPersistentParametersAreNeitherWrittenNorRead()
        Dim lFrame As New TestFrame()
        Dim lBag As New CRTPropertyBag
        lFrame.Persist.WriteToPropBag(lBag)
        Assert.DoesNotContain("TB.RESET", lBag.PropertyNames)
        ' Even a value for RESET put into the bag by hand is ignored on reading, so the parameter
        ' keeps Nothing.
        lBag.WriteProperty("TB.RESET", 1, Nothing)
        lFrame.Persist.ReadFromPropBag(lBag)
        Assert.Null(CType(lFrame.Mirror.GetParameter("RESET"), IRTParameter).Value)
    End Sub

    <Fact>
    Public Sub AMissingPropertyIsTracedAndItsBlockNotCounted()
        Dim lFrame As New TestFrame()
        Dim lMirror As CDtmMirror = lFrame.Model.DtmMirror
        Dim lBag As New CRTPropertyBag
        ' For this model, writing reports 2.
        Assert.Equal(2, lMirror.WriteToPropBag(lBag))
        ' A block counts only when every tag was restored, so TB with its non-persistent RESET never does.
        Assert.Equal(1, lMirror.ReadFromPropBag(lBag))
        Dim lPartial As New CRTPropertyBag
        ' The copy has every property except _MAIN.DEVICE_TAG, so _MAIN is incomplete and no block
        ' counts.
        For Each lName As String In lBag.PropertyNames.Where(Function(n) n <> "_MAIN.DEVICE_TAG")
            lPartial.WriteProperty(lName, lBag.ReadProperty(lName, Nothing), Nothing)
        Next
        Assert.Equal(0, lMirror.ReadFromPropBag(lPartial))
        Assert.Contains(lFrame.Messages, Function(m) m = "Error [Datamodel] Error reading parameter: Parameter _MAIN.DEVICE_TAG not found")
        ' Only the missing name is traced; the other _MAIN properties in the copy are still found.
        Assert.DoesNotContain(lFrame.Messages, Function(m) m.Contains("Parameter _MAIN.DEVICE_ADDRESS not found"))
    End Sub

End Class
