Option Strict On
Option Explicit On

Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>
''' Base of the protocol commands. A command runs one command of the data model over the frame's
''' communication, tries again while the device answers busy, and turns the transaction's status
''' code into the command's status.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmCommand
    Implements IRTCommand

    ''' <summary>Status code of a device that is busy (CCommErrorTable: FdtBusy).</summary>
    Private Const BUSY As Integer = 2

    Private m_Command As CCommand
    Private m_bDownload As Boolean
    Private m_RtContext As CRTContext
    Private m_nBusyRetryCount As Integer = 0
    Private m_nBusyRetryDelay As Integer = 0

    Protected Sub New(ByVal aCommand As CCommand, ByVal abDownload As Boolean, ByVal aRtContext As CRTContext)
        m_Command = aCommand
        m_bDownload = abDownload
        m_RtContext = aRtContext
    End Sub

    ''' <summary>The command of the data model this command runs.</summary>
    Protected ReadOnly Property Command() As CCommand
        Get
            Return m_Command
        End Get
    End Property

    ''' <summary>True when the command writes to the device.</summary>
    Public ReadOnly Property DownloadMode() As Boolean
        Get
            Return m_bDownload
        End Get
    End Property

    ''' <summary>How often a busy answer is followed by another try.</summary>
    Public WriteOnly Property BusyRetryCount() As Integer
        Set(ByVal Value As Integer)
            m_nBusyRetryCount = Value
        End Set
    End Property

    ''' <summary>Milliseconds to wait before trying again after a busy answer.</summary>
    Public WriteOnly Property BusyRetryDelay() As Integer
        Set(ByVal Value As Integer)
            m_nBusyRetryDelay = Value
        End Set
    End Property

    ''' <summary>One protocol transaction for the command; returns its status code (0 = success).</summary>
    Protected MustOverride Function Transact(ByVal aCommunication As Jigfdt.Fdt100.IFdtCommunication) As Integer

    Public Function Execute(ByVal aCommunication As Jigfdt.Fdt100.IFdtCommunication) As Integer Implements IRTCommand.Execute
        Dim lStatus As Integer = Transact(aCommunication)
        Dim lRetry As Integer = 0
        While lStatus = BUSY AndAlso lRetry < m_nBusyRetryCount
            lRetry += 1
            If m_nBusyRetryDelay > 0 Then Threading.Thread.Sleep(m_nBusyRetryDelay)
            lStatus = Transact(aCommunication)
        End While
        Return lStatus
    End Function

    ''' <summary>
    ''' Sets the command's status from the transaction's status code. An error code carries the
    ''' dictionary text of its CCommErrorTable key.
    ''' </summary>
    Public Sub EvaluateTransactionStatusCode(ByVal aStatusCode As Integer)
        Dim lText As String = String.Empty
        If aStatusCode <> 0 Then
            Dim lDataModel As CDtmDataModel = CType(m_RtContext.DataModel, CDtmDataModel)
            lText = lDataModel.DtmMirror.GetDictonaryText(CCommErrorTable.GetCommErrorKey(aStatusCode))
        End If
        m_Command.Status = New CCommErrorCommandStatus(aStatusCode, lText)
    End Sub

End Class
