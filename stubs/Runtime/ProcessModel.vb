' Stand-in for the process model library (ICS.Libraries.ProcessModel): values, ranges, tags,
' blocks, groups and the bases of the mirror, model base and orders. Only what src/ and the
' other stand-ins use is here.
Imports System.Globalization

Namespace ICS.Libraries.ProcessModel

    Public Interface IProcessObject
    End Interface

    Public Interface IProcessHistory
    End Interface

    Public Interface IProcessTransId
    End Interface

    ''' <summary>Something that wants to hear when a tag of the mirror changes.</summary>
    Public MustInherit Class CProcessTrigger
        Public MustOverride Sub OnTagChanged(ByVal astrTagName As String)
    End Class

    ''' <summary>A typed value; an empty value holds Nothing.</summary>
    Public Class CProcessValue

        Public Enum eConvertValue
            Undefined
            RawValue
        End Enum

        Private Shared ReadOnly s_Empty As New CProcessValue(TypeCode.Empty)
        Private ReadOnly m_Type As TypeCode
        Private m_Value As Object

        Public Sub New(ByVal aType As TypeCode)
            m_Type = aType
        End Sub

        Public Sub New(ByVal aValue As Object, ByVal aType As TypeCode)
            m_Type = aType
            If aValue IsNot Nothing Then m_Value = ConvertTo(aValue, aType)
        End Sub

        Public Shared ReadOnly Property Empty() As CProcessValue
            Get
                Return s_Empty
            End Get
        End Property

        Public ReadOnly Property DataType() As TypeCode
            Get
                Return m_Type
            End Get
        End Property

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                Return m_Value Is Nothing
            End Get
        End Property

        Public Function GetValue(ByRef aValue As Object) As Boolean
            If m_Value Is Nothing Then Return False
            aValue = m_Value
            Return True
        End Function

        ''' <summary>Parses user or device text in the invariant culture.</summary>
        Public Function SetConvertValue(ByVal astrValue As String) As eConvertValue
            Try
                m_Value = ConvertTo(astrValue, m_Type)
                Return eConvertValue.RawValue
            Catch ex As Exception
                Return eConvertValue.Undefined
            End Try
        End Function

        Public Shared Function MaxValue(ByVal aType As TypeCode) As CProcessValue
            Return New CProcessValue(GetTypeField(aType, "MaxValue"), aType)
        End Function

        Public Shared Function MinValue(ByVal aType As TypeCode) As CProcessValue
            Return New CProcessValue(GetTypeField(aType, "MinValue"), aType)
        End Function

        Private Shared Function GetTypeField(ByVal aType As TypeCode, ByVal astrField As String) As Object
            If aType = TypeCode.String OrElse aType = TypeCode.Empty OrElse aType = TypeCode.Object Then Return Nothing
            Dim lType As Type = Type.GetType("System." & aType.ToString())
            Return lType.GetField(astrField).GetValue(Nothing)
        End Function

        Private Shared Function ConvertTo(ByVal aValue As Object, ByVal aType As TypeCode) As Object
            If aType = TypeCode.Empty OrElse aType = TypeCode.Object Then Return aValue
            Dim lText As String = TryCast(aValue, String)
            If lText Is Nothing Then Return Convert.ChangeType(aValue, aType, CultureInfo.InvariantCulture)
            Select Case aType
                Case TypeCode.String
                    Return lText
                Case TypeCode.Boolean
                    If lText = "1" Then Return True
                    If lText = "0" Then Return False
                    Return Boolean.Parse(lText)
                Case TypeCode.Single
                    Return Single.Parse(lText, NumberStyles.Float, CultureInfo.InvariantCulture)
                Case TypeCode.Double
                    Return Double.Parse(lText, NumberStyles.Float, CultureInfo.InvariantCulture)
                Case Else
                    Return Convert.ChangeType(lText, aType, CultureInfo.InvariantCulture)
            End Select
        End Function

        ''' <summary>Orders two values of one type; Nothing on either side compares as equal.</summary>
        Friend Shared Function Compare(ByVal aLeft As CProcessValue, ByVal aRight As CProcessValue) As Integer
            If aLeft.m_Value Is Nothing OrElse aRight.m_Value Is Nothing Then Return 0
            If TypeOf aLeft.m_Value Is String OrElse TypeOf aRight.m_Value Is String Then
                Return String.CompareOrdinal(CStr(aLeft.m_Value), CStr(aRight.m_Value))
            End If
            Return Convert.ToDouble(aLeft.m_Value, CultureInfo.InvariantCulture).CompareTo(Convert.ToDouble(aRight.m_Value, CultureInfo.InvariantCulture))
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim lOther As CProcessValue = TryCast(obj, CProcessValue)
            If lOther Is Nothing Then Return False
            Return Object.Equals(m_Value, lOther.m_Value)
        End Function

        Public Overrides Function GetHashCode() As Integer
            If m_Value Is Nothing Then Return 0
            Return m_Value.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            If m_Value Is Nothing Then Return String.Empty
            Return Convert.ToString(m_Value, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>
    ''' Ranges "min..max" separated by ";". An empty bound is open; no range at all is total.
    ''' </summary>
    Public Class CProcessRange
        Private ReadOnly m_Min As New List(Of CProcessValue)
        Private ReadOnly m_Max As New List(Of CProcessValue)

        Public Shared Function Parse(ByVal astrRange As String, ByVal aType As TypeCode) As CProcessRange
            Dim lRange As New CProcessRange
            If String.IsNullOrEmpty(astrRange) OrElse astrRange = "*" Then Return lRange
            For Each lPart As String In astrRange.Split(";"c)
                Dim lPos As Integer = lPart.IndexOf("..", StringComparison.Ordinal)
                Dim lLow As String = If(lPos < 0, lPart, lPart.Substring(0, lPos)).Trim()
                Dim lHigh As String = If(lPos < 0, lPart, lPart.Substring(lPos + 2)).Trim()
                lRange.m_Min.Add(If(lLow.Length = 0, CProcessValue.MinValue(aType), New CProcessValue(lLow, aType)))
                lRange.m_Max.Add(If(lHigh.Length = 0, CProcessValue.MaxValue(aType), New CProcessValue(lHigh, aType)))
            Next
            Return lRange
        End Function

        Public ReadOnly Property IsTotal() As Boolean
            Get
                Return m_Min.Count = 0
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Min.Count
            End Get
        End Property

        Public Function GetMin(ByVal anIndex As Integer) As CProcessValue
            Return m_Min(anIndex)
        End Function

        Public Function GetMax(ByVal anIndex As Integer) As CProcessValue
            Return m_Max(anIndex)
        End Function

        Public ReadOnly Property AbsoluteMin() As CProcessValue
            Get
                Dim lResult As CProcessValue = Nothing
                For Each lValue As CProcessValue In m_Min
                    If lResult Is Nothing OrElse CProcessValue.Compare(lValue, lResult) < 0 Then lResult = lValue
                Next
                Return lResult
            End Get
        End Property

        Public ReadOnly Property AbsoluteMax() As CProcessValue
            Get
                Dim lResult As CProcessValue = Nothing
                For Each lValue As CProcessValue In m_Max
                    If lResult Is Nothing OrElse CProcessValue.Compare(lValue, lResult) > 0 Then lResult = lValue
                Next
                Return lResult
            End Get
        End Property

        Public Function IsBetween(ByVal aValue As CProcessValue) As Boolean
            If IsTotal Then Return True
            For i As Integer = 0 To m_Min.Count - 1
                If CProcessValue.Compare(m_Min(i), aValue) <= 0 AndAlso CProcessValue.Compare(aValue, m_Max(i)) <= 0 Then Return True
            Next
            Return False
        End Function
    End Class

    Public Class CProcessDepend
        Private ReadOnly m_Name As String

        Public Sub New(ByVal astrName As String)
            m_Name = astrName
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property
    End Class

    Public Class CProcessKey
        Private ReadOnly m_Parts() As String

        Public Sub New(ByVal astrFirst As String, ByVal astrSecond As String, ByVal astrThird As String)
            m_Parts = New String() {astrFirst, astrSecond, astrThird}
        End Sub

        Public Overrides Function ToString() As String
            Return String.Join(".", Array.FindAll(m_Parts, Function(s) Not String.IsNullOrEmpty(s)))
        End Function
    End Class

    Public MustInherit Class CProcessTag
    End Class

    ''' <summary>A read-only list for its users; the stand-ins fill it.</summary>
    Public MustInherit Class CProcessList(Of T)
        Private ReadOnly m_Items As New List(Of T)

        Public ReadOnly Property Count() As Integer
            Get
                Return m_Items.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal anIndex As Integer) As T
            Get
                Return m_Items(anIndex)
            End Get
        End Property

        Friend Sub Add(ByVal aItem As T)
            m_Items.Add(aItem)
        End Sub
    End Class

    Public Class CProcessTagList
        Inherits CProcessList(Of CProcessTag)
    End Class

    Public Class CProcessTransIdList
    End Class

    Public MustInherit Class CProcessBlock
        Implements IProcessObject

        Friend m_Name As String = String.Empty
        Friend m_Key As CProcessKey
        Private ReadOnly m_Tags As New CProcessTagList

        Public ReadOnly Property Name() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property Tags() As CProcessTagList
            Get
                Return m_Tags
            End Get
        End Property
    End Class

    Public Class CProcessBlockList
        Inherits CProcessList(Of CProcessBlock)
    End Class

    Public MustInherit Class CProcessGroup
        Implements IProcessObject

        Friend m_Id As String = String.Empty
        Friend m_Parent As CProcessGroup
        Friend ReadOnly m_Children As New List(Of CProcessGroup)

        Public ReadOnly Property Id() As String
            Get
                Return m_Id
            End Get
        End Property

        Public ReadOnly Property Parent() As CProcessGroup
            Get
                Return m_Parent
            End Get
        End Property

        Public ReadOnly Property IsRoot() As Boolean
            Get
                Return m_Parent Is Nothing
            End Get
        End Property

        Public ReadOnly Property ChildCount() As Integer
            Get
                Return m_Children.Count
            End Get
        End Property

        Public Function GetChild(ByVal anIndex As Integer) As CProcessGroup
            Return m_Children(anIndex)
        End Function
    End Class

    Public MustInherit Class CProcessMirror
    End Class

    Public MustInherit Class CProcessModelBase
    End Class

    Public MustInherit Class CProcessOrder
    End Class

End Namespace
