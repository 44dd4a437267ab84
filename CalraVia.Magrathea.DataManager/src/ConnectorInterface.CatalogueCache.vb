' Fills catalogue objects from in-memory data tables and looks them up in in-memory cache lists
' for ConnectorInterface. GetCatalogueDeviceListFromStaticData joins a list of device id rows
' against the device table and builds one CatalogueBTDevice per matching row, pulling modobjs,
' systems and config modes from the device-system and config-mode tables held in lc-prefixed
' fields. The GetCatalogue...FromCache methods scan a cache list for the first match and hand it
' back through a ByRef argument, returning False when nothing matches. MakeKODefaultConfig gives
' each configuration of a key object its default value and then unhides the configurations that
' value links to. Most methods catch exceptions and report failure as False instead of throwing,
' and all but GetDictionaryElementbyValue and ConvertToUnixTimestamp log through Ins2Log.
Imports System.Data.SqlClient
Imports System.Windows

Imports System.Xml.Serialization


Imports CalraVia.Magrathea.SerialServices
Imports CalraVia.Magrathea.Logger

Imports CalraVia.Core.Asynch

Imports CalraVia.Core

Imports CyneVex

Imports System.Linq

Imports System.Xml.XPath

Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Runs in two passes for each configuration: it picks a value, then applies that value's
    ''' hidden links. It returns False if an exception occurs part way through, and configurations
    ''' handled before that point keep their changes.
    ''' </summary>
    Private Function MakeKODefaultConfig(ByRef myKeyObject As CyneVex.KeyObject) As Boolean

        Try

            Ins2Log("MakeKODefaultConfig", "Start")

            ''/*Set Default Value to Config*/

            For Each myKConf In myKeyObject.GetBTKConfs

                Dim myCollBTConfValue As SafeObservableCollection(Of CyneVex.BTConfValue) = myKConf.GetBTConfValues

                ' DataType is upper-cased before comparing, so "Enum" or "enum" also takes the
                ' ENUM branch. Every other type copies DefaultValue.
                Select Case myKConf.DataType.ToString.ToUpper

                    Case "ENUM"
                        ' The first value flagged IsDefaultValue wins. For example, with values A,
                        ' B (default) and C (default), ConfValue becomes B's value.
                        Dim myITE As IEnumerable(Of CyneVex.BTConfValue) = From x As BTConfValue In myCollBTConfValue.AsEnumerable Where x.IsDefaultValue = True Select x
                        If myITE.Count > 0 Then
                            For Each myBTConfValue In myITE
                                myKConf.ConfValue = myBTConfValue.ConfValue
                                Exit For
                            Next
                        Else

                            ' With no flagged default, the first listed value is used. With an
                            ' empty list, ConfValue keeps whatever it held before.
                            If myCollBTConfValue.Count > 0 Then
                                myKConf.ConfValue = myCollBTConfValue.Item(0).ConfValue
                            End If

                        End If
                    Case Else
                        myKConf.ConfValue = myKConf.DefaultValue

                End Select

                ' The chosen value is copied into a local so the query below can compare against
                ' it.
                Dim ConfValue As String = myKConf.ConfValue

                ' Every value entry whose ConfValue equals the chosen value contributes its hidden
                ' links, so duplicated entries all count.
                Dim myITE_hiddenlikns As IEnumerable(Of CyneVex.BTConfValue) = From x As BTConfValue In myCollBTConfValue.AsEnumerable Where x.ConfValue = ConfValue Select x

                If myITE_hiddenlikns.Count > 0 Then
                    For Each mytmp In myITE_hiddenlikns
                        For Each Stringtmp In mytmp.GetHiddenLinks()
                            Dim FunctionName As String = ""

                            FunctionName = Stringtmp

                            ' Each hidden link is a configuration name, and every configuration of
                            ' the same key object with that name is made visible. Nothing here
                            ' sets Visible to False.
                            Dim myITE_ As IEnumerable(Of BTKConf) = From x As BTKConf In myKeyObject.GetBTKConfs Where x.Name = FunctionName Select x
                            If myITE_.Count > 0 Then
                                For Each myBTKConf In myITE_
                                    myBTKConf.Visible = True
                                Next
                            End If
                        Next
                    Next
                End If

            Next

            Return TRUE

        Catch ex As Exception
            Ins2Log("MakeKODefaultConfig", ex.ToString)
            Return FALSE
        End Try
    End Function

    ''' <summary>
    ''' Does a reverse lookup, taking the key of the first pair the enumeration yields whose value
    ''' equals ID_IN. For example, with {4→9} and ID_IN 9, ID_OUT becomes 4. It returns True even
    ''' when no value matches and leaves ID_OUT unchanged, so callers should preset ID_OUT to tell a
    ''' miss apart.
    ''' </summary>
    Private Function GetDictionaryElementbyValue(ByVal Dictionary As Dictionary(Of Int32, Int32), ByVal ID_IN As Int32, ByRef ID_OUT As Int32) As Boolean

        Try

            Dim myITE As IEnumerable(Of KeyValuePair(Of Int32, Int32)) = Dictionary.AsEnumerable.Where(Function(x As KeyValuePair(Of Int32, Int32)) x.Value = ID_IN).Select(Function(x As KeyValuePair(Of Int32, Int32)) x)

            If myITE.Count > 0 Then
                For Each myKeyValuePair In myITE
                    ID_OUT = myKeyValuePair.Key
                    Exit For
                Next
            End If

            Return TRUE
        Catch ex As Exception
            Return FALSE
        End Try
    End Function

    ''' <summary>
    ''' Returns whole seconds since 1970-01-01 00:00, rounded down. For example, 1970-01-01
    ''' 00:01:30.7 gives 90, and 1969-12-31 23:59:59.5 gives -0.5, which floors to -1. No time-zone
    ''' conversion is done, so dateIn is taken as given.
    ''' </summary>
    Private Function ConvertToUnixTimestamp(ByVal dateIn As DateTime) As Long
        Dim origin As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0)
        Dim diff As TimeSpan = dateIn - origin
        Return Math.Floor(diff.TotalSeconds)
    End Function

    ''' <summary>
    ''' On a miss the ByRef argument is left untouched and the method returns False. On a hit the
    ''' first cached device with that ID_Device is returned.
    ''' </summary>
    Private Function GetCatalogueDeviceFromCache(ByVal Id_Device As Integer, ByRef CatalogueBTDevice As CatalogueBTDevice) As Boolean
        Try
            Ins2Log("GetCatalogueDeviceFromCache", "Start")

            Dim IQCatalougeBTDevice As IEnumerable(Of CatalogueBTDevice)
            IQCatalougeBTDevice = lcCacheCatalogDevice.Where(Function(x As CatalogueBTDevice) x.ID_Device = Id_Device).Select(Function(x As CatalogueBTDevice) x)
            For Each _CatalogueBTDevice In IQCatalougeBTDevice
                CatalogueBTDevice = _CatalogueBTDevice
                Return TRUE
            Next
            Ins2Log("GetCatalogueDeviceFromCache", "Device Not found")

            Return FALSE

        Catch ex As Exception
            Ins2Log("GetCatalogueDeviceFromCache", ex.ToString)
            Return FALSE
        End Try
    End Function

    Private Function GetCatalogueKeyObjectFromCache(ByVal Key_Object As Integer, ByRef CatalogueKeyObject As CatalogueKeyObject) As Boolean
        Try
            Ins2Log("GetCatalogueKeyObjcetFromCache", "Start")

            Dim IQCatalouge As IEnumerable(Of CatalogueKeyObject)
            ' Matches cached key objects by comparing Name with the integer Key_Object.
            IQCatalouge = lcCacheCatalogKeyObject.Where(Function(x As CatalogueKeyObject) x.Name = Key_Object).Select(Function(x As CatalogueKeyObject) x)
            For Each _CatalogueKeyObject In IQCatalouge
                CatalogueKeyObject = _CatalogueKeyObject
                Return TRUE
            Next
            Ins2Log("GetCatalogueKeyObjcetFromCache", "KeyObject Not found")
            Return FALSE

        Catch ex As Exception
            Ins2Log("GetCatalogueKeyObjcetFromCache", ex.ToString)
            Return FALSE
        End Try
    End Function

    ''' <summary>
    ''' Searches a separate cache list, and a hit needs both Name and GetIdDevice to match.
    ''' </summary>
    Private Function GetCatalogueKeyObjectbyDeviceFromCache(ByVal Key_Object As Integer, ByVal Id_device As Integer, ByRef CatalogueKeyObject As CatalogueKeyObject) As Boolean
        Try
            Ins2Log("GetCatalogueKeyObjectbyDeviceFromCache", "Start")
            For Each ckObject In lcCacheCatalogKeyObjectbyIDDevice
                Dim Id_DeviceTMP As Integer = ckObject.GetIdDevice
                If ckObject.Name = Key_Object And Id_DeviceTMP = Id_device Then
                    Ins2Log("GetCatalogueKeyObjectbyDeviceFromCache", "KeyObject found")
                    CatalogueKeyObject = ckObject
                    Return TRUE
                End If
            Next
            Ins2Log("GetCatalogueKeyObjectbyDeviceFromCache", "KeyObject Not found")
            Return FALSE

        Catch ex As Exception
            Ins2Log("GetCatalogueKeyObjectbyDeviceFromCache", ex.ToString)
            Return FALSE
        End Try
    End Function

    ''' <summary>
    ''' The first column of each input row holds a device id. With FirstDevice set, only the first
    ''' matching device is built. On an exception the method returns False, and CatalogueBTDevice
    ''' keeps whatever devices were added before the failure.
    ''' </summary>
    Private Function GetCatalogueDeviceListFromStaticData(ByVal ListID_Device As List(Of DataRow), ByRef CatalogueBTDevice As List(Of CatalogueBTDevice), ByVal FirstDevice As Boolean) As Boolean
        Try

            Dim ID_DeviceCatalogue As Integer
            ' Holds the current device row's default system and is compared against each modobj
            ' row to set MainSystem.
            Dim ID_SYSTEM_MAIN As Integer = 0


            Ins2Log("GetCatalogueDeviceListFromStaticData", "Start")


            Dim ListID_DeviceInt As IEnumerable(Of Integer) = ListID_Device.AsEnumerable.Select(Function(x) CType(x.Item(0), Integer))
            Dim listID_DeviceLI As New List(Of Integer)(ListID_DeviceInt.ToList)
            CatalogueBTDevice = New List(Of CatalogueBTDevice)
            ' This inner join drops ids that have no device row, and the result follows the device
            ' table's row order.
            Dim IQ_DT_EN_Device As IEnumerable(Of DataRow) = lcDT_EN_DEVICE.AsEnumerable.Join(listID_DeviceLI, Function(x As DataRow) x.Item("ID_DEVICE"), Function(y As Integer) y, Function(x As DataRow, y As Integer) x)
            ' Distinct removes repeats of the same row, for example when an id appears twice in
            ' the input list.
            For Each DRDevice In IQ_DT_EN_Device.Distinct

                Dim _CatalogueBTDevice As New CyneVex.CatalogueBTDevice
                With DRDevice

                    If Not IsDBNull(.Item("Brand_Name")) Then
                        _CatalogueBTDevice.Brand = CType(.Item("Brand_Name"), String)
                    End If
                    If Not IsDBNull(.Item("Code")) Then
                        _CatalogueBTDevice.Code = CType(.Item("Code"), String)
                    End If
                    If Not IsDBNull(.Item("descr")) Then
                        _CatalogueBTDevice.Desc = CType(.Item("descr"), String)
                    End If

                    If Not IsDBNull(.Item("Id_device")) Then
                        _CatalogueBTDevice.ID_Device = CType(.Item("Id_device"), Integer)
                    End If

                    If Not IsDBNull(.Item("line_name")) Then
                        _CatalogueBTDevice.Line = CType(.Item("line_name"), String)
                    End If

                    If Not IsDBNull(.Item("name")) Then
                        _CatalogueBTDevice.Name = CType(.Item("name"), String)
                    End If

                    If Not IsDBNull(.Item("ID_FAMILY")) Then
                        _CatalogueBTDevice.Device_Family = CType(.Item("ID_FAMILY"), String)
                    End If

                    If Not IsDBNull(.Item("ID_SYSTEM")) Then
                        _CatalogueBTDevice.Default_System = CType(.Item("ID_SYSTEM"), String)
                        ' The same system is also kept as an Integer so the modobj rows below can
                        ' be compared with it.
                        ID_SYSTEM_MAIN = CType(.Item("ID_SYSTEM"), Integer)

                    End If

                    If Not IsDBNull(.Item("slots")) Then
                        _CatalogueBTDevice.Slots = CType(.Item("slots"), Integer)
                    End If

                    If Not IsDBNull(.Item("Is_Gateway")) Then
                        _CatalogueBTDevice.Is_Gateway = CType(.Item("Is_Gateway"), Boolean)
                    End If

                    If Not IsDBNull(.Item("ModObj")) Then
                        _CatalogueBTDevice.PrimaryModObj = CType(.Item("ModObj"), Integer)
                    End If

                    ' ID_DEVICE is read without a null check, and an exception here makes the
                    ' whole call return False.
                    ID_DeviceCatalogue = CType(.Item("ID_DEVICE"), Integer)

                    Dim ModobjCounterTMP As Integer = 0

                    ' NumberModObj counts distinct modobj values. For example, rows with modobj 1,
                    ' 1 and 2 give 2.
                    Dim QIModObjcounter As EnumerableRowCollection(Of Integer) = lcDT_AS_DEVICE_SYSTEM.AsEnumerable.Where(Function(x As DataRow) x("Id_device") = ID_DeviceCatalogue).Select(Function(x As DataRow) CType(x("device_modobj"), Integer))

                    ModobjCounterTMP = QIModObjcounter.Distinct.Count

                    _CatalogueBTDevice.NumberModObj = ModobjCounterTMP

                    ' One ObjectModel is added per association row. For example, modobj 1 linked
                    ' to systems 3 and 5 yields two entries while NumberModObj stays 1.
                    Dim QI As EnumerableRowCollection(Of DataRow) = lcDT_AS_DEVICE_SYSTEM.AsEnumerable.Where(Function(x As DataRow) x("Id_device") = ID_DeviceCatalogue).Select(Function(x As DataRow) x)

                    For Each dRModObj As DataRow In QI.Distinct
                        Dim ObjectModel As ObjectModel = Nothing
                        If Not IsDBNull(dRModObj.Item("device_modobj")) Then
                            ObjectModel.ModObj = CType(dRModObj.Item("device_modobj"), Integer)
                        End If
                        If Not IsDBNull(dRModObj.Item("ID_SYSTEM")) Then
                            ObjectModel.System = CType(dRModObj.Item("ID_SYSTEM"), String)
                            ' A row is flagged MainSystem when its system equals the device row's
                            ' ID_SYSTEM.
                            If ID_SYSTEM_MAIN = dRModObj.Item("ID_SYSTEM") Then
                                ObjectModel.MainSystem = TRUE
                            End If
                        End If
                        _CatalogueBTDevice.AddModObjs(ObjectModel)
                    Next
                    Dim ID_Device As Integer = CType(.Item("ID_DEVICE"), Integer)

                    'Exist row distinct by ID_DEVICE
                    Dim IQ_DT_CONFIG_MODEbyID_Device As IEnumerable(Of DataRow)

                    If Not FirstDevice Then


                        ' Without FirstDevice the join runs against this device's id only,
                        ' so every device gets only its own config modes.
                        IQ_DT_CONFIG_MODEbyID_Device = lcDT_CONFIG_MODEbyID_DEVICE.AsEnumerable.Join(New List(Of Integer)({ID_Device}), Function(x As DataRow) x.Item("Id_device"), Function(y As Integer) y, Function(x As DataRow, y As Integer) x)


                        For Each DRCONFIG_MODE As DataRow In IQ_DT_CONFIG_MODEbyID_Device.Distinct
                            ' Null config modes are skipped, and the others are cast to
                            ' ConfigModeEnum.
                            If Not IsDBNull(DRCONFIG_MODE.Item("config_mode")) Then
                                _CatalogueBTDevice.AddConfigModes(CType(DRCONFIG_MODE.Item("config_mode"), ConfigModeEnum))
                            End If
                        Next


                    Else


                        ' This branch filters with Where instead of a one-element join and selects
                        ' the same rows. Distinct again removes repeated rows before the cast.
                        Dim QI_ConfigMode As EnumerableRowCollection(Of DataRow)
                        QI_ConfigMode = lcDT_CONFIG_MODEbyID_DEVICE.AsEnumerable.Where(Function(x As DataRow) x("Id_device") = ID_Device).Select(Function(x As DataRow) x)

                        For Each DRCONFIG_MODE As DataRow In QI_ConfigMode.Distinct
                            If Not IsDBNull(DRCONFIG_MODE.Item("config_mode")) Then
                                _CatalogueBTDevice.AddConfigModes(CType(DRCONFIG_MODE.Item("config_mode"), ConfigModeEnum))
                            End If


                        Next
                    End If



                    If Not FirstDevice Then

                        ' Same as for config modes: each device collects only its own
                        ' systems, and these rows are not de-duplicated before
                        ' AddSystems.
                        Dim IQ_DT_AS_DEVICE_SYSTEM As IEnumerable(Of DataRow) = lcDT_AS_DEVICE_SYSTEM.AsEnumerable.Join(New List(Of Integer)({ID_Device}), Function(x As DataRow) x.Item("Id_device"), Function(y As Integer) y, Function(x As DataRow, y As Integer) x)


                        For Each _DtTamp As DataRow In IQ_DT_AS_DEVICE_SYSTEM
                            If Not IsDBNull(_DtTamp.Item("id_system")) Then
                                _CatalogueBTDevice.AddSystems(CType(_DtTamp.Item("id_system"), String))
                            End If
                        Next

                    Else


                        Dim QI_ASDeviceSystem As EnumerableRowCollection(Of DataRow)
                        ' As in the join branch, these rows are not de-duplicated, so a system on
                        ' several rows is passed to AddSystems once per row.
                        QI_ASDeviceSystem = lcDT_AS_DEVICE_SYSTEM.AsEnumerable.Where(Function(x As DataRow) x("Id_device") = ID_Device).Select(Function(x As DataRow) x)

                        For Each _DtTamp As DataRow In QI_ASDeviceSystem
                            If Not IsDBNull(_DtTamp.Item("id_system")) Then
                                _CatalogueBTDevice.AddSystems(CType(_DtTamp.Item("id_system"), String))
                            End If
                        Next


                    End If
                End With

                ' The device is added only after all its modobjs, config modes and systems are
                ' filled.
                CatalogueBTDevice.Add(_CatalogueBTDevice)

                ' With FirstDevice the list holds at most one device, the first in join order.
                If FirstDevice Then
                    Exit For
                End If

            Next

            Ins2Log("GetCatalogueDeviceListFromStaticData", "Procedure OK")

            Return TRUE
        Catch ex As Exception

            Ins2Log("GetCatalogueDeviceListFromStaticData", ex.ToString)
            Return FALSE


        End Try

    End Function


End Class
