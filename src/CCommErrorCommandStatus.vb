Option Strict On
Option Explicit On

Imports MIDETRA.DTM.Model.CommunicationModel

''' <summary>
''' Status of a command after its transaction: the communication error code (0 for success) and
''' its text.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CCommErrorCommandStatus
    Inherits CCommandStatus

    Public Sub New(ByVal anErrorCode As Integer, ByVal astrErrorText As String)
        MyBase.New(anErrorCode, astrErrorText)
    End Sub

End Class
