' Rebuilds the key-object layout of a device that is already in advanced configuration mode. It
' compares the device with a reference device (RTBTDevice), the first cached device whose Model
' equals the device's catalogue item. The input is cloned into the ByRef output, and a slot map is
' filled with a running key-object number, first from the reference device's key objects and then,
' for slots still free, from the STATUS 0 rows of AS_OBJECT_ITEM. Once every slot is covered, the
' output's key objects are rebuilt in slot order, take user data from matching input key objects,
' are translated and are tied to a collection. Preconditions are an initialised library, loaded
' installation and device caches, and the EN_DEVICE and EN_KEY_OBJECT tables held by the class;
' every outcome is reported as an enEvaluateDeviceAdvToAdvConf value.
Imports CalraVia.Core.v3
Imports CalraVia.Core.v3.Tool
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Security.Cryptography

Partial Public Class ConnectorInterface


#Region " Evaluate Device Adv To Adv Configuration "

    ''' <summary>
    ''' Returns enNoError only when every slot of the output device is occupied and the SlotsSize
    ''' values of its key objects add up to its Slots count. On an early return BTDeviceOut is
    ''' either left as the caller passed it or holds a partly rebuilt clone, so it is meaningful
    ''' only on enNoError.
    ''' </summary>
    Private Function ACTEvaluateDeviceAdvToAdvConf(ByVal BTDeviceIn As CyneVex.BTDevice, _
                                                   ByRef BTDeviceOut As CyneVex.BTDevice) _
                                                   As enEvaluateDeviceAdvToAdvConf
        Ins2Log("EvaluateDeviceAdvToAdvConf", "========= Start procedure =========")
        ' Any exception thrown in the block, such as a failed cast or a missing column, is logged
        ' by the Catch and turned into enGenericError.
        Try
            '====================================================================
            ' CheckDataBase
            '====================================================================
            ' check lib initialized
            If lcLibInit = False Then
                Ins2Log("EvaluateDeviceAdvToAdvConf", "Lib not Init")
                ' This is the only precondition that maps to enLibNotInit.
                Return enEvaluateDeviceAdvToAdvConf.enLibNotInit
            End If

            ' check project is selected
            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("EvaluateDeviceAdvToAdvConf", "Project not Init")
                ' A missing installation cache and a missing device cache (below) return the same
                ' code and write the same log text.
                Return enEvaluateDeviceAdvToAdvConf.enProjectNotinitialise
            End If

            ' check devices is getted
            If lcCacheBtDevice Is Nothing Then
                Ins2Log("EvaluateDeviceAdvToAdvConf", "Project not Init")
                Return enEvaluateDeviceAdvToAdvConf.enProjectNotinitialise
            End If
            '====================================================================
            ' Check device in Adv Mode
            '====================================================================
            If BTDeviceIn.ConfigMode <> CyneVex.ConfigModeEnum.enConfMode_Advanced Then
                ' Devices not yet in advanced mode are rejected without a log entry.
                Return enEvaluateDeviceAdvToAdvConf.enDeviceNotInAdvConf
            End If

            '=================================================================================================================
            ' Initialize Object for check parameters	
            '=================================================================================================================
            Dim DeviceID_Item As Integer
            ' Declared here but only used as the loop variable of the final pass over the output
            ' key objects.
            Dim Kon As CyneVex.KeyObject

            '=================================================================================================================
            ' Get Catalogue ID_ITEM for BTDevices from Table EN_DEVICE	
            '=================================================================================================================

            Dim BTDeviceEnumerableRowCollection = (From bt As System.Data.DataRow In lcDT_EN_DEVICE.AsEnumerable() _
                                                          Where bt.Field(Of Integer)("ID_DEVICE") = BTDeviceIn.ID_Device _
                                                          Select bt)

            ' No EN_DEVICE row for the device ID means there is no catalogue item to look up, so
            ' this counts as bad input.
            If BTDeviceEnumerableRowCollection.Count = 0 Then
                Return enEvaluateDeviceAdvToAdvConf.enDataInputError
            End If

            ' Only the first matching row is read; its ID_ITEM selects the reference device and is
            ' later the key for the AS_OBJECT_ITEM conditions.
            For Each dr As DataRow In BTDeviceEnumerableRowCollection
                DeviceID_Item = dr("ID_ITEM")
                Exit For
            Next

            '=================================================================================================================
            ' Get RTBTDevice	
            '=================================================================================================================
            Dim RTBTDevice As CyneVex.BTDevice = Nothing
            ' The reference device's key objects decide which slots start a key object and which
            ' ID_Object is expected there.
            Dim BTDevicesEnumerableRowCollection As IEnumerable(Of CyneVex.BTDevice) _
                                               = (From bt As CyneVex.BTDevice In lcCacheBtDevice _
                                                Where bt.Model = DeviceID_Item _
                                                Select bt)
            If BTDevicesEnumerableRowCollection.Count = 0 Then
                Return enEvaluateDeviceAdvToAdvConf.enDeviceNotFound
            End If

            ' Only the first cached device with that Model is used, even if several match.
            For Each dev As CyneVex.BTDevice In BTDevicesEnumerableRowCollection
                RTBTDevice = dev
                Exit For
            Next

            If RTBTDevice Is Nothing Then
                Return enEvaluateDeviceAdvToAdvConf.enDeviceNotFound
            End If

            ' BTDeviceOut is assigned only here, so all earlier returns leave the caller's value
            ' untouched. Later edits go through BTDeviceOut, and BTDeviceIn is read again in the
            ' final pass for position, description, room and system.
            BTDeviceOut = CloneObject(BTDeviceIn)

            '=================================================================================================================
            ' Prepare datatable KO
            '=================================================================================================================

            ' lista KO processing
            Dim listKOnew As New List(Of CyneVex.KeyObject)

            ' list slot processing
            Dim SlotEvaluate(BTDeviceOut.Slots) As Integer

            '=================================================================================================================
            ' Evaluate all KO
            ' and ADV KO
            '=================================================================================================================
            Dim IDKO As Integer = 0
            ' SlotEvaluate runs from 0 to Slots, but only 1 to Slots is used: each entry holds the
            ' number of the key object covering that slot, and 0 means free. Sorting by slot hands
            ' out numbers in slot order. Example: a 2-slot object at slot 1 and a 1-slot object at
            ' slot 3 give the map 1,1,2.
            Dim KeyObjectsRTDev = From ko In RTBTDevice.GetKeyObjects Order By ko.Slot
                                  Select ko

            ' A reference device with no key objects at all ends the method with enDeviceNotFound.
            If KeyObjectsRTDev.Count > 0 Then
                For Each RTko As CyneVex.KeyObject In KeyObjectsRTDev
                    Dim RTkoSlot As Integer = RTko.Slot
                    ' Output key objects at the reference slot. Because of the Exit For at the end
                    ' of the body, only the first is examined. A slot with no output key object
                    ' keeps map entry 0, to be filled from the condition table or to fail the
                    ' final free-slot check.
                    Dim BTDevicesKeyObject = (From ko As CyneVex.KeyObject In BTDeviceOut.GetKeyObjects _
                                       Where ko.Slot = RTkoSlot _
                                       Select ko)
                    If KeyObjectsRTDev.Count > 0 Then
                        For Each dev As CyneVex.KeyObject In BTDevicesKeyObject
                            ' When the ID_Object values match, the existing key object is kept and
                            ' renumbered. When they differ, it is replaced by a fresh catalogue
                            ' key object built for the output's own ID_Object with default
                            ' configuration.
                            If RTko.ID_Object = dev.ID_Object Then
                                '=================================================================================================================
                                ' add ADV CH to listKO
                                '=================================================================================================================

                                Dim KO_ID_Item As Integer

                                ' ADD NO ADV KO
                                IDKO = IDKO + 1
                                ' The key object takes the next number. Its conversion rule is
                                ' cleared to 0 and filled in the final pass from AS_OBJECT_ITEM,
                                ' and its ID_Object becomes its name.
                                SlotEvaluate(RTkoSlot) = IDKO
                                dev.ID_RT_Object = IDKO
                                dev.id_conv_rule = 0
                                dev.Name = dev.ID_Object
                                KO_ID_Item = dev.ID_Object
                                ' The slot width comes from the EN_KEY_OBJECT row for this
                                ' ID_Object. A missing row returns enDeviceNotFound, and if
                                ' several rows match, the last SLOTS value is kept.
                                Dim DTListKeyObjectEnumerableRowCollection = (From bt As System.Data.DataRow In lcDT_EN_KEY_OBJECT.AsEnumerable() _
                                                                           Where bt.Field(Of Integer)("ID_ITEM") = KO_ID_Item _
                                                                           Select bt)
                                If DTListKeyObjectEnumerableRowCollection.Count = 0 Then
                                    Return enEvaluateDeviceAdvToAdvConf.enDeviceNotFound
                                End If

                                Dim SlotsInKO As Integer
                                For Each dr As DataRow In DTListKeyObjectEnumerableRowCollection
                                    SlotsInKO = dr("SLOTS")
                                    dev.SlotsSize = SlotsInKO
                                Next

                                ' listKOnew gets the CloneObject result rather than dev itself,
                                ' and the final pass builds the output only from listKOnew
                                ' entries.
                                Dim NoAdvKOClone As CyneVex.KeyObject = CloneObject(dev)
                                listKOnew.Add(NoAdvKOClone)
                                ' The following SlotsSize-1 slots take the same number. Example: a
                                ' 3-slot object at slot 2 marks slots 2, 3 and 4 with one number.
                                If dev.SlotsSize > 1 Then
                                    For i As Integer = RTkoSlot + 1 To RTkoSlot + dev.SlotsSize - 1
                                        SlotEvaluate(i) = IDKO
                                    Next
                                End If
                            Else

                                '=================================================================================================================
                                ' Evaluate Adv KO
                                '=================================================================================================================

                                ' get KeyObject catalogue
                                Dim ko = New CyneVex.CatalogueKeyObject()
                                ' Catalogue detail is fetched for the output key object's
                                ' ID_Object on this device, converted with CopyTo and given
                                ' defaults by MakeKODefaultConfig. A failure at any of these steps
                                ' returns enDataInputError.
                                Dim kocRetVal = ACTRetriveKeyobjectCatalogueDetail(dev.ID_Object, _
                                                                                   BTDeviceOut.ID_Device, _
                                                                                   ko)
                                If kocRetVal <> enRetriveKeyobjectCatalogueDetail.enNoError Then
                                    Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                End If

                                ' convert in cynevex.keyobject
                                Dim ko2 As New CyneVex.KeyObject()
                                Dim ret = (CType(ko, CyneVex.CatalogueKeyObject)).CopyTo(ko2)
                                If Not ret Then
                                    Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                End If
                                Dim kolclone As CyneVex.KeyObject = CloneObject(ko2)

                                ' make default config valued
                                ret = MakeKODefaultConfig(kolclone)
                                If Not ret Then
                                    Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                End If

                                Dim ka As CyneVex.KeyObject
                                ka = dev
                                ' The old key object is removed first, then the output key objects
                                ' sitting in the extra slots the new object will span.
                                BTDeviceOut.KeyObjects.Remove(ka)
                                '=================================================================================================================
                                'Elimino gli ex CH 
                                '=================================================================================================================
                                If kolclone.SlotsSize > 1 Then
                                    ' For each spanned slot only the first output key object found
                                    ' there is removed.
                                    For i As Integer = RTkoSlot + 1 To RTkoSlot + kolclone.SlotsSize - 1
                                        Dim SlotToRemove As Integer = i
                                        Dim DevicesKeyObject = (From DevKO As CyneVex.KeyObject In BTDeviceOut.GetKeyObjects _
                                                           Where DevKO.Slot = SlotToRemove _
                                                           Select DevKO)
                                        If DevicesKeyObject.Count > 0 Then
                                            For Each devKeyObjectDel As CyneVex.KeyObject In DevicesKeyObject
                                                ka = devKeyObjectDel
                                                BTDeviceOut.KeyObjects.Remove(ka)
                                                Exit For
                                            Next
                                        End If
                                    Next

                                End If
                                '=================================================================================================================
                                'elimino il vecchio CH e lo aggiungo con le modifiche
                                '=================================================================================================================
                                BTDeviceOut.KeyObjects.Add(kolclone)
                                ' The new object is placed at the reference slot. Its description
                                ' and room are provisional, because the final pass copies them
                                ' from any input key object at the same slot.
                                kolclone.Slot = RTkoSlot
                                kolclone.User_Descr = ko.Desc   ' reset description from light catalogue
                                kolclone.ID_RT_Room = lcDefaultID_RT_ROOM
                                kolclone.Enable = True

                                ' Numbering and slot marking follow the same steps as the matching
                                ' branch. listKOnew receives a clone of kolclone, while kolclone
                                ' stays in BTDeviceOut.KeyObjects until that list is cleared.
                                IDKO = IDKO + 1
                                kolclone.ID_RT_Object = IDKO
                                SlotEvaluate(RTkoSlot) = IDKO
                                listKOnew.Add(CloneObject(kolclone))
                                If kolclone.SlotsSize > 1 Then
                                    For i As Integer = RTkoSlot + 1 To RTkoSlot + kolclone.SlotsSize - 1
                                        SlotEvaluate(i) = IDKO
                                    Next
                                End If
                            End If
                            ' Whichever branch ran, only the first output key object at this slot
                            ' is handled.
                            Exit For
                        Next
                    End If
                Next
            Else
                Return enEvaluateDeviceAdvToAdvConf.enDeviceNotFound
            End If

            '=================================================================================================================
            ' Evaluate Adv Condition in ADV KO
            '=================================================================================================================
            Dim countKOadd As Integer = 0
            ' Slots still free after the reference pass. The condition table is read only if there
            ' are some, so KODT and DS can still be Nothing afterwards; the final pass handles
            ' that.
            For i As Integer = 1 To UBound(SlotEvaluate)
                If SlotEvaluate(i) = 0 Then
                    countKOadd = countKOadd + 1
                End If
            Next

            Dim KODT As DataTable = Nothing
            Dim DS As DataSet = Nothing
            If countKOadd > 0 Then '
                Ins2Log("EvaluateDeviceAdvToAdvConf", "Get data from AS_OBJECT_ITEM and get list for KO")
                ' GetConditionbyID_ITEM fills DS for the device's catalogue item. Both a failed
                ' call and an empty AS_OBJECT_ITEM table return enDataInputError.
                Dim retValGetCondition As SqlConnector.enResultGetConditionbyID_ITEM = _
                    lcSqlConnector.GetConditionbyID_ITEM(DeviceID_Item, DS)
                If retValGetCondition = SqlConnector.enResultGetConditionbyID_ITEM.enNoError Then
                    KODT = DS.Tables("AS_OBJECT_ITEM")
                    If KODT.Rows.Count > 0 Then
                        Ins2Log("EvaluateDeviceAdvToAdvConf", "Evaluate DEFAULT Condition")

                        ' Only STATUS 0 rows are candidates, taken in ascending KEY_OBJECT order.
                        ' When two rows name the same free FIRST_SLOT, the lower KEY_OBJECT takes
                        ' it and the other finds the slot occupied.
                        Dim DrEnumerableRowCollectionKeyObject = (From bt As System.Data.DataRow In KODT.AsEnumerable _
                                        Where bt.Field(Of Integer)("STATUS") = 0 _
                                        Order By bt.Field(Of Integer)("KEY_OBJECT") _
                                        Select bt)

                        If DrEnumerableRowCollectionKeyObject.Count > 0 Then
                            '=================================================================================================================
                            ' for all action in config advanced
                            '=================================================================================================================
                            For Each drKeyObject As DataRow In DrEnumerableRowCollectionKeyObject

                                Dim KeyObjectItem As Integer
                                Dim drData As System.Data.DataRow = drKeyObject
                                Dim KeyObjectChk As Boolean = False
                                KeyObjectItem = drData("KEY_OBJECT")
                                ' CONDITION is only written to the log; it plays no part in
                                ' choosing or placing the key object below.
                                Dim Condition As String = ""
                                If Not IsDBNull(drData("CONDITION")) Then
                                    Condition = drData("CONDITION")
                                End If
                                '=================================================================================================================
                                ' for all KeyObject Adv
                                '=================================================================================================================
                                Ins2Log("EvaluateDeviceAdvToAdvConf",
                                        String.Format("Evaluate Condition KEY_OBJECT:{0} CONDITION:{1}",
                                        drData("KEY_OBJECT"), Condition))

                                ' A row without FIRST_SLOT aborts the whole method with
                                ' enDeviceNotFound, even if earlier rows already filled slots. Val
                                ' turns a non-numeric value into 0, and such a row then places
                                ' nothing.
                                Dim FirstSlot As Integer = 0
                                If Not IsDBNull(drData("FIRST_SLOT")) Then
                                    FirstSlot = Val(drData("FIRST_SLOT"))
                                Else
                                    Return enEvaluateDeviceAdvToAdvConf.enDeviceNotFound
                                End If
                                ' The free slots are recounted before each row, so the loop ends
                                ' as soon as every slot is taken.
                                countKOadd = 0
                                For i As Integer = 1 To UBound(SlotEvaluate)
                                    If SlotEvaluate(i) = 0 Then
                                        countKOadd = countKOadd + 1
                                    End If
                                Next
                                If countKOadd <= 0 Then
                                    Exit For
                                End If
                                ' Only the slot equal to FirstSlot can receive this row's key
                                ' object, and only if it is free. FirstSlot 0, or an occupied
                                ' FirstSlot, skips the row.
                                For i As Integer = 1 To UBound(SlotEvaluate)
                                    Dim InsertCheck As Boolean = False
                                    If FirstSlot > 0 Then
                                        If SlotEvaluate(i) = 0 And i = FirstSlot Then
                                            InsertCheck = True
                                        End If
                                    End If
                                    If InsertCheck Then
                                        Dim DrEnumerableRowCollection = (From bt As System.Data.DataRow In lcDT_EN_KEY_OBJECT.AsEnumerable() _
                                                                      Where bt.Field(Of Integer)("ID_ITEM") = KeyObjectItem _
                                                                      Select bt)
                                        ' The row's KEY_OBJECT must exist in EN_KEY_OBJECT;
                                        ' otherwise the input is treated as inconsistent.
                                        If DrEnumerableRowCollection.Count = 0 Then
                                            Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                        End If
                                        For Each dr As DataRow In DrEnumerableRowCollection
                                            ' A catalogue entry with SLOTS 0 or less places
                                            ' nothing.
                                            If dr("SLOTS") > 0 Then
                                                countKOadd = 0
                                                ' Example: with map 1,0,0,2 and FirstSlot 2, the
                                                ' scan stops at slot 4 with a count of 2. A 2-slot
                                                ' object then fits; a 3-slot one does not and the
                                                ' row is skipped.
                                                For itmp As Integer = i To UBound(SlotEvaluate)
                                                    If SlotEvaluate(itmp) <> 0 Then
                                                        Exit For
                                                    End If
                                                    countKOadd = countKOadd + 1
                                                Next
                                                ' The count covers the consecutive free slots
                                                ' starting at FirstSlot, which the loop at 348
                                                ' fills with SlotsSize entries.
                                                If countKOadd >= dr("SLOTS") Then
                                                    Dim ko = New CyneVex.CatalogueKeyObject()
                                                    ' The catalogue key object is built as in the
                                                    ' replacement branch above, with the same error
                                                    ' returns.
                                                    Dim kocRetVal = ACTRetriveKeyobjectCatalogueDetail(KeyObjectItem, _
                                                                                                   BTDeviceOut.ID_Device, _
                                                                                                   ko)
                                                    If kocRetVal <> enRetriveKeyobjectCatalogueDetail.enNoError Then
                                                        Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                                    End If
                                                    ' convert in cynevex.keyobject
                                                    Dim ko2 As New CyneVex.KeyObject()
                                                    Dim ret = (CType(ko, CyneVex.CatalogueKeyObject)).CopyTo(ko2)
                                                    If Not ret Then
                                                        Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                                    End If
                                                    Dim kolclone As CyneVex.KeyObject = CloneObject(ko2)

                                                    ' make default config valued
                                                    ret = MakeKODefaultConfig(kolclone)
                                                    ' The conversion rule comes from the condition row,
                                                    ' so the final pass keeps it unless it is 0.
                                                    kolclone.id_conv_rule = drData("id_conv_rule")
                                                    kolclone.User_Descr = ko.Desc   ' reset description from light catalogue
                                                    kolclone.ID_RT_Room = lcDefaultID_RT_ROOM
                                                    kolclone.Enable = True
                                                    IDKO = IDKO + 1
                                                    kolclone.ID_RT_Object = IDKO

                                                    ' The MakeKODefaultConfig result is checked only
                                                    ' after the fields and the number are set; a failure
                                                    ' still ends the method with enDataInputError.
                                                    If Not ret Then
                                                        Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                                    End If
                                                    ' kolclone itself goes into listKOnew. The Slot set
                                                    ' just after is temporary and is replaced by the map
                                                    ' position in the final pass.
                                                    listKOnew.Add(kolclone)
                                                    kolclone.Slot = BTDeviceOut.GetKeyObjects.Count
                                                    Dim nPos As Integer = 0
                                                    For havaSlotsinKeyObjectinSO As Integer = 1 To kolclone.SlotsSize
                                                        SlotEvaluate(i + nPos) = IDKO
                                                        nPos = nPos + 1
                                                    Next
                                                    Ins2Log("EvaluateDeviceAdvToAdvConf", "Condition valid")
                                                    ' Leaves the EN_KEY_OBJECT rows loop after one
                                                    ' placement. The slot loop goes on, but no other
                                                    ' index equals FirstSlot.
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                            Next
                        End If

                    Else
                        Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                    End If
                Else
                    Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                End If
            End If
            ' A slot still free at this point is covered by neither the reference device nor any
            ' condition row.
            countKOadd = 0
            For i As Integer = 1 To UBound(SlotEvaluate)
                If SlotEvaluate(i) = 0 Then
                    countKOadd = countKOadd + 1
                End If
            Next
            If countKOadd > 0 Then
                ' Incomplete coverage is reported as a database data problem rather than as bad
                ' input.
                Return enEvaluateDeviceAdvToAdvConf.enDataBaseDataError
            End If

            '=================================================================================================================
            ' reset device output in ko
            '=================================================================================================================
            BTDeviceOut.KeyObjects.Clear()

            '=================================================================================================================
            ' fino a qua dovrebbe essere ok
            '=================================================================================================================
            For i As Integer = 1 To UBound(SlotEvaluate)
                ' With the output list cleared, key objects are re-added in slot order. Each
                ' occupied slot looks up its number in listKOnew, and the entry is removed once
                ' added, so a multi-slot object is added only at its first slot. Example: map
                ' 1,1,2 adds object 1 with Slot 1, finds nothing at slot 2, and adds object 2 with
                ' Slot 3.
                If SlotEvaluate(i) <> 0 Then
                    Dim CheckIDKO As Integer = SlotEvaluate(i)
                    Dim listKOnewEnumerableRowCollection = (From bt As CyneVex.KeyObject In listKOnew _
                                                                Where bt.ID_RT_Object = CheckIDKO _
                                                                Select bt)
                    If listKOnewEnumerableRowCollection.Count > 0 Then
                        For Each ko In listKOnewEnumerableRowCollection
                            ko.Slot = i
                            BTDeviceOut.KeyObjects.Add(ko)
                            ' A key object without a conversion rule takes ID_CONV_RULE from the
                            ' first AS_OBJECT_ITEM row for its ID_Object, whatever that row's
                            ' STATUS.
                            If ko.id_conv_rule = 0 Then
                                ' DS is fetched here only if the condition pass never ran. After
                                ' the first fetch KODT is set, so later key objects reuse the same
                                ' DS.
                                If KODT Is Nothing Then
                                    Dim retValGetCondition As SqlConnector.enResultGetConditionbyID_ITEM = _
                                        lcSqlConnector.GetConditionbyID_ITEM(DeviceID_Item, DS)
                                    If retValGetCondition <> SqlConnector.enResultGetConditionbyID_ITEM.enNoError Then
                                        Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                                    End If
                                End If
                                KODT = DS.Tables("AS_OBJECT_ITEM")
                                ' If the table is empty or has no row for this ID_Object,
                                ' id_conv_rule stays 0.
                                If KODT.Rows.Count > 0 Then
                                    Dim KeyObjectID As Integer = ko.ID_Object
                                    Dim DrEnumerableRowCollection = (From bt As System.Data.DataRow In KODT.AsEnumerable _
                                                                   Where bt.Field(Of Integer)("KEY_OBJECT") = KeyObjectID _
                                                                   Select bt)
                                    If DrEnumerableRowCollection.Count > 0 Then
                                        For Each dr As DataRow In DrEnumerableRowCollection
                                            ko.id_conv_rule = dr("ID_CONV_RULE")
                                            Exit For
                                        Next
                                    End If
                                End If
                            End If
                            ' Removing the entry and leaving the loop straight away means the
                            ' enumerator over listKOnew never advances after the list has changed,
                            ' which List(Of T) rejects with an exception.
                            listKOnew.Remove(ko)
                            Exit For
                        Next
                    End If
                End If
            Next

            '=================================================================================================================
            ' add in collection if needed
            '=================================================================================================================
            For Each Kon In BTDeviceOut.GetKeyObjects
                ' Every output key object takes the device's ID_RT_Device, which is then the key
                ' for matching input key objects by slot.
                Kon.ID_RT_Device = BTDeviceOut.ID_RT_Device
                Dim KeyObjectQueryBTIn = (From bt As CyneVex.KeyObject In BTDeviceIn.GetKeyObjects() _
                                Where Kon.ID_RT_Device = bt.ID_RT_Device AndAlso Kon.Slot = bt.Slot _
                                Select bt)
                If KeyObjectQueryBTIn.Count > 0 Then
                    For Each KOIn As CyneVex.KeyObject In KeyObjectQueryBTIn
                        ' Position, description, room and system are copied from the input key
                        ' objects with the same ID_RT_Device and slot. With several matches the values of
                        ' the last one remain. These replace the catalogue description and the
                        ' default room set earlier.
                        Kon.Position = KOIn.Position
                        Kon.User_Descr = KOIn.User_Descr
                        Kon.ID_RT_Room = KOIn.ID_RT_Room
                        Kon.ID_RT_System = KOIn.ID_RT_System
                    Next
                End If

                ' A key object still without a system after the copy inherits the device's system.
                If Kon.ID_RT_System = 0 Then
                    Kon.ID_RT_System = BTDeviceOut.ID_RT_System
                End If

                ' Translation runs for each key object after its user data is copied; a False
                ' result aborts with enDataInputError.
                If Not TraslateConfigdevice2Keyobject(BTDeviceOut, Kon) Then
                    Return enEvaluateDeviceAdvToAdvConf.enDataInputError
                End If

                '==============================================================================
                'CERCO COLLECTION NELLA PROGRAMMAZIONE SE é ASSOCIATA 
                '==============================================================================
                Dim BTCollectionEnumerableRowCollection = (From bc As CyneVex.BTKConf In CType(Kon, CyneVex.CatalogueKeyObject).GetBTKConfs() _
                                                       Where bc.ConfType = CyneVex.enumBTKConfType.KeyConf_COLLECTION _
                                                       Select bc)
                ' If the key object's configuration has COLLECTION entries, each ConfValue is
                ' searched for as an ID_RT_Collection across every bus and system of the cached
                ' installation.
                If BTCollectionEnumerableRowCollection.Count > 0 Then

                    '==============================================================================
                    'FILTRO SUO METODO IL DATA TABLE
                    '==============================================================================
                    For Each drBTKConfColection As CyneVex.BTKConf In BTCollectionEnumerableRowCollection
                        Dim ID_CONF = drBTKConfColection.ConfValue

                        'cerco la collection
                        Dim BTCollectionEnumerableRowCollectionn = (From BTBuss As CyneVex.BTBus In lcCacheBTInstallation.GetBTBuss() _
                                                        From BTSystem As CyneVex.BTSystem In BTBuss.GetBTSystems() _
                                                        From BTCollection As CyneVex.BTCollection In BTSystem.GetBTCollections() _
                                                        Where ID_CONF = BTCollection.ID_RT_Collection _
                                                        Select BTCollection)
                        If BTCollectionEnumerableRowCollection.Count > 0 Then
                            ' If several collections match, the last one wins; if none match,
                            ' ID_RT_Collection keeps its previous value.
                            For Each FoundBTCollection As CyneVex.BTCollection In BTCollectionEnumerableRowCollectionn
                                Kon.ID_RT_Collection = FoundBTCollection.ID_RT_Collection
                            Next
                        End If
                    Next
                Else
                    '========================================================================================================================================
                    'Associo collection al deveice solo se non viene trovata una collection nella programmazione 
                    '========================================================================================================================================
                    If Not FindCollection4RTKeyObject(BTDeviceIn.ID_RT_Bus, Kon) Then
                        ' FindCollection4RTKeyObject is used only when no COLLECTION entry exists,
                        ' and it searches on the input device's bus. A False result returns
                        ' enDeviceNotFound.
                        Return enEvaluateDeviceAdvToAdvConf.enDeviceNotFound
                    End If
                End If
            Next

            '=================================================================================================================
            ' update the collection
            '=================================================================================================================
            Dim nKos As Integer = 0
            ' Sum of the slot widths of the rebuilt key objects.
            For Each k As CyneVex.KeyObject In BTDeviceOut.KeyObjects
                nKos += k.SlotsSize
            Next
            ' The sum must equal Slots, the map's upper bound. Example: Slots 4 with objects of
            ' sizes 2, 1 and 1 passes; sizes that add up to 5 give enDataBaseDataError.
            If SlotEvaluate.GetUpperBound(0) <> nKos Then
                Return enEvaluateDeviceAdvToAdvConf.enDataBaseDataError
            End If
            ' UpdateCollection and AlignID_ICON4KO run only after every check has passed, and
            ' their results are not checked before enNoError is returned.
            UpdateCollection(BTDeviceOut.ID_RT_Bus)

            ' allineo gli ID_ICON dei KO alle catalogues
            AlignID_ICON4KO(BTDeviceOut)

            '====================================================================
            ' everything went fine
            '====================================================================
            Return enEvaluateDeviceAdvToAdvConf.enNoError
        Catch ex As Exception
            ' The full exception text is logged. BTDeviceOut may already hold a partly rebuilt
            ' clone at this point.
            Ins2Log("EvaluateDeviceAdvToAdvConf", ex.ToString())
            Return enEvaluateDeviceAdvToAdvConf.enGenericError
        End Try
    End Function

#End Region
End Class
