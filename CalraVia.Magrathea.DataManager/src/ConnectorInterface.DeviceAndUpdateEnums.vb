' Defines the result codes returned by the connector's device, bus, room, system and other update
' operations, plus two private step sequences for export and import. In every public enum zero
' means success, small negatives name failures and -100 means busy, leaving room for new codes in
' between. Codes -1 to -3 and -5 keep the same names throughout, but -4 and -6 change meaning from
' enum to enum, so a raw integer must be read against its own enum type. Some enums add NoError as
' a second name for 0.
Partial Public Class ConnectorInterface


#Region "Enum"

    Public Enum enRetriveNewDevice
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enDataInputError = -4
        enProjectNotinitialise = -5
        enConfigModeNotCompatible = -6
        enID_RT_SYSTEMnotValid = -7
        enKeyObjectMissing = -8
        enBusy = -100
        ''' <summary>
        ''' Because NoError and enNoError share the value 0, converting 0 back to a name, such as
        ''' with ToString, may give either one.
        ''' </summary>
        NoError = enNoError
    End Enum

	Public Enum enRetriveUpdateDevice
		enNoError = 0
		enGenericError = -1
		enNodata = -2
		enLibNotInit = -3
		enDataInputError = -4
		enProjectNotinitialise = -5
        ''' <summary>
        ''' Here -6 is enConfigModeNotvalid, while the new-device enum uses -6 for
        ''' enConfigModeNotCompatible.
        ''' </summary>
        enConfigModeNotvalid = -6
		enBusy = -100
	    NoError = enNoError
	End Enum

    Public Enum enRetriveMoveDeviceToBus
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enDataInputError = -4
        enProjectNotinitialise = -5
        enSystemNotValid = -6
        enTransactionError = -7
        enSourceSystemNotFound = -8
        enNewSystemNotCreate = -9
        enDestinationSystemNotValid = -10
        enBusy = -100
    End Enum

    Public Enum enUpdateAux
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        ''' <summary>
        ''' Here -4 reports a failure during the update, where the device enums use -4 for bad
        ''' input.
        ''' </summary>
        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        enBusy = -100
    End Enum

    Public Enum enUpdateBus
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        enBusy = -100
        NoError = enNoError
    End Enum
    Public Enum enUpdateBusInterfaceAddress
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        enBusy = -100
    End Enum

    Public Enum enUpdateCollection
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        enBusy = -100
    End Enum

    Public Enum enUpdateGroup
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enDataInputError = -4
        enProjectNotinitialise = -5
        ''' <summary>
        ''' enUpdateGroup keeps -4 for bad input, so its update failure moves to -6.
        ''' </summary>
        enErrorDuringUpdate = -6
        enBusy = -100
    End Enum

    Public Enum enUpdateInterface
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enDataInputError = -4
        enProjectNotinitialise = -5
        enKeyObjectNotValid = -6
        enBusConnectionNotValid = -7
        enBusy = -100
        NoError = enNoError
    End Enum

    Public Enum enUpdateKeyObject
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3
        enDataInputError = -4
        enProjectNotinitialise = -5
        enErrorDuringUpdate = -6
        enBusy = -100
        NoError = enNoError
    End Enum
    Public Enum enUpdateBox
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3

        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        enBusy = -100
    End Enum

    Public Enum enUpdateRoom
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3

        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        ''' <summary>
        ''' -6 exists only for rooms, so code that maps room results must handle it besides the
        ''' shared codes.
        ''' </summary>
        enRoomFixed = -6
        enBusy = -100
        NoError = enNoError
    End Enum

    Public Enum enUpdateSystem
        enNoError = 0
        enGenericError = -1
        enNodata = -2
        enLibNotInit = -3

        enErrorDuringUpdate = -4
        enProjectNotinitialise = -5
        enBusy = -100
        NoError = enNoError
    End Enum

    Public Enum enSlotEnabling
        enNoError = 0
        enGenericError = -1
        enNoData = -2
        enLibNotInit = -3

        ''' <summary>
        ''' Slot enabling uses -4 for database data and -6 and -7 for the system and family ID
        ''' checks.
        ''' </summary>
        enDbDataError = -4
        enProjectNotinitialise = -5
        enIdSystemError = -6
        enIdFamilyError = -7

        enBusy = -100
    End Enum

#End Region

    ''' <summary>
    ''' Values after StateInit = 1 are implicit, so position decides each number: PresetFolder is 2,
    ''' DeviceL3 13, DeviceL2 24 and Finish 26, and inserting a member renumbers every step after
    ''' it.
    ''' </summary>
    Private Enum enStepExport
        StateInit = 1
        PresetFolder
        ImportL3
        GeneralDataL3
        XMLDataL3
        RoomsL3
        BusL3
        SystemL3
        CollectionL3
        KeyObjectL3
        KeyObjectConfL3
        BoxesL3
        DeviceL3
        ImportL2
        GeneralDataL2
        XMLDataL2
        RoomsL2
        BusL2
        SystemL2
        CollectionL2
        KeyObjectL2
        KeyObjectConfL2
        BoxesL2
        DeviceL2
        PackMHZ
        Finish
    End Enum

    ''' <summary>
    ''' Also starts at 1 with implicit values: the L3 block runs from ImportL3 3 to UpdateDeviceL3
    ''' 13, the L2 block from GeneralDataL2 14 to UpdateDeviceL2 23 with no ImportL2 step, and
    ''' Finish is 24.
    ''' </summary>
    Private Enum enStepImport
        StateInit = 1
        UnPackMHZ
        ImportL3
        GeneralDataL3
        XMLDataL3
        RoomsL3
        BoxesL3
        PlantStructL3
        DeviceL3
        KeyObJectL3
        KeyObJectConfL3
        KeyObJectAlignL3
        UpdateDeviceL3
        GeneralDataL2
        XMLDataL2
        RoomsL2
        BoxesL2
        PlantStructL2
        DeviceL2
        KeyObJectL2
        KeyObJectConfL2
        KeyObJectAlignL2
        UpdateDeviceL2
        Finish
    End Enum

End Class
