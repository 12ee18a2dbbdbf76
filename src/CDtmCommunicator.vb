' Adapts a runtime communicator to the GUI remoting communicator interface, so the GUI reads
' connection and busy status without touching runtime types. Each property reads the wrapped
' communicator on every call and passes the value through a shared mapping function, so nothing is
' cached here.
Option Explicit On
Option Strict On
Imports MIDETRA.DTM.FDT.Runtime
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class CDtmCommunicator
	Implements GUI.Interface.Remoting.IGUICommunicator

	''' <summary>
	''' Runtime communicator from the constructor; every property dereferences it, so it must be set
	''' before any member is read.
	''' </summary>
	Private m_Communicator As CRTCommunicator

	Sub New(ByVal aCommunicator As CRTCommunicator)
		m_Communicator = aCommunicator
	End Sub

	Public ReadOnly Property IsFdtCommunication() As Boolean Implements GUI.Interface.Remoting.IGUICommunicator.IsFdtCommunication
		Get
			' True whenever the runtime exposes an FDT communication object, whatever the current
			' connection state.
			Return Not (m_Communicator.FdtCommunication Is Nothing)
		End Get
	End Property

	''' <summary>
	''' The runtime has no aborted flag, so the caller supplies it; it only affects the disconnected
	''' case.
	''' </summary>
	Public ReadOnly Property CommState(ByVal abAborted As Boolean) As GUI.Interface.Remoting.ConnectionStates Implements GUI.Interface.Remoting.IGUICommunicator.CommState
		Get
			Return FDTConnectionToGUIConnection(m_Communicator.CommState, abAborted)
		End Get
	End Property

	Private Shared Function FDTConnectionToGUIConnection(ByVal aCommState As CRTCommunicator.RTCommunicatorCommState, ByVal aAborted As Boolean) As GUI.Interface.Remoting.ConnectionStates
		Select Case aCommState
			Case CRTCommunicator.RTCommunicatorCommState.Disconnected
				' Example: Disconnected with aAborted True yields AbortedDisconnected; with False
				' it yields plain Disconnected.
				If aAborted = True Then
					Return GUI.Interface.Remoting.ConnectionStates.AbortedDisconnected
				Else
					Return GUI.Interface.Remoting.ConnectionStates.Disconnected
				End If
			Case CRTCommunicator.RTCommunicatorCommState.Connecting
				Return GUI.Interface.Remoting.ConnectionStates.Connecting
			Case CRTCommunicator.RTCommunicatorCommState.Connected
				Return GUI.Interface.Remoting.ConnectionStates.Connected
			Case CRTCommunicator.RTCommunicatorCommState.Disconnecting
				Return GUI.Interface.Remoting.ConnectionStates.Disconnecting
			Case CRTCommunicator.RTCommunicatorCommState.Reconnecting
				Return GUI.Interface.Remoting.ConnectionStates.Reconnecting
			Case CRTCommunicator.RTCommunicatorCommState.Reconnected
				Return GUI.Interface.Remoting.ConnectionStates.Reconnected
		End Select
	End Function

	Public ReadOnly Property CommunicationInProgressState() As GUI.Interface.Remoting.CommunicationInProgressStates Implements GUI.Interface.Remoting.IGUICommunicator.CommunicationInProgressState
		Get
			Return FDTCommInProgressToGUICommInProgress(m_Communicator.CommunicationIsBusy)
		End Get
	End Property

	''' <summary>
	''' Maps the runtime busy flag one-to-one onto the two GUI in-progress values.
	''' </summary>
	Private Shared Function FDTCommInProgressToGUICommInProgress(ByVal aCommunicationIsActive As Boolean) As GUI.Interface.Remoting.CommunicationInProgressStates
		If aCommunicationIsActive = True Then
			Return GUI.Interface.Remoting.CommunicationInProgressStates.CommunicationInProgress
		Else
			Return GUI.Interface.Remoting.CommunicationInProgressStates.CommunicationNotInProgress
		End If
	End Function
End Class
