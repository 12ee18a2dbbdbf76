Option Explicit On 

Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Represents a specific group item within a parameter group.
''' </summary>
''' <remarks>
''' Each specific parameter group contains one ore more items.
''' </remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Friend Class CDtmGroupItem
    Inherits CGroupItem
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem

    ''' <summary>
    ''' Standard constructor.
    ''' </summary>
    ''' <param name="aItem">The group item this class contains.</param>
    Public Sub New(ByVal aItem As IGroupItemAccessor)
        ' CDtmGroup passes itself as the accessor when it creates its items.
        MyBase.New(aItem)
    End Sub

    ''' <summary>
    ''' The name of the group item.
    ''' </summary>
    ''' <value>
    ''' The name of this group item
    ''' </value>
    Public ReadOnly Property Name() As String Implements _
    MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.Name
        Get
            Return MyBase.Name
        End Get
    End Property

    ''' <summary>
    ''' The parameter of this group item.
    ''' </summary>
    ''' <value>
    ''' The parameter of this group item.
    ''' </value>
    Public ReadOnly Property GetParameter() As IGUIParameter Implements Remoting.IGUINodeItem.GetParameter
        Get
            ' Returns Nothing for separators and other non-parameter items, and for an item
            ' without an accessor.
            If m_ItemAccessor Is Nothing OrElse Not IsParameter Then
                Return Nothing
            End If
            Return (m_ItemAccessor.GetParameter(Key))
        End Get
    End Property

    ''' <summary>
    ''' The separator of this group item.
    ''' </summary>
    ''' <value>
    ''' The separator of this group item.
    ''' </value>
    Public ReadOnly Property GetSeparator() As IGUISeparator Implements Remoting.IGUINodeItem.GetSeparator
        Get
            If m_ItemAccessor Is Nothing OrElse Not IsSeparator Then
                Return Nothing
            End If
            Return m_ItemAccessor.GetSeparator(Key)
        End Get
    End Property

    ''' <summary>
    ''' Determines whether this group contains a parameter.
    ''' </summary>
    ''' <value>
    ''' Is true, if this node item contains a parameter.
    ''' </value>
    Public ReadOnly Property IsParameter() As Boolean Implements Remoting.IGUINodeItem.IsParameter
        Get
            ' Ordinal, case-sensitive comparison; any other spelling of the type counts as
            ' neither a parameter nor a separator.
            Return [Type] = "_PARAMETER"
        End Get
    End Property

    ''' <summary>
    ''' Determines whether this group contains a separator.
    ''' </summary>
    ''' <value>
    ''' Is true, if this node item contains a separator.
    ''' </value>
    Public ReadOnly Property IsSeparator() As Boolean Implements Remoting.IGUINodeItem.IsSeparator
        Get
            Return [Type] = "_SEPARATOR"
        End Get
    End Property

    Private Function IsVisible(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsVisible
        Return MyBase.IsVisible(anUserLevel)
    End Function

    Private Function IsLocked(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsLocked
        Return MyBase.IsLocked(anUserLevel)
    End Function

    ''' <summary>
    ''' Determines whether this group item is executable based on the passed user level.
    ''' </summary>
    ''' <param name="anUserLevel">The current user level.</param>
    ''' <returns>Is true, if this parameter is executable based on the passed user level.</returns>
    Private Function IsExecutable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsExecutable
        Return MyBase.IsExecutable(anUserLevel)
    End Function

    ''' <summary>
    ''' Determines weather this item is editable.
    ''' </summary>
    ''' <param name="anUserLevel">The current user level.</param>
    ''' <returns>Returns a boolean value indicitaing whether this parameter item is editable.</returns>
    Public Function IsEditable(ByVal anUserLevel As Integer) As Boolean Implements Remoting.IGUINodeItem.IsEditable
        ' A non-parameter item is editable whenever it is not locked. A parameter item
        ' additionally needs an existing parameter whose style is not READ_ONLY.
        Dim bEditable As Boolean = Not MyBase.IsLocked(anUserLevel)
        If Not IsParameter Then
            Return bEditable
        End If
        Dim lParam As IGUIParameter = Me.GetParameter
        If lParam Is Nothing Then
            ' A parameter that cannot be resolved is never editable, even when the item is
            ' unlocked.
            Return False
        End If
        Dim bReadOnly As Boolean
        bReadOnly = (lParam.Style = ParameterStyle.READ_ONLY)
        If Not bEditable OrElse bReadOnly Then
            Return False
        End If
        Return True
    End Function

    Private Function IsReadable(ByVal anUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINodeItem.IsReadable
        Return MyBase.IsReadable(anUserLevel)
    End Function

End Class
