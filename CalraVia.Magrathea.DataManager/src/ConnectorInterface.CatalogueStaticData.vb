' Builds catalogue objects from in-memory static DataTables and finds device rows from a set of
' lookup keys. Each function reads the class-level tables (lcDT_EN_KEY_OBJECT, lcDT_EN_ICON,
' lcDT_AS_ICON_KO, lcDT_EN_DEVICE), fills a list passed ByRef, logs its start and end through
' Ins2Log, and reports success as a Boolean. Any exception is logged and turned into False.
' GetID_Device first checks lcLibInit, then picks one query from the dictionary keys or hands the
' whole dictionary to lcSqlConnector for the catalogue listing.
Imports System.Data.OleDb
Imports CalraVia.Core
Partial Public Class ConnectorInterface
#Region " Field "
#End Region

#Region " Private for GetCatalogueListKeyObject4Family "
    ''' <summary>
    ''' Returns one CatalogueKeyObject for each key_object row whose id is in ListKeyObject. Ids
    ''' with no matching row are simply absent from the result.
    ''' </summary>
    Private Function GetCatalogueKeyObjectListFromStaticData(ListKeyObject As List(Of Integer), ByRef ListCatalogueKeyObject As List(Of CyneVex.CatalogueKeyObject)) As Boolean
        Try
            Ins2Log("GetCatalogueKeyObjectListFromStaticData", "Start")
            ' Field(Of Integer) throws on a null key_object, so such a row makes the call return
            ' False instead of being skipped.
            Dim myQuery = (From DT_KO In lcDT_EN_KEY_OBJECT.AsEnumerable Join myList In ListKeyObject On DT_KO.Field(Of Integer)("key_object") Equals myList Select DT_KO)

            ' The list is replaced before the loop, so after a failure the caller may hold a
            ' partly filled list.
            ListCatalogueKeyObject = New List(Of CyneVex.CatalogueKeyObject)

            ' A repeated id in ListKeyObject joins to the same DataRow object again, and Distinct
            ' collapses those repeats into one entry.
            For Each row In myQuery.Distinct
                Dim ck As New CyneVex.CatalogueKeyObject
                ' Null columns are skipped, so the object keeps its default for that property.
                If Not IsDBNull(row.Item("descr")) Then
                    ck.Desc = CStr(row.Item("descr"))
                End If
                If Not IsDBNull(row.Item("key_object")) Then
                    ' Name and ID_Object get the same text, for example key_object 42 gives "42"
                    ' in both.
                    ck.Name = CStr(row.Item("key_object"))
                    ck.ID_Object = CStr(row.Item("key_object"))
                End If
                If Not IsDBNull(row.Item("slots")) Then
                    ck.SlotsSize = CInt(row.Item("slots"))
                End If
                If Not IsDBNull(row.Item("id_family")) Then
                    ck.KeyObject_Family = CStr(row.Item("id_family"))
                End If

                If Not IsDBNull(row.Item("is_interface")) Then
                    ck.Is_Interface = CBool(row.Item("is_interface"))
                End If
                ListCatalogueKeyObject.Add(ck)
            Next row

            Ins2Log("GetCatalogueKeyObjectListFromStaticData", "Procedure OK")
            Return True

        Catch ex As Exception
            Ins2Log("GetCatalogueKeyObjectListFromStaticData", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every icon, sorted by ascending ID_ICON, into a new list.
    ''' </summary>
    Private Function GetCatalogueIconFromStaticData(ByRef ListBTIcon As List(Of CyneVex.BTIcon)) As Boolean
        Try
            Ins2Log("GetCatalogueIconFromStaticData", "Start")
            Dim myQuery = From row In lcDT_EN_ICON.AsEnumerable Order By row.Field(Of Integer)("ID_ICON") Select row

            ListBTIcon = New List(Of CyneVex.BTIcon)

            For Each row In myQuery.Distinct
                Dim ck As New CyneVex.BTIcon
                If Not IsDBNull(row.Item("ID_ICON")) Then
                    ck.Id_Icon = CInt(row.Item("ID_ICON"))
                End If
                If Not IsDBNull(row.Item("DESCR")) Then
                    ck.Desc = CStr(row.Item("DESCR"))
                End If
                If Not IsDBNull(row.Item("ICON_FILE")) Then
                    ck.Icon_File = CStr(row.Item("ICON_FILE"))
                End If
                ListBTIcon.Add(ck)
            Next row

            Ins2Log("GetCatalogueIconFromStaticData", "Procedure OK")
            Return True
        Catch ex As Exception
            Ins2Log("GetCatalogueIconFromStaticData", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the icon subtypes assigned to one key object, each with the description of its icon,
    ''' sorted by SUBTYPE.
    ''' </summary>
    Private Function GetCatalogueListIconSubTypeForKeyObject(KeyObject As Integer, ByRef BTIconKO As List(Of CyneVex.BTIconKO)) As Boolean
        Try
            Ins2Log("GetCatalogueListIconSubTypeForKeyObject", "Start")

            ' KEY_OBJECT is compared late-bound against the integer. A null DESCR makes CStr throw
            ' once the loop runs the query, and the call then returns False.
            Dim myResult = From row1 In lcDT_AS_ICON_KO.AsEnumerable Join row2 In lcDT_EN_ICON.AsEnumerable On row1.Field(Of Integer)("ID_ICON") Equals row2.Field(Of Integer)("ID_ICON") Where row1.Item("KEY_OBJECT") = KeyObject Order By CInt(row1.Item("SUBTYPE")) Select myQuery = row1, myDescr = CStr(row2.Item("DESCR"))

            BTIconKO = New List(Of CyneVex.BTIconKO)
            For Each row In myResult.Distinct
                Dim ck As New CyneVex.BTIconKO
                If Not IsDBNull(row.myQuery.Item("SUBTYPE")) Then
                    ck.SubType = CInt(row.myQuery.Item("SUBTYPE"))
                End If
                If Not IsDBNull(row.myQuery.Item("KEY_OBJECT")) Then
                    ck.KeyObject = CInt(row.myQuery.Item("KEY_OBJECT"))
                End If
                If Not IsDBNull(row.myQuery.Item("ID_ICON")) Then
                    ck.Id_Icon = CInt(row.myQuery.Item("ID_ICON"))
                End If
                If Not IsDBNull(row.myDescr) Then
                    ck.Desc = CStr(row.myDescr)
                End If
                ' Modifiable is stored as an integer, not as a Boolean.
                If Not IsDBNull(row.myQuery.Item("Modifiable")) Then
                    ck.Modifiable = CInt(row.myQuery.Item("Modifiable"))
                End If
                BTIconKO.Add(ck)
            Next row

            Ins2Log("GetCatalogueListIconSubTypeForKeyObject", "Procedure OK")
            Return True
        Catch ex As Exception
            Ins2Log("GetCatalogueListIconSubTypeForKeyObject", ex.ToString)
            Return False
        End Try

    End Function
#End Region

#Region " Private for GetDevice4Catalogue "

    ''' <summary>
    ''' Fills ListId_Device with device rows matching the first usable key set in DictionaryIn.
    ''' Unique is True when at most one row matched. Returns True only when rows were found, and
    ''' also True when the library is not initialised.
    ''' </summary>
    Private Function GetID_Device(DictionaryIn As Dictionary(Of String, String), ByRef ListId_Device As List(Of DataRow), ByRef Unique As Boolean) As Boolean
        Try
            Dim DeviceCode As String = ""
            Dim Id_Device As Integer = -1
            Dim Id_System As Integer = -1
            Dim ObjectModel As Integer = -1
            Dim id_Brand As Integer = -1
            Dim Id_Line As Integer = -1
            Dim Visible As Integer = -1
            Dim MakeList As Integer = -1
            Dim Id_Bus As Integer = -1
            Dim Id_Family = -1
            Dim Not_IsGateway As Boolean = False

            Dim ListDevicesCatalogue As Boolean = False
            Ins2Log("GetID_Device", "Start")
            ' This early exit leaves ListId_Device and Unique untouched, yet still reports
            ' success.
            If lcLibInit = False Then
                Ins2Log("GetID_Device", "Lib not Init")
                Return True
            End If
            ' Nothing assigned to a Boolean gives False, so a caller that passes an old True value
            ' does not keep it.
            Unique = Nothing
            Dim myQuery As EnumerableRowCollection(Of DataRow)
            ' Keys are matched without regard to case. Numeric values are converted from the
            ' string on assignment, so a non-numeric value throws and the call returns False.
            For Each tmpKV As KeyValuePair(Of String, String) In DictionaryIn
                Select Case tmpKV.Key.ToUpper
                    Case "DEVICECODE"
                        DeviceCode = tmpKV.Value
                    Case "ID_DEVICE"
                        Id_Device = tmpKV.Value
                    Case "ID_SYSTEM"
                        Id_System = tmpKV.Value
                    Case "OBJECT_MODEL"
                        ObjectModel = tmpKV.Value
                    Case "ID_BRAND"
                        id_Brand = tmpKV.Value
                    Case "ID_LINE"
                        Id_Line = tmpKV.Value
                    Case "VISIBLE"
                        Visible = tmpKV.Value
                    Case "MAKELIST"
                        MakeList = tmpKV.Value
                    Case "ID_BUS"
                        Id_Bus = tmpKV.Value
                    Case "ID_FAMILY"
                        Id_Family = tmpKV.Value
                    ' These two keys act as flags: their presence alone sets True, whatever their
                    ' value.
                    Case "LISTDEVICESCATALOGUE"
                        ListDevicesCatalogue = True
                    Case "NOT_IS_GATEWAY"
                        Not_IsGateway = True
                End Select
            Next

            ' The catalogue listing bypasses the local tables and the key priority below. Unique
            ' stays False on this path.
            If ListDevicesCatalogue = True Then
                Dim returnDT As DataSet = Nothing
                Dim ResReadQuery = lcSqlConnector.GetDevice4Catalogue(DictionaryIn, returnDT)
                If ResReadQuery = SqlConnector.enResultGetCatalogueDeviceGeneralData.Result Then
                    Dim DTOut As DataTable = returnDT.Tables("LIST_DEVICE")
                    ' With no rows in LIST_DEVICE the output list is left as it was and the call
                    ' returns False.
                    If DTOut.Rows.Count > 0 Then
                        myQuery = From row In DTOut.AsEnumerable
                        ListId_Device = New List(Of DataRow)(myQuery.ToList)
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If

            ' Keys are tried in a fixed priority: id_Device first, then system with object model,
            ' then code with system, code alone, and finally the full list. Lower keys are ignored
            ' once a higher one is present.
            If Id_Device <> -1 Then
                Ins2Log("GetID_Device", "Query with ID_Device:" & Id_Device)
                ' Every branch sorts by progressive ascending, then id_Device descending. A
                ' null in either column throws while sorting, and the function returns False.
                myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where row.Item("id_Device") = Id_Device Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
            ElseIf Id_System <> -1 And ObjectModel <> -1 Then
                ' Brand and line only narrow a system and object-model search. Given without both
                ' system and model, they select nothing.
                If id_Brand <> -1 And Id_Line <> -1 Then
                    Ins2Log("GetID_Device", String.Format("Query with ID_System:{0} ModObj{1} id_Brand:{2} Id_Line:{3}", Id_System, ObjectModel, id_Brand, Id_Line))
                    myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("id_system") = Id_System And row.Item("modobj") = ObjectModel And row.Item("id_Brand") = id_Brand And row.Item("id_Line") = Id_Line) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
                ElseIf id_Brand <> -1 Then
                    Ins2Log("GetID_Device", String.Format("Query with ID_System:{0} ModObj{1} id_Brand:{2}", Id_System, ObjectModel, id_Brand))
                    myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("id_system") = Id_System And row.Item("modobj") = ObjectModel And row.Item("id_Brand") = id_Brand) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
                ElseIf Id_Line <> -1 Then
                    Ins2Log("GetID_Device", String.Format("Query with ID_System:{0} ModObj{1} Id_Line:{2}", Id_System, ObjectModel, Id_Line))
                    myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("id_system") = Id_System And row.Item("modobj") = ObjectModel And row.Item("id_Line") = Id_Line) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
                Else
                    Ins2Log("GetID_Device", String.Format("Query with ID_System:{0} ModObj{1}", Id_System, ObjectModel))
                    myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("id_system") = Id_System And row.Item("modobj") = ObjectModel) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
                End If
            ElseIf DeviceCode <> "" And Id_System <> -1 Then
                Ins2Log("GetID_Device", String.Format("Query with DeviceCode:{0} Id_System{1}", DeviceCode, Id_System))
                myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("code") = DeviceCode And row.Item("id_system") = Id_System) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
            ElseIf DeviceCode <> "" Then
                Ins2Log("GetID_Device", "Query with DeviceCode:" & DeviceCode)
                myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("code") = DeviceCode) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
            ElseIf Id_Device <> -1 Then
                Ins2Log("GetID_Device", "Query with ID_Device:" & Id_Device)
                myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (row.Item("id_Device") = Id_Device) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
            ElseIf MakeList <> -1 Then
                ' The whole list, only the visible devices when asked.
                Ins2Log("GetID_Device", "Query for the device list")
                ' CBool on the requested Visible treats 0 as False and any other number as True.
                ' With Visible=0, only rows whose visible column is False are kept.
                myQuery = From row In lcDT_EN_DEVICE.AsEnumerable Where (Visible = -1 OrElse CBool(row.Item("visible")) = CBool(Visible)) Order By CInt(row.Item("progressive")) Ascending, CInt(row.Item("id_Device")) Descending Select row
            End If

            ' myQuery stays Nothing when no recognised key was given, which is reported like an
            ' empty result.
            If myQuery IsNot Nothing Then
                Dim i As Integer = 0
                i = myQuery.Count

                ' Each Count runs the deferred query again over the table. Three matching rows
                ' give Unique=False, while zero or one row gives Unique=True.
                If myQuery.Count > 1 Then
                    Unique = False
                Else
                    Unique = True
                End If
                Ins2Log("GetID_Device", "Unique:" & Unique)
                ' The list is replaced even when the query is empty, so a False return here leaves
                ' the caller with an empty list.
                ListId_Device = New List(Of DataRow)(myQuery.ToList)
                If myQuery.Count > 0 Then
                    Return True
                Else
                    Ins2Log("GetID_Device", "Query result nothing")
                    Return False
                End If
            Else
                Ins2Log("GetID_Device", "Query result nothing")
                Return False
            End If
        Catch ex As Exception
            Ins2Log("GetID_Device", ex.ToString)
            Return False
        End Try
    End Function
#End Region

End Class
