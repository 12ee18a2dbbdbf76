' Stand-in for the data server and communication model libraries (MIDETRA.DTM.Model.DataServer,
' MIDETRA.DTM.Model.CommunicationModel): the transaction server that starts the model and mirror,
' takes the mirror's orders as command lists, hands them to the derived server and brings the
' results back into the parameters.
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel

Namespace MIDETRA.DTM.Model.CommunicationModel

    ''' <summary>The result of a command: 0 for success, else a communication error number.</summary>
    Public MustInherit Class CCommandStatus
        Private ReadOnly m_Code As Integer
        Private ReadOnly m_Text As String

        Protected Sub New(ByVal anCode As Integer, ByVal astrText As String)
            m_Code = anCode
            m_Text = astrText
        End Sub

        Public ReadOnly Property Code() As Integer
            Get
                Return m_Code
            End Get
        End Property

        Public ReadOnly Property Text() As String
            Get
                Return m_Text
            End Get
        End Property

        Public ReadOnly Property CommunicationStatus() As Integer
            Get
                Return m_Code
            End Get
        End Property

        ''' <summary>Error 9 is reported by the device itself.</summary>
        Public ReadOnly Property IsDeviceError() As Boolean
            Get
                Return m_Code = 9
            End Get
        End Property

        ''' <summary>Error 10: the device does not support the command.</summary>
        Public ReadOnly Property IsCommandError() As Boolean
            Get
                Return m_Code = 10
            End Get
        End Property

        Public ReadOnly Property IsCommunicationError() As Boolean
            Get
                Return m_Code <> 0 AndAlso Not IsDeviceError AndAlso Not IsCommandError
            End Get
        End Property
    End Class

    ''' <summary>Reads or writes one parameter.</summary>
    Public Class CCommand
        Public Enum eClass
            kLeaf
        End Enum

        Public Enum eType
            kRead
            kWrite
        End Enum

        Private ReadOnly m_Parameter As CParameter
        Private ReadOnly m_Type As eType

        Friend Sub New(ByVal aParameter As CParameter, ByVal aType As eType)
            m_Parameter = aParameter
            m_Type = aType
            If aType = eType.kWrite AndAlso Not aParameter.CurrentValue.IsEmpty Then Value = aParameter.CurrentValue.ToString()
        End Sub

        ''' <summary>The parameter as "BLOCK.NAME".</summary>
        Public ReadOnly Property Name() As String
            Get
                Return m_Parameter.Key
            End Get
        End Property

        ''' <summary>The value to write, or the value read.</summary>
        Public Property Value() As String

        Public Property Status() As CCommandStatus

        Friend ReadOnly Property Parameter() As CParameter
            Get
                Return m_Parameter
            End Get
        End Property

        Public Function IsTypeOf(ByVal aType As eType) As Boolean
            Return m_Type = aType
        End Function

        ''' <summary>A write is complete when its value is known here; a read always is.</summary>
        Public Function IsCompletely(ByVal aTransIds As CProcessTransIdList) As Boolean
            Return m_Type = eType.kRead OrElse Value IsNot Nothing
        End Function
    End Class

    Public Class CCommandList
        Inherits CProcessList(Of CCommand)

        Public Enum eTransResult
            Undefined
            Done
            Failed
            FailedInvalidData
        End Enum
    End Class

    ''' <summary>The commands of one order of the mirror.</summary>
    Public Class CAsyncCommandList
        Inherits CCommandList

        Private ReadOnly m_Order As COrder
        Private ReadOnly m_ClientInvokeId As String
        Private ReadOnly m_ServerInvokeId As String
        Private ReadOnly m_IsComplete As Boolean
        Private ReadOnly m_TransIds As New CProcessTransIdList
        Private m_Progress As Short
        Private m_Changed As Integer
        Friend m_Server As MIDETRA.DTM.Model.DataServer.CTransServer

        Friend Sub New(ByVal aOrder As COrder, ByVal astrClientInvokeId As String, ByVal astrServerInvokeId As String, ByVal abComplete As Boolean)
            m_Order = aOrder
            m_ClientInvokeId = astrClientInvokeId
            m_ServerInvokeId = astrServerInvokeId
            m_IsComplete = abComplete
        End Sub

        Public ReadOnly Property Order() As COrder
            Get
                Return m_Order
            End Get
        End Property

        Public ReadOnly Property ClientInvokeId() As String
            Get
                Return m_ClientInvokeId
            End Get
        End Property

        Public ReadOnly Property ServerInvokeId() As String
            Get
                Return m_ServerInvokeId
            End Get
        End Property

        ''' <summary>True for a list over all parameters (online up/download).</summary>
        Public ReadOnly Property IsComplete() As Boolean
            Get
                Return m_IsComplete
            End Get
        End Property

        ''' <summary>Lists of the DTM's private functions; the mirror makes none.</summary>
        Public ReadOnly Property IsPrivateFunc() As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>True when the list holds commands other than leaves; the mirror makes leaves only.</summary>
        Public ReadOnly Property IsMixed() As Boolean
            Get
                Return False
            End Get
        End Property

        Public Function GetCommands(ByVal aClass As CCommand.eClass) As CCommandList
            Return Me
        End Function

        Public ReadOnly Property Phase() As CCommunicationProgress.ePhase
            Get
                Return CCommunicationProgress.ePhase.Running
            End Get
        End Property

        Public WriteOnly Property Progress() As Short
            Set(ByVal Value As Short)
                m_Progress = Value
            End Set
        End Property

        Public ReadOnly Property TransIdList() As CProcessTransIdList
            Get
                Return m_TransIds
            End Get
        End Property

        ''' <summary>How many commands changed a parameter (read) or stored it in the device (write).</summary>
        Public Property Changed() As Integer
            Get
                Return m_Changed
            End Get
            Friend Set(ByVal Value As Integer)
                m_Changed = Value
            End Set
        End Property

        ''' <summary>The runtime's process for the list is over: its transaction ends.</summary>
        Friend Sub Finish()
            If m_Server IsNot Nothing Then m_Server.FinishOrder(Me)
        End Sub

        ''' <summary>Gives every command that has no status yet (it never ran) the status.</summary>
        Public Sub SetUnassignedStatus(ByVal aStatus As CCommandStatus)
            For i As Integer = 0 To Count - 1
                If Item(i).Status Is Nothing Then Item(i).Status = aStatus
            Next
        End Sub
    End Class

    Public Class CCommunicationModule
        Friend Sub New()
        End Sub

        ''' <summary>The reads that must come first because the write's value is not known here.</summary>
        Public Function GetNotRequested(ByVal aCommand As CCommand, ByVal aTransIds As CProcessTransIdList) As CCommandList
            Dim lList As New CCommandList
            If Not aCommand.IsCompletely(aTransIds) Then lList.Add(New CCommand(aCommand.Parameter, CCommand.eType.kRead))
            Return lList
        End Function
    End Class

