Option Strict On
Option Explicit On

Imports System.Xml
Imports LANTAVIA.Libraries.Core
Imports LANTAVIA.Libraries.EventLog
Imports LANTAVIA.Libraries.ProcessModel
Imports MIDETRA.DTM.Global.Traces
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface.Remoting


''' <summary>
''' Walks the group tree under one function group for printouts. The object is both the list and
''' the cursor: First, FirstChildOf and NextOf return Me positioned on the current item, or a
''' new list for a child group. Items hidden or not printable at the mirror's user level are
''' skipped.
''' </summary>
Public Class CDtmDocParameterList
    Implements IRTParameterList, IRTParameter

#Region "member data"

    Private m_DtmFunctionCall As CDtmPrintFunctionCall
    Private m_RootNode As CDtmGroup
    Private m_CurrentNode As CDtmGroup
    Private m_CurrentChildNode As CDtmGroup
    Private m_CurrNodeItem As CDtmGroupItem
    Private m_CurrSeparator As CDtmGroupItem
    Private m_Mirror As CDtmMirror = Nothing
    Private m_DictTextNoPrivFunctionPrintOut As String

#End Region

#Region "internal functions"

    Public Sub New(ByVal aFuncCall As CDtmPrintFunctionCall, ByVal aMirror As CDtmMirror)
        m_DtmFunctionCall = aFuncCall
        m_Mirror = aMirror

        ' An unknown function id falls back to the whole tree.
        Dim l_Group As IGUINavigationNode = m_Mirror.GetGroup(aFuncCall.FunctionId.ToString)
        If l_Group Is Nothing Then
            l_Group = m_Mirror.GetRootGroup
        End If
        m_RootNode = CType(l_Group, CDtmGroup)
        ' The cursor starts empty, and m_CurrentNode stays Nothing until First sets it.
        Initialize()

        ' dictionary text to mark a group printout when it's a control group (no rights for PRogramming function)
        m_DictTextNoPrivFunctionPrintOut = m_Mirror.GetDictonaryText("Fdt.DTMDocumentation.NoPrivFktnParamsPrintOut")
    End Sub

    ''' <summary>
    ''' Child list for aNode. It shares the root, function call, mirror and dictionary text, and
    ''' starts from the parent's current item and separator. m_CurrentChildNode is not copied.
    ''' </summary>
    Public Sub New(ByVal aDtmDocParameterList As CDtmDocParameterList, ByVal aNode As CDtmGroup)
        m_DtmFunctionCall = aDtmDocParameterList.m_DtmFunctionCall
        m_Mirror = aDtmDocParameterList.m_Mirror
        m_RootNode = aDtmDocParameterList.m_RootNode
        m_CurrentNode = aNode
        m_CurrNodeItem = aDtmDocParameterList.m_CurrNodeItem

        m_CurrSeparator = aDtmDocParameterList.m_CurrSeparator
        ' dictionary text to mark a group printout when it's a control group (no rights for PRogramming function)
        m_DictTextNoPrivFunctionPrintOut = aDtmDocParameterList.m_DictTextNoPrivFunctionPrintOut
    End Sub

    Private Function IsParameter(ByVal aGroupItem As CDtmGroupItem) As Boolean
        If aGroupItem Is Nothing Then Return False
        Return aGroupItem.IsParameter
    End Function

    ''' <summary>
    ''' False only when the node is missing or the item is a parameter. Any other item, Nothing
    ''' included, counts.
    ''' </summary>
    Private Function IsDirectoryOrSeparator(ByVal aNode As CDtmGroup, _
                                            ByVal aGroupItem As CDtmGroupItem) As Boolean
        If aNode Is Nothing Then Return False
        If IsParameter(aGroupItem) Then Return False
        Return Not IsSeparator(aGroupItem) OrElse True
    End Function

    Private Function IsSeparator(ByVal aGroupItem As CDtmGroupItem) As Boolean
        If aGroupItem Is Nothing Then Return False
        If Not aGroupItem.IsSeparator Then Return False
        Return True
    End Function

    Private Function GetNodeItemFullName(ByVal aGroup As CDtmGroup, _
                                         ByVal aSeparator As CDtmGroupItem, _
                                         ByVal aGroupItem As CDtmGroupItem) As String
        ' <remarks>These separate functions allow to add more delimiter after a group or 
        ' to add a ressource text before each parameter/separator/group.</remarks>
        If aGroup Is Nothing Then Return String.Empty
        If aGroupItem Is Nothing Then Return String.Empty

        ' Path relative to the root group. The current separator's name goes between the group
        ' path and the item name, unless the item is that separator itself. Separator paths
        ' also get a trailing separator.
        Dim l_GroupItemPath As String
        Dim l_ParamName As String = GetNodeItemName(aGroupItem)
        l_GroupItemPath = aGroup.IdPath(m_RootNode)

        ' get group part from nearest separator
        If Not aGroupItem Is aSeparator And IsSeparator(aSeparator) Then
            Dim l_SeparatorName As String = GetNodeItemName(aSeparator)
            l_GroupItemPath = CRTParameterPath.CombinePaths(l_GroupItemPath, l_SeparatorName)
        End If

        ' add item name
        l_GroupItemPath = CRTParameterPath.CombinePaths(l_GroupItemPath, l_ParamName)

        ' path must start with "/" 
        CRTParameterPath.SupplyLeadingSeparator(l_GroupItemPath)
        If IsSeparator(aGroupItem) Then CRTParameterPath.SupplyTrailingSeparator(l_GroupItemPath)
        Return l_GroupItemPath
    End Function

    ''' <summary>
    ''' Returns Nothing for any index outside the list or for a non-group entry, which ends the
    ''' scans below.
    ''' </summary>
    Private Function GetNodeItemByIndex(ByVal aNodeItems As ArrayList, ByVal aIndex As Integer) As CDtmGroupItem
        If aNodeItems Is Nothing Then Return Nothing
        If aIndex < 0 Then Return Nothing
        If aIndex >= aNodeItems.Count Then Return Nothing
        If Not TypeOf aNodeItems(aIndex) Is CDtmGroupItem Then Return Nothing
        Return DirectCast(aNodeItems(aIndex), CDtmGroupItem)
    End Function

    Private Function GetNextNodeItem(ByVal aCurrentNode As CDtmGroup, _
                                     ByVal aCurrentGroupItem As CDtmGroupItem, _
                                     ByVal aFirst As Boolean) As CDtmGroupItem
        If aCurrentNode Is Nothing Then Return Nothing

        Dim l_NodeItems As ArrayList = aCurrentNode.GetNodeItems
        ' When not first, the search resumes after aCurrentGroupItem. If that item is no
        ' longer in the list, IndexOf gives -1 and the scan restarts at 0.
        Dim l_Index As Integer = 0
        If Not aFirst Then
            l_Index = l_NodeItems.IndexOf(aCurrentGroupItem) + 1
        End If
        Dim l_GroupItem As CDtmGroupItem = GetNodeItemByIndex(l_NodeItems, l_Index)

        ' With this setting on, neither visibility nor printability is checked. It is read
        ' again on every call.
        Dim l_blShowInvisibleParameter As Boolean
        ' core maybe temporarily showing invisible parameter
        l_blShowInvisibleParameter = CBool(m_Mirror.Environment.GetConfigValue(GUI_SHOW_INVISIBLE_PARAMETER_KEY, GUI_SHOW_INVISIBLE_PARAMETER_DEF))
        Dim l_currentUserLevel As Integer = m_Mirror.UserLevel

        If Not l_blShowInvisibleParameter Then ' temporarily showing invisible parameter?
            ' Steps forward until an item is visible and printable at the current user level,
            ' or the list runs out.
            Do While Not l_GroupItem Is Nothing AndAlso (Not l_GroupItem.IsVisible(l_currentUserLevel) OrElse Not l_GroupItem.IsPrintable(l_currentUserLevel))
                l_Index += 1
                l_GroupItem = GetNodeItemByIndex(l_NodeItems, l_Index)
            Loop
        End If

        Return l_GroupItem
    End Function

    Private Function GetNextNode(ByVal aCurrentNode As CDtmGroup) As CDtmGroup
        Dim l_NextNode As CDtmGroup

        l_NextNode = GetFirstChildNode(aCurrentNode)
        If Not l_NextNode Is Nothing Then
            Return l_NextNode
        End If
        l_NextNode = aCurrentNode.NextSibling
        If Not l_NextNode Is Nothing Then
            Return l_NextNode
        End If
        Return Nothing
    End Function

    Private Function GetFirstChildNode(ByVal aNode As CDtmGroup) As CDtmGroup
        If aNode Is Nothing Then
            Return Nothing
        End If
        If aNode.ChildCount = 0 Then
            Return Nothing
        End If
        ' Child groups are only entered when the print call asks for children.
        If Not m_DtmFunctionCall.PrintChilds Then
            Return Nothing
        End If

        Dim l_AllChilds As Boolean = False
        Dim l_CurrentUserLevel As Integer = m_Mirror.UserLevel
        For i As Integer = 0 To aNode.ChildCount - 1
            Dim l_Child As CDtmGroup
            l_Child = CType(aNode.GetChild(i), CDtmGroup)
            If l_AllChilds Then
                Return l_Child
            End If
            ' Returns only the first child that is both visible and printable. Later children
            ' are reached through GetNextSiblingNode.
            If l_Child.IsVisible(l_CurrentUserLevel) AndAlso l_Child.IsPrintable(l_CurrentUserLevel) Then
                Return l_Child
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Same filter as GetFirstChildNode, but along siblings. aNode must not be Nothing.
    ''' </summary>
    Private Function GetNextSiblingNode(ByVal aNode As CDtmGroup) As CDtmGroup
        Dim l_Sibling As CDtmGroup
        l_Sibling = aNode.NextSibling
        Dim l_AllNextSibling As Boolean = False
        Dim l_CurrentUserLevel As Integer = m_Mirror.UserLevel
        Do While Not l_Sibling Is Nothing
            If l_AllNextSibling Then
                Return l_Sibling
            End If
            If l_Sibling.IsVisible(l_CurrentUserLevel) AndAlso l_Sibling.IsPrintable(l_CurrentUserLevel) Then
                Return l_Sibling
            End If
            l_Sibling = l_Sibling.NextSibling
        Loop
        Return Nothing
    End Function

    ''' <summary>
    ''' Clears only the item cursor and keeps m_CurrentNode.
    ''' </summary>
    Private Sub Initialize()
        m_CurrentChildNode = Nothing
        m_CurrNodeItem = Nothing
        m_CurrSeparator = Nothing
    End Sub

    Private Function GetNodeItemLabel(ByVal aNodeItem As CDtmGroupItem) As String
        If aNodeItem Is Nothing Then Return String.Empty

        If aNodeItem.IsParameter Then
            Dim l_Param As IGUIParameter = aNodeItem.GetParameter
            If l_Param Is Nothing Then Return String.Empty
            Return l_Param.Label
        End If

        If aNodeItem.IsSeparator Then
            Dim l_Sep As IGUISeparator = aNodeItem.GetSeparator
            If l_Sep Is Nothing Then Return String.Empty
            Return l_Sep.Label
        End If

        Return String.Empty
    End Function

    Private Function GetNodeItemName(ByVal aNodeItem As CDtmGroupItem) As String
        If aNodeItem Is Nothing Then Return String.Empty

        If aNodeItem.IsParameter Then
            Dim l_param As IGUIParameter = aNodeItem.GetParameter
            If l_param Is Nothing Then Return String.Empty
            Return l_param.Name
        End If

        If aNodeItem.IsSeparator Then
            Dim l_sep As IGUISeparator = aNodeItem.GetSeparator
            If l_sep Is Nothing Then Return String.Empty
            Return l_sep.Name
        End If

        Return String.Empty
    End Function

    Private Function GetParameterValue(ByVal aNodeItem As CDtmGroupItem) As Object
        If Not IsParameter(aNodeItem) Then Return Nothing

        Dim l_param As IRTParameter = CType(aNodeItem.GetParameter, IRTParameter)
        If l_param Is Nothing Then Return Nothing
        Return l_param.Value
    End Function

    Private Property ParameterValue(ByVal aNodeItem As CDtmGroupItem) As Object
        Get
            If Not IsParameter(aNodeItem) Then Return Nothing
            Dim l_param As IRTParameter = CType(aNodeItem.GetParameter, IRTParameter)
            If l_param Is Nothing Then Return Nothing
            Return l_param.Value
        End Get
        Set(ByVal Value As Object)
            If Not IsParameter(aNodeItem) Then Return
            Dim l_param As IRTParameter = CType(aNodeItem.GetParameter, IRTParameter)
            If l_param Is Nothing Then Return
            l_param.Value = Value
        End Set
    End Property

    ' When rendering, detect and react on the occurance of seperators following another separator
    ' without any parameters or directories inbetween
    Private Function IsExistingSeparatorChanged(ByVal aNewSeparatorItem As CDtmGroupItem, ByVal aOldSeparatorItem As CDtmGroupItem) As Boolean
        ' True only when both are separators and they are different objects.
        If (IsSeparator(aNewSeparatorItem) And IsSeparator(aOldSeparatorItem)) Then
            If Not (aNewSeparatorItem Is aOldSeparatorItem) Then Return True ' we have a separator switch
        End If
        Return False
    End Function

