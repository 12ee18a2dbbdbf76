Option Strict On
Option Explicit On 

Imports MIDETRA.DTM.Model.DataServer
Imports MIDETRA.GlobalVersions
Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>
''' This class represents one sub-transfer of an <see cref="CAsyncCommand"/>.
''' </summary>
''' <remarks>
''' During a single sub-transmission data are exchanged over a transmission 
''' channel via the <see cref="CAsyncCommunicationModule"/>. The complete 
''' <see cref="CAsyncCommand"/> will be splitted in one or multiple sub-transfers. In 
''' most cases one single transfer are sufficient, especially if the <see cref="CAsyncCommand"/> 
''' represents a job including all its related communication objects. But there 
''' are situations, where the <see cref="CAsyncCommand"/> cannot be solved in one 
''' transmission. This situation requires some knowledge about the protocol and 
''' the related communication module and may provide handling of multiple <see cref="CDtmCommand"/>(s).
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmCommandList
    Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList

    ''' <summary>
    ''' Holds the CDtmCommand objects in build order. Collection indexing is 1-based, so a
    ''' position of 0 means there is no current command.
    ''' </summary>
    Dim m_Comms As Collection
    Dim m_nPosition As Integer
    Dim m_Current As MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="aCommandList">
    ''' The communication command this <see cref="CDtmCommand"/> is based on.
    ''' </param>
    ''' <param name="aComModule">The currently loaded communication module.</param>
    ''' <param name="aRtContext">The DTM interface for higher layer access.</param>
    ''' <remarks>
    ''' </remarks>
    Public Sub New(ByVal aCommandList As CAsyncCommandList, ByVal aComModule As CCommunicationModule, ByVal aRtContext As MIDETRA.DTM.FDT.Runtime.CRTContext)
        Dim bDownload As Boolean
        Dim lDtm As CDtmDataModel
        Dim lDtmCommand As CDtmCommand
        Dim lCommand As CCommand
        Dim lCommandList As CCommandList
        Dim lNotRequestedList As CCommandList
        Dim lMirror As CDtmMirror
        Dim nBusyRetries As Integer
        Dim nBusyRetriesDelay As Integer
        Dim lTransIdList As CProcessTransIdList

        ' The runtime data model must be a CDtmDataModel; any other type makes this cast throw
        ' an InvalidCastException.
        lDtm = CType(aRtContext.DataModel, CDtmDataModel)
        lMirror = lDtm.DtmMirror
        ' The order direction decides which commands are kept: only write commands for a
        ' download, only read commands otherwise.
        bDownload = aCommandList.Order.IsWrite

        ' retrieve parameters for busy situation
        Try
            ' A missing or non-numeric setting throws here and is caught. The value -1 then
            ' marks the setting as absent.
            nBusyRetries = CInt(lMirror.GetSDCTableItem("DEVICE_BUSY_RETRIES"))
        Catch ex As Exception
            ' With -1 the assignments below are skipped, so each command keeps its own busy
            ' retry count.
            nBusyRetries = -1
            aRtContext.LogErrorMessage(String.Format(lMirror.GetDictonaryText("Cannot_get_setting_x_from_table_y"), "DEVICE_BUSY_RETRIES", "_SDC_"))
        End Try
        Try
            nBusyRetriesDelay = CInt(lMirror.GetSDCTableItem("DEVICE_BUSY_RETRIES_DELAY"))
        Catch ex As Exception
            ' With -1 each command keeps its own busy retry delay.
            nBusyRetriesDelay = -1
            aRtContext.LogErrorMessage(String.Format(lMirror.GetDictonaryText("Cannot_get_setting_x_from_table_y"), "DEVICE_BUSY_RETRIES_DELAY", "_SDC_"))
        End Try

        m_Comms = New Collection()
        lTransIdList = aCommandList.TransIdList
        lCommandList = aCommandList
        ' From a mixed list only leaf commands are taken.
        If aCommandList.IsMixed Then
            lCommandList = aCommandList.GetCommands(CCommand.eClass.kLeaf)
        End If

        Dim i As Integer
        For i = 0 To lCommandList.Count - 1

            lCommand = lCommandList(i)
            ' Reset for every command so that a read or a complete write never passes on the
            ' previous command's not-requested list. Commands whose type does not match the
            ' direction are skipped without notice; And binds tighter than Or, so the test is
            ' (download and write) or (upload and read).
            lNotRequestedList = Nothing

            ' Currently in one command list only one type of command is handled
            ' it is not possible to mix uploads and download commands.
            ' At least there is I/O command allowed, which is uploading
            ' and there are params/per deviceblock sharing the module, which are downloading.

            ' Currently, commands for both are handled in one list
            If bDownload And lCommand.IsTypeOf(CCommand.eType.kWrite) Or Not bDownload And lCommand.IsTypeOf(CCommand.eType.kRead) Then

                ' If a download is requested, it is possible that some commands are not complete, 
                ' which means that data are not available on the local side but on the remote side
                If bDownload And lCommand.IsTypeOf(CCommand.eType.kWrite) Then

                    ' An incomplete write lacks some data locally, and that data has to come
                    ' from the device first.
                    If Not lCommand.IsCompletely(lTransIdList) Then

                        ' Create sub list with the not requested commands.
                        ' ==> make a more finer structure by introducing request level RL_Transfer, RL_Element and RL_Data
                        lNotRequestedList = aComModule.GetNotRequested(lCommand, lTransIdList)

                        Dim j As Integer
                        ' Each not-requested part becomes its own command, created with
                        ' download False. It is added before the write command, so the
                        ' iteration reaches it first.
                        For j = 0 To lNotRequestedList.Count - 1
                            ' create DtmCommand and delete not requested elements 
                            lDtmCommand = CType(lDtm.ProtocolFactory.CreateCommandObject(lNotRequestedList(j), False, aRtContext, Nothing), CDtmCommand)
                            If nBusyRetries <> -1 Then
                                lDtmCommand.BusyRetryCount = nBusyRetries
                            End If
                            If nBusyRetriesDelay <> -1 Then
                                lDtmCommand.BusyRetryDelay = nBusyRetriesDelay
                            End If

                            m_Comms.Add(lDtmCommand)
                        Next j

                    End If

                End If


                ' The not-requested list is Nothing for reads and for complete writes.
                lDtmCommand = CType(lDtm.ProtocolFactory.CreateCommandObject(lCommand, bDownload, aRtContext, lNotRequestedList), CDtmCommand)
                If nBusyRetries <> -1 Then
                    lDtmCommand.BusyRetryCount = nBusyRetries
                End If
                If nBusyRetriesDelay <> -1 Then
                    lDtmCommand.BusyRetryDelay = nBusyRetriesDelay
                End If
                m_Comms.Add(lDtmCommand)

            End If

        Next i

        ' Iteration starts only with First; until then NextElement finds no current command.
        m_nPosition = 0
        m_Current = Nothing

    End Sub

    ''' <summary>
    ''' Searches by reference, not by equality, from the end of the list. Returns the 1-based
    ''' index, or 0 if the command is not in this list.
    ''' </summary>
    Private Function LookupElementIndex(ByVal aElement As Object) As Integer
        Dim i As Integer
        For i = m_Comms.Count To 1 Step -1
            If m_Comms.Item(i) Is aElement Then
                Return i
            End If
        Next i
        Return 0
    End Function

#Region "IRTCommandList Members"

    ''' <summary>
    ''' Moves to the first <see cref="CDtmCommand"/>.
    ''' </summary>
    ''' <param name="aCommand">
    ''' Returns the first <see cref="CDtmCommand"/> or nothing, if no command could be found.
    ''' </param>
    ''' <param name="aDownLoad">
    ''' Is true, if the transmission is to be run in a download process otherwise it is an uploading process.
    ''' </param>
    Public Sub First(ByRef aCommand As MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand, ByRef aDownLoad As Boolean) Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList.First

        ' On an empty list aCommand comes back as Nothing and aDownLoad is left unchanged.
        m_nPosition = 0
        m_Current = Nothing
        If m_Comms.Count > 0 Then
            Dim lCommand As CDtmCommand
            lCommand = CType(m_Comms.Item(1), CDtmCommand)
            m_nPosition = 1
            m_Current = lCommand
            aDownLoad = lCommand.DownloadMode
        End If
        aCommand = m_Current
    End Sub

    ''' <summary>
    ''' Moves to the next <see cref="CDtmCommand"/>.
    ''' </summary>
    ''' <param name="aCommand"> 
    ''' Returns the next <see cref="CDtmCommand"/> or nothing, if no command could be found.
    ''' </param>
    ''' <param name="aDownLoad">
    ''' Is true, if the transmission is uploading with a download process otherwise it is an uploading process.
    ''' </param>
    Public Sub NextElement(ByRef aCommand As MIDETRA.DTM.FDT.Runtime.Comm.IRTCommand, ByRef aDownLoad As Boolean) Implements MIDETRA.DTM.FDT.Runtime.Comm.IRTCommandList.NextElement

        Dim i As Integer = 0
        ' Fast path for the usual loop. Any other command from this list is looked up, so
        ' iteration can resume from it.
        If aCommand Is m_Current Then
            i = m_nPosition
        Else
            i = LookupElementIndex(aCommand)
        End If
        aCommand = Nothing

        ' An unknown command (i = 0) or the last one (i = Count) ends the iteration with
        ' aCommand Nothing and aDownLoad unchanged. With Count 3 and i 2, the third command is
        ' returned.
        If i > 0 AndAlso i < m_Comms.Count Then
            i = i + 1
            Dim lCommand As CDtmCommand
            lCommand = CType(m_Comms.Item(i), CDtmCommand)
            m_nPosition = i
            m_Current = lCommand
            aCommand = m_Current
            aDownLoad = lCommand.DownloadMode
        End If

    End Sub

#End Region

End Class
