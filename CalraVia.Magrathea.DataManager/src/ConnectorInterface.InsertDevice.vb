' Inserts one catalogue device, with its key objects, into the current project and reports the
' outcome as an enRetriveNewDevice code. ACTInsertDevice first resolves the device's bus, taking
' it from a given system, from a matching project bus, or by creating a new bus. It then builds
' key objects from the catalogue defaults and resolves a system for each one, creating a system
' when none fits. In smart install modes it presets addressing configurations. Last, inside one
' project transaction on lcSqlConnector, it inserts the device, finds a collection and position
' for each key object, inserts them, and commits, rolling back on any failure.
Imports CalraVia.Magrathea.DataManager.ConnectorInterface
Imports CyneVex
Imports BtLogger
Imports SqlConnector
Imports FWBL
Partial Public Class ConnectorInterface

#Region "Action"
#If False Then ' a repeat: the build takes the enum of ConnectorInterface.DeviceAndUpdateEnums.vb
    Private Enum enRetriveNewDevice
        enNoError
        enGenericError
        enDataInputError
        enKeyObjectMissing
        enID_RT_SYSTEMnotValid
    End Enum
#End If

    ''' <summary>
    ''' BTDevice must be a CatalogueBTDevice at run time, because the method casts it that way
    ''' throughout; any other type throws and returns enGenericError. ID_RT_DEVICE and
    ''' ForcedID_RT_DEVICE go only to lcSqlConnector.InsertNewDevice. Results: enNoError after the
    ''' final commit, enID_RT_SYSTEMnotValid for a given system that is unknown or unsupported,
    ''' enKeyObjectMissing when no key objects result, enGenericError for exceptions, and
    ''' enDataInputError for every other failure. The bus and system creation steps commit on their
    ''' own, so they stay even when the device insert later fails.
    ''' </summary>
    Private Function ACTInsertDevice(ByVal BTDevice As CyneVex.BTDevice, ByRef ID_RT_DEVICE As Integer, Optional ByVal ForcedID_RT_DEVICE As Boolean = False) As enRetriveNewDevice
        Dim lcenum As enRetriveNewDevice
        Try
            Ins2Log("ACTInsertDevice", "========= Start procedure =========")
            Dim myDateTimeNow As Date = Now
            Dim I_Query As Integer
            Dim ID_SYSTEM_MAIN As Integer = 0
            Dim lcCatalogueBTBus As Integer
            Dim lcIDRT_Bus As Integer = 0
            Dim lcListBusTCP As New List(Of CyneVex.BTBus)
            Dim lcListSystem As New List(Of CyneVex.BTSystem)
            Dim lcCatalogueBTBusses As New List(Of CyneVex.CatalogueBTBus)
            Dim lcListCatalogueBTSystem As New List(Of CyneVex.CatalogueBTSystem)
            Dim lcQuerySystem As New CyneVex.CatalogueBTSystem
            Dim lcCBTKObj As New CyneVex.CatalogueKeyObject
            Dim lcIDRT_System As Integer = 0
            Dim lcInputID_RT_System As Integer
            Dim BTKeyObject As CyneVex.KeyObject
            Dim myCatalogueBTBus As CyneVex.CatalogueBTBus
            Dim lcResult As Integer
            Dim lcenListSystem As enListSystem
            Dim lcenResultInsertNewDevice As SqlConnector.enResultInsertNewDevice
            Dim lcenResultRetriveKeyobjectCatalogueDetail As enRetriveKeyobjectCatalogueDetail
            Dim lcenRetriveListBussesByDevice As enRetriveListBussesByDevice
            Dim lcenListBus As enListBus
            Dim lcenResultListSystemsByKeyo As enRetriveListSystemsByKeyo
            Dim lcenReadSystem As enReadSystem
            Dim lcenResultMakePresetConfig As enMakePresetConfig
            Dim lcenResultInsertNewKeyObject As SqlConnector.enResultInsertNewKeyObject
            Dim lcIDRT_ObjInStruct As Integer
            Dim maxItem As Integer

            ' A device that already names its system takes its bus from the cached installation,
            ' which is the bus that contains that system. lcInputID_RT_System keeps its default of
            ' 0 otherwise, and every input-system check below is then skipped.
            If BTDevice.ID_RT_System > 0 Then
                lcInputID_RT_System = BTDevice.ID_RT_System
                Dim myTCPquerySystem = From myBus In lcCacheBTInstallation.GetBTBuss() From mySystem In myBus.BTSystems() _
                                       Where mySystem.ID_RT_System = lcInputID_RT_System _
                                       Select myQuerySystem = mySystem, myQueryBus = myBus

                ' Count runs the query over every cached bus and system; a system found in none of
                ' them is rejected before anything is read or written.
                If myTCPquerySystem.Count = 0 Then
                    lcenum = enRetriveNewDevice.enID_RT_SYSTEMnotValid
                    Return lcenum
                End If
                ' Only the first bus-system pair is used. lcCatalogueBTBus is set here by casting
                ' the cached bus, and it feeds the later ValidateSystembyBus and
                ' GetCollection4KeyObject calls.
                For Each myQuerySystem In myTCPquerySystem
                    lcIDRT_Bus = myQuerySystem.myQueryBus.ID_RT_Bus
                    lcCatalogueBTBus = CType(myQuerySystem.myQueryBus, CyneVex.CatalogueBTBus).Id_Bus
                    BTDevice.ID_RT_Bus = lcIDRT_Bus
                    BTDevice.Bus = myQuerySystem.myQueryBus.Name
                    BTDevice.System = myQuerySystem.myQuerySystem.Name
                    Exit For
                Next
            End If
            ' Each default key object of the catalogue device becomes a KeyObject. Its catalogue
            ' detail is looked up by name and device id and copied into a new KeyObject, and a
            ' clone of that gets the default's slot, conversion rule, description and the default
            ' room. The first lookup or copy that fails aborts with enDataInputError before any
            ' database write.
            For Each dObject As CyneVex.DefaultKeyObject In CType(BTDevice, CyneVex.CatalogueBTDevice).DefaultKeyobjects
                lcCBTKObj = New CyneVex.CatalogueKeyObject
                lcenResultRetriveKeyobjectCatalogueDetail = ACTRetriveKeyobjectCatalogueDetail(dObject.Name, CType(BTDevice, CyneVex.CatalogueBTDevice).ID_Device, lcCBTKObj)
                If lcenResultRetriveKeyobjectCatalogueDetail <> enRetriveKeyobjectCatalogueDetail.enNoError Then
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                End If
                BTKeyObject = New CyneVex.KeyObject
                lcResult = lcCBTKObj.CopyTo(BTKeyObject)
                If lcResult = False Then
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                End If
                ' The clone, not BTKeyObject, is edited and added, so BTKeyObject can be reused on
                ' the next pass.
                Dim lcNewKeyObject As CyneVex.KeyObject = CType(CloneObject(BTKeyObject), CyneVex.KeyObject)
                lcNewKeyObject.Slot = dObject.Slot
                lcNewKeyObject.id_conv_rule = dObject.id_conv_rule
                lcNewKeyObject.User_Descr = dObject.Desc
                lcNewKeyObject.ID_RT_Room = lcDefaultID_RT_ROOM
                BTDevice.AddKeyObjects(lcNewKeyObject)
            Next
            ' Zero here means the catalogue gave no default key objects and the device brought
            ' none of its own.
            If BTDevice.GetKeyObjects.Count = 0 Then
                lcenum = enRetriveNewDevice.enKeyObjectMissing
                Return lcenum
            End If
            ' The bus comes from the catalogue busses the device supports that already exist in
            ' the project. lcCatalogueBTBus becomes the matched catalogue bus, or the first in the
            ' list when none is in the project. That value is what system validation and
            ' collection lookup use below.
            If BTDevice.ID_RT_Bus = 0 Then
                Ins2Log("ACTInsertDevice", "Read busses for device:" & CType(BTDevice, CyneVex.CatalogueBTDevice).ID_Device)
                'ACTListBussesByDevice returns the crossed busses
                lcenRetriveListBussesByDevice = ACTListBussesByDevice(CType(BTDevice, CyneVex.CatalogueBTDevice).ID_Device, lcCatalogueBTBusses)
                If lcenRetriveListBussesByDevice <> enRetriveListBussesByDevice.enNoError Then
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                End If
                Ins2Log("ACTInsertDevice", "Read project busses")
                'ACTListBus returns the projected busses
                lcenListBus = ACTListBus(lcProjectGuid, lcListBusTCP, False)
                If lcenListBus <> enListBus.enNoError Then
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                End If
                'get from cross result one bus and use to check which is found in project busses
                Ins2Log("ACTInsertDevice", "Find ID_RT_BUS")
                ' Worked case: the device supports catalogue busses 5 then 7, and the project has
                ' only a bus with Id_Bus 7. The first pass sets lcCatalogueBTBus to 5 and finds no
                ' project bus. The second finds one, so it sets ID_RT_Bus, sets lcCatalogueBTBus
                ' to 7, and stops. With no project match, lcCatalogueBTBus stays 5.
                lcCatalogueBTBus = 0
                For Each myCatalogueBTBus In lcCatalogueBTBusses
                    If lcCatalogueBTBus = 0 Then
                        lcCatalogueBTBus = myCatalogueBTBus.Id_Bus
                    End If
                    ' When several project busses share the catalogue bus, the first one in
                    ' lcListBusTCP is used.
                    Dim myresBus = From bs In lcListBusTCP Where bs.Id_Bus = myCatalogueBTBus.Id_Bus Select bs
                    If myresBus.Count > 0 Then
                        For Each bs In myresBus
                            BTDevice.ID_RT_Bus = bs.ID_RT_Bus
                            lcCatalogueBTBus = myCatalogueBTBus.Id_Bus
                            BTDevice.Bus = bs.Name
                            Exit For
                        Next
                    End If
                    'if I'm found a ID_RT_bus exit the cycle
                    If BTDevice.ID_RT_Bus <> 0 Then Exit For
                Next
                'if I cannot find any bus in project busses, but I have a Catalogue BUS, I have to create a BUS.
                If BTDevice.ID_RT_Bus = 0 And lcCatalogueBTBus > 0 Then
                    ' The new bus is created and committed in its own transaction. ACTNewBus
                    ' returns the new id through lcIDRT_Bus, and ACTReadBus is called only to get
                    ' the bus name for the device.
                    If lcSqlConnector.BeginTransaction4Project() = False Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    Dim lcenum_busEnum As enNewBus = Me.ACTNewBus(lcCatalogueBTBus, "", lcIDRT_Bus)
                    If lcenum_busEnum <> enNewBus.enNoError Then
                        lcSqlConnector.RollbackTransaction4Project()
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    Dim lcBTBus As New BTBus
                    Dim lcenReadBus As enReadBus = Me.ACTReadBus(lcIDRT_Bus, lcBTBus)
                    If lcenReadBus <> enReadBus.enNoError Then
                        lcSqlConnector.RollbackTransaction4Project()
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    If lcSqlConnector.CommitTransaction4Project() = False Then
                        ' A failed commit rolls back only if the connector still reports an open
                        ' transaction.
                        If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    BTDevice.ID_RT_Bus = lcIDRT_Bus
                    BTDevice.Bus = lcBTBus.Name
                ElseIf BTDevice.ID_RT_Bus = 0 Then
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                Else
                    lcIDRT_Bus = BTDevice.ID_RT_Bus
                End If
            Else
                lcIDRT_Bus = BTDevice.ID_RT_Bus
            End If
            ' This is the final guard before systems are resolved: every later step reads
            ' BTDevice.ID_RT_Bus.
            If BTDevice.ID_RT_Bus = 0 Then
                lcenum = enRetriveNewDevice.enDataInputError
                Return lcenum
            End If

            ' Each device configuration gets its catalogue default. For ENUM types the default is
            ' applied only when it matches an allowed value, compared as strings; otherwise
            ' ConfValue is left as it was. Every other type copies DefaultValue without checking
            ' it. The type name is upper-cased, so its case does not matter.
            For Each myConf As CyneVex.BTConf In CType(CType(BTDevice, CyneVex.CatalogueBTDevice).GetBTConfs, System.Collections.ObjectModel.Collection(Of CyneVex.BTConf))
                Select Case CType(myConf, CyneVex.CatalogueBTConf).DataType.ToString.ToUpper
                    Case "ENUM"
                        Dim myBTConfValues As CalraVia.Core.Asynch.SafeObservableCollection(Of CyneVex.BTConfValue) = CType(myConf, CyneVex.CatalogueBTConf).GetBTConfValues
                        Dim myQueryBTConfValues = From myBTConfValue In myBTConfValues Where CStr(myBTConfValue.ConfValue) = CStr(CType(myConf, CyneVex.CatalogueBTConf).DefaultValue) Select myBTConfValue
                        If myQueryBTConfValues.Count > 0 Then
                            Dim myBTConfValue As CyneVex.BTConfValue
                            For Each myBTConfValue In myQueryBTConfValues
                                myConf.ConfValue = myBTConfValue.ConfValue
                                Exit For
                            Next
                        End If
                    Case Else
                        myConf.ConfValue = CType(myConf, CyneVex.CatalogueBTConf).DefaultValue
                End Select
            Next

            Ins2Log("ACTInsertDevice", "Read project systems")

            'ACTListSystem reads the systems for specific bus given in input
            lcenListSystem = ACTListSystem(BTDevice.ID_RT_Bus, lcListSystem)
            If lcenListSystem <> enListSystem.enNoError Then
                lcenum = enRetriveNewDevice.enDataInputError
                Return lcenum
            End If
            'check if the input keyobject has a valid system. 
            'Check must be done in  relation with the BUs
            If lcInputID_RT_System > 0 Then
                Dim lcID_System As Integer
                'check if ID_RT_SYSTEM is the same in bus
                Dim myres = From bs In lcListSystem Where bs.ID_RT_System = lcInputID_RT_System Select bs
                If myres.Count > 0 Then
                    For Each bs In myres
                        lcID_System = CType(bs, CyneVex.CatalogueBTSystem).ID_System
                        Exit For
                    Next
                End If
                ' One key object is enough: its key object must appear in
                ' lcDT_AS_KEY_OBJECT_SYSTEM_BUS with the catalogue system of the input system, which
                ' the cache holds on the device's bus. With no such key object the device is rejected.
                ' A DBNull in those columns makes CInt throw.
                Dim myvalidFind As Boolean = False
                For Each BTKeyObject In BTDevice.GetKeyObjects
                    Dim myresMod = From bsKSysBus In lcDT_AS_KEY_OBJECT_SYSTEM_BUS.AsEnumerable _
                    Where CStr(BTKeyObject.Name) = CStr(bsKSysBus("KEY_OBJECT")) And lcID_System = CInt(bsKSysBus("ID_SYSTEM")) And lcCacheBTInstallation.ExistRTBusinSys(BTDevice.ID_RT_Bus, lcInputID_RT_System) _
                    Select bsKSysBus

                    If myresMod.Count > 0 Then
                        myvalidFind = True
                        Exit For
                    End If
                Next
                If Not myvalidFind Then
                    Ins2Log("ACTInsertDevice", "ID_RT_SYSTEM not Valid for ID_Device:" & CType(BTDevice, CyneVex.CatalogueBTDevice).ID_Device)
                    lcenum = enRetriveNewDevice.enID_RT_SYSTEMnotValid
                    Return lcenum
                End If
            End If

            ' The first model object flagged MainSystem sets ModObj and the main catalogue system.
            ' With none flagged, ID_SYSTEM_MAIN stays 0 and the device system can only come from a
            ' key object whose ID_System is 0.
            For Each myModObj As CyneVex.ObjectModel In CType(CType(BTDevice, CyneVex.CatalogueBTDevice).GetModObjs, System.Collections.ObjectModel.Collection(Of CyneVex.ObjectModel))
                If myModObj.MainSystem Then
                    BTDevice.ModObj = myModObj.ModObj
                    ID_SYSTEM_MAIN = myModObj.System
                    Exit For
                End If
            Next
            I_Query = 0
            ' This loop resolves a system for each key object that has none, and builds the
            ' default config for every key object. It also gives the device its system when the
            ' key object's catalogue system is the main one.
            For Each BTKeyObject In BTDevice.GetKeyObjects
                I_Query += 1

                If BTKeyObject.ID_RT_System = 0 Then
                    Ins2Log("ACTInsertDevice", "Read system for keyObject:" & BTKeyObject.Name)
                    'ACTListSystemsByKeyo returns supported systems of KO
                    lcenResultListSystemsByKeyo = ACTListSystemsByKeyo(BTKeyObject.Name, lcListCatalogueBTSystem)

                    If lcenResultListSystemsByKeyo <> enRetriveListSystemsByKeyo.enNoError Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    'ACTListSystem reads the systems for specific bus given in input
                    lcenListSystem = ACTListSystem(BTDevice.ID_RT_Bus, lcListSystem)
                    If lcenListSystem <> enListSystem.enNoError Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    Ins2Log("ACTInsertDevice", "Find ID_RT_SYSTEM")
                    Dim lcID_SystemSelected As Integer = 0
                    ' First pass: each supported catalogue system that ValidateSystembyBus accepts
                    ' for lcCatalogueBTBus is tried in turn. The first accepted system is
                    ' remembered in lcID_SystemSelected. A project system on the bus with that
                    ' ID_System is then taken; with an input system, only the project system whose
                    ' ID_RT_System matches is taken. Example: a key object supports 1 and 2, both
                    ' valid, and the bus holds only RT system 40 of system 2. System 1 is
                    ' remembered, and the key object gets 40 with ID_System 2.
                    For Each lcQuerySystem In lcListCatalogueBTSystem
                        'in caso di import le coppie BusSystem
                        'nel CABLING sono prestabilite e sicuramente valide
                        'Bisogna evitare di andare a ricercare in mezzo al CACHE la coppia BusSystem 

                        lcResult = ValidateSystembyBus(lcCatalogueBTBus, CInt(lcQuerySystem.ID_System))
                        If lcResult = True Then
                            If lcID_SystemSelected = 0 Then
                                lcID_SystemSelected = lcQuerySystem.ID_System
                            End If
                            'enabled the system related to the system
                            Dim myQueryBusSystem = From mysys In lcListSystem Where mysys.ID_System = lcQuerySystem.ID_System Select mysys


                            If myQueryBusSystem.Count > 0 Then
                                Dim mysys As CyneVex.BTSystem
                                For Each mysys In myQueryBusSystem
                                    If lcInputID_RT_System > 0 Then
                                        If mysys.ID_RT_System = lcInputID_RT_System Then
                                            BTKeyObject.ID_RT_System = CInt(mysys.ID_RT_System)
                                            BTKeyObject.ID_System = lcQuerySystem.ID_System
                                            Exit For
                                        End If
                                    Else
                                        BTKeyObject.ID_RT_System = CInt(mysys.ID_RT_System)
                                        BTKeyObject.ID_System = lcQuerySystem.ID_System
                                        Exit For
                                    End If
                                Next
                            End If
                        End If


                        If BTKeyObject.ID_RT_System > 0 Then Exit For
                    Next
                    ' Fallback when an input system was given but nothing matched it: the same
                    ' scan runs again without the input-system filter, so any project system of a
                    ' valid catalogue system on the bus is accepted.
                    If lcInputID_RT_System > 0 And BTKeyObject.ID_RT_System = 0 Then
                        Ins2Log("ACTInsertDevice", "ID_RT_SYSTEM not found try the default")
                        lcID_SystemSelected = 0
                        For Each lcQuerySystem In lcListCatalogueBTSystem
                            lcResult = ValidateSystembyBus(lcCatalogueBTBus, CInt(lcQuerySystem.ID_System))
                            If lcResult = True Then
                                If lcID_SystemSelected = 0 Then
                                    lcID_SystemSelected = lcQuerySystem.ID_System
                                End If
                                Dim myQueryBusSystem = From mysys In lcListSystem Where mysys.ID_System = lcQuerySystem.ID_System Select mysys
                                If myQueryBusSystem.Count > 0 Then
                                    Dim mysys As CyneVex.BTSystem
                                    For Each mysys In myQueryBusSystem
                                        BTKeyObject.ID_RT_System = CInt(mysys.ID_RT_System)
                                        BTKeyObject.ID_System = lcQuerySystem.ID_System
                                        Exit For
                                    Next
                                End If
                            End If
                            If BTKeyObject.ID_RT_System > 0 Then Exit For
                        Next
                    End If
                    'SM#25320    Redmine    M1)In import da cablaggio basta la coppia bus system valida e non sei su grid di File parsing
                    'se successivamente abbinamento KO-ID_SYSTEM trova ID_RT_System e questo è valido.
                    '      troviamo la tutilizziamo, altrimenti vuol dire che la coppia bus system è valida ma il KO-ID_SYSTEM 
                    'non ha trovato un supporto, quindi troviamo il primo system support del KO e lo utilizziamo.
                    If BTKeyObject.ID_RT_System = 0 And lcID_SystemSelected > 0 Then

                        ' A valid catalogue system exists but the bus has no project system of it,
                        ' so one is created for the first valid system and committed at once.
                        ' ACTSetNewSystem returns its id in lcIDRT_System, and the key object
                        ' takes that id together with lcID_SystemSelected.
                        If lcSqlConnector.BeginTransaction4Project() = False Then
                            lcenum = enRetriveNewDevice.enDataInputError
                            Return lcenum
                        End If
                        If ACTSetNewSystem(lcIDRT_Bus, lcID_SystemSelected, "", lcIDRT_System) = False Then
                            lcSqlConnector.RollbackTransaction4Project()
                            lcenum = enRetriveNewDevice.enDataInputError
                            Return lcenum
                        End If
                        If lcSqlConnector.CommitTransaction4Project() = False Then
                            If lcSqlConnector.TransactionInAction Then lcSqlConnector.RollbackTransaction4Project()
                            lcenum = enRetriveNewDevice.enDataInputError
                            Return lcenum
                        End If
                        BTKeyObject.ID_RT_System = lcIDRT_System
                        BTKeyObject.ID_System = lcID_SystemSelected

                    ElseIf BTKeyObject.ID_RT_System = 0 Then
                        ' No supported catalogue system is valid for this bus, so the device
                        ' cannot be placed.
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                End If
                Ins2Log("ACTInsertDevice", "Found ID_RT_SYSTEM:" & lcIDRT_System)
                'create KEY_OBJECT_CONFIG
                lcResult = MakeKODefaultConfig(BTKeyObject)
                If lcResult = False Then
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                End If
                '10112013
                '3)In import mhz corretta gestione reset system_id e system_id Main Device
                'in queste assegnazioni mancava il controllo sul system id principale che doveva coincidere
                'in modo da inserirlo una sola vota e non renderlo multiplcatore ad ogni violazione del bus (per ogn
                'system la configurazione viene replicata per il bus di snodo) 
                If BTDevice.ID_RT_System = 0 Then
                    ' Once BTDevice.ID_RT_System is set it is never replaced, so only the first
                    ' key object in the main catalogue system gives the device its system. If
                    ' reading that system fails, the device keeps its old System name and the
                    ' insert goes on.
                    If ID_SYSTEM_MAIN = BTKeyObject.ID_System Then
                        BTDevice.ID_RT_System = BTKeyObject.ID_RT_System
                        Dim lcreadsystem As CyneVex.BTSystem = New BTSystem
                        lcenReadSystem = ACTReadSystem(BTDevice.ID_RT_System, lcreadsystem)
                        If lcenReadSystem = enReadSystem.enNoError Then
                            BTDevice.System = lcreadsystem.Name
                        End If
                    End If
                End If
            Next
            ' The device always goes into the apartment held in lcID_APARTMENT, whatever it
            ' carried before.
            BTDevice.ID_RT_Apartment = lcID_APARTMENT
            Select Case BTDevice.ConfigMode
                'only for automation, posts, external units

                Case CyneVex.ConfigModeEnum.CompleteSmartInstall, CyneVex.ConfigModeEnum.SmartInstall
                    ' In both smart install modes, device configurations are first used as an
                    ' addressing scratchpad inside a transaction. That transaction is rolled back
                    ' before the device is inserted.
                    If lcSqlConnector.BeginTransaction4Project() = False Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    Dim myConfList As CalraVia.Core.Asynch.SafeObservableCollection(Of CyneVex.BTConf) = CType(BTDevice, CyneVex.CatalogueBTDevice).GetBTConfs
                    Ins2Log("ACTInsertDevice", "Preset config to -1 for item")
                    ' Every configuration still at 0 is marked "-1" as a free slot. Key-object
                    ' values fill these slots below, and the slots left unfilled go back to "0"
                    ' afterwards.
                    Dim myres = From myConf In myConfList Where CStr(myConf.ConfValue) = CStr(0) Select myConf
                    If myres.Count > 0 Then
                        For Each myconf In myres
                            myconf.ConfValue = "-1"
                        Next
                    End If

                    Dim lcPosition As Integer
                    ' maxObject is the device's key-object count, passed to MakePresetConfig for
                    ' each key object.
                    Dim maxObject As Integer = (BTDevice.GetKeyObjects().Count)
                    For Each BTKeyObject In BTDevice.GetKeyObjects()

                        lcPosition = 0
                        ' Key objects that already have a collection need no addressing preset
                        ' here.
                        If BTKeyObject.ID_RT_Collection = 0 Then

                            Dim lcAUTOMATIC_ADD As Boolean = False
                            ' Automatic addressing is always on while an MHZ import runs.
                            ' Otherwise the entries of lcListAutomaticAddressing for the key
                            ' object's catalogue system, joined through every cached bus and
                            ' system, decide it. With no entry it is on; with several, the Mode of
                            ' the last one wins because the loop overwrites the flag.
                            If lcIsImportMHZinAction = False Then
                                Dim queryAUTOMATIC_ADD = From myelem In lcCacheBTInstallation.GetBTBuss() From mysys In myelem.BTSystems() _
                                                Where mysys.ID_System = BTKeyObject.ID_System _
                                                Join AUTOMATIC_ADD In lcListAutomaticAddressing On mysys.ID_System Equals AUTOMATIC_ADD.IdSystem _
                                                Select AUTOMATIC_ADD
                                If queryAUTOMATIC_ADD.Count() = 0 Then
                                    lcAUTOMATIC_ADD = True
                                Else
                                    For Each AUTOMATIC_ADD In queryAUTOMATIC_ADD
                                        If AUTOMATIC_ADD.Mode Then
                                            lcAUTOMATIC_ADD = True
                                        Else
                                            lcAUTOMATIC_ADD = False
                                        End If
                                    Next
                                End If
                            Else
                                lcAUTOMATIC_ADD = True
                            End If

                            '10112013 2)In import mhz corretta gestione automaticaddress
                            'corretta gestione della command Generate, che partiva con un automaticADD=0
                            'che non veniva mediato dal reset system_ID su col SYSTEM_ID_KEY_OBJECT
                            'come fatto per altri casi analoghi 

                            If lcAUTOMATIC_ADD = True Then
                                ' MakePresetConfig returns a position in lcPosition. Only
                                ' enGenericError aborts; any other result continues with whatever
                                ' position came back.
                                lcenResultMakePresetConfig = MakePresetConfig(BTKeyObject, BTDevice.ID_RT_Bus, maxObject, BTDevice.ConfigMode, lcPosition)
                                If lcenResultMakePresetConfig = enMakePresetConfig.enGenericError Then
                                    lcResult = lcSqlConnector.RollbackTransaction4Project()
                                    lcenum = enRetriveNewDevice.enDataInputError
                                    Return lcenum
                                End If

                                Ins2Log("ACTInsertDevice", "Found PL:" & lcPosition)
                                ' A positive position copies each key-object configuration flagged
                                ' NeedAtSatatus into the first free "-1" device configuration of
                                ' the same kind.
                                If lcPosition > 0 Then
                                    Dim lcBTKcollection As CalraVia.Core.Asynch.SafeObservableCollection(Of CyneVex.BTKConf) = CType(BTKeyObject, CyneVex.CatalogueKeyObject).GetBTKConfs()
                                    Dim querylcBTKcollection = From lcBTKConf In lcBTKcollection Where CType(lcBTKConf, CyneVex.CatalogueBTKConf).NeedAtSatatus Select lcBTKConf
                                    If querylcBTKcollection.Count > 0 Then
                                        For Each lcBTKConf In querylcBTKcollection
                                            Select Case CType(lcBTKConf, CyneVex.CatalogueBTKConf).ConfigType
                                                Case CyneVex.ConfigTypeEnum.Filter
                                                    Dim lcqueryConf = From Conf In myConfList Where CType(Conf, CyneVex.CatalogueBTConf).IsFilterConfig Order By Conf.ConfValue Select Conf
                                                    For Each Conf In lcqueryConf
                                                        If CStr(Conf.ConfValue) = "-1" Then

                                                            ' When ID_System is 2, a filter value is split
                                                            ' across the ZA and ZB configurations by digit. For
                                                            ' example "37" gives ZA = 37 \ 10 = 3 and ZB = 37
                                                            ' Mod 10 = 7. This case has no Exit For, so every
                                                            ' free ZA and ZB slot is written. Other systems stop
                                                            ' at the first free filter configuration.
                                                            Select Case BTKeyObject.ID_System
                                                                Case 2
                                                                    Select Case CType(Conf, CyneVex.BTConf).Name
                                                                        Case "ZA"
                                                                            Conf.ConfValue = Val(lcBTKConf.ConfValue) \ 10
                                                                        Case "ZB"
                                                                            Conf.ConfValue = Val(lcBTKConf.ConfValue) Mod 10
                                                                    End Select
                                                                Case Else

                                                                    Conf.ConfValue = lcBTKConf.ConfValue
                                                                    Exit For
                                                            End Select
                                                        End If
                                                    Next

                                                Case CyneVex.ConfigTypeEnum.AutomaticAddressing
                                                    Dim lcqueryConf = From Conf In myConfList Where CType(Conf, CyneVex.CatalogueBTConf).IsAutomaticConfig Order By Conf.ConfValue Select Conf
                                                    For Each Conf In lcqueryConf
                                                        If CStr(Conf.ConfValue) = "-1" Then
                                                            Conf.ConfValue = lcBTKConf.ConfValue
                                                            Exit For
                                                        End If
                                                    Next
                                            End Select

                                        Next
                                    End If

                                    ' maxItem starts at 0 and numbers the object-in-struct rows of
                                    ' this pass 1, 2, and so on within this call.
                                    maxItem = maxItem + 1
                                    'SM#24125   R3 CASO ZIGBEE
                                    lcResult = lcSqlConnector.InsertRT_Object_In_Struct(lcID_APARTMENT, BTDevice.ID_RT_Bus, BTKeyObject.ID_RT_System, BTKeyObject.ID_RT_Collection, maxItem, lcPosition)
                                    If lcResult = False Then
                                        lcResult = lcSqlConnector.RollbackTransaction4Project()
                                        lcenum = enRetriveNewDevice.enDataInputError
                                        Return lcenum
                                    End If
                                End If
                            Else
                                ' Without automatic addressing, a key object of system 2 gets
                                ' fixed filters ZA = 0 and ZB = 1. It joins the first cached
                                ' collection keyed "ZAZB" with value "01", searched across every
                                ' cached bus and system. If the device has neither a ZA nor a ZB
                                ' configuration, the collection is left unset.
                                If BTKeyObject.ID_System = 2 Then
                                    Dim lcCheck As Boolean = False
                                    Dim lcConf As CyneVex.BTConf
                                    Dim lccollectionBTKC As CalraVia.Core.Asynch.SafeObservableCollection(Of CyneVex.BTKConf) = CType(BTKeyObject, CyneVex.CatalogueKeyObject).GetBTKConfs()
                                    Dim lcqueryConf = From Conf In myConfList Where CType(Conf, CyneVex.CatalogueBTConf).IsFilterConfig Order By Conf.ConfValue Select Conf
                                    For Each lcConf In lcqueryConf
                                        Select Case lcConf.Name
                                            Case "ZA"
                                                lcConf.ConfValue = 0
                                                lcCheck = True
                                            Case "ZB"
                                                lcConf.ConfValue = 1
                                                lcCheck = True
                                        End Select
                                    Next
                                    If lcCheck = True Then


                                        Dim lcBusSystemCollection = From bs In lcCacheBTInstallation.GetBTBuss() From smBS In bs.BTSystems() From myCol In smBS.BTCollections() Where CStr(myCol.key_conf_collection) = "ZAZB" And CStr(myCol.key_value_collection) = "01" Select myCol

                                        If lcBusSystemCollection.Count > 0 Then
                                            For Each myCol In lcBusSystemCollection
                                                Select Case myCol.key_conf_collection
                                                    Case "ZAZB"
                                                        Select Case myCol.key_value_collection
                                                            Case "01"
                                                                BTKeyObject.ID_RT_Collection = myCol.ID_RT_Collection
                                                                Exit For
                                                        End Select
                                                End Select
                                            Next
                                        End If
                                    End If

                                End If
                            End If
                        End If
                    Next
                    Ins2Log("ACTInsertDevice", "Reset config to -1 for item")
                    ' Placeholders that no key object filled go back to "0", so no "-1" reaches
                    ' the device insert.
                    Dim myresReset = From myConf In myConfList Where CStr(myConf.ConfValue) = CStr(-1) Select myConf
                    If myresReset.Count > 0 Then
                        For Each myConf In myresReset
                            myConf.ConfValue = "0"
                        Next
                    End If

                    ' The scratch transaction is dropped and a fresh one begun. The configuration
                    ' values and collections set above stay only on the in-memory objects, and the
                    ' device insert below runs in the new transaction.
                    If lcSqlConnector.RollbackTransaction4Project = False Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If
                    If lcSqlConnector.BeginTransaction4Project() = False Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If


                Case Else
                    ' Other modes skip the presets and simply open the transaction for the device
                    ' insert.
                    If lcSqlConnector.BeginTransaction4Project() = False Then
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum
                    End If

            End Select

            ' Everything from here to the final commit runs in one transaction. A failure for any
            ' key object rolls back the device row together with all its key objects.
            lcenResultInsertNewDevice = lcSqlConnector.InsertNewDevice(BTDevice, ForcedID_RT_DEVICE, ID_RT_DEVICE)
            If lcenResultInsertNewDevice = enResultInsertNewDevice.OK Then
                Dim lcSlotsEnabled As Boolean
                For Each BTKeyObject In BTDevice.GetKeyObjects
                    ' Each key object takes the device's ID_RT_Device as set after the insert,
                    ' which links it to the new device row.
                    BTKeyObject.ID_RT_Device = BTDevice.ID_RT_Device

                    If BTDevice.ConfigMode = CyneVex.ConfigModeEnum.PartialSmartInstall Then
                        ' In partial smart install, each key-object configuration gets its
                        ' default. For ENUM types that is the matching allowed value, or the first
                        ' allowed value when the default is not among them. Other types copy
                        ' DefaultValue without checking it.
                        For Each lcNewKCo As CyneVex.BTKConf In CType(BTKeyObject, CyneVex.CatalogueKeyObject).GetBTKConfs()
                            Dim lcBTConfValues As CalraVia.Core.Asynch.SafeObservableCollection(Of CyneVex.BTConfValue) = CType(lcNewKCo, CyneVex.CatalogueBTKConf).GetBTConfValues()
                            Select Case CType(lcNewKCo, CyneVex.CatalogueBTKConf).DataType.ToString.ToUpper
                                Case "ENUM"
                                    Dim lcqueryBTckscollection = From lcNewKCop In lcBTConfValues Where CStr(lcNewKCop.ConfValue) = CStr(lcNewKCo.DefaultValue) Select lcNewKCop
                                    If lcqueryBTckscollection.Count > 0 Then
                                        Dim lcCObjTMP As CyneVex.BTConfValue
                                        For Each lcCObjTMP In lcqueryBTckscollection
                                            lcNewKCo.ConfValue = lcCObjTMP.ConfValue
                                            Exit For
                                        Next

                                    ElseIf lcBTConfValues.Count > 0 Then
                                        lcNewKCo.ConfValue = lcBTConfValues(0).ConfValue
                                    End If
                                Case Else
                                    lcNewKCo.ConfValue = CType(lcNewKCo, CyneVex.CatalogueBTKConf).DefaultValue
                            End Select

                            Dim lcKConfValue As String = lcNewKCo.ConfValue

                            '22/01/2014 Only TABLE configuration can accept more than one value
                            'set TABLE configurated in partial Smart Install
                            Dim lcqueryBTckscollection4Table = From lcNewKCop In lcBTConfValues Where lcNewKCop.ConfValue <> lcKConfValue Select lcNewKCop

                            ' For each allowed value other than the one chosen, every hidden link
                            ' it lists is matched against the key object's configuration values,
                            ' and each match becomes Visible. Example: the chosen value is "A",
                            ' and another value "B" lists the hidden link "X"; the configuration
                            ' whose ConfValue is "X" is shown.
                            If lcqueryBTckscollection4Table.Count > 0 Then
                                Dim lcCObjTMP As CyneVex.BTConfValue
                                For Each lcCObjTMP In lcqueryBTckscollection4Table
                                    Dim lcconfvalue As String
                                    For Each lcconfvalue In lcCObjTMP.GetHiddenLinks
                                        Dim lcHiddenLink As String = ""
                                        lcHiddenLink = lcconfvalue
                                        Dim lcqueryBTckscollectionCHIDDEN = From lcBinaryKey In CType(BTKeyObject, CyneVex.CatalogueKeyObject).GetBTKConfs Where lcBinaryKey.ConfValue = lcHiddenLink Select lcBinaryKey
                                        If lcqueryBTckscollectionCHIDDEN.Count > 0 Then
                                            Dim lcBTKConf As CyneVex.BTKConf
                                            For Each lcBTKConf In lcqueryBTckscollectionCHIDDEN
                                                lcBTKConf.Visible = True
                                            Next
                                        End If
                                    Next
                                Next
                            End If

                        Next
                    End If

                    ' A key object without a collection takes the first candidate collection from
                    ' the "COLLECTION" table that still has room. If the lookup fails or no
                    ' candidate fits, ID_RT_Collection stays 0 and the whole insert is rolled back
                    ' further down.
                    If BTKeyObject.ID_RT_Collection = 0 Then

                        Ins2Log("ACTInsertDevice", "Found ID_RT_SYSTEM:" & lcIDRT_System)
                        'find a ID_RT_COLLECTION
                        Dim lcobjDS As New DataSet
                        lcResult = lcSqlConnector.GetCollection4KeyObject(BTKeyObject.Name, lcCatalogueBTBus, BTKeyObject.ID_System, lcobjDS)
                        If lcResult = True Then
                            Dim lcDataTable As DataTable
                            lcDataTable = lcobjDS.Tables("COLLECTION")
                            Ins2Log("ACTInsertDevice", "Find ID_RT_Collection")
                            For Each lcobjDR As System.Data.DataRow In lcDataTable.Rows
                                Dim xml_key_conf As String = ""
                                Dim xml_key_value As String = ""
                                Dim xml_key_collection As String = ""
                                Dim QTA_MAX As Integer = -1
                                Dim I_ID_RT_COLLECTION As Integer
                                Dim lcNumerKeyObject4Collection As Integer

                                ' Null key columns become empty strings, so
                                ' GetNumerKeyObject4Collection always gets three strings.
                                If IsDBNull(lcobjDR("xml_key_collection")) Then
                                    xml_key_collection = ""
                                Else
                                    xml_key_collection = lcobjDR("xml_key_collection")
                                End If
                                If IsDBNull(lcobjDR("xml_key_conf")) Then
                                    xml_key_conf = ""
                                Else
                                    xml_key_conf = lcobjDR("xml_key_conf")
                                End If
                                If IsDBNull(lcobjDR("xml_key_value")) Then
                                    xml_key_value = ""
                                Else
                                    xml_key_value = lcobjDR("xml_key_value")
                                End If
                                '   q'uantity_max 8FFFFFFF means InteN number 
                                '-1 when is now value


                                Ins2Log("ACTInsertDevice", String.Format("Try xml_key_collection:{0} xml_key_conf:{1} xml_key_value:{2}", xml_key_collection, xml_key_conf, xml_key_value))

                                ' "N", in any case, leaves QTA_MAX at -1, which means no limit.
                                ' Any other value goes through CInt, and a non-numeric value
                                ' throws into the generic error path.
                                If lcobjDR("QTA_MAX").ToString.ToUpper = "N" Then

                                    'SM#23205  Redmine     In import da Mhz la lcNumerKeyObject4Collection
                                    'viene estratto con filtri errati che creano mancanza di una collection 
                                Else
                                    QTA_MAX = CInt(lcobjDR("QTA_MAX"))
                                End If
                                ' The call returns the candidate collection's id and how many key
                                ' objects of this name and system it already holds. A failure
                                ' rolls back the whole insert.
                                lcResult = lcSqlConnector.GetNumerKeyObject4Collection(BTKeyObject.Name, BTKeyObject.ID_RT_System, xml_key_collection, xml_key_conf, xml_key_value, I_ID_RT_COLLECTION, lcNumerKeyObject4Collection)
                                If lcResult = False Then
                                    lcResult = lcSqlConnector.RollbackTransaction4Project()
                                    lcenum = enRetriveNewDevice.enDataInputError
                                    Return lcenum
                                End If
                                ' Example: with QTA_MAX 4, a collection holding 4 is passed over
                                ' and one holding 3 is taken. With no limit, the first candidate
                                ' row is taken.
                                If QTA_MAX >= 0 Then
                                    If QTA_MAX > lcNumerKeyObject4Collection Then
                                        BTKeyObject.ID_RT_Collection = I_ID_RT_COLLECTION
                                        Ins2Log("ACTInsertDevice", "Found ID_RT_Collection:" & BTKeyObject.ID_RT_Collection)
                                        Exit For
                                    End If
                                Else
                                    BTKeyObject.ID_RT_Collection = I_ID_RT_COLLECTION
                                    Ins2Log("ACTInsertDevice", "Found ID_RT_Collection:" & BTKeyObject.ID_RT_Collection)
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        Ins2Log("ACTInsertDevice", "Found ID_RT_Collection:" & BTKeyObject.ID_RT_Collection)
                    End If

                    ' lcSlotsEnabled carries the slot-enabling result from the last slot-1 key
                    ' object to the key objects that follow it, so slot 1 must come before the
                    ' other slots in GetKeyObjects. A slot-1 key object is always enabled. A key
                    ' object in another slot that is seen before any slot 1 gets False, the
                    ' Boolean default.
                    If BTKeyObject.ID_RT_Collection > 0 Then
                        If BTKeyObject.Slot = 1 Then
                            ' For a slot-1 key object, the entries of lcListSlotEnabling for its
                            ' catalogue system, joined through the cached busses and systems,
                            ' decide the flag. The Mode of the last entry wins, and with no entry
                            ' the flag is True.
                            Dim lcquerySlotEnabling = From myelem In lcCacheBTInstallation.GetBTBuss() From mysys In myelem.BTSystems() _
                                                      Join Slotenabl In lcListSlotEnabling On mysys.ID_System Equals Slotenabl.IdSystem _
                                                      Where mysys.ID_System = BTKeyObject.ID_System _
                                                      Select Slotenabl
                            If lcquerySlotEnabling.Count > 0 Then
                                Dim lcSlotEnabling As cSlotEnabling
                                For Each lcSlotEnabling In lcquerySlotEnabling
                                    If lcSlotEnabling.Mode = False Then
                                        lcSlotsEnabled = False
                                    Else
                                        lcSlotsEnabled = True
                                    End If
                                Next
                            Else
                                lcSlotsEnabled = True
                            End If
                            BTKeyObject.Enable = True

                        Else
                            BTKeyObject.Enable = lcSlotsEnabled
                        End If
                        ' A position of -1 means no object-in-struct row is written for this key
                        ' object.
                        Dim lcPosition As Integer = -1
                        Select Case BTDevice.ConfigMode
                            Case CyneVex.ConfigModeEnum.PartialSmartInstall

                                ' Same automatic-addressing rule as the preset pass above: always
                                ' on during an MHZ import, otherwise set by the last matching
                                ' entry, and on when no entry matches.
                                Dim lcAUTOMATIC_ADD As Boolean = False
                                If lcIsImportMHZinAction = False Then
                                    Dim queryAUTOMATIC_ADD = From myelem In lcCacheBTInstallation.GetBTBuss() From mysys In myelem.BTSystems() _
                                                    Where mysys.ID_System = BTKeyObject.ID_System _
                                                    Join AUTOMATIC_ADD In lcListAutomaticAddressing On mysys.ID_System Equals AUTOMATIC_ADD.IdSystem _
                                                    Select AUTOMATIC_ADD
                                    If queryAUTOMATIC_ADD.Count() = 0 Then
                                        lcAUTOMATIC_ADD = True
                                    Else
                                        For Each AUTOMATIC_ADD In queryAUTOMATIC_ADD
                                            If AUTOMATIC_ADD.Mode Then
                                                lcAUTOMATIC_ADD = True
                                            Else
                                                lcAUTOMATIC_ADD = False
                                            End If
                                        Next
                                    End If
                                Else
                                    lcAUTOMATIC_ADD = True
                                End If

                                If lcAUTOMATIC_ADD = True Then

                                    ' Here MakePresetConfig gets an object count of 1 and partial
                                    ' smart install mode. enNodata means it found no position, so
                                    ' no struct row is written.
                                    lcenResultMakePresetConfig = MakePresetConfig(BTKeyObject, BTDevice.ID_RT_Bus, 1, CyneVex.ConfigModeEnum.PartialSmartInstall, lcPosition)
                                    If lcenResultMakePresetConfig = enMakePresetConfig.enGenericError Then
                                        lcResult = lcSqlConnector.RollbackTransaction4Project()
                                        lcenum = enRetriveNewDevice.enDataInputError
                                        Return lcenum
                                    End If
                                    If lcenResultMakePresetConfig = enMakePresetConfig.enNodata Then
                                        lcPosition = -1
                                    End If
                                Else
                                    lcPosition = -1
                                End If
                            ' In smart install the position comes from the key object's own
                            ' configuration: the one flagged NormalAddress when ID_System is 1, or
                            ' PicoAddress when it is 2. The last flagged one wins, and none leaves
                            ' -1. Every other system uses position 0.
                            Case CyneVex.ConfigModeEnum.CompleteSmartInstall, CyneVex.ConfigModeEnum.SmartInstall
                                Dim lcCollectionBTKC As CalraVia.Core.Asynch.SafeObservableCollection(Of CyneVex.BTKConf) = CType(BTKeyObject, CyneVex.CatalogueKeyObject).GetBTKConfs()

                                Select Case BTKeyObject.ID_System
                                    Case 1
                                        Dim qryBTKConf = From lcNewKCo As CyneVex.BTKConf In lcCollectionBTKC Where lcNewKCo.NormalAddress = True Select lcNewKCo

                                        For Each lcNewKCo In qryBTKConf
                                            lcPosition = CInt(lcNewKCo.ConfValue)
                                        Next

                                    Case 2
                                        Dim qryBTKConf = From lcNewKCo As CyneVex.BTKConf In lcCollectionBTKC Where lcNewKCo.PicoAddress = True Select lcNewKCo

                                        For Each lcNewKCo In qryBTKConf
                                            lcPosition = CInt(lcNewKCo.ConfValue)
                                        Next

                                    Case Else
                                        lcPosition = 0
                                End Select

                            ' A key object with a collection in any other config mode rolls back
                            ' the insert.
                            Case Else
                                lcResult = lcSqlConnector.RollbackTransaction4Project()
                                lcenum = enRetriveNewDevice.enDataInputError
                                Return lcenum

                        End Select
                        ' TraslateConfigdevice2Keyobject runs before InsertNewKeyObject, so the
                        ' key-object row is written with configuration taken from the device.
                        lcResult = TraslateConfigdevice2Keyobject(BTDevice, BTKeyObject)
                        If lcResult = False Then
                            lcResult = lcSqlConnector.RollbackTransaction4Project()
                            lcenum = enRetriveNewDevice.enDataInputError
                            Return lcenum
                        End If


                        ' lcIDRT_ObjInStruct, as it stands after InsertNewKeyObject, is the id
                        ' used for the key object's object-in-struct row.
                        lcenResultInsertNewKeyObject = lcSqlConnector.InsertNewKeyObject(BTKeyObject, BTDevice, lcIDRT_ObjInStruct, 0)
                        If lcenResultInsertNewKeyObject = enResultInsertNewKeyObject.OK Then

                            If lcPosition <> -1 Then
                                ' The row ties the key object to the apartment, bus, system and
                                ' collection at the position found above.
                                lcResult = lcSqlConnector.InsertRT_Object_In_Struct(lcID_APARTMENT, BTDevice.ID_RT_Bus, BTKeyObject.ID_RT_System, BTKeyObject.ID_RT_Collection, lcIDRT_ObjInStruct, lcPosition)
                                If lcResult = False Then
                                    lcResult = lcSqlConnector.RollbackTransaction4Project()
                                    lcenum = enRetriveNewDevice.enDataInputError
                                    Return lcenum


                                End If
                            End If
                            'for interface object I RUN  LcSqlConnector.PreloadRT_AS_BUS_INTERFACE
                            'but it  must be aligned in insert KEY_OBJECT procedure
                            If CType(BTKeyObject, CyneVex.CatalogueKeyObject).Is_Interface Then
                                ' The interface row uses the key object's ID_RT_Object and the
                                ' catalogue ID_Object read through the DefaultKeyObject cast, so
                                ' the key object must be of that type.
                                lcResult = lcSqlConnector.PreloadRT_AS_BUS_INTERFACE(BTKeyObject.ID_RT_Object, CType(BTKeyObject, CyneVex.DefaultKeyObject).ID_Object, BTDevice.ID_RT_Bus)
                                If lcResult = False Then
                                    lcResult = lcSqlConnector.RollbackTransaction4Project()
                                    lcenum = enRetriveNewDevice.enDataInputError
                                    Return lcenum

                                End If
                            End If

                        Else
                            lcResult = lcSqlConnector.RollbackTransaction4Project()
                            lcenum = enRetriveNewDevice.enDataInputError
                            Return lcenum

                        End If
                    Else
                        ' A key object left without any collection aborts and rolls back the whole
                        ' device insert.
                        lcResult = lcSqlConnector.RollbackTransaction4Project()
                        lcenum = enRetriveNewDevice.enDataInputError
                        Return lcenum

                    End If

                Next

                ' Icon alignment runs on the key objects after they are all inserted, inside the
                ' same transaction, before the commit.
                AlignID_ICON4KO(BTDevice)
                ' If the commit fails, the rollback is attempted only when a transaction is still
                ' open, and the caller gets enDataInputError.
                If lcSqlConnector.CommitTransaction4Project() = False Then
                    If lcSqlConnector.TransactionInAction Then lcResult = lcSqlConnector.RollbackTransaction4Project()
                    lcenum = enRetriveNewDevice.enDataInputError
                    Return lcenum
                End If
                lcenum = enRetriveNewDevice.enNoError
                Return lcenum
            Else
                ' When InsertNewDevice does not return OK, the transaction opened for it is rolled
                ' back and no key object is written.
                lcResult = lcSqlConnector.RollbackTransaction4Project()
                lcenum = enRetriveNewDevice.enDataInputError
                Return lcenum
            End If

        Catch exc As Exception
            ' Every exception ends here and yields enGenericError. A transaction still open is
            ' rolled back.
            Ins2Log("ACTInsertDevice", exc.ToString)
            If lcSqlConnector.TransactionInAction Then
                lcSqlConnector.RollbackTransaction4Project()
            End If
            lcenum = enRetriveNewDevice.enGenericError
        End Try
        ' Only the Catch path gets here: every path through the Try returns earlier, so this
        ' returns enGenericError.
        Return lcenum

    End Function

#End Region

End Class
