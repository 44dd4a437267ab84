' Imports a single physical plant XML file into the project store in a fixed sequence of stages
' and reports the outcome as an enImportMHZ code. MainImportSingleXML validates and loads the
' file. It can create a new project from the PLANT_PROJECT attributes and import XML_DATA through
' ImportXML_DATA, then walks rooms, boxes, the function collection chosen by Level, the physical
' apartment and two key-object passes, reporting progress through ImportMHZState before each
' stage. The stages share class-level state: the lookup dictionaries reset here, lcCacheBtDevice,
' and the lcNoUpdateDB switch that brackets the cache-only passes. Devices flagged Advanced are
' then realigned one by one, and finally each cached device is written back with ACTUpdateDevice.
#Region "Imports"
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Runtime.InteropServices
Imports BtLogger
Imports CyneVex
Imports CalraVia.Core
#End Region ' Imports

Partial Public Class ConnectorInterface

    ' lista di id_rt_device  e di relative configmode 

    ' MAIN 
    Private Function MainImportSingleXML(ByVal FileName As String, ByVal Level As Integer, ByRef PROJECT_ID As Guid) As enImportMHZ

        ' Any exception from a stage is caught at the end and reported as enErrorXMLNotValid, the
        ' same code used for structural failures, so the caller cannot tell them apart. PROJECT_ID
        ' is written only on the success path, so on failure it keeps whatever the caller passed
        ' in.
        Ins2Log("MainImportSingleXML", "========= Start procedure =========")

        Try


            Dim lcList_Id_Device As New List(Of Integer) ' start populated with id_rt_device del config_mod=Advanced

            ' These three hold a device as it moves through the Advanced realignment chain: detail
            ' is read into lcBtDevice, evaluated into lcBtDeviceAdvConf, then into lcBtDeviceAdv,
            ' which is the one written back.
            Dim lcBtDevice As BTDevice = Nothing ' btdevice iniziale Adv oppure una configured
            Dim lcBtDeviceAdv As BTDevice = Nothing ' btdevice aggiornato della conf adv
            Dim lcBtDeviceAdvConf As BTDevice = Nothing ' btdevice aggiornato della conf adv_conf


            Dim lcCollectionTagName As String = ""

            ' Validation runs before Load, so a file rejected here is never parsed into a DOM.
            If ValidateXML(FileName) = False Then
                Return enImportMHZ.enErrorXMLNotValid
            End If

            Dim lcXmlDoc As New XmlDocument
            Dim lcNodeXMLDATA As XmlNode = Nothing
            lcXmlDoc.Load(FileName)

            ' Only files with APARTMENT_PHY directly under PLANT_PROJECT are accepted; any other
            ' layout is logged as a logic file and rejected with the same error code.
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/APARTMENT_PHY")
            If Not lcNodeXMLDATA Is Nothing Then
                Ins2Log("MainImportSingleXML", "Physical XML")
            Else
                Ins2Log("MainImportSingleXML", "Logic XML")
                Return enImportMHZ.enErrorXMLNotValid
            End If

            ' Level selects the function collection read by three later stages: 2 gives
            ' BUILDING_FUNCTIONS, 3 gives APARTMENT_FUNCTIONS. Any other value leaves the tag
            ' empty, so the later path is "//PLANT_PROJECT/", which is not a valid XPath
            ' expression; SelectSingleNode then throws and the catch returns enErrorXMLNotValid.
            ' Progress steps use the L2 variants for every value except 3.
            Select Case Level
                Case 2
                    lcCollectionTagName = "BUILDING_FUNCTIONS"
                Case 3
                    lcCollectionTagName = "APARTMENT_FUNCTIONS"
            End Select

            Dim PROJECT_NAME As String
            Dim lcProjectID As Guid = Guid.Empty

            ' When lcIsInsertMHZ is False a new project is created from the file header and
            ' XML_DATA is imported. Otherwise the stages below attach to the project held in
            ' lcProjectGuid and neither the header nor XML_DATA is read.
            If lcIsInsertMHZ = False Then

                If Level = 3 Then
                    ImportMHZState(enStepImport.GeneralDataL3, lccTotStepImport)
                Else
                    ImportMHZState(enStepImport.GeneralDataL2, lccTotStepImport)
                End If

                PROJECT_NAME = String.Empty

                Ins2Log("MainImportSingleXML", "Find general project data")

                lcNodeXMLDATA = Nothing
                lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT")

                If Not lcNodeXMLDATA Is Nothing Then


                    ' leggo gli attributi di PLANT_PROJECT
                    For Each attribute As XmlAttribute In lcNodeXMLDATA.Attributes
                        ' Attribute names are matched case-insensitively through UCase, so
                        ' project_id and PROJECT_ID hit the same case. A PROJECT_ID that is not a
                        ' valid GUID string makes the Guid constructor throw FormatException,
                        ' which ends the import through the catch.
                        Select Case UCase(attribute.Name)
                            Case "PROJECT_NAME"
                                PROJECT_NAME = attribute.Value
                            Case "PROJECT_ID"
                                lcProjectID = New Guid(attribute.Value)
                        End Select
                    Next

                End If

                ' A missing or empty PROJECT_NAME attribute stops the import here.
                If PROJECT_NAME = "" Or lcProjectID = System.Guid.NewGuid() Then
                    Throw New Exception("Project name or Project ID not valid")
                End If

                ' A file without a PROJECT_ID attribute leaves the ID at Guid.Empty, so a fresh
                ' GUID is generated and the new project gets its own identity.
                If lcProjectID = Guid.Empty Then
                    lcProjectID = Guid.NewGuid()
                End If

                ' Project creation must succeed before anything else is imported, because the
                ' rooms and boxes stages receive lcProjectID.
                Dim lcNewProject As enNewProject = ACTNewProject(PROJECT_NAME, "3.0", lcProjectID)
                If lcNewProject <> enNewProject.enNoError Then
                    Throw New Exception("Impossible to create new project")
                End If

                If Level = 3 Then
                    ImportMHZState(enStepImport.XMLDataL3, lccTotStepImport)
                Else
                    ImportMHZState(enStepImport.XMLDataL2, lccTotStepImport)
                End If

                ' ----------------------------'
                ' ---- XMLDATA ---'
                ' ----------------------------'

                Dim SIGNATUREOUT As String = ""


                ' ----------------------------'
                ' ---- IMPORT XML_DATA ---'
                ' ----------------------------'

                Ins2Log("MainImportSingleXML", "Find XML_DATA")
                lcNodeXMLDATA = Nothing
                ' XML_DATA is mandatory for a new project. A missing node or a False result from
                ' ImportXML_DATA, such as a VALIDATE value other than 1, aborts the import.
                ' SIGNATUREOUT is filled by that call but not used further here.
                lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/XML_DATA")

                If Not lcNodeXMLDATA Is Nothing Then
                    If ImportXML_DATA(lcNodeXMLDATA, SIGNATUREOUT) = False Then
                        Return enImportMHZ.enErrorXMLNotValid
                    End If
                Else
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                lcProjectID = lcProjectGuid

            End If

            ' ----------------------------'
            ' ---- IMPORT ROOMS ---'
            ' ----------------------------'
            If Level = 3 Then
                ImportMHZState(enStepImport.RoomsL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.RoomsL2, lccTotStepImport)
            End If

            ' popolo un dictionary per collegare BTDEVICE.ID_RT_ROOMS--> RT_ROOMS.REF_RT_ROOMS
            Ins2Log("MainImportSingleXML", "Find ROOMS")

            ' Recreated on every call, so mappings left by an earlier import never carry over into
            ' this one.
            lcDict_ROOMS = New Dictionary(Of Integer, Integer)

            lcNodeXMLDATA = Nothing
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/COLLECTION_ROOMS")

            ' A missing COLLECTION_ROOMS is tolerated and only logged; a present one that fails to
            ' import aborts the run.
            If Not lcNodeXMLDATA Is Nothing Then
                If ImportCOLLECTION_ROOMS(lcNodeXMLDATA, lcProjectID) = False Then
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                Ins2Log("MainImportSingleXML", "tag //PLANT_PROJECT/COLLECTION_ROOMS not found")
            End If

            ' ----------------------------'
            ' ---- IMPORT BOXES ---'
            ' ----------------------------'
            If Level = 3 Then
                ImportMHZState(enStepImport.BoxesL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.BoxesL2, lccTotStepImport)

            End If

            Ins2Log("MainImportSingleXML", "Find BOXES")

            ' Fresh per run like lcDict_ROOMS. A missing COLLECTION_BOXES is only logged, so a
            ' file without boxes still imports.
            lcDict_BOXES = New Dictionary(Of Integer, Integer)


            lcNodeXMLDATA = Nothing
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/APARTMENT_PHY/COLLECTION_BOXES")

            If Not lcNodeXMLDATA Is Nothing Then
                If ImportCOLLECTION_BOXES(lcNodeXMLDATA, lcProjectID) = False Then
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                Ins2Log("MainImportSingleXML", "tag //PLANT_PROJECT/APARTMENT_PHY/COLLECTION_BOXES not found")
            End If

            ' -------------------------------------------------------'
            ' ---- IMPORT APARTMENT_FUNCTIONS ---' 
            ' -------------------------------------------------------'
            If Level = 3 Then
                ImportMHZState(enStepImport.PlantStructL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.PlantStructL2, lccTotStepImport)

            End If

            Ins2Log("MainImportSingleXML", "Find APARTMENT_FUNCTIONS")

            ' Bus and system maps start empty before the function collection is imported. Unlike
            ' rooms and boxes, this collection is required, so its absence ends the import.
            lcDict_BUSES = New Dictionary(Of Integer, Integer)
            lcDict_SYSTEMS = New Dictionary(Of Integer, Integer)

            lcNodeXMLDATA = Nothing
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/" & lcCollectionTagName)

            If Not lcNodeXMLDATA Is Nothing Then

                If ImportAPARTMENT_FUNCTIONS(lcNodeXMLDATA, Level) = False Then
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                Return enImportMHZ.enErrorXMLNotValid
            End If


            ' ------------------------------------------------------------'
            ' ---- IMPORT APARTMENT_PHY ---' 
            ' ------------------------------------------------------------'
            If Level = 3 Then
                ImportMHZState(enStepImport.DeviceL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.DeviceL2, lccTotStepImport)

            End If
            Ins2Log("MainImportSingleXML", "Find APARTMENT_PHY")
            ' Item map and object list are reset before the physical apartment is imported.
            ' APARTMENT_PHY is read again here; the check at the start served only as a format
            ' test.
            lcDict_ITEM = New Dictionary(Of Integer, Integer)
            lcList_Id_OBJECT = New List(Of cRT_OBJECT)

            lcNodeXMLDATA = Nothing
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/APARTMENT_PHY")

            If Not lcNodeXMLDATA Is Nothing Then

                If ImportAPARTMENT_PHY(lcNodeXMLDATA) = False Then
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                Return enImportMHZ.enErrorXMLNotValid
            End If



            ' ----------------------------------------------------------------------'
            ' ---- IMPORT APARTMENT_funtcion_KO scrive solo su cache di memoria ---' 
            ' ----------------------------------------------------------------------'

            lcNoUpdateDB = True ' disabilito le update sul db

            Ins2Log("MainImportSingleXML", "Find APARTMENT_FUNCTIONS_KO")
            If Level = 3 Then
                ImportMHZState(enStepImport.KeyObJectL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.KeyObJectL2, lccTotStepImport)

            End If
            ' The same function collection node is read again, this time by
            ' ImportAPARTMENT_FUNCTIONS_KO. Both key-object passes run between setting and
            ' clearing lcNoUpdateDB.
            lcNodeXMLDATA = Nothing
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/" & lcCollectionTagName)

            If Not lcNodeXMLDATA Is Nothing Then

                If ImportAPARTMENT_FUNCTIONS_KO(lcNodeXMLDATA) = False Then
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                Return enImportMHZ.enErrorXMLNotValid
            End If


            ' -----------------------------------------------------------------'
            ' ---- IMPORT APARTMENT_funtcion_KO_CONF scrive solo su cache di memoria'
            ' -----------------------------------------------------------------'

            Ins2Log("MainImportSingleXML", "Find APARTMENT_FUNCTIONS_KO_CONF")
            If Level = 3 Then
                ImportMHZState(enStepImport.KeyObJectConfL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.KeyObJectConfL2, lccTotStepImport)

            End If

            ' Third read of the same collection node, by ImportAPARTMENT_FUNCTIONS_KO_CONF, still
            ' with lcNoUpdateDB set to True.
            lcNodeXMLDATA = Nothing
            lcNodeXMLDATA = lcXmlDoc.SelectSingleNode("//PLANT_PROJECT/" & lcCollectionTagName)

            If Not lcNodeXMLDATA Is Nothing Then

                If ImportAPARTMENT_FUNCTIONS_KO_CONF(lcNodeXMLDATA) = False Then
                    Return enImportMHZ.enErrorXMLNotValid
                End If
            Else
                Return enImportMHZ.enErrorXMLNotValid
            End If


            ' ----------------------------------------------------'
            ' ---- IMPORT BTDEVICE ADV---- EVALUEATE RECORDSET CACHE 
            '                               VS APARTMENT_FUNCTIONS_KO
            '                               DI MEMORIA 
            ' ----------------------------------------------------'
            Ins2Log("MainImportSingleXML", "EVALUEATE BTDEVICE_ADV")
            If Level = 3 Then
                ImportMHZState(enStepImport.KeyObJectAlignL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.KeyObJectAlignL2, lccTotStepImport)

            End If

            ' ricerca in cache locale tutti i btdevice adv  in RECORDSET      
            lcList_Id_Device = New List(Of Integer)

            ' The class-level lcBtDevice serves as the loop variable here. Only Advanced device
            ' IDs are collected first, so the per-device calls below run with no enumeration of
            ' lcCacheBtDevice open.
            For Each lcBtDevice In lcCacheBtDevice

                Select Case lcBtDevice.ConfigMode

                    Case ConfigModeEnum.Advanced
                        lcList_Id_Device.Add(lcBtDevice.ID_RT_Device)

                End Select

            Next

            ' algoritmo: prendo la lista dei btdevice adv e li trasformo in 
            If lcList_Id_Device.Count > 0 Then

                ' scan delle lista
                For Each idRTBTDevice In lcList_Id_Device

                    ' 1 - carico il BTDevice da cache 
                    Dim lcEnReadDeviceDetail As enReadDeviceDetail = ACTReadDeviceDetail(idRTBTDevice, lcBtDevice)
                    ' Each Advanced device then runs through a chain in which every step feeds the
                    ' next. lcBtDevice goes to ACTEvaluateDeviceAdvToAdvConf, its output
                    ' lcBtDeviceAdvConf goes to ACTEvaluateKeyObjectToHiddenConf, and that output
                    ' lcBtDeviceAdv is written by ACTUpdateDevice. Any step that does not return
                    ' enNoError throws, so one failing device aborts the whole import rather than
                    ' being skipped.
                    If lcEnReadDeviceDetail <> enReadDeviceDetail.enNoError Then
                        Throw New Exception(String.Format("Impossible insert DEVICE with ID_RT_DEVICE:{0}", idRTBTDevice))
                    End If

                    ' evaluate diff 
                    Dim lcEnEvaluateDeviceAdvToAdvConf As enEvaluateDeviceAdvToAdvConf = ACTEvaluateDeviceAdvToAdvConf(lcBtDevice, lcBtDeviceAdvConf)
                    If lcEnEvaluateDeviceAdvToAdvConf <> enEvaluateDeviceAdvToAdvConf.enNoError Then
                        Throw New Exception("Impossible EvaluateDeviceAdvToAdvConf for ID_RT_DEVICE:" & lcBtDevice.ID_RT_Device)
                    End If

                    ' se la conf è xml_if_config='NEW' vuol dire che è stato inserito un nuovo oggetto key object 
                    ' generare il zigbee correlato
                    ' ricerca da cachememory di APARTMENT_FUNCTIONS_KO_CONF senza ID_RT_DEVICE e ID_RT_ROOT_DEVICE

                    Dim lcEnEvaluateKeyObjectToHiddenConf As enEvaluateKeyObjectToHiddenConf = ACTEvaluateKeyObjectToHiddenConf(lcBtDeviceAdvConf, lcBtDeviceAdv)
                    If lcEnEvaluateKeyObjectToHiddenConf <> enEvaluateKeyObjectToHiddenConf.enNoError Then
                        Throw New Exception("Impossible EvaluateKeyObjectToHiddenConf for ID_RT_DEVICE:" & lcBtDevice.ID_RT_Device)
                    End If

                    ' ---- Del btdevice modificato
                    '   invalidate del btdevice.id_rt=iddevice  config_mod=advanced 
                    '      update del record (ora validate=0)
                    '   invalidate del btdevice.id_rt=iddevice  config_mode=configured  
                    '      update del record (ora validate=0)
                    '      inserimento del record 
                    '   caricamento completo della device in cachememory

                    Dim lcEnUpdateDevice As enRetriveUpdateDevice = ACTUpdateDevice(lcBtDeviceAdv)
                    ' This update still runs while lcNoUpdateDB is True, before the switch is
                    ' cleared below.
                    If lcEnUpdateDevice <> enRetriveUpdateDevice.enNoError Then
                        Throw New Exception("Impossible UpdateDevice for ID_RT_DEVICE:" & lcBtDevice.ID_RT_Device)
                    End If

                Next

            End If

            ' ---------------------------------------'
            lcNoUpdateDB = False

            ' ----------------------------------------------------'
            ' ---- scrive Btdevice e Frame su db ---- scrive tutto dalla cache
            ' ----------------------------------------------------'
            If Level = 3 Then
                ImportMHZState(enStepImport.UpdateDeviceL3, lccTotStepImport)
            Else
                ImportMHZState(enStepImport.UpdateDeviceL3, lccTotStepImport)

            End If

            ' This second pass collects every cached device ID regardless of config mode. Both the
            ' realigned Advanced devices and all others are therefore written now that
            ' lcNoUpdateDB is False.
            lcList_Id_Device = New List(Of Integer)

            For Each lcBtDevice In lcCacheBtDevice

                lcList_Id_Device.Add(lcBtDevice.ID_RT_Device)

            Next

            If lcList_Id_Device.Count > 0 Then


                For Each lcId_rt_device In lcList_Id_Device

                    ' Copying the loop variable into a local gives the LINQ query a stable value
                    ' to capture. The query is deferred and evaluated by the inner For Each, and
                    ' Exit For stops after the first cached device with that ID. If the cache
                    ' holds two entries with ID 7, then 7 appears twice in the list, the first
                    ' entry is updated twice and the second is never passed.
                    Dim lcBtDevice1 = lcId_rt_device
                    Dim lcListDeviceTmp = From lcBtDeviceItem In lcCacheBtDevice
                                   Where lcBtDeviceItem.ID_RT_Device = lcBtDevice1
                                   Select lcBtDeviceItem

                    For Each lcBtDeviceSel In lcListDeviceTmp

                        lcBtDevice = lcBtDeviceSel

                        Dim lcEnUpdateDevice As enRetriveUpdateDevice = ACTUpdateDevice(lcBtDevice)
                        If lcEnUpdateDevice <> enRetriveUpdateDevice.enNoError Then
                            Throw New Exception("Impossible UpdateDevice for ID_RT_DEVICE:" & lcBtDevice.ID_RT_Device)
                        End If

                        Exit For
                    Next


                Next
            End If

            ' The ByRef result is assigned only after every stage has passed.
            PROJECT_ID = lcProjectID

            ' ok
            Ins2Log("MainImportSingleXML", "Procedure Ok")

            Return enImportMHZ.enNoError

        Catch ex As Exception
            ' Clearing the switch here keeps an exception inside the cache-only passes from
            ' leaving database updates disabled for the next call.
            lcNoUpdateDB = False

            Ins2Log("MainImportSingleXML", ex.ToString)

            Return enImportMHZ.enErrorXMLNotValid
        End Try

    End Function

    ''' <summary>
    ''' Reads the children of XML_DATA: the SIGNATURE text goes back through the ByRef SIGNATUREOUT,
    ''' a VALIDATE child must parse to 1, and a REVISION_HISTORY child triggers the revision rows.
    ''' Returns False on a failed VALIDATE or on any exception, including a repeated child element
    ''' that adds the same dictionary key twice.
    ''' </summary>
    Private Function ImportXML_DATA(ByVal oNode As XmlNode, ByRef SIGNATUREOUT As String) As Boolean

        Dim lcId_rt_mhz As Integer ' del record corrente

        Ins2Log("ImportXML_DATA", "========= Start procedure =========")

        Try

            For Each lcChildNode As XmlNode In oNode.ChildNodes

                Select Case UCase(lcChildNode.Name)

                    Case "SIGNATURE"
                        ' Children are handled in document order, so SIGNATURE must come before
                        ' REVISION_HISTORY for the revision rows to carry it; otherwise they are
                        ' saved with an empty signature.
                        SIGNATUREOUT = lcChildNode.InnerXml

                    Case "VALIDATE"
                        ' Val reads the leading number, so "1" passes. An empty, "0" or
                        ' non-numeric value returns False at once, and any children after it are
                        ' not processed.
                        If Val(lcChildNode.InnerXml) = 1 Then
                            ' no action 
                        Else
                            Return False
                        End If


                    Case "REVISION_HISTORY"
                        For Each lcChildNodesub As XmlNode In lcChildNode.ChildNodes

                            Select Case UCase(lcChildNodesub.Name)
                                Case "APP_REVISION"
                                    ' Each APP_REVISION starts with type 1 and validate 1, which
                                    ' APP_TYPE and VALIDATE overwrite through the indexer. The
                                    ' other fields use Add, so a repeated element such as two
                                    ' APP_NAME children throws ArgumentException and the method
                                    ' returns False.
                                    Dim lcRecordSet_REVISION_HISTORY As New Dictionary(Of String, Object)
                                    lcRecordSet_REVISION_HISTORY.Add("type", 1)
                                    lcRecordSet_REVISION_HISTORY.Add("validate", 1)

                                    ' Reset per revision so a revision without
                                    ' REVISION_COUNTER_VALUE is not saved with the previous
                                    ' revision's counter.
                                    lcId_rt_mhz = 0

                                    For Each lcChildNode2 As XmlNode In lcChildNodesub.ChildNodes

                                        Select Case UCase(lcChildNode2.Name)

                                            Case "REVISION_COUNTER_VALUE"
                                                lcId_rt_mhz = CInt(Val(lcChildNode2.InnerXml))
                                                lcRecordSet_REVISION_HISTORY.Add("revision_counter", lcId_rt_mhz)
                                            Case "APP_NAME"
                                                lcRecordSet_REVISION_HISTORY.Add("app_name", lcChildNode2.InnerXml)
                                            Case "APP_DESC"
                                                lcRecordSet_REVISION_HISTORY.Add("APP_DESC", lcChildNode2.InnerXml)
                                            Case "APP_VMAJ"
                                                lcRecordSet_REVISION_HISTORY.Add("xml_vmaj", CInt(Val(lcChildNode2.InnerXml)))
                                            Case "APP_VMIN"
                                                lcRecordSet_REVISION_HISTORY.Add("xml_vmin", CInt(Val(lcChildNode2.InnerXml)))
                                            Case "APP_REV"
                                                lcRecordSet_REVISION_HISTORY.Add("xml_rev", CInt(Val(lcChildNode2.InnerXml)))
                                            Case "APP_TYPE"
                                                lcRecordSet_REVISION_HISTORY("type") = CInt(Val(lcChildNode2.InnerXml))
                                            Case "DATE_REVISION"
                                                lcRecordSet_REVISION_HISTORY.Add("date", CInt(Val(lcChildNode2.InnerXml)))
                                            Case "VALIDATE"
                                                lcRecordSet_REVISION_HISTORY("validate") = CInt(Val(lcChildNode2.InnerXml))

                                        End Select
                                    Next


                                    lcRecordSet_REVISION_HISTORY.Add("signature", SIGNATUREOUT)

                                    ' scrive ultima revisione
                                    If lcId_rt_mhz > 0 Then
                                        ' Only revisions with a positive counter are stored. A
                                        ' REVISION_COUNTER_VALUE of "0", or none at all, leaves 0
                                        ' and the row is dropped without error.
                                        If lcSqlConnector.SetRevision_History(lcRecordSet_REVISION_HISTORY) = False Then
                                            Throw New Exception("Impossible insert Revision History")
                                        End If
                                    End If
                            End Select
                        Next


                        ' legge revision history
                        Dim lcRecordSet_REVISION_HISTORY1 As New Dictionary(Of String, Object)
                        ' After the revision list, XML_DATA itself is rescanned for its own header
                        ' fields to build one more row. app_name starts as the signature and is
                        ' replaced if an APP_NAME child exists, while type and validate have no
                        ' defaults here. This rescan runs once for each REVISION_HISTORY child and
                        ' never if there is none.
                        lcRecordSet_REVISION_HISTORY1.Add("app_name", SIGNATUREOUT)
                        lcId_rt_mhz = 0

                        For Each lcChildNodeSub As XmlNode In oNode.ChildNodes
                            Select Case UCase(lcChildNodeSub.Name)

                                Case "XML_REVISION_COUNTER"
                                    lcId_rt_mhz = CInt(Val(lcChildNodeSub.InnerXml))
                                    lcRecordSet_REVISION_HISTORY1.Add("revision_counter", lcId_rt_mhz)
                                Case "APP_NAME"
                                    lcRecordSet_REVISION_HISTORY1("app_name") = lcChildNodeSub.InnerXml
                                Case "APP_DESC"
                                    lcRecordSet_REVISION_HISTORY1.Add("APP_DESC", lcChildNodeSub.InnerXml)
                                Case "XML_VMAJ"
                                    lcRecordSet_REVISION_HISTORY1.Add("xml_vmaj", CInt(Val(lcChildNodeSub.InnerXml)))
                                Case "XML_VMIN"
                                    lcRecordSet_REVISION_HISTORY1.Add("xml_vmin", CInt(Val(lcChildNodeSub.InnerXml)))
                                Case "XML_REV"
                                    lcRecordSet_REVISION_HISTORY1.Add("xml_rev", CInt(Val(lcChildNodeSub.InnerXml)))
                                Case "XML_TYPE"
                                    lcRecordSet_REVISION_HISTORY1.Add("type", CInt(Val(lcChildNodeSub.InnerXml)))
                                Case "DATE"
                                    lcRecordSet_REVISION_HISTORY1.Add("date", CInt(Val(lcChildNodeSub.InnerXml)))
                                ' This is the same VALIDATE child the outer loop checks. If it
                                ' comes after REVISION_HISTORY, its value is added to this row
                                ' before that check has run.
                                Case "VALIDATE"
                                    lcRecordSet_REVISION_HISTORY1.Add("validate", CInt(Val(lcChildNodeSub.InnerXml)))

                            End Select
                        Next

                        lcRecordSet_REVISION_HISTORY1.Add("signature", SIGNATUREOUT)


                        ' scrive ultima revisione
                        If lcId_rt_mhz > 0 Then
                            ' Same rule as for each APP_REVISION: the row is written only when
                            ' XML_REVISION_COUNTER parses above 0, and a failed write throws so
                            ' the method returns False.
                            If lcSqlConnector.SetRevision_History(lcRecordSet_REVISION_HISTORY1) = False Then
                                Throw New Exception("Impossible insert Revision History")
                            End If
                        End If


                End Select

            Next

            ' ok
            Ins2Log("ImportXML_DATA", "Procedure Ok")

            ' Reaching here means every child was processed; a missing VALIDATE child does not
            ' cause False.
            Return True

        Catch ex As Exception
            Ins2Log("ImportXML_DATA", ex.ToString)

            Return False
        End Try

    End Function


End Class
