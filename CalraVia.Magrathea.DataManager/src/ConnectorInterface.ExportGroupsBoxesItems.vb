' Builds parts of an XML export document from database query results and from cached installation
' data: key parameters of a configured object, the automation groups of a bus, boxes, and items
' with their objects, bus, system, diagnostics and configuration. Each function receives the
' document and a parent node, appends its own elements under that node, and returns True when
' done. A zero result from any lcSqlConnector call, or any exception (logged through Ins2Log),
' makes the function return False at once. Elements appended before that point stay in the
' document. MAKEXML_ITEMS also reads lcDT_EN_DEVICE and lcCacheBTInstallation, so both must be
' loaded before it runs.
Imports Xml = System.Xml
Imports CalraVia.Core
Imports System.Data.DataTableExtensions
Imports System.Data.EnumerableRowCollectionExtensions
Imports System.Linq
Imports System.Data
Imports CyneVex
Partial Public Class ConnectorInterface

#Region "Export to XML"

#End Region


#Region "MAKEXML_KPAR_CONFOBJECT"
    ''' <summary>
    ''' Appends one KEY_PAR element under oNodeParent for each configuration row found, and nothing
    ''' when either query returns no rows. The queries are nested: the first finds rows matching
    ''' KEY_OBJECT, KEY_CONF and KEY_VALUE, and for each of them the second returns the
    ''' configuration rows of ID_RT_OBJECT.
    ''' </summary>
    Private Function MAKEXML_KPAR_CONFOBJECT(ByRef oDoc As Xml.XmlDocument, ByRef oNodeParent As Xml.XmlNode, ByVal ID_RT_OBJECT As Integer, ByVal KEY_OBJECT As Integer, ByVal KEY_CONF As String, ByVal KEY_VALUE As String) As Boolean
        Try
            Dim rVal As Integer
            Dim ds As DataSet = Nothing
            Dim dsConf As DataSet = Nothing
            Dim dt, dtConf As DataTable
            Dim dr, drConf As DataRow
            Dim oNode, oNodeConf As Xml.XmlNode
            Dim oElem As Xml.XmlNode
            Dim WhichKEY_CONF As Object
            Ins2Log("MAKEXML_KPAR_CONFOBJECT", "========= Start procedure =========")

            ' rVal is an Integer, so comparing it with False stops the function on a zero result
            ' before ds is read.
            rVal = lcSqlConnector.GetKeyParbyKO_KCOnf_KValue(KEY_OBJECT, KEY_CONF, KEY_VALUE, ds)
            If rVal = False Then Return False

            dt = ds.Tables("GETKEYPARBYKO_KCONF_KVALUE")
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    ' Each matching row's own KEY_CONF drives the inner query, so outer rows yield
                    ' different numbers of KEY_PAR; two outer rows with three and zero
                    ' configuration rows give three KEY_PAR.
                    WhichKEY_CONF = dr.Item("KEY_CONF")

                    ' dsConf is passed again for every outer row and read back by table name.
                    rVal = lcSqlConnector.GetConfbyID_RT_OBJECT_KEY_CONF(ID_RT_OBJECT, WhichKEY_CONF, dsConf)
                    If rVal = False Then Return False

                    dtConf = dsConf.Tables("GETCONFBYID_RT_OBJECT_KEY_CONF")
                    If dtConf.Rows.Count > 0 Then
                        For Each drConf In dtConf.Rows
                            ' KEY_PAR is attached to the parent before its children are filled,
                            ' and PAR_CONF and PAR_VALUE are both always appended; a DBNull column
                            ' leaves that child empty instead of omitting it.
                            oNode = oDoc.CreateElement("KEY_PAR")
                            oNodeParent.AppendChild(oNode)
                            oElem = oDoc.CreateElement("PAR_CONF")
                            If Not IsDBNull(drConf.Item("KEY_CONF")) Then oElem.InnerText = drConf.Item("KEY_CONF")
                            oNode.AppendChild(oElem)
                            oElem = oDoc.CreateElement("PAR_VALUE")
                            If Not IsDBNull(drConf.Item("KEY_VALUE")) Then oElem.InnerText = drConf.Item("KEY_VALUE")
                            oNode.AppendChild(oElem)

                        Next
                    End If
                Next
            End If


            ' Also reached when the first query returned no rows, so True does not mean that any
            ' KEY_PAR was written.
            Return True
        Catch ex As Exception
            Me.Ins2Log("MAKEXML_KPAR_CONFOBJECT", ex.ToString)
            Return False
        End Try
    End Function


