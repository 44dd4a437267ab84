' Builds a demo project in the plant database and loads the project's devices, icons and
' configuration names into the lists this partial class keeps. ACTInit is the entry point for
' loading: it resets the filter list, runs LoadAllDevice, and only if that succeeds runs
' LoadAllConfigurator. LoadAllDevice reads devices, icons, buses, systems and rooms through the
' connector of the DatabaseManager singleton. It fills lcListIcon, lcListDeviceSource and
' lcListDeviceSourcebyGroup, using LoadBTKConf to copy each key object's configuration values.
' LoadAllConfigurator reads lists that LoadAllDevice fills, so the two must run in that order.
' Each method catches any exception and reports it as False.
Imports CalraVia.GUIMasterComponent
Imports CyneVex
Imports System.IO
Imports CalraVia.Magrathea.DataManager
Imports CalraVia.GUIMasterComponent.Interfaces

Imports CalraVia.PlantDatabaseManager
Partial Public Class ComponentManager
    Inherits CalraVia.GUIMasterComponent.GUIMasterComponent

    Implements IManageProjectXml



#Region "Function"

#Region "Misc Function"


    ''' <summary>
    ''' Creates a demo project with a new GUID, adds a fixed set of devices to it, then labels the
    ''' key objects of devices 1 and 2 by group. Returns False if project creation fails or anything
    ''' throws, otherwise True.
    ''' </summary>
    Private Function MakeDBPrjDemo()
        Dim device_addresses As Integer

        Dim prjGuid As Guid
        Try

            prjGuid = Guid.NewGuid()
            Dim conn As ConnectorInterface
            conn = DatabaseManager.GetInstance().ConnectorInterface
            Dim enmp As ConnectorInterface.enNewProject
            enmp = conn.NewProject("New Demo project", "3.0", prjGuid)
            If enmp = ConnectorInterface.enNewProject.Success Then
                ' lcProjectGuid is only replaced on success, so later ListBus and ListRoom calls
                ' in LoadAllDevice read from this project.
                lcProjectGuid = prjGuid
            Else
                Return False
            End If
            ' Eleven devices in all: three each for first arguments 1, 2 and 3, and two for 5.
            For i As Integer = 1 To 3
                conn.NewDevice(1, device_addresses)
            Next i

            For i As Integer = 1 To 3
                conn.NewDevice(2, device_addresses)
            Next i
            For i As Integer = 1 To 3
                conn.NewDevice(3, device_addresses)
            Next
            For i As Integer = 1 To 2
                conn.NewDevice(5, device_addresses)
            Next

            Dim BTDevice As BTDevice = Nothing
            ' Only device IDs 1 and 2 are read back. The same BTDevice variable serves both
            ' passes, and a device whose read does not return NoError is skipped.
            For i As Integer = 1 To 2
                Dim ris As ConnectorInterface.enReadDeviceDetail
                ris = conn.ReadDeviceDetail(i, BTDevice)
                If ris = ConnectorInterface.enReadDeviceDetail.NoError Then
                    For Each ko As KeyObject In BTDevice.GetKeyObjects
                        ' The counter restarts at 1 for every key object, so group numbers are per
                        ' key object, not per device.
                        Dim ID_Conf_Value As Integer = 1
                        ko.User_Descr = ""
                        Dim isGroup As Boolean = False
                        For Each conf As BTKConf In ko.GetBTKConfs
                            Select Case conf.ConfigType
                                Case ConfigTypeEnum.GroupConf
                                    ID_Conf_Value = ID_Conf_Value
                                    conf.ConfValue = ID_Conf_Value
                                    ko.User_Descr &= " " & ID_Conf_Value
                                    ' Group confs get 1 and then 2; once the counter passes 2 the
                                    ' loop exits. Example: three GroupConf entries give values 1
                                    ' and 2, User_Descr " 1 2", and the third conf keeps its
                                    ' value.
                                    ID_Conf_Value += 1
                                    isGroup = True
                                    If ID_Conf_Value > 2 Then
                                        Exit For
                                    End If
                            End Select
                        Next
                        ' Continuing the example, the label becomes "Group  1 2", with a double
                        ' space from the leading space added above. A key object with no GroupConf
                        ' is labelled "my device".
                        If isGroup Then
                            ko.User_Descr = "Group " & ko.User_Descr
                        Else
                            ko.User_Descr = "my device"
                        End If

                        ko.Desc = ko.User_Descr
                    Next
                    Dim ris2 As ConnectorInterface.enRetriveUpdateDevice
                    ' The update result is not checked, so a failed update still ends with the
                    ' method returning True.
                    ris2 = conn.UpdateDevice(BTDevice)

                End If
            Next
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region
#Region "Function"

    ''' <summary>
    ''' Returns True only when both loads succeed. LoadAllConfigurator needs lcListBTDevice and
    ''' lcListDeviceSource, which LoadAllDevice fills, so the order matters.
    ''' </summary>
    Private Function ACTInit() As Boolean
        Try
            lcFilters = New List(Of cFilters)
            '1. Leggo tutti I device
            If Me.LoadAllDevice Then
                'Leggo tutti i Configuratori
                If Me.LoadAllConfigurator Then
                    Return True
                End If
                Return False
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills lcListBTDevice and lcListIcon, builds one display entry per key object found in a
    ''' bus/system/room/icon combination, then builds the per-group list. Returns False when any
    ''' connector call reports an error or anything throws.
    ''' </summary>
    Private Function LoadAllDevice() As Boolean
        Try
            Dim PathProject As String = ""

            ' PathProject is the folder used below to build the icon file paths; if GetIconPath
            ' fails the load stops before any list is touched.
            If GetIconPath(PathProject) = True Then
            Else
                Return False
            End If
            Dim sc As ConnectorInterface
            sc = DatabaseManager.GetInstance().ConnectorInterface

            lcListBTDevice = New List(Of BTDevice)
            Dim ris As ConnectorInterface.enListDevice


            ris = sc.ListDevice(lcListBTDevice)
            If Not ris = ConnectorInterface.enListDevice.NoError Then
                Return False
            End If
            Dim listIcon As New List(Of CyneVex.BTIcon)
            Dim ris2 As ConnectorInterface.enListIcon
            ris2 = sc.ListIcon(listIcon)
            If Not ris2 = ConnectorInterface.enListIcon.enNoError Then
                Return False
            End If


            Dim FilenameSmall As String
            ' Each icon becomes two PNG paths. Example: Icon_File "lamp.bmp" with folder F gives
            ' F\lamp_24x24-32.png and F\lamp_48x48-32.png. Entries are appended to lcListIcon.
            For Each icon In listIcon
                Dim ecIcon = New cIcon

                ecIcon.Description = icon.Desc
                ecIcon.Id_Icon = icon.Id_Icon
                ecIcon.Description = icon.Desc
                FilenameSmall = Path.GetFileNameWithoutExtension(icon.Icon_File)
                ecIcon.FileNameSmall = Path.Combine(PathProject, FilenameSmall & "_24x24-32.png")
                ecIcon.FileNameLarge = Path.Combine(PathProject, FilenameSmall & "_48x48-32.png")
                lcListIcon.Add(ecIcon)
            Next


            Dim listBus As New List(Of BTBus)


            Dim ris4 As ConnectorInterface.enListBus

            ris4 = sc.ListBus(lcProjectGuid, listBus)
            If Not ris4 = ConnectorInterface.enListBus.NoError Then
                Return False
            End If
            lcListDeviceSource = New List(Of cDeviceSource)
            For Each myBus In listBus
                Dim listSystem As New List(Of BTSystem)
                ' Rooms are listed by project, not by bus, so each bus pass reads the same room
                ' set.
                Dim listRoom As New List(Of Room)

                Dim ris6 As ConnectorInterface.enListSystem
                ris6 = sc.ListSystem(myBus.ID_RT_Bus, listSystem)
                If Not ris6 = ConnectorInterface.enListSystem.NoError Then
                    Return False
                End If

                Dim ris5 As ConnectorInterface.enListRoom
                ris5 = sc.ListRoom(lcProjectGuid, listRoom)
                If Not ris5 = ConnectorInterface.enListRoom.NoError Then
                    Return False
                End If

                For Each mySystem In listSystem
                    Dim ID_RT_System As Integer = mySystem.ID_RT_System
                    ' Crosses every device with its key objects, then inner-joins rooms and icons.
                    ' A key object whose ID_RT_Room or ID_ICON has no match is left out of
                    ' lcListDeviceSource, even if its device belongs to this system.
                    Dim resultsDevice = _
                        From myQueryDevice In lcListBTDevice _
                        , myQueryKO In myQueryDevice.GetKeyObjects() _
                        Join myQueryRoom In listRoom On myQueryKO.ID_RT_Room Equals myQueryRoom.ID_RT_Room _
                        Join myQueryIcon In listIcon On myQueryKO.ID_ICON Equals myQueryIcon.Id_Icon _
                        Where myQueryDevice.ID_RT_System = ID_RT_System _
                        Select myQueryDevice, myQueryKO, myQueryRoom, myQueryIcon


                    If resultsDevice.Count > 0 Then

                        For Each queryRez In resultsDevice
                            Dim deviceSource As cDeviceSource
                            deviceSource = New cDeviceSource
                            ' A fresh GUID per entry. The group list below copies this GUID, which
                            ' links group rows back to the entry.
                            deviceSource.GUID = System.Guid.NewGuid()
                            deviceSource.ID_RT_DEVICE = queryRez.myQueryDevice.ID_RT_Device
                            deviceSource.ID_RT_OBJECT = queryRez.myQueryKO.ID_RT_Object


                            'Interface_Address



                            deviceSource.Interface_Address = myBus.Interface_Address
                            deviceSource.DeviceName = queryRez.myQueryKO.User_Descr
                            deviceSource.DeviceCode = queryRez.myQueryDevice.Code
                            deviceSource.DeviceDescription = queryRez.myQueryDevice.Name
                            deviceSource.System = mySystem.Desc
                            deviceSource.Bus = myBus.Desc
                            deviceSource.Key_Object = queryRez.myQueryKO.ID_Object
                            ' ControlledGroup starts as the key object's ID in text form, not as a
                            ' group number.
                            deviceSource.ControlledGroup = CStr(deviceSource.Key_Object)
                            deviceSource.AvailableIcon = Me.FindIconAvailable(deviceSource.Key_Object)
                            deviceSource.AvailableIconFromDb = Me.FindIconAvailable(deviceSource.Key_Object)
                            Dim Filename As String
                            Filename = Path.GetFileNameWithoutExtension(queryRez.myQueryIcon.Icon_File)
                            deviceSource.ID_ICON = queryRez.myQueryKO.ID_ICON
                            ' Example: Type "Kitchen", Desc "North", Floor "1" gives "Kitchen
                            ' North 1". An empty Desc gives "Kitchen 1", which avoids a double
                            ' space.
                            If queryRez.myQueryRoom.Desc <> "" Then
                                deviceSource.Room = String.Format("{0} {1} {2}", queryRez.myQueryRoom.Type, queryRez.myQueryRoom.Desc, queryRez.myQueryRoom.Floor)
                            Else
                                deviceSource.Room = String.Format("{0} {1}", queryRez.myQueryRoom.Type, queryRez.myQueryRoom.Floor)
                            End If
                            Dim ID_RT_Object As Integer = queryRez.myQueryKO.ID_RT_Object
                            ' A False result from LoadBTKConf is ignored. The entry is added
                            ' anyway, with whatever values were copied before the failure.
                            If LoadBTKConf(ID_RT_Object, deviceSource.KConf) = False Then
                            End If


                            lcListDeviceSource.Add(deviceSource)

                        Next
                    End If
                Next
            Next
            ' Second pass, this time over all key objects of every device with no room or icon
            ' join. It produces one row per GroupConf, or one "No group" row when the key object
            ' has none.
            lcListDeviceSourcebyGroup = New List(Of cDeviceSource)
            For Each device In lcListBTDevice
                ' Selects the key objects of every listed device whose ID_RT_Device equals this
                ' one's. With unique device IDs, that is just this device's key objects.
                Dim resultsDeviceGroupKOBy = From myqueryDevice In lcListBTDevice _
                                             , myQueryKO In myqueryDevice.GetKeyObjects _
                                             Where device.ID_RT_Device = myqueryDevice.ID_RT_Device _
                                             Select myQueryKO

                If resultsDeviceGroupKOBy.Count > 0 Then

                    For Each deviceKO In resultsDeviceGroupKOBy
                        Dim deviceSource As cDeviceSource
                        deviceSource = Nothing
                        Dim resultsKOBy = From myQueryKOBy In deviceKO.GetBTKConfs _
                                          Where myQueryKOBy.ConfigType = ConfigTypeEnum.GroupConf _
                                          Select myQueryKOBy

                        If resultsKOBy.Count > 0 Then
                            ' A key object in two groups gives two rows. They differ in ID_GROUP
                            ' and GroupDescri but share one GUID.
                            For Each groupConf In resultsKOBy
                                deviceSource = New cDeviceSource
                                deviceSource.ID_RT_DEVICE = device.ID_RT_Device
                                deviceSource.ID_RT_OBJECT = deviceKO.ID_RT_Object
                                deviceSource.DeviceName = deviceKO.User_Descr
                                deviceSource.ID_GROUP = groupConf.ConfValue
                                deviceSource.GroupDescri = "Group " & groupConf.ConfValue
                                deviceSource.Key_Object = deviceKO.ID_Object


                                Dim ID_RT_Object As Integer = deviceKO.ID_RT_Object
                                Dim resultsKOForChannel2 = From myQueryKO In Me.lcListDeviceSource _
                                                           Where myQueryKO.ID_RT_DEVICE = device.ID_RT_Device And myQueryKO.ID_RT_OBJECT = ID_RT_Object _
                                                           Select myQueryKO


                                ' Display fields are copied from the lcListDeviceSource entry for
                                ' the same device and object. If several match, the last one wins.
                                ' If none match (for example, the room or icon join dropped it),
                                ' GUID, bus, room and icon stay unset.
                                If resultsKOForChannel2.Count > 0 Then
                                    For Each res In resultsKOForChannel2
                                        deviceSource.GUID = res.GUID
                                        deviceSource.Interface_Address = res.Interface_Address
                                        deviceSource.DeviceCode = res.DeviceCode
                                        deviceSource.DeviceDescription = res.DeviceDescription
                                        deviceSource.System = res.System
                                        deviceSource.Bus = res.Bus
                                        deviceSource.Room = res.Room
                                        deviceSource.ID_ICON = res.ID_ICON
                                        deviceSource.AvailableIcon = res.AvailableIcon
                                    Next
                                End If

                                If LoadBTKConf(ID_RT_Object, deviceSource.KConf) = False Then
                                End If
                                lcListDeviceSourcebyGroup.Add(deviceSource)

                            Next
                        Else
                            deviceSource = New cDeviceSource
                            deviceSource.ID_RT_DEVICE = device.ID_RT_Device
                            deviceSource.ID_RT_OBJECT = deviceKO.ID_RT_Object
                            deviceSource.DeviceName = deviceKO.User_Descr
                            ' ID_GROUP 0 marks a key object without any group configuration.
                            deviceSource.ID_GROUP = 0
                            deviceSource.Key_Object = deviceKO.ID_Object
                            deviceSource.GroupDescri = "No group"
                            Dim ID_RT_Object As Integer = deviceKO.ID_RT_Object
                            Dim resultsKOForChannel2 = From myQueryKO In Me.lcListDeviceSource _
                                                       Where myQueryKO.ID_RT_DEVICE = device.ID_RT_Device And myQueryKO.ID_RT_OBJECT = ID_RT_Object _
                                                       Select myQueryKO


                            If resultsKOForChannel2.Count > 0 Then
                                For Each res In resultsKOForChannel2
                                    deviceSource.GUID = res.GUID
                                    deviceSource.Interface_Address = res.Interface_Address
                                    deviceSource.DeviceCode = res.DeviceCode
                                    deviceSource.DeviceDescription = res.DeviceDescription
                                    deviceSource.System = res.System
                                    deviceSource.Bus = res.Bus
                                    deviceSource.Room = res.Room
                                    deviceSource.ID_ICON = res.ID_ICON
                                    deviceSource.AvailableIcon = res.AvailableIcon
                                Next
                            End If
                            If LoadBTKConf(ID_RT_Object, deviceSource.KConf) = False Then
                            End If
                            lcListDeviceSourcebyGroup.Add(deviceSource)
                        End If
                    Next

                End If
            Next
            Return True


        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Adds the Name/ConfValue pair of every configuration belonging to any key object with this
    ''' ID_RT_Object to the caller's dictionary. The caller sees these entries because the
    ''' dictionary object itself is modified. Returns True even when nothing matches.
    ''' </summary>
    Private Function LoadBTKConf(ByVal ID_RT_Object As Integer, ByVal KConf As Dictionary(Of String, String)) As Boolean
        Try

            Dim resultsKOForChannel = From myQueryDevice In lcListBTDevice _
                                      , myQueryKO In myQueryDevice.GetKeyObjects _
                                      , myQueryBTKConf In myQueryKO.GetBTKConfs _
                                      Where myQueryKO.ID_RT_Object = ID_RT_Object _
                                      Select myQueryBTKConf.Name, myQueryBTKConf.ConfValue

            If resultsKOForChannel.Count > 0 Then
                For Each result In resultsKOForChannel
                    ' Dictionary.Add throws if a name is already present, for example two confs
                    ' with the same name. The method then returns False, and pairs added before
                    ' the duplicate stay in the dictionary.
                    KConf.Add(result.Name, result.ConfValue)
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Rebuilds lcListConfigurator from the name and description of every configuration on every
    ''' device. It reads lcListDeviceSource and lcListBTDevice, so LoadAllDevice must run first.
    ''' </summary>
    Private Function LoadAllConfigurator() As Boolean
        Try
            lcListConfigurator = New List(Of cItem)
            ' With no device entries the list stays empty and the method still returns True.
            If lcListDeviceSource.Count > 0 Then
                Dim resultsConfGroup = From myQueryDevice In lcListBTDevice _
                                       , myQueryKO In myQueryDevice.GetKeyObjects _
                                       , myQueryBTKConf In myQueryKO.GetBTKConfs _
                                       Select myQueryBTKConf.Name, myQueryBTKConf.Desc
                If resultsConfGroup.Count > 0 Then
                    For Each result In resultsConfGroup.Distinct
                        Dim ecItem As cItem = New cItem
                        ecItem.Value = result.Name
                        ecItem.Description = result.Desc
                        lcListConfigurator.Add(ecItem)
                    Next
                End If


            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#End Region

End Class
