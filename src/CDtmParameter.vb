Imports System.Xml
Imports ICS.Libraries.Core
Imports ICS.Libraries.Process
Imports ICS.Libraries.ProcessModel
Imports ICS.Libraries.EventLog
Imports ICS.Libraries.VirtDatabase
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting
Imports MIDETRA.DTM.Model.DataModel

''' <summary>
''' DtmInterface parameter with a list of possible product dependent values
''' </summary>
''' <remarks></remarks>
<System.Runtime.InteropServices.ComVisible(False)> _
Public Class CDtmParameter
    Inherits CParameter
    Implements IRTParameter, IGUIParameter

    ''' <summary>
    ''' Set only by the name/type/global-data constructor. Every DTM XML read and write goes through
    ''' its XmlHelpers.
    ''' </summary>
    Private m_RtContext As CRTContext

    '--- static helper variables
    Private Shared m_UpperCase As CProcessRange = CProcessRange.Parse("A..Z", TypeCode.String)

#Region " Initialization "

    ''' <summary>
    ''' Leaves m_RtContext unset, so ReadFromDtmVariable, WriteToDocVariable and WriteToDtmVariable
    ''' cannot be used on an instance built here.
    ''' </summary>
    Public Sub New(ByVal aTransId As IProcessTransId)
        MyBase.New(aTransId)
    End Sub

    ''' <summary>
    ''' The global data must hold the context under the full type name of CDtmContext. An object
    ''' stored there that is not a CRTContext makes the cast throw.
    ''' </summary>
    Public Sub New(ByVal astrName As String, _
                   ByVal aDataType As TypeCode, _
                   ByVal aGlobalData As IMirrorGlobalData)
        MyBase.New(astrName, aDataType, aGlobalData)

        'Note that the next statement results in a higher type than IMirrorGlobalData
        m_RtContext = CType(aGlobalData.GetGlobalUnkown(GetType(CDtmContext).ToString), CRTContext)
    End Sub

#End Region

