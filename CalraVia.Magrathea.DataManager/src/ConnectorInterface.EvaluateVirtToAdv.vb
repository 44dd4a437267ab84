' Builds an advanced configuration for a virtualised or stand-alone device by choosing which
' catalogue key objects fill its slots. The device's item id selects rule rows from the connector.
' COMPLEX rules, tried by their number of ';'-separated parts, are checked against the device's
' configuration parameters, and each rule that holds places its key object. FIXED_KO rows then
' place objects at their own first slot in any slots still free. An integer array indexed by slot,
' shared by both phases and by SlotsTaken, records which placed object holds each slot, and the
' function fails unless every slot ends up filled. The placed objects are then attached to a clone
' of the input device, take position, room and system data from the input object in the same slot,
' and are linked to a collection before the bus collections and icons are updated.
Imports System.ServiceModel
Imports BtLogger.BtLogger
Imports System.Data.SqlClient
Imports System.Data
Imports CalraVia.Core
Imports CalraVia.Icons.Template
Imports CalraVia.Common
Imports CalraVia.MMI.v3.GF
Imports System.Xml.Linq
Imports System.Reflection

Partial Public Class ConnectorInterface

#Region "Function"

    ''' <summary>
    ''' Returns enNoError only when both rule phases fill every slot and the attached objects' sizes
    ''' add up to the slot count. BTDeviceOut is replaced by a clone of BTDeviceIn once the input
    ''' checks pass, so any later failure hands back that clone, either without key objects or only
    ''' partly processed.
    ''' </summary>
    Private Function ACTEvaluateDeviceVirtToAdvConf(ByVal BTDeviceIn As CyneVex.BTDevice, _
                                                    ByRef BTDeviceOut As CyneVex.BTDevice) As enEvaluateDeviceVirtToAdvConf
        Ins2Log("EvaluateDeviceVirtToAdvConf", "========= Start procedure =========")
        Try

            Dim PSearchResult As SqlConnector.enResultGetConditionbyID_ITEM
            Dim idx As Integer
            Dim ID_ITEM As Integer

            Dim CmdI As Integer

            Dim BtKeyObject As CyneVex.KeyObject

            Dim result As Integer

            Dim ObjectRow As DataRow

            Dim ConditionIDRow() As String
            Dim CONDITIONRow As DataRow

            Dim keyobjectID As Integer

            Dim KeyValueRow As EnumerableRowCollection(Of DataRow)

            Dim DeviceDescrIcon As EnumerableRowCollection(Of DataRow)

            Dim AS_OBJECT_ITEMTable As DataSet
            Dim VALUE_ASRow As DataTable

            Dim AS_OBJECT_ITEMRow As EnumerableRowCollection(Of DataRow)
            Dim FIXED_KORow As EnumerableRowCollection(Of DataRow)

            Dim ConditionValueToEvaluate As String()
            Dim FIRST_SLOTValue As Integer
            Dim ConditionFindNext As Integer
            Dim Slotfree As Integer
            Dim NumElement_OF As Integer
            Dim EvaluateCondition As Boolean
            Dim ISConditionValid As Boolean
            Dim Collectionpar As Boolean
            Dim KeyObjectList As List(Of CyneVex.KeyObject)
            Dim DevRow As DataRow
            Dim AS_OBJECT_ITEMRowWithCOND As EnumerableRowCollection(Of DataRow)
            Dim KOIncluded As Integer

            Dim CountKoTot As Integer
            Dim CountKoInc As Integer

            Dim SlotsNotConfigured As Integer
            ' Slot map: element n holds the number of the key object placed in slot n, or 0 while
            ' the slot is free. Element 0 is never used, because every loop over the array starts
            ' at 1.
            Dim KeyObjectDefinedArray As Integer()
            Dim BTKConf As IEnumerable(Of CyneVex.BTKConf)


            ' This check, the checks after it and the lookup of the device row all return before
            ' the clone below, so on these results the caller's BTDeviceOut is left as it was
            ' passed in.
            If lcLibInit = False Then
                Ins2Log("EvaluateDeviceVirtToAdvConf", "Lib not Init")
                Return enEvaluateDeviceVirtToAdvConf.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("EvaluateDeviceVirtToAdvConf", "Project not Init")
                Return enEvaluateDeviceVirtToAdvConf.enProjectNotinitialise
            End If

            If lcCacheBtDevice Is Nothing Then
                Ins2Log("EvaluateDeviceVirtToAdvConf", "Project not Init")
                Return enEvaluateDeviceVirtToAdvConf.enProjectNotinitialise
            End If

            ' Only Virtualised and StandAlone devices are converted; any other mode returns
            ' enDeviceNotInVirtConf without a log entry.
            If BTDeviceIn.ConfigMode <> CyneVex.ConfigModeEnum.Virtualised And BTDeviceIn.ConfigMode <> CyneVex.ConfigModeEnum.StandAlone Then
                Return enEvaluateDeviceVirtToAdvConf.enDeviceNotInVirtConf
            End If

            ' The device's row supplies ID_ITEM, which selects the rule rows; if several rows
            ' share the ID_DEVICE, only the first row's ID_ITEM is used.
            DeviceDescrIcon = (From DTENDevice In lcDT_EN_DEVICE _
                                       Where DTENDevice.Field(Of Integer)("ID_DEVICE") = BTDeviceIn.Id_Device _
                                       Select DTENDevice)

            If DeviceDescrIcon.Count = 0 Then
                Return enEvaluateDeviceVirtToAdvConf.enDataInputError
            End If

            For Each DevRow In DeviceDescrIcon
                ID_ITEM = DevRow("ID_ITEM")
                Exit For
            Next

            KOIncluded = 0
            ' KeyObjectList holds each placed object until the slot map is complete; objects reach
            ' BTDeviceOut only after every slot is filled.
            KeyObjectList = New List(Of CyneVex.KeyObject)

            'Create new BTDeviceOut on the base of BTDeviceIn
            BTDeviceOut = CloneObject(BTDeviceIn)
            ' The input's key objects never carry over as objects; their position, description,
            ' room and system are copied later, onto the new objects that end up with the same
            ' slot number.
            BTDeviceOut.KeyObjects.Clear()

            ' ReDim with upper bound Slots gives Slots + 1 elements, all 0, so a 4-slot device
            ' gets elements 0 to 4, with slots 1 to 4 free.
            ReDim KeyObjectDefinedArray(BTDeviceOut.Slots)

            AS_OBJECT_ITEMTable = Nothing

            'Legge AS_OBJECT_ITEM
            Ins2Log("EvaluateDeviceVirtToAdvConf", "Get data from AS_OBJECT_ITEM and get list for KO")
            ' The connector fills AS_OBJECT_ITEMTable. Any result other than NoError, or an empty
            ' AS_OBJECT_ITEM table, ends the function with enDataInputError.
            PSearchResult = lcSqlConnector.GetConditionbyID_ITEM(ID_ITEM, AS_OBJECT_ITEMTable)

            If PSearchResult = SqlConnector.enResultGetConditionbyID_ITEM.NoError Then
                VALUE_ASRow = AS_OBJECT_ITEMTable.Tables("AS_OBJECT_ITEM")
                If VALUE_ASRow.Rows.Count > 0 Then

                    NumElement_OF = BTDeviceOut.Slots

                    ' Evaluate complex collection
                    With VALUE_ASRow
                        'Creating a new column with DataColumn
                        Dim Colcond As System.Data.DataColumn
                        ' NUM_COMPLEX_PAR is added to the fetched table only to order the COMPLEX
                        ' rules below. Rows whose CONDITION is null or empty keep it as DBNull.
                        Colcond = New System.Data.DataColumn("NUM_COMPLEX_PAR", GetType(Integer))
                        'Adding the column to table.
                        .Columns.Add(Colcond)
                    End With

                    'Select complex
                    AS_OBJECT_ITEMRowWithCOND = (From DTENDevice In VALUE_ASRow _
                                               Where DTENDevice.Field(Of String)("CONDITION_TYPE") = "COMPLEX" _
                                               Select DTENDevice)
                    Dim Conditionstrdc() As String
                    Dim ncon As Integer
                    Dim Condition As String
                    If AS_OBJECT_ITEMRowWithCOND.Count > 0 Then
                        For Each CONDITIONRow In AS_OBJECT_ITEMRowWithCOND
                            Condition = ""
                            If (Not IsDBNull(CONDITIONRow("CONDITION"))) Then
                                Condition = CONDITIONRow("CONDITION")
                            End If
                            If Condition <> "" Then
                                Conditionstrdc = Split(Condition, ";")
                                ' The stored value is the split's upper bound, one less than the
                                ' number of parts: "A=1;B<>2;C=D" gives 2, and a one-part
                                ' condition gives 0.
                                ncon = Conditionstrdc.GetUpperBound(0)
                                CONDITIONRow("NUM_COMPLEX_PAR") = ncon
                            End If
                        Next
                    End If

                    'check all condition and delete value not verified
                    Ins2Log("EvaluateDeviceVirtToAdvConf", "Evaluate COMPLEX Condition")
                    ' Rules run from most parts to fewest, so a rule with more tests claims its
                    ' slots before a shorter rule does. The sort is stable, so ties keep table
                    ' order, and rows whose count is DBNull come last.
                    AS_OBJECT_ITEMRow = (From DTENDevice In VALUE_ASRow _
                                            Where DTENDevice.Field(Of String)("CONDITION_TYPE") = "COMPLEX" _
                                            Order By DTENDevice.Field(Of Integer?)("NUM_COMPLEX_PAR") Descending _
                                            Select DTENDevice)
                    If AS_OBJECT_ITEMRow.Count > 0 Then
                        'For each record in configuration table evaluate condition (first for complex)

                        For Each CONDITIONRow In AS_OBJECT_ITEMRow
                            'search condition for a specified device


                            ISConditionValid = False
                            keyobjectID = CONDITIONRow("KEY_OBJECT")

                            ' A rule with a null or empty CONDITION places nothing; only the
                            ' free-slot recount at the end of the loop body runs for it.
                            Condition = ""
                            If (Not IsDBNull(CONDITIONRow("CONDITION"))) Then
                                Condition = CONDITIONRow("CONDITION")
                            End If
                            'Evaluation for all condition exist
                            If Condition <> "" Then
                                'split condition in part
                                ConditionValueToEvaluate = Split(Condition, ";")
                                Ins2Log("EvaluateDeviceVirtToAdvConf", String.Format("Evaluate Condition KEY_OBJECT:{0} CONDITION:{1}", CONDITIONRow("KEY_OBJECT"), Condition))
                                EvaluateCondition = True
                                'evaluate condition
                                For idx = ConditionValueToEvaluate.GetLowerBound(0) To ConditionValueToEvaluate.GetUpperBound(0)
                                    'Examine condition
                                    EvaluateCondition = True
                                    ' A part containing '=' is split on '=', and otherwise a part
                                    ' containing '<>' is split on '<>'. ConditionIDRow(0) is the
                                    ' left side and ConditionIDRow(1) the right, both used as
                                    ' written without trimming. A part with neither operator, such
                                    ' as the empty part after a trailing ';', fails the whole
                                    ' rule.
                                    If InStr(ConditionValueToEvaluate(idx), "=") > 0 Then
                                        ConditionIDRow = Split(ConditionValueToEvaluate(idx), "=")
                                        ConditionFindNext = 1

                                    ElseIf InStr(ConditionValueToEvaluate(idx), "<>") > 0 Then
                                        ConditionIDRow = Split(ConditionValueToEvaluate(idx), "<>")

                                        ConditionFindNext = 2
                                    Else
                                        EvaluateCondition = False
                                        Exit For
                                    End If

                                    Collectionpar = False
                                    Dim BTConfs As IEnumerable(Of CyneVex.BTConf)
                                    BTConfs = (From BTConf In BTDeviceOut.GetBTConfs() _
                                              Where BTConf.ConfParameter = ConditionIDRow(0) _
                                              Select BTConf)
                                    ' Whether both sides name device parameters decides the
                                    ' branch. A part whose left side names no parameter fails the
                                    ' whole rule.
                                    If BTConfs.Count > 0 AndAlso BTDeviceOut.GetBTConfs().Any(Function(c) c.ConfParameter = ConditionIDRow(1)) Then
                                        Collectionpar = True
                                    End If

