' Parses a function-call XML string into a runtime function call and exposes its identifier and
' whether its application id marks it as online.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting

<ComVisible(False)>
Public Class CDtmFunctionCall
       Implements IGUIFunctionCall

	Private m_FunctionCall As CRTFunctionCall = Nothing

	''' <summary>
	''' Parsing uses the given runtime context. The function call object is created before parsing,
	''' so the properties always have an object to read.
	''' </summary>
	Sub New(ByVal aRtContext As CRTContext, ByVal astrFunctionCall As String)

		m_FunctionCall = New CRTFunctionCall()

		' Read function call.
		If (m_FunctionCall.ReadXML(astrFunctionCall, aRtContext) = False) Then
			Exit Sub
		End If
	End Sub

       Public ReadOnly Property FunctionId() As Integer Implements IGUIFunctionCall.FunctionId
           Get
               Return m_FunctionCall.FunctionId
           End Get
       End Property

       Public ReadOnly Property IsOnline() As Boolean Implements IGUIFunctionCall.IsOnline
           Get
               Dim lEnAppId As FDT.Runtime.CRTFunctionCall.RTFdtApplicationId = m_FunctionCall.ApplicationID
               ' Online means one of four application ids: global channel, local transaction,
               ' channel project or channel observer. Every other id reports False.
               If lEnAppId = FDT.Runtime.CRTFunctionCall.RTFdtApplicationId.GlobalChannel _
               Or lEnAppId = FDT.Runtime.CRTFunctionCall.RTFdtApplicationId.LocalTransaction _
               Or lEnAppId = FDT.Runtime.CRTFunctionCall.RTFdtApplicationId.ChannelProject _
               Or lEnAppId = FDT.Runtime.CRTFunctionCall.RTFdtApplicationId.ChannelObserver Then
                   Return True
               Else
                   Return False
               End If
           End Get
       End Property

End Class
