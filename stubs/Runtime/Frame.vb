' Stand-in for the host side: the FDT frame application's container and its communication
' channel onto a simulated Profibus PA device. A frame program, the example or a test creates
' them and hands them to the DTM; they record what the DTM asks of them.
Imports System.Windows.Forms
Imports Jigfdt.Fdt100

Namespace FdtFrame

    ''' <summary>The frame's container: messages, save requests, prints and closed GUIs.</summary>
    Public Class CFdtContainer
        Public ReadOnly Messages As New List(Of String)
        Public ReadOnly SaveRequests As New List(Of String)
        Public ReadOnly PrintRequests As New List(Of String)
        Public ReadOnly ClosedApplications As New List(Of String)
        Public ReadOnly ClosedActiveXControls As New List(Of String)

        ''' <summary>Whether the frame saves when a DTM asks it to.</summary>
        Public Property AcceptSaveRequests() As Boolean = True

        Public Function DisplayMessage(ByVal astrText As String, ByVal astrTitle As String, ByVal aButtons As MessageBoxButtons) As DialogResult
            Messages.Add(astrText)
            Return If(aButtons = MessageBoxButtons.OK, DialogResult.OK, DialogResult.Cancel)
        End Function

        Public Function SaveRequest(ByVal astrSystemTag As String) As Boolean
            SaveRequests.Add(astrSystemTag)
            Return AcceptSaveRequests
        End Function

        Public Sub Print(ByVal astrSystemTag As String, ByVal astrFunctionCall As String)
            PrintRequests.Add(astrFunctionCall)
        End Sub

        Public Sub ApplicationClosed(ByVal astrInvokeId As String)
            ClosedApplications.Add(astrInvokeId)
        End Sub

        Public Function CloseActiveXControl(ByVal astrInvokeId As String) As Boolean
            ClosedActiveXControls.Add(astrInvokeId)
            Return True
        End Function
    End Class

    ''' <summary>A simulated device: parameter values by name, and the faults it can be told to have.</summary>
    Public Class CSimulatedDevice
        Public Const BUSY As Integer = 2
        Public Const NO_CONNECTION As Integer = 4
        Public Const DEVICE_SPECIFIC As Integer = 9

        Private ReadOnly m_Values As New Dictionary(Of String, String)
        Private m_Requests As Integer

        ''' <summary>The device does not answer: every request fails with "no connection".</summary>
        Public Property Offline() As Boolean
        ''' <summary>When not 0, every request fails with this error number.</summary>
        Public Property FailCode() As Integer
        ''' <summary>How many of the next requests are answered "busy".</summary>
        Public Property BusyAnswers() As Integer
        ''' <summary>Called with the parameter name before each request is answered.</summary>
        Public Property BeforeRequest() As Action(Of String)

        Public Property Value(ByVal astrName As String) As String
            Get
                Dim lValue As String = Nothing
                m_Values.TryGetValue(astrName, lValue)
                Return lValue
            End Get
            Set(ByVal aValue As String)
                m_Values(astrName) = aValue
            End Set
        End Property

        Public ReadOnly Property Requests() As Integer
            Get
                Return m_Requests
            End Get
        End Property

        Friend Function Answer(ByVal abWrite As Boolean, ByVal astrName As String, ByRef aValue As String) As Integer
            m_Requests += 1
            If BeforeRequest IsNot Nothing Then BeforeRequest.Invoke(astrName)
            If Offline Then Return NO_CONNECTION
            If BusyAnswers > 0 Then
                BusyAnswers -= 1
                Return BUSY
            End If
            If FailCode <> 0 Then Return FailCode
            If abWrite Then
                m_Values(astrName) = aValue
                Return 0
            End If
            If Not m_Values.ContainsKey(astrName) Then Return DEVICE_SPECIFIC
            aValue = m_Values(astrName)
            Return 0
        End Function
    End Class

    ''' <summary>The frame's communication channel to the simulated device.</summary>
    Public Class CFdtChannel
        Implements IFdtCommunication

        Private ReadOnly m_Device As CSimulatedDevice
        Private ReadOnly m_BusCategories() As String

        Public Sub New(ByVal aDevice As CSimulatedDevice, ByVal ParamArray astrBusCategories() As String)
            m_Device = aDevice
            m_BusCategories = astrBusCategories
        End Sub

        Public Function GetSupportedProtocols() As String Implements IFdtCommunication.GetSupportedProtocols
            Dim lDocument As New XmlDocument
            Dim lRoot As XmlElement = lDocument.CreateElement("Protocols")
            lDocument.AppendChild(lRoot)
            For Each lCategory As String In m_BusCategories
                Dim lProtocol As XmlElement = lDocument.CreateElement("Protocol")
                lProtocol.SetAttribute("busCategory", lCategory)
                lRoot.AppendChild(lProtocol)
            Next
            Return lDocument.OuterXml
        End Function

        Public Function TransactionRequest(ByVal abWrite As Boolean, ByVal astrParameter As String, ByRef aValue As String) As Integer Implements IFdtCommunication.TransactionRequest
            Return m_Device.Answer(abWrite, astrParameter, aValue)
        End Function
    End Class

End Namespace
