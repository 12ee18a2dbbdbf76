Imports ExampleDtm
Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' The tests read DTM functions through the function manager of a TestFrame's context, using
''' function calls parsed from FunctionCall XML.
''' </summary>
Public Class FunctionTests

    ''' <summary>
    ''' Function 10 is the printable function with a control, and function 11 is neither printable
    ''' nor has a control, both in the Engineering phase.
    ''' </summary>
    Private Const MEASUREMENT As String = "<FunctionCall functionId=""10"" operationPhase=""Engineering""/>"
    Private Const DIAGNOSIS As String = "<FunctionCall functionId=""11"" operationPhase=""Engineering""/>"

    ''' <summary>
    ''' The helper ignores the Boolean that ReadXML returns.
    ''' </summary>
    Private Shared Function CallOf(ByVal aFrame As TestFrame, ByVal astrXml As String) As CRTFunctionCall
        Dim lCall As New CRTFunctionCall
        lCall.ReadXML(astrXml, aFrame.Context)
        Return lCall
    End Function

    ''' <summary>
    ''' The helper first prints group "10" under the measurement function, with or without its child
    ''' groups, and asserts that the print was accepted. Only then does it fetch the documentation
    ''' for that same call.
    ''' </summary>
    Private Shared Function Documentation(ByVal aFrame As TestFrame, ByVal abChildren As Boolean) As XmlDocument
        Assert.True(aFrame.Mirror.PrintGroupParameter(MEASUREMENT, "10", abChildren))
        Dim lDocument As New XmlDocument
        lDocument.LoadXml(aFrame.Context.FunctionMan.GetDocumentationXML(CallOf(aFrame, MEASUREMENT)))
        Return lDocument
    End Function

    ''' <summary>
    ''' local-name() matches elements and attributes whatever their namespace, which matters because
    ''' the group names are namespaced attributes. The names come back in document order, so each
    ''' group's name comes before its children's.
    ''' </summary>
    Private Shared Function Names(ByVal aDocument As XmlDocument) As List(Of String)
        Return aDocument.SelectNodes("//*[local-name()='Group' or local-name()='Variable']/@*[local-name()='name']").Cast(Of XmlAttribute).Select(Function(a) a.Value).ToList()
    End Function

    <Fact>
    Public Sub APrintedGroupIsDocumentedWithItsChildren()
        Dim lFrame As New TestFrame()
        Dim lDocument As XmlDocument = Documentation(lFrame, True)
        Assert.Equal({MEASUREMENT}, lFrame.Container.PrintRequests)
        ' In the expected order, the child group's label has two ">" marks and its variables
        ' follow it. "--- Limits ---" is listed among the variables of the first group.
        Assert.Equal({"> Measurement", "Level", "--- Limits ---", "Maximum level", "Unit", "> > Diagnosis", "Alarms", "Reset"}, Names(lDocument))
        Dim lAlarms As XmlElement = CType(lDocument.SelectSingleNode("//*[@*[local-name()='name']='Alarms']"), XmlElement)
        ' The display text of Alarms is expected to list each option with its checked state.
        Assert.Equal("[x] High, [ ] Low, [ ] Fault", lAlarms.GetAttribute("display", lAlarms.NamespaceURI))
        Dim lMax As XmlElement = CType(lDocument.SelectSingleNode("//*[@*[local-name()='name']='Maximum level']"), XmlElement)
        Assert.Equal("10", lMax.GetAttribute("display", lMax.NamespaceURI))
        ' Besides its display value, the Maximum level variable is expected to carry the
        ' enumerator entry "m" and the NumberData bounds "0" and "20".
        Assert.Equal("m", lMax.SelectSingleNode(".//*[local-name()='EnumeratorEntry']/@*[local-name()='name']").Value)
        Dim lBounds As IEnumerable(Of String) = lMax.SelectNodes(".//*[local-name()='NumberData']/@*[local-name()='number']").Cast(Of XmlAttribute).Select(Function(a) a.Value)
        Assert.Equal({"0", "20"}, lBounds)
    End Sub

    <Fact>
    Public Sub APrintedGroupWithoutChildrenLeavesThemOut()
        ' Without children, the expected list ends before the "> > Diagnosis" group.
        Assert.Equal({"> Measurement", "Level", "--- Limits ---", "Maximum level", "Unit"}, Names(Documentation(New TestFrame(), False)))
    End Sub

    <Fact>
    Public Sub AFunctionThatIsNotPrintableGivesAnEmptyDocument()
        Dim lFrame As New TestFrame()
        ' For the non-printable function 11, an empty string is expected rather than a document
        ' with an empty root.
        Assert.Equal("", lFrame.Context.FunctionMan.GetDocumentationXML(CallOf(lFrame, DIAGNOSIS)))
        Assert.False(lFrame.Mirror.IsFunctionPrintable(DIAGNOSIS))
        Assert.True(lFrame.Mirror.IsFunctionPrintable(MEASUREMENT))
    End Sub

    <Fact>
    Public Sub FunctionsAndTheirGuis()
        Dim lFrame As New TestFrame()
        Dim lFunctions As New XmlDocument
        lFunctions.LoadXml(lFrame.Context.FunctionMan.GetFunctionsXML(CRTOperationPhase.RTDtmOperationPhase.Engineering))
        Assert.Equal({"10", "11"}, lFunctions.SelectNodes("/DTMFunctions/Function/@id").Cast(Of XmlAttribute).Select(Function(a) a.Value))
        Assert.Equal(GetType(CExampleControl), lFrame.Context.FunctionMan.GetActiveXControl(CallOf(lFrame, MEASUREMENT)))
        Assert.Null(lFrame.Context.FunctionMan.GetActiveXControl(CallOf(lFrame, DIAGNOSIS)))
        Assert.True(lFrame.Mirror.IsValidActiveXFunctionCall(MEASUREMENT))
        Assert.False(lFrame.Mirror.IsValidActiveXFunctionCall(DIAGNOSIS))
        Assert.False(lFrame.Mirror.IsValidActiveXFunctionCall("no call"))
    End Sub

End Class
