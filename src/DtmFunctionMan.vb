' Provides the runtime services around a device data model: a function manager that answers
' function-list, documentation and GUI-control queries, a cursor-style parameter list over the
' data mirror, and a print-request call type. It also holds a protocol factory that picks a
' bus-specific factory by bus category GUID and forwards its creation calls, configuration
' key/default pairs, and a translator that builds dotted dictionary keys. Function-info lookups
' read a cache that GetFunctionInfo rebuilds whenever the call's operation phase differs from the
' last phase that produced non-empty function XML. The default protocol factory returns only empty
' results until ActiveBusCategory has been set to a supported category.
Option Explicit On

Imports Jigfdt

Imports MIDETRA.DTM.Global.Tracing
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.Model.DataModel
Imports MIDETRA.DTM.Model.DataServer



''' <summary>
''' Answers function queries from the runtime context, using the data model's mirror for print
''' requests and documentation parameters.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmFunctionMan
    Inherits CRTFunctionMan
    Protected m_DataModel As CDtmDataModel
    ''' <summary>
    ''' Phase for which the function XML was last built with non-empty output; starting at Unkown
    ''' means the first call for any other phase triggers a rebuild.
    ''' </summary>
    Private m_LastOpPhase As CRTOperationPhase.RTDtmOperationPhase


    Sub New(ByVal aRTContext As CRTContext, ByVal aDtmDataModel As CDtmDataModel)

        MyBase.New(aRTContext)

        m_DataModel = aDtmDataModel
        m_LastOpPhase = CRTOperationPhase.RTDtmOperationPhase.Unkown

    End Sub

    ''' <summary>
    ''' Returns Nothing unless the function is known for the call's phase, its cached id matches and
    ''' it has a GUI; otherwise returns the first type, in GetTypes order, from the DTM interface's
    ''' assembly that implements IDtmActiveXControl.
    ''' </summary>
    Public Overrides Function GetActiveXControl(ByVal aFuncCall As CRTFunctionCall) As System.Type
        Dim funcInfo As CRTDtmFunctions.CRTFunctionInfo
        Dim newTypes() As System.Type
        Dim curType As System.Type

        'Vérifie que la fonction a un GUI, qui doit
        'toujours être le cas 

        funcInfo = Me.GetFunctionInfo(aFuncCall)
        If funcInfo Is Nothing OrElse funcInfo.FunctionId <> aFuncCall.FunctionId OrElse Not funcInfo.HasGui Then Return Nothing

        '1) Récupératon des types dans l'assembly physique dans lequel est
        'implémentée l'interface
        newTypes = RTContext.DtmInterface.GetType.Assembly.GetTypes

        ' The search does not depend on the function id, so every GUI function gets the same
        ' control type; Nothing when no type implements the interface.
        For Each curType In newTypes
            '2) On ne retient que les types qui implémentent l'interface
            'IDtmActiveXControl
            If Array.IndexOf(curType.GetInterfaces, GetType(Jigfdt.Fdt100.IDtmActiveXControl)) <> -1 Then
                '3) Récupération du type de ControlHost correspondant
                Return curType
            End If
        Next curType

        '4: TypeN of ControlHost not found!
        Return Nothing

    End Function

    ''' <summary>
    ''' Builds documentation XML under the root "DTMDoc" for a printable function, or returns an
    ''' empty string when the function is unknown, its id differs or it is not printable.
    ''' </summary>
    Public Overrides Function GetDocumentationXML(ByVal aFuncCall As CRTFunctionCall) As String

        Dim printRequest As CDtmPrintFunctionCall
        Dim rtDocXML As CRTDtmDocumentation
        Dim parameterList As IRTParameterList
        Dim funcInfo As CRTDtmFunctions.CRTFunctionInfo

        'Récupérer les paramètres
        printRequest = m_DataModel.DtmMirror.GetGUIPrintRequest(aFuncCall.FunctionId)


        funcInfo = Me.GetFunctionInfo(aFuncCall)
        If funcInfo Is Nothing OrElse funcInfo.FunctionId <> aFuncCall.FunctionId OrElse Not funcInfo.Printable Then Return String.Empty

        ' With no print request stored in the mirror for this function, a new one is built from
        ' the call with PrintChilds set, so child parameters are included by default.
        If printRequest Is Nothing Then
            printRequest = New CDtmPrintFunctionCall(aFuncCall)
            printRequest.PrintChilds = True
        End If
        ' The parameter list pairs the print request with the mirror, and CreateXML walks it to
        ' produce the document.
        parameterList = New CDtmDocParameterList(printRequest, m_DataModel.DtmMirror)

        rtDocXML = New CRTDtmDocumentation()

        Return rtDocXML.CreateXML(RTContext, "DTMDoc", parameterList)

    End Function

    ''' <summary>
    ''' The phase is recorded only on non-empty output, so an empty result makes the next
    ''' GetFunctionInfo for the same phase call this again.
    ''' </summary>
    Public Overrides Function GetFunctionsXML(ByVal aOpPhase As CRTOperationPhase.RTDtmOperationPhase) As String
        Dim XmlResult As String
        XmlResult = m_DtmFunctions.CreateXML(RTContext, "DTMFunctions", aOpPhase)
        If XmlResult <> "" Then m_LastOpPhase = aOpPhase
        Return XmlResult
    End Function

    Public Overrides Function InvokeFunctionRequest(ByVal aInvokeId As String, ByVal aFuncCall As CRTFunctionCall) As Boolean

        Return False
    End Function


    ''' <summary>
    ''' Example: last phase A, call in phase B, so GetFunctionsXML(B) runs first and its XML is
    ''' discarded; the entry for FunctionId is then read from the cache. A call in the already
    ''' recorded phase reads the cache directly.
    ''' </summary>
    Public Function GetFunctionInfo(ByVal aFuncCall As CRTFunctionCall) As CRTDtmFunctions.CRTFunctionInfo
        If aFuncCall.OperationPhase <> m_LastOpPhase Then

            Me.GetFunctionsXML(aFuncCall.OperationPhase)
        End If

        Return MyBase.m_DtmFunctions.GetCachedFunctionInfo(aFuncCall.FunctionId)
    End Function


End Class

''' <summary>
''' Flat cursor over the parameters the mirror returns for one path; m_nPosition remembers the index
''' last returned so NextOf can skip a search.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmParameterList
    Implements IRTParameterList

    Private m_ParametersArr As ArrayList
    Private m_DtmMirror As CDtmMirror
    ''' <summary>
    ''' -1 means no current position; First and NextOf reset it to -1 whenever they return Nothing.
    ''' </summary>
    Private m_nPosition As Integer


    ''' <summary>
    ''' A Nothing path defaults to "FDT".
    ''' </summary>
    Public Sub New(ByVal aParameterPath As String, ByVal aDtmServer As CDtmServer)

        If aParameterPath Is Nothing Then
            aParameterPath = "FDT"
        End If

        m_DtmMirror = aDtmServer.DtmMirror
        m_ParametersArr = m_DtmMirror.GetParameters(aParameterPath)
        m_nPosition = -1
    End Sub

    Private Function GetParameter(ByVal aName As String) As CDtmParameter

        Return m_DtmMirror.GetParameter(aName)


    End Function

    ''' <summary>
    ''' Returns element 0 only when its runtime type is exactly CDtmParameter, because Equals on the
    ''' types rejects subclasses; an empty list or any other type yields Nothing.
    ''' </summary>
    Public Function First() As IRTParameter Implements IRTParameterList.First
        Dim parameter As CDtmParameter
        Dim obj As Object

        If m_ParametersArr.Count > 0 Then
            obj = m_ParametersArr.Item(0)
            If obj.GetType.Equals(GetType(CDtmParameter)) Then
                parameter = CType(obj, CDtmParameter)
                m_nPosition = 0

                Return parameter
            End If
        End If
        m_nPosition = -1
        Return Nothing
    End Function

    ''' <summary>
    ''' The list is treated as flat: directory parameters raise NotImplementedException with the
    ''' method's name, and any other parameter has no children.
    ''' </summary>
    Public Function FirstChildOf(ByVal aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.FirstChildOf
        If aCurrent.IsDirectory Then Throw New System.NotImplementedException(System.Reflection.MethodBase.GetCurrentMethod.ToString)
        Return Nothing
    End Function

    ''' <summary>
    ''' Strips one leading slash, so "/a/b" is looked up as "a/b" in the mirror.
    ''' </summary>
    Public Function Lookup(ByVal aFullName As String) As IRTParameter Implements IRTParameterList.Lookup
        If aFullName.StartsWith("/") Then
            aFullName = aFullName.Remove(0, 1)
        End If
        Return Me.GetParameter(aFullName)
    End Function

    ''' <summary>
    ''' Fast path when aCurrent is the same reference stored at m_nPosition; otherwise IndexOf finds
    ''' it and the index is advanced by one. Example: three items with aCurrent at index 2 gives
    ''' nPosNext 3, equal to Count, so Nothing is returned and the cursor resets.
    ''' </summary>
    Public Function NextOf(ByVal aCurrent As IRTParameter) As IRTParameter Implements IRTParameterList.NextOf
        Dim nPosNext As Integer = -1
        Dim parameter As CDtmParameter
        Dim obj As Object

        If m_nPosition >= 0 AndAlso m_nPosition < m_ParametersArr.Count _
         AndAlso m_ParametersArr.Item(m_nPosition) Is aCurrent _
        Then
            nPosNext = m_nPosition + 1
        Else
            nPosNext = m_ParametersArr.IndexOf(aCurrent)
            If nPosNext >= 0 Then nPosNext += 1
        End If

        If nPosNext >= 0 And nPosNext < m_ParametersArr.Count Then
            obj = m_ParametersArr.Item(nPosNext)

            ' A Nothing entry ends the walk instead of being skipped; the cursor moves only when a
            ' parameter is returned.
            If Not obj Is Nothing Then
                parameter = CType(obj, CDtmParameter)
                m_nPosition = nPosNext

                Return parameter
            End If
        End If
        m_nPosition = -1
        Return Nothing
    End Function

End Class

''' <summary>
''' Function call that also carries whether child parameters are printed; the copy constructor
''' passes the existing call to the base.
''' </summary>
Public Class CDtmPrintFunctionCall
    Inherits CRTFunctionCall

    Private m_PrintChilds As Boolean

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal aFuncCall As CRTFunctionCall)
        MyBase.New(aFuncCall)
    End Sub

    Public Property PrintChilds() As Boolean
        Get
            Return m_PrintChilds
        End Get
        Set(ByVal Value As Boolean)
            m_PrintChilds = Value
        End Set
    End Property
