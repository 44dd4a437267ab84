' Answers queries against the loaded installation cache: key objects by collection, one group by
' bus and group id, a bus's groups with an optional light-zone filter, and the devices whose
' key-object configurations point at a group, plus guarded entry points for updating a group and
' creating a room. Each public method shown returns its Busy code while lcBusy is set and
' otherwise hands its arguments to the matching ACT function. Each ACT function shown logs a start
' line, checks lcLibInit and then lcCacheBTInstallation, walks either the bus, system and group
' tree from GetBTBuss or the device list in lcCacheBtDevice, and catches any exception as
' GenericError after logging its text. Results travel back through ByRef parameters, which some
' failure paths leave as the caller passed them.
#Region " Imports "

Imports CyneVex
Imports CalraVia.Core.Asynch

#End Region

Partial Public Class ConnectorInterface

#Region "ListKeyObjectByCollection"

    ''' <summary>
    ''' Return the list of key object associated with scenarios or favorites. 
    ''' </summary>
    ''' <param name="ID_RT_Collection"></param>
    ''' <param name="ListKeyObject"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListKeyObjectByCollection(ByVal ID_RT_Collection As Integer, ByRef ListKeyObject As List(Of KeyObject)) As enListKeyObjectByCollection
        ' Walks every device in lcCacheBtDevice and every key object on it, keeping those whose
        ' ID_RT_Collection equals the argument; no bus or group lookup takes part.
        Ins2Log("ListKeyObjectByCollection", "========= Start procedure =========")
        Try

            'Check if library is init.
            If lcLibInit = False Then
                Ins2Log("ListKeyObjectByCollection", "Lib not Init")
                ' The library check comes before the project check, so when neither is ready the
                ' caller sees LibNotInit.
                Return enListKeyObjectByCollection.enLibNotInit
            End If

            'Check if project is load.
            If System.Object.ReferenceEquals(lcCacheBTInstallation, Nothing) Then
                Ins2Log("ListKeyObjectByCollection", "Project not Init")
                Return enListKeyObjectByCollection.enProjectNotinitialise
            End If

            ' Key objects match on the collection that they sit in.
            Dim k2 = From device In lcCacheBtDevice
                     From keyObj In device.KeyObjects
                     Where keyObj.ID_RT_Collection = CInt(ID_RT_Collection)
                     Select keyObj

            ' k2 is a deferred query, so Count runs it once here and the loop below runs it again.
            ' When nothing matches, NoData is returned before ListKeyObject is assigned, so the
            ' caller's list keeps whatever it held, possibly Nothing.
            If k2.Count = 0 Then
                Return enListKeyObjectByCollection.enNodata
            End If

            ListKeyObject = New List(Of KeyObject)

            ' Distinct drops a key object met more than once, using KeyObject's own equality, so
            ' the list holds each such object once.
            For Each KeyObjectFound As KeyObject In k2.Distinct
                ListKeyObject.Add(KeyObjectFound)
            Next

            Ins2Log("ListKeyObjectByCollection", "KeyObject found:" & ListKeyObject.Count)

            If ListKeyObject.Count > 0 Then
                Return enListKeyObjectByCollection.enNoError
            Else
                Return enListKeyObjectByCollection.enNodata
            End If

        Catch ex As Exception
            ' An exception raised after the list was created leaves the caller holding a new,
            ' partly filled list alongside GenericError.
            Ins2Log("ListKeyObjectByCollection", ex.ToString)
            Return enListKeyObjectByCollection.enGenericError
        End Try

    End Function

#End Region

#Region "Read Group"

    Public Function ReadGroup(ByVal ID_RT_Group As Integer, ByVal ID_RT_Bus As Integer, ByRef BTGroup As BTGroup) As enReadGroup

        ' A busy call returns at once, without a log line or init checks, and BTGroup is left
        ' unchanged.
        If lcBusy Then Return enReadGroup.enBusy

        Return ACTReadGroup(ID_RT_Group, ID_RT_Bus, BTGroup)

    End Function

    Private Function ACTReadGroup(ByVal ID_RT_Group As Integer, ByVal ID_RT_Bus As Integer, ByRef BTGroup As BTGroup) As enReadGroup
        Ins2Log("ReadGroup", "========= Start procedure =========")
        Try
            'Check if library is init.
            If lcLibInit = False Then
                Ins2Log("ReadGroup", "Lib not Init")
                Return enReadGroup.enLibNotInit
            End If
            'Check if project is load.
            If System.Object.ReferenceEquals(lcCacheBTInstallation, Nothing) Then
                Ins2Log("ReadGroup", "Project not Init")
                Return enReadGroup.enProjectNotinitialise
            End If

            ' The search runs on the cached installation, not on data read afresh from the bus.
            Dim BTBusList As SafeObservableCollection(Of BTBus) = lcCacheBTInstallation.GetBTBuss

            Dim B3 = From bus In BTBusList
                     Where bus.ID_RT_Bus = CInt(ID_RT_Bus)
                     Select bus


            ' Searches matching buses, then their systems in order, and returns the first group
            ' whose id matches. For example, if bus 3 has system S1 with groups 1 and 2 and system
            ' S2 with groups 2 and 5, ReadGroup(2, 3) returns S1's group 2.
            If B3.Count > 0 Then
                For Each B As BTBus In B3
                    For Each SystemObj As BTSystem In B.GetBTSystems
                        Dim MySystemGroups As SafeObservableCollection(Of BTGroup) = SystemObj.GetBTGroups

                        If MySystemGroups.Count > 0 Then
                            Dim G3 = From sys In MySystemGroups
                                          Where sys.ID_RT_Group = CInt(ID_RT_Group)
                                          Select sys

                            If G3.Count > 0 Then
                                For Each G As BTGroup In G3
                                    BTGroup = G
                                    Ins2Log("ReadGroup", "Group found")
                                    Return enReadGroup.enNoError
                                Next

                            End If


                        End If

                    Next
                Next
            Else
                ' No bus with the requested id gives NoData.
                Ins2Log("ReadGroup", "No data")
                Return enReadGroup.enNodata
            End If
            ' A bus that exists but holds the group in none of its systems also gives NoData, so
            ' the two cases share a code.
            Ins2Log("ReadGroup", "No data")
            Return enReadGroup.enNodata

        Catch ex As Exception
            Ins2Log("ReadGroup", ex.ToString)
            Return enReadGroup.enGenericError
        End Try

    End Function

#End Region

#Region "List Group"

    ''' <summary>
    ''' Implements the feature "ListGroup" defined in API text
    ''' </summary>
    ''' <param name="ID_RT_Bus"></param>
    ''' <param name="BTGroups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListGroup(ByVal ID_RT_Bus As Integer, _
                                 ByVal Is_Light_zone As Nullable(Of Boolean), _
                                 ByRef BTGroups As List(Of BTGroup)) As enListGroup

        ' A busy call returns without touching BTGroups.
        If lcBusy Then Return enListGroup.enBusy

        Return ACTListGroup(ID_RT_Bus, Is_Light_zone, BTGroups)

    End Function

    ''' <summary>
    ''' Implements the feature "ListGroup" defined in API text
    ''' </summary>
    ''' <param name="ID_RT_Bus"></param>
    ''' <param name="BTGroups"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListGroup(ByVal ID_RT_Bus As Integer, _
                                 ByVal Is_Light_zone As Nullable(Of Boolean), _
                                 ByRef BTGroups As List(Of BTGroup)) As enListGroup
        Ins2Log("ListGroup", "========= Start procedure =========")
        Try

            'Check if library is init.
            If lcLibInit = False Then
                Ins2Log("ListGroup", "Lib not Init")
                Return enListGroup.enLibNotInit
            End If

            'Check if project is load.
            If System.Object.ReferenceEquals(lcCacheBTInstallation, Nothing) Then
                Ins2Log("ListGroup", "Project not Init")
                Return enListGroup.enProjectNotinitialise
            End If

            Dim BTBusList As SafeObservableCollection(Of BTBus) = lcCacheBTInstallation.GetBTBuss

            Dim B = From bus In BTBusList
                         Where bus.ID_RT_Bus = CInt(ID_RT_Bus)
                         Select bus

            ' Systems are tried in order, and the first system whose groups give a non-empty
            ' result is the only one returned.
            If B.Count > 0 Then
                For Each BusObj As BTBus In B
                    For Each SystemObj As BTSystem In BusObj.GetBTSystems
                        Dim MySystemGroups As SafeObservableCollection(Of BTGroup) = SystemObj.GetBTGroups

                        If MySystemGroups.Count > 0 Then
                            ' BTGroups is replaced by a new list for every system that has groups,
                            ' so a system whose groups all fail the filter leaves an empty list
                            ' before the next system is tried. With Is_Light_zone True, S1 holding
                            ' only non-light-zone groups and S2 holding one light-zone group, S1
                            ' leaves an empty list, S2 replaces it with a one-item list, and the
                            ' result is NoError. If no system matches, NoData comes back with
                            ' either an empty list or the caller's untouched value.
                            BTGroups = New List(Of BTGroup)
                            ' A Nothing filter lists all groups of the first system that has any;
                            ' a True or False value keeps only groups with that Is_Light_zone.
                            If Is_Light_zone.HasValue = True Then
                                Dim G = From gr In MySystemGroups
                                      Where gr.Is_Light_zone = CBool(Is_Light_zone)
                                      Select gr


                                If G.Count > 0 Then
                                    For Each GroupObj As BTGroup In G
                                        BTGroups.Add(GroupObj)
                                    Next

                                    Ins2Log("ListGroup", "Group found")
                                    Return enListGroup.enNoError


                                End If
                            Else
                                ' Without a filter the query is the whole collection, so it is
                                ' never empty here and this system's groups are returned.
                                Dim G = From GroupObj In MySystemGroups
                                      Select GroupObj


                                If G.Count > 0 Then
                                    For Each GroupObj As BTGroup In G
                                        BTGroups.Add(GroupObj)
                                    Next

                                    Ins2Log("ListGroup", "Group found")
                                    Return enListGroup.enNoError


                                End If
                            End If



                        End If

                    Next
                Next
            Else
                Ins2Log("ListGroup", "No data")
                Return enListGroup.enNodata
            End If
            Ins2Log("ListGroup", "No data")
            Return enListGroup.enNodata

        Catch ex As Exception
            Ins2Log("ListGroup", ex.ToString)
            Return enListGroup.enGenericError
        End Try

    End Function

#End Region

    ''' <summary>
    ''' The nullable Is_Light_zone is passed on unchanged, so Nothing reaches ACTUpdateGroup as
    ''' Nothing.
    ''' </summary>
    Public Function UpdateGroup(ByVal ID_RT_Group As Integer, _
                                ByVal ID_RT_Bus As Integer, _
                                ByVal User_Descr As String, _
                                ByVal Is_Light_zone As Nullable(Of Boolean)) As enUpdateGroup

        If lcBusy Then Return enUpdateGroup.enBusy

        Return ACTUpdateGroup(ID_RT_Group, ID_RT_Bus, User_Descr, Is_Light_zone)

    End Function

    Public Function ListDeviceByGroup(ByVal ID_RT_BUS As Integer, _
                                      ByVal ID_RT_Group As Integer, _
                                      ByRef BTDevice As List(Of BTDevice)) As enListDeviceByGroup
        ' A busy call returns without replacing BTDevice.
        If lcBusy Then Return enListDeviceByGroup.enBusy

        Return ACTListDeviceByGroup(ID_RT_BUS, ID_RT_Group, BTDevice)

    End Function

    Private Function ACTListDeviceByGroup(ByVal ID_RT_BUS As Integer, _
                                         ByVal ID_RT_Group As Integer, _
                                         ByRef BTDevice As List(Of BTDevice)) As enListDeviceByGroup
        Ins2Log("ListDeviceByGroup", "========= Start procedure =========")
        Try

            'Check if library is init.
            If lcLibInit = False Then
                Ins2Log("ListDeviceByGroup", "Lib not Init")
                Return enListDeviceByGroup.enLibNotInit
            End If

            'Check if project is load.
            If System.Object.ReferenceEquals(lcCacheBTInstallation, Nothing) Then
                Ins2Log("ListDeviceByGroup", "Project not Init")
                Return enListDeviceByGroup.enProjectNotinitialise
            End If

            ' Unlike the other lookups here, the output list is replaced before searching, so once
            ' both checks pass the caller receives a new list even on NoData.
            BTDevice = New List(Of BTDevice)

            Dim _ID_RT_Group As String = ""

            Dim BTBus As SafeObservableCollection(Of BTBus) = lcCacheBTInstallation.GetBTBuss

            ' First confirms that a group with this id exists in some system on any bus of the
            ' installation, and returns NoData if it does not.
            Dim gr = From b In BTBus
                     From s In b.GetBTSystems
                     From g In s.GetBTGroups
                     Where g.ID_RT_Group = CInt(ID_RT_Group)
                     Select g

            If gr.Count > 0 Then
                For Each oGR As BTGroup In gr
                    ' Every match has the requested id, so _ID_RT_Group ends equal to ID_RT_Group,
                    ' stored as text and turned back into an integer by CInt in the device query.
                    _ID_RT_Group = oGR.ID_RT_Group
                Next
            Else
                Return enListDeviceByGroup.enNodata
            End If

            ' A device is selected once for every configuration on its key objects that references
            ' the group, and there is no Distinct. A device with two configurations on group 4 is
            ' therefore added twice.
            Dim dv = From d In lcCacheBtDevice
                      From c In d.KeyObjects
                      From kcfg In c.GetBTKConfs
                     Where kcfg.ID_RT_Group = CInt(_ID_RT_Group)
                   Select d

            If dv.Count > 0 Then
                For Each oDV As BTDevice In dv
                    BTDevice.Add(oDV)
                Next
                Ins2Log("ListDeviceByGroup", "Procedure Ok")
                Return enListDeviceByGroup.enNoError
            Else
                ' NoData here means the group exists but no key-object configuration references
                ' it.
                Return enListDeviceByGroup.enNodata
            End If

        Catch ex As Exception
            Ins2Log("ListDeviceByGroup", ex.ToString)
            Return enListDeviceByGroup.enGenericError
        End Try


    End Function


    ''' <summary>
    ''' Implements the feature "NewRoom" defined in API text
    ''' </summary>
    ''' <param name="RoomType"></param>
    ''' <param name="RoomFloor"></param>
    ''' <param name="User_Descr"></param>
    ''' <param name="ID_RT_ROOM"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewRoom(ByVal User_Descr As String, _
                    ByVal RoomType As Nullable(Of Integer), _
                    ByVal RoomFloor As Nullable(Of Integer), _
                    ByRef ID_RT_ROOM As Integer) As enNewRoom
        ' A busy call returns before ACTNewRoom runs, leaving ID_RT_ROOM as the caller passed it.
        If lcBusy Then Return enNewRoom.enBusy

        Return ACTNewRoom(User_Descr, RoomType, RoomFloor, ID_RT_ROOM)

    End Function


End Class