End Namespace

Namespace MIDETRA.DTM.Model.DataServer

    ''' <summary>
    ''' Starts the model base and the mirror, passes the mirror's orders as command lists to the
    ''' derived server and completes them.
    ''' </summary>
    Public MustInherit Class CTransServer

        Protected m_ComModule As CCommunicationModule

        Private ReadOnly m_Lock As New Object
        Private ReadOnly m_Pending As New List(Of CAsyncCommandList)
        Private m_Mirror As CMirror
        Private m_Language As Integer

        Protected Sub New()
        End Sub

        Protected MustOverride Function CreateModelBase() As CProcessModelBase
        Protected MustOverride Function CreateMirror() As CProcessMirror
        Protected MustOverride ReadOnly Property EventLog() As IEventLog
        Protected MustOverride Function ReadCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Protected MustOverride Function WriteCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Protected MustOverride Function CancelExecutingCommandList(ByVal aCommandList As CAsyncCommandList) As Boolean
        Protected MustOverride Function OpenConnection() As Boolean
        Protected MustOverride Sub CloseConnection()
        Protected MustOverride Sub IDeviceProvider_CancelPendingTransaction(ByVal aOrder As COrder)

        ''' <summary>A canceled transaction is refused.</summary>
        Protected Overridable Function IDeviceProvider_OnDoTransaction(ByVal aProgress As CCommunicationProgress) As Boolean
            Return aProgress Is Nothing OrElse aProgress.State <> CCommunicationProgress.eState.Canceled
        End Function

        Protected Overridable Function IDeviceProvider_OnTransactionDone(ByVal aProgress As CCommunicationProgress) As Boolean
            Return True
        End Function

        Protected ReadOnly Property Mirror() As CProcessMirror
            Get
                Return m_Mirror
            End Get
        End Property

        Friend ReadOnly Property CurrentLanguage() As Integer
            Get
                Return m_Language
            End Get
        End Property

        ''' <summary>Opens the model base and builds the mirror from it.</summary>
        Protected Function StartThread() As Boolean
            Dim lModelBase As CModelBase = TryCast(CreateModelBase(), CModelBase)
            If lModelBase Is Nothing OrElse Not lModelBase.Open() Then Return False
            Dim lMirror As CMirror = CType(CreateMirror(), CMirror)
            lMirror.Load(lModelBase.ModelDatabase)
            lMirror.SetLanguage(m_Language)
            lModelBase.Close()
            m_Mirror = lMirror
            Return True
        End Function

        Protected Sub [Stop]()
            StopCommunication()
        End Sub

        Public Overridable Function SetLanguage(ByVal anLCID As Integer) As Boolean
            m_Language = anLCID
            If m_Mirror Is Nothing Then Return True
            Return m_Mirror.SetLanguage(anLCID)
        End Function

        Public Function CreateChannelModule() As Boolean
            Return m_Mirror IsNot Nothing
        End Function

        Public Function CreateCommunicationModule() As Boolean
            If m_Mirror Is Nothing Then Return False
            m_ComModule = New CCommunicationModule()
            Return True
        End Function

        ''' <summary>Stops cyclic reads and cancels what is still pending.</summary>
        Public Function StopCommunication() As Boolean
            If m_Mirror IsNot Nothing Then m_Mirror.StopAllCyclic()
            Dim lPending As List(Of CAsyncCommandList)
            SyncLock m_Lock
                lPending = New List(Of CAsyncCommandList)(m_Pending)
            End SyncLock
            For Each lList As CAsyncCommandList In lPending
                CCommunicationProgress.TryCast(lList.Order.Progress).Cancel()
                CancelExecutingCommandList(lList)
            Next
            Return True
        End Function

        Public Sub DoGlobalValidate(ByVal aAction As CCallContext.eAction)
            If m_Mirror IsNot Nothing Then m_Mirror.GlobalValidate(aAction)
        End Sub

        Public Function GetAllDictonaryText(ByVal astrKey As String) As String
            If m_Mirror Is Nothing Then Return String.Empty
            Return m_Mirror.GetDictonaryText(astrKey)
        End Function

        ''' <summary>A runtime text of the dictionary; the key itself when there is none.</summary>
        Public Function GetLanguageText(ByVal astrKey As String) As String
            Dim lText As String = GetAllDictonaryText(astrKey)
            Return If(lText.Length = 0, astrKey, lText)
        End Function

        Protected Function GetDictionaryTexts(ByVal astrDictionary As String, ByVal astrKeys() As String) As String()
            Dim lTexts(astrKeys.Length - 1) As String
            For i As Integer = 0 To astrKeys.Length - 1
                lTexts(i) = GetAllDictonaryText(If(String.IsNullOrEmpty(astrDictionary), astrKeys(i), astrDictionary & "." & astrKeys(i)))
            Next
            Return lTexts
        End Function

        Protected Function GetReadValidatedCommandList(ByVal astrInvokeId As String, ByVal astrPath As String, ByVal abComplete As Boolean) As CAsyncCommandList
            If m_Mirror Is Nothing Then Return Nothing
            Return m_Mirror.CompleteCommandList(True, astrInvokeId)
        End Function

        Protected Function GetWriteValidatedCommandList(ByVal astrInvokeId As String, ByVal astrPath As String, ByVal abComplete As Boolean) As CAsyncCommandList
            If m_Mirror Is Nothing Then Return Nothing
            Return m_Mirror.CompleteCommandList(False, astrInvokeId)
        End Function

        ''' <summary>A GUI ended: its cyclic reads end with it.</summary>
        Protected Sub OnTerminateGUI()
            If m_Mirror IsNot Nothing Then m_Mirror.StopAllCyclic()
        End Sub

        Protected Sub RegisterGlobalUpdate(ByVal aContext As eControlingContext, ByVal aTrigger As CProcessTrigger)
            If m_Mirror IsNot Nothing Then m_Mirror.RegisterGlobal(aTrigger)
        End Sub

        Protected Sub DeregisterGlobalUpdate(ByVal aContext As eControlingContext, ByVal aTrigger As CProcessTrigger)
            If m_Mirror IsNot Nothing Then m_Mirror.DeregisterGlobal(aTrigger)
        End Sub

        ''' <summary>Hands an order of the mirror to the derived server.</summary>
        Friend Function Submit(ByVal aList As CAsyncCommandList) As Boolean
            SyncLock m_Lock
                If Not IDeviceProvider_OnDoTransaction(CCommunicationProgress.TryCast(aList.Order.Progress)) Then Return False
                m_Pending.Add(aList)
                aList.Order.SetSubmitted()
                aList.Order.SetWaitProcessed()
                Dim lStarted As Boolean = If(aList.Order.IsRead, ReadCommandList(aList), WriteCommandList(aList))
                If Not lStarted Then m_Pending.Remove(aList)
                FinishOrder(aList)
                Return lStarted
            End SyncLock
        End Function

        ''' <summary>Cancels the pending order of a GUI.</summary>
        Friend Function CancelTransaction(ByVal astrInvokeId As String) As Boolean
            Dim lList As CAsyncCommandList = Nothing
            SyncLock m_Lock
                lList = m_Pending.FindLast(Function(l) l.ClientInvokeId = astrInvokeId)
            End SyncLock
            If lList Is Nothing Then Return False
            CCommunicationProgress.TryCast(lList.Order.Progress).Cancel()
            Return CancelExecutingCommandList(lList)
        End Function

        ''' <summary>
        ''' Brings the results into the parameters: read values, written values, errors. Then the
        ''' order is completed and the mirror's and the device provider's callbacks run.
        ''' </summary>
        Protected Overridable Function ExecuteCompleted(ByVal aAsyncCommandList As CAsyncCommandList, ByVal aResult As CCommandList.eTransResult) As Boolean
            If aAsyncCommandList Is Nothing Then Return False
            SyncLock m_Lock
                m_Pending.Remove(aAsyncCommandList)
            End SyncLock
            Dim lError As CCommandStatus = Nothing
            Dim lChanged As Integer = 0
            For i As Integer = 0 To aAsyncCommandList.Count - 1
                Dim lCommand As CCommand = aAsyncCommandList(i)
                If lCommand.Status Is Nothing Then Continue For
                If lCommand.Status.Code <> 0 Then
                    lCommand.Parameter.SetError(lCommand.Status)
                    If lError Is Nothing Then lError = lCommand.Status
                ElseIf lCommand.IsTypeOf(CCommand.eType.kRead) Then
                    lCommand.Parameter.ClearError()
                    If lCommand.Parameter.SetDeviceValue(lCommand.Value) Then
                        lChanged += 1
                        If m_Mirror IsNot Nothing Then m_Mirror.NotifyChanged(lCommand.Parameter)
                    End If
                Else
                    lCommand.Parameter.ClearError()
                    lCommand.Parameter.SetWritten()
                    lChanged += 1
                End If
            Next
            aAsyncCommandList.Changed = lChanged
            Dim lOrder As COrder = aAsyncCommandList.Order
            lOrder.Complete(aResult = CCommandList.eTransResult.Done AndAlso lError Is Nothing, lError)
            If m_Mirror IsNot Nothing Then
                m_Mirror.UpdateAllStates()
                m_Mirror.OrderCompleted(lOrder)
            End If
            Return True
        End Function

        ''' <summary>
        ''' Ends the transaction of a completed order, once: the device provider releases it. This
        ''' runs after the whole completion, when the runtime's process or the submission is over.
        ''' </summary>
        Friend Sub FinishOrder(ByVal aList As CAsyncCommandList)
            Dim lOrder As COrder = aList.Order
            If Not lOrder.IsCompleted OrElse lOrder.IsFinished Then Return
            lOrder.IsFinished = True
            IDeviceProvider_OnTransactionDone(CCommunicationProgress.TryCast(lOrder.Progress))
            IDeviceProvider_CancelPendingTransaction(lOrder)
        End Sub

    End Class

End Namespace
