Imports ICS.Libraries.Core
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Extends GUI parameter separator class with RT behavior
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmSeparator
    Inherits CSeparator
    Implements IGUISeparator

#Region " Initialisation"
    Public Sub New(ByVal astrName As String)
        MyBase.New(astrName)
    End Sub
#End Region

#Region " IGUISeparator "

    Public ReadOnly Property Help() As String Implements IGUISeparator.Help
        Get
            'This base class (CSeparator) does not support parameter help text for the moment.
            'In order to avoid any trouble it returns an empty help string in fact in all cases.
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Get the label of the separator
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>Must be visible via GUI interfaces</remarks>
    Private Shadows ReadOnly Property Label() As String Implements IGUISeparator.Label
        Get
            ' Private, so reachable only through IGUISeparator. Code outside this class holding a
            ' CDtmSeparator sees the CSeparator Label.
            Return MyBase.Label
        End Get
    End Property

    Private Shadows ReadOnly Property Name() As String Implements IGUISeparator.Name
        Get
            ' Private for the same reason as Label. Only IGUISeparator callers reach this member;
            ' other outside code sees the CSeparator Name.
            Return MyBase.Name
        End Get
    End Property


    Public ReadOnly Property ToolTipText() As String Implements IGUISeparator.ToolTipText
        Get
            'This base class (CSeparator) does not support separator tooltip for the moment.
            'In order to avoid any trouble it returns an empty string in fact in all cases.
            Return String.Empty
        End Get
    End Property

#End Region

End Class
