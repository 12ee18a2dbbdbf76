' Stand-in for the FDT runtime (MIDETRA.DTM.FDT.Runtime): the context a frame gives a DTM, the
' DTM business base with its frame entry points, data state, property bag, XML helpers, user
' information, the container and communication interfaces and the small helpers src/ calls.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports FdtFrame
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.GUI.[Interface].Remoting
Imports MIDETRA.DTM.Remoting

Namespace MIDETRA.DTM.FDT.Runtime

    Public Interface IRTPersist
        ''' <summary>tdsDirty is the data server's name for dpsModified.</summary>
        Enum RTDataPersistState
            dpsPersistent
            dpsLoading
            dpsModified
            tdsDirty = dpsModified
        End Enum

        Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit)
        Sub InitNew(ByVal aDtmInit As CRTDtmInit)
        Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag)
        Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag)
    End Interface

    Public Interface IRTChannelList
    End Interface

    Public Interface IRTParameter
        ReadOnly Property FullName() As String
        ReadOnly Property IsDirectory() As Boolean
        ReadOnly Property Label() As String
        Function ReadFromDtmVariable(ByVal aDOMNode As XmlElement) As Boolean
        Property Value() As Object
        Function WriteToDocVariable(ByVal aDOMNode As XmlElement) As Boolean
        Function WriteToDtmVariable(ByVal aDOMNode As XmlElement) As Boolean
    End Interface

    Public Interface IRTParameterList
        Function First() As IRTParameter
        Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter
        Function Lookup(ByVal aFullName As String) As IRTParameter
        Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter
    End Interface

    Public Interface IRTDataModel
        Enum RTDeviceDataKey
            DeviceAddress
            DeviceTag
            Api
            DtmBmcpFrame
            DtmSystemConfigurationParameter
        End Enum

        Enum RTDtmPropertyKey
            Name
            Vendor
            Description
            Version
            [Date]
        End Enum

        Function CancelUpDownload(ByVal aInvokeId As String) As Boolean
        Property DataSetState() As CRTDtmDataState.RTDtmDataSetState
        Property DeviceData(ByVal aKey As RTDeviceDataKey) As Object
        ReadOnly Property DtmProperty(ByVal aKey As RTDtmPropertyKey) As Object
        Function GetChannelList() As IRTChannelList
        Function GetParameterList(ByVal aParameterPath As String, Optional ByVal aFunctionCall As CRTFunctionCall = Nothing) As IRTParameterList
        Function TriggerUpDownload(ByVal aInvokeId As String, ByVal aParameterPath As String, ByVal abDownload As Boolean) As Boolean
    End Interface

    Public Interface IRTProgress
        Sub OnProcessFinished(ByVal aInvokeId As String, ByVal aExtraData As Object)
        Sub OnProcessProgress(ByVal aInvokeId As String, ByVal aPercent As Short, ByVal aExtraData As Object)
    End Interface

    Public Interface IRTTranslator
        Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean
        Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean
    End Interface

    ''' <summary>What the frame knows of the device type: name, descriptor and bus categories.</summary>
    Public Class CRTDeviceInfo
        Private ReadOnly m_Name As String
        Private ReadOnly m_Descriptor As String
        Private ReadOnly m_BusCategories() As String

        Public Sub New(ByVal astrName As String, ByVal astrDescriptor As String, ByVal ParamArray astrBusCategories() As String)
            m_Name = astrName
            m_Descriptor = astrDescriptor
            m_BusCategories = astrBusCategories
        End Sub

        Public ReadOnly Property DeviceName() As String
            Get
                Return m_Name
            End Get
        End Property

        Public ReadOnly Property DeviceDescriptor() As String
            Get
                Return m_Descriptor
            End Get
        End Property

        Public ReadOnly Property BusCategories() As String()
            Get
                Return m_BusCategories
            End Get
        End Property
    End Class

    ''' <summary>The device description a frame hands over when it creates a DTM instance.</summary>
    Public Class CRTDtmInit
        Private ReadOnly m_Ids() As String
        Private ReadOnly m_BusCategories() As String

        Public Sub New(ByVal astrManufacturerId As String, ByVal astrDeviceTypeId As String, ByVal astrSubDeviceType As String, _
                       ByVal astrDeviceVersion As String, ByVal ParamArray astrBusCategories() As String)
            m_Ids = New String() {astrManufacturerId, astrDeviceTypeId, astrSubDeviceType, astrDeviceVersion}
            m_BusCategories = astrBusCategories
        End Sub

        Public ReadOnly Property ManufacturerId() As String
            Get
                Return m_Ids(0)
            End Get
        End Property

        Public ReadOnly Property DeviceTypeId() As String
            Get
                Return m_Ids(1)
            End Get
        End Property

        Public ReadOnly Property SubDeviceType() As String
            Get
                Return m_Ids(2)
            End Get
        End Property

        Public ReadOnly Property DeviceVersion() As String
            Get
                Return m_Ids(3)
            End Get
        End Property

        Public ReadOnly Property BusCategories() As String()
            Get
                Return m_BusCategories
            End Get
        End Property
    End Class

    ''' <summary>The runtime's tracer; every report goes to its trace service.</summary>
    Public Class CRTTracer
        Private Const SOURCE As String = "Runtime"
        Private ReadOnly m_Service As New ITracer

        Public ReadOnly Property TraceService() As ITracer
            Get
                Return m_Service
            End Get
        End Property

        Public Sub EnterMethod(ByVal aMethod As MethodBase, ByVal ParamArray aArgs() As Object)
            m_Service.TraceMessage("Enter " & aMethod.Name, ITracer.RTSeverity.Debug, SOURCE)
        End Sub

        Public Sub LeaveMethod(Optional ByVal aResult As Object = Nothing)
            m_Service.TraceMessage("Leave " & Convert.ToString(aResult, CultureInfo.InvariantCulture), ITracer.RTSeverity.Debug, SOURCE)
        End Sub

        Public Sub ReportException(ByVal aException As Exception, Optional ByVal aMethod As MethodBase = Nothing)
            Dim lWhere As String = If(aMethod Is Nothing, String.Empty, aMethod.Name & ": ")
            m_Service.TraceMessage(lWhere & aException.Message, ITracer.RTSeverity.Error, SOURCE)
        End Sub

        Public Sub ReportMessage(ByVal astrText As String, ByVal aSeverity As ITracer.RTSeverity)
            m_Service.TraceMessage(astrText, aSeverity, SOURCE)
        End Sub

        Public Sub ReportMessage(ByVal aMethod As MethodBase, ByVal aObject As Object, ByVal astrText As String, ByVal aSeverity As ITracer.RTSeverity)
            m_Service.TraceMessage(aMethod.Name & ": " & Convert.ToString(aObject, CultureInfo.InvariantCulture) & astrText, aSeverity, SOURCE)
        End Sub
    End Class

    ''' <summary>The context a frame gives a DTM instance.</summary>
    Public Class CRTContext
        Private ReadOnly m_XmlHelpers As CRTXmlHelpers
        Private ReadOnly m_DeviceInfo As CRTDeviceInfo
        Private ReadOnly m_Container As CFdtContainer
        Private ReadOnly m_SystemTag As String
        Private ReadOnly m_Tracer As New CRTTracer
        Private ReadOnly m_DataState As New CRTDtmDataState
        Private ReadOnly m_Communicator As New CRTCommunicator
        Private ReadOnly m_OnlineParameters As CRTOnlineParameters
        Private m_Translator As IRTTranslator
        Private m_DtmInterface As Object

        ''' <param name="aContainer">The frame's container; Nothing when the DTM runs without one.</param>
        Public Sub New(ByVal astrAppPath As String, ByVal aDeviceInfo As CRTDeviceInfo, ByVal aContainer As CFdtContainer, _
                       ByVal astrSystemTag As String, ByVal anLanguageId As Integer)
            m_XmlHelpers = New CRTXmlHelpers(astrAppPath)
            m_DeviceInfo = aDeviceInfo
            m_Container = aContainer
            m_SystemTag = astrSystemTag
            CurrentLanguageId = anLanguageId
            m_OnlineParameters = New CRTOnlineParameters(Me)
        End Sub

        Public Shared Function GuidStringsMatch(ByVal astrFirst As String, ByVal astrSecond As String) As Boolean
            Dim lFirst As String = If(astrFirst, String.Empty).Trim("{"c, "}"c, " "c)
            Dim lSecond As String = If(astrSecond, String.Empty).Trim("{"c, "}"c, " "c)
            Return String.Equals(lFirst, lSecond, StringComparison.OrdinalIgnoreCase)
        End Function

        Public Property CurrentLanguageId() As Integer
        Public Property DataModel() As IRTDataModel
        Public Property FDTContainer() As CRTFdtContainerInterface
        Public Property FunctionMan() As CRTFunctionMan

        Public Property DtmInterface() As Object
            Get
                Return m_DtmInterface
            End Get
            Friend Set(ByVal Value As Object)
                m_DtmInterface = Value
            End Set
        End Property

        Public ReadOnly Property XmlHelpers() As CRTXmlHelpers
            Get
                Return m_XmlHelpers
            End Get
        End Property

        Public ReadOnly Property DtmDeviceInfo() As CRTDeviceInfo
            Get
                Return m_DeviceInfo
            End Get
        End Property

        Public ReadOnly Property SystemTag() As String
            Get
                Return m_SystemTag
            End Get
        End Property

        Public ReadOnly Property Tracer() As CRTTracer
            Get
                Return m_Tracer
            End Get
        End Property

        Public ReadOnly Property DtmDataState() As CRTDtmDataState
            Get
                Return m_DataState
            End Get
        End Property

        Public ReadOnly Property Communicator() As CRTCommunicator
            Get
                Return m_Communicator
            End Get
        End Property

        Public ReadOnly Property OnlineParameters() As CRTOnlineParameters
            Get
                Return m_OnlineParameters
            End Get
        End Property

        Public Property UserInformation() As New CRTUserInformation

        Public WriteOnly Property Translator() As IRTTranslator
            Set(ByVal Value As IRTTranslator)
                m_Translator = Value
            End Set
        End Property

        Friend ReadOnly Property FrameContainer() As CFdtContainer
            Get
                Return m_Container
            End Get
        End Property

        ''' <summary>Whether the DTM shows its own message boxes (configuration "GUI.PrivateMessageBox").</summary>
        Public ReadOnly Property PrivateDialogEnabled() As Boolean
            Get
                Dim lBusiness As CDtmBusiness = TryCast(m_DtmInterface, CDtmBusiness)
                If lBusiness Is Nothing Then Return False
                Return CBool(lBusiness.DTMConfigFile.GetConfigValue("GUI.PrivateMessageBox", False))
            End Get
        End Property

        ''' <summary>The runtime message of a key from the DTM's dictionary ("Fdt.Messages.key"), else the key.</summary>
        Public Function GetRuntimeDictionaryMessage(ByVal astrKey As String) As String
            Dim lText As String = Nothing
            If m_Translator IsNot Nothing AndAlso m_Translator.GetTextEntry("Messages", astrKey, Nothing, lText) Then Return lText
            Return astrKey
        End Function

        Public Sub LogErrorMessage(ByVal astrText As String)
            m_Tracer.ReportMessage(astrText, ITracer.RTSeverity.Error)
        End Sub

        ''' <summary>Shows the message through the frame; without a frame container it is logged.</summary>
        Public Function DisplayMessage(ByVal aMsgText As String, ByVal aTitle As String, ByVal aButtons As MessageBoxButtons, ByVal aIcon As MessageBoxIcon, _
                                       ByVal aDefButton As MessageBoxDefaultButton, ByVal aHelpFile As String, ByVal aHelpContext As String) As DialogResult
            If m_Container Is Nothing Then
                LogErrorMessage(aMsgText)
                Return DialogResult.None
            End If
            Return m_Container.DisplayMessage(aMsgText, aTitle, aButtons)
        End Function
    End Class

    Public Class CDtmContext
        Inherits CRTContext

        Public Sub New(ByVal astrAppPath As String, ByVal aDeviceInfo As CRTDeviceInfo, ByVal aContainer As CFdtContainer, _
                       ByVal astrSystemTag As String, ByVal anLanguageId As Integer)
            MyBase.New(astrAppPath, aDeviceInfo, aContainer, astrSystemTag, anLanguageId)
        End Sub
    End Class

    ''' <summary>Paths of the DTM and small XML helpers.</summary>
    Public Class CRTXmlHelpers

        Public Class CRTXmlException
            Inherits Exception

            Public Sub New(ByVal astrMessage As String, ByVal aInner As Exception)
                MyBase.New(astrMessage, aInner)
            End Sub
        End Class

        Private ReadOnly m_AppPath As String

        Friend Sub New(ByVal astrAppPath As String)
            m_AppPath = Path.GetFullPath(astrAppPath)
            If Not m_AppPath.EndsWith(Path.DirectorySeparatorChar.ToString()) Then m_AppPath &= Path.DirectorySeparatorChar
        End Sub

        ''' <summary>The DTM's folder, ending with a separator.</summary>
        Public ReadOnly Property AppPath() As String
            Get
                Return m_AppPath
            End Get
        End Property

        ''' <summary>The folder of the DTM's forms and data model ("Forms" below AppPath).</summary>
        Public ReadOnly Property XMLFormPath() As String
            Get
                Return m_AppPath & "Forms" & Path.DirectorySeparatorChar
            End Get
        End Property

        Private Shared Function NamespaceOf(ByVal astrName As String, ByVal aNode As XmlNode, ByVal astrNamespace As String) As String
            If Not String.IsNullOrEmpty(astrNamespace) OrElse Not astrName.Contains(":") Then Return astrNamespace
            Return aNode.GetNamespaceOfPrefix(astrName.Substring(0, astrName.IndexOf(":"c)))
        End Function

        Public Function AddElement(ByVal astrName As String, ByVal aParent As XmlElement, ByVal astrNamespace As String) As XmlElement
            Dim lElement As XmlElement = aParent.OwnerDocument.CreateElement(astrName, NamespaceOf(astrName, aParent, astrNamespace))
            aParent.AppendChild(lElement)
            Return lElement
        End Function

        Public Function AddAttribute(ByVal astrName As String, ByVal aValue As Object, ByVal aElement As XmlElement, ByVal astrNamespace As String) As XmlAttribute
            Dim lAttribute As XmlAttribute = aElement.OwnerDocument.CreateAttribute(astrName, NamespaceOf(astrName, aElement, astrNamespace))
            lAttribute.Value = ValueToString(aValue)
            aElement.Attributes.Append(lAttribute)
            Return lAttribute
        End Function

        Public Function ReadAttribute(ByVal astrName As String, ByVal aNode As XmlNode, ByVal aDefault As Object, ByVal abMandatory As Boolean) As String
            Dim lAttribute As XmlAttribute = If(aNode Is Nothing OrElse aNode.Attributes Is Nothing, Nothing, aNode.Attributes(astrName))
            If lAttribute IsNot Nothing Then Return lAttribute.Value
            If abMandatory Then Throw New CRTXmlException("Attribute '" & astrName & "' is missing.", Nothing)
            Return ValueToString(aDefault)
        End Function

        ''' <summary>Selects with the prefix "fdt" bound to the node's fdt namespace.</summary>
        Public Function SelectSingleNode(ByVal aNode As XmlNode, ByVal astrPath As String, ByVal abMandatory As Boolean, ByVal aNamespaces As Object) As XmlNode
            Dim lManager As XmlNamespaceManager = TryCast(aNamespaces, XmlNamespaceManager)
            If lManager Is Nothing Then
                lManager = New XmlNamespaceManager(aNode.OwnerDocument.NameTable)
                lManager.AddNamespace("fdt", If(aNode.GetNamespaceOfPrefix("fdt"), aNode.NamespaceURI))
            End If
            Dim lResult As XmlNode = aNode.SelectSingleNode(astrPath, lManager)
            If lResult Is Nothing AndAlso abMandatory Then Throw New CRTXmlException("Node '" & astrPath & "' is missing.", Nothing)
            Return lResult
        End Function

        ''' <summary>The XML text of a value: invariant culture, XML Schema forms for numbers and booleans.</summary>
        Public Function ValueToString(ByVal aValue As Object) As String
            If aValue Is Nothing Then Return String.Empty
            If TypeOf aValue Is Single Then Return XmlConvert.ToString(CSng(aValue))
            If TypeOf aValue Is Double Then Return XmlConvert.ToString(CDbl(aValue))
            If TypeOf aValue Is Boolean Then Return XmlConvert.ToString(CBool(aValue))
            Return Convert.ToString(aValue, CultureInfo.InvariantCulture)
        End Function
    End Class

    ''' <summary>The frame's view of the DTM's data: persist and data-set state, locks, persistent objects.</summary>
    Public Class CRTDtmDataState
        Public Enum RTDtmDataSetState
            dssUndefined
            NotDataSet
            NotSet
            DeviceSet
            ProjectSet_DiffersFromDevice
            ProjectSet_IdenticalToDevice
            Reparameterized
            DataNewFromDevice
            DataNewFromDeviceComplete
            DataNewFromDeviceInconsistent
            dssValid
            dssInvalid
            dssUnChanged
        End Enum

        Private ReadOnly m_PersistObjects As New Dictionary(Of String, IRTPersist)
        Private m_Locked As Boolean
        Private m_ForeignLocked As Boolean

        Public Property DataPersistState() As IRTPersist.RTDataPersistState
        Public Property DataSetState() As RTDtmDataSetState

        Public Sub RegisterPersistObject(ByVal aObject As IRTPersist, ByVal astrName As String)
            m_PersistObjects(astrName) = aObject
        End Sub

        ''' <summary>The frame saves the instance data of every registered object into the bag.</summary>
        Public Sub SaveToPropBag(ByVal aPropBag As CRTPropertyBag)
            For Each lObject As IRTPersist In m_PersistObjects.Values
                lObject.WriteToPropBag(aPropBag)
            Next
            DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
        End Sub

        ''' <summary>The frame loads the instance data of every registered object from the bag.</summary>
        Public Sub LoadFromPropBag(ByVal aPropBag As CRTPropertyBag)
            DataPersistState = IRTPersist.RTDataPersistState.dpsLoading
            For Each lObject As IRTPersist In m_PersistObjects.Values
                lObject.ReadFromPropBag(aPropBag)
            Next
            DataPersistState = IRTPersist.RTDataPersistState.dpsPersistent
        End Sub

        ''' <summary>Another frame user holds the data set (set by the frame).</summary>
        Public Sub SetForeignLock(ByVal abLocked As Boolean)
            m_ForeignLocked = abLocked
        End Sub

        Public ReadOnly Property IsForeignLocked() As Boolean
            Get
                Return m_ForeignLocked
            End Get
        End Property

        Public Function LockData() As Boolean
            If m_ForeignLocked Then Return False
            m_Locked = True
            Return True
        End Function

        Public Function UnlockData() As Boolean
            If Not m_Locked Then Return False
            m_Locked = False
            Return True
        End Function
    End Class

    ''' <summary>The frame's property bag: named values of the instance data.</summary>
    Public Class CRTPropertyBag
        Private ReadOnly m_Values As New Dictionary(Of String, Object)

        Public Function ReadProperty(ByVal astrName As String, ByVal aDefault As Object) As Object
            Dim lValue As Object = Nothing
            If m_Values.TryGetValue(astrName, lValue) Then Return lValue
            Return aDefault
        End Function

        Public Sub WriteProperty(ByVal astrName As String, ByVal aValue As Object, ByVal aDefault As Object)
            m_Values(astrName) = aValue
        End Sub

        Public ReadOnly Property PropertyNames() As List(Of String)
            Get
                Return New List(Of String)(m_Values.Keys)
            End Get
        End Property
    End Class

    Public Class CRTUserInformation
        Public Enum RTDtmUserLevel
            dtmPlanning
            dtmBasic
            dtmMaintenance
            dtmProcess
        End Enum

        Public Property Administrator() As Boolean
        Public Property OemService() As Boolean
        Public Property UserLevel() As RTDtmUserLevel

        ''' <summary>Reads &lt;UserInformation userLevel="dtmPlanning" administrator="false" oemService="false"/&gt;.</summary>
        Friend Shared Function ReadXML(ByVal astrXml As String) As CRTUserInformation
            Try
                Dim lDocument As New XmlDocument
                lDocument.LoadXml(astrXml)
                Dim lElement As XmlElement = lDocument.DocumentElement
                Dim lInfo As New CRTUserInformation
                lInfo.Administrator = lElement.GetAttribute("administrator") = "true"
                lInfo.OemService = lElement.GetAttribute("oemService") = "true"
                If lElement.HasAttribute("userLevel") Then lInfo.UserLevel = CType([Enum].Parse(GetType(RTDtmUserLevel), lElement.GetAttribute("userLevel")), RTDtmUserLevel)
                Return lInfo
            Catch ex As Exception
                Return Nothing
            End Try
        End Function
    End Class

    Public Class CRTTaskList
        Private ReadOnly m_Tasks As New List(Of String)

        Public Sub AddTask(ByVal astrTask As String)
            m_Tasks.Add(astrTask)
        End Sub

        Public ReadOnly Property Tasks() As List(Of String)
            Get
                Return New List(Of String)(m_Tasks)
            End Get
        End Property

        Friend Sub RemoveTask(ByVal astrTask As String)
            m_Tasks.Remove(astrTask)
        End Sub
    End Class

    ''' <summary>The DTM's way to the frame's container.</summary>
    Public Class CRTFdtContainerInterface
        Public Enum RTLogErrorsMode
            LoggingErrors
            LogErrorsOff
            LogErrorsEvent
        End Enum

        Private ReadOnly m_Context As CRTContext
        Private ReadOnly m_Tasks As New CRTTaskList

        Protected Sub New(ByVal aRTContext As CRTContext)
            m_Context = aRTContext
        End Sub

        Public Property LogErrorsMode() As RTLogErrorsMode

        Public ReadOnly Property FdtContainer() As Object
            Get
                Return m_Context.FrameContainer
            End Get
        End Property

        ''' <summary>Tasks to be done once the GUIs they were queued for have closed.</summary>
        Public ReadOnly Property AppClosedTasks() As CRTTaskList
            Get
                Return m_Tasks
            End Get
        End Property

        Public Function SaveRequest(ByVal astrSystemTag As String) As Boolean
            If m_Context.FrameContainer Is Nothing Then Return False
            Return m_Context.FrameContainer.SaveRequest(astrSystemTag)
        End Function

        Public Sub OnPrint(ByVal astrSystemTag As String, ByVal astrFunctionCall As String)
            If m_Context.FrameContainer IsNot Nothing Then m_Context.FrameContainer.Print(astrSystemTag, astrFunctionCall)
        End Sub

        Public Sub OnApplicationClosed(ByVal astrInvokeId As String)
            m_Tasks.RemoveTask(astrInvokeId)
            If m_Context.FrameContainer IsNot Nothing Then m_Context.FrameContainer.ApplicationClosed(astrInvokeId)
        End Sub

        Public Function CloseActiveXControlRequest(ByVal astrInvokeId As String) As Boolean
            If m_Context.FrameContainer Is Nothing Then Return False
            Return m_Context.FrameContainer.CloseActiveXControl(astrInvokeId)
        End Function
    End Class

    ''' <summary>Receives the frame's communication events for the DTM.</summary>
    Public Class CRTFdtCommunicationInterface
        Protected Sub New(ByVal aRTContext As CRTContext)
        End Sub
    End Class

    Public Class CRTDtmInterface
        Public Enum RTDtmEventType
            eFdtStateChanged
            ePreferencesChanged
            eDebugButtonEnabled
            eHCFEDataObjectExport
            eHCFEDataObjectImport
            eHCFEFdtFrameBegin
            eHCFEFdtFrameEnd
            eIdentify
            eUnlockAll
            eScan
            eHCFLanguageChanged
            eCommunicationStart
            eCommunicationEnd
            eCommOperationStart
            eCommOperationEnd
            eCommunicationState
        End Enum

        Public Enum RTDtmFdtState
            eDocumentInCreate
            eDocumentInOpen
            eDocumentInImport
            eDocumentActivated
            eDocumentClosed
        End Enum

        Public Enum RTKeyOperation
            RT_UPLOAD
            RT_DOWNLOAD
        End Enum
    End Class

    ''' <summary>The protocols (bus categories) the frame's communication offers.</summary>
    Public Class CRTDtmProtocols
        Private m_BusCategories() As String = New String() {}

        Public ReadOnly Property BusCategories() As String()
            Get
                Return m_BusCategories
            End Get
        End Property

        ''' <summary>Reads &lt;Protocols&gt;&lt;Protocol busCategory="guid"/&gt;...&lt;/Protocols&gt;.</summary>
        Public Function ReadXML(ByVal astrXml As String, ByVal aContext As CRTContext) As Boolean
            Try
                Dim lDocument As New XmlDocument
                lDocument.LoadXml(astrXml)
                Dim lCategories As New List(Of String)
                For Each lProtocol As XmlElement In lDocument.DocumentElement.SelectNodes("Protocol")
                    lCategories.Add(lProtocol.GetAttribute("busCategory"))
                Next
                m_BusCategories = lCategories.ToArray()
                Return True
            Catch ex As Exception
                aContext.Tracer.ReportException(ex)
                Return False
            End Try
        End Function
    End Class

    Public Class CRTConvStr
        Public Shared Function ByteArrayToHexStr(ByVal aBytes() As Byte) As String
            Return BitConverter.ToString(aBytes).Replace("-", String.Empty).ToLowerInvariant()
        End Function
    End Class

    ''' <summary>Parameter paths separated by "/".</summary>
    Public Class CRTParameterPath
        Private Const SEPARATOR As String = "/"

        Public Shared Function CombinePaths(ByVal astrFirst As String, ByVal astrSecond As String) As String
            If String.IsNullOrEmpty(astrFirst) Then Return If(astrSecond, String.Empty)
            If String.IsNullOrEmpty(astrSecond) Then Return astrFirst
            Return astrFirst.TrimEnd("/"c) & SEPARATOR & astrSecond.TrimStart("/"c)
        End Function

        Public Shared Sub SupplyLeadingSeparator(ByRef astrPath As String)
            If astrPath Is Nothing OrElse Not astrPath.StartsWith(SEPARATOR) Then astrPath = SEPARATOR & astrPath
        End Sub

        Public Shared Sub SupplyTrailingSeparator(ByRef astrPath As String)
            If astrPath Is Nothing OrElse Not astrPath.EndsWith(SEPARATOR) Then astrPath &= SEPARATOR
        End Sub
    End Class

    ''' <summary>The ActiveX control (GUI) type of a DTM function.</summary>
    Public Class CRTActiveXControl
        Private ReadOnly m_Type As Type

        Private Sub New(ByVal aType As Type)
            m_Type = aType
        End Sub

        Public Shared Widening Operator CType(ByVal aType As Type) As CRTActiveXControl
            If aType Is Nothing Then Return Nothing
            Return New CRTActiveXControl(aType)
        End Operator
    End Class

    Public Class CRTOperationPhase
        Public Enum RTDtmOperationPhase
            Unkown
            Engineering
        End Enum
    End Class

    ''' <summary>The DTM's configuration: "key=value" lines of DTMConfig.cfg in its installation path.</summary>
    Public Class CRTConfigFile
        Private ReadOnly m_Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal astrFile As String)
            If Not File.Exists(astrFile) Then Return
            For Each lLine As String In File.ReadAllLines(astrFile)
                Dim lPos As Integer = lLine.IndexOf("="c)
                If lLine.TrimStart().StartsWith("#") OrElse lPos <= 0 Then Continue For
                m_Values(lLine.Substring(0, lPos).Trim()) = lLine.Substring(lPos + 1).Trim()
            Next
        End Sub

        ''' <summary>The configured text of the key; the caller's default when the key is missing.</summary>
        Public Function GetConfigValue(ByVal astrKey As String, ByVal aDefault As Object) As Object
            Dim lValue As String = Nothing
            If m_Values.TryGetValue(astrKey, lValue) Then Return lValue
            Return aDefault
        End Function
    End Class

    ''' <summary>The GUIs registered with a DTM, and the events sent to them.</summary>
    Public Class CDtmGUIObserver
        Private ReadOnly m_Guis As New List(Of IGUIObserver)
        Private m_CommunicationCount As Integer

        Public Function Register(ByVal aObserver As IGUIObserver) As Boolean
            If aObserver Is Nothing OrElse m_Guis.Contains(aObserver) Then Return False
            m_Guis.Add(aObserver)
            Return True
        End Function

        Public Function Deregister(ByVal aObserver As IGUIObserver) As Boolean
            Return m_Guis.Remove(aObserver)
        End Function

        Public Function RegisteredGuiCount() As Integer
            Return m_Guis.Count
        End Function

        Public ReadOnly Property RegisteredGuis() As IEnumerable
            Get
                Return m_Guis.ToArray()
            End Get
        End Property

        Public Sub GUIEvent(ByVal aEvent As IGUIObserver.GuiManEventType, ByVal ParamArray aArgs() As Object)
            For Each lObserver As IGUIObserver In m_Guis.ToArray()
                lObserver.OnGUIEvent(aEvent, aArgs)
            Next
        End Sub

        ''' <summary>Counts communications started and finished; True while one is in progress.</summary>
        Public Function SetCommunicationInProgressCounter(ByVal aState As CommunicationInProgressStates) As Boolean
            Select Case aState
                Case CommunicationInProgressStates.CommunicationStart, CommunicationInProgressStates.eInProgress
                    m_CommunicationCount += 1
                Case CommunicationInProgressStates.NoOrder, CommunicationInProgressStates.eFinished
                    If m_CommunicationCount > 0 Then m_CommunicationCount -= 1
            End Select
            Return m_CommunicationCount > 0
        End Function
    End Class

    ''' <summary>
    ''' Base of a DTM's business object. The frame calls the public members (DtmEvent, Config,
    ''' SetCommunication, ReleaseCommunication, OnAbort, ProhibitKeyOperation); they reach the
    ''' overridable IDtm members.
    ''' </summary>
    Public MustInherit Class CDtmBusiness
        Protected m_GuiObserver As New CDtmGUIObserver

        Private ReadOnly m_RtContext As CDtmContext
        Private ReadOnly m_ConfigFile As CRTConfigFile
        Private m_FdtState As CRTDtmInterface.RTDtmFdtState

        Protected Sub New(ByVal aRtContext As CDtmContext, ByVal aInstallationPath As String)
            m_RtContext = aRtContext
            m_RtContext.DtmInterface = Me
            m_ConfigFile = New CRTConfigFile(Path.Combine(aInstallationPath, "DTMConfig.cfg"))
        End Sub

        Protected ReadOnly Property RTContext() As CDtmContext
            Get
                Return m_RtContext
            End Get
        End Property

        Protected ReadOnly Property Tracer() As CRTTracer
            Get
                Return m_RtContext.Tracer
            End Get
        End Property

        Public ReadOnly Property DTMConfigFile() As CRTConfigFile
            Get
                Return m_ConfigFile
            End Get
        End Property

        Protected ReadOnly Property FdtState() As CRTDtmInterface.RTDtmFdtState
            Get
                Return m_FdtState
            End Get
        End Property

        Public MustOverride ReadOnly Property DataServer() As IGUIDataServer
        Public MustOverride ReadOnly Property RemoteDataServer() As CRemoteStub
        Public MustOverride Function ProhibitKeyOperation(ByVal aOperationKey As CRTDtmInterface.RTKeyOperation) As Boolean

        ''' <summary>Keeps the frame's document state of eFdtStateChanged (its parameter).</summary>
        Public Overridable Sub DtmEvent(ByVal aEvent As CRTDtmInterface.RTDtmEventType, Optional ByVal aEventParameter As Object = Nothing)
            If aEvent = CRTDtmInterface.RTDtmEventType.eFdtStateChanged AndAlso aEventParameter IsNot Nothing Then
                m_FdtState = CType(aEventParameter, CRTDtmInterface.RTDtmFdtState)
            End If
        End Sub

        ''' <summary>Takes the frame's user information document.</summary>
        Protected Overridable Function IDtm_Config(ByVal userInfo As String) As Boolean
            Dim lInfo As CRTUserInformation = CRTUserInformation.ReadXML(userInfo)
            If lInfo Is Nothing Then Return False
            m_RtContext.UserInformation = lInfo
            Return True
        End Function

        Protected Overridable Function IDtm_SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean
            m_RtContext.Communicator.Attach(communication)
            Return True
        End Function

        Protected Overridable Function IDtm_ReleaseCommunication() As Boolean
            m_RtContext.Communicator.Detach()
            Return True
        End Function

        ''' <summary>The frame aborted the communication: the connection is gone, and the DTM hears of the new state.</summary>
        Protected Overridable Sub IFdtCommunicationEvents_OnAbort(ByVal CommunicationReference As String)
            m_RtContext.Communicator.Abort()
            DtmEvent(CRTDtmInterface.RTDtmEventType.eCommunicationState)
        End Sub

        Public Function Config(ByVal userInfo As String) As Boolean
            Return IDtm_Config(userInfo)
        End Function

        Public Function SetCommunication(ByVal communication As Jigfdt.Fdt100.IFdtCommunication) As Boolean
            Return IDtm_SetCommunication(communication)
        End Function

        Public Function ReleaseCommunication() As Boolean
            Return IDtm_ReleaseCommunication()
        End Function

        Public Sub OnAbort(ByVal CommunicationReference As String)
            IFdtCommunicationEvents_OnAbort(CommunicationReference)
        End Sub
    End Class

End Namespace
