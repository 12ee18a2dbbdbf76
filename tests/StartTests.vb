Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime

Public Class StartTests

    <Fact>
    Public Sub CreateAndInitBuildTheModelFromTheDataModelFile()
        Dim lFrame As New TestFrame()
        Dim lList As IRTParameterList = lFrame.Context.DataModel.GetParameterList(Nothing)
        Dim lNames As New List(Of String)
        Dim lParameter As IRTParameter = lList.First()
        While lParameter IsNot Nothing
            lNames.Add(lParameter.FullName)
            lParameter = lList.NextOf(lParameter)
        End While
        Assert.Equal({"DEVICE_ADDRESS", "DEVICE_TAG", "API", "BMCP", "LEVEL", "MAX_LEVEL", "UNIT_MODE", "ALARMS", "RESET"}, lNames)
        Assert.Equal("Maximum level", lList.Lookup("/TB.MAX_LEVEL").Label)
        Assert.Contains("IMPORTANT [Runtime] 0 channels created.", lFrame.Messages)
    End Sub

End Class