#Region "MULTIPAR"
                                    If Collectionpar = True Then
                                        ' controllo anche il secondo par
                                        Dim BTConfsC As IEnumerable(Of CyneVex.BTConf)

                                        BTConfsC = (From BTConf In BTDeviceOut.GetBTConfs() _
                                               Where BTConf.ConfParameter = ConditionIDRow(1) _
                                               Select BTConf)
                                        If BTConfs.Count > 0 Then
                                            Dim strvalue1 As String = ""
                                            Dim strvalue2 As String = ""


                                            ' The first compared value comes from entries whose
                                            ' parameter is named by the left side of the part,
                                            ' the second from those named by the right side.
                                            ' Empty values are passed over, so the first
                                            ' non-empty value of each side is used.
                                            For Each curConf As CyneVex.BTConf In BTConfs

                                                If strvalue1 = "" Then
                                                    strvalue1 = curConf.ConfValue
                                                End If
                                            Next
                                            For Each curConf As CyneVex.BTConf In BTConfsC
                                                If strvalue2 = "" Then
                                                    strvalue2 = curConf.ConfValue
                                                End If
                                            Next

                                            ' A side whose matching entries all have empty values
                                            ' fails the part.
                                            If strvalue1 <> "" And strvalue2 <> "" Then
                                                Select Case ConditionFindNext
                                                    Case 1 'ConditionIDRow(idx) = "="
                                                        ' For '=', a "0" on either side fails the part, even
                                                        ' when both sides are "0"; otherwise the two strings
                                                        ' must match exactly. Values "3" and "3" pass, "0"
                                                        ' and "0" fail.
                                                        If strvalue1 = "0" Or strvalue2 = "0" Then
                                                            'Conditions is not satisfied
                                                            EvaluateCondition = False
                                                            ' The per-value loops have already ended, so this
                                                            ' Exit For leaves the loop over parts and the
                                                            ' remaining parts of the rule are not tested.
                                                            Exit For
                                                        End If
                                                        If strvalue1 = strvalue2 Then
                                                            'satisfied
                                                        Else
                                                            EvaluateCondition = False
                                                            Exit For
                                                        End If
                                                    Case 2 ' ConditionIDRow(idx) = "<>"
                                                        ' '<>' likewise fails on any "0" and then needs the
                                                        ' two strings to differ: "3" and "5" pass, "3" and
                                                        ' "0" fail.
                                                        If strvalue1 = "0" Or strvalue2 = "0" Then
                                                            'Conditions is not satisfied
                                                            EvaluateCondition = False
                                                            Exit For
                                                        Else
                                                            If strvalue1 <> strvalue2 Then
                                                                'satisfied
                                                            Else
                                                                EvaluateCondition = False
                                                                Exit For
                                                            End If
                                                        End If
                                                    Case Else ' evaluate next condition
                                                        EvaluateCondition = False
                                                        Exit For
                                                End Select
                                            Else

                                                EvaluateCondition = False
                                                Exit For
                                            End If
                                        Else

                                            EvaluateCondition = False
                                            Exit For
                                        End If
