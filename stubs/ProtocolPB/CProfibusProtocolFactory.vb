' Stand-in for the Profibus protocol plug-in (assembly MidetraDtmFdtComm_PB): it creates the
' protocol object and the commands that read and write the device's parameters over the frame's
' communication channel, one transaction per parameter.
Option Strict On

Imports Jigfdt.Fdt100
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.FDT.Runtime.Comm
Imports MIDETRA.DTM.Model.CommunicationModel
Imports MIDETRA.DTM.Model.DataModel

Public Class CProfibusProtocolFactory
    Inherits CDtmProtocolFactory

    Public Overrides Function GetDatabaseCreators() As CTrovisModelBase.TCreators
        Return New CTrovisModelBase.TCreators
    End Function

    Public Overrides Function CreateCommProtocolObject() As CRTCommProtocol
        Return New CRTCommProtocol
    End Function

    Public Overrides Function CreateCommandObject(ByVal aCommand As CCommand, ByVal bDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As CCommandList) As CDtmCommand
        Return New CProfibusCommand(aCommand, bDownload, aRTContext, aSuspendedCommandList)
    End Function

End Class

''' <summary>Reads or writes one parameter; a write without a value takes the one its not-requested read fetched.</summary>
Friend Class CProfibusCommand
    Inherits CDtmCommand

    Private ReadOnly m_Suspended As CCommandList

    Public Sub New(ByVal aCommand As CCommand, ByVal bDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspended As CCommandList)
        MyBase.New(aCommand, bDownload, aRTContext)
        m_Suspended = aSuspended
    End Sub

    Protected Overrides Function Transact(ByVal aCommunication As IFdtCommunication) As Integer
        Dim lValue As String = Command.Value
        If DownloadMode AndAlso lValue Is Nothing AndAlso m_Suspended IsNot Nothing Then
            For i As Integer = 0 To m_Suspended.Count - 1
                If m_Suspended(i).Name = Command.Name Then lValue = m_Suspended(i).Value
            Next
        End If
        Dim lStatus As Integer = aCommunication.TransactionRequest(DownloadMode, Command.Name, lValue)
        If lStatus = 0 Then Command.Value = lValue
        Return lStatus
    End Function

End Class
