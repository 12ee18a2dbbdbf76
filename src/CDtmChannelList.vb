Option Strict On
Option Explicit On

Imports MIDETRA.DTM.FDT.Runtime

''' <summary>
''' The channels of the device (CDtmDataModel.Channels) as the frame sees them. They are kept in
''' the property bag as "Channels.Count" and "Channels.i.Key" / "Channels.i.Value" texts.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmChannelList
    Implements IRTChannelList

    Private Const CHANNELS As String = "Channels"

    Private m_Channels As Hashtable

    Public Sub New(ByVal aChannels As Hashtable)
        m_Channels = aChannels
    End Sub

    Public Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
        Dim lKeys As New List(Of String)
        For Each lKey As Object In m_Channels.Keys
            lKeys.Add(lKey.ToString())
        Next
        lKeys.Sort(StringComparer.Ordinal)
        aPropBag.WriteProperty(CHANNELS & ".Count", lKeys.Count, Nothing)
        For i As Integer = 0 To lKeys.Count - 1
            aPropBag.WriteProperty(CHANNELS & "." & i & ".Key", lKeys(i), Nothing)
            aPropBag.WriteProperty(CHANNELS & "." & i & ".Value", Convert.ToString(m_Channels(lKeys(i))), Nothing)
        Next
    End Sub

    ''' <summary>Replaces the channels by those of the bag; a bag without channels leaves them as they are.</summary>
    Public Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
        Dim lCount As Object = aPropBag.ReadProperty(CHANNELS & ".Count", Nothing)
        If lCount Is Nothing Then Return
        m_Channels.Clear()
        For i As Integer = 0 To CInt(lCount) - 1
            m_Channels(CStr(aPropBag.ReadProperty(CHANNELS & "." & i & ".Key", Nothing))) = aPropBag.ReadProperty(CHANNELS & "." & i & ".Value", Nothing)
        Next
    End Sub

End Class
