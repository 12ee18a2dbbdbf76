Imports System.Windows.Forms
Imports ExampleDtm
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime

Public Class StartTests

    ''' <summary>A data model that refuses BMCP frames and maps the configuration key to an unknown parameter.</summary>
    Private Class RefusingModel
        Inherits CDtmDataModel

        Public Sub New(ByVal aContext As CRTContext)
            MyBase.New(aContext)
        End Sub

        ''' <summary>
        ''' The configuration key is mapped to a name the parameter list lacks, so reading it gives
        ''' Nothing and writing it has no effect.
        ''' </summary>
        Protected Overrides Function DeviceDataKeyToParamName(ByVal aKey As IRTDataModel.RTDeviceDataKey) As String
            If aKey = IRTDataModel.RTDeviceDataKey.DtmSystemConfigurationParameter Then Return "_MAIN.NOT_THERE"
            Return MyBase.DeviceDataKeyToParamName(aKey)
        End Function

        ''' <summary>
        ''' Returning False here makes the DeviceData setter for DtmBmcpFrame throw an
        ''' ApplicationException.
        ''' </summary>
        Protected Overrides Function UpdateBMCPFromFrame(ByVal aBmcpPar As IRTParameter, ByVal aNewValue As String) As Boolean
            Return False
        End Function
    End Class

    <Fact>
    Public Sub CreateAndInitBuildTheModelFromTheDataModelFile()
        Dim lFrame As New TestFrame()
        Dim lList As IRTParameterList = lFrame.Context.DataModel.GetParameterList(Nothing)
        Dim lNames As New List(Of String)
        Dim lParameter As IRTParameter = lList.First()
        ' The list is walked with First and NextOf until Nothing; the names come in their data
        ' model order, without block prefixes.
        While lParameter IsNot Nothing
            lNames.Add(lParameter.FullName)
            lParameter = lList.NextOf(lParameter)
        End While
        Assert.Equal({"DEVICE_ADDRESS", "DEVICE_TAG", "API", "BMCP", "LEVEL", "MAX_LEVEL", "UNIT_MODE", "ALARMS", "RESET"}, lNames)
        ' Lookup accepts a leading "/" and the "TB." block prefix; an unknown name gives Nothing.
        Assert.Equal("Maximum level", lList.Lookup("/TB.MAX_LEVEL").Label)
        Assert.Null(lList.Lookup("NOT_THERE"))
        Assert.Contains("IMPORTANT [Runtime] 0 channels created.", lFrame.Messages)
    End Sub

    <Fact>
    Public Sub DeviceDataReadsAndWritesTheMainParameters()
        Dim lModel As IRTDataModel = New TestFrame().Context.DataModel
        ' Device address 126 is the model's value before anything is set.
        Assert.Equal(126, lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress))
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress) = 12
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceTag) = "LT-101"
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmBmcpFrame) = "0A0B"
        Assert.Equal(12, lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceAddress))
        Assert.Equal("LT-101", lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DeviceTag))
        Assert.Equal("0A0B", lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmBmcpFrame))
        Assert.Null(lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmSystemConfigurationParameter))
    End Sub

    <Fact>
    Public Sub DeviceDataOfAnUnknownParameterIsNothingAndARefusedBmcpThrows()
        Dim lModel As IRTDataModel = New TestFrame(aModel:=Function(c) New RefusingModel(c)).Context.DataModel
        Assert.Null(lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmSystemConfigurationParameter))
        ' A set on the unknown parameter is silently dropped, with no exception.
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmSystemConfigurationParameter) = "x"
        Assert.Throws(Of ApplicationException)(Sub() lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmBmcpFrame) = "0A0B")
        ' After the refused frame, BMCP still reads "".
        Assert.Equal("", lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmBmcpFrame))
    End Sub

    <Fact>
    Public Sub BmcpIsUnmappedForABusCategoryOtherThanProfibusPa()
        ' Any bus category other than the frame's Profibus PA constant leaves BMCP unmapped, so a
        ' set is ignored and the read gives Nothing.
        Dim lModel As IRTDataModel = New TestFrame(astrBusCategory:="036D1497-387B-11D4-86E1-00E0987270B9").Context.DataModel
        lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmBmcpFrame) = "0A0B"
        Assert.Null(lModel.DeviceData(IRTDataModel.RTDeviceDataKey.DtmBmcpFrame))
    End Sub

    <Fact>
    Public Sub DtmPropertiesComeFromTheDtmAssembly()
        Dim lModel As IRTDataModel = New TestFrame().Context.DataModel
        Assert.Equal("Example PA Level DTM", lModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.Name))
        Assert.Equal("Example Devices", lModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.Vendor))
        Assert.Equal("1.2.0.0", lModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.Version))
        ' The Date property is the date part of the DTM assembly file's last write time.
        Assert.Equal(IO.File.GetLastWriteTime(GetType(CExampleDtm).Assembly.Location).Date, lModel.DtmProperty(IRTDataModel.RTDtmPropertyKey.Date))
    End Sub

    <Fact>
    Public Sub DictionaryTextsReachTheRuntimeThroughTheTranslator()
        Dim lFrame As New TestFrame()
        Dim lTranslator As New CDtmTranslator(lFrame.Model.DtmDataServer)
        Dim lText As String = "default"
        ' GetTextEntry writes the text through its ByRef argument on success and leaves it
        ' unchanged when the key is missing.
        Assert.True(lTranslator.GetTextEntry("Messages", "cannot_con_to_dev", Nothing, lText))
        Assert.Equal("Cannot connect to the device.", lText)
        Assert.False(lTranslator.GetTextEntry("Messages", "no_such_text", "tooltip", lText))
        Assert.Equal("Cannot connect to the device.", lText)
        Assert.Equal("Cannot connect to the device.", lFrame.Context.GetRuntimeDictionaryMessage("cannot_con_to_dev"))
        ' With no dictionary entry, the runtime message falls back to the key itself.
        Assert.Equal("no_such_text", lFrame.Context.GetRuntimeDictionaryMessage("no_such_text"))
    End Sub

    <Fact>
    Public Sub ConfigurationValuesComeFromTheConfigFileOrTheDefault()
        Dim lFrame As New TestFrame()
        Dim lEnvironment As CDtmAppEnvironment = CType(lFrame.Model.DtmMirror.Environment, CDtmAppEnvironment)
        ' A key in the configuration file returns its text, "4", instead of the Integer default; a
        ' missing key returns the default as given.
        Assert.Equal("4", lEnvironment.GetConfigValue("FDT.AutoSaveRequest", 0))
        Assert.Equal(60, lEnvironment.GetConfigValue("FDT.CommunicationTimeout", 60))
        Assert.Equal("ExampleDtm", lEnvironment.MainAssemblyName)
    End Sub

    <Fact>
    Public Sub MessagesGoThroughTheFrameOrAreLoggedWithoutAContainer()
        Dim lFrame As New TestFrame()
        ' With a container, messages go to the frame and return OK.
        Assert.Equal(DialogResult.OK, lFrame.Mirror.Environment.DisplayMessage("Shown"))
        Assert.Equal({"Shown"}, lFrame.Container.Messages)
        ' The frame made without a container returns None and logs the message as an error
        ' instead.
        Dim lAlone As New TestFrame(False)
        Assert.Equal(DialogResult.None, lAlone.Mirror.Environment.DisplayMessage("Logged"))
        Assert.Contains("Error [Runtime] Logged", lAlone.Messages)
        ' A ModuleDefinedInfo report is traced as a Datamodel diagnostic.
        lFrame.Model.DtmMirror.Environment.EventLog.Report(New ICS.Libraries.EventLog.CEventMessage(ICS.Libraries.EventLog.EventLogLevel.ModuleDefinedInfo, "Scaled"))
        Assert.Contains("Diagnostic [Datamodel] Scaled", lFrame.Messages)
    End Sub

    <Fact>
    Public Sub DtmVariablesAreWrittenAndReadAsDisplayStrings()
        Dim lFrame As New TestFrame()
        Dim lParameter As IRTParameter = lFrame.Context.DataModel.GetParameterList(Nothing).Lookup("TB.MAX_LEVEL")
        Dim lDocument As New Xml.XmlDocument
        lDocument.LoadXml("<fdt:Variable xmlns:fdt=""urn:dtm:variable""/>")
        ' The variable gets a child element whose first child is Display, holding the value as
        ' text in its "string" attribute.
        Assert.True(lParameter.WriteToDtmVariable(lDocument.DocumentElement))
        Dim lDisplay As Xml.XmlElement = CType(lDocument.DocumentElement.FirstChild.FirstChild, Xml.XmlElement)
        Assert.Equal("Display", lDisplay.LocalName)
        Assert.Equal("10", lDisplay.GetAttribute("string"))
        lDisplay.SetAttribute("string", "12.5")
        ' A valid display string is parsed into a Single and puts the persist state into
        ' dpsLoading.
        Assert.True(lParameter.ReadFromDtmVariable(lDocument.DocumentElement))
        Assert.Equal(12.5F, lParameter.Value)
        Assert.Equal(IRTPersist.RTDataPersistState.dpsLoading, lFrame.Context.DtmDataState.DataPersistState)
        lDisplay.SetAttribute("string", "two")
        ' Text that cannot be cast raises CRTXmlException wrapping the InvalidCastException, and
        ' the earlier value 12.5 is kept.
        Dim lError As Exception = Assert.Throws(Of CRTXmlHelpers.CRTXmlException)(Function() lParameter.ReadFromDtmVariable(lDocument.DocumentElement))
        Assert.IsType(Of InvalidCastException)(lError.InnerException)
        Assert.Equal(12.5F, lParameter.Value)
        lDisplay.SetAttribute("string", "INF")
        Assert.True(lParameter.ReadFromDtmVariable(lDocument.DocumentElement))
        Assert.Equal(Single.PositiveInfinity, lParameter.Value)
        ' An empty variable with no Display child cannot be read and throws.
        lDocument.LoadXml("<fdt:Variable xmlns:fdt=""urn:dtm:variable""/>")
        Assert.Throws(Of CRTXmlHelpers.CRTXmlException)(Function() lParameter.ReadFromDtmVariable(lDocument.DocumentElement))
    End Sub

End Class
