Imports ExampleDtm
Imports FdtFrame
Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>Plays the frame for a test: the example DTM started on its data model, a device and a GUI.</summary>
Friend Class TestFrame
    Public Const PROFIBUS_PA As String = "036D1499-387B-11D4-86E1-00E0987270B9"

    Public ReadOnly Container As New CFdtContainer
    Public ReadOnly Device As New CSimulatedDevice
    Public ReadOnly Context As CDtmContext
    Public ReadOnly Dtm As CExampleDtm
    Public ReadOnly Gui As New IGUIObserver("GUI1")

    ''' <param name="aModel">Creates the DTM's data model; the example's own when Nothing.</param>
    ''' <param name="astrAppPath">The DTM's folder (forms and configuration); the test's output when Nothing.</param>
    Public Sub New(Optional ByVal abWithContainer As Boolean = True, Optional ByVal astrBusCategory As String = PROFIBUS_PA, _
                   Optional ByVal aModel As Func(Of CRTContext, CDtmDataModel) = Nothing, Optional ByVal astrAppPath As String = Nothing)
        Dim lAppPath As String = If(astrAppPath, AppDomain.CurrentDomain.BaseDirectory)
        Context = New CDtmContext(lAppPath, New CRTDeviceInfo("PA Level Transmitter", "Imagined level transmitter", astrBusCategory), _
                                  If(abWithContainer, Container, Nothing), "LT-101", 1033)
        Dtm = If(aModel Is Nothing, New CExampleDtm(Context, lAppPath), New ModelDtm(Context, lAppPath, aModel))
        Dtm.Create()
        Persist.CreateDataModel(New CRTDtmInit("0x0042", "0x7A01", "PA", "1.0", astrBusCategory))
    End Sub

    ''' <summary>The example DTM with a data model of the test's own.</summary>
    Private Class ModelDtm
        Inherits CExampleDtm

        Private ReadOnly m_Model As Func(Of CRTContext, CDtmDataModel)

        Public Sub New(ByVal aContext As CDtmContext, ByVal astrPath As String, ByVal aModel As Func(Of CRTContext, CDtmDataModel))
            MyBase.New(aContext, astrPath)
            m_Model = aModel
        End Sub

        Protected Overrides Function CreateDataModel(ByVal aRtContext As CRTContext) As CDtmDataModel
            Return m_Model(aRtContext)
        End Function
    End Class

    Public ReadOnly Property Model() As CDtmDataModel
        Get
            Return CType(Context.DataModel, CDtmDataModel)
        End Get
    End Property

    Public ReadOnly Property Persist() As IRTPersist
        Get
            Return CType(Context.DataModel, IRTPersist)
        End Get
    End Property

    Public ReadOnly Property Server() As IGUIDataServer
        Get
            Return Dtm.DataServer
        End Get
    End Property

    Public ReadOnly Property Mirror() As IGUIMirror
        Get
            Return Server.Mirror
        End Get
    End Property

    Public ReadOnly Property Messages() As List(Of String)
        Get
            Return Context.Tracer.TraceService.Messages
        End Get
    End Property

    ''' <summary>Activates the document (the GUI observer is set) and registers the GUI.</summary>
    Public Sub ActivateWithGui()
        Dtm.DtmEvent(CRTDtmInterface.RTDtmEventType.eFdtStateChanged, CRTDtmInterface.RTDtmFdtState.eDocumentActivated)
        Server.RegisterGuiObserver(MIDETRA.DTM.Model.DataModel.eControlingContext.GuiObserver, Gui)
    End Sub

    ''' <summary>Attaches the frame's communication onto the device, offering Profibus PA.</summary>
    Public Function Attach() As Boolean
        Return Dtm.SetCommunication(New CFdtChannel(Device, PROFIBUS_PA))
    End Function

    Public Function EventsOf(ByVal aType As IGUIObserver.GuiManEventType) As List(Of Object())
        Return Gui.Events.Where(Function(e) e.Key = aType).Select(Function(e) e.Value).ToList()
    End Function
End Class
