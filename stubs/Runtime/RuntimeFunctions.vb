' Stand-in for the function part of the FDT runtime (MIDETRA.DTM.FDT.Runtime): function calls,
' the DTM's functions as its DTMDataModel.xml describes them (&lt;Function&gt; elements), the
' function manager base and the documentation document built from a parameter list.
Imports System.IO

Namespace MIDETRA.DTM.FDT.Runtime

    ''' <summary>A frame's call of a DTM function: &lt;FunctionCall functionId="" operationPhase="" applicationId=""/&gt;.</summary>
    Public Class CRTFunctionCall
        Public Enum RTFdtApplicationId
            None
            GlobalChannel
            LocalTransaction
            ChannelProject
            ChannelObserver
        End Enum

        Private m_ApplicationId As RTFdtApplicationId
        Private m_OperationPhase As CRTOperationPhase.RTDtmOperationPhase

        Public Sub New()
        End Sub

        Protected Sub New(ByVal aFunctionCall As CRTFunctionCall)
            FunctionId = aFunctionCall.FunctionId
            m_ApplicationId = aFunctionCall.m_ApplicationId
            m_OperationPhase = aFunctionCall.m_OperationPhase
        End Sub

        Public Property FunctionId() As Integer

        Public ReadOnly Property ApplicationID() As RTFdtApplicationId
            Get
                Return m_ApplicationId
            End Get
        End Property

        Public ReadOnly Property OperationPhase() As CRTOperationPhase.RTDtmOperationPhase
            Get
                Return m_OperationPhase
            End Get
        End Property

        Public Function ReadXML(ByVal astrXml As String, ByVal aContext As CRTContext) As Boolean
            Try
                Dim lDocument As New XmlDocument
                lDocument.LoadXml(astrXml)
                Dim lElement As XmlElement = lDocument.DocumentElement
                FunctionId = Integer.Parse(lElement.GetAttribute("functionId"))
                If lElement.HasAttribute("operationPhase") Then m_OperationPhase = CType([Enum].Parse(GetType(CRTOperationPhase.RTDtmOperationPhase), lElement.GetAttribute("operationPhase")), CRTOperationPhase.RTDtmOperationPhase)
                If lElement.HasAttribute("applicationId") Then m_ApplicationId = CType([Enum].Parse(GetType(RTFdtApplicationId), lElement.GetAttribute("applicationId")), RTFdtApplicationId)
                Return True
            Catch ex As Exception
                aContext.Tracer.ReportException(ex)
                Return False
            End Try
        End Function
    End Class

    ''' <summary>The DTM's functions, read from the &lt;Function&gt; elements of its DTMDataModel.xml.</summary>
    Public Class CRTDtmFunctions

        Public Class CRTFunctionInfo
            Private ReadOnly m_Id As Integer
            Private ReadOnly m_HasGui As Boolean
            Private ReadOnly m_Printable As Boolean
            Friend ReadOnly m_Element As XmlElement

            Friend Sub New(ByVal aElement As XmlElement)
                m_Element = aElement
                m_Id = Integer.Parse(aElement.GetAttribute("id"))
                m_HasGui = aElement.GetAttribute("gui") = "true"
                m_Printable = aElement.GetAttribute("printable") = "true"
            End Sub

            Public ReadOnly Property FunctionId() As Integer
                Get
                    Return m_Id
                End Get
            End Property

            Public ReadOnly Property HasGui() As Boolean
                Get
                    Return m_HasGui
                End Get
            End Property

            Public ReadOnly Property Printable() As Boolean
                Get
                    Return m_Printable
                End Get
            End Property
        End Class

        Private ReadOnly m_Context As CRTContext
        Private m_Cache As Dictionary(Of Integer, CRTFunctionInfo)

        Friend Sub New(ByVal aContext As CRTContext)
            m_Context = aContext
        End Sub

        ''' <summary>The functions available in the phase (all of them for Unkown).</summary>
        Private Function ReadFunctions(ByVal aPhase As CRTOperationPhase.RTDtmOperationPhase) As Dictionary(Of Integer, CRTFunctionInfo)
            Dim lFunctions As New Dictionary(Of Integer, CRTFunctionInfo)
            Dim lFile As String = m_Context.XmlHelpers.XMLFormPath & "DTMDataModel.xml"
            If Not File.Exists(lFile) Then Return lFunctions
            Dim lDocument As New XmlDocument
            lDocument.Load(lFile)
            For Each lElement As XmlElement In lDocument.DocumentElement.SelectNodes("Function")
                Dim lPhases As String = lElement.GetAttribute("phases")
                If aPhase <> CRTOperationPhase.RTDtmOperationPhase.Unkown AndAlso lPhases.Length > 0 AndAlso Array.IndexOf(lPhases.Split(" "c), aPhase.ToString()) < 0 Then Continue For
                Dim lInfo As New CRTFunctionInfo(lElement)
                lFunctions(lInfo.FunctionId) = lInfo
            Next
            Return lFunctions
        End Function

        ''' <summary>The functions document of the phase; empty when the DTM has no function in it.</summary>
        Public Function CreateXML(ByVal aContext As CRTContext, ByVal astrRoot As String, ByVal aPhase As CRTOperationPhase.RTDtmOperationPhase) As String
            m_Cache = ReadFunctions(aPhase)
            If m_Cache.Count = 0 Then Return String.Empty
            Dim lDocument As New XmlDocument
            Dim lRoot As XmlElement = lDocument.CreateElement(astrRoot)
            lDocument.AppendChild(lRoot)
            For Each lInfo As CRTFunctionInfo In m_Cache.Values
                lRoot.AppendChild(lDocument.ImportNode(lInfo.m_Element, True))
            Next
            Return lDocument.OuterXml
        End Function

        Public Function GetCachedFunctionInfo(ByVal anFunctionId As Integer) As CRTFunctionInfo
            If m_Cache Is Nothing Then m_Cache = ReadFunctions(CRTOperationPhase.RTDtmOperationPhase.Unkown)
            Dim lInfo As CRTFunctionInfo = Nothing
            m_Cache.TryGetValue(anFunctionId, lInfo)
            Return lInfo
        End Function
    End Class

    Public MustInherit Class CRTFunctionMan
        Protected m_DtmFunctions As CRTDtmFunctions
        Private ReadOnly m_Context As CRTContext

        Protected Sub New(ByVal aRTContext As CRTContext)
            m_Context = aRTContext
            m_DtmFunctions = New CRTDtmFunctions(aRTContext)
        End Sub

        Protected ReadOnly Property RTContext() As CRTContext
            Get
                Return m_Context
            End Get
        End Property

        Public ReadOnly Property DtmFunctions() As CRTDtmFunctions
            Get
                Return m_DtmFunctions
            End Get
        End Property

        Public MustOverride Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As Type
        Public MustOverride Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String
        Public MustOverride Function GetFunctionsXML(ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase) As String
        Public MustOverride Function InvokeFunctionRequest(ByVal aInvokeId As String, ByVal aFuncCall As CRTFunctionCall) As Boolean
    End Class

    ''' <summary>
    ''' Builds the documentation document of a parameter list: directories become fdt:Group
    ''' elements (fdt:name = label) holding their children, parameters fdt:Variable elements.
    ''' </summary>
    Public Class CRTDtmDocumentation
        Public Const FDT_NAMESPACE As String = "urn:dtm:documentation"

        Public Function CreateXML(ByVal aContext As CRTContext, ByVal astrRoot As String, ByVal aList As IRTParameterList) As String
            Dim lDocument As New XmlDocument
            Dim lRoot As XmlElement = lDocument.CreateElement("fdt", astrRoot, FDT_NAMESPACE)
            lDocument.AppendChild(lRoot)
            AddItems(aList, aList.First(), lRoot)
            Return lDocument.OuterXml
        End Function

        Private Shared Sub AddItems(ByVal aList As IRTParameterList, ByVal aParameter As IRTParameter, ByVal aParent As XmlElement)
            Do While aParameter IsNot Nothing
                If aParameter.IsDirectory Then
                    Dim lGroup As XmlElement = aParent.OwnerDocument.CreateElement("fdt", "Group", FDT_NAMESPACE)
                    lGroup.SetAttribute("name", FDT_NAMESPACE, aParameter.Label)
                    aParent.AppendChild(lGroup)
                    AddItems(aList, aList.FirstChildOf(aParameter), lGroup)
                Else
                    Dim lVariable As XmlElement = aParent.OwnerDocument.CreateElement("fdt", "Variable", FDT_NAMESPACE)
                    aParent.AppendChild(lVariable)
                    aParameter.WriteToDocVariable(lVariable)
                End If
                aParameter = aList.NextOf(aParameter)
            Loop
        End Sub
    End Class

End Namespace
