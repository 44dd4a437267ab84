' Moves plant configuration between XML and the device model in both directions. The import side
' walks a BUS, SYSTEM, COLLECTION_OBJECTS, OBJECT tree, maps each object through its item to a
' runtime device, overwrites named configuration values on that device's key object and saves the
' device back. The export side builds two XML documents, one Livello3 and one Livello2. Each is
' made from an XML_DATA header, rooms, bus functions and physical boxes and items. It then packs
' both through ACTExportZipFile into one MHZ file in a working temp folder and copies that file to
' the requested path. Export stages report progress through ExportMHZState, every method logs
' through Ins2Log, and failures come back as False or an enum code rather than as exceptions.
Imports CalraVia.Core
Imports CalraVia.Magrathea.DataManager.Extensions
Imports System.Data.SqlClient
Imports System.Xml
Imports System.IO
Imports CyneVex
Imports System.Text

Partial Public Class ConnectorInterface
    ''' <summary>
    ''' Written verbatim as the SIGNATURE element of every exported XML_DATA header.
    ''' </summary>
    Private Const lccMyHomeConfig As String = "DBManager"

#Region "Export"
    ''' <summary>
    ''' Applies configuration values from an XML subtree to stored devices and returns True only if
    ''' the whole walk finishes. Any exception inside stops processing at that point and returns
    ''' False, including the deliberate ones for a missing runtime object, a missing key object or a
    ''' failed update. Devices already updated before the failure keep their changes. Tag names are
    ''' compared after UCase, so object and OBJECT both match.
    ''' </summary>
    Private Function ImportAPARTMENT_FUNCTIONS_KO_CONF(ByVal oNode As XmlNode) As Boolean
        Ins2Log("ImportAPARTMENT_FUNCTIONS_KO_CONF", "========= Start procedure =========")

        Try
            ' Only the path BUS, SYSTEM, COLLECTION_OBJECTS, OBJECT is followed; sibling elements
            ' with other names at any level are ignored.
            For Each oSystemNode As XmlNode In oNode.ChildNodes
                Select Case UCase(oSystemNode.Name)
                    Case "BUS"
                        For Each oBusNode As XmlNode In oSystemNode.ChildNodes
                            Select Case UCase(oBusNode.Name)
                                Case "SYSTEM"
                                    For Each oCOLLECTION_OBJECTS As XmlNode In oBusNode.ChildNodes
                                        Select Case UCase(oCOLLECTION_OBJECTS.Name)
                                            Case "COLLECTION_OBJECTS"
                                                For Each oOBJECT As XmlNode In oCOLLECTION_OBJECTS.ChildNodes
                                                    Select Case UCase(oOBJECT.Name)
                                                        Case "OBJECT"
                                                            Dim lcStruct_Object As New Struct_Object
                                                            lcStruct_Object.ID_OBJECT = 0
                                                            ' An OBJECT without an ID_ITEM child keeps 0 here
                                                            ' and is then looked up as item 0.
                                                            Dim lcID_Item As Integer = 0
                                                            For Each oNodeRow As XmlNode In oOBJECT.ChildNodes
                                                                Select Case UCase(oNodeRow.Name)
                                                                    Case "ID_OBJECT"
                                                                        ' Val reads the leading number of the text and
                                                                        ' yields 0 when there is none, so 42 gives 42 and
                                                                        ' abc gives 0; a repeated tag overwrites the earlier
                                                                        ' value.
                                                                        lcStruct_Object.ID_OBJECT = Val(oNodeRow.InnerXml)
                                                                    Case "ID_ITEM"
                                                                        lcID_Item = Val(oNodeRow.InnerXml)
                                                                End Select
                                                            Next

                                                            Dim lcID_RT_DEVICE As Integer = 0
                                                            ' The lookup gives the runtime device id. Any
                                                            ' exception, such as a missing key, is swallowed and
                                                            ' leaves the id at 0. The check below then turns
                                                            ' that into a logged warning and a skipped OBJECT
                                                            ' instead of an aborted import.
                                                            Try
                                                                lcID_RT_DEVICE = lcDict_ITEM(lcID_Item)

                                                            Catch ex As Exception

                                                            End Try
                                                            If lcID_RT_DEVICE = 0 Then
                                                                Ins2Log("ImportAPARTMENT_FUNCTIONS_KO_CONF", $"%%%%%%%%%%%% WARNING %%%%%%%%%%%%:ID_RT_DEVICE not found for ID_Object {lcStruct_Object.ID_OBJECT}")
                                                            Else
                                                                Dim lcStruct_DEVICE As New Struct_DEVICE
                                                                lcStruct_DEVICE.Struct_Object = lcStruct_Object

                                                                Dim lcBTDevice As BTDevice = Nothing
                                                                ' Loads the device with its key objects into
                                                                ' lcBTDevice. Only enNoError continues; every other
                                                                ' result skips this OBJECT silently through Case
                                                                ' Else.
                                                                Dim enReturn As enReadDeviceDetail = ACTReadDeviceDetail(lcID_RT_DEVICE, lcBTDevice)

                                                                Select Case enReturn
                                                                    Case enReadDeviceDetail.enNoError
                                                                        Dim lcID_RT_OBJECT As Integer = 0
                                                                        lcStruct_DEVICE.ID_SLOT = 0
                                                                        ' Finds the runtime object for this ID_OBJECT, and
                                                                        ' only the first match supplies ID_RT_OBJECT and the
                                                                        ' slot. Count runs the query once and the loop runs
                                                                        ' it again. No match throws, which ends the whole
                                                                        ' import with False.
                                                                        Dim lcLINQ_Object = From lcObjct In lcList_Id_OBJECT Where lcObjct.ID_OBJECT = lcStruct_Object.ID_OBJECT Select lcObjct
                                                                        If lcLINQ_Object.Count > 0 Then
                                                                            For Each lcRT_OBJECT As cRT_OBJECT In lcLINQ_Object
                                                                                lcID_RT_OBJECT = lcRT_OBJECT.ID_RT_OBJECT
                                                                                lcStruct_DEVICE.ID_SLOT = lcRT_OBJECT.SLOT
                                                                                Exit For
                                                                            Next
                                                                        Else
                                                                            Throw New Exception($"Impossible find ID_OBJECT")
                                                                        End If

                                                                        Dim lcSingleAddres As KeyObject = Nothing
                                                                        ' Picks the first key object of the loaded device
                                                                        ' that belongs to the runtime object found above;
                                                                        ' every configuration write below goes through this
                                                                        ' one key object.
                                                                        Dim lcLINQ_KeyObject = From lcObjct In lcBTDevice.KeyObjects Where lcObjct.ID_RT_Object = lcID_RT_OBJECT Select lcObjct
                                                                        If lcLINQ_KeyObject.Count > 0 Then
                                                                            For Each lcKeyObject As KeyObject In lcLINQ_KeyObject
                                                                                lcSingleAddres = lcKeyObject
                                                                                Exit For
                                                                            Next
                                                                        Else
                                                                            Throw New Exception($"Impossible find ID_OBJECT")
                                                                        End If

                                                                        ' Second pass over the same OBJECT children, this
                                                                        ' time for CONF_OBJECT entries, after the first pass
                                                                        ' has already read ID_OBJECT and ID_ITEM.
                                                                        For Each oCONF_OBJECT As XmlNode In oOBJECT.ChildNodes
                                                                            Select Case UCase(oCONF_OBJECT.Name)
                                                                                Case "CONF_OBJECT"
                                                                                    Dim lcStruct_CONF_OBJECT As New Struct_CONF_OBJECT
                                                                                    lcStruct_CONF_OBJECT.KEY_CONF = ""
                                                                                    Dim lcValue As String = ""
                                                                                    ' KEY_PAR entries are applied at once as they are
                                                                                    ' met. KEY_CONF and KEY_VALUE are only collected
                                                                                    ' here and applied after the loop, so their position
                                                                                    ' inside CONF_OBJECT does not change the result for
                                                                                    ' the main value.
                                                                                    For Each oNodeRow As XmlNode In oCONF_OBJECT.ChildNodes
                                                                                        Select Case UCase(oNodeRow.Name)
                                                                                            Case "KEY_CONF"
                                                                                                lcStruct_CONF_OBJECT.KEY_CONF = oNodeRow.InnerXml
                                                                                            Case "KEY_VALUE"
                                                                                                ' InnerXml keeps markup and entity escapes, so a
                                                                                                ' value written as a&amp;b arrives as a&amp;b, not
                                                                                                ' a&b.
                                                                                                lcValue = oNodeRow.InnerXml
                                                                                            Case "KEY_PAR"
                                                                                                Dim lcStruct_KEY_PAR As New Struct_CONF_OBJECT.Struct_KEY_PAR
                                                                                                lcStruct_KEY_PAR.PAR_CONF = ""
                                                                                                Dim lcValuePARCONF As String = ""

                                                                                                For Each oNodeKeyPar As XmlNode In oNodeRow.ChildNodes
                                                                                                    Select Case UCase(oNodeKeyPar.Name)
                                                                                                        Case "PAR_CONF"
                                                                                                            lcStruct_KEY_PAR.PAR_CONF = oNodeKeyPar.InnerXml
                                                                                                        Case "PAR_VALUE"
                                                                                                            lcValuePARCONF = oNodeKeyPar.InnerXml
                                                                                                    End Select
                                                                                                Next
                                                                                                ' The key object must be a CatalogueKeyObject,
                                                                                                ' otherwise the cast throws and the import stops
                                                                                                ' with False. Only the first conf whose Name equals
                                                                                                ' PAR_CONF is changed, and a name with no match is
                                                                                                ' ignored without a log entry.
                                                                                                Dim lcConfTmp = From lcCONF In CType(lcSingleAddres, CatalogueKeyObject).GetBTKConfs Where lcCONF.Name = lcStruct_KEY_PAR.PAR_CONF Select lcCONF

                                                                                                If lcConfTmp.Count > 0 Then
                                                                                                    For Each lcKEY_PAR As BTKConf In lcConfTmp
                                                                                                        lcKEY_PAR.ConfValue = lcValuePARCONF
                                                                                                        Exit For
                                                                                                    Next
                                                                                                End If
                                                                                        End Select
                                                                                    Next

                                                                                    ' Same lookup for the main KEY_CONF name: the first
                                                                                    ' conf with that Name receives KEY_VALUE, and an
                                                                                    ' unknown name changes nothing.
                                                                                    Dim lcConfTmp2 = From lcCONF In CType(lcSingleAddres, CatalogueKeyObject).GetBTKConfs Where lcCONF.Name = lcStruct_CONF_OBJECT.KEY_CONF Select lcCONF
                                                                                    If lcConfTmp2.Count > 0 Then
                                                                                        For Each lcKEY_PAR As BTKConf In lcConfTmp2
                                                                                            lcKEY_PAR.ConfValue = lcValue
                                                                                            Exit For
                                                                                        Next
                                                                                    End If
                                                                            End Select
                                                                        Next

                                                                        ' The device is saved once per OBJECT, after all its
                                                                        ' CONF_OBJECT entries have been applied in memory; a
                                                                        ' failed save throws and ends the import.
                                                                        Dim enReturnUpdate As enRetriveUpdateDevice = ACTUpdateDevice(lcBTDevice)
                                                                        If enReturnUpdate <> enRetriveUpdateDevice.enNoError Then
                                                                            Throw New Exception("Impossible UpdateDevice for ID_RT_DEVICE:" & lcBTDevice.ID_RT_Device)
                                                                        End If
                                                                    Case Else

                                                                End Select
                                                            End If
                                                    End Select
                                                Next
                                        End Select
                                    Next

                            End Select
                        Next

                End Select
            Next
            ' Reached only when each OBJECT was updated, skipped with a warning, or skipped
            ' because its device read did not return enNoError.
            Ins2Log("ImportAPARTMENT_FUNCTIONS_KO_CONF", "Procedure Ok")
            Return True
        Catch ex As Exception
            Ins2Log("ImportAPARTMENT_FUNCTIONS_KO_CONF", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Produces the file at FileMHZOut. It writes the Livello3 and Livello2 XML files into a
    ''' tempMHZ folder under _PathWorking, packs them with ACTExportZipFile and copies the result
    ''' over FileMHZOut. Each failing stage maps to its own enExportMHZ code, and an unexpected
    ''' exception gives enGenericError. Example: a FileMHZOut ending in plant.mhz yields
    ''' plant_L3.XML, plant_L2.XML and plant.MHZ in the temp folder.
    ''' </summary>
    Private Function ACTExportMHZ(ByVal FileMHZOut As String) As enExportMHZ
        Ins2Log("ACTExportMHZ", "========= Start procedure =========")

        Try
            ExportMHZState(enStepExport.PresetFolder, lccTotStepExport)
            Dim FilenameNoExt As String = Path.GetFileNameWithoutExtension(FileMHZOut)
            Dim lcFolderTemp As String = Path.Combine(_PathWorking, "tempMHZ")
            If Not Directory.Exists(lcFolderTemp) Then
                Directory.CreateDirectory(lcFolderTemp)
            End If

            Dim lcL3XML As String = Path.Combine(lcFolderTemp, FilenameNoExt & "_L3.XML")
            Dim lcL2XML As String = Path.Combine(lcFolderTemp, FilenameNoExt & "_L2.XML")
            Dim lcMHZ As String = Path.Combine(lcFolderTemp, FilenameNoExt & ".MHZ")

            ' Old XML files from an earlier run are removed, so an export that writes no file does
            ' not leave the old one in its place.
            If File.Exists(lcL3XML) Then File.Delete(lcL3XML)
            If File.Exists(lcL2XML) Then File.Delete(lcL2XML)

            ExportMHZState(enStepExport.ImportL3, lccTotStepExport)
            ' Livello3 is built first; if it fails, Livello2 is never attempted.
            If Not ExportXML(lcL3XML, SqlConnector.enXMLType.Livello3) Then
                Return enExportMHZ.enErrorDuringExportL3
            End If

            If Not ExportXML(lcL2XML, SqlConnector.enXMLType.Livello2) Then
                Return enExportMHZ.enErrorDuringExportL2
            End If

            ' The array holds exactly two paths, L3 first and then L2, in the order they are
            ' handed to the zip step.
            Dim lcList(1) As String
            lcList(0) = lcL3XML
            lcList(1) = lcL2XML
            If Not ACTExportZipFile(lcMHZ, lcList) Then
                Return enExportMHZ.enErrorDuringMHZFile
            Else
                ' True overwrites an existing file at FileMHZOut; the temp copies stay in the
                ' working folder.
                File.Copy(lcMHZ, FileMHZOut, True)
            End If

            Return enExportMHZ.enNoError
        Catch ex As Exception
            Ins2Log("ACTImportXML", ex.ToString)
            Return enExportMHZ.enGenericError
        End Try
    End Function

    ''' <summary>
    ''' Builds one PLANT_PROJECT document for the given level and saves it to FileName. Sections are
    ''' appended in a fixed order: XML_DATA, COLLECTION_ROOMS, the functions section, then
    ''' APARTMENT_PHY, and each builder fills the node it is given. The first builder returning
    ''' False aborts with False and nothing is saved. Livello3 names the functions section
    ''' APARTMENT_FUNCTIONS, and any other type names it BUILDING_FUNCTIONS.
    ''' </summary>
    Private Function ExportXML(ByVal FileName As String, WhichType As SqlConnector.enXMLType) As Boolean
        Try
            Ins2Log("ACTExportMHZ", "========= Start procedure =========")
            Ins2Log("ACTExportMHZ", "type:" & WhichType.ToString)

            Dim lcBusFound As Boolean = Nothing
            Dim lcXMLDoc As XmlDocument = New XmlDocument()
            ' The root carries the installation name and project id from lcCacheBTInstallation as
            ' attributes, and the UTF-8 declaration is what Save uses when writing the file.
            lcXMLDoc.LoadXml("<?xml version=""1.0"" encoding=""UTF-8""?><PLANT_PROJECT></PLANT_PROJECT>")
            lcXMLDoc.DocumentElement.SetAttribute("PROJECT_NAME", lcCacheBTInstallation.Name)
            lcXMLDoc.DocumentElement.SetAttribute("PROJECT_ID", lcCacheBTInstallation.ID_Project)
            Dim lcFather As XmlNode = lcXMLDoc.DocumentElement()

            Dim lcNode As XmlNode
            If WhichType = SqlConnector.enXMLType.Livello3 Then
                ExportMHZState(enStepExport.XMLDataL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.XMLDataL2, lccTotStepExport)
            End If

            lcNode = lcXMLDoc.CreateElement("XML_DATA")
            lcFather.AppendChild(lcNode)

            ' Comparing with 0 tests for False, since False converts to 0 in Visual Basic.
            If MAKEXML_XML_DATA(lcXMLDoc, lcNode, WhichType) = 0 Then
                Return False
            End If

            If WhichType = SqlConnector.enXMLType.Livello3 Then
                ExportMHZState(enStepExport.RoomsL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.RoomsL2, lccTotStepExport)
            End If
            lcNode = lcXMLDoc.CreateElement("COLLECTION_ROOMS")
            lcFather.AppendChild(lcNode)
            If MAKEXML_COLLECTION_ROOMS(lcXMLDoc, lcNode, WhichType) = 0 Then
                Return False
            End If

#Region "BUS"
            If WhichType = SqlConnector.enXMLType.Livello3 Then
                lcNode = lcXMLDoc.CreateElement("APARTMENT_FUNCTIONS")
                lcFather.AppendChild(lcNode)
            Else
                lcNode = lcXMLDoc.CreateElement("BUILDING_FUNCTIONS")
                lcFather.AppendChild(lcNode)
            End If

            ' lcBusFound is passed to MAKEXML_BUS and read afterwards to decide whether the
            ' physical section and the file are produced.
            If MAKEXML_BUS(lcXMLDoc, lcNode, WhichType, lcBusFound) = 0 Then
                Return False
            End If
#End Region

#Region "APART_PHY"
            ' When lcBusFound is False, no file is written and the function still returns
            ' True.
            If lcBusFound Then
                lcNode = lcXMLDoc.CreateElement("APARTMENT_PHY")
                lcFather.AppendChild(lcNode)
                ' Boxes and items both go into the same APARTMENT_PHY node, boxes first.
                If MAKEXML_BOX(lcXMLDoc, lcNode, WhichType) = 0 Then
                    Return False
                End If

                If MAKEXML_ITEMS(lcXMLDoc, lcNode, WhichType) = 0 Then
                    Return False
                End If
                ' The file is written only here, after every section has been built.
                lcXMLDoc.Save(FileName)
            End If

#End Region

            Return True
        Catch ex As Exception
            Ins2Log("ExportXML", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills the XML_DATA header with the signature, the application version, the level, the next
    ''' revision counter, the export day, a VALIDATE flag and the stored revision history. The
    ''' counter read from the database is incremented only for the output, so a stored 7 is written
    ''' as 8, and nothing here stores it back. Any failed read returns False, which ExportXML treats
    ''' as a failed export.
    ''' </summary>
    Private Function MAKEXML_XML_DATA(ByRef oDoc As XmlDocument, ByRef oNode As XmlNode, WhichType As SqlConnector.enXMLType) As Boolean
        Try
            Ins2Log("MAKEXML_XML_DATA", "========= Start procedure =========")

            Dim lcNewCounterRevision As Integer
            If lcSqlConnector.GetRevision_Counter(lcNewCounterRevision) = 0 Then
                Return False
            End If

            lcNewCounterRevision += 1
            Ins2Log("MAKEXML_XML_DATA", "New Revision Counter:" & lcNewCounterRevision)
            Dim lcNode As XmlNode
            lcNode = oDoc.CreateElement("SIGNATURE") : lcNode.InnerText = lccMyHomeConfig : oNode.AppendChild(lcNode)
            ' Major, minor and revision come from the running assembly's version, so these
            ' elements depend on the build, not on the data.
            lcNode = oDoc.CreateElement("XML_VMAJ") : lcNode.InnerText = My.Application.Info.Version.Major : oNode.AppendChild(lcNode)
            lcNode = oDoc.CreateElement("XML_VMIN") : lcNode.InnerText = My.Application.Info.Version.Minor : oNode.AppendChild(lcNode)
            lcNode = oDoc.CreateElement("XML_REV") : lcNode.InnerText = My.Application.Info.Version.Revision : oNode.AppendChild(lcNode)
            lcNode = oDoc.CreateElement("XML_TYPE")
            If WhichType = SqlConnector.enXMLType.Livello2 Then
                ' The enum is assigned to text, so the element holds its numeric value rather than
                ' its name; a type other than Livello2 or Livello3 leaves the element empty.
                lcNode.InnerText = SqlConnector.enXMLType.Livello2
            ElseIf WhichType = SqlConnector.enXMLType.Livello3 Then
                lcNode.InnerText = SqlConnector.enXMLType.Livello3
            End If
            oNode.AppendChild(lcNode)
            lcNode = oDoc.CreateElement("XML_REVISION_COUNTER") : lcNode.InnerText = lcNewCounterRevision : oNode.AppendChild(lcNode)
            ' yyyyMMdd gives eight digits, year first, taken from the local clock.
            lcNode = oDoc.CreateElement("DATE") : lcNode.InnerText = Format(Now, "yyyyMMdd") : oNode.AppendChild(lcNode)
            lcNode = oDoc.CreateElement("VALIDATE") : lcNode.InnerText = 1 : oNode.AppendChild(lcNode)
            ' lcNode now points at REVISION_HISTORY, and the loop below relies on that to attach
            ' each APP_REVISION under it.
            lcNode = oDoc.CreateElement("REVISION_HISTORY") : oNode.AppendChild(lcNode)

            Dim lcDataReader As DataSet = New DataSet
            If lcSqlConnector.GetRevision_History(lcDataReader) = 0 Then
                Return False
            End If

            ' A missing REVISION_HISTORY table makes tb1 Nothing, so the Rows access throws and
            ' the method returns False; an empty table just leaves REVISION_HISTORY empty.
            Dim tb1 As DataTable = lcDataReader.Tables("REVISION_HISTORY")
            If tb1.Rows.Count > 0 Then
                For Each row1 As DataRow In tb1.Rows
                    Dim lcNodeRevision As XmlNode
                    Dim lcNodeSub As XmlNode
                    lcNodeRevision = oDoc.CreateElement("APP_REVISION") : lcNode.AppendChild(lcNodeRevision)
                    lcNodeSub = oDoc.CreateElement("REVISION_COUNTER_VALUE") : lcNodeSub.InnerText = row1.Item("REVISION_COUNTER") : lcNodeRevision.AppendChild(lcNodeSub)
                    lcNodeSub = oDoc.CreateElement("APP_NAME")
                    ' Nullable columns are checked with IsDBNull so a null leaves an empty element
                    ' instead of failing on conversion; REVISION_COUNTER has no such check.
                    If Not IsDBNull(row1.Item("APP_NAME")) Then
                        lcNodeSub.InnerText = row1.Item("APP_NAME")
                    End If
                    lcNodeRevision.AppendChild(lcNodeSub)
                    ' APP_DESC is always written as an empty element.
                    lcNodeSub = oDoc.CreateElement("APP_DESC") : lcNodeRevision.AppendChild(lcNodeSub)

                    lcNodeSub = oDoc.CreateElement("APP_VMAJ")
                    If Not IsDBNull(row1.Item("XML_VMAJ")) Then
                        ' Fix drops the fractional part toward zero, so 3.9 becomes 3 and -3.9
                        ' becomes -3. The columns XML_VMAJ, XML_VMIN, XML_REV and DATE map to
                        ' APP_VMAJ, APP_VMIN, APP_REV and DATE_REVISION.
                        lcNodeSub.InnerText = Fix(row1.Item("XML_VMAJ"))
                    End If
                    lcNodeRevision.AppendChild(lcNodeSub)
                    lcNodeSub = oDoc.CreateElement("APP_VMIN")
                    If Not IsDBNull(row1.Item("XML_VMIN")) Then
                        lcNodeSub.InnerText = Fix(row1.Item("XML_VMIN"))
                    End If
                    lcNodeRevision.AppendChild(lcNodeSub)
                    lcNodeSub = oDoc.CreateElement("APP_REV")
                    If Not IsDBNull(row1.Item("XML_REV")) Then
                        lcNodeSub.InnerText = Fix(row1.Item("XML_REV"))
                    End If
                    lcNodeRevision.AppendChild(lcNodeSub)
                    lcNodeSub = oDoc.CreateElement("DATE_REVISION")
                    If Not IsDBNull(row1.Item("DATE")) Then
                        lcNodeSub.InnerText = Fix(row1.Item("DATE"))
                    End If
                    lcNodeRevision.AppendChild(lcNodeSub)
                Next
            End If
            Return True
        Catch ex As Exception
            Ins2Log("MAKEXML_XML_DATA", ex.ToString)
            Return False
        End Try

    End Function

#End Region

End Class
