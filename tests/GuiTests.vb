Imports MIDETRA.DTM.DeviceDTM.Business
Imports MIDETRA.DTM.FDT.Runtime
Imports MIDETRA.DTM.GUI.Interface
Imports MIDETRA.DTM.GUI.Interface.Remoting

Public Class GuiTests

    ''' <summary>
    ''' Resolves a name under the test's output folder, the same folder TestFrame gives the DTM as
    ''' its application path by default, so the expected strings match the absolute paths the data
    ''' server builds for help files and images.
    ''' </summary>
    Private Shared Function Path(ByVal astrRelative As String) As String
        Return IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, astrRelative)
    End Function

    <Fact>
    Public Sub ARegisteredGuiHearsEventsAndChanges()
        Dim lFrame As New TestFrame()
        ' ActivateWithGui sends the document-activated event and registers Gui as a GuiObserver,
        ' which is what makes the registered count 1.
        lFrame.ActivateWithGui()
        Assert.Equal(1, lFrame.Server.RegisteredGuiCount)
        ' The same GUI object is also registered for group "10", so a change inside that group can
        ' reach it by two routes.
        Assert.True(lFrame.Mirror.RegisterGroup("10", "", lFrame.Gui, False))
        lFrame.Mirror.SetParameterValue(lFrame.Mirror.GetParameter("MAX_LEVEL"), 4, "15")
        ' Both sets use the same argument 4; the ordered list afterwards shows that each change
        ' reaches the GUI in the order it was made.
        lFrame.Mirror.SetParameterValue(lFrame.Mirror.GetParameter("DEVICE_TAG"), 4, "LT-2")
        ' The global update of the registration and the group both hear MAX_LEVEL, once.
        Assert.Equal({"MAX_LEVEL", "DEVICE_TAG"}, lFrame.Gui.ChangedParameters)
        Assert.True(lFrame.Mirror.DeregisterGroup("10", "", lFrame.Gui, False))
        ' Both registrations must be undone before the next set stays unheard; the count remains 2
        ' only if neither the group nor the global route still leads to Gui.
        Assert.True(lFrame.Server.DeregisterGuiObserver(MIDETRA.DTM.Model.DataModel.eControlingContext.GuiObserver, lFrame.Gui))
        lFrame.Mirror.SetParameterValue(lFrame.Mirror.GetParameter("MAX_LEVEL"), 4, "16")
        Assert.Equal(2, lFrame.Gui.ChangedParameters.Count)
        Assert.Equal(0, lFrame.Server.RegisteredGuiCount)
        ' A system container hears changes but is no GUI observer.
        Dim lContainer As New IGUIObserver("AX")
        ' Registering under SystemContainerOnly succeeds, yet the registered GUI count stays 0.
        Assert.True(lFrame.Server.RegisterGuiObserver(MIDETRA.DTM.Model.DataModel.eControlingContext.SystemContainerOnly, lContainer))
        lFrame.Mirror.SetParameterValue(lFrame.Mirror.GetParameter("MAX_LEVEL"), 4, "17")
        Assert.Equal({"MAX_LEVEL"}, lContainer.ChangedParameters)
        Assert.Equal(0, lFrame.Server.RegisteredGuiCount)
    End Sub

    <Fact>
    Public Sub TablesHelpMenuIconsAndVersionComeFromTheDataModel()
        Dim lFrame As New TestFrame()
        Dim lUnits As Hashtable = lFrame.Server.GetTableEntries("UNITS")
        Assert.Equal("Feet", lUnits("ft"))
        ' An unknown table name gives an empty Hashtable rather than Nothing, since Count is read
        ' on it without a check.
        Assert.Equal(0, lFrame.Server.GetTableEntries("NO_TABLE").Count)
        Assert.Equal("Profibus PA, profile 3.02", lFrame.Server.GetMainTableEntries()("ADDITIONAL_INFO_LINE"))
        ' GetTableEntriesByKeys takes only the listed keys, matched in the "Key" column, and still
        ' maps "ft" to "Feet".
        Assert.Equal("Feet", lFrame.Model.DtmDataServer.GetTableEntriesByKeys("UNITS", {"ft"}, "Key")("ft"))
        Dim lHelp As Hashtable = lFrame.Server.GetHelpMenuEntries()
        ' Each help entry is stored under its index as a string and holds a label plus an absolute
        ' path.
        Assert.Equal({"Operating manual", Path("Help/manual.txt")}, lHelp("0"))
        ' Only one entry survives because the release-notes file does not exist; it is dropped and
        ' traced as a warning that ends with its absolute path.
        Assert.Equal(1, lHelp.Count)
        Assert.Contains(lFrame.Messages, Function(m) m.StartsWith("ieWarning") AndAlso m.EndsWith("File " & Path("Help/release-notes.txt") & " does not exist."))
        Dim lData As CGUIApplicationData = CType(lFrame.Server.ApplicationData, CGUIApplicationData)
        ' Icon paths are resolved against the application folder; icon "2" is missing because its
        ' image file does not exist, which is traced as an error instead.
        Assert.Equal(Path("Images/device.svg"), lData.Icons("1"))
        Assert.False(lData.Icons.ContainsKey("2"))
        Assert.Contains("Error [Runtime] No image file for Images/alarm.svg in table ICONLIST.", lFrame.Messages)
        Assert.Equal("1.0.0", lFrame.Model.DtmDataServer.GetVersionEntry("Version"))
    End Sub

    <Fact>
    Public Sub IdentificationDataTakesExistingImagesAndHttpUrls()
        Dim lFrame As New TestFrame()
        Dim lData As CGUIIdentificationData = CType(lFrame.Server.IdentificationData, CGUIIdentificationData)
        Assert.Equal("PA Level Transmitter", lData.DeviceName)
        Assert.Equal("Imagined level transmitter", lData.DeviceDescriptor)
        Assert.Equal("Profibus PA, profile 3.02", lData.AdditionalInfoLine)
        ' The device image file exists, so it is kept as an absolute path and its URL stays empty.
        Assert.Equal(Path("Images/device.svg"), lData.DeviceImage)
        Assert.Equal("", lData.CompanyImage)
        ' The company image has no file, so CompanyImage is empty, but its http value is kept as
        ' the URL and the missing file is still traced.
        Assert.Equal("http://localhost/images/company.svg", lData.CompanyImageUrl)
        Assert.Equal("", lData.DeviceImageUrl)
        Assert.Contains("Error [Runtime] No image file for COMPANY_IMAGE in table Maintable.", lFrame.Messages)
    End Sub

    <Fact>
    Public Sub TheGroupTreeIsWalkedWithEachChildOption()
        Dim lFrame As New TestFrame()
        ' An empty function id yields the root group of the navigation tree.
        Dim lRoot As IGUINavigationNode = lFrame.Mirror.GetRootGroupOfFunction("")
        Assert.Equal("Level transmitter", lRoot.Text)
        Assert.Equal(1, lRoot.ChildNodeCount)
        Dim lMeasurement As IGUINavigationNode = lRoot.Child(0)
        ' The tree is root, then measurement as the root's single child, then diagnosis ("11") as
        ' the measurement group's first child.
        Dim lDiagnosis As IGUINavigationNode = lMeasurement.Child(0)
        Assert.Equal("11", lDiagnosis.Key)
        ' Assert.Same shows that a function lookup returns the very node in the tree; an unknown
        ' function ("99") falls back to the root.
        Assert.Same(lMeasurement, lFrame.Mirror.GetRootGroupOfFunction("10"))
        Assert.Same(lRoot, lFrame.Mirror.GetRootGroupOfFunction("99"))
        ' The diagnosis group is readable with 4 but writeable only with 5, and is locked with 4.
        Assert.True(lDiagnosis.IsReadable(4, NodeChildOption.NCN))
        Assert.False(lDiagnosis.IsWriteable(4, NodeChildOption.NCN))
        Assert.True(lDiagnosis.IsWriteable(5, NodeChildOption.NCN))
        Assert.True(lDiagnosis.IsLocked(4))
        ' The group and the argument stay the same and only the child option differs, yet the
        ' result flips; the child here is diagnosis, which is not writeable with 4.
        Assert.False(lMeasurement.IsWriteable(4, NodeChildOption.NCN_ANY))
        Assert.True(lMeasurement.IsWriteable(4, NodeChildOption.NCN))
        ' With 5 the whole tree under the root is writeable with NCN_ALL, in line with diagnosis
        ' being writeable with 5.
        Assert.True(lRoot.IsWriteable(5, NodeChildOption.NCN_ALL))
        Assert.True(lRoot.HasEditableParameters(4, NodeChildOption.NCN))
        Assert.False(lMeasurement.HasEditableParameters(4, NodeChildOption.NCN_ANY))
        Assert.True(lMeasurement.IsPrintable(4, NodeChildOption.NCN_ALL))
        ' Tooltip and help context are looked up by parameter name from a group node, here the
        ' root.
        Assert.Equal("Tag of the measuring point", lRoot.ToolTipText("DEVICE_TAG"))
        Assert.Equal("H_TAG", lRoot.HelpContext("DEVICE_TAG"))
        Assert.Equal("10", lMeasurement.GetParameterPersistentValue("MAX_LEVEL"))
        ' GetNodeItems lives on CDtmGroup, so the node is cast; items come in display order:
        ' parameter, separator, parameter, parameter.
        Dim lItems As List(Of IGUINodeItem) = CType(lMeasurement, CDtmGroup).GetNodeItems().Cast(Of IGUINodeItem)().ToList()
        Assert.Equal({True, False, True, True}, lItems.Select(Function(i) i.IsParameter))
        ' The non-parameter item carries the separator, whose label is "Limits".
        Assert.Equal("Limits", lItems(1).GetSeparator.Label)
        Assert.True(lItems(2).IsEditable(4))
        ' The first item of diagnosis is not editable with 4, matching its group being read-only
        ' with that argument.
        Assert.False(CType(CType(lDiagnosis, CDtmGroup).GetNodeItems()(0), IGUINodeItem).IsEditable(4))
    End Sub

    <Fact>
    Public Sub ParameterDetailsForTheGui()
        Dim lMirror As IGUIMirror = New TestFrame().Mirror
        Dim lMax As IGUIParameter = lMirror.GetParameter("MAX_LEVEL")
        ' MAX_LEVEL reports a single range, while RangeMinValues holds two entries, "0" and
        ' Nothing.
        Assert.Equal(ParameterStyle.EditBox, lMax.Style)
        Assert.True(lMax.IsNumeric)
        Assert.Equal(1, lMax.RangeCount)
        Assert.Equal({"0", Nothing}, lMax.RangeMinValues)
        Assert.Equal("20", lMax.RangeMaxValueAbsolute)
        Assert.Equal("m", lMax.Unit)
        Assert.Equal("Max", lMax.ShortName)
        ' "25" lies above the absolute maximum "20"; the overload without an argument checks the
        ' current value, "10", which is inside the range.
        Assert.True(lMax.IsOutOfRange("25"))
        Assert.False(lMax.IsOutOfRange())
        Assert.Equal(ParameterStyle.ComboBox, lMirror.GetParameter("UNIT_MODE").Style)
        ' The combo box choices come as one pipe-separated string.
        Assert.Equal("Metre|Feet", lMirror.GetParameter("UNIT_MODE").ValueList)
        Assert.Equal(ParameterStyle.CheckBox, lMirror.GetParameter("ALARMS").Style)
        Assert.Equal(32, lMirror.GetParameter("DEVICE_TAG").TextLength)
        Assert.Equal("Measured level", lMirror.GetParameter("LEVEL").Help)
        Assert.Equal(ParameterState.Valid, lMax.State)
        Dim lLevel As IGUIParameter = lMirror.GetParameter("LEVEL")
        ' ValueFromString accepts "NaN" and "INF"; the GUI view returns the text, while the
        ' IRTParameter view of the same object holds a Single.
        lLevel.ValueFromString("NaN")
        Assert.Equal("NaN", lLevel.Value)
        lLevel.ValueFromString("INF")
        Assert.Equal("INF", lLevel.Value)
        Assert.True(Single.IsPositiveInfinity(CSng(CType(lLevel, IRTParameter).Value)))
    End Sub

    <Fact>
    Public Sub ASetValueModifiesItsGroupAndAnUnchangedValueIsNotSet()
        Dim lMirror As IGUIMirror = New TestFrame().Mirror
        Dim lMax As IGUIParameter = lMirror.GetParameter("MAX_LEVEL")
        Dim lGroup As IGUINavigationNode = lMirror.GetGroup("10")
        ' UpdateNodeState recomputes the group's state from its parameters; before any set, it is
        ' NOT_MODIFIED.
        Assert.Equal(ParameterState.NOT_MODIFIED, lGroup.UpdateNodeState())
        Assert.True(lMirror.SetParameterValue(lMax, 4, "15"))
        ' Setting the same text again returns False, which shows that an unchanged value is not
        ' set a second time.
        Assert.False(lMirror.SetParameterValue(lMax, 4, "15"))
        Assert.Equal(ParameterState.Modified, lMax.State)
        Assert.Equal(ParameterState.MODIFIED, lGroup.UpdateNodeState())
        Assert.True(lGroup.IsValidModified(False, 4))
    End Sub

    <Fact>
    Public Sub ARestoredRecordingBringsTheOldValueBack()
        Dim lMirror As IGUIMirror = New TestFrame().Mirror
        Dim lMax As IGUIParameter = lMirror.GetParameter("MAX_LEVEL")
        ' The recording must start before the set; restoring it brings back both the value "10"
        ' and the Valid state.
        lMirror.StartRecording("GUI1.10")
        lMirror.SetParameterValue(lMax, 4, "15")
        lMirror.RestoreRecorded("GUI1.10")
        Assert.Equal("10", lMax.Value)
        Assert.Equal(ParameterState.Valid, lMax.State)
        ' A stopped recording (here with its child groups, "*") can no longer be restored.
        lMirror.StartRecording("GUI1.11")
        lMirror.SetParameterValue(lMax, 4, "16")
        lMirror.StopRecording("GUI1.10*", True, False)
        lMirror.RestoreRecorded("GUI1.11")
        Assert.Equal("16", lMax.Value)
        ' A recording is keyed per parameter as well as per group.
        lMirror.StartRecording("GUI1.10.MAX_LEVEL")
        lMirror.SetParameterValue(lMax, 4, "17")
        ' This key has no "*", yet the recording "GUI1.10.MAX_LEVEL" below it is stopped too when
        ' the last argument is True, so the value 17 stays.
        lMirror.StopRecording("GUI1.10", True, True)
        lMirror.RestoreRecorded("GUI1.10.MAX_LEVEL")
        Assert.Equal("17", lMax.Value)
    End Sub

    <Fact>
    Public Sub GlobalValidationMarksOutOfRangeValues()
        Dim lFrame As New TestFrame()
        Dim lMax As IGUIParameter = lFrame.Mirror.GetParameter("MAX_LEVEL")
        ' The set accepts a value above the maximum of 20 and only marks it Modified; it becomes
        ' Invalid only through DoGlobalValidate, and that marking spreads to group "10".
        lFrame.Mirror.SetParameterValue(lMax, 4, "25")
        Assert.Equal(ParameterState.Modified, lMax.State)
        lFrame.Mirror.DoGlobalValidate()
        Assert.Equal(ParameterState.Invalid, lMax.State)
        Assert.True(lMax.IsInvalidModified)
        Assert.True(lFrame.Mirror.GetGroup("10").IsInvalidModified(False, 4))
    End Sub

    <Fact>
    Public Sub DataStateAndDataSourceFollowTheLoadedData()
        Dim lFrame As New TestFrame()
        lFrame.ActivateWithGui()
        ' Before a communication is attached and anything is read, the data does not come from the
        ' device and the state is LocalBusIdle.
        Assert.False(lFrame.Server.IsDeviceDataSource())
        Assert.Equal(DataSourceStates.LocalBusIdle, lFrame.Server.DataState.DataSourceState)
        lFrame.Attach()
        lFrame.Device.Value("TB.LEVEL") = "1"
        lFrame.Device.Value("TB.MAX_LEVEL") = "2"
        lFrame.Device.Value("TB.UNIT_MODE") = "0"
        ' Reading group "10" from the device makes the device the data source and raises exactly
        ' one dirty-state event.
        lFrame.Mirror.ReadGroupParameter("GUI1", "10", "", False)
        Assert.True(lFrame.Server.IsDeviceDataSource())
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.aeDeviceDirtyState))
        ' Loading even an empty bag counts as a loaded instance data set; afterwards the device is
        ' no longer the data source and the set is Reparameterized.
        lFrame.Persist.ReadFromPropBag(New CRTPropertyBag)
        Assert.Single(lFrame.EventsOf(IGUIObserver.GuiManEventType.aeInstanceDataSetLoaded))
        Assert.Equal(DataSourceStates.DeviceAndLocalBusModification, lFrame.Server.DataState.DataSourceState)
        Assert.False(lFrame.Server.IsDeviceDataSource())
        Assert.Equal(InstanceDataSetStates.Reparameterized, lFrame.Server.DataState.InstanceDataSetState)
        Assert.True(lFrame.Server.DataState.LockData())
        ' The foreign lock is set on the context's data state, not through the GUI server.
        lFrame.Context.DtmDataState.SetForeignLock(True)
        Assert.True(lFrame.Server.DataState.IsForeignLocked)
        Assert.Equal(DataSourceStates.DeviceAndExternalBusModification, lFrame.Server.DataState.DataSourceState)
        ' After the foreign lock, unlocking still succeeds, but the local lock cannot be taken
        ' again.
        Assert.True(lFrame.Server.DataState.UnlockData())
        Assert.False(lFrame.Server.DataState.LockData())
    End Sub

    <Fact>
    Public Sub CommunicatorFunctionCallsAndFrameRequests()
        Dim lFrame As New TestFrame()
        ' Before Attach, IsFdtCommunication is False; the attached channel turns it True.
        Assert.False(lFrame.Server.Communicator.IsFdtCommunication)
        lFrame.Attach()
        Assert.True(lFrame.Server.Communicator.IsFdtCommunication)
        ' With no connection made, the Boolean argument chooses between Disconnected and
        ' AbortedDisconnected.
        Assert.Equal(ConnectionStates.Disconnected, lFrame.Server.Communicator.CommState(False))
        Assert.Equal(ConnectionStates.AbortedDisconnected, lFrame.Server.Communicator.CommState(True))
        Assert.Equal(CommunicationInProgressStates.CommunicationNotInProgress, lFrame.Server.Communicator.CommunicationInProgressState)
        ' A function call with applicationId GlobalChannel is online; without that attribute it is
        ' not.
        Dim lCall As IGUIFunctionCall = lFrame.Server.GetFunctionCall("<FunctionCall functionId=""10"" applicationId=""GlobalChannel""/>")
        Assert.Equal(10, lCall.FunctionId)
        Assert.True(lCall.IsOnline)
        Assert.False(lFrame.Server.GetFunctionCall("<FunctionCall functionId=""10""/>").IsOnline)

        ' An invalid value has to exist (set, then validated) before SetDataSetModified marks the
        ' data set Invalid and the persist state Dirty.
        lFrame.Mirror.SetParameterValue(lFrame.Mirror.GetParameter("MAX_LEVEL"), 4, "25")
        lFrame.Mirror.DoGlobalValidate()
        Assert.True(lFrame.Server.SetDataSetModified("10"))
        Assert.Equal(CRTDtmDataState.RTDtmDataSetState.dssInvalid, lFrame.Context.DtmDataState.DataSetState)
        Assert.Equal(IRTPersist.RTDataPersistState.tdsDirty, lFrame.Context.DtmDataState.DataPersistState)
        Assert.True(lFrame.Server.DoSaveRequest())
        Assert.True(lFrame.Server.OnTerminateGUI(False, "GUI1"))
        Assert.True(lFrame.Server.CloseActiveXControlRequest("GUI1"))
        ' The save request carries "LT-101", the tag the frame passed to the context.
        Assert.Equal({"LT-101"}, lFrame.Container.SaveRequests)
        Assert.Equal({"GUI1"}, lFrame.Container.ClosedApplications)
        Assert.Equal({"GUI1"}, lFrame.Container.ClosedActiveXControls)
        ' GetDictionaryTexts answers in the order of the keys asked for and gives "" for a key
        ' with no entry ("Inch").
        Assert.Equal({"Unit", ""}, lFrame.Server.GetDictionaryTexts("", {"UnitMode", "Inch"}))
        Assert.Equal("Unit", lFrame.Server.GetLanguageText("UnitMode"))
    End Sub

End Class
