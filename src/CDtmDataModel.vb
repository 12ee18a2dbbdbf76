Imports System
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports MIDETRA.DTM.Global.Traces
Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime
Imports System.Diagnostics

''' <summary>
''' Standard implementation for an IRTDataModel, building on an already
''' instantiated DTM data server.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDataModel
    Implements IRTPersist, IRTDataModel


#Region "member data"

    ''' <summary>
    ''' DtmContext containing DTMInterface, parent window, etc
    ''' </summary>
    Dim m_RtContext As CRTContext

    ''' <summary>
    ''' Starts as NotDataSet in the public constructor and is copied over by the protected one.
    ''' </summary>
    Dim m_DataSetState As CRTDtmDataState.RTDtmDataSetState

    ''' <summary>
    ''' Channels of the device.
    ''' </summary>
    Dim m_Channels As Hashtable

    Dim m_DataServer As CDtmServer

    Dim m_ProtocolFactory As CDtmProtocolFactory


#End Region

#Region "IRTPersist Implementation"
    ''' <summary>
    ''' Left empty here. Setup runs through CreateDataModel, Create and Init instead, and
    ''' derived models may override this.
    ''' </summary>
    Public Overridable Sub InitNew(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.InitNew
    End Sub

    ''' <summary>
    ''' Does nothing until Create has set the data server. The channel list is read before the
    ''' server's own data, the same order WriteToPropBag writes them. The list wrapper is
    ''' rebuilt from Channels on every call.
    ''' </summary>
    Public Overridable Sub ReadFromPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.ReadFromPropBag
        If Not (m_DataServer Is Nothing) Then
            Dim l_ChannelList As CDtmChannelList = CType(GetChannelList(), CDtmChannelList)

            l_ChannelList.ReadFromPropBag(aPropBag)
            m_DataServer.ReadFromPropBag(aPropBag)
        End If
    End Sub

    ''' <summary>
    ''' Same order as ReadFromPropBag: channels first, then server data. Nothing is written
    ''' before Create.
    ''' </summary>
    Public Overridable Sub WriteToPropBag(ByVal aPropBag As CRTPropertyBag) Implements IRTPersist.WriteToPropBag
        If Not (m_DataServer Is Nothing) Then
            Dim l_ChannelList As CDtmChannelList = CType(GetChannelList(), CDtmChannelList)
            l_ChannelList.WriteToPropBag(aPropBag)
            m_DataServer.WriteToPropBag(aPropBag)
        End If
    End Sub
    Public Sub CreateDataModel(ByVal aDtmInit As CRTDtmInit) Implements IRTPersist.CreateDataModel
        Trace.WriteLine(String.Format("CreateDataModel called for device/subdevice {0}/{1} and version {2}.",
                                      aDtmInit.DeviceTypeId, aDtmInit.SubDeviceType, aDtmInit.DeviceVersion))
        ' The default ReCreateFromInstanceData returns this instance. An override may return a
        ' model built with the protected copy constructor, and Init then runs on that returned
        ' model rather than on Me.
        Dim l_DataModel As CDtmDataModel = ReCreateFromInstanceData(aDtmInit)
        l_DataModel.Init(aDtmInit)
    End Sub
#End Region


    'Implementing DeviceData by using DeviceParameters through DeviceDataKeys
    Public Overridable Property DeviceData(ByVal aKey As IRTDataModel.RTDeviceDataKey) As Object Implements IRTDataModel.DeviceData
        Get
            ' A key with no mapped name gives an empty string and reads as Nothing. A name the
            ' server does not know also reads as Nothing.
            Dim l_ParamName As String = DeviceDataKeyToParamName(aKey)
            If l_ParamName.Length = 0 Then Return Nothing
            Dim l_Parameter As IRTParameter = m_DataServer.GetParameter(l_ParamName)
            If l_Parameter Is Nothing Then
                Return Nothing
            Else
                Return l_Parameter.Value
            End If
        End Get
        Set(ByVal Value As Object)
            ' Writes follow the same rules as reads, but unmapped keys and unknown parameters
            ' are dropped silently.
            Dim l_ParamName As String = DeviceDataKeyToParamName(aKey)
            If l_ParamName.Length = 0 Then Exit Property
            Dim l_Parameter As IRTParameter = m_DataServer.GetParameter(l_ParamName)
            If l_Parameter Is Nothing Then Exit Property
            ' The frame goes through UpdateBMCPFromFrame, so a derived model can split it into
            ' child parameters or refuse it. A refusal surfaces as ApplicationException. Value
            ' must not be Nothing here, since ToString is called on it.
            If aKey = IRTDataModel.RTDeviceDataKey.DtmBmcpFrame Then
                ' if coming in with a bmcp to store in the esm
                If Not UpdateBMCPFromFrame(l_Parameter, Value.ToString) Then
                    Throw New ApplicationException(String.Format("BMCP '{0}' is rejected.", Value.ToString))
                End If
            Else
                l_Parameter.Value = Value
            End If
        End Set
    End Property

    Public ReadOnly Property DtmProperty(ByVal aKey As IRTDataModel.RTDtmPropertyKey) As Object Implements IRTDataModel.DtmProperty
        Get
            ' All values come from the assembly that holds the DTM interface type, which need
            ' not be this assembly.
            Dim l_myAssembly As System.Reflection.Assembly = m_RtContext.DtmInterface.GetType.Assembly
            Select Case aKey
                Case IRTDataModel.RTDtmPropertyKey.Date
                    ' CodeBase is a URI, and LocalPath turns it into a file path. The result
                    ' is the file's last write date with the time cut off.
                    Dim l_CodeBaseUri As New Uri(l_myAssembly.CodeBase)
                    Dim l_modDate As DateTime = File.GetLastWriteTime(l_CodeBaseUri.LocalPath).Date
                    Return l_modDate.Date
                Case IRTDataModel.RTDtmPropertyKey.Description
                    ' Description, Name and Vendor assume the attribute is present on the
                    ' assembly.
                    Dim l_Description As AssemblyDescriptionAttribute = CType(Attribute.GetCustomAttribute(l_myAssembly, GetType(AssemblyDescriptionAttribute)), AssemblyDescriptionAttribute)
                    Return l_Description.Description
                Case IRTDataModel.RTDtmPropertyKey.Name
                    Dim l_Title As AssemblyTitleAttribute = CType(Attribute.GetCustomAttribute(l_myAssembly, GetType(AssemblyTitleAttribute)), AssemblyTitleAttribute)
                    Return l_Title.Title
                Case IRTDataModel.RTDtmPropertyKey.Vendor
                    Dim l_company As AssemblyCompanyAttribute = CType(Attribute.GetCustomAttribute(l_myAssembly, GetType(AssemblyCompanyAttribute)), AssemblyCompanyAttribute)
                    Return l_company.Company
                Case IRTDataModel.RTDtmPropertyKey.Version
                    Dim l_assemblyName As System.Reflection.AssemblyName = l_myAssembly.GetName
                    Return l_assemblyName.Version.ToString()
                Case Else
                    Return Nothing
            End Select
        End Get
    End Property


    Public Function TriggerUpDownload(ByVal aInvokeId As String, ByVal aParameterPath As String, ByVal abDownload As Boolean) As Boolean _
        Implements IRTDataModel.TriggerUpDownload
        ' Returns False instead of throwing when Create has not run yet.
        If m_DataServer Is Nothing Then Return False
        Return m_DataServer.TriggerUpDownload(aInvokeId, aParameterPath, abDownload)
    End Function

    Public Function CancelUpDownload(ByVal aInvokeId As String) As Boolean Implements IRTDataModel.CancelUpDownload
        If m_DataServer Is Nothing Then Return False
        Return m_DataServer.CancelUpDownload(aInvokeId)
    End Function

    ''' <summary>
    ''' Return the parameter tree belonging to <paramref name="aParameterPath">aParameterPath</paramref>.
    ''' of this device.
    ''' The parameter path may be empty, then the complete parameter tree is returned.
    ''' </summary>
    ''' <param name="aParameterPath">Parameter path of the parameter tree to be returned.</param>
    ''' <param name="aFunctionCall">Function call describing often used filter for the list.</param>
    Public Function GetParameterList(ByVal aParameterPath As String, Optional ByVal aFunctionCall As CRTFunctionCall =
                                                                                            Nothing) As IRTParameterList _
        Implements IRTDataModel.GetParameterList
        Return New CDtmParameterList(aParameterPath, m_DataServer)
    End Function

    Public Function GetChannelList() As IRTChannelList Implements IRTDataModel.GetChannelList
        Return New CDtmChannelList(Channels)
    End Function

    Public Property DataSetState() As CRTDtmDataState.RTDtmDataSetState _
        Implements IRTDataModel.DataSetState
        Get
            Return m_DataSetState
        End Get
        Set(ByVal Value As CRTDtmDataState.RTDtmDataSetState)
            If Value <> m_DataSetState Then
                m_DataSetState = Value
            End If
        End Set
    End Property

    Public Sub New(ByVal aRtContext As CRTContext)
        m_RtContext = aRtContext
        m_DataSetState = CRTDtmDataState.RTDtmDataSetState.NotDataSet
        m_ProtocolFactory = New CDtmDefaultProtocolFactory()
    End Sub

    'Again in case the initialisation of the data model takes parameters
    Protected Sub New(ByVal aDataModel As CDtmDataModel)
        ' Takes over the state of an existing model and shares its channel table, server and
        ' factory objects.
        m_RtContext = aDataModel.m_RtContext
        m_DataSetState = aDataModel.m_DataSetState
        m_Channels = aDataModel.m_Channels
        m_DataServer = aDataModel.m_DataServer
        m_ProtocolFactory = aDataModel.m_ProtocolFactory
        ' Without this the context would keep pointing at the model being replaced.
        m_RtContext.DataModel = Me
    End Sub

    ''' <summary>
    ''' Initialize this object, which was created before by the client using Create.
    ''' Called once only (like IPersistX.InitNew() or IPersistX.Load().
    ''' </summary>
    ''' <param name="aDtmInit">Device Description for this instance. Owner of the object is the client.</param>
    ''' <exception cref="ApplicationException">
    ''' Error raised, if the instance data could not be found, 
    ''' device version is not supportedm, or other unrecoverable ES errors occurred.
    ''' </exception>
    Protected Sub Init(ByVal aDtmInit As CRTDtmInit)
        ' A missing or empty bus category list is only reported. Init goes on with whatever
        ' category the factory already had.
        Try
            ' get first bus category of device
            ProtocolFactory.ActiveBusCategory = aDtmInit.BusCategories(0).ToString
        Catch ex As Exception
            m_RtContext.Tracer.ReportException(ex, MethodBase.GetCurrentMethod)
        End Try

        ' Requires Create to have set the data server. A failed start aborts with an exception
        ' before any channels are created.
        If (m_DataServer.Start(aDtmInit)) Then
            m_DataServer.SetLanguage(m_RtContext.CurrentLanguageId)
            ' CreateChannels is only called when the server built a channel module. The count
            ' reported afterwards comes from the Channels table.
            If m_DataServer.CreateChannelModule() Then
                CreateChannels()
                m_RtContext.Tracer.ReportMessage(String.Format("{0} channels created.", Channels.Count),
                                                 ITracer.RTSeverity.IMPORTANT)
            Else
                m_RtContext.Tracer.ReportMessage("No channels have been created.", ITracer.RTSeverity.IMPORTANT)
            End If
        Else
            Throw New Exception("Could not create data model! Perhaps XML data base is missing.")
        End If
    End Sub

    ''' <summary>Provides parameter name for DeviceDataKey</summary>
    Protected Overridable Function DeviceDataKeyToParamName(ByVal aKey As IRTDataModel.RTDeviceDataKey) As String
        Select Case aKey
            Case IRTDataModel.RTDeviceDataKey.DeviceAddress
                Return "_MAIN.DEVICE_ADDRESS"
            Case IRTDataModel.RTDeviceDataKey.DeviceTag
                Return "_MAIN.DEVICE_TAG"
            Case IRTDataModel.RTDeviceDataKey.Api
                Return "_MAIN.API"
            Case IRTDataModel.RTDeviceDataKey.DtmBmcpFrame ' Use protocol dependend DTM BMCP-Parameter to store bus frame
                ' Without device info or bus categories the default name is used. With a
                ' category list the name is kept only if an entry matches the fixed bus
                ' category GUID below. Otherwise the empty result makes DeviceData ignore the
                ' key.
                Dim l_BmcpParamName As String = "_MAIN.BMCP"
                If Not (m_RtContext.DtmDeviceInfo Is Nothing) AndAlso Not (m_RtContext.DtmDeviceInfo.BusCategories Is Nothing) Then
                    l_BmcpParamName = String.Empty
                    For i As Integer = 0 To m_RtContext.DtmDeviceInfo.BusCategories.Length - 1
                        If CRTContext.GuidStringsMatch(m_RtContext.DtmDeviceInfo.BusCategories(i),
                                                       "036D1499-387B-11D4-86E1-00E0987270B9") Then
                            Return "_MAIN.BMCP"
                        End If
                    Next
                End If
                Return l_BmcpParamName
            Case Else
                Return String.Empty
        End Select
    End Function

    ''' <summary>
    ''' The default keeps this instance. An override can return a replacement, which
    ''' CreateDataModel then initializes.
    ''' </summary>
    Protected Overridable Function ReCreateFromInstanceData(ByVal aDtmInit As CRTDtmInit) As CDtmDataModel
        Return Me
    End Function

    ''' <summary>default implementation for a datamodel</summary>
    Public Overridable Function Create(ByVal aServer As CDtmServer) As Boolean
        ' Resets the channel table, so channels from before are dropped. The translator on the
        ' context is created against the new server.
        m_Channels = New Hashtable()
        m_DataServer = aServer
        m_DataServer.SetLanguage(m_RtContext.CurrentLanguageId)
        ' create translator as well, no binary
        m_RtContext.Translator = New CDtmTranslator(m_DataServer)
        Return True
    End Function

    Public Sub Clear()
        If Not (m_DataServer Is Nothing) Then
            ' Stops the server but keeps the reference, so later calls still reach the stopped
            ' server.
            m_DataServer.Stop()
        End If
    End Sub

    Public Sub SetLanguage(ByVal anLCID As Int32)
        If (m_DataServer IsNot Nothing) Then
            m_DataServer.SetLanguage(anLCID)
        End If
    End Sub

#Region " Properties "
    Public ReadOnly Property RTContext() As CRTContext
        Get
            Return m_RtContext
        End Get
    End Property

    ''' <summary>
    ''' Needs Create to have run, since there is no null check here.
    ''' </summary>
    Public ReadOnly Property Parameters() As ArrayList
        Get
            Return m_DataServer.GetParameters()
        End Get
    End Property

    ''' <summary>
    ''' List of DtmChannels of this device instance
    ''' </summary>
    Public ReadOnly Property Channels() As Hashtable
        Get
            Return m_Channels
        End Get
    End Property

    Public ReadOnly Property DtmDataServer As CDtmServer
        Get
            Return m_DataServer
        End Get
    End Property

    Public ReadOnly Property DtmMirror As CDtmMirror
        Get
            If m_DataServer Is Nothing Then Return Nothing
            Return m_DataServer.DtmMirror
        End Get
    End Property

    Public Property ProtocolFactory As CDtmProtocolFactory
        Get
            Return m_ProtocolFactory
        End Get
        Set(ByVal Value As CDtmProtocolFactory)
            m_ProtocolFactory = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Extensibility function. Can be used in the derived classes
    ''' to create the physical channels of the DTM and to 
    ''' store them in the channels collection, which the default dataserver
    ''' can access via the OnCreateChannelModule function.
    ''' </summary>
    Protected Overridable Sub CreateChannels()
    End Sub

    ''' <summary>
    ''' Default does nothing. You should update the BMCP from the parameters
    ''' and communication channels either in this method or
    ''' [PostParameterWrite].
    ''' Extensibility function.
    ''' Called when ending the configuration session
    ''' or when generating the SCP.
    ''' </summary>
    Protected Overridable Sub UpdateBMCPFromParameters()
    End Sub

    ''' <summary>
    ''' Default does nothing. You should update the BMCP from the parameters
    ''' and communication channels either in this method or
    ''' [PostParameterWrite].
    ''' Extensibility function.
    ''' Called when ending the configuration session
    ''' or when generating the SCP.
    ''' </summary>
    Protected Overridable Sub UpdateParametersfromBMCP()
    End Sub

    ''' <summary>
    ''' Default just updates the correspondig BMCP parameter value. Derived classes
    ''' should try to update all its child-, besides there own parameters from aNewValue.
    ''' Any semantic check that could make the BMCP raw-data inconsistent has to be done here also. </summary>
    ''' <returns>True by default. Derived classes may return false when values with invalid semantic were passed in aNewValue.</returns>
    ''' <remarks>Occurs on storing a valid EngSymtaxFrame to the
    ''' BMCP subtree root item DeviceDataKey.DtmBmcpFrame
    ''' or - as will be the whole structure - DeviceDataKey.DtmSystemConfigurationParameter.
    ''' </remarks>
    Protected Overridable Function UpdateBMCPFromFrame(ByVal aBmcpPar As IRTParameter, ByVal aNewValue As String) As Boolean
        ' Stores the raw frame unchanged. Returning False instead would make DeviceData throw.
        aBmcpPar.Value = aNewValue
        Return True
    End Function

    ''' <summary>
    ''' Default does nothing. Derived classes should configure the communciation
    ''' channel parameters from the BMCP here.
    ''' Extensibility function.
    ''' </summary>
    Protected Overridable Sub ConfigureChannelsFromBMCP()
    End Sub

    ''' <returns>Default is False</returns>
    Public Overridable Function IsCommunicationParameterModified() As Boolean
        Return False
    End Function

    Public Overridable Sub UpdateCommuncicationParameterLocks()
        'Extensibility function.
    End Sub
End Class
