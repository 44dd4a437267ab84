' Serves catalogue lookups for the connector: brands, lines, families, device configurations,
' device ids by code, key objects, icons and device pictures, each returned through a ByRef
' argument alongside a per-operation enum result. Each public function is a thin guard that
' returns enBusy while lcBusy is set and otherwise hands off to a private ACT-prefixed worker.
' Workers check lcLibInit first, log through Ins2Log, and turn an exception into their enum's
' error member. Data comes from shared state of the partial class: the device table
' lcDT_EN_DEVICE, lcSqlConnector, in-memory caches filled on a miss, and static-data helpers.
Imports CalraVia.Core.v3
Imports CalraVia.Services
Imports System.Data
Imports BtLoggerLib
Imports System.Data.SqlClient
Imports CyneVex
Partial Public Class ConnectorInterface

    ''' <summary>
    ''' retrieve  Device pictures by Device ID
    ''' </summary>
    ''' <param name="ID_Device"></param>
    ''' <param name="Pictures"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTRetriveDeviceCataloguePic(ByVal ID_Device As Integer, ByRef Pictures As List(Of String)) As enRetriveDeviceCataloguePic
        ' Worker for the picture lookup, called directly rather than through a busy guard in this
        ' file; it performs only the library-initialised check before querying.
        Ins2Log("RetriveDeviceCataloguePic", "========= Start procedure =========")
        Try
            ' Every worker starts with this test, so a call made before the library is initialised
            ' returns enLibNotInit without touching the ByRef output.
            If Not lcLibInit Then
                Ins2Log("RetriveDeviceCataloguePic", "Lib not Init")
                Return enRetriveDeviceCataloguePic.enLibNotInit
            End If

            ' The filter is a string-to-string dictionary, so the integer id is converted to text
            ' on insertion; the dictionary is cleared and refilled just before the call so that
            ' only the Id_Device key reaches ActionRetrivePictureDevice.
            Dim whereParam As New Dictionary(Of String, String)
            whereParam.Add("Id_device", ID_Device)
            Ins2Log("RetriveDeviceCataloguePic", "Get DB Data for ID_Device:" & ID_Device)
            whereParam.Clear()
            whereParam.Add("Id_Device", ID_Device)
            ' ActionRetrivePictureDevice fills Pictures through its ByRef argument; a False result
            ' is mapped to enNodata, not to an error.
            Select Case ActionRetrivePictureDevice(whereParam, Pictures)
                Case True
                    Ins2Log("RetriveDeviceCataloguePic", "Procedure Ok")
                    Return enRetriveDeviceCataloguePic.enNoError
                Case Else
                    Ins2Log("RetriveDeviceCataloguePic", "No data")
                    Return enRetriveDeviceCataloguePic.enNodata
            End Select

        Catch ex As Exception
            ' Any exception, including one thrown inside ActionRetrivePictureDevice, is logged in
            ' full and reported as enGenericError.
            Ins2Log("RetriveDeviceCataloguePic", ex.ToString)
            Return enRetriveDeviceCataloguePic.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Retrive Catalogue Brand
    ''' </summary>
    ''' <param name="Brands"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListBrand(ByRef Brands As Generic.List(Of Brand)) As enListBrand
        ' Busy guard pattern used by every public lookup in this file: while lcBusy is set the
        ' call returns at once, without logging and without touching Brands.
        If lcBusy Then
            Return enListBrand.enBusy
        End If
        ' When not busy the worker's result is passed back unchanged, so callers see exactly the
        ' same enum members as the worker produces.
        Return ACTListBrand(Brands)
    End Function


    ''' <summary>
    ''' Retrive Catalogue Brand
    ''' </summary>
    ''' <param name="Brands"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListBrand(ByRef Brands As Generic.List(Of Brand)) As enListBrand
        Ins2Log("ListBrand", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ListBrand", "Lib not Init")
                Return enListBrand.enLibNotInit
            End If
            ' Brands is replaced with a new list before any data is read, so on enNodata the
            ' caller receives an empty list rather than its previous contents; on enLibNotInit it
            ' is left as passed.
            Brands = New Generic.List(Of Brand)
            ' Brands are derived from the device table already held in lcDT_EN_DEVICE rather than
            ' a fresh query: each row is projected to an ID_BRAND and Brand_Name pair ordered by
            ' brand id, with a null id mapped to -1 and a null name to an empty string.
            Dim entries = From row In lcDT_EN_DEVICE Order By CInt(row("ID_BRAND")) Select ID_BRAND = If(IsDBNull(row("ID_BRAND")), -1, CInt(row("ID_BRAND"))), Brand_Name = If(IsDBNull(row("BRAND_NAME")), "", CStr(row("BRAND_NAME")))
            If entries.Count > 0 Then
                For Each Row In entries.Distinct
                    Dim newclass As New Brand
                    newclass.Id_Brand = -1
                    If Not IsDBNull(Row.ID_BRAND) Then
                        newclass.Id_Brand = Row.ID_BRAND
                    End If
                    If Not IsDBNull(Row.Brand_Name) Then
                        newclass.Brand_Name = Row.Brand_Name
                    End If
                    ' The -1 sentinel decides inclusion: a row whose ID_BRAND was null projects to
                    ' -1 and fails this test, while a brand with id 0 passes; for rows with ids 0
                    ' and 4 and a null-named brand 4, both are added and the name of the latter is
                    ' an empty string.
                    If newclass.Id_Brand >= 0 Then
                        Brands.Add(newclass)
                    End If

                Next
            End If

            ' Success is judged only by the final count, so a table with no rows and a table whose
            ' entries were all filtered out both end as enNodata with an empty list.
            If Brands.Count > 0 Then
                Ins2Log("ListBrand", "Procedure Ok")
                Return enListBrand.enNoError
            End If
            Ins2Log("ListBrand", "No data")
            Return enListBrand.enNodata
        Catch ex As Exception
            Ins2Log("ListBrand", ex.ToString)
            ' An exception after the reset leaves Brands holding whatever entries had been added
            ' before the failure.
            Return enListBrand.enGenericError
        End Try
    End Function


    ''' <summary>
    ''' Retrive Catalogue Line
    ''' </summary>
    ''' <param name="Lines"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListLine(ByRef Lines As Generic.List(Of Line)) As enListLine
        ' Same busy guard as ListBrand; Lines keeps whatever the caller passed when enBusy is
        ' returned.
        If lcBusy Then
            Return enListLine.enBusy
        End If
        Return ACTListLine(Lines)
    End Function

    ''' <summary>
    ''' Retrive Catalogue Line
    ''' </summary>
    ''' <param name="Lines"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListLine(ByRef Lines As Generic.List(Of Line)) As enListLine
        Ins2Log("ListLine", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ListLine", "Lib not Init")
                Return enListLine.enLibNotInit
            End If
            ' Lines is reset to a new list up front, mirroring ACTListBrand, so a no-data result
            ' hands back an empty list.
            Lines = New Generic.List(Of Line)
            ' Lines are read from the same cached device table as brands, using the ID_LINE and
            ' LINE_NAME columns, ordered by line id, with -1 and an empty string standing in for
            ' null values.
            Dim entries = From row In lcDT_EN_DEVICE Order By CInt(row("ID_LINE")) Select ID_LINE = If(IsDBNull(row("ID_LINE")), -1, CInt(row("ID_LINE"))), Line_Name = If(IsDBNull(row("LINE_NAME")), "", CStr(row("LINE_NAME")))
            If entries.Count > 0 Then
                For Each Row In entries.Distinct
                    Dim newclass As New Line
                    newclass.Id_Line = -1
                    If Not IsDBNull(Row.ID_LINE) Then
                        newclass.Id_Line = Row.ID_LINE
                    End If
                    If Not IsDBNull(Row.Line_Name) Then
                        newclass.Line_Name = Row.Line_Name
                    End If
                    If newclass.Id_Line >= 0 Then
                        Lines.Add(newclass)
                    End If

                Next
            End If

            ' As with brands, an empty result after filtering is enNodata rather than an error.
            If Lines.Count > 0 Then
                Ins2Log("ListLine", "Procedure Ok")
                Return enListLine.enNoError
            End If
            Ins2Log("ListLine", "No data")
            Return enListLine.enNodata
        Catch ex As Exception
            Ins2Log("ListLine", ex.ToString)
            Return enListLine.enGenericError
        End Try
    End Function


    ''' <summary>
    ''' Retrive Catalogue Family
    ''' </summary>
    ''' <param name="Families"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListFamilies(ByRef Families As Generic.List(Of CatalogueBTFamily)) As enListFamilies
        ' Busy guard for the family list; the worker it delegates to is the only list lookup here
        ' that queries through lcSqlConnector.
        If lcBusy Then
            Return enListFamilies.enBusy
        End If
        Return ACTListFamilies(Families)
    End Function


    ''' <summary>
    ''' Retrive Catalogue Family
    ''' </summary>
    ''' <param name="Families"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListFamilies(ByRef Families As Generic.List(Of CatalogueBTFamily)) As enListFamilies
        Ins2Log("ListLine", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ListFamilies", "Lib not Init")
                Return enListFamilies.enLibNotInit
            End If
            ' Families is reset before the query so every non-exception path returns a list,
            ' possibly empty.
            Families = New Generic.List(Of CatalogueBTFamily)

            Dim DS As DataSet = Nothing
            ' Unlike brands and lines, families come from a fresh GetFamily call on each request,
            ' not from lcDT_EN_DEVICE or a cache; any result other than enNoError skips the block
            ' and ends as enNodata with an empty list, not as an error.
            Select Case lcSqlConnector.GetFamily(DS)
                Case SqlConnector.enGetFamily.enNoError
                    ' Rows are read from the table named EN_OBJECT_DEVICE_FAMILY in the returned
                    ' DataSet; the column names used below must exist in that table, otherwise the
                    ' row indexer throws and the call ends as enGenericError.
                    Dim DT As DataTable = DS.Tables("EN_OBJECT_DEVICE_FAMILY")

                    If DT.Rows.Count > 0 Then
                        If DT.Rows.Count > 0 Then
                            For Each row As DataRow In DT.Rows
                                Dim newclass As New CatalogueBTFamily

                                ' Each column is copied only when not null, so a null ID_FAMILY,
                                ' FAMILY_NAME, DESCR or PROGRESSIVE leaves that property at the
                                ' value a new CatalogueBTFamily starts with; values are assigned
                                ' late-bound from Object.
                                If Not IsDBNull(row("ID_FAMILY")) Then
                                    newclass.ID_Family = row("ID_FAMILY")
                                End If
                                If Not IsDBNull(row("FAMILY_NAME")) Then
                                    newclass.Name = row("FAMILY_NAME")
                                End If
                                If Not IsDBNull(row("DESCR")) Then
                                    newclass.Descr = row("DESCR")
                                End If
                                If Not IsDBNull(row("PROGRESSIVE")) Then
                                    newclass.Progressive = row("PROGRESSIVE")
                                End If

                                ' Every row is added, even one whose ID_FAMILY was null, unlike
                                ' the brand and line lists, which drop entries without an id.
                                Families.Add(newclass)
                            Next
                        End If
                    End If
            End Select
            ' Success again depends only on the list count, so an enNoError from GetFamily with
            ' zero rows still returns enNodata.
            If Families.Count > 0 Then
                Ins2Log("ListFamilies", "Procedure Ok")
                Return enListFamilies.enNoError
            End If
            Ins2Log("ListFamilies", "No data")
            Return enListFamilies.enNodata
        Catch ex As Exception
            Ins2Log("ListFamilies", ex.ToString)
            Return enListFamilies.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' retrieve Device configurations by Device ID
    ''' </summary>
    ''' <param name="ID_Device"></param>
    ''' <param name="Confs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetriveDeviceCatalogueConf(ByVal ID_Device As Integer, ByRef Confs As Generic.List(Of BTConf)) As enRetriveDeviceCatalogueConf
        ' Busy guard for the configuration lookup; Confs is untouched when enBusy is returned.
        If lcBusy Then
            Return enRetriveDeviceCatalogueConf.enBusy
        End If
        Return ACTRetriveDeviceCatalogueConf(ID_Device, Confs)
    End Function

    ''' <summary>
    ''' retrieve Device configurations by Device ID
    ''' </summary>
    ''' <param name="ID_Device"></param>
    ''' <param name="Confs"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTRetriveDeviceCatalogueConf(ByVal ID_Device As Integer, ByRef Confs As Generic.List(Of BTConf)) As enRetriveDeviceCatalogueConf
        Ins2Log("RetriveDeviceCatalogueConf", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("RetriveDeviceCatalogueConf", "Lib not Init")
                Return enRetriveDeviceCatalogueConf.enLibNotInit
            End If
            Dim whereParam As New Dictionary(Of String, String)
            Dim DS As DataSet = Nothing
            Dim CatDevice As CatalogueBTDevice = Nothing
            Dim rows As List(Of DataRow) = Nothing
            Dim Unique As Boolean
            ' The device is first confirmed by id through GetID_Device, which returns the matching
            ' rows and a Unique flag; only the rows are read here.
            whereParam.Add("Id_device", ID_Device)
            'Check for Id Device
            Ins2Log("RetriveDeviceCatalogueConf", "Find Id_Device with ID_Device:" & ID_Device)
            Select Case GetID_Device(whereParam, rows, Unique)
                Case True
                    ' The id is taken back from the first matching row, so the cache and database
                    ' lookups below use the value as stored in ID_DEVICE.
                    ID_Device = rows.Item(0).Item("ID_DEVICE")
                    ' Cache first: a hit in the device cache answers without querying the
                    ' database.
                    Select Case GetCatalogueDeviceFromCache(ID_Device, CatDevice)
                        Case True
                            Ins2Log("RetriveDeviceCatalogueConf", "Get ID_Device:" & ID_Device & " found in cache")
                            ' Confs is rebuilt as a new list and filled item by item, so later
                            ' changes to the list the caller holds do not alter the cached
                            ' device's set of confs.
                            Confs = New Generic.List(Of BTConf)
                            For Each bconf In CatDevice.GetBTConfs
                                Confs.Add(bconf)
                            Next
                            Ins2Log("RetriveDeviceCatalogueConf", "Procedure Ok")
                            Return enRetriveDeviceCatalogueConf.enNoError
                        Case Else
                            'not found in cache, get from DB
                            Ins2Log("RetriveDeviceCatalogueConf", "Get DB Data for ID_Device:" & ID_Device)
                            whereParam.Clear()
                            whereParam.Add("Id_Device", ID_Device)
                            ' On a cache miss the device is loaded by ActionRetriveCatalogDevice
                            ' with a fresh Id_Device filter and added to lcCacheCatalogDevice
                            ' before its confs are copied out.
                            Select Case ActionRetriveCatalogDevice(whereParam, CatDevice)
                                Case True
                                    'add to cache
                                    lcCacheCatalogDevice.Add(CatDevice)
                                    Confs = New Generic.List(Of BTConf)
                                    For Each bconf In CatDevice.GetBTConfs
                                        Confs.Add(bconf)
                                    Next
                                    Ins2Log("RetriveDeviceCatalogueConf", "Procedure Ok")
                                    Return enRetriveDeviceCatalogueConf.enNoError
                                Case Else
                                    Ins2Log("RetriveDeviceCatalogueConf", "No data")
                                    Return enRetriveDeviceCatalogueConf.enNodata
                            End Select
                    End Select

                ' An id not found by GetID_Device ends here as enNodata; Confs is left unassigned
                ' on this path and on the database no-data path.
                Case Else
                    Ins2Log("RetriveDeviceCatalogueConf", "No data")
                    Return enRetriveDeviceCatalogueConf.enNodata
            End Select
        Catch ex As Exception
            Ins2Log("RetriveDeviceCatalogueConf", ex.ToString)
            Return enRetriveDeviceCatalogueConf.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' retrieve  Device ID by Device Code
    ''' </summary>
    ''' <param name="DeviceCode"></param>
    ''' <param name="ID_Devices"></param>
    ''' <param name="Unique"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetriveDeviceCatalogueID(ByVal DeviceCode As String, ByRef ID_Devices As Generic.List(Of Integer), ByRef Unique As Boolean) As enRetriveDeviceCatalogueID
        ' Busy guard for the lookup by device code; ID_Devices and Unique are left as passed when
        ' enBusy is returned.
        If lcBusy Then
            Return enRetriveDeviceCatalogueID.enBusy
        End If
        Return ACTRetriveDeviceCatalogueID(DeviceCode, ID_Devices, Unique)
    End Function

    ''' <summary>
    ''' retrieve  Device ID by Device Code
    ''' </summary>
    ''' <param name="DeviceCode"></param>
    ''' <param name="ID_Devices"></param>
    ''' <param name="Unique"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTRetriveDeviceCatalogueID(ByVal DeviceCode As String, ByRef ID_Devices As Generic.List(Of Integer), ByRef Unique As Boolean) As enRetriveDeviceCatalogueID
        Ins2Log("RetriveDeviceCatalogueID", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("RetriveDeviceCatalogueID", "Lib not Init")
                Return enRetriveDeviceCatalogueID.enLibNotInit
            End If
            Dim whereParam As New Dictionary(Of String, String)
            Dim rows As List(Of DataRow) = Nothing
            ' Lookup is by device code rather than id, so several devices can match; GetID_Device
            ' fills rows and sets the caller's Unique flag directly through the ByRef
            ' pass-through.
            whereParam.Add("DeviceCode", DeviceCode)
            'Check for Device Code
            Ins2Log("RetriveDeviceCatalogueID", "Find Id_Device with DeviceCode:" & DeviceCode)
            Select Case GetID_Device(whereParam, rows, Unique)

                Case True

                    ' When GetID_Device reports success with no rows, ID_Devices is left as the
                    ' caller passed it, yet enNoError is still returned.
                    If rows.Count > 0 Then
                        ID_Devices = New Generic.List(Of Integer)
                        ' Each matching row contributes its ID_DEVICE in row order; for a code
                        ' matching rows with ids 12 and 40, ID_Devices becomes {12, 40} and Unique
                        ' holds whatever GetID_Device set.
                        For Each Row In rows
                            Dim Id_Device As Integer
                            Id_Device = Row("ID_DEVICE")
                            ID_Devices.Add(Id_Device)
                            Ins2Log("RetriveDeviceCatalogueDetail", "ID_Device:" & Id_Device)
                        Next
                    End If

                    Return enRetriveDeviceCatalogueID.enNoError
                ' A False from GetID_Device is reported as enNodata.
                Case Else
                    Ins2Log("RetriveDeviceCatalogueDetail", "No data")
                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveDeviceCatalogueID.enNodata
            End Select
        Catch ex As Exception
            ' This enum's exception member is enGeneralError, the name it uses in place of
            ' enGenericError.
            Ins2Log("RetriveDeviceCatalogueID", ex.ToString)
            Return enRetriveDeviceCatalogueID.enGeneralError
        End Try
    End Function

    ''' <summary>
    ''' retrieve  Key object configurations by Key Object
    ''' </summary>
    ''' <param name="KEY_Object"></param>
    ''' <param name="KeyObjectData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetriveKeyobjectCatalogueDetail(ByVal KEY_Object As Integer, ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As enRetriveKeyobjectCatalogueDetail
        ' Busy guard for the key-object lookup by key alone.
        If lcBusy Then
            Return enRetriveKeyobjectCatalogueDetail.enBusy
        End If
        Return ACTRetriveKeyobjectCatalogueDetail(KEY_Object, KeyObjectData)
    End Function

    ''' <summary>
    ''' retrieve  Key object configurations by Key Object
    ''' </summary>
    ''' <param name="KEY_Object"></param>
    ''' <param name="KeyObjectData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTRetriveKeyobjectCatalogueDetail(ByVal KEY_Object As Integer, ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As enRetriveKeyobjectCatalogueDetail
        Ins2Log("RetriveKeyobjectCatalogueDetail", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("RetriveKeyobjectCatalogueDetail", "Lib not Init")
                Return enRetriveKeyobjectCatalogueDetail.enLibNotInit
            End If
            Dim whereParam As New Dictionary(Of String, String)
            Dim DS As DataSet = Nothing
            Dim CataKeyObject As CatalogueKeyObject = Nothing
            Ins2Log("RetriveDeviceCatalogueDetail", "Find Data for KeyObject:" & KEY_Object)
            ' Cache first, keyed only on KEY_Object and read from the device-independent
            ' key-object cache; the overload that takes a device id uses a different cache.
            Select Case GetCatalogueKeyObjectFromCache(KEY_Object, CataKeyObject)
                Case True
                    Ins2Log("RetriveKeyobjectCatalogueDetail", "Get KeyObject:" & KEY_Object & " found in cache")
                    KeyObjectData = CataKeyObject
                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveKeyobjectCatalogueDetail.enNoError
                Case Else
                    'not found in cache, get from DB
                    Ins2Log("RetriveKeyobjectCatalogueDetail", "Get DB Data for KeyObject:" & KEY_Object)
                    whereParam.Clear()
                    ' On a miss the filter carries only KEY_OBJECT, converted to text;
                    ' ActionRetriveCatalogKeyObject writes straight into the caller's
                    ' KeyObjectData.
                    whereParam.Add("KEY_OBJECT", KEY_Object)
                    ' On success that same object is added to lcCacheCatalogKeyObject before
                    ' returning, so the caller's result and the cache entry are the same
                    ' reference.
                    Select Case ActionRetriveCatalogKeyObject(whereParam, KeyObjectData)
                        Case True
                            'add to cache
                            lcCacheCatalogKeyObject.Add(KeyObjectData)
                            Ins2Log("RetriveKeyobjectCatalogueDetail", "Procedure Ok")
                            Return enRetriveKeyobjectCatalogueDetail.enNoError
                        Case Else
                            Ins2Log("RetriveKeyobjectCatalogueDetail", "No data")
                            Return enRetriveKeyobjectCatalogueDetail.enNodata
                    End Select
            End Select

        Catch ex As Exception
            Ins2Log("RetriveKeyobjectCatalogueDetail", ex.ToString)
            Return enRetriveKeyobjectCatalogueDetail.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' retrieve  Key object configurations by Key Object
    ''' </summary>
    ''' <param name="KEY_Object"></param>
    ''' <param name="Id_Device"></param>
    ''' <param name="KeyObjectData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetriveKeyobjectCatalogueDetail(ByVal KEY_Object As Integer, ByVal Id_Device As Integer, ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As enRetriveKeyobjectCatalogueDetail
        ' Overload that narrows the lookup to one device, with its own cache
        ' lcCacheCatalogKeyObjectbyIDDevice and a filter holding both KEY_OBJECT and ID_DEVICE.
        If lcBusy Then
            Return enRetriveKeyobjectCatalogueDetail.enBusy
        End If
        Return ACTRetriveKeyobjectCatalogueDetail(KEY_Object, Id_Device, KeyObjectData)
    End Function

    ''' <summary>
    ''' retrieve  Key object configurations by Key Object
    ''' </summary>
    ''' <param name="KEY_Object"></param>
    ''' <param name="Id_Device"></param>
    ''' <param name="KeyObjectData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTRetriveKeyobjectCatalogueDetail(ByVal KEY_Object As Integer, ByVal Id_Device As Integer, ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As enRetriveKeyobjectCatalogueDetail
        Ins2Log("RetriveKeyobjectCatalogueDetail", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("RetriveKeyobjectCatalogueDetail", "Lib not Init")
                Return enRetriveKeyobjectCatalogueDetail.enLibNotInit
            End If
            Dim whereParam As New Dictionary(Of String, String)
            Dim DS As DataSet = Nothing
            Dim CataKeyObject As CatalogueKeyObject = Nothing
            Ins2Log("RetriveDeviceCatalogueDetail", "Find Data for KeyObject:" & KEY_Object)
            ' The cache lookup here is keyed on both KEY_Object and Id_Device.
            Select Case GetCatalogueKeyObjectbyDeviceFromCache(KEY_Object, Id_Device, CataKeyObject)
                Case True
                    Ins2Log("RetriveKeyobjectCatalogueDetail", "Get KeyObject:" & KEY_Object & " found in cache")
                    KeyObjectData = CataKeyObject
                    Ins2Log("RetriveDeviceCatalogueDetail", "Procedure Ok")
                    Return enRetriveKeyobjectCatalogueDetail.enNoError
                Case Else
                    'not found in cache, get from DB
                    Ins2Log("RetriveKeyobjectCatalogueDetail", "Get DB Data for KeyObject:" & KEY_Object)
                    whereParam.Clear()
                    whereParam.Add("KEY_OBJECT", KEY_Object)
                    ' Both keys go into the filter, each converted to text by the string
                    ' dictionary, so the database load is restricted to the given device.
                    whereParam.Add("ID_DEVICE", Id_Device)
                    Select Case ActionRetriveCatalogKeyObject(whereParam, KeyObjectData)
                        Case True
                            ' The device id is stamped on the loaded object before it is added to
                            ' the per-device cache, so the cached entry records which device it
                            ' was loaded for.
                            KeyObjectData.SetIdDevice(Id_Device)
                            'add to cache
                            lcCacheCatalogKeyObjectbyIDDevice.Add(KeyObjectData)
                            Ins2Log("RetriveKeyobjectCatalogueDetail", "Procedure Ok")
                            Return enRetriveKeyobjectCatalogueDetail.enNoError
                        Case Else
                            Ins2Log("RetriveKeyobjectCatalogueDetail", "No data")
                            Return enRetriveKeyobjectCatalogueDetail.enNodata
                    End Select
            End Select

        Catch ex As Exception
            Ins2Log("RetriveKeyobjectCatalogueDetail", ex.ToString)
            Return enRetriveKeyobjectCatalogueDetail.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' retrieve  Key object configurations by Key Object
    ''' </summary>
    ''' <param name="KEY_Object"></param>
    ''' <param name="KeyObjectData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RetriveKeyobjectCatalogue(ByVal KEY_Object As Integer, ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As enRetriveKeyobjectCatalogue
        ' Busy guard for the static-data key-object lookup.
        If lcBusy Then
            Return enRetriveKeyobjectCatalogue.enBusy
        End If
        Return ACTRetriveKeyobjectCatalogue(KEY_Object, KeyObjectData)
    End Function

    ''' <summary>
    ''' retrieve  Key object configurations by Key Object
    ''' </summary>
    ''' <param name="KEY_Object"></param>
    ''' <param name="KeyObjectData"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTRetriveKeyobjectCatalogue(ByVal KEY_Object As Integer, ByRef KeyObjectData As CyneVex.CatalogueKeyObject) As enRetriveKeyobjectCatalogue
        Ins2Log("RetriveKeyobjectCatalogue", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("RetriveKeyobjectCatalogueDetail", "Lib not Init")
                Return enRetriveKeyobjectCatalogue.enLibNotInit
            End If
            Dim CatalogueKeyObjects As Generic.List(Of CatalogueKeyObject) = Nothing
            ' The single key is wrapped in a one-element list because
            ' GetCatalogueKeyObjectListFromStaticData takes a list of ids; for KEY_Object 7 the
            ' list is {7} and only the first returned object is kept.
            Dim IdsKeyObject As New List(Of Integer)
            Ins2Log("RetriveKeyobjectCatalogue", "Get KeyObject:" & KEY_Object & " ")
            IdsKeyObject.Add(KEY_Object)
            ' This variant reads static data only: it consults neither key-object cache nor the
            ' database, and adds nothing to any cache.
            Select Case GetCatalogueKeyObjectListFromStaticData(IdsKeyObject, CatalogueKeyObjects)
                Case True
                    ' A True result with an empty list is still enNodata; KeyObjectData is
                    ' assigned only on the success path.
                    If CatalogueKeyObjects.Count > 0 Then
                        KeyObjectData = CatalogueKeyObjects.Item(0)
                        Ins2Log("RetriveKeyobjectCatalogue", "Procedure Ok")
                        Return enRetriveKeyobjectCatalogue.enNoError
                    Else
                        Ins2Log("RetriveKeyobjectCatalogue", "No data")
                        Return enRetriveKeyobjectCatalogue.enNodata
                    End If
                Case Else
                    Ins2Log("RetriveKeyobjectCatalogue", "No data")
                    Return enRetriveKeyobjectCatalogue.enNodata
            End Select
        Catch ex As Exception
            Ins2Log("RetriveKeyobjectCatalogueDetail", ex.ToString)
            Return enRetriveKeyobjectCatalogue.enGenericError
        End Try
    End Function


    ''' <summary>
    ''' Retrive Catalogue Icon
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ListIcon(ByRef ListIcons As Generic.List(Of CyneVex.BTIcon)) As enListIcon
        ' Busy guard for the icon list; ListIcons is untouched when enBusy is returned.
        If lcBusy Then
            Return enListIcon.enBusy
        End If
        Return ACTListIcon(ListIcons)
    End Function

    ''' <summary>
    ''' Retrive Catalogue Icon
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ACTListIcon(ByRef ListIcons As Generic.List(Of CyneVex.BTIcon)) As enListIcon
        Ins2Log("ListIcon", "========= Start procedure =========")
        Try
            If Not lcLibInit Then
                Ins2Log("ListIconDetail", "Lib not Init")
                Return enListIcon.enLibNotInit
            End If
            ' Icons come from static data written straight into the caller's ListIcons; both a
            ' True result with an empty list and a False result are reported as enNodata.
            Select Case GetCatalogueIconFromStaticData(ListIcons)
                Case True
                    If ListIcons.Count > 0 Then
                        Ins2Log("ListIcon", "Procedure Ok")
                        Return enListIcon.enNoError
                    Else
                        Ins2Log("ListIcon", "No data")
                        Return enListIcon.enNodata
                    End If
                Case Else
                    Ins2Log("ListIcon", "No data")
                    Return enListIcon.enNodata
            End Select

        Catch ex As Exception
            ' Exceptions here are logged under the ListIconDetail label, the same label as the
            ' not-initialised message, and returned as enGenericError.
            Ins2Log("ListIconDetail", ex.ToString)
            Return enListIcon.enGenericError
        End Try
    End Function
End Class
