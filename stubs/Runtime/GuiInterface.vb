' Stand-in for the GUI interface assemblies (MIDETRA.DTM.GUI.Interface and .Remoting), the
' device DTM's remoting contract (MIDETRA.DTM.DeviceDTM.Business.Remoting) and the remoting base
' (MIDETRA.DTM.Remoting). The real assemblies can't be had; only what src/ uses is declared here.
Imports System.Windows.Forms

Namespace MIDETRA.DTM.GUI.[Interface]

    Public Enum NodeChildOption
        NCN
        NCN_ANY
        NCN_ALL
    End Enum

    Public Enum ParameterSource
        Unknown
        DD
        DT
        PI
    End Enum

    Public Enum ParameterState
        Valid
        Modified
        NOT_MODIFIED
        Invalid
    End Enum

    Public Enum ParameterStyle
        Unknown
        EditBox
        ComboBox
        CheckBox
        Control
        READ_ONLY
    End Enum

End Namespace

Namespace MIDETRA.DTM.GUI.[Interface].Remoting

    Public Enum CommunicationInProgressStates
        NoOrder
        CommunicationStart
        CommunicationInProgress
        CommunicationNotInProgress
        eInProgress
        eFinished
    End Enum

    Public Enum ConnectionStates
        Disconnected
        AbortedDisconnected
        Connecting
        Connected
        Disconnecting
        Reconnecting
        Reconnected
    End Enum

    Public Enum DataSourceStates
        LocalBusIdle
        ExternalBusIdle
        LocalBusModification
        ExternalBusModification
        DeviceAndLocalBusModification
        DeviceAndExternalBusModification
        Device
        DeviceValidFile
        DeviceConflictFile
        DeviceInvalidFile
        Dirty
        Conflict
    End Enum

    Public Enum InstanceDataSetStates
        NotSet
        DeviceSet
        ProjectSet_DiffersFromDevice
        ProjectSet_IndenticalToDevice
        Reparameterized
    End Enum

    Public Enum UserRoleStates
        [Operator]
        Service
        Specialist
        Planning
        OemService
        Administrator
    End Enum

    ''' <summary>A GUI that observes the DTM. It keeps what it is told, in the order it came.</summary>
    Public Class IGUIObserver

        Public Enum GuiManEventType
            aeCanceled
            aeCommInProgress
            aeCommProgress
            aeDeviceDirtyState
            aeInstanceDataSetLoaded
            aeLanguageChanged
            eCommOperationEnd
            eCommunicationAborted
            eCommunicationEnd
            eCommunicationInProgressChanged
            eCommunicationSet
            eDebugButtonEnabled
            eHCFEDataObjectExport
            eHCFEDataObjectImport
            eIdentify
            eInitiationDone
            ePreferencesChanged
            eScan
            eUnlockAll
            EvCancelMessage
            EvCyclicRefresh
            EvReadGroupPara
            EvStartAdjustCompleted
            EvStartCyclicRefresh
            EvWriteGroupPara
            EvWriteParameter
        End Enum

        Private ReadOnly m_InvokeId As String
        Private ReadOnly m_Events As New List(Of KeyValuePair(Of GuiManEventType, Object()))
        Private ReadOnly m_Changed As New List(Of String)

        Public Sub New(ByVal aInvokeId As String)
            m_InvokeId = aInvokeId
        End Sub

        Public ReadOnly Property InvokeId() As String
            Get
                Return m_InvokeId
            End Get
        End Property

        ''' <summary>Events the DTM sent to this GUI, with their arguments.</summary>
        Public ReadOnly Property Events() As List(Of KeyValuePair(Of GuiManEventType, Object()))
            Get
                SyncLock m_Events
                    Return New List(Of KeyValuePair(Of GuiManEventType, Object()))(m_Events)
                End SyncLock
            End Get
        End Property

        ''' <summary>Names of the parameters whose change this GUI was told of.</summary>
        Public ReadOnly Property ChangedParameters() As List(Of String)
            Get
                SyncLock m_Changed
                    Return New List(Of String)(m_Changed)
                End SyncLock
            End Get
        End Property

        Public Overridable Sub OnGUIEvent(ByVal aEvent As GuiManEventType, ByVal aArgs() As Object)
            SyncLock m_Events
                m_Events.Add(New KeyValuePair(Of GuiManEventType, Object())(aEvent, aArgs))
            End SyncLock
        End Sub

        Public Overridable Sub OnParameterChanged(ByVal astrParameterName As String)
            SyncLock m_Changed
                m_Changed.Add(astrParameterName)
            End SyncLock
        End Sub
    End Class

    Public Interface IGUIApplicationArea
    End Interface

    Public Interface IGUIIdentificationData
    End Interface

    Public Interface IGUIExternalControl
    End Interface

    Public Class CGUIApplicationData
        Implements IGUIApplicationArea

        Private ReadOnly m_Icons As Hashtable
        Private ReadOnly m_ShowInvisibleParameters As Boolean

        Public Sub New(ByVal aIcons As Hashtable, ByVal abShowInvisibleParameters As Boolean)
            m_Icons = aIcons
            m_ShowInvisibleParameters = abShowInvisibleParameters
        End Sub

        Public ReadOnly Property Icons() As Hashtable
            Get
                Return m_Icons
            End Get
        End Property

        Public ReadOnly Property ShowInvisibleParameters() As Boolean
            Get
                Return m_ShowInvisibleParameters
            End Get
        End Property
    End Class

    Public Class CGUIIdentificationData
        Implements IGUIIdentificationData

        Private ReadOnly m_Texts() As String

        Public Sub New(ByVal astrDeviceName As String, ByVal astrDeviceDescriptor As String, ByVal astrAdditionalInfoLine As String, _
                       ByVal astrCompanyImage As String, ByVal astrDeviceImage As String, _
                       ByVal astrCompanyImageUrl As String, ByVal astrDeviceImageUrl As String)
            m_Texts = New String() {astrDeviceName, astrDeviceDescriptor, astrAdditionalInfoLine, astrCompanyImage, _
                                    astrDeviceImage, astrCompanyImageUrl, astrDeviceImageUrl}
        End Sub

        Public ReadOnly Property DeviceName() As String
            Get
                Return m_Texts(0)
            End Get
        End Property

        Public ReadOnly Property DeviceDescriptor() As String
            Get
                Return m_Texts(1)
            End Get
        End Property

        Public ReadOnly Property AdditionalInfoLine() As String
            Get
                Return m_Texts(2)
            End Get
        End Property

        Public ReadOnly Property CompanyImage() As String
            Get
                Return m_Texts(3)
            End Get
        End Property

        Public ReadOnly Property DeviceImage() As String
            Get
                Return m_Texts(4)
            End Get
        End Property

        Public ReadOnly Property CompanyImageUrl() As String
            Get
                Return m_Texts(5)
            End Get
        End Property

        Public ReadOnly Property DeviceImageUrl() As String
            Get
                Return m_Texts(6)
            End Get
        End Property
    End Class

    Public Interface IGUIAppEnvironment
        Function DisplayMessage(ByVal aMsgText As String, _
                                Optional ByVal aTitle As String = Nothing, _
                                Optional ByVal aButtons As MessageBoxButtons = MessageBoxButtons.OK, _
                                Optional ByVal aIcon As MessageBoxIcon = MessageBoxIcon.Exclamation, _
                                Optional ByVal aDefButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1, _
                                Optional ByVal aHelpFile As String = Nothing, _
                                Optional ByVal aHelpContext As String = Nothing) As DialogResult
        ReadOnly Property PrivateDialogEnabled() As Boolean
    End Interface

    Public Interface IGUICommunicator
        ReadOnly Property CommState(ByVal abAborted As Boolean) As ConnectionStates
        ReadOnly Property CommunicationInProgressState() As CommunicationInProgressStates
        ReadOnly Property IsFdtCommunication() As Boolean
    End Interface

    Public Interface IGUIDataState
        ReadOnly Property DataSourceState() As DataSourceStates
        Property InstanceDataSetLoaded() As Boolean
        ReadOnly Property InstanceDataSetState() As InstanceDataSetStates
        ReadOnly Property IsForeignLocked() As Boolean
        Property LoadedfromDevice() As Boolean
        Function LockData() As Boolean
        Function UnlockData() As Boolean
    End Interface

    Public Interface IGUIFunctionCall
        ReadOnly Property FunctionId() As Integer
        ReadOnly Property IsOnline() As Boolean
    End Interface

    Public Interface IGUIDataServer
        ReadOnly Property ApplicationData() As IGUIApplicationArea
        Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean
        ReadOnly Property Communicator() As IGUICommunicator
        ReadOnly Property DataState() As IGUIDataState
        Function DeregisterGuiObserver(ByVal anContext As MIDETRA.DTM.Model.DataModel.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
        Function DoSaveRequest() As Boolean
        Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()
        Function GetFunctionCall(ByVal astrFunctionCall As String) As IGUIFunctionCall
        Function GetHelpMenuEntries() As Hashtable
        Function GetLanguageText(ByVal astrKey As String) As String
        Function GetMainTableEntries() As Hashtable
        Function GetTableEntries(ByVal astrTableName As String) As Hashtable
        ReadOnly Property IdentificationData() As IGUIIdentificationData
        Function IsDeviceDataSource() As Boolean
        ReadOnly Property IsRemote() As Boolean
        ReadOnly Property Mirror() As IGUIMirror
        Function OnTerminateGUI(ByVal abIsDeviceDataSource As Boolean, ByVal astrInvokeId As String) As Boolean
        ReadOnly Property RegisteredGuiCount() As Integer
        Function RegisterGuiObserver(ByVal anContext As MIDETRA.DTM.Model.DataModel.eControlingContext, ByVal aGuiObserver As IGUIObserver) As Boolean
        Function SetDataSetModified(ByVal astrFuncId As String) As Boolean
    End Interface

    Public Interface IGUIMirror
        Function CancelReadWriteParameter(ByVal astrGuiID As String) As Boolean
        Function CyclicRefreshGroupParameter(ByVal anMilliseconds As Integer, ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Sub DoGlobalValidate()
        Function DoParameterAction(ByVal astrGuiId As String, ByVal aParameter As IGUIParameter) As Boolean
        ReadOnly Property Environment() As IGUIAppEnvironment
        Function GetGroup(ByVal astrGroupId As String) As IGUINavigationNode
        Function GetParameter(ByVal astrName As String) As IGUIParameter
        Function GetRootGroupOfFunction(ByVal astrFuncId As String) As IGUINavigationNode
        Function IsFunctionPrintable(ByVal aFunctionCall As String) As Boolean
        Function IsValidActiveXFunctionCall(ByVal aFunctionCall As String) As Boolean
        Function PrintGroupParameter(ByVal astrFunctionCall As String, ByVal astrNodeKey As String, ByVal aPrintChilds As Boolean) As Boolean
        Function ReadGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aReadChilds As Boolean) As Boolean
        Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As IGUIObserver, ByVal abNotify As Boolean) As Boolean
        Sub RestoreRecorded(ByVal astrInvokeId As String)
        Function SetParameterValue(ByVal aParameter As IGUIParameter, ByVal aUserLevel As Integer, ByVal aValue As String) As Boolean
        Sub StartRecording(ByVal astrInvokeId As String)
        Sub StopRecording(ByVal astrInvokeId As String, ByVal abDelete As Boolean, ByVal abCyclicRefresh As Boolean)
        ReadOnly Property UserLevel() As Integer
        ReadOnly Property UserRole() As UserRoleStates
        Function WriteGroupParameter(ByVal astrGuiId As String, ByVal astrGroupId As String, ByVal aAspect As String, ByVal aWriteChilds As Boolean) As Boolean
    End Interface

    Public Interface IGUINavigationNode
        ReadOnly Property Child(ByVal aChildNodeIndex As Integer) As IGUINavigationNode
        ReadOnly Property ChildNodeCount() As Integer
        Function DoPostEdit() As Boolean
        Function DoPreEdit() As Boolean
        ReadOnly Property Environment() As IGUIAppEnvironment
        Function GetExternalControl() As IGUIExternalControl
        Function GetParameterPersistentValue(ByVal aParameterName As String) As String
        ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.[Interface].NodeChildOption) As Boolean
        ReadOnly Property HelpContext(ByVal aParameterName As String) As String
        ReadOnly Property IsControl() As Boolean
        ReadOnly Property IsDirectMode() As Boolean
        Function IsExpanded(ByVal aUserLevel As Integer) As Boolean
        Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.[Interface].NodeChildOption) As Boolean
        ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.[Interface].NodeChildOption) As Boolean
        Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean
        Function IsVisible(ByVal aUserLevel As Integer) As Boolean
        ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.[Interface].NodeChildOption) As Boolean
        ReadOnly Property Key() As String
        Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, ByVal aValue As String)
        ReadOnly Property State() As MIDETRA.DTM.GUI.[Interface].ParameterState
        ReadOnly Property Text() As String
        ReadOnly Property ToolTipText(ByVal aParameterName As String) As String
        Function UpdateNodeState() As MIDETRA.DTM.GUI.[Interface].ParameterState
    End Interface

    Public Interface IGUINodeItem
        Inherits MIDETRA.DTM.DeviceDTM.Business.Remoting.IGUINodeItem
        Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
        Function IsLocked(ByVal anUserLevel As Integer) As Boolean
        Function IsReadable(ByVal anUserLevel As Integer) As Boolean
        Function IsVisible(ByVal anUserLevel As Integer) As Boolean
        ReadOnly Property Name() As String
    End Interface

    Public Interface IGUIParameter
        ReadOnly Property DefaultValue() As String
        Function DoPostEdit() As Boolean
        Function DoPreEdit() As Boolean
        ReadOnly Property FullName() As String
        Function GetExternalControl() As IGUIExternalControl
        ReadOnly Property Help() As String
        ReadOnly Property IsAction() As Boolean
        ReadOnly Property IsCommandError() As Boolean
        ReadOnly Property IsCommunicationError() As Boolean
        ReadOnly Property IsDeviceError() As Boolean
        ReadOnly Property IsDirectory() As Boolean
        ReadOnly Property IsExecutable() As Boolean
        ReadOnly Property IsInvalidModified() As Boolean
        ReadOnly Property IsNumeric() As Boolean
        Function IsOutOfRange() As Boolean
        Function IsOutOfRange(ByVal aValue As String) As Boolean
        ReadOnly Property IsReadable() As Boolean
        ReadOnly Property IsUpperCase() As Boolean
        ReadOnly Property IsWriteable() As Boolean
        ReadOnly Property Label() As String
        ReadOnly Property Name() As String
        ReadOnly Property ParameterIconIndex() As Integer
        ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String
        Property ProtectedByEdit() As Boolean
        ReadOnly Property RangeCount() As Integer
        ReadOnly Property RangeMaxValueAbsolute() As String
        ReadOnly Property RangeMaxValues() As String()
        ReadOnly Property RangeMinValueAbsolute() As String
        ReadOnly Property RangeMinValues() As String()
        ReadOnly Property ShortName() As String
        ReadOnly Property Source() As MIDETRA.DTM.GUI.[Interface].ParameterSource
        ReadOnly Property State() As MIDETRA.DTM.GUI.[Interface].ParameterState
        ReadOnly Property StateErrorText() As String
        ReadOnly Property Style() As MIDETRA.DTM.GUI.[Interface].ParameterStyle
        ReadOnly Property TextLength() As Integer
        ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String
        ReadOnly Property Unit() As String
        ReadOnly Property Value() As String
        Sub ValueFromString(ByVal aValue As String)
        ReadOnly Property ValueIconIndex() As Integer
        ReadOnly Property ValueList() As String
    End Interface

    Public Interface IGUISeparator
        ReadOnly Property Help() As String
        ReadOnly Property Label() As String
        ReadOnly Property Name() As String
        ReadOnly Property ToolTipText() As String
    End Interface

End Namespace

Namespace MIDETRA.DTM.DeviceDTM.Business.Remoting

    Public Interface IGUINodeItem
        ReadOnly Property GetParameter() As MIDETRA.DTM.GUI.[Interface].Remoting.IGUIParameter
        ReadOnly Property GetSeparator() As MIDETRA.DTM.GUI.[Interface].Remoting.IGUISeparator
        Function IsEditable(ByVal anUserLevel As Integer) As Boolean
        ReadOnly Property IsParameter() As Boolean
        ReadOnly Property IsSeparator() As Boolean
    End Interface

    Public Interface IDtmExternalControl
        Inherits MIDETRA.DTM.GUI.[Interface].Remoting.IGUIExternalControl
        ReadOnly Property FunctionDepend() As MIDETRA.DTM.Model.DataModel.IFunctionDepend
    End Interface

    ''' <summary>Remote proxy of a DTM's data server.</summary>
    Public Class CRemoteDataServer
        Inherits MIDETRA.DTM.Remoting.CRemoteStub

        Public Sub New(ByVal aDataServer As MIDETRA.DTM.GUI.[Interface].Remoting.IGUIDataServer)
            MyBase.New(aDataServer)
        End Sub
    End Class

End Namespace

Namespace MIDETRA.DTM.Remoting

    ''' <summary>Base of the remote proxies: it holds the object calls are handed to.</summary>
    Public Class CRemoteStub
        Private ReadOnly m_Target As Object

        Public Sub New(ByVal aTarget As Object)
            m_Target = aTarget
        End Sub
    End Class

End Namespace