#End Region
                                    Else
                                        'END MULTIPAR 
                                        Dim BTConfsR As IEnumerable(Of CyneVex.BTConf)
                                        BTConfsR = (From BTConf In BTDeviceOut.GetBTConfs() _
                                                    Where BTConf.ConfParameter = ConditionIDRow(0) _
                                                    Select BTConf)
                                        If BTConfsR.Count > 0 Then
                                            ' Here the right side is a literal value, and every
                                            ' device entry named by the left side must satisfy the
                                            ' test. With entries valued "1" and "2", "P=1" fails
                                            ' on the second entry, while "P<>3" passes.
                                            For Each curConf In BTConfsR

                                                Select Case ConditionFindNext
                                                    Case 1 'ConditionIDRow(idx) = "="

                                                        If curConf.ConfValue = ConditionIDRow(1) Then
                                                            EvaluateCondition = True
                                                        Else
                                                            EvaluateCondition = False
                                                            ' This Exit For leaves only the loop over entries;
                                                            ' the check after the branch then ends the loop over
                                                            ' parts.
                                                            Exit For
                                                        End If

                                                    Case 2 ' ConditionIDRow(idx) = "<>"

                                                        If curConf.ConfValue <> ConditionIDRow(1) Then
                                                            EvaluateCondition = True
                                                        Else
                                                            EvaluateCondition = False
                                                            Exit For
                                                        End If



                                                    Case Else ' evaluate next condition
                                                        EvaluateCondition = False
                                                        Exit For
                                                End Select
                                            Next

                                        Else

                                            ' No device entry named by the left side means the
                                            ' part fails.
                                            EvaluateCondition = False

                                        End If
                                        ' Needed because each part resets EvaluateCondition to
                                        ' True. Without this exit, a later passing part would hide
                                        ' an earlier failure and the rule would count as valid.
                                        If EvaluateCondition = False Then
                                            Exit For
                                        End If
                                    End If
                                Next


                                'If found Condition valid (TRUE)
                                If EvaluateCondition Then
                                    ' evaluate on slots
                                    Ins2Log("EvaluateDeviceVirtToAdvConf", "Condition valid")
                                    FIRST_SLOTValue = 0
                                    ISConditionValid = True
                                    ' FIRST_SLOT goes through Val, so a null, zero or non-numeric
                                    ' value means no fixed start, and the object goes into the
                                    ' first free slots.
                                    If Not IsDBNull(CONDITIONRow("FIRST_SLOT")) Then
                                        FIRST_SLOTValue = Val(CONDITIONRow("FIRST_SLOT"))
                                    Else
                                        FIRST_SLOTValue = 0
                                    End If

                                    ' A rule with a fixed start is dropped when that slot is
                                    ' already held. A FIRST_SLOT beyond the device's last slot
                                    ' raises an index error here, and the function returns
                                    ' enGenericError.
                                    If FIRST_SLOTValue > 0 AndAlso KeyObjectDefinedArray(FIRST_SLOTValue) <> 0 Then
                                        ISConditionValid = False
                                    End If

                                    If ISConditionValid Then
                                        ' Va bene legge l'oggetto
                                        KeyValueRow = (From DTENDevice In lcDT_EN_KEY_OBJECT _
                                                           Where DTENDevice.Field(Of Integer)("ID_KEY_OBJECT") = keyobjectID _
                                                           Select DTENDevice)

                                        ' The rule's key object must exist in the key object
                                        ' table. A missing one aborts the whole evaluation with
                                        ' enDataInputError instead of skipping the rule.
                                        If KeyValueRow.Count = 0 Then
                                            Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                        End If
                                        For Each ObjectRow In KeyValueRow
                                            'Evaluate for a specified object all Field with save ID_ITEM value
                                            If ObjectRow("SLOTS") > 0 Then
                                                'check the number of slot free for the object
                                                Slotfree = 0
                                                ' Free slots are counted over the whole device, not
                                                ' only from FIRST_SLOT. If fewer than the row's
                                                ' SLOTS are free, this row is passed over and the
                                                ' next row for the same key object, if any, is
                                                ' tried.
                                                For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                                                    If KeyObjectDefinedArray(CmdI) = 0 Then
                                                        Slotfree += 1
                                                    End If
                                                Next CmdI

                                                If Slotfree >= ObjectRow("SLOTS") Then
                                                    'inject the object in ConfDev
                                                    'Read Object parameter
                                                    Dim CKeyObjectRead As New CyneVex.CatalogueKeyObject
                                                    Dim ResRead As enRetriveKeyobjectCatalogueDetail
                                                    ' Catalogue details are read for this key object on
                                                    ' this device; a failed read, or a failed copy into
                                                    ' a KeyObject, ends the function with
                                                    ' enDataInputError.
                                                    ResRead = ACTRetriveKeyobjectCatalogueDetail(keyobjectID, BTDeviceOut.ID_Device, CKeyObjectRead)

                                                    If ResRead <> enRetriveKeyobjectCatalogueDetail.enNoError Then
                                                        Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                                    End If

                                                    Dim BCkeyObject As New CyneVex.KeyObject
                                                    'Send value in KO
                                                    result = CKeyObjectRead.CopyTo(BCkeyObject)

                                                    If result = False Then
                                                        Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                                    End If

                                                    BtKeyObject = CloneObject(BCkeyObject)

                                                    ' With a fixed start, all SlotsSize slots from
                                                    ' FIRST_SLOT must be free, or the rule places
                                                    ' nothing. The check comes before KOIncluded is
                                                    ' raised, so a skipped rule leaves no unused object
                                                    ' number; a span past the last slot raises an index
                                                    ' error inside SlotsTaken.
                                                    If FIRST_SLOTValue > 0 AndAlso SlotsTaken(KeyObjectDefinedArray, FIRST_SLOTValue, BtKeyObject.SlotsSize) Then
                                                        Exit For
                                                    End If

                                                    result = MakeKODefaultConfig(BtKeyObject)
                                                    If result = False Then
                                                        Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                                    End If
                                                    KeyObjectList.Add(BtKeyObject)
                                                    ' This Slot value is provisional; the final one is
                                                    ' set when objects are attached in slot order after
                                                    ' both phases.
                                                    BtKeyObject.Slot = BTDeviceOut.GetKeyObjects().Count
                                                    BtKeyObject.id_conv_rule = CONDITIONRow("id_conv_rule")
                                                    BtKeyObject.User_Descr = CKeyObjectRead.Desc
                                                    BtKeyObject.ID_RT_Room = lcDefaultID_RT_ROOM
                                                    BtKeyObject.Enable = True
                                                    ' KOIncluded numbers placed objects from 1 in
                                                    ' placement order. The same number goes into
                                                    ' ID_RT_Object and into every slot the object holds,
                                                    ' which is how the attachment loop finds the object
                                                    ' for a slot.
                                                    KOIncluded += 1
                                                    BtKeyObject.ID_RT_Object = KOIncluded

                                                    CountKoInc = 0

                                                    ' Without FIRST_SLOT the object is written into the
                                                    ' first SLOTS free slots. The inner loop fills one
                                                    ' free slot per pass and CountKoInc stays 0.
                                                    If FIRST_SLOTValue = 0 Then
                                                        For cslot = 1 To ObjectRow("SLOTS")
                                                            'Ciclo scorrendo gli slot se slot free > 0, assegni il KO
                                                            For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                                                                If KeyObjectDefinedArray(CmdI) = 0 Then
                                                                    KeyObjectDefinedArray(CmdI) = KOIncluded
                                                                    Exit For
                                                                End If
                                                            Next CmdI

                                                        Next
                                                    Else
                                                        ' With a fixed start, the object fills SlotsSize
                                                        ' consecutive slots that SlotsTaken has already
                                                        ' checked. This count comes from the catalogue
                                                        ' object, while the free-slot test and the path
                                                        ' without FIRST_SLOT use the table's SLOTS.
                                                        For slotssize = 1 To BtKeyObject.SlotsSize
                                                            'Ciclo scorrendo gli slot se slot free > 0, assegni il KO
                                                            KeyObjectDefinedArray(FIRST_SLOTValue + CountKoInc) = KOIncluded
                                                            CountKoInc += 1
                                                        Next

                                                    End If

                                                    Ins2Log("EvaluateDeviceVirtToAdvConf", "Condition valid")
                                                    Collectionpar = True

                                                    'Keyobject was injected into the device for the condition, for the same key_object and the same object type
                                                    'no other injection is necessary skip to the next one
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            End If

                            ' Free slots are recounted after each rule, and the rule loop stops as
                            ' soon as none are left, so later rules are not even evaluated.
                            SlotsNotConfigured = 0

                            'Count if there are slot not configured
                            For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                                If KeyObjectDefinedArray(CmdI) = 0 Then
                                    SlotsNotConfigured += 1
                                End If
                            Next CmdI

                            'Condition not found skip and search following object but, if no object found, exit function
                            'Stop when all slot have been found or not config found
                            'Exit loop if all Slot are configured
                            If SlotsNotConfigured = 0 Then
                                Exit For
                            End If
                        Next
                    End If
                    ' A recount after the COMPLEX phase; the FIXED_KO phase runs only if at least
                    ' one slot is still free.
                    SlotsNotConfigured = 0
                    'Count if there are slot not configured
                    For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                        If KeyObjectDefinedArray(CmdI) = 0 Then
                            SlotsNotConfigured += 1
                        End If
                    Next CmdI

                    'If there are slot not configured
                    If SlotsNotConfigured > 0 Then
                        ' FIXED_KO rows are taken in ascending FIRST_SLOT order, and their
                        ' CONDITION is read only for the log, never tested. Rows with a null
                        ' FIRST_SLOT sort first, so whenever this phase runs, such a row ends the
                        ' function with enDataBaseDataError.
                        Ins2Log("EvaluateDeviceVirtToAdvConf", "Evaluate FIXED_KO Condition")

                        'Read info on FIXED_KO table
                        FIXED_KORow = (From DTENDevice In VALUE_ASRow _
                                    Where DTENDevice.Field(Of String)("CONDITION_TYPE") = "FIXED_KO" _
                                    Order By DTENDevice.Field(Of Integer?)("FIRST_SLOT") _
                                    Select DTENDevice)

                        'For slot and common object 
                        'Based on info on FIXED_KO table over slot

                        'for each slot
                        If FIXED_KORow.Count > 0 Then

                            'it has to found object with index Cmd based on info of FIXED_KO table for that slot

                            For Each CONDITIONRow In FIXED_KORow

                                ISConditionValid = False
                                keyobjectID = CONDITIONRow("KEY_OBJECT")
                                Condition = ""
                                If (Not IsDBNull(CONDITIONRow("CONDITION"))) Then
                                    Condition = CONDITIONRow("CONDITION")
                                End If
                                Ins2Log("EvaluateDeviceVirtToAdvConf", String.Format("Evaluate Condition KEY_OBJECT:{0} CONDITION:{1}", CONDITIONRow("KEY_OBJECT"), Condition))

                                FIRST_SLOTValue = 0
                                If Not IsDBNull(CONDITIONRow("FIRST_SLOT")) Then
                                    FIRST_SLOTValue = Val(CONDITIONRow("FIRST_SLOT"))
                                Else
                                    Return enEvaluateDeviceVirtToAdvConf.enDataBaseDataError

                                End If

                                ' The phase stops once every slot is held, so the remaining rows
                                ' are not looked at.
                                SlotsNotConfigured = 0
                                For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                                    If KeyObjectDefinedArray(CmdI) = 0 Then
                                        SlotsNotConfigured += 1
                                    End If
                                Next CmdI

                                'Check for all slot
                                If SlotsNotConfigured <= 0 Then
                                    'All slot has been assigned
                                    Exit For
                                End If

                                ' The scan over all slots acts only where idx equals FIRST_SLOT
                                ' and that slot is free. Each row therefore places at most one
                                ' object, at its own slot, and a FIRST_SLOT of 0 or past the last
                                ' slot places nothing.
                                For idx = 1 To UBound(KeyObjectDefinedArray, 1)
                                    'Check if the actual slot is the first slot of a KO of more than 1 slot
                                    Collectionpar = False
                                    If FIRST_SLOTValue > 0 Then
                                        If KeyObjectDefinedArray(idx) = 0 And idx = FIRST_SLOTValue Then
                                            Collectionpar = True
                                        End If
                                    End If

                                    If Collectionpar = True Then

                                        KeyValueRow = (From DTENDevice In lcDT_EN_KEY_OBJECT _
                                             Where DTENDevice.Field(Of Integer)("ID_KEY_OBJECT") = keyobjectID _
                                             Select DTENDevice)

                                        If KeyValueRow.Count = 0 Then
                                            Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                        End If
                                        'Extract the object and add the object into the Configdevice
                                        For Each ObjectRow In KeyValueRow
                                            'Evaluate for a specified object all Field with save ID_ITEM value
                                            If ObjectRow("SLOTS") > 0 Then
                                                'check the number of slot free for the object
                                                Slotfree = 0

                                                For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                                                    If KeyObjectDefinedArray(CmdI) = 0 Then
                                                        Slotfree += 1
                                                    End If
                                                Next CmdI

                                                If Slotfree >= ObjectRow("SLOTS") Then
                                                    'inject the object in ConfDev
                                                    'Read Object parameter
                                                    Dim CKeyObjectRead As New CyneVex.CatalogueKeyObject
                                                    Dim ResRead As enRetriveKeyobjectCatalogueDetail
                                                    ResRead = ACTRetriveKeyobjectCatalogueDetail(keyobjectID, BTDeviceOut.ID_Device, CKeyObjectRead)

                                                    If ResRead <> enRetriveKeyobjectCatalogueDetail.enNoError Then
                                                        Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                                    End If

                                                    Dim BCkeyObject As New CyneVex.KeyObject
                                                    'Send value in KO
                                                    result = CKeyObjectRead.CopyTo(BCkeyObject)

                                                    If result = False Then
                                                        Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                                    End If

                                                    BtKeyObject = CloneObject(BCkeyObject)

                                                    ' The span from the row's slot is always checked
                                                    ' here. A held slot inside it skips the row, and a
                                                    ' span past the last slot raises an index error.
                                                    If SlotsTaken(KeyObjectDefinedArray, idx, BtKeyObject.SlotsSize) Then
                                                        Exit For
                                                    End If

                                                    ' The result is checked only after the object is
                                                    ' numbered and described. On failure the function
                                                    ' returns anyway, so this order does not change the
                                                    ' outcome.
                                                    result = MakeKODefaultConfig(BtKeyObject)

                                                    'Auto assign id_conv_rule
                                                    If Not IsDBNull(CONDITIONRow("id_conv_rule")) Then
                                                        BtKeyObject.id_conv_rule = CONDITIONRow("id_conv_rule")
                                                    End If

                                                    BtKeyObject.User_Descr = CKeyObjectRead.Desc
                                                    BtKeyObject.ID_RT_Room = lcDefaultID_RT_ROOM
                                                    BtKeyObject.Enable = True

                                                    KOIncluded += 1
                                                    BtKeyObject.ID_RT_Object = KOIncluded
                                                    If Not result Then
                                                        Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                                                    End If
                                                    KeyObjectList.Add(BtKeyObject)
                                                    BtKeyObject.Slot = BTDeviceOut.GetKeyObjects().Count

                                                    CountKoInc = 0
                                                    ' Marks SlotsSize consecutive slots from idx; for
                                                    ' example, an object of size 2 at FIRST_SLOT 3
                                                    ' writes its number into slots 3 and 4.
                                                    For cslot = 1 To BtKeyObject.SlotsSize
                                                        'Ciclo scorrendo gli slot se slot free > 0, assegni il KO

                                                        KeyObjectDefinedArray(idx + CountKoInc) = KOIncluded
                                                        CountKoInc += 1

                                                    Next

                                                    Ins2Log("EvaluateDeviceVirtToAdvConf", "Condition valid")

                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If

                                Next
                            Next

                        End If
                        'FINE FIXED
                    End If
                Else
                    Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                End If

            Else
                Return enEvaluateDeviceVirtToAdvConf.enDataInputError
            End If

            SlotsNotConfigured = 0

            'Count if there are slot not configured
            For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                If KeyObjectDefinedArray(CmdI) = 0 Then
                    SlotsNotConfigured += 1
                End If
            Next CmdI

            ' Any slot still free after both phases fails the conversion; BTDeviceOut is then the
            ' clone with no key objects.
            If SlotsNotConfigured > 0 Then
                'Ci sono configurazioni non effettuate
                Return enEvaluateDeviceVirtToAdvConf.enDataBaseDataError
            End If


            'Aggiunge i KO alla configdev
            For CmdI = 1 To UBound(KeyObjectDefinedArray, 1)
                ' Slots are walked in ascending order, and each object is removed from the list
                ' once attached. An object spanning several slots is therefore attached once, with
                ' Slot set to the lowest slot it holds: an object in slots 1 and 3 gets Slot 1.
                If KeyObjectDefinedArray(CmdI) <> 0 Then
                    Dim BTI As Integer = KeyObjectDefinedArray(CmdI)
                    'Cerca nella lista dei Ko aggiuntivi defint slot
                    Dim QKeyobject As IEnumerable(Of CyneVex.KeyObject) = (From BTConfParam In KeyObjectList _
                                                              Where BTConfParam.ID_RT_Object = BTI _
                                                              Select BTConfParam)
                    If QKeyobject.Count > 0 Then
                        ' è un ko con inserito su
                        Dim KO As CyneVex.KeyObject
                        For Each KO In QKeyobject
                            KO.Slot = CmdI
                            BTDeviceOut.KeyObjects.Add(KO)
                            KeyObjectList.Remove(KO)
                            Exit For
                        Next
                    End If
                End If
            Next CmdI

            'Correzione ID_RT_Device


            For Each BtKeyObject In BTDeviceOut.GetKeyObjects

                ' Each attached object takes the device's ID_RT_Device. It then inherits position,
                ' description, room and system from the input object whose Slot, read by
                ' reflection, equals its own; if several input objects share that slot, the last
                ' one's values remain.
                BtKeyObject.ID_RT_Device = BTDeviceOut.ID_RT_Device

                Dim KeyObjectQueryBTIn As IEnumerable(Of CyneVex.KeyObject)
                KeyObjectQueryBTIn = (From BTEl In BTDeviceIn.GetKeyObjects()
                                Where BTEl.GetType.GetProperty("Slot").GetValue(BTEl, Nothing) = BtKeyObject.Slot _
                                Select BTEl)
                If KeyObjectQueryBTIn.Count > 0 Then
                    For Each KOIn In KeyObjectQueryBTIn

                        BtKeyObject.Position = KOIn.Position
                        BtKeyObject.User_Descr = KOIn.User_Descr
                        BtKeyObject.ID_RT_Room = KOIn.ID_RT_Room
                        BtKeyObject.ID_RT_System = KOIn.ID_RT_System

                    Next
                End If

                ' An object left with system 0, whether from no match or from a match with system
                ' 0, falls back to the device's system.
                If BtKeyObject.ID_RT_System = 0 Then
                    BtKeyObject.ID_RT_System = BTDeviceOut.ID_RT_System
                End If

                ' A failure here returns enDataInputError after earlier objects have already been
                ' updated, so BTDeviceOut is handed back partly processed.
                result = TraslateConfigdevice2Keyobject(BTDeviceOut, BtKeyObject)

                If result = False Then
                    ' Problemi
                    Return enEvaluateDeviceVirtToAdvConf.enDataInputError
                End If
                'Aggiunta configurazioni key object

                BTKConf = (From BTConf In BtKeyObject.GetBTKConfs()
                           Where BTConf.Enable = True _
                           Select BTConf)
                ' Each enabled configuration value is looked up as the Par of a collection in any
                ' system on the input device's bus, and when several collections or values match,
                ' the last assignment wins. A value with no match, or an object with no enabled
                ' configuration, falls back to FindCollection4RTKeyObject, whose failure returns
                ' enDataBaseDataError.
                If BTKConf.Count > 0 Then
                    For Each BTKConfValue In BTKConf
                        Dim curConfValue As String = BTKConfValue.ConfValue
                        Dim CollsParent = (From BTBus As CyneVex.BTBus In lcCacheBTInstallation.GetBTBuss _
                              From BTSys As CyneVex.BTSystem In BTBus.GetBTSystems _
                              From BTColl As CyneVex.BTCollection In BTSys.GetBTCollections _
                              Where BTBus.ID_RT_Bus = BTDeviceIn.ID_RT_Bus And BTColl.Par = curConfValue _
                              Select BTColl)

                        If CollsParent.Count > 0 Then
                            For Each CatalogueCollection In CollsParent
                                BtKeyObject.ID_RT_Collection = CatalogueCollection.ID_RT_Collection
                            Next
                        Else
                            result = FindCollection4RTKeyObject(BTDeviceIn.ID_RT_Bus, BtKeyObject)
                            If result = False Then
                                Return enEvaluateDeviceVirtToAdvConf.enDataBaseDataError
                            End If
                        End If
                    Next
                Else
                    result = FindCollection4RTKeyObject(BTDeviceIn.ID_RT_Bus, BtKeyObject)
                    If result = False Then
                        Return enEvaluateDeviceVirtToAdvConf.enDataBaseDataError
                    End If
                End If
            Next

            'Verifying the presence of all the KOs. If not conf error
            'Count ko
            CountKoTot = 0
            For Each BtKeyObject In BTDeviceOut.KeyObjects
                CountKoTot += BtKeyObject.SlotsSize
            Next

            ' The attached objects' SlotsSize must add up to the slot count, the array's upper
            ' bound. Four slots held by objects of size 2, 1 and 1 pass; an object placed on SLOTS
            ' 1 whose SlotsSize is 2 raises the sum to 5 and fails.
            If KeyObjectDefinedArray.GetUpperBound(0) <> CountKoTot Then
                Return enEvaluateDeviceVirtToAdvConf.enDataBaseDataError
            End If

            ' Bus collections are updated and icons aligned only after every check has passed.
            UpdateCollection(BTDeviceOut.ID_RT_Bus)

            'Assegna Device_icon in rapporto C_NAME in device parameter
            AlignID_ICON4KO(BTDeviceOut)

            Return enEvaluateDeviceVirtToAdvConf.enNoError
        Catch ex As Exception
            ' Any exception, such as an index error from an out-of-range FIRST_SLOT or a null
            ' BTDeviceIn, is logged with its full text and reported as enGenericError.
            Ins2Log("EvaluateDeviceVirtToAdvConf", ex.ToString)
            Return enEvaluateDeviceVirtToAdvConf.enGenericError
        End Try
    End Function

#End Region

    ''' <summary>
    ''' True when one of the Size slots from FirstSlot already holds a key object. A slot past the
    ''' last raises an index error, as the write into those slots would.
    ''' </summary>
    Private Function SlotsTaken(ByVal KeyObjectDefinedArray As Integer(), ByVal FirstSlot As Integer, ByVal Size As Integer) As Boolean
        SlotsTaken = False
        ' The loop keeps going after the first held slot, so every slot in the span is indexed and
        ' an out-of-range span always raises; a Size of 0 or less checks nothing and returns
        ' False.
        For CmdI As Integer = 0 To Size - 1
            If KeyObjectDefinedArray(FirstSlot + CmdI) <> 0 Then
                SlotsTaken = True
            End If
        Next CmdI
    End Function

End Class
