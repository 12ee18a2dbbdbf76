' Wraps a runtime DTM data state for the GUI remoting interface, translating its dataset state and
' lock operations into GUI types. Two flags, loaded-from-device and instance-dataset-loaded, are
' held only here and set from the GUI side. DataSourceState combines them with the runtime's
' foreign-lock status on every read. Lock and unlock calls pass straight through to the runtime
' object, and their Boolean results come back unchanged.
Option Explicit On
Option Strict On

Imports MIDETRA.DTM.FDT.Runtime
Imports System.Runtime.InteropServices

<ComVisible(False)>
Public Class CDtmDataState
	Implements GUI.Interface.Remoting.IGUIDataState

	''' <summary>
	''' Runtime state from the constructor; InstanceDataSetState, IsForeignLocked, LockData and
	''' UnlockData all dereference it.
	''' </summary>
	Private m_DataState As CRTDtmDataState = Nothing
	''' <summary>
	''' Both flags start False and change only through their property setters, so DataSourceState
	''' reports LocalBusIdle or ExternalBusIdle until a setter is called.
	''' </summary>
	Private m_LoadedfromDevice As Boolean = False
	Private m_InstanceDataSetLoaded As Boolean = False

	Sub New(ByVal aDataState As CRTDtmDataState)
		m_DataState = aDataState
	End Sub

	Private Shared Function FDTDataStateToGUIInstanceDataSetState(ByVal aDataState As CRTDtmDataState.RTDtmDataSetState) As GUI.Interface.Remoting.InstanceDataSetStates
		Select Case aDataState
			Case CRTDtmDataState.RTDtmDataSetState.DeviceSet
				Return GUI.Interface.Remoting.InstanceDataSetStates.DeviceSet
			Case CRTDtmDataState.RTDtmDataSetState.NotSet
				Return GUI.Interface.Remoting.InstanceDataSetStates.NotSet
			Case CRTDtmDataState.RTDtmDataSetState.ProjectSet_DiffersFromDevice
				Return GUI.Interface.Remoting.InstanceDataSetStates.ProjectSet_DiffersFromDevice
			Case CRTDtmDataState.RTDtmDataSetState.ProjectSet_IdenticalToDevice
				Return GUI.Interface.Remoting.InstanceDataSetStates.ProjectSet_IndenticalToDevice
			Case CRTDtmDataState.RTDtmDataSetState.Reparameterized
				Return GUI.Interface.Remoting.InstanceDataSetStates.Reparameterized
			' Any runtime value not listed above also falls back to Reparameterized.
			Case Else
				Return GUI.Interface.Remoting.InstanceDataSetStates.Reparameterized
		End Select
	End Function

	''' <summary>
	''' The combined case is checked first, then the instance-dataset flag, then the device flag.
	''' The foreign lock decides external versus local in every branch except device-only.
	''' </summary>
	Private Shared Function FDTToGUIDataSourceState(ByVal abLoadedfromDevice As Boolean, ByVal abInstanceDataSetLoaded As Boolean, ByVal abIsForeignLocked As Boolean) As GUI.Interface.Remoting.DataSourceStates
		' Example: both loaded flags True and locked elsewhere gives
		' DeviceAndExternalBusModification; only the device flag True gives Device whatever the
		' lock.
		If abInstanceDataSetLoaded = True And abLoadedfromDevice = True Then
			If abIsForeignLocked = True Then
				Return GUI.Interface.Remoting.DataSourceStates.DeviceAndExternalBusModification
			Else
				Return GUI.Interface.Remoting.DataSourceStates.DeviceAndLocalBusModification
			End If
		ElseIf abInstanceDataSetLoaded = True Then
			If abIsForeignLocked = True Then
				Return GUI.Interface.Remoting.DataSourceStates.ExternalBusModification
			Else
				Return GUI.Interface.Remoting.DataSourceStates.LocalBusModification
			End If
		ElseIf abLoadedfromDevice = True Then
			Return GUI.Interface.Remoting.DataSourceStates.Device
		Else
			If abIsForeignLocked = True Then
				Return GUI.Interface.Remoting.DataSourceStates.ExternalBusIdle
			Else
				Return GUI.Interface.Remoting.DataSourceStates.LocalBusIdle
			End If
		End If
	End Function

	Public Property LoadedfromDevice() As Boolean Implements GUI.Interface.Remoting.IGUIDataState.LoadedfromDevice
		Get
			Return m_LoadedfromDevice
		End Get
		Set(ByVal value As Boolean)
			m_LoadedfromDevice = value
		End Set
	End Property
	Public Property InstanceDataSetLoaded() As Boolean Implements GUI.Interface.Remoting.IGUIDataState.InstanceDataSetLoaded
		Get
			Return m_InstanceDataSetLoaded
		End Get
		Set(ByVal value As Boolean)
			m_InstanceDataSetLoaded = value
		End Set
	End Property
	Public ReadOnly Property DataSourceState() As GUI.Interface.Remoting.DataSourceStates Implements GUI.Interface.Remoting.IGUIDataState.DataSourceState
		Get
			' IsForeignLocked is queried from the runtime on each read, so the result follows lock
			' changes made by other holders.
			Return FDTToGUIDataSourceState(m_LoadedfromDevice, m_InstanceDataSetLoaded, IsForeignLocked)
		End Get
	End Property
	Public ReadOnly Property InstanceDataSetState() As GUI.Interface.Remoting.InstanceDataSetStates Implements GUI.Interface.Remoting.IGUIDataState.InstanceDataSetState
		Get
			Return FDTDataStateToGUIInstanceDataSetState(m_DataState.DataSetState)
		End Get
	End Property
	Public ReadOnly Property IsForeignLocked() As Boolean Implements GUI.Interface.Remoting.IGUIDataState.IsForeignLocked
		Get
			Return m_DataState.IsForeignLocked
		End Get
	End Property

	Public Function LockData() As Boolean Implements GUI.Interface.Remoting.IGUIDataState.LockData
		Return m_DataState.LockData
	End Function
	Public Function UnlockData() As Boolean Implements GUI.Interface.Remoting.IGUIDataState.UnlockData
		Return m_DataState.UnlockData
	End Function

End Class
