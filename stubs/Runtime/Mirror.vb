' Stand-in for the mirror of the data model library (MIDETRA.DTM.Model.DataModel.CMirror): the
' in-memory image of the device built from DTMDataModel.xml, with its dictionary and tables,
' recordings, observers, validation and the read/write orders it hands to the server.
Imports System.Threading
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.GUI.[Interface].Remoting
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataServer

Namespace MIDETRA.DTM.Model.DataModel

    Public MustInherit Class CMirror
        Inherits CProcessMirror
        Implements IMirrorGlobalData, IProcessHistory

        Protected m_nUserLevel As Integer = 4

        Private ReadOnly m_Server As CTransServer
        Private ReadOnly m_Blocks As New CProcessBlockList
        Private ReadOnly m_Roots As New List(Of CGroup)
        Private ReadOnly m_Parameters As New Dictionary(Of String, CParameter)
        Private ReadOnly m_Dictionaries As New Dictionary(Of Integer, Dictionary(Of String, String))
        Private ReadOnly m_CallContext As New CCallContext
        Private ReadOnly m_Recordings As New Dictionary(Of String, List(Of KeyValuePair(Of CParameter, CProcessValue)))
        Private ReadOnly m_RecordedModified As New Dictionary(Of String, List(Of CParameter))
        Private ReadOnly m_GroupTriggers As New Dictionary(Of String, List(Of CProcessTrigger))
        Private ReadOnly m_ControlTriggers As New Dictionary(Of String, List(Of CProcessTrigger))
        Private ReadOnly m_GlobalTriggers As New List(Of CProcessTrigger)
        Private ReadOnly m_CyclicReads As New Dictionary(Of String, KeyValuePair(Of CCyclicJob, Timer))
        Private m_Database As CTrovisModelDatabase
        Private m_Language As Integer
        Private m_Environment As CAppEnvironment
        Private m_SystemTag As String = String.Empty
        Private m_DeviceName As String = String.Empty

        Protected Sub New(ByVal aServer As CTransServer)
            m_Server = aServer
            m_Language = aServer.CurrentLanguage
        End Sub

