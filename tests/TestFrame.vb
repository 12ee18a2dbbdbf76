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

    Public Sub New(Optional ByVal abWithContainer As Boolean = True)
        Dim lAppPath As String = AppDomain.CurrentDomain.BaseDirectory
        Context = New CDtmContext(lAppPath, New CRTDeviceInfo("PA Level Transmitter", "Imagined level transmitter", PROFIBUS_PA), _
                                  If(abWithContainer, Container, Nothing), "LT-101", 1033)
        Dtm = New CExampleDtm(Context, lAppPath)
        Dtm.Create()
        Persist.CreateDataModel(New CRTDtmInit("0x0042", "0x7A01", "PA", "1.0", PROFIBUS_PA))
    End Sub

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