#End Region

#Region "IRTParameterList Implementation"
    Public Function First() As IRTParameter Implements IRTParameterList.First
        ' if user level is high enough, start at the root node
        Dim l_UserLevel As Integer = m_Mirror.UserLevel
        ' If the root is hidden or not printable, m_CurrentNode keeps its previous value, so a
        ' fresh list returns Nothing.
        If m_RootNode.IsVisible(l_UserLevel) AndAlso m_RootNode.IsPrintable(l_UserLevel) Then
            m_CurrentNode = m_RootNode
        End If
        Initialize() ' delete the current node item and the current child node
        If m_CurrentNode Is Nothing Then
            Return Nothing
        End If

        Return Me
    End Function

    Public Function FirstChildOf(ByVal aCurrent As IRTParameter) _
        As IRTParameter Implements IRTParameterList.FirstChildOf
        ' Only cursors of this class are accepted, and anything else ends the walk.
        If Not TypeOf (aCurrent) Is CDtmDocParameterList Then Return Nothing 'aCurrent maybe out of *this* list

        ' A separate list object was returned earlier for a child group. It keeps its own
        ' cursor, so the call is handed to it.
        If aCurrent IsNot Me Then 'calling on a child parameter list. 
            Dim l_list As CDtmDocParameterList = CType(aCurrent, CDtmDocParameterList)
            Return l_list.FirstChildOf(aCurrent)
        Else

            ' get next param or separator in this node
            Dim l_NextNodeItem As CDtmGroupItem

            ' if separator is parent next param is necessarily in the same node
            If IsSeparator(m_CurrNodeItem) Then
                ' Under a separator only a following parameter counts as a child. Anything
                ' else falls through to Nothing.
                l_NextNodeItem = GetNextNodeItem(m_CurrentNode, m_CurrNodeItem, False)
                If IsParameter(l_NextNodeItem) Then
                    m_CurrNodeItem = l_NextNodeItem
                    Return Me
                End If
            Else
                ' Otherwise the scan starts again at the node's first item, whatever the
                ' current item is.
                l_NextNodeItem = GetNextNodeItem(m_CurrentNode, m_CurrNodeItem, True)
                If Not l_NextNodeItem Is Nothing Then ' there are more nodeitems in this node
                    m_CurrNodeItem = l_NextNodeItem
                    ' The separator is remembered so that later full names include it.
                    If IsSeparator(m_CurrNodeItem) Then m_CurrSeparator = m_CurrNodeItem
                    Return Me
                Else ' no more parameter or separator in this subtree; maybe but their childnodes!
                    ' A node with no printable items still yields its first printable child
                    ' group, as a new list.
                    Dim l_NextNode As CDtmGroup = GetFirstChildNode(m_CurrentNode)
                    If Not l_NextNode Is Nothing Then
                        m_CurrentChildNode = l_NextNode
                        ' initialize new child parameter list
                        Return New CDtmDocParameterList(Me, m_CurrentChildNode)
                    End If
                End If
            End If

            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' There is no lookup by name, so this always returns Nothing.
    ''' </summary>
    Public Function Lookup(ByVal aFullName As String) _
        As IRTParameter Implements IRTParameterList.Lookup
        Return Nothing
    End Function

    Public Function NextOf(ByVal aCurrent As _
                                IRTParameter) As IRTParameter _
        Implements IRTParameterList.NextOf

        If Not TypeOf aCurrent Is CDtmDocParameterList Then Return Nothing 'aCurrent maybe out of *this* list

        If aCurrent IsNot Me Then 'calling on a child parameter list. 
            Dim l_list As CDtmDocParameterList = CType(aCurrent, CDtmDocParameterList)
            Return l_list.NextOf(aCurrent)
        End If

        ' op to work with is this parameterlist
        ' get next param or separator in this node
        Dim l_NextNodeItem As CDtmGroupItem
        ' var to store the nextnode (if nextnode is this node calls GetNextSibling...)
        Dim l_NextNode As CDtmGroup

        'calling on me(the current Item). Item is parameter (or parameter group)

        ' if current node is a normal parameter, we call nextOf for himself.
        ' if current node is a separator, we call nextOf for the parameter surrounded by this separator.
        If IsParameter(m_CurrNodeItem) Or IsSeparator(m_CurrNodeItem) Then
            ' the Full Name of the current parameterlist and that of the parameter
            ' to find out, if we are operating on the right node!

            If GetNodeItemFullName(m_CurrentNode, m_CurrSeparator, m_CurrNodeItem) _
                = aCurrent.FullName Then
                ' The full name check confirms that aCurrent is the item this cursor stands
                ' on. On a mismatch the call ends with Nothing.
                l_NextNodeItem = GetNextNodeItem(m_CurrentNode, m_CurrNodeItem, False)
                If Not l_NextNodeItem Is Nothing Then 'more nodeitems
                    If IsSeparator(m_CurrNodeItem) Then
                        ' Case Current = Separator of params or sepas
                        If IsParameter(l_NextNodeItem) Then
                            m_CurrNodeItem = l_NextNodeItem
                            Return Me
                        ElseIf IsSeparator(l_NextNodeItem) Then
                            m_CurrNodeItem = l_NextNodeItem
                            ' A separator directly after a separator starts a new section.
                            m_CurrSeparator = m_CurrNodeItem
                            Return Me
                        End If
                    ElseIf IsParameter(m_CurrNodeItem) Then
                        ' Case Current = parameter
                        If IsParameter(l_NextNodeItem) Then
                            ' current and next are parameters
                            m_CurrNodeItem = l_NextNodeItem
                            Return Me
                        ElseIf IsSeparator(l_NextNodeItem) Then
                            ' Check for separators bordering without parameters/directories between only
                            ' a: There already was a separator that triggered IsExistingSeparatorChanged()
                            ' b: Current pararmeter "surrounded" by separators but no next parameter
                            ' => break current parameter list
                            ' This may occur for "print with children" due to user entering 
                            ' separator/parameter structure manually
                            If Not m_CurrSeparator Is Nothing AndAlso IsExistingSeparatorChanged(l_NextNodeItem, m_CurrSeparator) Then
                                ' Did not remind m_CurrentChildNode but have to do this here!
                                m_CurrSeparator = Nothing
                                ' A parameter followed by a different separator while already
                                ' inside a section ends this list, and the section is
                                ' forgotten.
                                Return Nothing
                            End If

                            ' The first separator after plain parameters opens a section.
                            m_CurrNodeItem = l_NextNodeItem
                            m_CurrSeparator = m_CurrNodeItem
                            Return Me
                        End If
                    End If
                Else ' no more nodeItems
                    ' there is no next parameter or separator
                    ' reset index only if current is separator
                    If IsSeparator(m_CurrNodeItem) Then
                        ' A trailing separator closes its section, then the walk goes on into
                        ' child groups.
                        m_CurrSeparator = Nothing
                    ElseIf IsParameter(m_CurrNodeItem) AndAlso Not m_CurrSeparator Is Nothing Then
                        ' Check for "separators closing without parameter between"
                        m_CurrSeparator = Nothing
                        ' The last parameter of a section ends this list.
                        Return Nothing
                    End If

                    ' Cleared before descending, so a later call on this list takes the
                    ' sibling branch below.
                    m_CurrNodeItem = Nothing
                    l_NextNode = GetFirstChildNode(m_CurrentNode)
                    If Not l_NextNode Is Nothing Then
                        m_CurrentChildNode = l_NextNode
                        ' initialize new child parameter list
                        Return New CDtmDocParameterList(Me, m_CurrentChildNode)
                    End If
                End If

            End If

        ElseIf Not m_CurrentNode Is Nothing Then 'no more parameters, same node
            ' The root has no siblings to move to.
            If m_CurrentNode Is m_RootNode Then
                'no more node so no next
                Return Nothing
            Else
                ' Moves this same list to the next printable sibling group and returns it as a
                ' directory item.
                l_NextNode = GetNextSiblingNode(m_CurrentNode)
                If Not l_NextNode Is Nothing Then
                    m_CurrentNode = l_NextNode
                    Return Me
                End If
            End If
        End If

        Return Nothing
    End Function

    Public ReadOnly _
        Property FullName() As String Implements IRTParameter.FullName
        Get

            Dim l_FullName As String = String.Empty
            'not root but directory or separator
            If IsDirectoryOrSeparator(m_CurrentNode, m_CurrNodeItem) Then

                ' Separator paths are built without the current section separator, which gives
                ' the group path plus the separator name.
                If IsSeparator(m_CurrNodeItem) Then
                    ' remove root group from fullname
                    l_FullName = GetNodeItemFullName(m_CurrentNode, Nothing, m_CurrNodeItem)
                    CRTParameterPath.SupplyTrailingSeparator(l_FullName)
                    Return l_FullName
                Else
                    ' remove root group from fullname
                    l_FullName = m_CurrentNode.IdPath(m_RootNode)
                    ' Directories get both a leading and a trailing separator and are relative
                    ' to the root group.
                    CRTParameterPath.SupplyLeadingSeparator(l_FullName)

                    CRTParameterPath.SupplyTrailingSeparator(l_FullName)
                    Return l_FullName
                End If


            ElseIf IsParameter(m_CurrNodeItem) Then
                ' remove root group from fullname
                l_FullName = GetNodeItemFullName(m_CurrentNode, m_CurrSeparator, m_CurrNodeItem)
                Return l_FullName
            End If
            ' Empty when there is no current node.
            Return String.Empty
        End Get
    End Property

    Public ReadOnly _
        Property IsDirectory() As Boolean Implements IRTParameter.IsDirectory
        Get
            Return IsDirectoryOrSeparator(m_CurrentNode, m_CurrNodeItem)
        End Get
    End Property

    ''' <summary>
    ''' Handles printing labels for devicetypes, directories, seperators and parameters properly  
    ''' </summary>
    Public ReadOnly _
         Property Label() As String Implements IRTParameter.Label
        Get
            If IsDirectoryOrSeparator(m_CurrentNode, m_CurrNodeItem) Then

                If IsSeparator(m_CurrNodeItem) Then
                    ' A separator prints as its label between dashes, for example label Range
                    ' gives "--- Range ---".
                    Return "--- " & GetNodeItemLabel(m_CurrNodeItem) & " ---"
                Else
                    ' remove root group from label (=devicetype)
                    Dim l_Label As String
                    l_Label = m_CurrentNode.LabelPath(m_RootNode) ' no indentation for Langauge description

                    ' mark a group printout when it's a control group (no rights for PRogramming function)
                    If Not m_CurrentNode Is Nothing AndAlso m_CurrentNode.IsControl Then
                        ' A control group gets the dictionary text in parentheses after its
                        ' label path.
                        l_Label = l_Label + " (" + m_DictTextNoPrivFunctionPrintOut + ")"
                    End If

                    Return l_Label
                End If

            ElseIf IsParameter(m_CurrNodeItem) Then
                Return GetNodeItemLabel(m_CurrNodeItem)
            End If
            Return String.Empty
        End Get
    End Property

    Public Function ReadFromDtmVariable(ByVal aDOMNode As XmlElement) _
        As Boolean Implements IRTParameter.ReadFromDtmVariable
        ' Only parameter items can be read or written here. Directories and separators return
        ' False.
        If Not IsParameter(m_CurrNodeItem) Then Return False
        Dim l_param As CDtmParameter = CType(m_CurrNodeItem.GetParameter, CDtmParameter)
        If l_param Is Nothing Then Return False

        Return l_param.ReadFromDtmVariable(aDOMNode)
    End Function