#Region "Overridables"
        Protected MustOverride Function CreateBlock() As CProcessBlock
        Protected MustOverride Function CreateGroup() As CProcessGroup
        Protected MustOverride Function CreateEnvironment() As CAppEnvironment
        Protected MustOverride Function CreateIComParameter(ByVal aTransId As IProcessTransId) As CProcessTag
        Protected MustOverride ReadOnly Property EventLog() As IEventLog
        Protected MustOverride Sub SetLogErrorMode(ByVal nLoggingMode As Integer)
        Public MustOverride Function GetGlobalUnkown(ByVal astrKey As String) As Object Implements IMirrorGlobalData.GetGlobalUnkown

        Protected Overridable Function CheckGroupReadCondition(ByVal aGroup As CGroup, ByVal abReadChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
            Return True
        End Function

        Protected Overridable Function CheckGroupWriteCondition(ByVal aGroup As CGroup, ByVal abWriteChildren As Boolean, ByVal aProgress As CCommunicationProgress) As Boolean
            Return True
        End Function

        ''' <summary>True when every parameter of the list is writeable and none is invalid and modified.</summary>
        Protected Overridable Function IsParamListWriteable(ByVal aParamList As CProcessTagList, ByVal aProgress As CCommunicationProgress) As Boolean
            For i As Integer = 0 To aParamList.Count - 1
                Dim lParameter As CParameter = CType(aParamList(i), CParameter)
                If Not lParameter.CanWrite OrElse (lParameter.Invalid AndAlso lParameter.Modified) Then Return False
            Next
            Return True
        End Function

        Protected Overridable Function DoneReadGroup(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
            Return True
        End Function

        Protected Overridable Function DoneReadParamList(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
            Return True
        End Function

        Protected Overridable Function DoneWriteGroup(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
            Return True
        End Function

        Protected Overridable Function DoneWriteParamList(ByVal aTransClient As CTransClient, ByVal aOrder As CProcessOrder) As Boolean
            Return True
        End Function

        ''' <summary>Every parameter of the mirror; validation runs over this list.</summary>
        Public Overridable ReadOnly Property ValidateParamList() As CProcessTagList
            Get
                Dim lList As New CProcessTagList
                For Each lParameter As CParameter In m_Parameters.Values
                    lList.Add(lParameter)
                Next
                Return lList
            End Get
        End Property
#End Region

#Region "Model"
        ''' <summary>Builds blocks, parameters, groups and dictionaries from the model database.</summary>
        Friend Sub Load(ByVal aDatabase As CTrovisModelDatabase)
            m_Database = aDatabase
            Dim lRoot As XmlElement = aDatabase.Document.DocumentElement
            For Each lBlockNode As XmlElement In lRoot.SelectNodes("Block")
                Dim lBlock As CBlock = CType(CreateBlock(), CBlock)
                lBlock.m_Name = lBlockNode.GetAttribute("name")
                lBlock.m_Key = New CProcessKey(lBlock.m_Name, String.Empty, String.Empty)
                For Each lNode As XmlElement In lBlockNode.SelectNodes("Parameter")
                    Dim lType As TypeCode = TypeCode.String
                    If lNode.HasAttribute("type") Then lType = CType([Enum].Parse(GetType(TypeCode), lNode.GetAttribute("type")), TypeCode)
                    Dim lParameter As CParameter = CType(lBlock.AddTag(lNode.GetAttribute("name"), lType), CParameter)
                    For Each lAttribute As XmlAttribute In lNode.Attributes
                        If lAttribute.Name <> "name" AndAlso lAttribute.Name <> "type" AndAlso lAttribute.Name <> "value" Then lParameter.SetProperty(lAttribute.Name, lAttribute.Value)
                    Next
                    If lNode.HasAttribute("value") Then lParameter.SetDeviceValue(lNode.GetAttribute("value"))
                    m_Parameters(lParameter.Key) = lParameter
                Next
                m_Blocks.Add(lBlock)
            Next
            For Each lGroupNode As XmlElement In lRoot.SelectNodes("Group")
                m_Roots.Add(LoadGroup(lGroupNode, Nothing))
            Next
            For Each lDictionaryNode As XmlElement In lRoot.SelectNodes("Dictionary")
                Dim lTexts As New Dictionary(Of String, String)
                For Each lText As XmlElement In lDictionaryNode.SelectNodes("Text")
                    lTexts(lText.GetAttribute("key")) = lText.InnerText
                Next
                m_Dictionaries(Integer.Parse(lDictionaryNode.GetAttribute("language"))) = lTexts
            Next
            UpdateAllStates()
        End Sub

        Private Function LoadGroup(ByVal aNode As XmlElement, ByVal aParent As CGroup) As CGroup
            Dim lGroup As CGroup = CType(CreateGroup(), CGroup)
            lGroup.m_Id = aNode.GetAttribute("id")
            lGroup.m_Parent = aParent
            For Each lAttribute As XmlAttribute In aNode.Attributes
                If lAttribute.Name <> "id" Then lGroup.m_Props(lAttribute.Name) = lAttribute.Value
            Next
            For Each lNode As XmlNode In aNode.ChildNodes
                Dim lElement As XmlElement = TryCast(lNode, XmlElement)
                If lElement Is Nothing Then Continue For
                If lElement.Name = "Group" Then
                    lGroup.m_Children.Add(LoadGroup(lElement, lGroup))
                ElseIf lElement.Name = "Item" Then
                    Dim lItem As CGroupItem = lGroup.NewItem()
                    lItem.m_Key = lElement.GetAttribute("key")
                    lItem.m_Type = If(lElement.HasAttribute("type"), lElement.GetAttribute("type"), "_PARAMETER")
                    For Each lAttribute As XmlAttribute In lElement.Attributes
                        lItem.m_Props(lAttribute.Name) = lAttribute.Value
                    Next
                    lGroup.m_Items.Add(lItem)
                    If lItem.m_Type = "_SEPARATOR" Then
                        Dim lSeparator As CSeparator = lGroup.NewSeparator(lItem.m_Key)
                        lSeparator.m_Label = lElement.GetAttribute("Label")
                        lSeparator.m_Mirror = Me
                        lGroup.m_Separators(lItem.m_Key) = lSeparator
                    End If
                End If
            Next
            Return lGroup
        End Function

        ''' <summary>A parameter by "BLOCK.NAME" or, failing that, by its name alone.</summary>
        Friend Function FindParameter(ByVal astrName As String) As CParameter
            If astrName Is Nothing Then Return Nothing
            Dim lParameter As CParameter = Nothing
            If m_Parameters.TryGetValue(astrName, lParameter) Then Return lParameter
            For Each lCandidate As CParameter In m_Parameters.Values
                If lCandidate.TagName = astrName Then Return lCandidate
            Next
            Return Nothing
        End Function

        Friend ReadOnly Property MirrorEventLog() As IEventLog
            Get
                Return EventLog
            End Get
        End Property

        Protected ReadOnly Property Blocks() As CProcessBlockList
            Get
                Return m_Blocks
            End Get
        End Property

        Protected ReadOnly Property CallContext() As CCallContext
            Get
                Return m_CallContext
            End Get
        End Property

        Protected ReadOnly Property ParamHistory() As IProcessHistory
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Environment() As CAppEnvironment
            Get
                If m_Environment Is Nothing Then m_Environment = CreateEnvironment()
                Return m_Environment
            End Get
        End Property

        Protected Function GetParameter(ByVal astrName As String) As CProcessTag
            Return FindParameter(astrName)
        End Function

        Protected Function GetRootGroup(ByVal astrId As String) As CProcessGroup
            For Each lGroup As CGroup In m_Roots
                If lGroup.Id = astrId Then Return lGroup
            Next
            Return Nothing
        End Function

        Protected Function GetGroup(ByVal astrId As String) As CProcessGroup
            For Each lRoot As CGroup In m_Roots
                Dim lGroup As CGroup = FindGroup(lRoot, astrId)
                If lGroup IsNot Nothing Then Return lGroup
            Next
            Return Nothing
        End Function

        Private Shared Function FindGroup(ByVal aGroup As CGroup, ByVal astrId As String) As CGroup
            If aGroup.Id = astrId Then Return aGroup
            For Each lChild As CGroup In aGroup.m_Children
                Dim lFound As CGroup = FindGroup(lChild, astrId)
                If lFound IsNot Nothing Then Return lFound
            Next
            Return Nothing
        End Function

        Friend Sub UpdateAllStates()
            For Each lRoot As CGroup In m_Roots
                lRoot.UpdateState(True)
            Next
        End Sub
#End Region

#Region "Texts and tables"
        Friend Function SetLanguage(ByVal anLCID As Integer) As Boolean
            m_Language = anLCID
            Return m_Dictionaries.ContainsKey(anLCID)
        End Function

        Protected ReadOnly Property LanguageId() As String
            Get
                Return m_Language.ToString()
            End Get
        End Property

        ''' <summary>The text of a key in the current language; empty when there is none.</summary>
        Public Function GetDictonaryText(ByVal astrKey As String) As String
            Dim lTexts As Dictionary(Of String, String) = Nothing
            Dim lText As String = Nothing
            If m_Dictionaries.TryGetValue(m_Language, lTexts) AndAlso lTexts.TryGetValue(astrKey, lText) Then Return lText
            Return String.Empty
        End Function

        ''' <summary>A model text: "$key" stands for the dictionary text of key.</summary>
        Friend Function ResolveText(ByVal astrText As String) As String
            If astrText Is Nothing OrElse Not astrText.StartsWith("$") Then Return astrText
            Dim lText As String = GetDictonaryText(astrText.Substring(1))
            Return If(lText.Length = 0, astrText.Substring(1), lText)
        End Function

        Private Function Table(ByVal astrName As String) As List(Of Dictionary(Of String, String))
            If m_Database Is Nothing Then Return New List(Of Dictionary(Of String, String))
            Dim lRows As List(Of Dictionary(Of String, String)) = m_Database.FindRows(astrName)
            Return If(lRows, New List(Of Dictionary(Of String, String)))
        End Function

        Private Function TableItem(ByVal astrTable As String, ByVal astrKey As String) As String
            For Each lRow As Dictionary(Of String, String) In Table(astrTable)
                Dim lKey As String = Nothing
                If lRow.TryGetValue("Key", lKey) AndAlso lKey = astrKey AndAlso lRow.ContainsKey("Entry") Then Return lRow("Entry")
            Next
            Return String.Empty
        End Function

        Public Function GetMainTableItem(ByVal astrKey As String) As String
            Return TableItem("_MAINTABLE", astrKey)
        End Function

        Public Function GetMainTableItems(ByVal abIgnoreEmpty As Boolean) As Hashtable
            Dim lItems As New Hashtable
            For Each lRow As Dictionary(Of String, String) In Table("_MAINTABLE")
                Dim lKey As String = Nothing
                If Not lRow.TryGetValue("Key", lKey) OrElse (abIgnoreEmpty AndAlso lKey.Length = 0) Then Continue For
                lItems(lKey) = If(lRow.ContainsKey("Entry"), lRow("Entry"), String.Empty)
            Next
            Return lItems
        End Function

        Public Function GetSDCTableItem(ByVal astrKey As String) As String
            Return TableItem("_SDC_", astrKey)
        End Function

        ''' <summary>True when an entry of the main table refers to the parameter.</summary>
        Public Function IsReferencedMainParameter(ByVal astrName As String) As Boolean
            Return GetMainTableItems(True).ContainsValue(astrName)
        End Function
#End Region

#Region "User, instance and validation"
        Public ReadOnly Property UserLevel() As Integer
            Get
                Return m_nUserLevel
            End Get
        End Property

        Public Sub SetUserLevelFromUserRole(ByVal aRole As UserRoleStates)
            Select Case aRole
                Case UserRoleStates.Operator : m_nUserLevel = 1
                Case UserRoleStates.Service : m_nUserLevel = 2
                Case UserRoleStates.Specialist : m_nUserLevel = 3
                Case UserRoleStates.Planning : m_nUserLevel = 4
                Case UserRoleStates.OemService : m_nUserLevel = 5
                Case UserRoleStates.Administrator : m_nUserLevel = 6
            End Select
        End Sub

        Public Sub SetInstanceInfo(ByVal astrSystemTag As String, ByVal astrDeviceName As String)
            m_SystemTag = astrSystemTag
            m_DeviceName = astrDeviceName
        End Sub

        Public ReadOnly Property InstanceInfo() As String
            Get
                Return m_SystemTag & ":" & m_DeviceName
            End Get
        End Property

        ''' <summary>Validates the parameters of ValidateParamList against their ranges.</summary>
        Protected Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
            m_CallContext.OriginAction = aAction
            Dim lList As CProcessTagList = ValidateParamList
            For i As Integer = 0 To lList.Count - 1
                CType(lList(i), CParameter).Validate()
            Next
            UpdateAllStates()
        End Sub

        Protected Sub NotifyGlobalValidate(ByVal aAction As CCallContext.eAction)
            DoGlobalValidate(aAction)
        End Sub

        Protected Sub ResolveTagsWait(ByVal abWait As Boolean)
            UpdateAllStates()
        End Sub

        Friend Sub GlobalValidate(ByVal aAction As CCallContext.eAction)
            DoGlobalValidate(aAction)
        End Sub

        Protected Function SetValueWait(ByVal aTag As CProcessTag, ByVal aValue As CProcessValue, ByVal abNotify As Boolean) As Boolean
            Dim lParameter As CParameter = TryCast(aTag, CParameter)
            If lParameter Is Nothing OrElse aValue Is Nothing OrElse aValue.IsEmpty Then Return False
            lParameter.Restore(aValue, Not aValue.Equals(lParameter.PersistentValue))
            UpdateAllStates()
            If abNotify Then NotifyChanged(lParameter)
            Return True
        End Function
#End Region

#Region "Recording"
        ''' <summary>Keeps every parameter's value under the id until it is stopped or restored.</summary>
        Public Sub StartRecording(ByVal astrId As String)
            Dim lValues As New List(Of KeyValuePair(Of CParameter, CProcessValue))
            Dim lModified As New List(Of CParameter)
            For Each lParameter As CParameter In m_Parameters.Values
                lValues.Add(New KeyValuePair(Of CParameter, CProcessValue)(lParameter, lParameter.CurrentValue))
                If lParameter.Modified Then lModified.Add(lParameter)
            Next
            m_Recordings(astrId) = lValues
            m_RecordedModified(astrId) = lModified
        End Sub

        Public Sub StopRecording(ByVal astrId As String, ByVal abDelete As Boolean)
            If Not abDelete Then Return
            m_Recordings.Remove(astrId)
            m_RecordedModified.Remove(astrId)
        End Sub

        Public Sub RestoreRecorded(ByVal astrId As String)
            If Not m_Recordings.ContainsKey(astrId) Then Return
            For Each lPair As KeyValuePair(Of CParameter, CProcessValue) In m_Recordings(astrId)
                Dim lChanged As Boolean = Not lPair.Key.CurrentValue.Equals(lPair.Value)
                lPair.Key.Restore(lPair.Value, m_RecordedModified(astrId).Contains(lPair.Key))
                If lChanged Then NotifyChanged(lPair.Key)
            Next
            m_Recordings.Remove(astrId)
            m_RecordedModified.Remove(astrId)
            UpdateAllStates()
        End Sub
#End Region

#Region "Observers"
        Private Shared Function AddTrigger(ByVal aTable As Dictionary(Of String, List(Of CProcessTrigger)), ByVal astrId As String, ByVal aTrigger As CProcessTrigger) As Boolean
            If Not aTable.ContainsKey(astrId) Then aTable(astrId) = New List(Of CProcessTrigger)
            If aTable(astrId).Contains(aTrigger) Then Return False
            aTable(astrId).Add(aTrigger)
            Return True
        End Function

        Private Shared Function RemoveTrigger(ByVal aTable As Dictionary(Of String, List(Of CProcessTrigger)), ByVal astrId As String, ByVal aTrigger As CProcessTrigger) As Boolean
            Return aTable.ContainsKey(astrId) AndAlso aTable(astrId).Remove(aTrigger)
        End Function

        Protected Function RegisterControling(ByVal aContext As CParameter.eControlingContext, ByVal astrGroupId As String, ByVal aTrigger As CProcessTrigger) As Boolean
            If GetGroup(astrGroupId) Is Nothing Then Return False
            Return AddTrigger(m_ControlTriggers, astrGroupId, aTrigger)
        End Function

        Protected Function DeregisterControling(ByVal aContext As CParameter.eControlingContext, ByVal astrGroupId As String, ByVal aTrigger As CProcessTrigger) As Boolean
            Return RemoveTrigger(m_ControlTriggers, astrGroupId, aTrigger)
        End Function

        ''' <summary>The trigger hears of changes in the group; with abNotify it hears of every parameter now.</summary>
        Protected Function RegisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As CProcessTrigger, ByVal abNotify As Boolean) As Boolean
            Dim lGroup As CGroup = CType(GetGroup(astrGroupId), CGroup)
            If lGroup Is Nothing Then Return False
            Dim lAdded As Boolean = AddTrigger(m_GroupTriggers, astrGroupId, aTrigger)
            If abNotify Then
                For Each lParameter As CParameter In lGroup.Parameters(True, Integer.MaxValue, Nothing)
                    aTrigger.OnTagChanged(lParameter.TagName)
                Next
            End If
            Return lAdded
        End Function

        Protected Function DeregisterGroup(ByVal astrGroupId As String, ByVal astrAspect As String, ByVal aTrigger As CProcessTrigger, ByVal abNotify As Boolean) As Boolean
            Return RemoveTrigger(m_GroupTriggers, astrGroupId, aTrigger)
        End Function

        Friend Sub RegisterGlobal(ByVal aTrigger As CProcessTrigger)
            If Not m_GlobalTriggers.Contains(aTrigger) Then m_GlobalTriggers.Add(aTrigger)
        End Sub

        Friend Sub DeregisterGlobal(ByVal aTrigger As CProcessTrigger)
            m_GlobalTriggers.Remove(aTrigger)
        End Sub

        ''' <summary>Tells every trigger of a group holding the parameter (or of its parents), and the global ones, once.</summary>
        Friend Sub NotifyChanged(ByVal aParameter As CParameter)
            Dim lTriggers As New List(Of CProcessTrigger)(m_GlobalTriggers)
            Dim lIds As New List(Of String)
            For Each lRoot As CGroup In m_Roots
                CollectGroupIds(lRoot, aParameter, lIds)
            Next
            For Each lId As String In lIds
                For Each lTable As Dictionary(Of String, List(Of CProcessTrigger)) In New Dictionary(Of String, List(Of CProcessTrigger))() {m_GroupTriggers, m_ControlTriggers}
                    If Not lTable.ContainsKey(lId) Then Continue For
                    For Each lTrigger As CProcessTrigger In lTable(lId)
                        If Not lTriggers.Contains(lTrigger) Then lTriggers.Add(lTrigger)
                    Next
                Next
            Next
            For Each lTrigger As CProcessTrigger In lTriggers
                lTrigger.OnTagChanged(aParameter.TagName)
            Next
        End Sub

        Private Shared Function CollectGroupIds(ByVal aGroup As CGroup, ByVal aParameter As CParameter, ByVal aIds As List(Of String)) As Boolean
            Dim lHolds As Boolean = aGroup.Parameters(False, Integer.MaxValue, Nothing).Contains(aParameter)
            For Each lChild As CGroup In aGroup.m_Children
                lHolds = CollectGroupIds(lChild, aParameter, aIds) OrElse lHolds
            Next
            If lHolds Then aIds.Add(aGroup.Id)
            Return lHolds
        End Function
#End Region

#Region "Orders"
        Private Function NewCommandList(ByVal aOrder As COrder, ByVal astrInvokeId As String, ByVal aParameters As IEnumerable(Of CParameter)) As CAsyncCommandList
            Dim lList As New CAsyncCommandList(aOrder, astrInvokeId, astrInvokeId, aOrder.IsComplete())
            lList.m_Server = m_Server
            For Each lParameter As CParameter In aParameters
                lList.Add(New CCommand(lParameter, If(aOrder.IsRead, CCommand.eType.kRead, CCommand.eType.kWrite)))
            Next
            Return lList
        End Function

        Private Function SubmitGroup(ByVal abRead As Boolean, ByVal astrGuiId As String, ByVal aGroup As CGroup, ByVal abChildren As Boolean, ByVal aJob As CCyclicJob) As Boolean
            Dim lProgress As New CCommunicationProgress(astrGuiId, aJob IsNot Nothing)
            If abRead AndAlso Not CheckGroupReadCondition(aGroup, abChildren, lProgress) Then Return False
            If Not abRead AndAlso Not CheckGroupWriteCondition(aGroup, abChildren, lProgress) Then Return False
            Dim lParameters As List(Of CParameter) = aGroup.Parameters(abChildren, m_nUserLevel, abRead)
            If lParameters.Count = 0 Then Return False
            Dim lOrder As New COrder(abRead, True, False, lProgress, New CTransGroup(astrGuiId, aJob))
            Return m_Server.Submit(NewCommandList(lOrder, astrGuiId, lParameters))
        End Function

        Protected Function ReadGroup(ByVal astrGuiId As String, ByVal aGroup As CGroup, ByVal abReadChildren As Boolean) As Boolean
            Return SubmitGroup(True, astrGuiId, aGroup, abReadChildren, Nothing)
        End Function

        Protected Function WriteGroup(ByVal astrGuiId As String, ByVal aGroup As CGroup, ByVal abWriteChildren As Boolean) As Boolean
            Return SubmitGroup(False, astrGuiId, aGroup, abWriteChildren, Nothing)
        End Function

        Protected Function WriteParameter(ByVal astrGuiId As String, ByVal astrName As String) As Boolean
            Dim lParameter As CParameter = FindParameter(astrName)
            If lParameter Is Nothing Then Return False
            Dim lProgress As New CCommunicationProgress(astrGuiId, False)
            Dim lList As New CProcessTagList
            lList.Add(lParameter)
            If Not IsParamListWriteable(lList, lProgress) Then Return False
            Dim lOrder As New COrder(False, False, False, lProgress, New CTransClient(astrGuiId))
            Return m_Server.Submit(NewCommandList(lOrder, astrGuiId, New CParameter() {lParameter}))
        End Function

        ''' <summary>An order over every readable (or writeable) parameter, for online up/download.</summary>
        Friend Function CompleteCommandList(ByVal abRead As Boolean, ByVal astrInvokeId As String) As CAsyncCommandList
            Dim lParameters As New List(Of CParameter)
            For Each lParameter As CParameter In m_Parameters.Values
                If If(abRead, lParameter.CanRead, lParameter.CanWrite) Then lParameters.Add(lParameter)
            Next
            If lParameters.Count = 0 Then Return Nothing
            Dim lOrder As New COrder(abRead, False, True, New CCommunicationProgress(astrInvokeId, False), New CTransClient(astrInvokeId))
            Return NewCommandList(lOrder, astrInvokeId, lParameters)
        End Function

        Friend Sub OrderCompleted(ByVal aOrder As COrder)
            If aOrder.IsGroup Then
                If aOrder.IsRead Then DoneReadGroup(aOrder.Client, aOrder) Else DoneWriteGroup(aOrder.Client, aOrder)
            Else
                If aOrder.IsRead Then DoneReadParamList(aOrder.Client, aOrder) Else DoneWriteParamList(aOrder.Client, aOrder)
            End If
        End Sub

        Protected Function CancelTransaction(ByVal astrGuiId As String) As Boolean
            Return m_Server.CancelTransaction(astrGuiId)
        End Function

        ''' <summary>Reads the group every anMilliseconds until the GUI stops it.</summary>
        Protected Function StartReadGroupCyclic(ByVal astrGuiId As String, ByVal aGroup As CGroup, ByVal abReadChildren As Boolean, ByVal abNotify As Boolean, ByVal anMilliseconds As Integer) As Boolean
            If aGroup Is Nothing OrElse anMilliseconds <= 0 Then Return False
            StopReadGroupCyclic(astrGuiId, False)
            Dim lJob As New CCyclicJob
            Dim lTimer As New Timer(Sub(aState As Object)
                                        If lJob.IsStopped OrElse Not Monitor.TryEnter(lJob) Then Return
                                        Try
                                            SubmitGroup(True, astrGuiId, aGroup, abReadChildren, lJob)
                                        Catch ex As Exception
                                            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
                                        Finally
                                            Monitor.Exit(lJob)
                                        End Try
                                    End Sub, Nothing, 0, anMilliseconds)
            SyncLock m_CyclicReads
                m_CyclicReads(astrGuiId) = New KeyValuePair(Of CCyclicJob, Timer)(lJob, lTimer)
            End SyncLock
            Return True
        End Function

        Protected Function StopReadGroupCyclic(ByVal astrGuiId As String, ByVal abWait As Boolean) As Boolean
            Dim lRead As KeyValuePair(Of CCyclicJob, Timer)
            SyncLock m_CyclicReads
                If Not m_CyclicReads.TryGetValue(astrGuiId, lRead) Then Return False
                m_CyclicReads.Remove(astrGuiId)
            End SyncLock
            lRead.Key.Stop()
            lRead.Value.Dispose()
            SyncLock lRead.Key
            End SyncLock
            Return True
        End Function

        Friend Sub StopAllCyclic()
            Dim lIds As List(Of String)
            SyncLock m_CyclicReads
                lIds = New List(Of String)(m_CyclicReads.Keys)
            End SyncLock
            For Each lId As String In lIds
                StopReadGroupCyclic(lId, True)
            Next
        End Sub
#End Region

    End Class

End Namespace
