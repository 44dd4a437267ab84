' Answers device-catalogue and allowed-key-object queries and creates an empty project database,
' each through a public entry point and a private ACT counterpart. Each public method returns the
' enum's enBusy code while lcBusy is set and otherwise forwards its arguments unchanged. The ACT
' methods log a start line, stop with enLibNotInit unless lcLibInit is set, build a string-keyed
' filter, and query through ACTGetDeviceData or lcSqlConnector. Any exception is logged and
' returned as enGenericError. The key-object lookups first read lcDT_EN_DEVICE to turn a device
' into an item, and project creation replaces the cached installation, the device collection and
' the apartment id for the new project.
Imports CalraVia.Core.Asynch
Imports CyneVex
Imports SqlConnector

''' <summary>
''' Classe che gestisce l'interfaccia delle funzionalità di data non gestite in Dedicated Socket
''' </summary>
''' <remarks></remarks>
Partial Public Class ConnectorInterface


#Region "Declaration"

#End Region

#Region "Public def"

#End Region


    ''' <summary>
    ''' Metodo per il recupero elenco devices catalogo filtrato per lista sistemi consentiti e per bus di sistema
    ''' </summary>
    ''' <param name="Devices">System.Collections.Generic.List(Of CatalogueBTDevice)</param>
    ''' <returns>enRetriveListDevicesCatalogue</returns>
    ''' <remarks></remarks>
    Private Function ACTListDevicesCatalogue(ByRef Devices As System.Collections.Generic.List(Of CatalogueBTDevice)) As enRetriveListDevicesCatalogue
        ' Every catalogue overload logs under the same tag "ListDevicesCatalogue", so only the
        ' "Find ..." message tells the three overloads apart in the log.
        Ins2Log("ListDevicesCatalogue", "========= Start procedure =========")

        Try
            ' The init check sits inside the Try and runs before any filter is built, so an
            ' uninitialised library returns enLibNotInit with Devices exactly as the caller passed
            ' it.
            If Not lcLibInit Then
                Ins2Log("ListDevicesCatalogue", "Lib not Init")
                Return enRetriveListDevicesCatalogue.enLibNotInit
            End If

            ' The dictionary is String to String, so the integer 1 below is stored as the string
            ' "1" by implicit conversion; each key is added once, since Dictionary.Add throws on a
            ' duplicate key.
            Dim QueryFilter As New Generic.Dictionary(Of String, String)
            QueryFilter.Add("makelist", 1)
            ' This overload is the only one that adds the "visible" key; the DeviceCode and
            ' parameter overloads send "makelist" without it.
            QueryFilter.Add("visible", 1)

            Ins2Log("ListDevicesCatalogue", "Find all devices list ")

            ' ACTGetDeviceData fills Devices and reports a Boolean, and the Select maps True to
            ' enNoError and anything else to enNodata; this method never allocates or clears
            ' Devices itself.
            Select Case ACTGetDeviceData(QueryFilter, Devices)
                Case True
                    Ins2Log("ListDevicesCatalogue", "Procedure Ok")
                    Return enRetriveListDevicesCatalogue.enNoError
                Case Else
                    Ins2Log("ListDevicesCatalogue", "No data")
                    Return enRetriveListDevicesCatalogue.enNodata

            End Select

        Catch ex As Exception
            ' The full exception text, stack included, goes to the log, and the caller only sees
            ' enGenericError; no exception leaves the method.
            Ins2Log("ListDevicesCatalogue", ex.ToString)
            Return enRetriveListDevicesCatalogue.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Metodo per il recupero elenco devices catalogo filtrato per lista sistemi consentiti e per bus di sistema
    ''' </summary>
    ''' <param name="DeviceCode">String</param>
    ''' <param name="Devices">System.Collections.Generic.List(Of CatalogueBTDevice)</param>
    ''' <returns>enRetriveListDevicesCatalogue</returns>
    ''' <remarks></remarks>
    Public Function ListDevicesCatalogue(ByVal DeviceCode As String, ByRef Devices As System.Collections.Generic.List(Of CatalogueBTDevice)) As enRetriveListDevicesCatalogue
        ' While lcBusy is set the call returns enBusy at once, with no log line and no change to
        ' Devices.
        If Not lcBusy Then
            Return ACTListDevicesCatalogue(DeviceCode, Devices)
        Else
            Return enRetriveListDevicesCatalogue.enBusy
        End If
    End Function

    ''' <summary>
    ''' Metodo per il recupero elenco devices catalogo filtrato per DeviceCode
    ''' </summary>
    ''' <param name="DeviceCode">String</param>
    ''' <param name="Devices">System.Collections.Generic.List(Of CatalogueBTDevice)</param>
    ''' <returns>enRetriveListDevicesCatalogue</returns>
    ''' <remarks></remarks>
    Private Function ACTListDevicesCatalogue(ByVal DeviceCode As String, ByRef Devices As System.Collections.Generic.List(Of CatalogueBTDevice)) As enRetriveListDevicesCatalogue
        Ins2Log("ListDevicesCatalogue", "========= Start procedure =========")

        Try
            ' As in the other overloads, the init check precedes all work, so Devices stays
            ' untouched on enLibNotInit.
            If Not lcLibInit Then
                Ins2Log("ListDevicesCatalogue", "Lib not Init")
                Return enRetriveListDevicesCatalogue.enLibNotInit
            End If

            Dim QueryFilter As New Generic.Dictionary(Of String, String)
            QueryFilter.Add("makelist", 1)
            ' A Nothing DeviceCode is still added, since Dictionary accepts a null value, and the
            ' log line below then shows an empty code.
            QueryFilter.Add("DeviceCode", DeviceCode)

            Ins2Log("ListDevicesCatalogue", "Find devices list for DeviceCode:" & DeviceCode)

            Select Case ACTGetDeviceData(QueryFilter, Devices)
                Case True
                    Ins2Log("ListDevicesCatalogue", "Procedure Ok")
                    Return enRetriveListDevicesCatalogue.enNoError
                Case Else
                    Ins2Log("ListDevicesCatalogue", "No data")
                    Return enRetriveListDevicesCatalogue.enNodata
            End Select

        Catch ex As Exception
            Ins2Log("ListDevicesCatalogue", ex.ToString)
            Return enRetriveListDevicesCatalogue.enGenericError
        End Try

    End Function

    ''' <summary>
    ''' Metodo per il recupero elenco devices catalogo filtrato per i parametri passati
    ''' </summary>
    ''' <param name="Id_Bus">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_System">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_Family">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_Brand">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_Line">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Config_Mode">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Devices">System.Collections.Generic.List(Of CatalogueBTDevice)</param>
    ''' <returns>enRetriveListDevicesCatalogue</returns>
    ''' <remarks></remarks>
    Public Function ListDevicesCatalogue(ByVal Id_Bus As Integer?, _
                            ByVal Id_System As Integer?, _
                            ByVal Id_Family As Integer?, _
                            ByVal Id_Brand As Integer?, _
                            ByVal Id_Line As Integer?, _
                            ByVal Config_Mode As Integer?, _
                            ByRef Devices As System.Collections.Generic.List(Of CatalogueBTDevice)) As enRetriveListDevicesCatalogue


        ' The six nullable filters are forwarded as they are; turning them into filter keys
        ' happens only in the ACT overload.
        If Not lcBusy Then
            Return ACTListDevicesCatalogue(Id_Bus, Id_System, Id_Family, Id_Brand, Id_Line, Config_Mode, Devices)
        Else
            Return enRetriveListDevicesCatalogue.enBusy
        End If


    End Function

    ''' <summary>
    ''' Metodo per il recupero elenco devices catalogo filtrato per i parametri passati
    ''' </summary>
    ''' <param name="Id_Bus">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_System">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_Family">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_Brand">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Id_Line">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Config_Mode">Int Nullable: valori possibili (-1 se null per non filtrare)</param>
    ''' <param name="Devices">System.Collections.Generic.List(Of CatalogueBTDevice)</param>
    ''' <returns>enRetriveListDevicesCatalogue</returns>
    ''' <remarks></remarks>
    Private Function ACTListDevicesCatalogue(ByVal Id_Bus As Integer?, _
                            ByVal Id_System As Integer?, _
                            ByVal Id_Family As Integer?, _
                            ByVal Id_Brand As Integer?, _
                            ByVal Id_Line As Integer?, _
                            ByVal Config_Mode As Integer?, _
                            ByRef Devices As System.Collections.Generic.List(Of CatalogueBTDevice)) As enRetriveListDevicesCatalogue
        Ins2Log("ListDevicesCatalogue", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("ListDevicesCatalogue", "Lib not Init")
                Return enRetriveListDevicesCatalogue.enLibNotInit
            End If

            Dim QueryFilter As New Generic.Dictionary(Of String, String)
            ' "makelist" is always present, and each filter key below is added only when its
            ' argument has a value.
            QueryFilter.Add("makelist", 1)

            ' A Nothing argument leaves its key out entirely, while any value, -1 included, is
            ' added as text; Id_Bus = 3 becomes "Id_Bus" -> "3", and Id_Bus = -1 becomes "Id_Bus"
            ' -> "-1".
            If Id_Bus.HasValue Then QueryFilter.Add("Id_Bus", Id_Bus)
            If Id_System.HasValue Then QueryFilter.Add("Id_System", Id_System)
            If Id_Family.HasValue Then QueryFilter.Add("Id_Family", Id_Family)
            If Id_Brand.HasValue Then QueryFilter.Add("Id_Brand", Id_Brand)
            If Id_Line.HasValue Then QueryFilter.Add("Id_Line", Id_Line)
            If Config_Mode.HasValue Then QueryFilter.Add("Config_Mode", Config_Mode)
            ' The marker key "ListDevicesCatalogue" with value "1" is added on every call from
            ' this overload, and only this overload adds it.
            QueryFilter.Add("ListDevicesCatalogue", 1)

            ' Nothing values print as empty text, and Config_Mode is not part of this message, so
            ' the log shows five of the six filters.
            Ins2Log("ListDevicesCatalogue", String.Format("Find devices list for Id_Bus:{0} Id_System:{1} Id_Family:{2} Id_Brand:{3} Id_Line:{4}", Id_Bus, Id_System, Id_Family, Id_Brand, Id_Line))

            ' The same True/else mapping as the other overloads: True gives enNoError, anything
            ' else enNodata.
            Select Case ACTGetDeviceData(QueryFilter, Devices)
                Case True
                    Ins2Log("ListDevicesCatalogue", "Procedure Ok")
                    Return enRetriveListDevicesCatalogue.enNoError
                Case Else
                    Ins2Log("ListDevicesCatalogue", "No data")
                    Return enRetriveListDevicesCatalogue.enNodata
            End Select

        Catch ex As Exception
            Ins2Log("ListDevicesCatalogue", ex.ToString)
            Return enRetriveListDevicesCatalogue.enGenericError
        End Try

    End Function


    ''' <summary>
    ''' Metodo per il recupero elenco KeyObject consentiti per il device accettato in input
    ''' </summary>
    ''' <param name="ID_Device">Intero ID_Device</param>
    ''' <param name="Slot">List(Of Integer): elenco degli slot</param>
    ''' <param name="KeyObject">List(Of CatalogueKeyObject): elenco ID_Group consentiti</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListAllowedKeyObject4Device(ByVal ID_Device As Integer, _
                                                ByRef Slot As System.Collections.Generic.List(Of Integer),
                                                ByRef KeyObject As System.Collections.Generic.List(Of CatalogueKeyObject)) As enRetriveListAllowedKeyObject4Device
        If Not lcBusy Then
            Return ACTListAllowedKeyObject4Device(ID_Device, Slot, KeyObject)
        Else
            Return enRetriveListAllowedKeyObject4Device.enBusy
        End If
    End Function

    ''' <summary>
    ''' Goes from device to item through lcDT_EN_DEVICE, asks the SQL connector for the item's
    ''' conditions, and returns parallel lists: Slot(i) is the first slot of KeyObject(i).
    ''' </summary>
    Private Function ACTListAllowedKeyObject4Device(ByVal ID_Device As Integer, _
                                                            ByRef Slot As System.Collections.Generic.List(Of Integer), _
                                                            ByRef KeyObject As System.Collections.Generic.List(Of CatalogueKeyObject)) As enRetriveListAllowedKeyObject4Device
        Ins2Log("ListAllowedKeyObject4Device", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("ListAllowedKeyObject4Device", "Lib not Init")
                Return enRetriveListAllowedKeyObject4Device.enLibNotInit
            End If

            Ins2Log("ListAllowedKeyObject4Device", "Find KeyObjects with ID_Device:" & ID_Device)

            ' Filtro lista allw_obj_item sulla base dell'elenco dei KeyObject ottenuti
            ' Richiamo API con filtro ID_ITEM
            Dim ID_ITEM As Integer = 0

            ' The query is deferred, so it is evaluated once by Count and again by the For Each;
            ' Field(Of Integer) throws on a null ID_Device cell, which ends as enGenericError.
            Dim DT_Filtered As EnumerableRowCollection(Of DataRow) = From row In lcDT_EN_DEVICE Where row.Field(Of Integer)("ID_Device") = ID_Device Select row

            ' No row for the device means enNodata, and Slot and KeyObject keep the references the
            ' caller passed.
            If DT_Filtered.Count = 0 Then
                Ins2Log("ListAllowedKeyObject4Device", "No data")
                Return enRetriveListAllowedKeyObject4Device.enNodata
            Else
                Dim DeviceSlots As Integer

                ' When several rows match, the last non-null slots and ID_ITEM win; a null cell
                ' keeps the value taken from an earlier row, and ID_ITEM stays 0 if every cell is
                ' null.
                For Each row As DataRow In DT_Filtered
                    If Not IsDBNull(row("slots")) Then DeviceSlots = row("slots")
                    If Not IsDBNull(row("ID_ITEM")) Then ID_ITEM = row("ID_ITEM")
                Next

                ' A zero or entirely null slots value stops the lookup with enNodata before any
                ' database call, whatever ID_ITEM holds.
                If DeviceSlots = 0 Then
                    Ins2Log("ListAllowedKeyObject4Device", "No data")
                    Return enRetriveListAllowedKeyObject4Device.enNodata
                End If

                Dim QueryFilter As New Generic.Dictionary(Of String, String)

                QueryFilter.Clear()
                QueryFilter.Add("Id_Device", ID_Device)

                Dim DS As DataSet = Nothing

                ' The condition rows are fetched by ID_ITEM alone, and only the Success result
                ' continues; every other result becomes enNodata.
                Select Case lcSqlConnector.GetConditionbyID_ITEM(ID_ITEM, DS)
                    Case SqlConnector.enResultGetConditionbyID_ITEM.Success

                        If DS.Tables.Count > 0 Then

                            ' The table is looked up by name, and a DataSet whose tables lack
                            ' "AS_OBJECT_ITEM" yields Nothing here, so the Rows access below
                            ' throws and the method returns enGenericError.
                            Dim DT_As_Whe_OI As DataTable = DS.Tables("AS_OBJECT_ITEM")

                            If DT_As_Whe_OI.Rows.Count > 0 Then

                                ' The output lists are replaced only once condition rows exist, so
                                ' every earlier enNodata return leaves the caller's lists as
                                ' passed.
                                Slot = New Generic.List(Of Integer)

                                KeyObject = New Generic.List(Of CatalogueKeyObject)

                                ' Filtro lista catalogue con allow key object list
                                Dim DTin_DTcatalogue = From row In DT_As_Whe_OI Order By row.Field(Of String)("Condition"), row.Field(Of Integer?)("FIRST_SLOT") Select myKEY_OBJECT = CStr(row("KEY_OBJECT")), myFIRST_SLOT = If(row.Field(Of Integer?)("FIRST_SLOT"), 0)

                                ' Rows are ordered by Condition, then by FIRST_SLOT with Nothing
                                ' sorting first, and a Nothing slot is then reported as 0; CStr on
                                ' a null KEY_OBJECT throws and ends as enGenericError.
                                If DTin_DTcatalogue.Count > 0 Then

                                    ' Example: rows (C1, slot 2, "10") and (C1, slot Nothing,
                                    ' "11") are visited as ("11", 0) and then ("10", 2), so Slot
                                    ' becomes {0, 2} and KeyObject holds the details for "11" and
                                    ' then "10".
                                    For Each rw In (From rev In DTin_DTcatalogue Distinct)
                                        Dim CatalogueKeyObject As CatalogueKeyObject = Nothing

                                        ' Each key-object code is resolved to its catalogue
                                        ' detail, and Slot and KeyObject are appended together so
                                        ' their indexes stay paired.
                                        Select Case ACTRetriveKeyobjectCatalogueDetail(rw.myKEY_OBJECT, CatalogueKeyObject)
                                            Case enRetriveKeyobjectCatalogueDetail.enNoError
                                                Slot.Add(rw.myFIRST_SLOT)
                                                KeyObject.Add(CatalogueKeyObject)
                                            Case Else
                                                ' One unresolved key object aborts the whole lookup
                                                ' with enNodata, but the entries added before it
                                                ' stay in the caller's new lists.
                                                Ins2Log("ListAllowedKeyObject4Device", "No data")
                                                Return enRetriveListAllowedKeyObject4Device.enNodata
                                        End Select
                                    Next
                                    ' enNoError is reached only when every distinct pair resolved.
                                    Return enRetriveListAllowedKeyObject4Device.enNoError

                                Else
                                    Ins2Log("ListAllowedKeyObject4Device", "No data")
                                    Return enRetriveListAllowedKeyObject4Device.enNodata
                                End If
                            Else
                                Ins2Log("ListAllowedKeyObject4Device", "No data")
                                Return enRetriveListAllowedKeyObject4Device.enNodata
                            End If

                        Else
                            Ins2Log("ListAllowedKeyObject4Device", "No data")
                            Return enRetriveListAllowedKeyObject4Device.enNodata
                        End If

                    Case Else
                        Ins2Log("ListAllowedKeyObject4Device", "No data")
                        Return enRetriveListAllowedKeyObject4Device.enNodata
                End Select

            End If

        Catch ex As Exception
            Ins2Log("ListAllowedKeyObject4Device", ex.ToString)
            Return enRetriveListAllowedKeyObject4Device.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Metodo per il recupero elenco VirginKeyObject consentiti per il device accettato in input
    ''' </summary>
    ''' <param name="ID_Device">Intero ID_Device</param>
    ''' <param name="Slot">List(Of Integer): elenco degli slot</param>
    ''' <param name="VirginKeyObject">List(Of Integer): elenco ID_Group consentiti</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListAllowedVirginKeyObject4Device(ByVal ID_Device As Integer, _
                                                ByRef Slot As System.Collections.Generic.List(Of Integer),
                                                ByRef VirginKeyObject As System.Collections.Generic.List(Of Integer)) As enRetriveListAllowedVirginKeyObject4Device
        If Not lcBusy Then
            Return ACTListAllowedVirginKeyObject4Device(ID_Device, Slot, VirginKeyObject)
        Else
            Return enRetriveListAllowedVirginKeyObject4Device.enBusy
        End If
    End Function

    ''' <summary>
    ''' Resolves the device to its ID_ITEM and returns the virgin key objects allowed for that item,
    ''' with their slot counts, as two parallel lists.
    ''' </summary>
    Private Function ACTListAllowedVirginKeyObject4Device(ByVal ID_Device As Integer, _
                                                            ByRef Slot As System.Collections.Generic.List(Of Integer), _
                                                            ByRef VirginKeyObject As System.Collections.Generic.List(Of Integer)) As enRetriveListAllowedVirginKeyObject4Device
        Ins2Log("ListAllowedVirginKeyObject4Device", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("ListAllowedVirginKeyObject4Device", "Lib not Init")
                Return enRetriveListAllowedVirginKeyObject4Device.enLibNotInit
            End If

            Ins2Log("ListAllowedVirginKeyObject4Device", "Find VirginKeyObjects with ID_Device:" & ID_Device)

            Dim ID_ITEM As Integer = 0

            Dim DTinEN_DEVICE As EnumerableRowCollection(Of DataRow) = From row In lcDT_EN_DEVICE Where row.Field(Of Integer)("ID_Device") = ID_Device Select row

            If DTinEN_DEVICE.Count > 0 Then
                ' The last matching row's ID_ITEM is kept, and a null ID_ITEM cell cannot be
                ' converted to Integer, so it throws and ends as enGenericError.
                For Each row As DataRow In DTinEN_DEVICE
                    ID_ITEM = row("ID_ITEM")
                Next
            End If

            ' No matching row, or an ID_ITEM of 0 or less, returns enNodata before the output
            ' lists are touched.
            If ID_ITEM > 0 Then
                Dim QueryFilter As New Generic.Dictionary(Of String, String)

                QueryFilter.Clear()
                QueryFilter.Add("ID_ITEM", ID_ITEM)

                ' From here on the caller always receives new lists, and any later enNodata hands
                ' back these empty or partly filled lists rather than the originals.
                Slot = New Generic.List(Of Integer)
                VirginKeyObject = New Generic.List(Of Integer)

                Dim DS As DataSet = Nothing

                ' Only the Success result reads the DataSet; any other result returns enNodata
                ' with empty lists.
                Select Case lcSqlConnector.GetAllowedVirginKeyObject4Device(QueryFilter, DS)
                    Case SqlConnector.enGetAllowedVirginKeyObject4Device.Success
                        Dim CatalogueKeyObject As Generic.List(Of CatalogueKeyObject) = Nothing

                        Dim listAllowedVirginKO4DeviceCurrent As New Generic.List(Of Integer)

                        ' The tables are scanned by name, and only "AS_ITEM_VIRGIN_OBJECT" with at
                        ' least one row gives a result.
                        For Each DT As DataTable In DS.Tables

                            Select Case DT.TableName
                                Case "AS_ITEM_VIRGIN_OBJECT"
                                    If DT.Rows.Count > 0 Then

                                        For Each row As DataRow In DT.Rows
                                            ' A row with a null SLOTS or a null VIRGIN_KEY_OBJECT
                                            ' is skipped whole, so the two lists keep the same
                                            ' length and Slot(i) belongs to VirginKeyObject(i).
                                            If Not IsDBNull(row("SLOTS")) AndAlso Not IsDBNull(row("VIRGIN_KEY_OBJECT")) Then
                                                Slot.Add(row("SLOTS"))
                                                VirginKeyObject.Add(row("VIRGIN_KEY_OBJECT"))
                                            End If
                                        Next
                                        ' enNoError is returned once the table has rows, even if
                                        ' every row was skipped for null cells, which leaves both
                                        ' lists empty.
                                        Ins2Log("ListAllowedVirginKeyObject4Device", "Procedure Ok")
                                        Return enRetriveListAllowedVirginKeyObject4Device.enNoError
                                    End If
                            End Select

                        Next
                        ' Reached when the DataSet has no "AS_ITEM_VIRGIN_OBJECT" table or that
                        ' table is empty.
                        Ins2Log("ListAllowedVirginKeyObject4Device", "No data")
                        Return enRetriveListAllowedVirginKeyObject4Device.enNodata
                    Case Else
                        Ins2Log("ListAllowedVirginKeyObject4Device", "No data")
                        Return enRetriveListAllowedVirginKeyObject4Device.enNodata
                End Select

            Else
                Ins2Log("ListAllowedVirginKeyObject4Device", "No data")
                Return enRetriveListAllowedVirginKeyObject4Device.enNodata
            End If
        Catch ex As Exception
            Ins2Log("ListAllowedVirginKeyObject4Device", ex.ToString)
            Return enRetriveListAllowedVirginKeyObject4Device.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Metodo per il recupero elenco KeyObject consentiti per il VirginKeyObject accettato in input
    ''' </summary>
    ''' <param name="VirginKeyObject">Intero VirginKeyObject</param>
    ''' <param name="KeyObject">List(Of Integer): elenco ID_Group consentiti</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListAllowedKeyObject4VirginKeyO(ByVal VirginKeyObject As Integer, _
                                                ByRef KeyObject As System.Collections.Generic.List(Of Integer)) As enRetriveListAllowedKeyObject4VirginKeyO
        If Not lcBusy Then
            Return ACTListAllowedKeyObject4VirginKeyO(VirginKeyObject, KeyObject)
        Else
            Return enRetriveListAllowedKeyObject4VirginKeyO.enBusy
        End If
    End Function

    ''' <summary>
    ''' Lists the key objects allowed for one virgin key object, querying by VIRGIN_KEY_OBJECT only;
    ''' no device row or lcDT_EN_DEVICE lookup is involved.
    ''' </summary>
    Private Function ACTListAllowedKeyObject4VirginKeyO(ByVal VirginKeyObject As Integer, _
                                                            ByRef KeyObject As System.Collections.Generic.List(Of Integer)) As enRetriveListAllowedKeyObject4VirginKeyO
        Ins2Log("ListAllowedKeyObject4VirginKeyO", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("ListAllowedKeyObject4VirginKeyO", "Lib not Init")
                Return enRetriveListAllowedKeyObject4VirginKeyO.enLibNotInit
            End If

            Ins2Log("ListAllowedKeyObject4VirginKeyO", "Find VirginKeyObjects with VirginKeyObject:" & VirginKeyObject)

            Dim QueryFilter As New Generic.Dictionary(Of String, String)

            QueryFilter.Clear()
            QueryFilter.Add("VIRGIN_KEY_OBJECT", VirginKeyObject)

            ' KeyObject is replaced before the query, so every return after this line except
            ' enGenericError from a later throw hands the caller a new list, empty on enNodata.
            KeyObject = New Generic.List(Of Integer)

            Dim DS As DataSet = Nothing

            Select Case lcSqlConnector.GetAllowedKeyObject4VirginKeyO(QueryFilter, DS)
                Case SqlConnector.enGetAllowedKeyObject4VirginKeyO.Success
                    Dim CatalogueKeyObject As Generic.List(Of CatalogueKeyObject) = Nothing


                    Dim listAllowedKeyO4VirginKOCurrent As New Generic.List(Of Integer)

                    ' Only a table named "AS_OBJECT_VIRGIN_OBJECT" with at least one row is read,
                    ' and any other table is passed over.
                    For Each DT As DataTable In DS.Tables

                        Select Case DT.TableName
                            Case "AS_OBJECT_VIRGIN_OBJECT"
                                If DT.Rows.Count > 0 Then

                                    For Each row As DataRow In DT.Rows
                                        ' A null KEY_OBJECT is skipped, so a table whose cells are
                                        ' all null still returns enNoError with an empty list.
                                        If Not IsDBNull(row("KEY_OBJECT")) Then KeyObject.Add(row("KEY_OBJECT"))
                                    Next
                                    Ins2Log("ListAllowedKeyObject4VirginKeyO", "Procedure Ok")
                                    Return enRetriveListAllowedKeyObject4VirginKeyO.enNoError
                                End If
                        End Select

                    Next
                    ' Reached when no matching table has rows.
                    Ins2Log("ListAllowedKeyObject4VirginKeyO", "No data")
                    Return enRetriveListAllowedKeyObject4VirginKeyO.enNodata
                Case Else
                    Ins2Log("ListAllowedKeyObject4VirginKeyO", "No data")
                    Return enRetriveListAllowedKeyObject4VirginKeyO.enNodata
            End Select


        Catch ex As Exception
            Ins2Log("ListAllowedKeyObject4VirginKeyO", ex.ToString)
            Return enRetriveListAllowedKeyObject4VirginKeyO.enGenericError
        End Try
    End Function


#Region "Project New"

    ''' <summary>
    ''' Metodo per la creazione di un nuovo progetto vuote
    ''' </summary>
    ''' <param name="Name">Nome Progetto</param>
    ''' <param name="Ver">Version</param>
    ''' <param name="ProjectGuid">Project Guid</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function NewProject(ByVal Name As String, _
                        ByVal Ver As String, _
                        ByVal ProjectGuid As Guid) As enNewProject
        If Not lcBusy Then
            Return ACTNewProject(Name, Ver, ProjectGuid)
        Else
            Return enNewProject.enBusy
        End If

    End Function

    ''' <summary>
    ''' Builds the project database from the template copy at _DBPathMHPrj, registers the project in
    ''' it, and resets the cached installation, the device collection and the apartment id for the
    ''' new project.
    ''' </summary>
    Private Function ACTNewProject(ByVal Name As String, _
                            ByVal Ver As String, _
                            ByVal ProjectGuid As Guid) As enNewProject
        Ins2Log("NewProject", "========= Start procedure =========")

        Try
            If Not lcLibInit Then
                Ins2Log("NewProject", "Lib not Init")
                Return enNewProject.enLibNotInit
            End If


            ' The open project connection is closed first so the database file can be deleted or
            ' replaced; the returned code is not examined.
            Dim res As Integer = lcSqlConnector.CloseConnectionProject

            Dim DBOnCopyPath As String
            Dim ID_APART As Integer

            'copio file project da template
            Ins2Log("NewProject", "Copy project file from template")

            ' The file name is the Guid in its default hyphenated form plus ".db", placed under
            ' _PathWorking.
            DBOnCopyPath = IO.Path.Combine(_PathWorking, ProjectGuid.ToString & ".db")

            ' File.Copy does not overwrite, so an existing file must be deleted before the
            ' template is copied. An error from the delete ends as enGenericError. An error from
            ' the copy is ignored here, and the file is checked again before it is opened.
            If IO.File.Exists(DBOnCopyPath) Then
                Try
                    IO.File.Delete(DBOnCopyPath)
                Catch ex As Exception
                    Ins2Log("NewProject", ex.ToString)
                    Return enNewProject.enGenericError
                End Try
            End If
            Try
                IO.File.Copy(_DBPathMHPrj, DBOnCopyPath)
            Catch ex As Exception

            End Try

            'apro prjoect file
            Ins2Log("NewProject", "Open project file")

            ' The connection is closed a second time, before the file at
            ' lcSqlConnector.DBProjectPath, the previous project's path, is removed.
            res = lcSqlConnector.CloseConnectionProject
            If IO.File.Exists(lcSqlConnector.DBProjectPath) Then

                ' Any file not named MHPRJ.DB, compared case-insensitively through ToUpper, is
                ' deleted; if that path equals DBOnCopyPath, because the same Guid is created
                ' again, the fresh copy is deleted here and restored below.
                If IO.Path.GetFileName(lcSqlConnector.DBProjectPath).ToUpper <> "MHPRJ.DB" Then IO.File.Delete(lcSqlConnector.DBProjectPath)

            End If

            ' This second copy is not wrapped, so a missing template or a locked target throws and
            ' the method returns enGenericError.
            If Not IO.File.Exists(DBOnCopyPath) Then IO.File.Copy(_DBPathMHPrj, DBOnCopyPath)


            ' A failed open returns enErrorOpenDBProject, before any cached state has changed.
            If Not lcSqlConnector.OpenConnectionProject(DBOnCopyPath) Then
                Ins2Log("NewProject", "Error during open db project")
                Return enNewProject.enErrorOpenDBProject
            End If

            ' ID_APART starts at 0, and the value it holds after this call becomes lcID_APARTMENT;
            ' any result other than enNoError returns enErrorDuringInsert with no log line and the
            ' cached state still unchanged.
            Select Case lcSqlConnector.SetNewProject(Name, Ver, ProjectGuid, ID_APART)
                Case Is <> SqlConnector.enResultSetNewProject.enNoError
                    Return enNewProject.enErrorDuringInsert
            End Select

            lcID_APARTMENT = ID_APART

            ' The cached project data changes only after the insert succeeds, and lcProjectGuid
            ' holds the same Guid that names the database file.
            lcProjectGuid = ProjectGuid

            ' A new installation object replaces the cached one, carrying the Guid as text, the
            ' given name and type "1".
            lcCacheBTInstallation = New CyneVex.BTInstallation
            lcCacheBTInstallation.ID_Project = ProjectGuid.ToString
            lcCacheBTInstallation.Name = Name
            lcCacheBTInstallation.Type = "1"

            ' The device cache becomes a new, empty collection, so devices of the previous project
            ' are no longer held here.
            lcCacheBtDevice = New CalraVia.Core.Asynch.SafeObservableCollection(Of BTDevice)

            ' Static data is loaded only after the caches are reset, so a failure here still
            ' leaves them pointing at the new project; it returns the same code and log message as
            ' a failed open.
            If Not LoadStaticDataFromProject() Then
                Ins2Log("NewProject", "Error during open db project")
                Return enNewProject.enErrorOpenDBProject
            End If

            Ins2Log("NewProject", "Procedure Ok")
            Return enNewProject.enNoError
        Catch ex As Exception
            Ins2Log("NewProject", ex.ToString)
            Return enNewProject.enGenericError
        End Try

    End Function

#End Region

End Class
