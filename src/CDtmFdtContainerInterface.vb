' Exposes the runtime FDT container interface as a subclass hidden from COM that adds no behaviour
' of its own.
Option Strict On
Option Explicit On

Imports System
Imports LANTAVIA.Libraries.Core
Imports MIDETRA.DTM.FDT.Runtime

<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmFdtContainerInterface
    Inherits CRTFdtContainerInterface

#Region "internal functions"

    Public Sub New(ByVal aRTContext As CRTContext)
        ' Hands the runtime context straight to the base class.
        MyBase.New(aRTContext)
    End Sub

#End Region

End Class
