' Stand-in for the data model library (MIDETRA.DTM.Model.DataModel): parameters, blocks, groups,
' group items, separators, the application environment base, orders and their progress. The
' parameters and groups are filled from the device's DTMDataModel.xml by CMirror.
Imports System.Globalization
Imports System.Windows.Forms
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.GUI.[Interface].Remoting
Imports MIDETRA.DTM.Model.CommunicationModel

Namespace MIDETRA.DTM.Model.DataModel

    Public Enum ParameterSource
        None
        DD
        DT
        PI
    End Enum

    Public Enum eControlingContext
        GuiObserver
        SystemContainerOnly
    End Enum

    Public Interface IFunctionDepend
    End Interface

    ''' <summary>The DTM function an external control depends on.</summary>
    Public Class CFunctionDepend
        Implements IFunctionDepend

        Private ReadOnly m_FunctionId As String

        Public Sub New(ByVal astrFunctionId As String)
            m_FunctionId = astrFunctionId
        End Sub
    End Class

    Public Interface IMirrorGlobalData
        Function GetGlobalUnkown(ByVal astrKey As String) As Object
    End Interface

    Public Interface IGroupItemAccessor
        Function GetParameter(ByVal astrKey As String) As IGUIParameter
        Function GetSeparator(ByVal astrKey As String) As IGUISeparator
    End Interface

    Public Interface IWorkProgress
        Sub SetMessage(ByVal anPercent As Integer, ByVal astrMessage As String)
    End Interface

    Public Class CCallContext
        Public Enum eAction
            None
            eGlobalValidate
            GuiEditStop
            PropbagRestore
            PropbagSave
        End Enum

        Private m_OriginAction As eAction

        Public WriteOnly Property OriginAction() As eAction
            Set(ByVal Value As eAction)
                m_OriginAction = Value
            End Set
        End Property
    End Class

    Public Class CInvalidDepend
        Inherits CProcessDepend

        Private Shared ReadOnly s_Exemplar As New CInvalidDepend

        Private Sub New()
            MyBase.New(String.Empty)
        End Sub

        Public Shared ReadOnly Property Exemplar() As CInvalidDepend
            Get
                Return s_Exemplar
            End Get
        End Property
    End Class

    Public Class CVariantValue
        Private ReadOnly m_Value As CProcessValue

        Private Sub New(ByVal aValue As CProcessValue)
            m_Value = aValue
        End Sub

        Public Shared Function Parse(ByVal astrText As String, ByVal aType As TypeCode) As CVariantValue
            Dim lValue As New CProcessValue(aType)
            If astrText IsNot Nothing Then lValue.SetConvertValue(astrText)
            Return New CVariantValue(lValue)
        End Function

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Value.IsEmpty
            End Get
        End Property

        Public Function GetValue(ByRef anValue As Integer) As Boolean
            Dim lValue As Object = Nothing
            If Not m_Value.GetValue(lValue) Then Return False
            anValue = Convert.ToInt32(lValue, CultureInfo.InvariantCulture)
            Return True
        End Function
    End Class

    Public Class CVersionDesc
        Private ReadOnly m_Parts() As String

        Public Sub New(ByVal astrDeviceVersion As String, ByVal astrManufacturerId As String, ByVal astrDeviceTypeId As String, ByVal astrSubDeviceType As String)
            m_Parts = New String() {astrDeviceVersion, astrManufacturerId, astrDeviceTypeId, astrSubDeviceType}
        End Sub
    End Class

    ''' <summary>Base of the event logs that hand messages on to a tracer.</summary>
    Public MustInherit Class CEventTracer
        Implements IEventLog

        Protected Sub New()
        End Sub

        Protected MustOverride Sub IEventLog_Report(ByVal aEventMsg As CEventMessage)

        Private Sub Report(ByVal aMessage As CEventMessage) Implements IEventLog.Report
            IEventLog_Report(aMessage)
        End Sub
    End Class

    ''' <summary>The model's view of its host: paths, configuration, messages and event log.</summary>
    Public MustInherit Class CAppEnvironment
        Private ReadOnly m_Language As String
        Private ReadOnly m_UserLevel As Integer

        Protected Sub New(ByVal astrLanguage As String, ByVal anUserLevel As Integer)
            m_Language = astrLanguage
            m_UserLevel = anUserLevel
        End Sub

        Public MustOverride ReadOnly Property AppPath() As String
        Public MustOverride ReadOnly Property EventLog() As IEventLog
        Public MustOverride Function GetConfigValue(ByVal aKey As String, ByVal aDefaultValue As Object) As Object
        Public MustOverride Sub LogErrorMessage(ByVal aMsgText As String)
        Public MustOverride ReadOnly Property MainAssemblyName() As String
        Public MustOverride ReadOnly Property PrivateDialogEnabled() As Boolean
        Public MustOverride Function ShowMessage(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As MessageBoxButtons, ByVal aIcon As MessageBoxIcon, ByVal aDefButton As MessageBoxDefaultButton) As DialogResult
    End Class

    ''' <summary>Progress and state of one communication order.</summary>
    Public Class CCommunicationProgress
        Implements IWorkProgress

        Public Enum ePhase
            Running
            StartDialog
        End Enum

        Public Enum eState
            Active
            Canceled
        End Enum

        Private ReadOnly m_InvokeId As String
        Private ReadOnly m_IsCyclic As Boolean
        Private m_State As eState = eState.Active
        Private m_Percent As Integer
        Private m_Message As String = String.Empty

        Friend Sub New(ByVal astrInvokeId As String, ByVal abCyclic As Boolean)
            m_InvokeId = astrInvokeId
            m_IsCyclic = abCyclic
        End Sub

        Public Shared Function [TryCast](ByVal aProgress As IWorkProgress) As CCommunicationProgress
            Return TryCast(aProgress, CCommunicationProgress)
        End Function

        Public ReadOnly Property InvokeId() As String
            Get
                Return m_InvokeId
            End Get
        End Property

        Public ReadOnly Property IsCyclic() As Boolean
            Get
                Return m_IsCyclic
            End Get
        End Property

        Public ReadOnly Property State() As eState
            Get
                Return m_State
            End Get
        End Property

        Public Sub SetMessage(ByVal anPercent As Integer, ByVal astrMessage As String) Implements IWorkProgress.SetMessage
            m_Percent = anPercent
            m_Message = astrMessage
        End Sub

        Friend Sub Cancel()
            m_State = eState.Canceled
        End Sub
    End Class

    Public Class CTransClient
        Private ReadOnly m_InvokeId As String

        Friend Sub New(ByVal astrInvokeId As String)
            m_InvokeId = astrInvokeId
        End Sub

        Public ReadOnly Property InvokeId() As String
            Get
                Return m_InvokeId
            End Get
        End Property
    End Class

    ''' <summary>A cyclic read job of a GUI; stopped once its GUI stops it.</summary>
    Public Class CCyclicJob
        Private m_IsStopped As Boolean

        Public ReadOnly Property IsStopped() As Boolean
            Get
                Return m_IsStopped
            End Get
        End Property

        Friend Sub [Stop]()
            m_IsStopped = True
        End Sub
    End Class

    Public Class CTransGroup
        Inherits CTransClient

        Private ReadOnly m_Job As CCyclicJob

        Friend Sub New(ByVal astrInvokeId As String, ByVal aJob As CCyclicJob)
            MyBase.New(astrInvokeId)
            m_Job = aJob
        End Sub

        Public ReadOnly Property IsCyclic() As Boolean
            Get
                Return m_Job IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property Job() As CCyclicJob
            Get
                Return m_Job
            End Get
        End Property
    End Class

    ''' <summary>A read or write order of the mirror, for a group or a list of parameters.</summary>
    Public Class COrder
        Inherits CProcessOrder

        Public Enum eValidateType
            Disabled
            Enabled
        End Enum

        Private ReadOnly m_IsRead As Boolean
        Private ReadOnly m_IsGroup As Boolean
        Private ReadOnly m_IsComplete As Boolean
        Private ReadOnly m_Progress As CCommunicationProgress
        Private ReadOnly m_Client As CTransClient
        Private m_IsSucceeded As Boolean
        Private m_IsCompleted As Boolean
        Private m_IsSubmitted As Boolean
        Private m_IsWaitProcessed As Boolean
        Private m_ErrorCode As CCommandStatus = New COrderStatus(0, String.Empty)

        Friend Sub New(ByVal abRead As Boolean, ByVal abGroup As Boolean, ByVal abComplete As Boolean, ByVal aProgress As CCommunicationProgress, ByVal aClient As CTransClient)
            m_IsRead = abRead
            m_IsGroup = abGroup
            m_IsComplete = abComplete
            m_Progress = aProgress
            m_Client = aClient
        End Sub

        Public ReadOnly Property IsRead() As Boolean
            Get
                Return m_IsRead
            End Get
        End Property

        Public ReadOnly Property IsWrite() As Boolean
            Get
                Return Not m_IsRead
            End Get
        End Property

        ''' <summary>True for an order over all parameters of the device (online up/download).</summary>
        Public Function IsComplete() As Boolean
            Return m_IsComplete
        End Function

        Public ReadOnly Property IsSucceeded() As Boolean
            Get
                Return m_IsSucceeded
            End Get
        End Property

        Public ReadOnly Property ErrorCode() As CCommandStatus
            Get
                Return m_ErrorCode
            End Get
        End Property

        Public ReadOnly Property Progress() As IWorkProgress
            Get
                Return m_Progress
            End Get
        End Property

        Public ReadOnly Property ValidateType() As eValidateType
            Get
                Return eValidateType.Disabled
            End Get
        End Property

        Public Sub SetSubmitted()
            m_IsSubmitted = True
        End Sub

        Public Sub SetWaitProcessed()
            m_IsWaitProcessed = True
        End Sub

        Friend ReadOnly Property IsGroup() As Boolean
            Get
                Return m_IsGroup
            End Get
        End Property

        Friend ReadOnly Property Client() As CTransClient
            Get
                Return m_Client
            End Get
        End Property

        Friend ReadOnly Property IsCompleted() As Boolean
            Get
                Return m_IsCompleted
            End Get
        End Property

        Friend Property IsFinished() As Boolean

        Friend Sub Complete(ByVal abSucceeded As Boolean, ByVal aError As CCommandStatus)
            m_IsCompleted = True
            m_IsSucceeded = abSucceeded
            If aError IsNot Nothing Then m_ErrorCode = aError
        End Sub

        Private NotInheritable Class COrderStatus
            Inherits CCommandStatus

            Public Sub New(ByVal anCode As Integer, ByVal astrText As String)
                MyBase.New(anCode, astrText)
            End Sub
        End Class
    End Class

    Public Class CParameterState
        Private ReadOnly m_Parameter As CParameter

        Friend Sub New(ByVal aParameter As CParameter)
            m_Parameter = aParameter
        End Sub

        Public ReadOnly Property IsOutOfRange() As Boolean
            Get
                Return Not m_Parameter.IsInRange(m_Parameter.CurrentValue)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A device parameter of the mirror. Its properties (Class, Label, Unit, Range, Values, Access,
    ''' Persistent, ...) come from the attributes of its element in the device's data model.
    ''' </summary>
    Public MustInherit Class CParameter
        Inherits CProcessTag

        Public Enum eControlingContext
            GuiObserver
        End Enum

        Private ReadOnly m_GlobalData As IMirrorGlobalData
        Private ReadOnly m_TransId As IProcessTransId
        Private ReadOnly m_Name As String = String.Empty
        Private ReadOnly m_Type As TypeCode = TypeCode.String
        Private ReadOnly m_Props As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Private m_Value As CProcessValue
        Private m_Persistent As CProcessValue
        Private m_Modified As Boolean
        Private m_Invalid As Boolean
        Private m_Error As CCommandStatus
        Private m_Source As ParameterSource = ParameterSource.DD
        Private m_ProtectedByEdit As Boolean
        Friend m_BlockName As String = String.Empty

        Protected Sub New(ByVal aTransId As IProcessTransId)
            m_TransId = aTransId
            m_Value = New CProcessValue(m_Type)
            m_Persistent = m_Value
        End Sub

        Protected Sub New(ByVal astrName As String, ByVal aDataType As TypeCode, ByVal aGlobalData As IMirrorGlobalData)
            m_Name = astrName
            m_Type = aDataType
            m_GlobalData = aGlobalData
            m_Value = New CProcessValue(aDataType)
            m_Persistent = m_Value
        End Sub

#Region "Members used by the derived parameter"
        Protected ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Protected ReadOnly Property DataType() As TypeCode
            Get
                Return m_Type
            End Get
        End Property

        Public Overridable ReadOnly Property Label() As String
            Get
                Dim lLabel As String = GetPropertyString("Label")
                Return If(lLabel.Length = 0, m_Name, lLabel)
            End Get
        End Property

        Public Overridable ReadOnly Property ShortName() As String
            Get
                Dim lName As String = GetPropertyString("ShortName")
                Return If(lName.Length = 0, Label, lName)
            End Get
        End Property

        Protected ReadOnly Property DefaultValue() As String
            Get
                Return GetPropertyString("Default")
            End Get
        End Property

        Protected ReadOnly Property Unit() As String
            Get
                Return GetPropertyString("Unit")
            End Get
        End Property

        Protected ReadOnly Property Range() As CProcessRange
            Get
                Return CProcessRange.Parse(GetPropertyString("Range"), m_Type)
            End Get
        End Property

        Protected ReadOnly Property IsReadable() As Boolean
            Get
                Return Access.Contains("R")
            End Get
        End Property

        Protected ReadOnly Property IsWriteable() As Boolean
            Get
                Return Access.Contains("W") AndAlso GetPropertyString("LOCKED") <> "true"
            End Get
        End Property

        Protected ReadOnly Property IsAction() As Boolean
            Get
                Return GetPropertyString("Class") = "ACTION"
            End Get
        End Property

        Protected ReadOnly Property IsExecutable() As Boolean
            Get
                Return IsAction AndAlso IsWriteable
            End Get
        End Property

        Protected ReadOnly Property IsControl() As Boolean
            Get
                Return GetPropertyString("Control") = "true"
            End Get
        End Property

        Protected ReadOnly Property IsNonPersistent() As Boolean
            Get
                Return GetPropertyString("Persistent") = "false"
            End Get
        End Property

        Protected ReadOnly Property IsModified() As Boolean
            Get
                Return m_Modified
            End Get
        End Property

        Protected ReadOnly Property IsInvalid() As Boolean
            Get
                Return m_Invalid
            End Get
        End Property

        Protected ReadOnly Property IsInvalidModified() As Boolean
            Get
                Return m_Invalid AndAlso m_Modified
            End Get
        End Property

        Protected ReadOnly Property ErrorCode() As CCommandStatus
            Get
                Return m_Error
            End Get
        End Property

        Protected ReadOnly Property ErrorText() As String
            Get
                If m_Error Is Nothing Then Return String.Empty
                Return m_Error.Text
            End Get
        End Property

        Protected ReadOnly Property State() As CParameterState
            Get
                Return New CParameterState(Me)
            End Get
        End Property

        Protected ReadOnly Property IconIndex() As Integer
            Get
                Dim lIndex As Integer
                If Integer.TryParse(GetPropertyString("ICON"), lIndex) Then Return lIndex
                Return -1
            End Get
        End Property

        Protected ReadOnly Property EventLog() As IEventLog
            Get
                Dim lMirror As CMirror = TryCast(m_GlobalData, CMirror)
                If lMirror Is Nothing Then Return Nothing
                Return lMirror.MirrorEventLog
            End Get
        End Property

        ''' <summary>The class of the parameter; Nothing without one, the invalid exemplar for an unknown one.</summary>
        Protected ReadOnly Property ParameterClass() As CProcessDepend
            Get
                Dim lClass As String = GetPropertyString("Class")
                If lClass.Length = 0 Then Return Nothing
                Select Case If(lClass.StartsWith("STRING"), "STRING", lClass)
                    Case "VALUE", "STRING", "COMBOBOX", "TOGGLE", "BITLIST", "ACTION"
                        Return New CProcessDepend(lClass)
                End Select
                Return CInvalidDepend.Exemplar
            End Get
        End Property

        Protected Property ParameterSource() As ParameterSource
            Get
                Return m_Source
            End Get
            Set(ByVal Value As ParameterSource)
                m_Source = Value
            End Set
        End Property

        Protected Property ProtectedByEdit() As Boolean
            Get
                Return m_ProtectedByEdit
            End Get
            Set(ByVal Value As Boolean)
                m_ProtectedByEdit = Value
            End Set
        End Property

        Protected Function GetPropertyString(ByVal astrProperty As String) As String
            Dim lValue As String = Nothing
            If Not m_Props.TryGetValue(astrProperty, lValue) Then Return String.Empty
            Dim lMirror As CMirror = TryCast(m_GlobalData, CMirror)
            If lMirror Is Nothing Then Return lValue
            Return lMirror.ResolveText(lValue)
        End Function

        Protected Function GetPropertyValue(ByVal astrProperty As String, ByVal aType As TypeCode) As CProcessValue
            Dim lValue As New CProcessValue(aType)
            If m_Props.ContainsKey(astrProperty) Then lValue.SetConvertValue(m_Props(astrProperty))
            Return lValue
        End Function

        Protected Function GetRawDispValues() As String()
            Dim lValues As String = GetPropertyString("Values")
            If lValues.Length = 0 Then Return Nothing
            Return lValues.Split("|"c)
        End Function

        Protected Function GetValue(ByRef aValue As Object) As Boolean
            Return m_Value.GetValue(aValue)
        End Function

        Protected Function GetValue(ByVal astrKey As String, ByVal aHistory As IProcessHistory) As CProcessValue
            Return m_Value
        End Function

        Protected Sub SetValue(ByVal aValue As Object, ByVal abPersistent As Boolean)
            m_Value = New CProcessValue(aValue, m_Type)
            If abPersistent Then
                m_Persistent = m_Value
                m_Modified = False
            Else
                m_Modified = Not m_Value.Equals(m_Persistent)
            End If
        End Sub

        ''' <summary>Takes a converted value; the empty value of a text that did not convert is refused.</summary>
        Protected Sub SetValueModified(ByVal aValue As CProcessValue)
            If aValue Is CProcessValue.Empty Then Throw New InvalidCastException("The value did not convert to " & m_Type.ToString() & ".")
            m_Value = aValue
            m_Modified = Not aValue.Equals(m_Persistent)
        End Sub

        Protected Sub SetEnabled(ByVal astrFlag As String, ByVal abEnabled As Boolean)
            m_Props(astrFlag) = If(abEnabled, "true", "false")
        End Sub

        Public Sub ClearError()
            m_Error = Nothing
        End Sub

        Protected Function CheckRange(ByVal aValue As CProcessValue) As Boolean
            Return IsInRange(aValue)
        End Function

        Protected Function GetClassDisplayValue() As String
            Return GetClassDisplayValue(m_Value)
        End Function

        Protected Function GetClassDisplayValue(ByVal aValue As CProcessValue) As String
            If aValue Is Nothing Then Return String.Empty
            Return aValue.ToString()
        End Function

        Public Overridable Function GetClassRawValue(ByVal astrValue As String) As CProcessValue
            Dim lValue As New CProcessValue(m_Type)
            If lValue.SetConvertValue(astrValue) = CProcessValue.eConvertValue.Undefined Then Return CProcessValue.Empty
            Return lValue
        End Function

        Protected Function GetExternalControlDepend() As CFunctionDepend
            Dim lFunction As String = GetPropertyString("ExternalControl")
            If lFunction.Length = 0 Then Return Nothing
            Return New CFunctionDepend(lFunction)
        End Function

        ''' <summary>Editing may start only on a writeable parameter.</summary>
        Protected Function DoPreEdit() As Boolean
            Return IsWriteable
        End Function

        ''' <summary>Ends an edit by validating the value; False when it is out of range.</summary>
        Protected Function DoPostEdit() As Boolean
            Validate()
            Return Not m_Invalid
        End Function
#End Region

#Region "Members used by the mirror and the server"
        Private ReadOnly Property Access() As String
            Get
                Dim lAccess As String = GetPropertyString("Access")
                Return If(lAccess.Length = 0, "RW", lAccess.ToUpperInvariant())
            End Get
        End Property

        Friend ReadOnly Property TagName() As String
            Get
                Return m_Name
            End Get
        End Property

        Friend ReadOnly Property Key() As String
            Get
                Return m_BlockName & "." & m_Name
            End Get
        End Property

        Friend ReadOnly Property CurrentValue() As CProcessValue
            Get
                Return m_Value
            End Get
        End Property

        Friend ReadOnly Property PersistentValue() As CProcessValue
            Get
                Return m_Persistent
            End Get
        End Property

        Friend ReadOnly Property Modified() As Boolean
            Get
                Return m_Modified
            End Get
        End Property

        Friend ReadOnly Property Invalid() As Boolean
            Get
                Return m_Invalid
            End Get
        End Property

        Friend ReadOnly Property CanRead() As Boolean
            Get
                Return IsReadable
            End Get
        End Property

        Friend ReadOnly Property CanWrite() As Boolean
            Get
                Return IsWriteable
            End Get
        End Property

        Friend Sub SetProperty(ByVal astrName As String, ByVal astrValue As String)
            m_Props(astrName) = astrValue
        End Sub

        Friend Function IsInRange(ByVal aValue As CProcessValue) As Boolean
            If aValue Is Nothing OrElse aValue.IsEmpty Then Return True
            Return Range.IsBetween(aValue)
        End Function

        Friend Sub Validate()
            m_Invalid = Not IsInRange(m_Value)
        End Sub

        ''' <summary>Takes a value that came from the device or the model; it is then unmodified.</summary>
        Friend Function SetDeviceValue(ByVal astrValue As String) As Boolean
            Dim lValue As New CProcessValue(m_Type)
            If astrValue IsNot Nothing Then lValue.SetConvertValue(astrValue)
            Dim lChanged As Boolean = Not lValue.Equals(m_Value)
            m_Value = lValue
            m_Persistent = lValue
            m_Modified = False
            Validate()
            Return lChanged
        End Function

        ''' <summary>The current value now stands in the device.</summary>
        Friend Sub SetWritten()
            m_Persistent = m_Value
            m_Modified = False
        End Sub

        Friend Sub SetError(ByVal aStatus As CCommandStatus)
            m_Error = aStatus
        End Sub

        Friend Sub Restore(ByVal aValue As CProcessValue, ByVal abModified As Boolean)
            m_Value = aValue
            m_Modified = abModified
        End Sub
#End Region
    End Class

    Public MustInherit Class CBlock
        Inherits CProcessBlock

        Protected m_GlobalData As IMirrorGlobalData

        Protected Sub New(ByVal aBlock As CBlock)
            m_GlobalData = aBlock.m_GlobalData
            m_Name = aBlock.m_Name
            m_Key = aBlock.m_Key
        End Sub

        Protected Sub New(ByVal aGlobalData As IMirrorGlobalData)
            m_GlobalData = aGlobalData
        End Sub

        Protected Sub New(ByVal aGlobalData As IMirrorGlobalData, ByVal aKey As CProcessKey)
            m_GlobalData = aGlobalData
            m_Key = aKey
            m_Name = aKey.ToString()
        End Sub

        Protected ReadOnly Property Key() As CProcessKey
            Get
                Return m_Key
            End Get
        End Property

        Protected MustOverride Function CreateTag(ByVal astrName As String, ByVal aType As TypeCode) As CProcessTag

        Public MustOverride Function Clone() As IProcessObject

        Friend Function AddTag(ByVal astrName As String, ByVal aType As TypeCode) As CProcessTag
            Dim lTag As CProcessTag = CreateTag(astrName, aType)
            Dim lParameter As CParameter = TryCast(lTag, CParameter)
            If lParameter IsNot Nothing Then lParameter.m_BlockName = m_Name
            Tags.Add(lTag)
            Return lTag
        End Function
    End Class

    Public MustInherit Class CSeparator
        Private ReadOnly m_Name As String
        Friend m_Label As String = String.Empty
        Friend m_Mirror As CMirror

        Protected Sub New(ByVal astrName As String)
            m_Name = astrName
        End Sub

        Protected ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Protected ReadOnly Property Label() As String
            Get
                If m_Mirror Is Nothing Then Return m_Label
                Return m_Mirror.ResolveText(m_Label)
            End Get
        End Property

    End Class

    ''' <summary>An entry of a group: a parameter (type _PARAMETER) or a separator (_SEPARATOR).</summary>
    Public MustInherit Class CGroupItem
        Protected m_ItemAccessor As IGroupItemAccessor
        Friend m_Key As String = String.Empty
        Friend m_Type As String = String.Empty
        Friend ReadOnly m_Props As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Protected Sub New(ByVal aAccessor As IGroupItemAccessor)
            m_ItemAccessor = aAccessor
        End Sub

        Public ReadOnly Property Key() As String
            Get
                Return m_Key
            End Get
        End Property

        Protected ReadOnly Property [Type]() As String
            Get
                Return m_Type
            End Get
        End Property

        Protected ReadOnly Property Name() As String
            Get
                Dim lName As String = Nothing
                If m_Props.TryGetValue("Name", lName) Then Return lName
                Return m_Key
            End Get
        End Property

        Friend Function GetLevel(ByVal astrProperty As String) As Integer
            Dim lText As String = Nothing
            Dim lLevel As Integer
            If m_Props.TryGetValue(astrProperty, lText) AndAlso Integer.TryParse(lText, lLevel) Then Return lLevel
            Return 0
        End Function

        Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
            Return anUserLevel >= GetLevel("VisibleLevel")
        End Function

        Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
            Dim lText As String = Nothing
            If m_Props.TryGetValue("Printable", lText) AndAlso lText = "false" Then Return False
            Return True
        End Function

        ''' <summary>Locked below the item's write level, or when its group is locked.</summary>
        Protected Function IsLocked(ByVal anUserLevel As Integer) As Boolean
            Dim lGroup As CGroup = TryCast(m_ItemAccessor, CGroup)
            Return anUserLevel < GetLevel("WriteLevel") OrElse (lGroup IsNot Nothing AndAlso lGroup.IsLockedFor(anUserLevel))
        End Function

        Protected Function IsReadable(ByVal anUserLevel As Integer) As Boolean
            Dim lParameter As IGUIParameter = ItemParameter()
            Return lParameter IsNot Nothing AndAlso lParameter.IsReadable AndAlso IsVisible(anUserLevel)
        End Function

        Protected Function IsExecutable(ByVal anUserLevel As Integer) As Boolean
            Dim lParameter As IGUIParameter = ItemParameter()
            Return lParameter IsNot Nothing AndAlso lParameter.IsExecutable AndAlso Not IsLocked(anUserLevel)
        End Function

        Friend Function ItemParameter() As IGUIParameter
            If m_Type <> "_PARAMETER" OrElse m_ItemAccessor Is Nothing Then Return Nothing
            Return m_ItemAccessor.GetParameter(m_Key)
        End Function
    End Class

    ''' <summary>A node of the mirror's group tree, with its items and child groups.</summary>
    Public MustInherit Class CGroup
        Inherits CProcessGroup
        Implements IGroupItemAccessor

        Private ReadOnly m_GlobalData As IMirrorGlobalData
        Friend ReadOnly m_Props As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Friend ReadOnly m_Items As New ArrayList
        Friend ReadOnly m_Separators As New Dictionary(Of String, CSeparator)
        Private m_IsModified As Boolean
        Private m_IsInvalid As Boolean

        Protected Sub New(ByVal aGlobalData As IMirrorGlobalData)
            m_GlobalData = aGlobalData
        End Sub

        Protected Sub New(ByVal aGroup As CGroup)
            m_GlobalData = aGroup.m_GlobalData
            m_Id = aGroup.m_Id
            m_Parent = aGroup.m_Parent
            For Each lPair As KeyValuePair(Of String, String) In aGroup.m_Props
                m_Props(lPair.Key) = lPair.Value
            Next
            m_Items.AddRange(aGroup.m_Items)
            m_Children.AddRange(aGroup.m_Children)
            For Each lPair As KeyValuePair(Of String, CSeparator) In aGroup.m_Separators
                m_Separators(lPair.Key) = lPair.Value
            Next
        End Sub

        Protected MustOverride Function CreateGroupItem() As CGroupItem
        Protected MustOverride Function CreateSeparator(ByVal astrName As String) As CSeparator
        Public MustOverride Function Clone() As IProcessObject

        Friend ReadOnly Property Mirror() As CMirror
            Get
                Return TryCast(m_GlobalData, CMirror)
            End Get
        End Property

        Protected ReadOnly Property ItemList() As ArrayList
            Get
                Return m_Items
            End Get
        End Property

        ''' <summary>The parameters of this group's items, in item order.</summary>
        Protected ReadOnly Property ParametersList() As ArrayList
            Get
                Dim lList As New ArrayList
                For Each lItem As CGroupItem In m_Items
                    Dim lParameter As IGUIParameter = lItem.ItemParameter()
                    If lParameter IsNot Nothing Then lList.Add(lParameter)
                Next
                Return lList
            End Get
        End Property

        ''' <summary>The next sibling; after the last one the parent's first child follows again.</summary>
        Protected ReadOnly Property Successor() As CProcessGroup
            Get
                If m_Parent Is Nothing Then Return Nothing
                Dim lIndex As Integer = m_Parent.m_Children.IndexOf(Me)
                Return m_Parent.m_Children((lIndex + 1) Mod m_Parent.m_Children.Count)
            End Get
        End Property

        Protected ReadOnly Property Environment() As CAppEnvironment
            Get
                Return Mirror.Environment
            End Get
        End Property

        Public ReadOnly Property IsControl() As Boolean
            Get
                Return GetPropertyString("Control") = "true"
            End Get
        End Property

        Protected ReadOnly Property IsModified() As Boolean
            Get
                Return m_IsModified
            End Get
        End Property

        Protected ReadOnly Property IsInvalid() As Boolean
            Get
                Return m_IsInvalid
            End Get
        End Property

        Protected Function GetPropertyString(ByVal astrProperty As String) As String
            Dim lValue As String = Nothing
            If Not m_Props.TryGetValue(astrProperty, lValue) Then Return String.Empty
            Return Mirror.ResolveText(lValue)
        End Function

        Protected Function GetPropertyString(ByVal astrItemKey As String, ByVal astrProperty As String) As String
            For Each lItem As CGroupItem In m_Items
                If lItem.Key = astrItemKey Then
                    Dim lValue As String = Nothing
                    If lItem.m_Props.TryGetValue(astrProperty, lValue) Then Return Mirror.ResolveText(lValue)
                    Return String.Empty
                End If
            Next
            Return String.Empty
        End Function

        Protected Function GetItemOfParameter(ByVal astrParameterName As String) As CGroupItem
            For Each lItem As CGroupItem In m_Items
                If lItem.m_Type <> "_PARAMETER" Then Continue For
                Dim lParameter As CParameter = Mirror.FindParameter(lItem.Key)
                If lItem.Key = astrParameterName OrElse (lParameter IsNot Nothing AndAlso lParameter.TagName = astrParameterName) Then Return lItem
            Next
            Return Nothing
        End Function

        ''' <summary>The value last read from the device or project; empty when the value is invalid.</summary>
        Protected Function GetPersistentValue(ByVal astrParameterName As String) As String
            Dim lItem As CGroupItem = GetItemOfParameter(astrParameterName)
            If lItem Is Nothing Then Return String.Empty
            Dim lParameter As CParameter = Mirror.FindParameter(lItem.Key)
            If lParameter Is Nothing OrElse lParameter.Invalid Then Return String.Empty
            Return lParameter.PersistentValue.ToString()
        End Function

        Protected Function GetExternalControlDepend() As CFunctionDepend
            Dim lFunction As String = GetPropertyString("ExternalControl")
            If lFunction.Length = 0 Then Return Nothing
            Return New CFunctionDepend(lFunction)
        End Function

        Public Function IsVisible(ByVal anUserLevel As Integer) As Boolean
            Return anUserLevel >= GetLevel("VisibleLevel")
        End Function

        Public Function IsPrintable(ByVal anUserLevel As Integer) As Boolean
            Return GetPropertyString("Printable") <> "false"
        End Function

        Protected Function IsLocked(ByVal anUserLevel As Integer) As Boolean
            Return anUserLevel < GetLevel("WriteLevel")
        End Function

        Friend Function IsLockedFor(ByVal anUserLevel As Integer) As Boolean
            Return IsLocked(anUserLevel)
        End Function

        Protected Function IsExpanded(ByVal anUserLevel As Integer) As Boolean
            Return GetPropertyString("Expanded") = "true"
        End Function

        Public Function IsReadable(ByVal anUserLevel As Integer, ByVal abChildren As Boolean) As Boolean
            Return Parameters(abChildren, anUserLevel, True).Count > 0
        End Function

        Public Function IsWriteable(ByVal anUserLevel As Integer, ByVal abChildren As Boolean) As Boolean
            Return Parameters(abChildren, anUserLevel, False).Count > 0
        End Function

        Public Function IsInvalidModified(ByVal abChildren As Boolean, ByVal anUserLevel As Integer) As Boolean
            For Each lParameter As CParameter In Parameters(abChildren, anUserLevel, Nothing)
                If lParameter.Invalid AndAlso lParameter.Modified Then Return True
            Next
            Return False
        End Function

        Protected Function IsValidModified(ByVal abChildren As Boolean, ByVal anUserLevel As Integer) As Boolean
            For Each lParameter As CParameter In Parameters(abChildren, anUserLevel, Nothing)
                If Not lParameter.Invalid AndAlso lParameter.Modified Then Return True
            Next
            Return False
        End Function

        ''' <summary>Refreshes the modified and invalid flags from the parameters (and child groups).</summary>
        Public Sub UpdateState(ByVal abChildren As Boolean)
            m_IsModified = False
            m_IsInvalid = False
            For Each lParameter As CParameter In Parameters(False, Integer.MaxValue, Nothing)
                m_IsModified = m_IsModified OrElse lParameter.Modified
                m_IsInvalid = m_IsInvalid OrElse lParameter.Invalid
            Next
            If Not abChildren Then Return
            For Each lChild As CGroup In m_Children
                lChild.UpdateState(True)
                m_IsModified = m_IsModified OrElse lChild.m_IsModified
                m_IsInvalid = m_IsInvalid OrElse lChild.m_IsInvalid
            Next
        End Sub

        Protected Function DoPreEdit() As Boolean
            Return Parameters(False, Integer.MaxValue, False).Count > 0
        End Function

        Protected Function DoPostEdit() As Boolean
            For Each lParameter As CParameter In Parameters(False, Integer.MaxValue, Nothing)
                lParameter.Validate()
            Next
            UpdateState(False)
            Return Not m_IsInvalid
        End Function

        Private Function GetLevel(ByVal astrProperty As String) As Integer
            Dim lLevel As Integer
            If Integer.TryParse(GetPropertyString(astrProperty), lLevel) Then Return lLevel
            Return 0
        End Function

        ''' <summary>
        ''' The parameters of the visible items at the user level (with those of child groups if
        ''' asked), filtered to readable (True), writeable and unlocked (False) or all (Nothing).
        ''' </summary>
        Friend Function Parameters(ByVal abChildren As Boolean, ByVal anUserLevel As Integer, ByVal abReadable As Boolean?) As List(Of CParameter)
            Dim lResult As New List(Of CParameter)
            If Not IsVisible(anUserLevel) Then Return lResult
            For Each lItem As CGroupItem In m_Items
                If lItem.m_Type <> "_PARAMETER" OrElse Not lItem.IsVisible(anUserLevel) Then Continue For
                Dim lParameter As CParameter = Mirror.FindParameter(lItem.Key)
                If lParameter Is Nothing OrElse lResult.Contains(lParameter) Then Continue For
                If abReadable.HasValue Then
                    If abReadable.Value AndAlso Not lParameter.CanRead Then Continue For
                    If Not abReadable.Value AndAlso (Not lParameter.CanWrite OrElse anUserLevel < lItem.GetLevel("WriteLevel") OrElse IsLocked(anUserLevel)) Then Continue For
                End If
                lResult.Add(lParameter)
            Next
            If abChildren Then
                For Each lChild As CGroup In m_Children
                    For Each lParameter As CParameter In lChild.Parameters(True, anUserLevel, abReadable)
                        If Not lResult.Contains(lParameter) Then lResult.Add(lParameter)
                    Next
                Next
            End If
            Return lResult
        End Function

        Friend Function NewItem() As CGroupItem
            Return CreateGroupItem()
        End Function

        Friend Function NewSeparator(ByVal astrName As String) As CSeparator
            Return CreateSeparator(astrName)
        End Function

        Private Function GetParameter(ByVal astrKey As String) As IGUIParameter Implements IGroupItemAccessor.GetParameter
            Return TryCast(Mirror.FindParameter(astrKey), IGUIParameter)
        End Function

        Private Function GetSeparator(ByVal astrKey As String) As IGUISeparator Implements IGroupItemAccessor.GetSeparator
            Dim lSeparator As CSeparator = Nothing
            If Not m_Separators.TryGetValue(astrKey, lSeparator) Then Return Nothing
            Return TryCast(lSeparator, IGUISeparator)
        End Function
    End Class

End Namespace