#Region " Helpers "

    ''' <summary>
    ''' Return the corresponding ParameterStyle for a DtmInterface parameter class
    ''' </summary>
    ''' <param name="aParameterClass"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetParameterStyle(ByVal aParameterClass As String) As ParameterStyle
        Dim lStyle As ParameterStyle
        ' Class names must match exactly, in upper case. Style reduces STRING variants to "STRING"
        ' before they get here. Any other class leaves lStyle at the enum's zero value.
        Select Case aParameterClass
            'DtmInterface value
            Case "VALUE" : lStyle = ParameterStyle.EditBox
                'DtmInterface string
            Case "STRING", "ACTION" : lStyle = ParameterStyle.EditBox
                'DtmInterface key
            Case "COMBOBOX", "TOGGLE" : lStyle = ParameterStyle.ComboBox
            Case "BITLIST" : lStyle = ParameterStyle.CheckBox
        End Select
        Return lStyle
    End Function

    ''' <summary>
    ''' Converts database parameter source to device DTM parameter source.
    ''' </summary>
    ''' <param name="aDMParamSource">Parameter is of type database parameter source.</param>
    ''' <remarks>Module added as workaround until the DT label is created in Fdt.dll and its corresponding
    ''' usage can be applied in database.
    ''' </remarks>
    Private Shared Function IParamSourceToGUIParamSource(ByVal aDMParamSource As MIDETRA.DTM.Model.DataModel.ParameterSource) As MIDETRA.DTM.GUI.Interface.ParameterSource
        ' Only DD, DT and PI are mapped. Any other source returns the zero value of the GUI
        ' ParameterSource enum.
        Select Case aDMParamSource
            Case MIDETRA.DTM.Model.DataModel.ParameterSource.DD
                IParamSourceToGUIParamSource = MIDETRA.DTM.GUI.Interface.ParameterSource.DD
            Case MIDETRA.DTM.Model.DataModel.ParameterSource.DT
                IParamSourceToGUIParamSource = MIDETRA.DTM.GUI.Interface.ParameterSource.DT
            Case MIDETRA.DTM.Model.DataModel.ParameterSource.PI
                IParamSourceToGUIParamSource = MIDETRA.DTM.GUI.Interface.ParameterSource.PI
        End Select
    End Function
#End Region

#Region " Docuvariable/PropertyBag support "


    ''' <summary>
    ''' Convert parameter value into a format suitable for DTM docuvariable persistence. (Replacement for WritetoVariable)
    ''' </summary>
    ''' <returns>Returns the display string of the parameter value.</returns>
    ''' <remarks>This method is orders the parameter values into a "human friendly" string.
    '''              It is planned that this method replaces the original "writetovariable" method.
    ''' </remarks>
    Private Function DocValue() As String
        'This function returns a "human friendly" string to display in parameter value of the doc value.
        Dim lstrParamValue As String
        Dim lstrParamValueList As String
        ' Check-box parameters are bit fields: entry i of ValueList names bit i of the Int64
        ' value. For example, ValueList "Alarm|Warn||Lock" with value 5 (bits 0 and 2) gives "[x]
        ' Alarm, [ ] Warn, [ ] Lock". Bit 2 has an empty name and is left out.
        If (Me.Style = ParameterStyle.CheckBox) Then
            'Verify the range string contains only ones and zeroes.
            lstrParamValue = Me.ValueList
            Dim larrList() As String
            ' Splits on the same "|" that ValueList joins with, so list position equals bit
            ' number. An empty ValueList gives one empty entry, which is skipped.
            larrList = lstrParamValue.Split("|")
            Dim llngValue As Long
            llngValue = 0
            ' A value of any other type is read as 0, so every box shows unchecked.
            If (TypeCode.Int64 = Convert.GetTypeCode(Me.Value)) Then
                llngValue = Convert.ToInt64(Me.Value)
            End If

            Dim llngBit As Long
            Dim lintIndex As Integer
            ' 2 ^ 63 does not fit in a Long, so bit 63 is the sign bit taken from Long.MinValue.
            ' Entries past index 63 get no bit and are dropped.
            For lintIndex = LBound(larrList) To UBound(larrList)
                'Check to see if the bit is set.
                If (0 <= lintIndex AndAlso 63 > lintIndex) Then
                    llngBit = CLng(2 ^ lintIndex)
                ElseIf (63 = lintIndex) Then
                    llngBit = Long.MinValue
                Else
                    llngBit = 0
                End If

                If (0 <> llngBit And String.Empty <> larrList(lintIndex)) Then
                    'Build the return string.
                    If (0 < Len(lstrParamValueList)) Then
                        ' Len of the still unset string is 0, so no separator comes before the
                        ' first entry.
                        lstrParamValueList = lstrParamValueList & ", "
                    End If
                    If (0 <> (llngValue And llngBit)) Then
                        lstrParamValueList = lstrParamValueList & "[x] " & larrList(lintIndex)
                    Else
                        lstrParamValueList = lstrParamValueList & "[ ] " & larrList(lintIndex)
                    End If
                End If

            Next

            ' Returns Nothing, not an empty string, when no entry passes the checks.
            Return lstrParamValueList
        Else
            ' Styles other than CheckBox return the plain value, converted to String on return.
            Return Value()
        End If
    End Function

    ''' <summary>
    ''' Read parameter value from a PropBag (=mirror link file)
    ''' </summary>
    ''' <param name="astrBlockName">Name of the section in the propbag</param>
    ''' <param name="aPropBag">Entry propbag</param>
    ''' <returns>True if successfully read, False in case of error</returns>
    ''' <remarks>Will change Variant parameter data type</remarks>
    Public Overloads Function ReadFromPropBag(ByVal astrBlockName As String, _
                                              ByVal aPropBag As CRTPropertyBag) As Boolean
        Dim lstrPropName As String
        Dim lvarValue As Object

        'Skip this parameter if it is a local parameter
        If (IsNonPersistent) Then Return False

        Try
            ' The key is block name, ".", parameter name, and must match the one WriteToPropBag
            ' builds.
            lstrPropName = astrBlockName.ToString & "." & Name
            lvarValue = aPropBag.ReadProperty(lstrPropName, Nothing)
            ' A missing property leaves the current value and source unchanged.
            If (lvarValue Is Nothing) Then
                CTraceLog.TraceErrorCC(EventLog, "Error reading parameter: Parameter {0} not found", lstrPropName)
                GoTo ErrorReading
            End If

            ' The error is cleared and the source set to DT only after SetValue succeeds. An
            ' exception skips both, is logged, and the method returns False.
            Me.SetValue(lvarValue, True)
            Me.ClearError()

            'Valid value
            ParameterSource = ParameterSource.DT

            Return True

        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try
ErrorReading:
        Return False

    End Function

    ''' <summary>
    ''' Write parameter value to a PropBag (= mirror link file).
    ''' </summary>
    ''' <param name="astrBlockName">Name of section in the propbag (probably device address)</param>
    ''' <param name="aHistory">Class to override SaveValue flag</param>
    ''' <param name="aPropBag">Target propbag</param>
    ''' <returns>True if successfully written, False in case of error</returns>
    ''' <remarks></remarks>
    Public Overloads Function WriteToPropBag(ByVal astrBlockName As String, _
                                             ByVal aHistory As IProcessHistory, _
                                             ByVal aPropBag As CRTPropertyBag) As Boolean
        Dim lValue As CProcessValue
        Dim lstrPropName As String
        Dim lvarValue As Object

        'Skip this parameter if it is a local parameter
        If (IsNonPersistent) Then Return False

        Try
            'Get parameter value
            lValue = GetValue(String.Empty, aHistory)

            'Property name
            lstrPropName = astrBlockName & "." & Name

            ' An empty value is not written, and only a warning is logged.
            If (lValue.IsEmpty) Then
                CTraceLog.TraceWarningCC(EventLog, "Error writing parameter {0}: type is empty", lstrPropName)
                GoTo ErrorWriting
            End If

            'Store property value in XML format in the document
            lvarValue = Nothing
            ' If the value cannot be extracted, the method returns False without any log entry.
            If (lValue.GetValue(lvarValue)) Then
                aPropBag.WriteProperty(lstrPropName, lvarValue, Nothing)

                'Valid value
                ParameterSource = ParameterSource.DT
                Return True
            End If

        Catch ex As Exception
            CTraceLog.TraceErrorExceptionCC(EventLog, ex)
        End Try
ErrorWriting:
        Return False
    End Function

#End Region

#Region " GUI interface "

    ''' <summary>
    ''' Set the parameter as "locked"
    ''' </summary>
    ''' <param name="aLocked">Parameter is locked</param>
    ''' <remarks>For use of GUI applications only</remarks>
    Public Sub SetLocked(ByVal aLocked As Boolean)
        'Refresh lock flag
        MyBase.SetEnabled("LOCKED", aLocked)
    End Sub

    ''' <summary>
    ''' Override parameter recorder property raw value to support the
    ''' special case of signed 32 bit R4 values that are not fully
    ''' supported by the .Net framework
    ''' </summary>
    ''' <param name="astrValue"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Function GetClassRawValue(ByVal astrValue As String) As CProcessValue
        ' XmlConvert writes the XML Schema forms "NaN", "INF" and "-INF", and "+INF" is also
        ' accepted here. They are replaced by the Single.ToString text of the current culture
        ' before the base parser sees them. GUIValue maps the other way, so both lists must change
        ' together.
        Select Case astrValue

            Case System.Xml.XmlConvert.ToString(Single.NaN)
                'CProcessValue does not currently support Single.NaN
                'therefore we need to handle this special case here
                astrValue = Single.NaN.ToString

            Case System.Xml.XmlConvert.ToString(Single.PositiveInfinity), "+INF"
                'CProcessValue does not currently support Single.PositiveInfinity
                'therefore we need to handle this special case here
                astrValue = Single.PositiveInfinity.ToString()

            Case System.Xml.XmlConvert.ToString(Single.NegativeInfinity)
                'CProcessValue does not currently support Single.NegativeInfinity
                'therefore we need to handle this special case here
                astrValue = Single.NegativeInfinity.ToString()
        End Select

        ' Any other text, including finite numbers, reaches the base parser unchanged.
        Return MyBase.GetClassRawValue(astrValue)
    End Function


