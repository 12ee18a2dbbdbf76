Imports FdtFrame
Imports MIDETRA.DTM.FDT.Runtime

''' <summary>Plays the frame: creates the DTM, lets it build its data model and asks it for data.</summary>
Module Program
    ''' <summary>
    ''' One protocol id is passed both to the device info of the context and to the init data of the
    ''' data model.
    ''' </summary>
    Public Const PROFIBUS_PA As String = "036D1499-387B-11D4-86E1-00E0987270B9"

    Sub Main()
        Dim lAppPath As String = AppDomain.CurrentDomain.BaseDirectory
        Dim lContext As New CDtmContext(lAppPath, New CRTDeviceInfo("PA Level Transmitter", "Imagined Profibus PA level transmitter", PROFIBUS_PA), _
                                        New CFdtContainer, "LT-101", 1033)
        Dim lDtm As New CExampleDtm(lContext, lAppPath)
        ' The DTM is created first; only then is the context's data model filled, through its
        ' IRTPersist interface, and read back for output.
        Console.WriteLine("Create: {0}", lDtm.Create())
        CType(lContext.DataModel, IRTPersist).CreateDataModel(New CRTDtmInit("0x0042", "0x7A01", "PA", "1.0", PROFIBUS_PA))

        Dim lModel As IRTDataModel = lContext.DataModel
        Console.WriteLine("Parameters:")
        Dim lList As IRTParameterList = lModel.GetParameterList(Nothing)
        ' The list is walked with First and NextOf until Nothing comes back, so an empty list
        ' prints no rows.
        Dim lParameter As IRTParameter = lList.First()
        While lParameter IsNot Nothing
            ' Name and label are padded to 22 characters, left-aligned, so the values line up.
            Console.WriteLine("  {0,-22} {1,-22} = {2}", lParameter.FullName, lParameter.Label, lParameter.Value)
            lParameter = lList.NextOf(lParameter)
        End While

        Dim lAddress As IRTDataModel.RTDeviceDataKey = IRTDataModel.RTDeviceDataKey.DeviceAddress
        Dim lTag As IRTDataModel.RTDeviceDataKey = IRTDataModel.RTDeviceDataKey.DeviceTag
        Console.WriteLine("Device address {0}, tag {1}", lModel.DeviceData(lAddress), lModel.DeviceData(lTag))
        ' Both keys are written and then read back, showing whether the model kept the new address
        ' and tag.
        lModel.DeviceData(lAddress) = 12
        lModel.DeviceData(lTag) = "LT-101"
        Console.WriteLine("Set to address {0}, tag {1}", lModel.DeviceData(lAddress), lModel.DeviceData(lTag))

        ' Enum.GetValues covers every key of RTDtmPropertyKey, so each DTM property is printed
        ' once.
        For Each lKey As IRTDataModel.RTDtmPropertyKey In [Enum].GetValues(GetType(IRTDataModel.RTDtmPropertyKey))
            Console.WriteLine("DTM {0}: {1}", lKey, lModel.DtmProperty(lKey))
        Next
    End Sub
End Module
