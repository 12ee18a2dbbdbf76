Option Explicit On
Option Strict On

Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Handels external access to <see cref="CParam"/> informations for
''' evaluating the depenencies of parameters or taggs in the DTM's Help
''' or Configuration Dialog.
''' </summary>
''' <remarks>
''' For a parameter there are several other parameter informations
''' (current value, related user interface label, ...) Dependent parameter is a 
''' parameter which is visible / invisible, enabled / disabled, etc. depending on 
''' the value of another parameter (condition parameter). When a value of the 
''' condition (DependencyName) parameter is changed, and values of the dependent 
''' parameters are also changed from <see cref="ReadNewValue"/> method) then values 
''' of these dependent parameters are updated and correspondent parameter 
''' informations (text, values, color, etc.) are returned to an external control 
''' (DTM) via call of the <see cref="CallBack"/> function.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CDtmExternalControl
    Implements MIDETRA.DTM.DeviceDTM.Business.Remoting.IDtmExternalControl

    ''' <summary>
    ''' Stays Nothing when the protected constructor is used; FunctionDepend then returns
    ''' Nothing.
    ''' </summary>
    Private m_FunctionDepend As CFunctionDepend = Nothing

    Protected Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal aFunctionDepend As MIDETRA.DTM.Model.DataModel.CFunctionDepend)
        MyBase.New()
        m_FunctionDepend = aFunctionDepend
    End Sub

    ''' <summary>
    ''' Hands out the dependency object given at construction, with no wrapping or copy.
    ''' </summary>
    ReadOnly Property FunctionDepend() As MIDETRA.DTM.Model.DataModel.IFunctionDepend Implements Remoting.IDtmExternalControl.FunctionDepend
        Get
            Return m_FunctionDepend
        End Get
    End Property
End Class
