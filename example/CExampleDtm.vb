Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime

''' <summary>The device DTM of an imagined Profibus PA level transmitter.</summary>
Public Class CExampleDtm
    Inherits CDeviceDtm

    Public Sub New(ByVal aRtContext As CDtmContext, ByVal aInstallationPath As String)
        MyBase.New(aRtContext, aInstallationPath)
    End Sub
End Class

''' <summary>The GUI of the DTM's functions; the function manager finds it by its interface.</summary>
Public Class CExampleControl
    Implements Jigfdt.Fdt100.IDtmActiveXControl
End Class