End Class

''' <summary>
''' Base for bus-specific factories that supply database creators, the communication protocol object
''' and command objects.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public MustInherit Class CDtmProtocolFactory
    Protected m_ActiveBusCategory As String


    Public MustOverride Function GetDatabaseCreators() As CTrovisModelBase.TCreators

    Public MustOverride Function CreateCommProtocolObject() As Comm.CRTCommProtocol

    Public MustOverride Function CreateCommandObject(ByVal aCommand As MIDETRA.DTM.Model.CommunicationModel.CCommand, ByVal bDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As MIDETRA.DTM.Model.CommunicationModel.CCommandList) As CDtmCommand

    Public Overridable Property ActiveBusCategory() As String
        Get
            Return m_ActiveBusCategory
        End Get
        Set(ByVal Value As String)
            m_ActiveBusCategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Category starts empty, not Nothing.
    ''' </summary>
    Protected Sub New()
        m_ActiveBusCategory = String.Empty
    End Sub
End Class

''' <summary>
''' Delegating factory: holds one bus-specific factory chosen from ActiveBusCategory and forwards
''' each creation call to it.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmDefaultProtocolFactory
    Inherits CDtmProtocolFactory

    Private m_SpecificProtocolFactory As CDtmProtocolFactory

    Public Sub New()
        m_SpecificProtocolFactory = Nothing
    End Sub


    Public Overrides Property ActiveBusCategory() As String
        Get
            Return m_ActiveBusCategory
        End Get
        Set(ByVal Value As String)
            ' The specific factory is replaced only when none exists or the new GUID string does
            ' not match the current one; setting the same category again keeps the existing
            ' instance.
            If m_SpecificProtocolFactory Is Nothing OrElse Not CRTContext.GuidStringsMatch(Value, m_SpecificProtocolFactory.ActiveBusCategory) Then
                Dim referenceFactory As CDtmProtocolFactory

                referenceFactory = CreateMatchingProtocolFactory(Value)
                ' The exception is thrown before either field is assigned, so an unsupported
                ' category leaves the previous factory and category unchanged.
                If referenceFactory Is Nothing Then Throw New System.InvalidOperationException(String.Format("Unsupported bus category '{0}' rejected.", Value))
                referenceFactory.ActiveBusCategory = Value
                m_SpecificProtocolFactory = referenceFactory

            End If
            m_ActiveBusCategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps five bus category GUID strings onto three assembly/class pairs, loads the assembly and
    ''' creates the class; unknown categories and load or creation failures are traced and give
    ''' Nothing.
    ''' </summary>
    Public Shared Function CreateMatchingProtocolFactory(ByVal aBusCat As String) As CDtmProtocolFactory

        Dim DtmAssemblyName As String = ""
        Dim DtmClassName As String = ""


        If CRTContext.GuidStringsMatch(aBusCat, "036D1691-387B-11D4-86E1-00E0987270B9") OrElse _
           CRTContext.GuidStringsMatch(aBusCat, "036D1692-387B-11D4-86E1-00E0987270B9") Then

            'Bus Cat is FF: bring in the FF DTM
            DtmAssemblyName = "MidetraDtmFdtComm_FF"
            DtmClassName = "MIDETRA.DTM.DeviceDTM.Business.CFFProtocolFactory"

        ElseIf CRTContext.GuidStringsMatch(aBusCat, "036D1497-387B-11D4-86E1-00E0987270B9") OrElse _
               CRTContext.GuidStringsMatch(aBusCat, "036D1499-387B-11D4-86E1-00E0987270B9") Then

            'BusCat is Profibus (DP or PA): bring in the Profibus DTM
            DtmAssemblyName = "MidetraDtmFdtComm_PB"
            DtmClassName = "MIDETRA.DTM.DeviceDTM.Business.CProfibusProtocolFactory"

        ElseIf CRTContext.GuidStringsMatch(aBusCat, "036D1498-387B-11D4-86E1-00E0987270B9") Then

            DtmAssemblyName = "MidetraDtmFdtComm_HART"
            DtmClassName = "MIDETRA.DTM.DeviceDTM.Business.CHartProtocolFactory"

        End If

        Dim ProtocolFactory As CDtmProtocolFactory = Nothing

        ' Both names are empty exactly when no GUID matched.
        If DtmAssemblyName <> "" AndAlso DtmClassName <> "" Then
            Dim DtmPublicKeyToken As Byte()
            Dim sToken As String = "null"
            DtmPublicKeyToken = _
                System.Reflection.Assembly.GetExecutingAssembly.GetName().GetPublicKeyToken()
            ' The protocol assemblies are loaded with this assembly's public key token, so they
            ' must be signed with the same key. If this assembly is unsigned, the token stays
            ' "null". Example full name: "MidetraDtmFdtComm_HART, Version=0.9.16.3300,
            ' Culture=neutral, PublicKeyToken=null".
            If Not DtmPublicKeyToken Is Nothing AndAlso DtmPublicKeyToken.Length > 0 Then
                sToken = CRTConvStr.ByteArrayToHexStr(DtmPublicKeyToken)
            End If

            ' The version is fixed in the name, so only an assembly with this exact identity can
            ' be loaded; a failed load ends in the Catch below.
            DtmAssemblyName = String.Format("{0}, Version={1}, Culture=neutral, PublicKeyToken={2}", _
                DtmAssemblyName, "0.9.16.3300", sToken)

            Try
                Dim DtmAssembly As System.Reflection.Assembly
                DtmAssembly = System.Reflection.Assembly.Load(DtmAssemblyName)
                ' CreateInstance ignores case in the class name and returns Nothing when the type
                ' is missing; a type not derived from CDtmProtocolFactory makes the cast throw,
                ' which the Catch turns into a Nothing result.
                If Not DtmAssembly Is Nothing Then ProtocolFactory = CType(DtmAssembly.CreateInstance(DtmClassName, True), CDtmProtocolFactory)
            Catch e As Exception
                Trace.WriteLine(e.Message)
            End Try

        Else
            Dim sMsg As String = "Unknown protocol, couldn't create class factory for bus category " & aBusCat
            Trace.WriteLine(sMsg)
        End If

        Return ProtocolFactory

    End Function

    ''' <summary>
    ''' Without a specific factory this returns an empty creators object, while the other two
    ''' creation methods return Nothing.
    ''' </summary>
    Public Overrides Function GetDatabaseCreators() As CTrovisModelBase.TCreators
        If m_SpecificProtocolFactory Is Nothing Then Return New CTrovisModelBase.TCreators

        Return m_SpecificProtocolFactory.GetDatabaseCreators()
    End Function

    Public Overrides Function CreateCommProtocolObject() As Comm.CRTCommProtocol
        If m_SpecificProtocolFactory Is Nothing Then Return Nothing

        Return m_SpecificProtocolFactory.CreateCommProtocolObject()
    End Function

    Public Overrides Function CreateCommandObject(ByVal aCommand As MIDETRA.DTM.Model.CommunicationModel.CCommand, ByVal bDownload As Boolean, ByVal aRTContext As CRTContext, ByVal aSuspendedCommandList As MIDETRA.DTM.Model.CommunicationModel.CCommandList) As CDtmCommand
        If m_SpecificProtocolFactory Is Nothing Then Return Nothing

        Return m_SpecificProtocolFactory.CreateCommandObject(aCommand, bDownload, aRTContext, aSuspendedCommandList)
    End Function
