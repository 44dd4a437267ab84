' Compares an incoming device with the cached device that has the same runtime ID and reduces the
' outcome to one enDeviceCompare code. The checks run in a fixed order, and the first one that
' fails returns: library and cache readiness, input presence, lookup, AID validity, AID equality,
' configuration mode, the mode-specific configuration or key-object checks, and finally brand and
' line. Most failing checks, and the success path, also record a status entry through
' ACTUpdateStatus for the device and sometimes for its key objects. The method reads the shared
' lcLibInit flag and the lcCacheBTInstallation and lcCacheBtDevice caches, which must be prepared
' before it is called.
Imports CalraVia.Core.v3.DataManager.Connectors
Imports CyneVex
Imports BtLogger
Imports SqlConnector
Imports System.Xml.XPath
Imports CalraVia.Magrathea.xCoreAdapter
Imports CalraVia.Magrathea.dm_db_x_BTClass_Integration
Imports CalraVia.Core.Asynch

Partial Public Class ConnectorInterface

#Region "Device compare"
    '***************************************************************************************************
    '*** Button Compare devices
    '***************************************************************************************************
    Private Function ACTDeviceCompare(ByVal BTDeviceIn As CyneVex.BTDevice, ByVal ID_RT_DEVICE As Integer) As enDeviceCompare
        Ins2Log("DeviceCompare", "========= Start procedure =========")
        Try
            Dim DBdevice As CyneVex.BTDevice = Nothing
            ' The readiness checks come first so the cache query below never runs against an
            ' uninitialised library or a missing cache. Both missing-cache cases return the same
            ' enProjectNotinitialise code, so the caller cannot tell which cache was absent.
            If Not lcLibInit Then
                Ins2Log("DeviceCompare", "Lib not Init")
                Return enDeviceCompare.enLibNotInit
            End If
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("DeviceCompare", "Project not Init")
                Return enDeviceCompare.enProjectNotinitialise
            End If
            If lcCacheBtDevice Is Nothing Then
                Ins2Log("DeviceCompare", "Project not Init")
                Return enDeviceCompare.enProjectNotinitialise
            End If
            ' A null input returns before any lookup or status write.
            If BTDeviceIn Is Nothing Then
                Ins2Log("DeviceCompare", $"Input BTDevice not valid")
                Return enDeviceCompare.enInputClassNotValid
            End If

            Dim nCount As Integer

            ' This deferred query over the cached devices runs twice, once for Count and once for
            ' the loop. If several cached devices share the ID, only the first in cache order
            ' becomes DBdevice.
            Dim qRtDevices = From itm As BTDevice In lcCacheBtDevice
                             Where itm.ID_RT_Device = ID_RT_DEVICE
                             Select itm

            nCount = qRtDevices.Count
            If nCount > 0 Then
                For Each itm As CyneVex.BTDevice In qRtDevices
                    DBdevice = itm
                    Exit For
                Next
            Else
                'ERROR
                Ins2Log("DeviceCompare", $"Device with ID_RT_DEVICE:{ID_RT_DEVICE} not found")
                ' No status entry is written for an unknown ID, unlike the failures below, which
                ' all attach a status to this ID.
                Return enDeviceCompare.enDevicenotFound
            End If

            'Check ID leght
            Dim vret As Boolean = isValidAID(BTDeviceIn.AID.ToString)
            ' The input AID is validated before the cached one. Both failures write the same
            ' status text with value 4 and return the same code, so the result does not say which
            ' side was invalid.
            If Not vret Then
                Ins2Log("DeviceCompare", $"Input device has no AID valid")
                ' Each status write sits in its own empty Try, so an exception from
                ' ACTUpdateStatus is swallowed and the compare result is still returned.
                Try
                    ACTUpdateStatus(ID_RT_DEVICE, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 4, "ID not Valid or Null", ConvertToUnixTimestamp(Now), True)
                Catch ex As Exception

                End Try
                Return enDeviceCompare.enIDnotValidorNull
            End If
            vret = isValidAID(DBdevice.AID.ToString)
            If Not vret Then
                Ins2Log("DeviceCompare", $"Database device has no AID valid")
                Try
                    ACTUpdateStatus(ID_RT_DEVICE, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 4, "ID not Valid or Null", ConvertToUnixTimestamp(Now), True)
                Catch ex As Exception

                End Try
                Return enDeviceCompare.enIDnotValidorNull
            End If

            'Check ID 
            If BTDeviceIn.AID <> DBdevice.AID Then
                ' This equality test is reached only after both AIDs passed isValidAID, so it
                ' always compares two valid IDs.
                Ins2Log("DeviceCompare", $"Input device has different AID:{BTDeviceIn.AID} that ID_RT_DEVICE:{DBdevice.AID}")
                Try
                    ACTUpdateStatus(ID_RT_DEVICE, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 4, "ID doesn’t match", ConvertToUnixTimestamp(Now), True)
                Catch ex As Exception

                End Try
                Return enDeviceCompare.enIDNoMatch
            End If

            ' ConfigMode must match before the mode-specific block. The Select below branches only
            ' on the input's mode and casts both devices to the same concrete types.
            If BTDeviceIn.ConfigMode <> DBdevice.ConfigMode Then
                Ins2Log("DeviceCompare", $"Input device has different ConfigMode:{BTDeviceIn.ConfigMode.ToString} that ID_RT_DEVICE:{DBdevice.ConfigMode.ToString}")
                Try
                    ACTUpdateStatus(ID_RT_DEVICE, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 3, "Configuration type doesn’t match", ConvertToUnixTimestamp(Now), True)
                Catch ex As Exception

                End Try
                Return enDeviceCompare.enConfigurationTypeNoMatch
            End If

            ' HiddenD and MixedD compare device-level confs, and AdvanceD compares key objects and
            ' their confs. Any other mode skips straight to the brand and line check.
            Select Case BTDeviceIn.ConfigMode
                Case CyneVex.ConfigModeEnum.HiddenD, CyneVex.ConfigModeEnum.MixedD

                    'Check device conf number 
                    Dim IDeviceConfSRC = CType(BTDeviceIn, CyneVex.CatalogueBTDevice).BTConfs.Count
                    ' A source conf counts as matched only when a cached conf has the same
                    ' BTInstance and Name and both values pass IsNumber and convert to the same
                    ' integer. Example: three source confs, one of which holds "5" where the
                    ' cached one holds "6", give two matches; 2 differs from 3, so the device is
                    ' reported as mismatched.
                    Dim fConfFound = From a As CyneVex.BTConf In CType(BTDeviceIn, CyneVex.CatalogueBTDevice).BTConfs
                                     Join b As CyneVex.BTConf In CType(DBdevice, CyneVex.CatalogueBTDevice).BTConfs
                                     On a.BTInstance Equals b.BTInstance
                                     Where a.Name = b.Name AndAlso
                                           IsNumber(a.ConfValue, 0, 0) AndAlso
                                           IsNumber(b.ConfValue, 0, 0) AndAlso
                                           CInt(a.ConfValue) = CInt(b.ConfValue)
                                     Select myConfSRC = a, myConfDST = b

                    If fConfFound.Count <> IDeviceConfSRC Then
                        If fConfFound.Count <> IDeviceConfSRC Then
                            'CallComputed nok
                            For Each itm In fConfFound
                                Dim MyConfSRC As CyneVex.BTConf = itm.myConfSRC
                                Dim MyConfDST As CyneVex.BTConf = itm.myConfDST

                                Ins2Log("DeviceCompare", $"Input device has different Conf (Name:{itm.myConfSRC.Name} ConfValue{itm.myConfSRC.ConfValue}) that ID_RT_DEVICE (Name:{itm.myConfDST.Name} ConfValue{itm.myConfDST.ConfValue})")
                            Next
                            Try
                                ' The device gets a status with value 2, then every key object of
                                ' the cached device gets the same text. Each key-object write has
                                ' its own Try, so one failure does not stop the others.
                                ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 2, "Some configurator doesn’t match", ConvertToUnixTimestamp(Now), True)

                                For Each itmKO As KeyObject In DBdevice.GetKeyObjects
                                    Try
                                        ACTUpdateStatus(itmKO.ID_RT_Object, Error_History.Error_History_TypeEnum.enKeyObject, 2, "Some configurator doesn’t match", ConvertToUnixTimestamp(Now), True)
                                    Catch ex As Exception

                                    End Try
                                Next
                            Catch ex As Exception

                            End Try
                            Return enDeviceCompare.enSomeConfiguratorNoMatch
                        End If
                    End If
                Case CyneVex.ConfigModeEnum.AdvanceD
                    'Check ko number
                    If BTDeviceIn.GetKeyObjects.Count <> DBdevice.GetKeyObjects.Count Then
                        ' Unequal key-object counts are rejected here before any pairing work.
                        ' Equal counts are still not enough, because the pairs below must also
                        ' line up.
                        Ins2Log("DeviceCompare", $"Input device has different KO count:{BTDeviceIn.GetKeyObjects.Count.ToString} that ID_RT_DEVICE count:{DBdevice.GetKeyObjects.Count.ToString}")
                        Try
                            ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 3, "KeyObject list doesn’t match", ConvertToUnixTimestamp(Now), True)
                        Catch ex As Exception

                        End Try
                        Return enDeviceCompare.enKeyObjectListNoMatch
                    End If

                    Dim KoCNTSRC = BTDeviceIn.GetKeyObjects.Count
                    ' Two key objects pair only when both ID_Object and Slot agree. Example:
                    ' source (ID 5, slot 1) and (ID 7, slot 2) against cached (5, 1) and (7, 3)
                    ' yield one pair; 1 differs from the source count of 2, so the list is
                    ' reported as not matching.
                    Dim fKOFound = From Ksrc As CyneVex.KeyObject In BTDeviceIn.GetKeyObjects
                                   Join KDst As CyneVex.KeyObject In DBdevice.GetKeyObjects
                                   On Ksrc.ID_Object Equals KDst.ID_Object And Ksrc.Slot Equals KDst.Slot
                                   Select myKOSRC = Ksrc, myKODST = KDst

                    ' Zero pairs goes to the Else branch, which returns the same
                    ' enKeyObjectListNoMatch with a different log line.
                    If fKOFound.Count > 0 Then
                        If fKOFound.Count <> KoCNTSRC Then
                            'Di questo non c'è KO ne slot uguali
                            If _Logging = -1 Then
                                ' The pair-by-pair log is written only when _Logging equals -1;
                                ' the status write and return happen regardless.
                                For Each itm In fKOFound
                                    Ins2Log("DeviceCompare", $"Input device has different KO (slot:{CType(itm.myKOSRC, CyneVex.DefaultKeyObject).Slot} KO{CType(itm.myKOSRC, CyneVex.DefaultKeyObject).ID_Object}) that ID_RT_DEVICE (slot:{CType(itm.myKODST, CyneVex.DefaultKeyObject).Slot} KO{CType(itm.myKODST, CyneVex.DefaultKeyObject).ID_Object})")
                                Next
                            End If

                            Try
                                ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 3, "KeyObject list doesn’t match", ConvertToUnixTimestamp(Now), True)
                            Catch ex As Exception

                            End Try
                            Return enDeviceCompare.enKeyObjectListNoMatch
                        End If

                        ' IRet collects the outcome across all pairs instead of returning at the
                        ' first mismatch. That way every mismatched key object gets its own status
                        ' before the device-level status is written.
                        Dim IRet As enDeviceCompare = enDeviceCompare.enNoError
                        For Each itm In fKOFound
                            Dim MYKOSRC As CyneVex.KeyObject = itm.myKOSRC
                            Dim MYKODST As CyneVex.KeyObject = itm.myKODST
                            'check KConf count before continue
                            Dim CountConfSRC As Integer = CType(MYKOSRC, CatalogueKeyObject).GetBTKConfs.Count
                            ' Only confs that pass IsValidKOConfigurator are counted on each side.
                            ' The raw counts taken on the lines before each filter are overwritten
                            ' by the filtered counts.
                            Dim fConfsc = From itm_a As CyneVex.BTKConf In CType(MYKOSRC, CatalogueKeyObject).GetBTKConfs
                                          Where IsValidKOConfigurator(itm_a) = True
                                          Select itm_a

                            CountConfSRC = fConfsc.Count
                            Dim CountConfDST As Integer = CType(MYKOSRC, CatalogueKeyObject).GetBTKConfs.Count

                            Dim fConfsd = From itm_d As CyneVex.BTKConf In CType(MYKODST, CatalogueKeyObject).GetBTKConfs
                                          Where IsValidKOConfigurator(itm_d) = True
                                          Select itm_d

                            CountConfDST = fConfsd.Count

                            ' When the filtered counts differ, this key object is marked and its
                            ' value comparison is skipped; the loop moves on to the next pair.
                            If CountConfSRC <> CountConfDST Then
                                Ins2Log("DeviceCompare", $"Input device KO (slot:{CType(MYKOSRC, CyneVex.DefaultKeyObject).Slot} KO{CType(MYKOSRC, CyneVex.DefaultKeyObject).ID_Object}) has different KConf (count:{CountConfSRC}) that ID_RT_DEVICE KO (slot:{CType(MYKODST, CyneVex.DefaultKeyObject).Slot} KO{CType(MYKODST, CyneVex.DefaultKeyObject).ID_Object})  (Count:{CountConfDST})")
                                Try
                                    ACTUpdateStatus(MYKODST.ID_RT_Object, Error_History.Error_History_TypeEnum.enKeyObject, 2, $"Some configurator doesn’t match", ConvertToUnixTimestamp(Now), True)
                                Catch ex As Exception

                                End Try
                                IRet = enDeviceCompare.enSomeConfiguratorNoMatch
                            Else
                                ' Unlike the device-level join, this one keeps pairs whose integer
                                ' values differ, so any row is a mismatch. It joins the full conf
                                ' lists rather than the filtered ones. Example: conf "X" on
                                ' instance 1 holding "3" on the source and "4" on the cached side
                                ' gives one row.
                                Dim fConfFound = From a As CyneVex.BTKConf In CType(MYKOSRC, CatalogueKeyObject).GetBTKConfs
                                                 Join b As CyneVex.BTKConf In CType(MYKODST, CatalogueKeyObject).GetBTKConfs
                                                 On a.BTInstance Equals b.BTInstance
                                                 Where a.Name = b.Name AndAlso
                                                       IsNumber(a.ConfValue, 0, 0) AndAlso
                                                       IsNumber(b.ConfValue, 0, 0) AndAlso
                                                       CInt(a.ConfValue) <> CInt(b.ConfValue)
                                                 Select myKConfSRC = a, myKConfDST = b

                                If fConfFound.Count > 0 Then
                                    For Each itm_c In fConfFound
                                        Dim MyConfSRC As CyneVex.BTKConf = itm_c.myKConfSRC
                                        Dim MyConfDST As CyneVex.BTKConf = itm_c.myKConfDST

                                        Ins2Log("DeviceCompare", $"Input device KO (slot:{CType(MYKOSRC, CyneVex.DefaultKeyObject).Slot} KO{CType(MYKOSRC, CyneVex.DefaultKeyObject).ID_Object}) has different KConf (Name:{itm_c.myKConfSRC.Name} ConfValue{itm_c.myKConfSRC.ConfValue}) that ID_RT_DEVICE KO (slot:{CType(MYKODST, CyneVex.DefaultKeyObject).Slot} KO{CType(MYKODST, CyneVex.DefaultKeyObject).ID_Object}) KConf (Name:{itm_c.myKConfDST.Name} ConfValue{itm_c.myKConfDST.ConfValue})")

                                        Try
                                            ' One status entry is written per differing conf on
                                            ' the cached key object, naming the conf and the
                                            ' source key object.
                                            ACTUpdateStatus(MYKODST.ID_RT_Object, Error_History.Error_History_TypeEnum.enKeyObject, 2, $"Configurator {itm_c.myKConfSRC.Name} doesn’t match on KeyObject {MYKOSRC.Name}", ConvertToUnixTimestamp(Now), True)
                                        Catch ex As Exception

                                        End Try
                                    Next
                                    IRet = enDeviceCompare.enSomeConfiguratorNoMatch
                                End If
                            End If
                        Next
                        ' enSomeConfiguratorNoMatch is the only value IRet can take inside the
                        ' loop, so this Select always writes the device-level status before
                        ' returning.
                        If IRet <> enDeviceCompare.enNoError Then
                            Select Case IRet
                                Case enDeviceCompare.enSomeConfiguratorNoMatch
                                    Try
                                        ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 2, $"Some configurator doesn’t match", ConvertToUnixTimestamp(Now), True)
                                    Catch ex As Exception

                                    End Try
                            End Select
                            Return IRet
                        End If
                    Else
                        Ins2Log("DeviceCompare", $"Input device has different in ALL KO that ID_RT_DEVICE ")
                        Try
                            ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 3, "KeyObject list doesn’t match", ConvertToUnixTimestamp(Now), True)
                        Catch ex As Exception

                        End Try
                        Return enDeviceCompare.enKeyObjectListNoMatch
                    End If

                ' Modes other than HiddenD, MixedD and AdvanceD get no structural comparison.
                Case Else

            End Select

            'Check Brand
            If Not (BTDeviceIn.Brand = DBdevice.Brand) Or Not (BTDeviceIn.Line = DBdevice.Line) Then
                ' A brand or line difference is reached only after every structural check has
                ' passed. It writes value 1 for the device and all its key objects and returns a
                ' warning code instead of enNoError. The "OK" status below is then never written.
                Ins2Log("DeviceCompare", $"Input device has different Brand:{BTDeviceIn.Brand} or Line:{BTDeviceIn.Line} that ID_RT_DEVICE Brand:{DBdevice.Brand} or Line:{DBdevice.Line}")
                Try
                    ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 1, "Warning Brand or line doesn’t match", ConvertToUnixTimestamp(Now), True)
                    For Each itmKO As KeyObject In DBdevice.GetKeyObjects
                        Try
                            ACTUpdateStatus(itmKO.ID_RT_Object, Error_History.Error_History_TypeEnum.enKeyObject, 1, "Warning Brand or line doesn’t match", ConvertToUnixTimestamp(Now), True)
                        Catch ex As Exception

                        End Try
                    Next
                Catch ex As Exception

                End Try
                Return enDeviceCompare.enWarningBrandLineNoMatch
            End If
            Try
                ' On success, "OK" with value 1 is written for the cached device and each of its
                ' key objects. As elsewhere, a failing write does not change the result.
                ACTUpdateStatus(DBdevice.ID_RT_Device, CyneVex.Error_History.Error_History_TypeEnum.enDevice, 1, "OK", ConvertToUnixTimestamp(Now), True)
                For Each itmKO As KeyObject In DBdevice.GetKeyObjects
                    Try
                        ACTUpdateStatus(itmKO.ID_RT_Object, Error_History.Error_History_TypeEnum.enKeyObject, 1, "OK", ConvertToUnixTimestamp(Now), True)
                    Catch ex As Exception

                    End Try
                Next
            Catch ex As Exception

            End Try

            ' This is reached only when every check passed and brand and line both match.
            Return enDeviceCompare.enNoError
        Catch ex As Exception
            ' Any unexpected exception, such as a failed CType of a device to CatalogueBTDevice or
            ' of a key object to CatalogueKeyObject, is logged under the
            ' "EvaluateKeyObjectToHiddenConf" tag. It is returned as enGenericError without any
            ' status write.
            Ins2Log("EvaluateKeyObjectToHiddenConf", ex.ToString)
            Return enDeviceCompare.enGenericError
        End Try
    End Function

#End Region

    '*************************************'
    '     Logging Parameters              '
    '*************************************'


End Class
