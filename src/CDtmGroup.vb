Option Explicit On
Option Strict On

Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Represents a DTM parameter group
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmGroup
    Inherits CGroup
    Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode


    Private m_DirectMode As Boolean
    Private m_Parameters As ArrayList = Nothing
    Private m_CommRequestedByGuiId As String = String.Empty

    Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(aGlobalData)
    End Sub

    ''' <summary>
    ''' Copy Constructor
    ''' </summary>
    ''' <param name="aGroup">The parameter group this instance is based on.</param>
    Public Sub New(ByVal aGroup As CDtmGroup)
        ' The fields declared in this class are not copied, so a copy starts with an empty
        ' CommRequestedByGuiId and no cached parameter list.
        MyBase.New(CType(aGroup, CGroup))
    End Sub

    ' Simulates older version in non working mode
    ' this code should be replaced as soon as the new version is ready for the implementation
    Private Function GetParameters() As ArrayList
        ' Only a non-Nothing list is cached. Later replacements of ParametersList are not
        ' seen, and a Nothing result is fetched again on the next call.
        If Not m_Parameters Is Nothing Then
            Return m_Parameters
        End If
        Dim lParamList As ArrayList = ParametersList
        If Not lParamList Is Nothing Then
            m_Parameters = lParamList
        End If
        Return m_Parameters
    End Function

    ''' <summary>
    ''' Creates the DTM specific group item on runtime.
    ''' </summary>
    ''' <returns>New instance of CDtmGroupItem.</returns>
    Protected Overrides Function CreateGroupItem() As CGroupItem
        Return New CDtmGroupItem(Me)
    End Function

    Protected Overrides Function CreateSeparator(ByVal astrName As String) As CSeparator
        Return New CDtmSeparator(astrName)
    End Function

    ''' <summary>
    ''' Returns the id path of a group related to its specific root parent node.
    ''' </summary>
    ''' <param name="aSpecificRootNode">The related specific root node.</param>
    ''' <returns>
    '''  Id path of the selected group.
    ''' </returns>
    Public Function IdPath(ByVal aSpecificRootNode As CDtmGroup) As String
        ' Walks up the parents until it reaches the given node or the tree root, and prepends
        ' each parent's id. The given node's own id is included; e.g. for C below B, IdPath(B)
        ' is CombinePaths(B.Id, C.Id). Passing Me returns just Me.Id.
        Dim lPath As String = Me.Id
        Dim lRoot As CProcessGroup = Me
        Dim lbDone As Boolean = (lRoot Is aSpecificRootNode)
        Do While Not lRoot Is Nothing AndAlso Not lRoot.IsRoot AndAlso Not lbDone
            lRoot = lRoot.Parent
            lPath = CRTParameterPath.CombinePaths(lRoot.Id, lPath)
            lbDone = (lRoot Is aSpecificRootNode)
        Loop
        Return lPath
    End Function

    ''' <summary>
    ''' Returns the label path of a group related to its specific root node.
    ''' </summary>
    ''' <param name="aSpecificRootNode">The related specific root node.</param>
    ''' <returns>Label path of the selected group.</returns>
    Public Function LabelPath(ByVal aSpecificRootNode As CDtmGroup) As String

        Dim lRoot As CProcessGroup
        Dim lName As String = Me.Text
        ' The result is this group's own text with one "> " per counted level. For Me it is ">
        ' Text"; for C below B, LabelPath(B) gives "> > Text".
        Dim lIndent As Integer = 1
        lRoot = Me
        Dim lbDone As Boolean = (lRoot Is aSpecificRootNode)
        While (Not lRoot Is Nothing) And Not lRoot.IsRoot AndAlso Not lbDone

            Dim lOtherName As String = ""
            lRoot = lRoot.Parent
            If TypeOf lRoot Is CDtmGroup Then
                Dim lParamGr As CDtmGroup = CType(lRoot, CDtmGroup)
                lOtherName = lParamGr.Text()
            End If
            lbDone = (lRoot Is aSpecificRootNode)
            lIndent += 1

        End While

        Do While lIndent > 0
            lName = "> " & lName
            lIndent -= 1
        Loop
        Return lName

    End Function

    ''' <summary>
    ''' Determines the next sibling node of this group.
    ''' </summary>
    ''' <returns>
    ''' The next <see cref="CDtmGroup"/> or Nothing if current node is already the last sibling.
    ''' </returns>
    Public Function NextSibling() As CDtmGroup
        ' Every sibling is assumed to be a CDtmGroup; any other type makes the cast throw.
        Dim lGroup As CDtmGroup = CType(Successor, CDtmGroup)
        If lGroup Is Nothing Then
            Return Nothing
        End If
        Dim lParent As CDtmGroup = CType(Parent, CDtmGroup)
        If lParent Is Nothing OrElse lParent.ChildCount < 0 Then
            Return Nothing
        End If
        Dim lFirst As CDtmGroup = CType(lParent.GetChild(0), CDtmGroup)
        ' A successor equal to the parent's first child is taken as a wrap-around, so the last
        ' sibling yields Nothing.
        If lGroup Is lFirst Then
            ' this must be the first node in the list, 
            ' so there is no next sibling
            Return Nothing
        End If
        Return lGroup
    End Function

    Private ReadOnly Property ChildNodeCount() As Integer Implements _
        MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ChildNodeCount
        Get
            Return ChildCount
        End Get
    End Property

    Private ReadOnly Property Child(ByVal aChildNodeIndex As Integer) As MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode Implements _
        MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Child
        Get
            ' Children are assumed to be CDtmGroup; any other child type makes this cast
            ' throw.
            Return CType(GetChild(aChildNodeIndex), CDtmGroup)
        End Get
    End Property

    ''' <summary>
    ''' Returns the node items of this group.
    ''' </summary>
    ''' <returns>The number of node items.</returns>
    Public ReadOnly Property NodeItemsCount() As Integer
        Get
            ' Counts every item, separators included.
            Return MyBase.ItemList.Count
        End Get
    End Property

    ''' <summary>
    ''' Returns the node items of this group.
    ''' </summary>
    ''' <returns>The list of node items.</returns>
    Public Function GetNodeItems() As ArrayList
        Return MyBase.ItemList
    End Function

    ''' <summary>
    ''' Returns a value indicating if the group contains at least one editable parameter.
    ''' </summary>
    ''' <param name="abChilds">
    ''' If true, all parameters within the group itself and all parameters with its childs.
    ''' If false, all parameters within the group itself.
    ''' </param>
    ''' <returns>True, if at least one parameter could be found, otherwise false.</returns>
    Private ReadOnly Property HasEditableParameters(ByVal anUserLevel As Integer, ByVal abChilds As Boolean) As Boolean
        Get
            ' The items of this group are checked before any child, and the first match ends
            ' the search. A group without items or children yields False.
            Dim bValue As Boolean
            Dim LItem As CDtmGroupItem
            ' check all first
            For Each LItem In ItemList
                If LItem.IsParameter AndAlso LItem.IsEditable(anUserLevel) Then
                    Return True
                End If
            Next LItem
            If Not abChilds Then
                Return False
            End If
            ' Here we should check all childs
            Dim LGroup As CDtmGroup
            Dim i As Integer
            For i = 0 To ChildCount - 1
                LGroup = CType(Me.GetChild(i), CDtmGroup)
                bValue = LGroup.HasEditableParameters(anUserLevel, abChilds)
                If bValue Then
                    Return True
                End If
            Next i
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Checks whether there is at least one editable parameter.
    ''' </summary>
    ''' <param name="aUserLevel">The current user level to check against.</param>
    ''' <param name="aNodeChildOption">
    ''' Additional check options: 
    ''' <list type="number">
    ''' <item>CNT only returns true, if all parameters within the controls group could be edited.</item>
    ''' <item>CNT_ANY returns true, if an editable parameter within the 
    ''' group or its childs could be edited.</item>
    ''' </list>
    ''' </param>
    ''' <returns>Returns the boolean check result.</returns>
    ''' <remarks>This method implements the <see cref="IGUINavigationNode"/>.</remarks>
    Private ReadOnly Property HasEditableParameters(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.HasEditableParameters
        Get
            ' NCN checks only this group's items. NCN_ANY checks only the children, each
            ' including its whole subtree, and skips this group's own items. NCN_ALL checks
            ' this group and all descendants. Any other value falls through and returns False.
            Select Case aNodeChildOption
                Case NodeChildOption.NCN
                    Return HasEditableParameters(aUserLevel, False)
                Case NodeChildOption.NCN_ANY
                    Dim i As Integer
                    For i = 0 To ChildCount - 1
                        Dim lGroup As CDtmGroup = CType(Me.GetChild(i), CDtmGroup)
                        If lGroup.HasEditableParameters(aUserLevel, NodeChildOption.NCN_ALL) Then
                            Return True
                        End If
                    Next i
                    Return False
                Case NodeChildOption.NCN_ALL
                    Return HasEditableParameters(aUserLevel, True)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Checks if at least one parameter contained within or below a group is readable. 
    ''' </summary>
    ''' <param name="aUserLevel">The current user level to check against.</param>
    ''' <param name="aNodeChildOption">
    ''' Additional check options: 
    ''' <list type="number">
    ''' <item>CNT checks whether all parameters within the group is readable.</item>
    ''' <item>CNT_ANY checks if at least one parameter within or below the group is readable.</item>
    ''' </list>
    ''' </param>
    ''' <returns>The boolean check result.</returns>
    Private ReadOnly Property IsReadable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsReadable
        Get
            ' Same option rules as HasEditableParameters; the base check receives the child
            ' flag.
            Select Case aNodeChildOption
                Case NodeChildOption.NCN
                    Return MyBase.IsReadable(aUserLevel, False)
                Case NodeChildOption.NCN_ANY
                    Dim i As Integer
                    For i = 0 To ChildCount - 1
                        Dim lGroup As CDtmGroup = CType(Me.GetChild(i), CDtmGroup)
                        If lGroup.IsReadable(aUserLevel, NodeChildOption.NCN_ALL) Then
                            Return True
                        End If
                    Next i
                    Return False
                Case NodeChildOption.NCN_ALL
                    Return MyBase.IsReadable(aUserLevel, True)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Checks if at least one parameter within or below a group is writeable.
    ''' </summary>
    ''' <param name="aUserLevel">The current user level to check against</param>
    ''' <param name="aNodeChildOption">
    ''' Additional check options: 
    ''' <list type="bullet">
    ''' <item>CNT checks whether all parameters within the group is writeable.</item>
    ''' <item>CNT_ANY checks if at least one parameter within or below the group is writeable.</item>
    ''' </list>
    ''' </param>
    ''' <returns>Returns the boolean check result.</returns>
    Private ReadOnly Property IsWriteable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As MIDETRA.DTM.GUI.Interface.NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsWriteable
        Get
            Select Case aNodeChildOption
                Case NodeChildOption.NCN
                    Return MyBase.IsWriteable(aUserLevel, False)
                Case NodeChildOption.NCN_ANY
                    Dim i As Integer
                    For i = 0 To ChildCount - 1
                        Dim lGroup As CDtmGroup = CType(Me.GetChild(i), CDtmGroup)
                        If lGroup.IsWriteable(aUserLevel, NodeChildOption.NCN_ALL) Then
                            Return True
                        End If
                    Next i
                    Return False
                Case NodeChildOption.NCN_ALL
                    Return MyBase.IsWriteable(aUserLevel, True)
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Determines whether a parameter is printable.
    ''' </summary>
    ''' <param name="aUserLevel">The current user level to check against.</param>
    ''' <param name="aNodeChildOption">
    ''' Additional check options: 
    ''' <list type="bullet">
    ''' <item>CNT checks whether all parameters within the group is printable.</item>
    '''<item> CNT_ANY checks if at least one parameter within or below 
    ''' the group is printable.</item>
    '''</list>
    ''' </param>
    ''' <returns>The boolean check result.</returns>
    Private ReadOnly Property IsPrintable(ByVal aUserLevel As Integer, ByVal aNodeChildOption As NodeChildOption) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsPrintable
        Get
            ' The base check takes no child flag, so NCN and NCN_ALL give the same result.
            ' Only NCN_ANY looks at the children.
            Select Case aNodeChildOption
                Case NodeChildOption.NCN
                    Return MyBase.IsPrintable(aUserLevel)
                Case NodeChildOption.NCN_ANY
                    Dim i As Integer
                    For i = 0 To ChildCount - 1
                        Dim lGroup As CDtmGroup = CType(Me.GetChild(i), CDtmGroup)
                        If lGroup.IsPrintable(aUserLevel, NodeChildOption.NCN_ALL) Then
                            Return True
                        End If
                    Next i
                    Return False
                Case NodeChildOption.NCN_ALL
                    Return MyBase.IsPrintable(aUserLevel)
            End Select
        End Get
    End Property

    Private ReadOnly Property IsLocked(ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsLocked
        Get
            Return MyBase.IsLocked(aUserLevel)
        End Get
    End Property

    Private ReadOnly Property Key() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Key
        Get
            Return MyBase.Id
        End Get
    End Property

    Private ReadOnly Property Text() As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Text
        Get
            Return GetPropertyString("Name")
        End Get
    End Property

    ''' <summary>
    ''' Set current v.b. to communication channel
    ''' </summary>
    ''' <remarks>
    ''' GS-I-5080: Conditional Group Info read always implemented in MVW
    ''' Dialogs.
    ''' </remarks>
    Private Sub SetParameter(ByVal aParameterName As String, ByVal aUserLevel As Integer, _
                             ByVal aValue As String) Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.SetParameter
        Dim lKey As New CProcessKey(MyBase.Id, "_PARAMETER", String.Empty)
    End Sub

    ''' <summary>
    ''' Converts the process state into the gui state.
    ''' </summary>
    ''' <returns>The related gui state.</returns>
    Private Function ProcessStateToGUIState() As ParameterState
        ' Invalid takes precedence, so an invalid group that is also modified reports INVALID.
        If MyBase.IsInvalid Then
            Return ParameterState.INVALID
        End If

        If MyBase.IsModified Then
            Return ParameterState.MODIFIED
        Else
            Return ParameterState.NOT_MODIFIED
        End If
    End Function


    Private ReadOnly Property State() As ParameterState Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.State
        Get
            Return ProcessStateToGUIState()
        End Get
    End Property

    Private Function UpdateNodeState() As ParameterState Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.UpdateNodeState
        ' Refreshes the base state first, so the returned state reflects current values,
        ' unlike State, which only reads.
        MyBase.UpdateState(False)
        Return ProcessStateToGUIState()
    End Function

    Private Function IsVisible(ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsVisible
        Return MyBase.IsVisible(aUserLevel)
    End Function

    ''' <summary>
    ''' Returns the help key related to item of a parameter specified by its name.
    ''' </summary>
    ''' <param name="aParameterName"></param>
    ''' <returns>String containing the help key.</returns>
    ''' <remarks>GS-I-4928</remarks>
    Private ReadOnly Property HelpContext(ByVal aParameterName As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.HelpContext
        Get
            ' The help key comes from the item's HelpID property, not from the parameter
            ' itself.
            Dim lItem As CGroupItem = Me.GetItemOfParameter(aParameterName)
            Return Me.GetPropertyString(lItem.Key, "HelpID")
        End Get
    End Property

    ''' <summary>
    ''' Returns the tool tip of the item of a parameter specified by its name.
    ''' </summary>
    Private ReadOnly Property ToolTipText(ByVal aParameterName As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.ToolTipText
        Get
            ' The tool tip comes from the item's ToolTip property, read the same way as the help key.
            Dim lItem As CGroupItem = Me.GetItemOfParameter(aParameterName)
            Return Me.GetPropertyString(lItem.Key, "ToolTip")
        End Get
    End Property

    Private ReadOnly Property IsControl() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsControl
        Get
            Return MyBase.IsControl
        End Get
    End Property

    Private ReadOnly Property IsDirectMode() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsDirectMode
        Get
            Return m_DirectMode
        End Get
    End Property

    Private Function DoPreEdit() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.DoPreEdit
        Return MyBase.DoPreEdit()
    End Function

    Private Function DoPostEdit() As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.DoPostEdit
        Return MyBase.DoPostEdit()
    End Function

    Private ReadOnly Property Environment() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIAppEnvironment Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.Environment
        Get
            ' The base environment must be a CDtmAppEnvironment; any other type makes this
            ' cast throw.
            Return CType(MyBase.Environment, CDtmAppEnvironment)
        End Get
    End Property

    ''' <summary>
    ''' Returns the persistent value of a parameter related to a parameter name.
    ''' </summary>
    ''' <param name="aParameterName">The name of the related parameter.</param>
    ''' <returns>Returns the persistent value of the parameter or an empty string if the parameter value is invalid.</returns>
    ''' <remarks>GS-I-4928</remarks>
    Private Function GetParameterPersistentValue(ByVal aParameterName As String) As String Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.GetParameterPersistentValue
        Return MyBase.GetPersistentValue(aParameterName)
    End Function

    Private Function GetExternalControl() As MIDETRA.DTM.GUI.Interface.Remoting.IGUIExternalControl Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.GetExternalControl
        ' Each call returns a new wrapper around the current dependency object.
        Return New CDtmExternalControl(MyBase.GetExternalControlDepend)
    End Function

    Private Function IsExpanded(ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsExpanded
        Return MyBase.IsExpanded(aUserLevel)
    End Function

    ''' <summary>
    ''' Get current v.b. from communication channel
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CommRequestedByGuiId() As String
        Get
            Return m_CommRequestedByGuiId
        End Get
        Set(ByVal Value As String)
            ' VB string comparison treats Nothing as empty, so setting Nothing while the value
            ' is empty leaves it unchanged.
            If Value <> m_CommRequestedByGuiId Then
                m_CommRequestedByGuiId = Value
            End If
        End Set
    End Property

    Private Function IsInvalidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsInvalidModified
        Return MyBase.IsInvalidModified(aCheckChilds, aUserLevel)
    End Function

    Private Function IsValidModified(ByVal aCheckChilds As Boolean, ByVal aUserLevel As Integer) As Boolean Implements MIDETRA.DTM.GUI.Interface.Remoting.IGUINavigationNode.IsValidModified
        Return MyBase.IsValidModified(aCheckChilds, aUserLevel)
    End Function


    Public Function IsModified() As Boolean
        Return MyBase.IsModified
    End Function

    Public Overrides Function Clone() As IProcessObject
        ' Uses the copy constructor, so the per-instance fields of this class start fresh in
        ' the clone.
        Return New CDtmGroup(Me)
    End Function

End Class