End Class

''' <summary>
''' Each setting is a dotted key paired with a _DEF constant holding its default value.
''' </summary>
Public Module DtmConfigEntries

#Region " Repertory for DataModel specific tracing configuration entries "
    Public Const TRACE_DESTINATION_KEY As String = "Trace.Destination"
    Public Const TRACE_DESTINATION_DEF As CTraceService.TraceDestination = _
        CTraceService.TraceDestination.LogForget

    Public Const TRACE_LEVEL_KEY As String = "Trace.Level"
    Public Const TRACE_LEVEL_DEF As ITracer.RTSeverity = _
        ITracer.RTSeverity.WarningMsg

    Public Const TRACE_LOGNAME_KEY As String = "Trace.LogName"
    Public Const TRACE_LOGNAME_DEF As String = "MIDETRA_DTM-Master"

    Public Const TRACE_ENSURED_LOGSIZE_IN_KB_KEY As String = "Trace.EnsuredLogSizeInKB"
    ''' <summary>
    ''' Log size default in kilobytes.
    ''' </summary>
    Public Const TRACE_ENSURED_LOGSIZE_IN_KB_DEF As Integer = 256 '256Kb ensured

    Public Const TRACE_TRACE_DATAMODEL_ERRORS_KEY As String = "Trace.TraceDataModelErrors"
    Public Const TRACE_TRACE_DATAMODEL_ERRORS_DEF As Boolean = True

