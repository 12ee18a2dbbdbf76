Option Strict On
Option Explicit On

Imports ICS.Libraries.ProcessModel
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' Process block whose tags are created as CDtmParameter, which the property bag methods below
''' rely on.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmBlock
	Inherits CBlock

	' Construction and destruction

	' Copy constructor
	Public Sub New(ByVal aBlock As CDtmBlock)
		MyBase.New(CType(aBlock, CBlock))
	End Sub

	' Standard constructor
	Public Sub New(ByVal aGlobalData As IMirrorGlobalData)
		MyBase.New(aGlobalData)
	End Sub

	' Construction and destruction
	Public Sub New(ByVal aGlobalData As IMirrorGlobalData, ByVal aKey As CProcessKey)
		MyBase.New(aGlobalData, aKey)
	End Sub

	' Creates a block tag.
	Protected Overrides Function CreateTag(ByVal astrName As String, ByVal aType As System.TypeCode) As CProcessTag
		' Only CDtmParameter tags are read, written or listed below; tags of any other type
		' are skipped.
		Return New CDtmParameter(astrName, aType, m_GlobalData)
	End Function

	' Tries to cast a given process block into a CDtmBlock
	' Returns Nothing, if the given process block is not 
	' related to the CDtmBlock class.
	Public Shared Function [TryCast](ByVal aBlock As CProcessBlock) As CDtmBlock
		' Also returns Nothing for a Nothing block, because TypeOf is False for Nothing.
		If TypeOf aBlock Is CDtmBlock Then
			Return CType(aBlock, CDtmBlock)
		Else
			Return Nothing
		End If
	End Function

	Public Shared Function IsIgnoreMainBlock(ByVal astrParameterPath As String, ByVal aBlock As CProcessBlock) As Boolean
		' ignore the paramters here, not part of the Parameter model
		Static aNames() As String = {"_PARAMETER", "FDT"}
		' Matches only the exact, case-sensitive names. A Nothing block throws here.
		If aBlock.Name = "_MAINPARAMTABLE" AndAlso Array.IndexOf(aNames, astrParameterPath) <> -1 Then
			Return True
		Else
			Return False
		End If
	End Function

	' Read all block parameters from a appropriate property bag.
	Function ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) As Integer
		' Returns how many parameters reported success, not how many tags exist. Each
		' parameter receives the block key string.
		Dim i As Integer
		Dim lTag As CProcessTag
		Dim lParam As CDtmParameter
		Dim nResult As Integer = 0

		For i = 0 To Tags.Count - 1

			lTag = Tags(i)
			If TypeOf lTag Is CDtmParameter Then
				lParam = CType(lTag, CDtmParameter)


				'GS-I-4928
				If lParam.ReadFromPropBag(MyBase.Key.ToString(), aPropBag) Then
					nResult += 1
				End If
			End If
		Next
		Return nResult
	End Function

	' Write al block parameters to a appropriate property bag.
	Function WriteToPropBag(ByVal aHistory As IProcessHistory, ByVal aPropBag As CRTPropertyBag) As Integer
		' Returns how many parameters reported success. Each parameter receives the block key
		' string.
		Dim tag As CProcessTag
		Dim lParam As CDtmParameter
		Dim nResult As Integer = 0

		Dim i As Integer
		For i = 0 To Tags.Count - 1

               tag = Tags.Item(i)
			If TypeOf tag Is CDtmParameter Then
				lParam = CType(tag, CDtmParameter)

				'GS-I-4928
				If lParam.WriteToPropBag(MyBase.Key.ToString(), aHistory, aPropBag) Then
					nResult += 1
				End If
			End If
		Next

		Return nResult
	End Function

	''' <summary>
	''' Appends to the caller's list without clearing it. The return value is the number added
	''' by this call only.
	''' </summary>
	Public Function GetParameters(ByVal aParamList As ArrayList) As Integer
		Dim i As Integer

		Dim nCount As Integer = 0
		For i = 0 To Tags.Count - 1
               Dim tag As CProcessTag = Tags.Item(i)
			If TypeOf tag Is CDtmParameter Then
				aParamList.Add(CType(tag, CDtmParameter))
				nCount = nCount + 1
			End If
		Next

		Return nCount

	End Function

	' Clones the object
       Public Overrides Function Clone() As IProcessObject
           Return New CDtmBlock(Me)
       End Function

   End Class
