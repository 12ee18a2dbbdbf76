' Stand-in for the communication part of the FDT runtime (MIDETRA.DTM.FDT.Runtime.Comm and the
' communicator, transaction groups and online parameters of MIDETRA.DTM.FDT.Runtime). Commands
' run one after the other, synchronously, over the frame's communication channel.
Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel

Namespace MIDETRA.DTM.FDT.Runtime.Comm

    ''' <summary>The protocol-specific logic chosen when communication is attached.</summary>
    Public Class CRTCommProtocol
        Public Property ValidateDevice() As Boolean
    End Class

    Public Interface IRTCommand
        ''' <summary>Runs the command over the channel; 0 on success, else the error number.</summary>
        Function Execute(ByVal aCommunication As IFdtCommunication) As Integer
    End Interface

    Public Interface IRTCommandList
        Sub First(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
        Sub NextElement(ByRef aCommand As IRTCommand, ByRef aDownLoad As Boolean)
    End Interface

End Namespace

Namespace MIDETRA.DTM.FDT.Runtime

    Public Class CRTTransaction
        Private ReadOnly m_Command As IRTCommand
        Private ReadOnly m_StatusCode As Integer

        Friend Sub New(ByVal aCommand As IRTCommand, ByVal anStatusCode As Integer)
            m_Command = aCommand
            m_StatusCode = anStatusCode
        End Sub

        Public ReadOnly Property Command() As IRTCommand
            Get
                Return m_Command
            End Get
        End Property

        Public ReadOnly Property StatusCode() As Integer
            Get
                Return m_StatusCode
            End Get
        End Property
    End Class

    ''' <summary>The DTM's side of the frame's communication channel.</summary>
    Public Class CRTCommunicator
        Public Enum RTCommunicationErrorBehavior
            eSTOP_ON_ERROR
            ePROCEED_ON_ERROR
        End Enum

        Public Enum RTCommunicatorCommState
            cs_IDLE
            Disconnected
            Connecting
            Connected
            Disconnecting
            Reconnecting
            Reconnected
        End Enum

        Private Const BUSY As Integer = 2
        Private Const DEVICE_SPECIFIC As Integer = 9
        Private Const NOT_SUPPORTED As Integer = 10

        Private ReadOnly m_Requests As New Dictionary(Of String, List(Of CRTTransaction))
        Private m_Communication As IFdtCommunication
        Private m_State As RTCommunicatorCommState = RTCommunicatorCommState.cs_IDLE
        Private m_Busy As Boolean
        Private m_Retries As Integer
        Private m_Behavior As RTCommunicationErrorBehavior
        Private m_Protocol As CRTCommProtocol
        Private m_Sink As CRTFdtCommunicationInterface

        Public ReadOnly Property FdtCommunication() As Object
            Get
                Return m_Communication
            End Get
        End Property

        Public ReadOnly Property CommState() As RTCommunicatorCommState
            Get
                Return m_State
            End Get
        End Property

        Public ReadOnly Property CommunicationIsBusy() As Boolean
            Get
                Return m_Busy
            End Get
        End Property

        Public WriteOnly Property CommProtocolObject() As CRTCommProtocol
            Set(ByVal Value As CRTCommProtocol)
                m_Protocol = Value
            End Set
        End Property

        Public ReadOnly Property ProtocolObject() As CRTCommProtocol
            Get
                Return m_Protocol
            End Get
        End Property

        ''' <summary>How often a command is tried again after a communication error.</summary>
        Public Property CommunicationErrorRetries() As Integer
            Get
                Return m_Retries
            End Get
            Set(ByVal Value As Integer)
                m_Retries = Value
            End Set
        End Property

        Public Property ErrorBehavior() As RTCommunicationErrorBehavior
            Get
                Return m_Behavior
            End Get
            Set(ByVal Value As RTCommunicationErrorBehavior)
                m_Behavior = Value
            End Set
        End Property

        Public WriteOnly Property CommunicationSink() As CRTFdtCommunicationInterface
            Set(ByVal Value As CRTFdtCommunicationInterface)
                m_Sink = Value
            End Set
        End Property

        Public Function OpenConnection() As Boolean
            If m_Communication Is Nothing Then Return False
            m_State = RTCommunicatorCommState.Connected
            Return True
        End Function

        Public Sub ReleaseConnection()
            If m_Communication IsNot Nothing Then m_State = RTCommunicatorCommState.Disconnected
        End Sub

        ''' <summary>The transactions the group's last run made, with their status codes.</summary>
        Public Function GetDataExchangeRequests(ByVal astrGroupId As String) As IEnumerable
            Dim lRequests As List(Of CRTTransaction) = Nothing
            If m_Requests.TryGetValue(If(astrGroupId, String.Empty), lRequests) Then Return lRequests.ToArray()
            Return New CRTTransaction() {}
        End Function

        Friend Sub Attach(ByVal aCommunication As IFdtCommunication)
            m_Communication = aCommunication
            m_State = RTCommunicatorCommState.Disconnected
        End Sub

        Friend Sub Detach()
            m_Communication = Nothing
            m_State = RTCommunicatorCommState.cs_IDLE
        End Sub

        Friend Sub Abort()
            If m_Communication IsNot Nothing Then m_State = RTCommunicatorCommState.Disconnected
        End Sub

        Friend Sub ClearRequests(ByVal astrGroupId As String)
            m_Requests.Remove(If(astrGroupId, String.Empty))
        End Sub

        ''' <summary>
        ''' Runs the commands of the list in order and reports progress. A command failing with a
        ''' communication error is tried CommunicationErrorRetries more times. After a failure the
        ''' rest runs only with ePROCEED_ON_ERROR; commands not run get no transaction.
        ''' </summary>
        Friend Function Execute(ByVal astrGroupId As String, ByVal aList As IRTCommandList, ByVal aProgress As IRTProgress, _
                                ByVal aExtraData As Object, ByVal aCanceled As Func(Of Boolean)) As CRTTransactionGroup.RTTransactionGroupStatus
            Dim lRequests As New List(Of CRTTransaction)
            m_Requests(If(astrGroupId, String.Empty)) = lRequests
            Dim lCommands As New List(Of IRTCommand)
            Dim lCommand As IRTCommand = Nothing
            Dim lDownload As Boolean
            aList.First(lCommand, lDownload)
            While lCommand IsNot Nothing
                lCommands.Add(lCommand)
                aList.NextElement(lCommand, lDownload)
            End While

            Dim lResult As CRTTransactionGroup.RTTransactionGroupStatus = CRTTransactionGroup.RTTransactionGroupStatus.Done
            m_Busy = True
            Try
                For i As Integer = 0 To lCommands.Count - 1
                    If aCanceled() Then
                        lResult = CRTTransactionGroup.RTTransactionGroupStatus.CommunicationError
                        Exit For
                    End If
                    Dim lStatus As Integer = lCommands(i).Execute(m_Communication)
                    Dim lRetry As Integer = 0
                    While IsCommunicationError(lStatus) AndAlso lRetry < m_Retries
                        lRetry += 1
                        lStatus = lCommands(i).Execute(m_Communication)
                    End While
                    lRequests.Add(New CRTTransaction(lCommands(i), lStatus))
                    If aProgress IsNot Nothing Then aProgress.OnProcessProgress(astrGroupId, CShort((i + 1) * 100 \ lCommands.Count), aExtraData)
                    If lStatus <> 0 Then
                        If lResult = CRTTransactionGroup.RTTransactionGroupStatus.Done Then lResult = ResultOf(lStatus)
                        If m_Behavior <> RTCommunicationErrorBehavior.ePROCEED_ON_ERROR Then Exit For
                    End If
                Next
            Finally
                m_Busy = False
            End Try
            Return lResult
        End Function

        Private Shared Function IsCommunicationError(ByVal anStatus As Integer) As Boolean
            Return anStatus <> 0 AndAlso anStatus <> BUSY AndAlso anStatus <> DEVICE_SPECIFIC AndAlso anStatus <> NOT_SUPPORTED
        End Function

        Private Shared Function ResultOf(ByVal anStatus As Integer) As CRTTransactionGroup.RTTransactionGroupStatus
            If anStatus = DEVICE_SPECIFIC Then Return CRTTransactionGroup.RTTransactionGroupStatus.InappropriateData
            If IsCommunicationError(anStatus) Then Return CRTTransactionGroup.RTTransactionGroupStatus.CommunicationError
            Return CRTTransactionGroup.RTTransactionGroupStatus.TextInfoOK
        End Function
    End Class

    ''' <summary>A group of requests run together over the frame's communication.</summary>
    Public Class CRTTransactionGroup
        Public Enum RTTransactionGroupStatus
            Done
            TextInfoOK
            InappropriateData
            CommunicationError
        End Enum

        Private ReadOnly m_Context As CRTContext
        Private m_GroupId As String = String.Empty
        Private m_List As IRTCommandList
        Private m_Canceled As Boolean
        Private m_LastResult As RTTransactionGroupStatus

        Public Sub New(ByVal aContext As CRTContext)
            m_Context = aContext
        End Sub

        Public Sub AssignGroupId(ByVal astrGroupId As String)
            m_GroupId = astrGroupId
        End Sub

        Public ReadOnly Property GroupId() As String
            Get
                Return m_GroupId
            End Get
        End Property

        Public ReadOnly Property LastResultStatus() As RTTransactionGroupStatus
            Get
                Return m_LastResult
            End Get
        End Property

        Public Function OpenConnection() As RTTransactionGroupStatus
            If m_Context.Communicator.OpenConnection() Then Return RTTransactionGroupStatus.Done
            Return RTTransactionGroupStatus.CommunicationError
        End Function

        Public Function AddRequests(ByVal aList As IRTCommandList) As RTTransactionGroupStatus
            m_List = aList
            Return RTTransactionGroupStatus.Done
        End Function

        ''' <summary>Runs the requests, then reports the end to aProgress; Done once they ran.</summary>
        Public Function ExecuteRequests(ByVal aProgress As IRTProgress, ByVal aExtraData As Object, ByVal abFirst As Boolean, ByVal abSecond As Boolean, _
                                        ByVal abThird As Boolean, ByVal abFourth As Boolean) As RTTransactionGroupStatus
            If m_List Is Nothing Then Return RTTransactionGroupStatus.InappropriateData
            m_Canceled = False
            m_LastResult = m_Context.Communicator.Execute(m_GroupId, m_List, aProgress, aExtraData, Function() m_Canceled)
            aProgress.OnProcessFinished(m_GroupId, aExtraData)
            FinishProcess(aExtraData)
            Return RTTransactionGroupStatus.Done
        End Function

        ''' <summary>Tells the data server that the process of its command list is over.</summary>
        Friend Shared Sub FinishProcess(ByVal aExtraData As Object)
            Dim lList As CAsyncCommandList = TryCast(aExtraData, CAsyncCommandList)
            If lList IsNot Nothing Then lList.Finish()
        End Sub

        Public Sub CancelRequests()
            m_Canceled = True
        End Sub

        Public Sub RemoveRequests()
            m_List = Nothing
        End Sub

        Public Sub Clear()
            m_List = Nothing
            m_Context.Communicator.ClearRequests(m_GroupId)
        End Sub
    End Class

    ''' <summary>The frame's online up- and download of a DTM's parameters.</summary>
    Public Class CRTOnlineParameters
        Public Enum RTOnlineTransactionState
            UploadData
            ValidateUpload
            DownloadData
            ValidateDownload
        End Enum

        Private ReadOnly m_Context As CRTContext
        Private ReadOnly m_Ended As New List(Of Boolean)
        Private m_GroupId As String = String.Empty
        Private m_LastResult As CRTTransactionGroup.RTTransactionGroupStatus
        Private m_Running As Boolean
        Private m_Canceled As Boolean
        Private m_ExtraData As Object

        Friend Sub New(ByVal aContext As CRTContext)
            m_Context = aContext
        End Sub

        Public ReadOnly Property GroupId() As String
            Get
                Return m_GroupId
            End Get
        End Property

        Public ReadOnly Property LastResultStatus() As CRTTransactionGroup.RTTransactionGroupStatus
            Get
                Return m_LastResult
            End Get
        End Property

        ''' <summary>How each process ended (True: with an error), in order.</summary>
        Public ReadOnly Property EndedProcesses() As List(Of Boolean)
            Get
                Return New List(Of Boolean)(m_Ended)
            End Get
        End Property

        Public Function UploadRequest(ByVal astrInvokeId As String, ByVal aList As IRTCommandList, ByVal abStartDialog As Boolean, ByVal abSecond As Boolean, _
                                      ByVal aProgress As IRTProgress, ByVal aExtraData As Object) As Boolean
            Return Run(astrInvokeId, aList, aProgress, aExtraData)
        End Function

        Public Function DownloadRequest(ByVal astrInvokeId As String, ByVal aList As IRTCommandList, ByVal abStartDialog As Boolean, ByVal abSecond As Boolean, _
                                        ByVal aProgress As IRTProgress, ByVal aExtraData As Object) As Boolean
            Return Run(astrInvokeId, aList, aProgress, aExtraData)
        End Function

        Private Function Run(ByVal astrInvokeId As String, ByVal aList As IRTCommandList, ByVal aProgress As IRTProgress, ByVal aExtraData As Object) As Boolean
            If m_Running OrElse Not m_Context.Communicator.OpenConnection() Then Return False
            m_GroupId = astrInvokeId
            m_Running = True
            m_Canceled = False
            m_ExtraData = aExtraData
            Try
                m_LastResult = m_Context.Communicator.Execute(astrInvokeId, aList, aProgress, aExtraData, Function() m_Canceled)
            Finally
                m_Running = False
            End Try
            aProgress.OnProcessFinished(astrInvokeId, aExtraData)
            CRTTransactionGroup.FinishProcess(aExtraData)
            Return True
        End Function

        ''' <summary>Cancels the running process of the invoke id; its order is marked canceled.</summary>
        Public Function CancelUpDownload(ByVal astrInvokeId As String) As Boolean
            If Not m_Running OrElse Not CRTContext.GuidStringsMatch(astrInvokeId, m_GroupId) Then Return False
            m_Canceled = True
            Dim lList As CAsyncCommandList = TryCast(m_ExtraData, CAsyncCommandList)
            If lList IsNot Nothing Then CCommunicationProgress.TryCast(lList.Order.Progress).Cancel()
            Return True
        End Function

        Public Sub EndProcess(ByVal abError As Boolean)
            m_Ended.Add(abError)
        End Sub
    End Class

End Namespace