#End Region

#Region " Repertory for DataModel specific runtime configuration entries "
    Public Const FDT_ASYNC_SAVE_BEHAVIOR_KEY As String = "FDT.AsyncSaveBehavior"
    Public Const FDT_ASYNC_SAVE_BEHAVIOR_DEF As Boolean = False '(synchronous)

    Public Const FDT_AUTO_SAVE_REQUEST_KEY As String = "FDT.AutoSaveRequest"
    Public Const FDT_AUTO_SAVE_REQUEST_DEF As CDtmServer.AutoSaveRequestLevels = _
        CDtmServer.AutoSaveRequestLevels.None

    Public Const FDT_COMMUNICATION_TIMEOUT_KEY As String = "FDT.CommunicationTimeout"
    ''' <summary>
    ''' Communication timeout default in seconds.
    ''' </summary>
    Public Const FDT_COMMUNICATION_TIMEOUT_DEF As Integer = 60 '60 seconds

    Public Const FDT_COMMUNICATION_PROCEED_ON_ERROR_KEY As String = "FDT.CommunicationProceedOnError"
    Public Const FDT_COMMUNICATION_PROCEED_ON_ERROR_DEF As Boolean = False 'No.

    Public Const FDT_TRANSIENT_AFTER_DATASET_STATE_CHANGE_KEY As String = "FDT.TransientAfterDataSetStateChange"
    Public Const FDT_TRANSIENT_AFTER_DATASET_STATE_CHANGE_DEF As Boolean = True 'Yes, clear before retrieval


    Public Const GUI_ASYNC_BEHAVIOR_KEY As String = "GUI.AsyncBehavior"
    Public Const GUI_ASYNC_BEHAVIOR_DEF As Boolean = False '(synchronous)

    Public Const GUI_SHOW_INVISIBLE_PARAMETER_KEY As String = "GUI.ShowInvisibleParameter"
    Public Const GUI_SHOW_INVISIBLE_PARAMETER_DEF As Boolean = False

    Public Const GUI_PRIVATE_MESSAGEBOX_KEY As String = "GUI.PrivateMessageBox"
    Public Const GUI_PRIVATE_MESSAGEBOX_DEF As Boolean = False

    Public Const MODEL_SUPPRESS_VALIDATION_KEY As String = "Model.SuppressValidation"
    Public Const MODEL_SUPPRESS_VALIDATION_DEF As Boolean = False

#End Region

End Module

''' <summary>
''' Looks up translated texts under keys prefixed with the Fdt category.
''' </summary>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmTranslator
    Implements IRTTranslator
    Public Const FDT_CATEGORY As String = "Fdt"


    '=====================================DATA====================================================================
    Private m_TransServer As CTransServer = Nothing


    '==================================== CLASS METHODS===========================================================


    Public Sub New(ByVal aTransServer As CTransServer)
        m_TransServer = aTransServer
    End Sub

    ''' <summary>
    ''' Replaces both the $(AppPath) and _(AppPath) placeholders, joins root-less paths onto the
    ''' application path and normalizes the result. Example: app path C:\App with "data\..\cfg.xml"
    ''' gives C:\App\cfg.xml; an empty path returns "".
    ''' </summary>
    Public Shared Function GetAbsolutePath(ByVal astrAppPath As String, ByVal aPath As String) As String

        If aPath = "" Then Return ""

        'Bug fix Mantis 353 Errorneous replacement in path
        aPath = aPath.Replace("$(AppPath)", astrAppPath)
        aPath = aPath.Replace("_(AppPath)", astrAppPath)

        Dim pathRoot As String = System.IO.Path.GetPathRoot(aPath)

        ' A path that already has a root is kept as given and only normalized.
        If pathRoot = "" Then
            aPath = System.IO.Path.Combine(astrAppPath, aPath)
        End If

        aPath = System.IO.Path.GetFullPath(aPath)

        Return aPath
    End Function

    ''' <summary>
    ''' Sets aValue and returns True only for non-empty dictionary text; otherwise aValue is left
    ''' untouched and the result is False, including when no translation server was given.
    ''' </summary>
    Public Function GetTextEntry(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aValue As String) As Boolean Implements IRTTranslator.GetTextEntry
        If m_TransServer Is Nothing Then Return False

        Dim dictKey As String = String.Empty
        Dim netString As String = String.Empty

        If BuildDictionaryKey(aCategory, aKey, aKeyAttribute, dictKey) Then
            netString = m_TransServer.GetAllDictonaryText(dictKey)
            If Not netString Is Nothing AndAlso netString.Length > 0 Then
                aValue = netString
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Example: category "Param", key "Speed" with attribute "text", empty or Nothing gives
    ''' "Fdt.Param.Speed"; attribute "help" gives "Fdt.Param.Speed.help". The result is always True.
    ''' </summary>
    Public Function BuildDictionaryKey(ByVal aCategory As String, ByVal aKey As String, ByVal aKeyAttribute As String, ByRef aDictKey As String) As Boolean Implements IRTTranslator.BuildDictionaryKey
        If aKeyAttribute Is Nothing OrElse aKeyAttribute.Length = 0 OrElse aKeyAttribute = "text" Then
            aDictKey = FDT_CATEGORY & "." & aCategory & "." & aKey
        Else
            aDictKey = FDT_CATEGORY & "." & aCategory & "." & aKey & "." & aKeyAttribute
        End If

        Return True
    End Function
End Class