#End Region

#Region "MAKEXML_GROUP_AUTOM"
    ''' <summary>
    ''' Appends COLLECTION_GROUP under oNode, then one GROUP for each automation group of ID_BUS
    ''' that the presence check confirms. The collection element is appended before any query, so it
    ''' remains, possibly empty, even when the function returns False.
    ''' </summary>
    Private Function MAKEXML_GROUP_AUTOM(ByRef oDoc As Xml.XmlDocument, ByRef oNode As Xml.XmlNode, ByVal ID_BUS As Integer) As Boolean
        Try
            Dim rVal As Integer
            Dim ds As DataSet = Nothing
            Dim dt As DataTable
            Dim dr As DataRow
            Dim oNodeC, oNodeROT As Xml.XmlNode
            Dim oElem As Xml.XmlNode
            Dim WhichGroup As Integer
            Dim GroupPresent As Boolean
            Dim WhichIndex As Integer
            Ins2Log("MAKEXML_GROUP_AUTOM", "========= Start procedure =========")

            oNodeC = oDoc.CreateElement("COLLECTION_GROUP")
            oNode.AppendChild(oNodeC)

            rVal = lcSqlConnector.GetGroupAutombyID_BUS(ID_BUS, ds)
            If rVal = False Then Return False

            dt = ds.Tables("GETGROUPAUTOMBYID_BUS")
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    ' ID_GROUP is converted to Integer here, so a DBNull in that column raises an
                    ' exception that ends in the Catch block.
                    WhichGroup = dr.Item("ID_GROUP")
                    ' Reset for each row so the previous group's result is not reused if the
                    ' presence call leaves the flag unchanged.
                    GroupPresent = False
                    rVal = lcSqlConnector.GetGroupAutomPresentbyID_BUS_ID_GROUP(ID_BUS, WhichGroup, GroupPresent)
                    If rVal = False Then Return False

                    If GroupPresent = True Then
                        oNodeROT = oDoc.CreateElement("GROUP")
                        oNodeC.AppendChild(oNodeROT)

                        ' ID_GROUP in the XML is a running number over present groups only, while
                        ' GROUP_NUMBER keeps the database ID: for groups 5, 9 and 12 with 9
                        ' absent, the output has ID_GROUP 1 and 2 with GROUP_NUMBER 5 and 12.
                        ' WhichIndex starts at 0 and is incremented before use.
                        oElem = oDoc.CreateElement("ID_GROUP")
                        WhichIndex += 1
                        oElem.InnerText = WhichIndex
                        oNodeROT.AppendChild(oElem)

                        oElem = oDoc.CreateElement("GROUP_NUMBER")
                        oElem.InnerText = WhichGroup
                        oNodeROT.AppendChild(oElem)

                        oElem = oDoc.CreateElement("GROUP_DESC")
                        If Not IsDBNull(dr.Item("DESCR")) Then oElem.InnerText = dr.Item("DESCR")
                        ' GROUP_DESC is omitted when DESCR is DBNull or an empty string.
                        If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                        ' IS_ZONE_LIGHT is always written and normalized to 0 or 1: 0 stays 0, any
                        ' other value such as 2 becomes 1, and DBNull becomes 0.
                        oElem = oDoc.CreateElement("IS_ZONE_LIGHT")
                        If Not IsDBNull(dr.Item("IS_LIGHT_ZONE")) Then
                            If dr.Item("IS_LIGHT_ZONE") = 0 Then
                                oElem.InnerText = 0
                            Else
                                oElem.InnerText = 1
                            End If
                        Else
                            oElem.InnerText = 0
                        End If
                        oNodeROT.AppendChild(oElem)
                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            Me.Ins2Log("MAKEXML_GROUP_AUTOM", ex.ToString)
            Return False
        End Try
    End Function


#End Region

#Region "MAKEXML_BOX"
    ''' <summary>
    ''' Appends COLLECTION_BOXES under oNode and one BOX for each row that GetBox returns for
    ''' WhichType.
    ''' </summary>
    Private Function MAKEXML_BOX(ByRef oDoc As Xml.XmlDocument, ByRef oNode As Xml.XmlNode, ByVal WhichType As SqlConnector.enXMLType) As Boolean
        Try
            Dim rVal As Integer
            Dim ds As DataSet
            Dim dt As DataTable
            Dim dr As DataRow
            Dim oNodeC, oNodeROT As Xml.XmlNode
            Dim oElem As Xml.XmlNode
            Ins2Log("MAKEXML_BOX", "========= Start procedure =========")

            ' The reported progress step depends on WhichType: XML25 reports the L3 boxes step,
            ' any other type the L2 step, with the same total lccTotStepExport either way.
            If WhichType = SqlConnector.enXMLType.XML25 Then
                ExportMHZState(enStepExport.BoxesL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.BoxesL2, lccTotStepExport)
            End If

            oNodeC = oDoc.CreateElement("COLLECTION_BOXES")
            oNode.AppendChild(oNodeC)
            ds = New DataSet

            rVal = lcSqlConnector.GetBox(WhichType, ds)
            If rVal = False Then Return False

            dt = ds.Tables("GETBOX")
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    oNodeROT = oDoc.CreateElement("BOX")
                    oNodeC.AppendChild(oNodeROT)

                    ' Each of the four children is written only when its column is neither DBNull
                    ' nor empty, so a BOX can have fewer than four children; BOX_DESC comes from
                    ' the BOX_TYPE_DESCR column.
                    oElem = oDoc.CreateElement("ID_BOX")
                    If Not IsDBNull(dr.Item("ID_BOX")) Then oElem.InnerText = dr.Item("ID_BOX")
                    If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("BOX_TYPE")
                    If Not IsDBNull(dr.Item("BOX_TYPE")) Then oElem.InnerText = dr.Item("BOX_TYPE")
                    If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("BOX_DESC")
                    If Not IsDBNull(dr.Item("BOX_TYPE_DESCR")) Then oElem.InnerText = dr.Item("BOX_TYPE_DESCR")
                    If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("ID_ROOM")
                    If Not IsDBNull(dr.Item("ID_ROOM")) Then oElem.InnerText = dr.Item("ID_ROOM")
                    If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                Next

            End If

            Return True
        Catch ex As Exception
            ' The exception text is logged under this function's name, and BOX elements appended
            ' so far remain in the document.
            Me.Ins2Log("MAKEXML_BOX", ex.ToString)
            Return False
        End Try
    End Function


#End Region


#Region "MAKEXML_ITEMS"
    ''' <summary>
    ''' Appends COLLECTION_ITEMS under oNode and one ITEM per row returned for WhichType, combining
    ''' each row with the device table, its key objects, cached bus and system data and its
    ''' configuration rows. An item whose device is missing from lcDT_EN_DEVICE stops the whole item
    ''' export with False, after its partial ITEM has been appended.
    ''' </summary>
    Private Function MAKEXML_ITEMS(ByRef oDoc As Xml.XmlDocument, ByRef oNode As Xml.XmlNode, ByVal WhichType As SqlConnector.enXMLType) As Boolean
        Try
            Dim rVal As Integer
            Dim ds As DataSet
            Dim dsKO As DataSet

            Dim dt, dtKO, dtConf As DataTable
            Dim dr, drKO, drConf As DataRow
            Dim oNodeC, oNodeROT, oNodeRC, oNodeSO, oXmlNode As Xml.XmlNode
            Dim oElem As Xml.XmlNode
            Dim WhichCode As String
            Dim WhichName As String
            Dim WhichKO As String
            Dim ID_RT_DEVICE As Integer
            Dim ID_DEVICE As Integer
            Dim AID As String
            Dim ID_BUS As Integer
            Dim ID_SYSTEM As Integer
            Dim CONFIG_MODE As Integer
            Dim CONF_VALUE As String
            Dim BTBusArray As IEnumerable(Of BTBus)
            Dim BTBusArrayQuery As IEnumerable(Of BTSystem)
            Dim drDevice As System.Data.DataRow
            Dim BTBus As BTBus
            Dim BTSystem As BTSystem
            Dim BTItem As BTItem
            Dim drConfItem As DataRow
            Dim WhichConf As String
            Ins2Log("MAKEXML_ITEMS", "========= Start procedure =========")

            ' Unlike MAKEXML_BOX, the collection element is appended before the progress step is
            ' reported.
            oNodeC = oDoc.CreateElement("COLLECTION_ITEMS")
            oNode.AppendChild(oNodeC)

            If WhichType = SqlConnector.enXMLType.XML25 Then
                ExportMHZState(enStepExport.DeviceL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.DeviceL2, lccTotStepExport)
            End If

            'Recupero la lista degli item
            ds = New DataSet
            ' dsKO is passed to both per-item queries below, key objects and configuration rows,
            ' and each result is read back by table name.
            dsKO = New DataSet
            rVal = lcSqlConnector.GetITEMSbyLevlBus(WhichType, ds)
            If rVal = False Then Return False

            dt = ds.Tables("GETITEMSBYLEVLBUS")
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    WhichCode = ""
                    WhichName = ""

                    oNodeROT = oDoc.CreateElement("ITEM")
                    oNodeC.AppendChild(oNodeROT)

                    oElem = oDoc.CreateElement("ID_ITEM")
                    ' ID_RT_DEVICE, ID_DEVICE and later ID_BUS, ID_SYSTEM and CONFIG_MODE are read
                    ' without DBNull checks, so a null in any of them raises an exception that
                    ' ends in the Catch block.
                    oElem.InnerText = dr("ID_RT_DEVICE")
                    ID_RT_DEVICE = dr("ID_RT_DEVICE")
                    ID_DEVICE = dr("ID_DEVICE")
                    oNodeROT.AppendChild(oElem)

                    ' Deferred LINQ to DataSet query: every Count and For Each over devqueryOUT
                    ' runs it again, and Field(Of Integer) throws on a DBNull ID_DEVICE in the
                    ' device table.
                    Dim devqueryOUT = _
                        From dev In lcDT_EN_DEVICE _
                        Where dev.Field(Of Integer)("ID_DEVICE") = ID_DEVICE _
                        Select dev

                    If devqueryOUT.Count > 0 Then
                        ' Only the first matching device row is used; further rows with the same
                        ' ID_DEVICE are ignored.
                        For Each drDevice In devqueryOUT
                            WhichCode = drDevice("CODE")
                            WhichName = drDevice("NAME")
                            Exit For
                        Next
                    Else

                        Return False
                    End If

                    oElem = oDoc.CreateElement("ITEM_CODE")
                    oElem.InnerText = WhichCode
                    oNodeROT.AppendChild(oElem)

                    AID = ""
                    ' AID is written only when the column is non-null and non-empty, whereas
                    ' ITEM_USER_DESC and NR_ID below are always appended, empty when their columns
                    ' are DBNull.
                    If Not IsDBNull(dr("AID")) Then AID = dr("AID")
                    If Not AID = "" Then
                        oElem = oDoc.CreateElement("AID")
                        oElem.InnerText = dr("AID")
                        oNodeROT.AppendChild(oElem)
                    End If

                    oElem = oDoc.CreateElement("ITEM_DEFAULT_DESC")
                    oElem.InnerText = WhichName
                    oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("ITEM_USER_DESC")
                    If Not IsDBNull(dr("USER_DESCR")) Then oElem.InnerText = dr("USER_DESCR")
                    oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("NR_ID")
                    If Not IsDBNull(dr("NR_ID")) Then oElem.InnerText = dr("NR_ID")
                    oNodeROT.AppendChild(oElem)


                    ' OBJECT_REF_LIST is always appended and stays empty when the device has no
                    ' key objects.
                    oElem = oDoc.CreateElement("OBJECT_REF_LIST")
                    oNodeROT.AppendChild(oElem)

                    rVal = lcSqlConnector.GetKObyID_RT_DEVICE(ID_RT_DEVICE, dsKO)
                    If rVal = False Then Return False

                    WhichKO = ""
                    ' The key-object rows are read from a table named GETITEMSBYLEVLBUS inside
                    ' dsKO.
                    dtKO = dsKO.Tables("GETITEMSBYLEVLBUS")
                    If dtKO.Rows.Count > 0 Then
                        For Each drKO In dtKO.Rows
                            ' WhichKO is overwritten on each row, so after the loop it holds the
                            ' KEY_OBJECT of the last row, or "" when there are none; the MODOBJ
                            ' choice below depends only on that last value.
                            WhichKO = drKO("KEY_OBJECT")
                            oNodeSO = oDoc.CreateElement("SINGLE_OBJECT")
                            oElem.AppendChild(oNodeSO)

                            ' ORDER_N comes from SLOT and ID_OBJECT from ID_RT_OBJECT; each is
                            ' omitted when null or empty.
                            oXmlNode = oDoc.CreateElement("ORDER_N")
                            If Not IsDBNull(drKO("SLOT")) Then oXmlNode.InnerText = drKO("SLOT")
                            If Not oXmlNode.InnerText = "" Then oNodeSO.AppendChild(oXmlNode)

                            oXmlNode = oDoc.CreateElement("ID_OBJECT")
                            If Not IsDBNull(drKO("ID_RT_OBJECT")) Then oXmlNode.InnerText = drKO("ID_RT_OBJECT")
                            If Not oXmlNode.InnerText = "" Then oNodeSO.AppendChild(oXmlNode)

                        Next
                    End If


                    oElem = oDoc.CreateElement("ID_BOX")
                    If Not IsDBNull(dr("ID_BOX")) Then oElem.InnerText = dr("ID_BOX")
                    oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("ID_ROOM")
                    If Not IsDBNull(dr("ID_ROOM")) Then oElem.InnerText = dr("ID_ROOM")
                    oNodeROT.AppendChild(oElem)

                    oElem = oDoc.CreateElement("ID_BUS")
                    oElem.InnerText = dr("ID_BUS")
                    oNodeROT.AppendChild(oElem)

                    ID_BUS = dr("ID_BUS")
                    ID_SYSTEM = dr("ID_SYSTEM")
                    CONFIG_MODE = dr("CONFIG_MODE")

                    ' Runs when the For Each below enumerates it; each cached bus with this ID
                    ' emits its own BUS_TYPE and BUS_LEVEL, so no match emits neither and repeated
                    ' IDs emit repeated pairs.
                    Dim BTBusquery = _
                        From bus In lcCacheBTInstallation.GetBTBuss _
                        Where bus.ID_RT_Bus = ID_BUS _
                        Select bus

                    If devqueryOUT.Count > 0 Then
                        ' The item's own bus, found by its ID_BUS, adds its BUS_TYPE and
                        ' BUS_LEVEL.
                        For Each BTBus In BTBusquery
                            oElem = oDoc.CreateElement("BUS_TYPE")
                            If Not IsDBNull(BTBus.Type) Then oElem.InnerText = BTBus.Type
                            If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                            oElem = oDoc.CreateElement("BUS_LEVEL")
                            If Not IsDBNull(BTBus.Level) Then oElem.InnerText = BTBus.Level
                            If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                        Next
                    Else
                        Return False

                    End If

                    ' The item's own system, found by its ID_SYSTEM on any cached bus, adds its
                    ' SYSTEM_TYPE.
                    BTBusArrayQuery = _
                        From bt In lcCacheBTInstallation.GetBTBuss _
                        From bts In bt.GetBTSystems _
                        Where bts.ID_RT_System = ID_SYSTEM _
                        Select bts

                    If devqueryOUT.Count > 0 Then
                        ' TERMO is matched in upper case, so Termo also maps to S_TEMP_CTRL; any
                        ' other type gets an S_ prefix, e.g. LIGHT becomes S_LIGHT. The text
                        ' always has that prefix, so the empty check never drops a SYSTEM_TYPE,
                        ' and a system listed under several cached buses yields one SYSTEM_TYPE
                        ' per listing.
                        For Each BTSystem In BTBusArrayQuery
                            oElem = oDoc.CreateElement("SYSTEM_TYPE")
                            If UCase(BTSystem.Type) = "TERMO" Then
                                oElem.InnerText = "S_TEMP_CTRL"
                            Else
                                oElem.InnerText = "S_" & BTSystem.Type

                            End If

                            If Not oElem.InnerText = "" Then oNodeROT.AppendChild(oElem)

                        Next
                    Else
                        Return False

                    End If

                    ' DIAGNOSTIC is always appended and always holds VIRTUAL_CONF from
                    ' CONFIG_MODE.
                    oElem = oDoc.CreateElement("DIAGNOSTIC")
                    oNodeROT.AppendChild(oElem)

                    oXmlNode = oDoc.CreateElement("VIRTUAL_CONF")
                    oXmlNode.InnerText = CONFIG_MODE
                    oElem.AppendChild(oXmlNode)

                    oXmlNode = oDoc.CreateElement("MODOBJ")

                    ' Key objects "74", "75" and "76" force MODOBJ 151, "77" forces 251 and "78"
                    ' forces 69; otherwise the item's MODOBJ column is used. A device whose last
                    ' key object is "77" gets 251 even if its column holds 3, while a device with
                    ' no key objects uses the column.
                    Select Case WhichKO
                        Case "74", "75", "76"
                            oXmlNode.InnerText = 151
                        Case "77"
                            oXmlNode.InnerText = 251
                        Case "78"
                            oXmlNode.InnerText = 69
                        Case Else
                            If Not IsDBNull(dr("MODOBJ")) Then oXmlNode.InnerText = dr("MODOBJ")
                    End Select

                    ' MODOBJ is left out only when the Case Else path found a DBNull or empty
                    ' column.
                    If Not oXmlNode.InnerText = "" Then oElem.AppendChild(oXmlNode)


                    ' The configuration rows go into the same dsKO and are read from its
                    ' GETCONFBYIR_RT_DEVICE table.
                    rVal = lcSqlConnector.GetConfbyIR_RT_DEVICE(ID_RT_DEVICE, dsKO)
                    If rVal = False Then Return False

                    dtConf = dsKO.Tables("GETCONFBYIR_RT_DEVICE")
                    If dtConf.Rows.Count > 0 Then
                        For Each drConfItem In dtConf.Rows
                            ' AID configuration rows are skipped, case-insensitively; the item's
                            ' AID element is written from the item row above.
                            Select Case UCase(drConfItem("ITEM_CONF").ToString())
                                Case "AID"
                                    Continue For
                            End Select

                            WhichConf = ""
                            If Not IsDBNull(drConfItem("ITEM_VALUE")) Then WhichConf = drConfItem("ITEM_VALUE")
                            ' A configuration row with a null or empty ITEM_VALUE produces no
                            ' CONF_ITEM at all; CONF_ITEM elements go directly under ITEM, after
                            ' DIAGNOSTIC.
                            If Not WhichConf = "" Then
                                oElem = oDoc.CreateElement("CONF_ITEM")
                                oNodeROT.AppendChild(oElem)

                                oXmlNode = oDoc.CreateElement("ITEM_CONF")
                                If Not IsDBNull(drConfItem("ITEM_CONF")) Then oXmlNode.InnerText = drConfItem("ITEM_CONF")
                                If Not oXmlNode.InnerText = "" Then oElem.AppendChild(oXmlNode)

                                oXmlNode = oDoc.CreateElement("ITEM_VALUE")
                                If Not IsDBNull(drConfItem("ITEM_VALUE")) Then oXmlNode.InnerText = drConfItem("ITEM_VALUE")
                                If Not oXmlNode.InnerText = "" Then oElem.AppendChild(oXmlNode)
                            End If

                        Next
                    End If
                Next

            End If

            ' Also returned when the item query gave no rows, leaving COLLECTION_ITEMS empty.
            Return True
        Catch ex As Exception
            ' The exception text is logged under this function's name, and ITEM elements appended
            ' so far, including a partly built one, remain.
            Me.Ins2Log("MAKEXML_ITEMS", ex.ToString)
            Return False
        End Try
    End Function


#End Region

End Class