#Region " IRTParameter "

#End Region

#Region " IGUIParameter "

    Public ReadOnly Property FullName() As String Implements IGUIParameter.FullName, IRTParameter.FullName
        Get
            Return MyBase.Name
        End Get
    End Property

    Public Overrides ReadOnly Property Label() As String Implements IGUIParameter.Label, IRTParameter.Label
        Get
            Return MyBase.Label
        End Get
    End Property

    Public Property Value() As Object Implements IRTParameter.Value
        Get
            Dim lObject As Object = Nothing
            GetValue(lObject)
            Return lObject
        End Get
        Set(ByVal Value As Object)
            ' Wraps the value with the parameter's DataType and marks the parameter modified.
            SetValueModified(New CProcessValue(Value, DataType))
        End Set
    End Property

    Public ReadOnly Property IsDirectory() As Boolean Implements IGUIParameter.IsDirectory, IRTParameter.IsDirectory
        Get
            Return False
        End Get
    End Property

    Public Sub ValueFromString(ByVal aValue As String) Implements IGUIParameter.ValueFromString
        'First create an empty process value
        Dim lValue As New CProcessValue(DataType)

        'First try to set as untyped (user/device value)
        Dim lConvert As CProcessValue.eConvertValue = _
            lValue.SetConvertValue(aValue)

        ' Undefined means the text did not convert as a user/device value. The raw parser then
        ' gets a chance, which covers the NaN and infinity forms mapped in GetClassRawValue.
        If (lConvert = CProcessValue.eConvertValue.Undefined) Then
            'Raw value could not be set, verify if we are handling a dotnet
            'special type like Single.NaN
            lValue = GetClassRawValue(aValue)
            If (lValue IsNot CProcessValue.Empty) Then
                lConvert = CProcessValue.eConvertValue.RawValue
            End If
        End If


        'Set the value
        SetValueModified(lValue)

        ' Runs whether or not either conversion succeeded, so the error state is always reset
        ' after a string is applied.
        Me.ClearError()
    End Sub


    ''' <summary>
    ''' Read parameter value from DOM read from DTM interface
    ''' </summary>
    ''' <param name="aDOMNode"></param>
    ''' <returns>boolean</returns>
    ''' <remarks></remarks>
    Public Function ReadFromDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter.ReadFromDtmVariable

        Dim lDOMValueNode As XmlNode
        Dim lHelpers As CRTXmlHelpers
        Dim lstrValue As String
        Dim lResult As Boolean
        Dim lException As Exception = Nothing

        Try
            lHelpers = m_RtContext.XmlHelpers
            ' Reads the "string" attribute of fdt:Value/fdt:Display, the same path
            ' WriteToDtmVariable writes.
            lDOMValueNode = lHelpers.SelectSingleNode _
                (aDOMNode, "fdt:Value/fdt:Display", True, Nothing)

            'convert DOM node into a process value
            'NOTE: the UI may request from the device operation to return RAW values,
            'but in any case we have to convert DOM values to PROC values
            lstrValue = lHelpers.ReadAttribute("string", lDOMValueNode, Nothing, True)

            'DOM value is always in "user/device" format
            Me.ValueFromString(lstrValue)

            ' Marks the DTM data as loading after every successful value read.
            m_RtContext.DtmDataState.DataPersistState = IRTPersist.RTDataPersistState.dpsLoading

            lResult = True
        Catch lEx As InvalidCastException
            lException = lEx
        Catch lEx As ArithmeticException
            lException = lEx
        End Try

        If Not lException Is Nothing Then
            Throw New CRTXmlHelpers.CRTXmlException _
                ("Cannot convert value for parameter '" & Me.FullName & "' from DTM node.", lException)
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' Prepare DOM node to contain parameter value when read later from DTM interface
    ''' </summary>
    ''' <param name="aDOMNode">XmlElement containing the prepared nodes</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>This method and the following are analogous to write to variable and read from variable of the interface</remarks>
    Public Function WriteToDocVariable(ByVal aDOMNode As XmlElement) As Boolean Implements IRTParameter.WriteToDocVariable
        Dim lFDTVarName As XmlAttribute
        Dim lDOMNodeLinkedVar As XmlElement
        Dim lDOMNodeEnumerator As XmlElement
        Dim lDOMNodeEnumeratorEntry As XmlElement
        Dim lDOMNodeVariable As XmlElement

        Dim lStringValue As String
        Dim lStatusFlag As String

        Dim lHelper As CRTXmlHelpers
        Dim lstrNamespaceURI As String

        Dim lDOMNodeRanges As XmlElement
        Dim lstrLowerValue As String
        Dim lDOMNodeLowerRange As XmlElement
        Dim lDOMNodeRange As XmlElement
        Dim lDOMNodeLowerRangeNumber As XmlElement
        Dim lDOMNodeUpperRangeNumber As XmlElement
        Dim lstrUpperValue As String
        Dim lDOMNodeUpperRange As XmlElement

        '---------------------------------------
        ' get the parameter type and range count
        Dim lParameterStyle As ParameterStyle
        Dim lRangeCount As Integer
        Dim lIsNumeric As Boolean
        Dim lRangeFlag As Boolean

        lHelper = m_RtContext.XmlHelpers

        'Parameter name
        lstrNamespaceURI = aDOMNode.GetNamespaceOfPrefix("fdt")
        ' The fdt:name attribute carries the label, not the internal name.
        lFDTVarName = lHelper.AddAttribute("fdt:name", Label, aDOMNode, lstrNamespaceURI)


        'Put in necessary elements
        'the spec includes content describing in detail the structure of the target
        'node for this variable
        lStringValue = String.Empty

        'Assign the "Value" attribute
        lStringValue = DocValue()
        ' DocValue renders check-box parameters as "[x]"/"[ ]" lists. Other styles get the plain
        ' value.
        lHelper.AddAttribute("fdt:display", lStringValue, aDOMNode, lstrNamespaceURI)

        ' Help comes from the Comment property.
        lHelper.AddAttribute("fdt:descriptor", Me.Help, aDOMNode, lstrNamespaceURI)

        'Assign the status flag from the the parameter
        'NOTE: the "invalid value" concept can be applied at parameter level only
        'Component parameters cannot be marked invalid
        lStatusFlag = "ok"
        ' Only IsInvalidModified yields "invalid". Communication, device and command errors are
        ' still written as "ok".
        If (Me.IsInvalidModified) Then
            lStatusFlag = "invalid"
        End If
        lHelper.AddAttribute("fdt:statusFlag", lStatusFlag, aDOMNode, lstrNamespaceURI)

        ' The Unit element is written only for a non-empty unit, as a single enumerator entry with
        ' index 1 and a one-space descriptor.
        If (Me.Unit IsNot Nothing AndAlso Not Me.Unit.Equals(String.Empty)) Then
            'Set the Unit tag correctly.
            '    <fdt:Unit>	
            '        <fdt:EnumeratorVariable>	
            '            <fdt:Variable>	
            '                <fdt:EnumeratorEntry	index=? Name=Pressure Descriptor= />
            '        </fdt:EnumeratorVariable>
            '    </fdt:Unit>

            lDOMNodeEnumerator = lHelper.AddElement("fdt:Unit", aDOMNode, lstrNamespaceURI)
            lDOMNodeLinkedVar = lHelper.AddElement("fdt:EnumeratorVariable", lDOMNodeEnumerator, lstrNamespaceURI)
            lDOMNodeVariable = lHelper.AddElement("fdt:Variable", lDOMNodeLinkedVar, lstrNamespaceURI)

            lDOMNodeEnumeratorEntry = lHelper.AddElement("fdt:EnumeratorEntry", lDOMNodeVariable, lstrNamespaceURI)

            lHelper.AddAttribute("index", 1, lDOMNodeEnumeratorEntry, lstrNamespaceURI)
            lHelper.AddAttribute("name", Me.Unit, lDOMNodeEnumeratorEntry, lstrNamespaceURI)
            lHelper.AddAttribute("descriptor", " ", lDOMNodeEnumeratorEntry, lstrNamespaceURI)
        End If

        '--------------------------
        ' fill in the parameter range tag

        lParameterStyle = Me.Style
        lRangeCount = Me.RangeCount
        lIsNumeric = Me.IsNumeric

        ' Ranges are written only when there is at least one range, the style is not ComboBox, and
        ' an EditBox is numeric. A total range reports RangeCount 0, so it writes no Ranges
        ' element.
        lRangeFlag = True
        If (lRangeCount <= 0) Then
            lRangeFlag = False
        End If
        If (lParameterStyle = ParameterStyle.ComboBox) Then
            lRangeFlag = False
        End If
        If (lParameterStyle = ParameterStyle.EditBox And Not lIsNumeric) Then
            lRangeFlag = False
        End If


        If (lRangeFlag) Then 'If we are supposed to have ranges for the parameter
            'OK, an array of parameter range information
            'The structure of the parameter range array is
            ' { { LRange1Value, URange1Value}, {LRange2Value, URange2Value}, ... }
            lDOMNodeRanges = lHelper.AddElement("fdt:Ranges", aDOMNode, lstrNamespaceURI)

            ' Reads only indexes 0 to RangeCount - 1. The range arrays carry one extra trailing
            ' element that must not be emitted.
            For llngIndex As Integer = 0 To lRangeCount - 1
                lDOMNodeRange = lHelper.AddElement("fdt:Range", lDOMNodeRanges, lstrNamespaceURI)

                'This is an array of the minimum values from the of the ranges
                lstrLowerValue = Me.RangeMinValues(llngIndex)
                lDOMNodeLowerRange = lHelper.AddElement("fdt:LowerRange", lDOMNodeRange, lstrNamespaceURI)
                lDOMNodeLowerRangeNumber = lHelper.AddElement("fdt:NumberData", lDOMNodeLowerRange, lstrNamespaceURI)
                If (lIsNumeric) Then
                    ' Open bounds come back as Nothing and are written as an empty number
                    ' attribute, as is any non-numeric text.
                    If ((lstrLowerValue Is Nothing) OrElse (Not Information.IsNumeric(lstrLowerValue))) Then
                        lstrLowerValue = String.Empty
                    End If
                    lHelper.AddAttribute("number", lstrLowerValue, lDOMNodeLowerRangeNumber, lstrNamespaceURI)
                Else
                    ' Non-numeric bounds are written as the character code of their first
                    ' character, so bounds "A" and "Z" become 65 and 90. Asc needs a non-empty
                    ' string, so an open bound here raises ArgumentException.
                    lHelper.AddAttribute("number", Asc(lstrLowerValue), lDOMNodeLowerRangeNumber, lstrNamespaceURI)
                End If

                'This is an array of the maximum values from the of the ranges
                lstrUpperValue = Me.RangeMaxValues(llngIndex)
                lDOMNodeUpperRange = lHelper.AddElement("fdt:UpperRange", lDOMNodeRange, lstrNamespaceURI)
                lDOMNodeUpperRangeNumber = lHelper.AddElement("fdt:NumberData", lDOMNodeUpperRange, lstrNamespaceURI)
                If (lIsNumeric) Then
                    If ((lstrUpperValue Is Nothing) OrElse (Not Information.IsNumeric(lstrUpperValue))) Then
                        lstrUpperValue = String.Empty
                    End If
                    lHelper.AddAttribute("number", lstrUpperValue, lDOMNodeUpperRangeNumber, lstrNamespaceURI)
                Else
                    lHelper.AddAttribute("number", Asc(lstrUpperValue), lDOMNodeUpperRangeNumber, lstrNamespaceURI)
                End If
            Next 'ForLoop{llngIndex}

        End If

        ' Always returns True. Failures surface as exceptions.
        Return True

    End Function

    ''' <summary>
    ''' Write parameter value into DOM to fullfill a read request from DTM interface
    ''' </summary>
    ''' <param name="aDOMNode">XmlElement containing the prepared nodes</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>In addition to read requests from the UI this is used as well as a warning variable</remarks>
    Public Function WriteToDtmVariable(ByVal aDOMNode As System.Xml.XmlElement) As Boolean Implements IRTParameter.WriteToDtmVariable

        Dim lDOMValueNode As XmlElement
        Dim lDOMDisplayNode As XmlElement
        Dim lHelpers As CRTXmlHelpers

        lHelpers = m_RtContext.XmlHelpers
        ' Adds fdt:Value/fdt:Display in aDOMNode's own namespace. ReadFromDtmVariable reads this
        ' same path.
        lDOMValueNode = lHelpers.AddElement("fdt:Value", aDOMNode, aDOMNode.NamespaceURI)
        lDOMDisplayNode = lHelpers.AddElement("fdt:Display", lDOMValueNode, aDOMNode.NamespaceURI)

        'convert parameter value into string value
        Dim lvarValue As Object
        lvarValue = Nothing
        ' The "string" attribute is then written without a namespace, matching how
        ' ReadFromDtmVariable reads it.
        Me.GetValue(lvarValue)
        'value for UI always via RAW not classic conversions
        lHelpers.AddAttribute("string", lHelpers.ValueToString(lvarValue), lDOMDisplayNode, Nothing)

        Return True
    End Function

    Public Overrides ReadOnly Property ShortName() As String Implements IGUIParameter.ShortName
        Get
            Return MyBase.ShortName
        End Get
    End Property

    ''' <summary>
    ''' These Private implementations are reachable only through IGUIParameter. Code outside this
    ''' class holding a CDtmParameter sees the base members of the same name, while code inside it
    ''' uses these.
    ''' </summary>
    Private Shadows ReadOnly Property IsReadable() As Boolean Implements IGUIParameter.IsReadable
        Get
            Return MyBase.IsReadable
        End Get
    End Property

    Private Shadows ReadOnly Property IsWriteable() As Boolean Implements IGUIParameter.IsWriteable
        Get
            Return MyBase.IsWriteable
        End Get
    End Property

    Private Shadows ReadOnly Property IsAction() As Boolean Implements IGUIParameter.IsAction
        Get
            Return MyBase.IsAction
        End Get
    End Property

    Private Shadows ReadOnly Property IsExecutable() As Boolean Implements IGUIParameter.IsExecutable
        Get
            Return MyBase.IsExecutable
        End Get
    End Property

    Private Shadows ReadOnly Property Name() As String Implements IGUIParameter.Name
        Get
            Return MyBase.Name
        End Get
    End Property

    Private ReadOnly Property Style() As ParameterStyle Implements IGUIParameter.Style
        Get
            Dim lParameterClass As CProcessDepend = MyBase.ParameterClass
            ' A missing or invalid class is checked before IsControl, so such a parameter is
            ' Unknown even if it is a control.
            If (lParameterClass Is Nothing OrElse lParameterClass Is CInvalidDepend.Exemplar) Then
                Return ParameterStyle.Unknown
            End If
            If (MyBase.IsControl) Then
                Return ParameterStyle.Control
            End If
            Dim lstrClass As String = GetPropertyString("Class")
            ' A class starting with STRING carries extra text after the prefix, which TextLength
            ' parses from the same property. Only the prefix picks the style.
            If (lstrClass.StartsWith("STRING")) Then
                lstrClass = "STRING"
            End If
            Return GetParameterStyle(lstrClass)
        End Get
    End Property

    Private Shadows ReadOnly Property Unit() As String Implements IGUIParameter.Unit
        Get
            Return MyBase.Unit
        End Get
    End Property

    Private ReadOnly Property GUIValue() As String Implements IGUIParameter.Value
        Get
            Dim lstrValue As String = MyBase.GetClassDisplayValue()
            ' Reverse of GetClassRawValue: culture-dependent Single texts become the XML Schema
            ' forms. Positive infinity comes back as "INF", never "+INF".
            Select Case lstrValue
                Case Single.NaN.ToString
                    Return System.Xml.XmlConvert.ToString(Single.NaN)
                Case Single.PositiveInfinity.ToString
                    Return System.Xml.XmlConvert.ToString(Single.PositiveInfinity)
                Case Single.NegativeInfinity.ToString
                    Return System.Xml.XmlConvert.ToString(Single.NegativeInfinity)
            End Select
            Return lstrValue
        End Get
    End Property

    Private ReadOnly Property PersistentValue(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.PersistentValue
        Get
            Return aNode.GetParameterPersistentValue(MyBase.Name)
        End Get
    End Property

    Private ReadOnly Property IsNumeric() As Boolean Implements IGUIParameter.IsNumeric
        Get
            ' Only the exact class VALUE counts as numeric. This decides both whether ranges are
            ' written and how their bounds are written.
            Return GetPropertyString("Class") = "VALUE"
        End Get
    End Property

    Private Shadows ReadOnly Property DefaultValue() As String Implements IGUIParameter.DefaultValue
        Get
            Return MyBase.DefaultValue
        End Get
    End Property

    Private ReadOnly Property RangeMaxValueAbsolute() As String Implements IGUIParameter.RangeMaxValueAbsolute
        Get
            ' A total range has no limits and is reported as Nothing.
            If (Me.Range.IsTotal) Then
                Return Nothing
            End If
            Dim lValue As CProcessValue = Me.Range.AbsoluteMax
            Return MyBase.GetClassDisplayValue(lValue)
        End Get
    End Property

    Private ReadOnly Property RangeMinValueAbsolute() As String Implements IGUIParameter.RangeMinValueAbsolute
        Get
            If (Me.Range.IsTotal) Then
                Return Nothing
            End If
            Dim lValue As CProcessValue = Me.Range.AbsoluteMin
            Return MyBase.GetClassDisplayValue(lValue)
        End Get
    End Property

    Private ReadOnly Property RangeCount() As Integer Implements IGUIParameter.RangeCount
        Get
            If (Me.Range.IsTotal) Then
                Return 0
            End If
            Return Me.Range.Count
        End Get
    End Property

    Private ReadOnly Property RangeMinValues() As String() Implements IGUIParameter.RangeMinValues
        Get
            If (Me.Range.IsTotal) Then
                Return Nothing
            End If
            ' Using Count as the upper bound gives Count + 1 elements, so the last element is
            ' always Nothing. Use RangeCount, not the array length. A total range returns Nothing.
            Dim larrValues(Me.Range.Count) As String
            Dim lValue As CProcessValue
            For lintIndex As Integer = 0 To Me.Range.Count - 1
                lValue = Me.Range.GetMin(lintIndex)
                ' A bound equal to the data type's minimum is reported as Nothing, meaning open.
                If (lValue Is Nothing OrElse lValue.Equals(CProcessValue.MinValue(lValue.DataType))) Then
                    larrValues(lintIndex) = Nothing
                Else
                    larrValues(lintIndex) = GetClassDisplayValue(lValue)
                End If
            Next
            Return larrValues
        End Get
    End Property

    Private ReadOnly Property RangeMaxValues() As String() Implements IGUIParameter.RangeMaxValues
        Get
            If (Me.Range.IsTotal) Then
                Return Nothing
            End If
            Dim larrValues(Me.Range.Count) As String
            Dim lValue As CProcessValue
            For lintIndex As Integer = 0 To Me.Range.Count - 1
                lValue = Me.Range.GetMax(lintIndex)
                ' A bound equal to the data type's maximum is reported as Nothing, meaning open.
                If (lValue Is Nothing OrElse lValue.Equals(CProcessValue.MaxValue(lValue.DataType))) Then
                    larrValues(lintIndex) = Nothing
                Else
                    larrValues(lintIndex) = GetClassDisplayValue(lValue)
                End If
            Next
            Return larrValues
        End Get
    End Property

    Private Function IsOutOfRange(ByVal aValue As String) As Boolean Implements IGUIParameter.IsOutOfRange
        ' Calls the base parser directly, so the XML forms NaN and INF are not mapped here as they
        ' are in the override.
        Dim lValue As CProcessValue = MyBase.GetClassRawValue(aValue)
        Return Not Me.CheckRange(lValue)
    End Function

    Private Function IsOutOfRange() As Boolean Implements IGUIParameter.IsOutOfRange
        ' Uses the state stored on the parameter rather than checking a given value.
        Return MyBase.State.IsOutOfRange
    End Function

    Private ReadOnly Property TextLength() As Integer Implements IGUIParameter.TextLength
        Get
            Dim lstrClass As String = GetPropertyString("Class")
            Return CTrovisParameterTable.ParseStringPrecision(lstrClass)
        End Get
    End Property

    Private ReadOnly Property ValueList() As String Implements IGUIParameter.ValueList
        Get
            Dim larrValues() As String = GetRawDispValues()
            If (larrValues Is Nothing) Then
                Return String.Empty
            End If
            Return String.Join("|", larrValues)
        End Get
    End Property

    Private ReadOnly Property IsCommunicationError() As Boolean Implements IGUIParameter.IsCommunicationError
        Get
            ' A missing error code means no error. The same holds for the device and command
            ' checks.
            If (MyBase.ErrorCode Is Nothing) Then
                Return False
            End If
            Return MyBase.ErrorCode.IsCommunicationError
        End Get
    End Property

    Private ReadOnly Property IsDeviceError() As Boolean Implements IGUIParameter.IsDeviceError
        Get
            If (MyBase.ErrorCode Is Nothing) Then
                Return False
            End If
            Return MyBase.ErrorCode.IsDeviceError
        End Get
    End Property

    Private ReadOnly Property IsCommandError() As Boolean Implements IGUIParameter.IsCommandError
        Get
            If (MyBase.ErrorCode Is Nothing) Then
                Return False
            End If
            Return MyBase.ErrorCode.IsCommandError
        End Get
    End Property

    Private Shadows ReadOnly Property State() As ParameterState Implements IGUIParameter.State
        Get
            ' Errors take precedence. A modified parameter with any error is reported Invalid, and
            ' Modified only when no error exists.
            If (IsCommandError) Then
                Return ParameterState.Invalid
            End If
            If (IsCommunicationError) Then
                Return ParameterState.Invalid
            End If
            If (IsDeviceError) Then
                Return ParameterState.Invalid
            End If
            If (MyBase.IsInvalid) Then
                Return ParameterState.Invalid
            End If
            If (MyBase.IsModified) Then
                Return ParameterState.Modified
            End If
            Return ParameterState.Valid
        End Get
    End Property

    Private ReadOnly Property StateErrorText() As String Implements IGUIParameter.StateErrorText
        Get
            Return MyBase.ErrorText
        End Get
    End Property

    Private ReadOnly Property Source() As MIDETRA.DTM.GUI.Interface.ParameterSource Implements IGUIParameter.Source
        Get
            ' Sources other than DD, DT and PI map to the enum's zero value.
            Return IParamSourceToGUIParamSource(MyBase.ParameterSource)
        End Get
    End Property

    Private ReadOnly Property Help() As String Implements IGUIParameter.Help
        Get
            Return GetPropertyString("Comment")
        End Get
    End Property

    Private ReadOnly Property ToolTipText(ByVal aNode As IGUINavigationNode) As String Implements IGUIParameter.ToolTipText
        Get
            Return aNode.ToolTipText(MyBase.Name)
        End Get
    End Property

    Private Shadows Function DoPreEdit() As Boolean Implements IGUIParameter.DoPreEdit
        Return MyBase.DoPreEdit()
    End Function

    Private Shadows Function DoPostEdit() As Boolean Implements IGUIParameter.DoPostEdit
        Return MyBase.DoPostEdit()
    End Function

    Private Function GetExternalControl() As IGUIExternalControl Implements IGUIParameter.GetExternalControl
        ' Each call returns a new wrapper around the base control dependency.
        Return New CDtmExternalControl(MyBase.GetExternalControlDepend())
    End Function

    Private ReadOnly Property ValueIconIndex() As Integer Implements IGUIParameter.ValueIconIndex
        Get
            Return MyBase.IconIndex
        End Get
    End Property

    Private ReadOnly Property ParameterIconIndex() As Integer Implements IGUIParameter.ParameterIconIndex
        Get
            Dim lintIconIndex As Integer
            ' Returns -1 when PARAMETER_ICON is absent or not readable as Int32.
            If (MyBase.GetPropertyValue("PARAMETER_ICON", TypeCode.Int32).GetValue(lintIconIndex)) Then
                Return lintIconIndex
            End If
            Return -1
        End Get
    End Property

    Private Shadows ReadOnly Property IsInvalidModified() As Boolean Implements IGUIParameter.IsInvalidModified
        Get
            Return MyBase.IsInvalidModified
        End Get
    End Property

    Private ReadOnly Property IsUpperCase() As Boolean Implements IGUIParameter.IsUpperCase
        Get
            Dim lRange As CProcessRange = Me.Range
            ' An empty range is never upper case. Otherwise every bound of every range must be a
            ' string inside A..Z.
            If (lRange.Count = 0) Then
                Return False
            End If
            Dim lMinValue As CProcessValue
            Dim lMaxValue As CProcessValue
            For lintIndex As Integer = 0 To Me.Range.Count - 1
                lMinValue = lRange.GetMin(lintIndex)
                lMaxValue = lRange.GetMax(lintIndex)
                If (lMinValue.DataType <> TypeCode.String OrElse lMaxValue.DataType <> TypeCode.String) Then
                    Return False
                End If
                If (Not m_UpperCase.IsBetween(lMinValue) OrElse Not m_UpperCase.IsBetween(lMaxValue)) Then
                    Return False
                End If
            Next
            Return True
        End Get
    End Property

    Private Shadows Property ProtectedByEdit() As Boolean Implements IGUIParameter.ProtectedByEdit
        Get
            Return MyBase.ProtectedByEdit
        End Get
        Set(ByVal value As Boolean)
            MyBase.ProtectedByEdit = value
        End Set
    End Property
#End Region

#End Region

End Class
