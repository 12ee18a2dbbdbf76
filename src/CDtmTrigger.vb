Option Strict On
Option Explicit On

Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.GUI.Interface.Remoting

''' <summary>
''' Lets a GUI observer take part as a trigger of the data model, so it hears of the parameters
''' that change. Two triggers of the same observer are equal, so a new one can deregister it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmTrigger
    Inherits CProcessTrigger

    Private m_Observer As IGUIObserver

    Public Sub New(ByVal aObserver As IGUIObserver)
        m_Observer = aObserver
    End Sub

    Public Overrides Sub OnTagChanged(ByVal astrTagName As String)
        If m_Observer IsNot Nothing Then m_Observer.OnParameterChanged(astrTagName)
    End Sub

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim lOther As CDtmTrigger = TryCast(obj, CDtmTrigger)
        Return lOther IsNot Nothing AndAlso lOther.m_Observer Is m_Observer
    End Function

    Public Overrides Function GetHashCode() As Integer
        If m_Observer Is Nothing Then Return 0
        Return m_Observer.GetHashCode()
    End Function

End Class
