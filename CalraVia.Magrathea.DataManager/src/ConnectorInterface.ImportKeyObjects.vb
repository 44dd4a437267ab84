' Imports apartment key-object functions from XML into the device configuration, walking BUS
' elements and their COLLECTION_INTERFACE and SYSTEM children. For each INTERFACE or OBJECT entry
' it maps the item id to a runtime device through lcDict_ITEM, reads the device, and finds the
' matching runtime object in lcList_Id_OBJECT and the matching key object on the device. It then
' writes the user description onto that key object and saves the device through ACTUpdateDevice.
' Interface entries also resolve the device's bus, create or update the systems listed in
' lcDT_AS_KEY_OBJECT_SYSTEM_BUS, and link the object to an output bus. Devices in Adv
' configuration mode get a second save built from a cloned device whose key object is renumbered.
' The lookup dictionaries, tables and the cached installation are class state that must already
' hold data, and the first exception thrown ends the whole import with False.
Imports SQLConnector.DBSQLConnector

Imports System.Xml
Imports System.Data
Imports System.Data.OleDb
Imports CalraVia.Core.v3
Imports System.Xml.XPath
Imports CalraVia.Magrathea.DataManager.ConnectorInterfaceHelper

Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Importazione funzioni
    ''' </summary>
    Private Function ImportAPARTMENT_FUNCTIONS_KO(ByVal oNode As XmlNode) As Boolean

        ' Start and end markers bracket each run in the log, and the catch at the bottom writes
        ' the exception text under the same procedure name.
        Ins2Log("ImportAPARTMENT_FUNCTIONS_KO", "========= Start procedure =========")

        ' A single Try covers the whole walk. Any Throw below, in either branch, skips every
        ' remaining element and makes the function return False. Devices, systems and interfaces
        ' already saved by earlier entries stay as they are, because nothing in this function
        ' undoes them.
        Try
            ' Only direct children named BUS are handled; other element names, text nodes and
            ' comment nodes fall through the Select without effect.
            For Each foNode As XmlNode In oNode.ChildNodes
                ' UCase makes every element-name test in this function case-insensitive, so bus,
                ' Bus and BUS are all accepted.
                Select Case UCase(foNode.Name)
                    Case "BUS"
                        For Each fonNode As XmlNode In foNode.ChildNodes
                            ' Inside a BUS, COLLECTION_INTERFACE and SYSTEM are the only child
                            ' names acted on; each has its own branch with different rules for
                            ' unknown items and failed reads.
                            Select Case UCase(fonNode.Name)
                                Case "COLLECTION_INTERFACE"
                                    ' Reset for each collection. Children are read in document
                                    ' order, so an INTERFACE that comes before
                                    ' COLLECTIONS_INTERFACE_DESC uses the empty string. A second
                                    ' description element affects only the entries that follow it.
                                    Dim lcMyInterfaceDesc As String = ""
                                    For Each fonnNode As XmlNode In fonNode.ChildNodes
                                        Select Case UCase(fonnNode.Name)
                                            Case "COLLECTIONS_INTERFACE_DESC"
                                                lcMyInterfaceDesc = fonnNode.InnerText
                                            Case "INTERFACE"

                                                ' ID_Object, KEY_Object, the item id, the
                                                ' description and NR_ID are set explicitly for each
                                                ' INTERFACE, so a child missing from the XML leaves
                                                ' them at 0 or empty.
                                                Dim lcMyInsertInfo As IMPORT_KO_INFO = New IMPORT_KO_INFO
                                                lcMyInsertInfo.ID_Object = 0
                                                lcMyInsertInfo.KEY_Object = 0
                                                Dim lcItemId As Integer = 0
                                                Dim lcMyKO_USER_DESC As String = ""
                                                Dim lcNRID As Integer = 0
                                                Dim lcBusIn As Integer
                                                ' lcBusIn and lcBusOut have no initializer. In
                                                ' Visual Basic, a local declared inside a loop keeps
                                                ' its value between iterations, so an INTERFACE
                                                ' without a BUS_OUT child uses the value read for
                                                ' the previous entry (0 before any has been read).
                                                Dim lcBusOut As Integer

                                                For Each fonnnNode As XmlNode In fonnNode.ChildNodes
                                                    Select Case UCase(fonnnNode.Name)
                                                        Case "ID_OBJECT"
                                                            ' Val reads the leading number of the raw inner
                                                            ' markup and gives 0 when there is none: "12" gives
                                                            ' 12, "12abc" gives 12, and an empty or non-numeric
                                                            ' element gives 0.
                                                            lcMyInsertInfo.ID_Object = Val(fonnnNode.InnerXml)
                                                        Case "KEY_OBJECT"
                                                            lcMyInsertInfo.KEY_Object = Val(fonnnNode.InnerXml)
                                                        Case "ID_ITEM"
                                                            ' The item id is the key into lcDict_ITEM. An entry
                                                            ' without ID_ITEM looks up key 0, and a fractional
                                                            ' value is rounded when the Double from Val is
                                                            ' stored in the Integer.
                                                            lcItemId = Val(fonnnNode.InnerXml)
                                                        Case "KO_USER_DESC"
                                                            ' InnerText decodes markup, so an escaped
                                                            ' description such as "A &amp; B" is stored as "A &
                                                            ' B", the same way COLLECTIONS_INTERFACE_DESC is
                                                            ' read.
                                                            lcMyKO_USER_DESC = fonnnNode.InnerText
                                                        Case "NR_ID"
                                                            lcNRID = Val(fonnnNode.InnerXml)
                                                        Case "BUS_IN"
                                                            lcBusIn = Val(fonnnNode.InnerXml)
                                                        Case "BUS_OUT"
                                                            ' BUS_OUT is a bus id from the import file. It is
                                                            ' translated to a runtime bus id through
                                                            ' lcDict_BUSES further down, and only a positive
                                                            ' value is looked up.
                                                            lcBusOut = Val(fonnnNode.InnerXml)
                                                    End Select
                                                Next

                                                ' Stays 0 when the item is unknown. ContainsKey
                                                ' avoids the KeyNotFoundException the indexer would
                                                ' raise, and the empty Catch keeps any other lookup
                                                ' failure from aborting the import.
                                                Dim Id_rt_device As Integer = 0
                                                Try
                                                    If lcDict_ITEM.ContainsKey(lcItemId) Then
                                                        Id_rt_device = lcDict_ITEM(lcItemId)
                                                    End If
                                                Catch ex As Exception
                                                End Try

                                                ' In this branch an unknown item only logs.
                                                ' Processing goes on and ACTReadDeviceDetail is
                                                ' called with device id 0, and its result decides
                                                ' whether the entry is handled or skipped at the
                                                ' Case Else below.
                                                If Id_rt_device = 0 Then
                                                    Ins2Log("ImportAPARTMENT_FUNCTIONS_KO", String.Format("%%%%%%%%%%%% WARNING %%%%%%%%%%%%:ID_RT_DEVICE not found for ID_Object {0}", lcMyInsertInfo.ID_Object))
                                                End If

                                                ' The device comes back from ACTReadDeviceDetail
                                                ' through this argument; everything in the enNoError
                                                ' case reads and changes lcMyInsertInfo.Device.
                                                lcMyInsertInfo.Device = Nothing
                                                Select Case ACTReadDeviceDetail(Id_rt_device, lcMyInsertInfo.Device)
                                                    Case enReadDeviceDetail.enNoError
                                                        ' lcFunctionnal wraps the entry so its lcEquals
                                                        ' overloads can act as the filter in each query
                                                        ' below: cached buses, system rows, runtime objects
                                                        ' and key objects.
                                                        Dim lcFunctionnal As BusLink.UC_Item.FunctionnalBusLink = New BusLink.UC_Item.FunctionnalBusLink
                                                        lcFunctionnal.ItemInfo = lcMyInsertInfo

                                                        Dim lcIdRTBusOut As Integer = 0
                                                        ' A missing dictionary key leaves lcIdRTBusOut at 0.
                                                        ' The exception below is raised only if the
                                                        ' dictionary access itself throws.
                                                        If lcBusOut > 0 Then
                                                            Try
                                                                If lcDict_BUSES.ContainsKey(lcBusOut) Then
                                                                    lcIdRTBusOut = lcDict_BUSES(lcBusOut)
                                                                End If
                                                            Catch ex As Exception
                                                                Throw New Exception("Impossible find ID_RT_BUS_OUT")
                                                            End Try
                                                        End If
                                                        ' Written in every case, so a device with no mapped
                                                        ' output bus gets ID_RT_Bus_Out = 0. The value is
                                                        ' stored with the device by the ACTUpdateDevice call
                                                        ' further down.
                                                        lcMyInsertInfo.Device.ID_RT_Bus_Out = lcIdRTBusOut


                                                        ' Reset, then filled from the cached installation
                                                        ' buses that lcEquals accepts for this entry.
                                                        lcFunctionnal.ID_Bus = 0
                                                        Dim q1 = From bTBus As CyneVex.BTBus In lcCacheBTInstallation.GetBTBuss()
                                                             Where lcFunctionnal.lcEquals(bTBus)
                                                             Select bTBus
                                                        ' Count runs the query once and the For Each runs it
                                                        ' again. With several matching buses the loop has no
                                                        ' Exit For, so the last match sets ID_Bus.
                                                        If q1.Count > 0 Then
                                                            For Each bTBus As CyneVex.BTBus In q1
                                                                lcFunctionnal.ID_Bus = bTBus.Id_Bus
                                                            Next
                                                        End If
                                                        ' A device whose bus is not found in the cached
                                                        ' installation stops the whole import, not just this
                                                        ' entry.
                                                        If lcFunctionnal.ID_Bus = 0 Then
                                                            Throw New Exception("Impossible find Bus for Item")
                                                        End If

                                                        Dim lcSystemId As Integer

                                                        ' Each row of lcDT_AS_KEY_OBJECT_SYSTEM_BUS accepted
                                                        ' by lcEquals names, in its id_system column, a
                                                        ' system for this entry. Every such row is
                                                        ' processed, and having no row at all aborts the
                                                        ' import.
                                                        Dim q3 = From r As DataRow In lcDT_AS_KEY_OBJECT_SYSTEM_BUS
                                                             Where lcFunctionnal.lcEquals(r)
                                                             Select r
                                                        If q3.Count > 0 Then
                                                            For Each row As DataRow In q3
                                                                ' The filter pairs this entry with one id_system
                                                                ' value, so q2 can look for that system among the
                                                                ' BTSystems of the cached buses.
                                                                Dim lcBTBusFilterSystem As New BTBusFilterSystem(lcMyInsertInfo, row("id_system"))
                                                                Dim q2 = From bTBus As CyneVex.BTBus In lcCacheBTInstallation.GetBTBuss()
                                                             From bTSystem In bTBus.BTSystems
                                                             Where lcBTBusFilterSystem.lcEquals(bTBus, bTSystem)
                                                             Select bTSystem

                                                                If q2.Count = 0 Then
                                                                    ' No existing system was found, so one is created on
                                                                    ' the device's ID_RT_Bus with the collection
                                                                    ' description. Any result other than enNoError
                                                                    ' aborts the import.
                                                                    Select Case ACTNewSystem(lcMyInsertInfo.Device.ID_RT_Bus, lcBTBusFilterSystem.ID_OBJECT_SYSTEM, lcMyInterfaceDesc, lcSystemId)
                                                                        Case enNewSystem.enNoError
                                                                        Case Else
                                                                            Throw New Exception("Impossible create system for Item")
                                                                    End Select
                                                                Else
                                                                    ' Only the first matching system is ever touched. A
                                                                    ' successful update exits the loop, and any other
                                                                    ' result throws before a second match is reached.
                                                                    For Each bTSystem As CyneVex.BTSystem In q2
                                                                        lcSystemId = bTSystem.ID_RT_System
                                                                        Select Case ACTUpdateSystem(lcSystemId, lcMyInterfaceDesc)
                                                                            Case enUpdateSystem.enNoError
                                                                                Exit For
                                                                            Case Else
                                                                                Throw New Exception("Impossible update system for Item")

                                                                        End Select
                                                                    Next
                                                                End If
                                                            Next
                                                        Else
                                                            Throw New Exception("Impossible find System for Item")
                                                        End If

                                                        ' The first runtime object accepted by lcEquals
                                                        ' wins. Its id is needed later for the bus link, and
                                                        ' its SLOT is kept on lcFunctionnal, which also
                                                        ' evaluates the key-object queries that follow.
                                                        Dim Id_rt_object As Integer = 0
                                                        lcFunctionnal.lcSlot = 0
                                                        Dim q5 = From r As cRT_OBJECT In lcList_Id_OBJECT.AsEnumerable
                                                             Where lcFunctionnal.lcEquals(r)
                                                             Select r
                                                        If q5.Count > 0 Then
                                                            For Each row As cRT_OBJECT In q5
                                                                Id_rt_object = row.ID_RT_OBJECT
                                                                lcFunctionnal.lcSlot = row.SLOT
                                                                Exit For
                                                            Next
                                                        Else
                                                            Throw New Exception("Impossible find ID_OBJECT")
                                                        End If

                                                        Dim lcKeyObjectMain As CyneVex.KeyObject = Nothing
                                                        ' Looks for the key object on the device just read.
                                                        ' The first match gets KO_USER_DESC, and because it
                                                        ' belongs to lcMyInsertInfo.Device, the change is
                                                        ' saved by ACTUpdateDevice below.
                                                        Dim q6 = From r As CyneVex.KeyObject In lcMyInsertInfo.Device.KeyObjects.AsEnumerable
                                                             Where lcFunctionnal.lcEquals(r)
                                                             Select r
                                                        If q6.Count > 0 Then
                                                            For Each row As CyneVex.KeyObject In q6
                                                                row.User_Descr = lcMyKO_USER_DESC
                                                                lcKeyObjectMain = row
                                                                Exit For
                                                            Next
                                                        Else
                                                            Throw New Exception("Impossible find ID_OBJECT")
                                                        End If

                                                        ' First save. It stores the new description and
                                                        ' ID_RT_Bus_Out before the Adv step, so a later
                                                        ' failure in that step leaves this save in place.
                                                        Select Case ACTUpdateDevice(lcMyInsertInfo.Device)
                                                            Case enRetriveUpdateDevice.enNoError
                                                            Case Else
                                                                Throw New Exception(String.Format("Impossible apply UpdateDevice for ITEM_ID:{0}", lcItemId))
                                                        End Select

                                                        ' Only devices in Adv configuration mode get the
                                                        ' extra evaluation step; other modes go straight to
                                                        ' the bus link.
                                                        Select Case lcMyInsertInfo.Device.ConfigMode
                                                            Case CyneVex.ConfigModeEnum.Adv
                                                                Dim lcMyOriginalDevice As CyneVex.BTDevice = Nothing
                                                                Dim lcMyNewDevice As CyneVex.BTDevice = Nothing
                                                                ' The renumbering below is applied to the result of
                                                                ' CloneObject, and that result is the
                                                                ' original-device input of the evaluation.
                                                                lcMyOriginalDevice = CloneObject(lcMyInsertInfo.Device)

                                                                ' Same key-object filter as before, now on the
                                                                ' cloned device. Its first match takes KEY_Object as
                                                                ' both ID_Object and Name.
                                                                Dim q6C = From r As CyneVex.KeyObject In lcMyOriginalDevice.KeyObjects.AsEnumerable
                                                             Where lcFunctionnal.lcEquals(r)
                                                             Select r
                                                                If q6C.Count > 0 Then
                                                                    For Each row As CyneVex.KeyObject In q6C
                                                                        row.ID_Object = lcMyInsertInfo.KEY_Object
                                                                        row.Name = lcMyInsertInfo.KEY_Object
                                                                        Exit For
                                                                    Next
                                                                Else
                                                                    Throw New Exception("Impossible find ID_OBJECT")
                                                                End If

                                                                ' The evaluation produces lcMyNewDevice from the
                                                                ' renumbered clone. That result, not the clone, is
                                                                ' what the next call saves.
                                                                Select Case ACTEvaluateDeviceAdvToAdvConf(lcMyOriginalDevice, lcMyNewDevice)
                                                                    Case enEvaluateDeviceAdvToAdvConf.enNoError
                                                                    Case Else
                                                                        Throw New Exception("Impossible EvaluateDeviceAdvToAdvConf for ID_RT_DEVICE:" & lcMyInsertInfo.Device.ID_RT_Device)
                                                                End Select
                                                                ' Second save for Adv devices. If it fails, the
                                                                ' import aborts, but the first save above has
                                                                ' already been applied.
                                                                Select Case ACTUpdateDevice(lcMyNewDevice)
                                                                    Case enRetriveUpdateDevice.enNoError
                                                                    Case Else
                                                                        Throw New Exception(String.Format("Impossible apply UpdateDevice for ITEM_ID:{0}", lcItemId))
                                                                End Select
                                                        End Select

                                                        ' INSERIMENTO INTERFACCIA CON BUS
                                                        If lcIdRTBusOut > 0 Then
                                                            ' Reached only when BUS_OUT mapped to a runtime bus.
                                                            ' For example, BUS_OUT 3 with lcDict_BUSES(3) = 17
                                                            ' calls ACTUpdateInterface(Id_rt_object, 17).
                                                            ' BUS_OUT 0, or a 3 that is absent from the
                                                            ' dictionary, leaves 0 and no link is written.
                                                            Select Case ACTUpdateInterface(Id_rt_object, lcIdRTBusOut)
                                                                Case enUpdateInterface.enNoError

                                                                Case Else
                                                                    Throw New Exception("Impossible to insert conncetion between bus")

                                                            End Select

                                                        End If

                                                    Case Else
                                                        ' A failed device read skips this entry with a
                                                        ' warning. For an unknown item the same warning is
                                                        ' written twice, once above and once here.
                                                        Ins2Log("ImportAPARTMENT_FUNCTIONS_KO", String.Format("%%%%%%%%%%%% WARNING %%%%%%%%%%%%:ID_RT_DEVICE not found for ID_Object {0}", lcMyInsertInfo.ID_Object))
                                                End Select
                                        End Select
                                    Next
                                ' SYSTEM entries only update key-object descriptions and, in Adv
                                ' mode, renumber key objects. There is no bus, system or interface
                                ' handling in this branch.
                                Case "SYSTEM"
                                    For Each fonnNode As XmlNode In fonNode.ChildNodes
                                        Select Case UCase(fonnNode.Name)
                                            Case "COLLECTION_OBJECTS"
                                                For Each fonnnNode As XmlNode In fonnNode.ChildNodes
                                                    Select Case UCase(fonnnNode.Name)
                                                        Case "OBJECT"

                                                            ' Each OBJECT starts from zero values. KEY_OBJECT is
                                                            ' kept in the local lcKey_Object rather than on the
                                                            ' info object, and it is used only in the Adv step.
                                                            Dim lcMyInsertInfoSub As IMPORT_KO_INFO_SUB = New IMPORT_KO_INFO_SUB
                                                            lcMyInsertInfoSub.ID_Object = 0
                                                            Dim lcKey_Object As Integer = 0
                                                            Dim lcItemId As Integer = 0
                                                            Dim lcMyKO_USER_DESC As String = ""
                                                            Dim lcNRID As Integer = 0

                                                            For Each fonnnNode_1 As XmlNode In fonnnNode.ChildNodes
                                                                Select Case UCase(fonnnNode_1.Name)
                                                                    Case "ID_OBJECT"
                                                                        lcMyInsertInfoSub.ID_Object = Val(fonnnNode_1.InnerXml)
                                                                    Case "KEY_OBJECT"
                                                                        lcKey_Object = Val(fonnnNode_1.InnerXml)
                                                                    Case "ID_ITEM"
                                                                        lcItemId = Val(fonnnNode_1.InnerXml)
                                                                    Case "KO_USER_DESC"
                                                                        lcMyKO_USER_DESC = fonnnNode_1.InnerText
                                                                    Case "NR_ID"
                                                                        lcNRID = Val(fonnnNode_1.InnerXml)
                                                                End Select
                                                            Next

                                                            Dim Id_rt_device As Integer = 0
                                                            Try
                                                                If lcDict_ITEM.ContainsKey(lcItemId) Then
                                                                    Id_rt_device = lcDict_ITEM(lcItemId)
                                                                End If
                                                            Catch ex As Exception
                                                            End Try

                                                            ' Here an unknown item skips only this OBJECT and
                                                            ' moves on to the next sibling, unlike the interface
                                                            ' branch, which still tries the device read.
                                                            If Id_rt_device = 0 Then
                                                                Ins2Log("ImportAPARTMENT_FUNCTIONS_KO", String.Format("%%%%%%%%%%%% WARNING %%%%%%%%%%%%:ID_RT_DEVICE not found for ID_Object {0}", lcMyInsertInfoSub.ID_Object))
                                                                Continue For
                                                            End If

                                                            ' FunctionnalKeyObject provides the lcEquals filters
                                                            ' for this branch and is built on IMPORT_KO_INFO_SUB
                                                            ' instead of IMPORT_KO_INFO.
                                                            Dim lcFunctionnal As FunctionnalKeyObject = New FunctionnalKeyObject
                                                            lcFunctionnal.ItemInfoSub = lcMyInsertInfoSub

                                                            Dim lcMyDevice As CyneVex.BTDevice = Nothing
                                                            ' A failed read is fatal in this branch and ends the
                                                            ' whole import, whereas the interface branch logs a
                                                            ' warning and skips the entry.
                                                            Select Case ACTReadDeviceDetail(Id_rt_device, lcMyDevice)
                                                                Case enReadDeviceDetail.enNoError
                                                                Case Else
                                                                    Throw New Exception(String.Format("Impossible insert DEVICE with ITEM_ID:{0}", lcItemId))
                                                            End Select

                                                            Dim Id_rt_object As Integer = 0
                                                            lcFunctionnal.lcSlot = 0
                                                            ' The first matching runtime object wins. Its SLOT
                                                            ' is stored on lcFunctionnal before the key-object
                                                            ' queries, which are filtered through the same
                                                            ' object.
                                                            Dim q5 = From r As cRT_OBJECT In lcList_Id_OBJECT.AsEnumerable
                                                                 Where lcFunctionnal.lcEquals(r)
                                                                 Select r
                                                            If q5.Count > 0 Then
                                                                For Each row As cRT_OBJECT In q5
                                                                    Id_rt_object = row.ID_RT_OBJECT
                                                                    lcFunctionnal.lcSlot = row.SLOT
                                                                    Exit For
                                                                Next
                                                            Else
                                                                Throw New Exception("Impossible find ID_OBJECT")
                                                            End If

                                                            Dim lcKeyObjectMain As CyneVex.KeyObject = Nothing
                                                            ' The description goes onto the first matching key
                                                            ' object of the device read above and is saved by
                                                            ' the ACTUpdateDevice call that follows.
                                                            Dim q6 = From r As CyneVex.KeyObject In lcMyDevice.KeyObjects.AsEnumerable
                                                                 Where lcFunctionnal.lcEquals(r)
                                                                 Select r
                                                            If q6.Count > 0 Then
                                                                For Each row As CyneVex.KeyObject In q6
                                                                    row.User_Descr = lcMyKO_USER_DESC
                                                                    lcKeyObjectMain = row
                                                                    Exit For
                                                                Next
                                                            Else
                                                                Throw New Exception("Impossible find ID_OBJECT")
                                                            End If

                                                            ' First save. It stays applied even if the Adv step
                                                            ' below throws.
                                                            Select Case ACTUpdateDevice(lcMyDevice)
                                                                Case enRetriveUpdateDevice.enNoError
                                                                Case Else
                                                                    Throw New Exception(String.Format("Impossible apply UpdateDevice for ITEM_ID:{0}", lcItemId))
                                                            End Select

                                                            ' Devices in any mode other than Adv are finished
                                                            ' after the first save.
                                                            Select Case lcMyDevice.ConfigMode
                                                                Case CyneVex.ConfigModeEnum.Adv
                                                                    Dim lcMyOriginalDevice As CyneVex.BTDevice = Nothing
                                                                    Dim lcMyNewDevice As CyneVex.BTDevice = Nothing
                                                                    ' The renumbering is applied to the value returned
                                                                    ' by CloneObject, which is passed as the
                                                                    ' original-device input to the evaluation.
                                                                    lcMyOriginalDevice = CloneObject(lcMyDevice)

                                                                    Dim q6C = From r As CyneVex.KeyObject In lcMyOriginalDevice.KeyObjects.AsEnumerable
                                                                Where lcFunctionnal.lcEquals(r)
                                                                Select r
                                                                    If q6C.Count > 0 Then
                                                                        For Each row As CyneVex.KeyObject In q6C
                                                                            ' lcKey_Object becomes both ID_Object and Name of
                                                                            ' the first matching key object. An OBJECT without a
                                                                            ' KEY_OBJECT child sets them from 0.
                                                                            row.ID_Object = lcKey_Object
                                                                            row.Name = lcKey_Object
                                                                            Exit For
                                                                        Next
                                                                    Else
                                                                        Throw New Exception("Impossible find ID_OBJECT")
                                                                    End If

                                                                    ' lcMyNewDevice, produced by the evaluation, is what
                                                                    ' the second ACTUpdateDevice saves. A failure in
                                                                    ' either call aborts the import after the first save
                                                                    ' has already gone through.
                                                                    Select Case ACTEvaluateDeviceAdvToAdvConf(lcMyOriginalDevice, lcMyNewDevice)
                                                                        Case enEvaluateDeviceAdvToAdvConf.enNoError
                                                                        Case Else
                                                                            Throw New Exception("Impossible EvaluateDeviceAdvToAdvConf for ID_RT_DEVICE:" & lcMyDevice.ID_RT_Device)
                                                                    End Select
                                                                    Select Case ACTUpdateDevice(lcMyNewDevice)
                                                                        Case enRetriveUpdateDevice.enNoError
                                                                        Case Else
                                                                            Throw New Exception(String.Format("Impossible apply UpdateDevice for ITEM_ID:{0}", lcItemId))
                                                                    End Select

                                                            End Select
                                                    End Select

                                                Next
                                        End Select
                                    Next
                            End Select
                        Next


                End Select
            Next

            ' Reached only when no exception was thrown. Entries skipped with a warning still
            ' count as success.
            Ins2Log("ImportAPARTMENT_FUNCTIONS_KO", "Procedure Ok")
            Return True
        Catch ex As Exception
            ' ex.ToString includes the exception type, message and stack trace, so the specific
            ' "Impossible ..." text thrown above appears in the log.
            Ins2Log("ImportAPARTMENT_FUNCTIONS_KO", ex.ToString)
            Return False
        End Try
    End Function

End Class