#End Region

#Region "IRTParameter implementation"

    Public Property Value() As Object Implements IRTParameter.Value
        Get
            If Not IsParameter(m_CurrNodeItem) Then Return Nothing
            Return GetParameterValue(m_CurrNodeItem)
        End Get
        Set(ByVal Value As Object)
            ' Writes on directories and separators are ignored.
            If Not IsParameter(m_CurrNodeItem) Then Return
            Me.ParameterValue(m_CurrNodeItem) = Value
        End Set
    End Property


    Public Function WriteToDocVariable(ByVal aDOMNode As XmlElement) _
        As Boolean Implements IRTParameter.WriteToDocVariable

        If Not IsParameter(m_CurrNodeItem) Then Return False
        Dim l_param As CDtmParameter = CType(m_CurrNodeItem.GetParameter, CDtmParameter)
        If l_param Is Nothing Then Return False
        Return l_param.WriteToDocVariable(aDOMNode)
    End Function


    Public Function WriteToDtmVariable(ByVal aDOMNode As XmlElement) _
        As Boolean Implements IRTParameter.WriteToDtmVariable
        If Not IsParameter(m_CurrNodeItem) Then Return False
        Dim l_param As CDtmParameter = CType(m_CurrNodeItem.GetParameter, CDtmParameter)
        If l_param Is Nothing Then Return False
        Return l_param.WriteToDtmVariable(aDOMNode)
    End Function
#End Region

End Class
