Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Collections.Generic
Imports System.Linq
Imports System.Security.Cryptography
Imports SqlConnector
Imports CalraVia.Logger
Imports CalraVia.Core.Asynch
Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Picks a collection, and in some cases an address, for KeyObject from the collections of its
    ''' system on bus ID_RT_Bus. The choice is written into the AMB_AUT and ZONE_T configurations,
    ''' into KeyObject.ID_RT_Collection and into ADD_Object. When nothing is chosen, ADD_Object and
    ''' KeyObject keep their values. enNoError is returned even when catalogue rows exist but none
    ''' led to an assignment, so that code alone does not mean a collection was assigned.
    ''' </summary>
    Private Function MakePresetConfig(ByRef KeyObject As CyneVex.KeyObject, ByVal ID_RT_Bus As Integer, ByVal NumHome4Collection As Integer, ByVal ConfigMode As CyneVex.ConfigModeEnum, ByRef ADD_Object As Integer) As enMakePresetConfig

        'Call to GetCatalogueCollection4KeyObject Procedure
        Dim TaskResult As SqlConnector.enGetCatalogueCollection4KeyObject
        Dim dtsListKeyColl As DataSet = Nothing
        Dim dtListKeyColl As DataTable
        Dim dtrowtrovato As DataRow
        Dim mySystem As CyneVex.BTSystem
        Dim mylistSystem As SafeObservableCollection(Of CyneVex.BTSystem)
        Dim mylistSystem_ALL As IEnumerable(Of CyneVex.BTBus)

        ' ID_RT_Collection is reused. It first holds the Id_Bus of the matched bus, used only for
        ' logging, and later holds the ID_RT_Collection of the collection being tried.
        Dim ID_RT_Collection As Integer
        'Call to BTherisKoInCollection Procedure TherIsKoInCollection@listBus_id_apartment@listBus_id_rt_bus@ID_RT_System@ID_RT_Collection@ListBTDevice
        Dim Therisko As SqlConnector.enTherisKoInCollection
        Dim ThereIsKo As Boolean
        '

        Dim Find_Collection_Type As Boolean  'configurazione trovata o da cercare
        '
        Dim Find As Boolean = False
        Dim myListBTCollection As SafeObservableCollection(Of CyneVex.BTCollection)
        Dim myListBTCollection_result As IEnumerable(Of CyneVex.BTCollection)

        Dim ListAddressForCollection As SqlConnector.enGetListAddressForCollection
        Dim dtsListAddress As DataSet
        Dim dtListAddress As DataTable
        Dim dtrowAddress As DataRow
        Dim MaxAddress As Integer

        Ins2Log("MakePresetConfig", "========= Start procedure =========")
        Try
            Dim mySystem_Input = KeyObject

            Dim queryResult_List_Conf As IEnumerable(Of CyneVex.BTKConf)
            Dim myListBTKConf As SafeObservableCollection(Of CyneVex.BTKConf)

            Dim BTKConfAMB_AUT As CyneVex.BTKConf = Nothing
            Dim BTKConfZONE_T As CyneVex.BTKConf = Nothing


            Ins2Log("MakePresetConfig", String.Format("Manage KeyObject:{0} Slot{1}", KeyObject.Name, KeyObject.Slot))

            myListBTKConf = KeyObject.GetBTKConfs()

            ' Only configurations named AMB_AUT or ZONE_T are read, and the loop below sorts them
            ' by ConfigType. A configuration with one of these names but another ConfigType is
            ' ignored, and if several share a type the last one wins.
            queryResult_List_Conf = From myList In myListBTKConf
                                    Where (myList.name = "AMB_AUT" Or myList.name = "ZONE_T")
                                    Select myList

            For Each BTKConf In queryResult_List_Conf
                Select Case BTKConf.ConfigType
                    Case CyneVex.ConfigTypeEnum.PresetConfig_AMB_AUT
                        BTKConfAMB_AUT = BTKConf
                    Case CyneVex.ConfigTypeEnum.PresetConfig_ZONE_T
                        BTKConfZONE_T = BTKConf
                End Select
            Next

            ' With neither configuration there is nothing to fill in, so this counts as success
            ' without touching the database.
            If BTKConfAMB_AUT Is Nothing And BTKConfZONE_T Is Nothing Then
                Return enMakePresetConfig.enNoError
            End If

            'Find Collection for Conv_koObject
            myListBTCollection = Nothing
            ' Buses come from the in-memory installation cache, not from the database.
            mylistSystem_ALL = (From mySystem_ALL In lcCacheBTInstallation.GetBTBuss() _
                Where mySystem_ALL.ID_RT_Bus = ID_RT_Bus _
                Select mySystem_ALL)

            If mylistSystem_ALL.Count > 0 Then
                For Each mySystem_ALL_Value In mylistSystem_ALL
                    ID_RT_Collection = mySystem_ALL_Value.Id_Bus
                    Ins2Log("MakePresetConfig", "Find ID_BUS:" & ID_RT_Collection)
                    'Cerco il System dell bus configurato
                    mylistSystem = mySystem_ALL_Value.GetBTSystems()

                    ' In each bus with this ID_RT_Bus, the first system whose ID_RT_System equals
                    ' the key object's supplies the collection list. The outer loop stops at the
                    ' first bus where a list was obtained.
                    Dim mylistSystem_Find = From mySystem_ALL In mylistSystem _
                        Where mySystem_ALL.ID_RT_System = mySystem_Input.ID_RT_System _
                        Select mySystem_ALL

                    'Search for System in a Bus
                    For Each mySystem In mylistSystem_Find
                        'Selezione dei collection
                        myListBTCollection = mySystem.GetBTCollections
                        Exit For
                    Next
                    If myListBTCollection IsNot Nothing Then
                        Exit For
                    End If
                Next
            End If

            ' No matching system on the bus means there are no candidate collections.
            If myListBTCollection Is Nothing Then
                Return enMakePresetConfig.enNodata
            End If

            ' The catalogue rows for the key object's name and ID_System decide which collections
            ' are candidates and in what order. Every result other than enNoError, including a
            ' missing item, ends the method with enNodata.
            TaskResult = lcSqlConnector.GetCatalogueCollection4KeyObject(KeyObject.Name, KeyObject.ID_System, dtsListKeyColl)
            Select Case TaskResult
                Case SqlConnector.enGetCatalogueCollection4KeyObject.enNoError
                Case SqlConnector.enGetCatalogueCollection4KeyObject.enItemNotFound
                    Return enMakePresetConfig.enNodata
                Case Else
                    Return enMakePresetConfig.enNodata
            End Select
            'esamino tutte le configurazioni KeyObject che hanno il catalogo " & "collegato
            'aggiungo tutti gli oggetti che sono definiti nella "LIST_COLLECTION" tabella reader del recordset.

            dtListKeyColl = dtsListKeyColl.Tables.Item("LIST_COLLECTION")
            ' An empty LIST_COLLECTION table gives enNodata. A non-empty one gives enNoError after
            ' the scan, whatever the scan found.
            If dtListKeyColl.Rows.Count > 0 Then
                ' Rows are tried in table order, and the scan stops after the first row that
                ' produces an assignment.
                For Each dtrowtrovato In dtListKeyColl.Rows

                    ' Without xml_key_conf, the row's xml_key_collection is compared with
                    ' key_conf_collection only. With it, xml_key_collection must equal the text of
                    ' the collection type and xml_key_conf must equal key_conf_collection.
                    If IsDBNull(dtrowtrovato.Item("xml_key_conf")) Then
                        myListBTCollection_result = From myList In myListBTCollection
                            Where (myList.key_conf_collection = dtrowtrovato.Item("xml_key_collection"))
                            Select myList
                    Else
                        myListBTCollection_result = From myList In myListBTCollection
                           Where (myList.Collection_type.ToString = dtrowtrovato.Item("xml_key_collection") AndAlso myList.key_conf_collection = dtrowtrovato.Item("xml_key_conf"))
                           Select myList
                    End If

                    ' One catalogue row may match several collections; they are tried in the order
                    ' of the system's collection list.
                    For Each BTCollectionAMB_AUT In myListBTCollection_result
                        Find_Collection_Type = True
                        ' MaxAddress is reset for each candidate. The value -1 reaches
                        ' GetListAddressForCollection unchanged for rows that are neither AMB_AUT
                        ' nor ZONE_T, and in any other config mode.
                        MaxAddress = -1
                        ' Only in the two preset modes does the row's key, compared
                        ' case-insensitively, restrict candidates. For example, in
                        ' PresetConfig_ZONE_T mode an AMB_AUT row accepts a collection with
                        ' key_value_collection "4" and passes MaxAddress 9, but skips one with
                        ' "10" or "0". A ZONE_T row accepts any collection and passes MaxAddress
                        ' 1.
                        Select Case ConfigMode
                            Case CyneVex.ConfigModeEnum.PresetConfig_AMB_AUT, CyneVex.ConfigModeEnum.PresetConfig_ZONE_T
                                Select Case dtrowtrovato.Item("xml_key_collection").ToString.ToUpper
                                    Case "AMB_AUT"
                                        Select Case BTCollectionAMB_AUT.key_value_collection
                                            Case "1", "2", "3", "4", "5", "6", "7", "8", "9"
                                                Find_Collection_Type = True
                                                'Scandisco la tabella degli indirizzi per vedere quali sono utilizzati
                                                'B_LIVING_TYPE
                                                MaxAddress = 9
                                            Case Else
                                                Find_Collection_Type = False
                                        End Select
                                    Case "ZONE_T"
                                        MaxAddress = 1
                                    Case Else
                                        Find_Collection_Type = True
                                End Select
                            Case Else
                                Find_Collection_Type = True
                        End Select

                        If Find_Collection_Type Then

                            Ins2Log("MakePresetConfig", String.Format("Try collection Collection_type:{0} key_conf_collection:{1} key_value_collection:{2}",
                                      BTCollectionAMB_AUT.Collection_type,
                                     BTCollectionAMB_AUT.key_conf_collection,
                                     BTCollectionAMB_AUT.key_value_collection))
                            ' When ID_System is 2, the whole collection is taken if
                            ' TherIsKoInCollection reports ThereIsKo as False. For any other
                            ' ID_System, an address inside the collection is looked up instead.
                            If KeyObject.ID_System = 2 Then
                                ID_RT_Collection = BTCollectionAMB_AUT.ID_RT_Collection
                                'vado direttamente, tanto c'è solo lui oppure se c'è solo lui non si deve preclonare
                                Therisko = lcSqlConnector.TherIsKoInCollection(lcID_APARTMENT, ID_RT_Bus,
                                             KeyObject.ID_RT_System,
                                              ID_RT_Collection,
                                             ThereIsKo)
                                Select Case Therisko
                                    Case SqlConnector.enTherisKoInCollection.enNoError
                                        ' This branch does not leave the candidate loop. If
                                        ' several candidates of the same row pass this check,
                                        ' KeyObject, ADD_Object and the AMB_AUT configuration keep
                                        ' the values of the last one. Find still stops the row
                                        ' loop once the candidate loop ends.
                                        If Not ThereIsKo Then
                                            Ins2Log("MakePresetConfig", String.Format("Find for collection Collection_type:{0} key_conf_collection:{1} key_value_collection:{2} Address:{3}",
                                     BTCollectionAMB_AUT.Collection_type,
                                     BTCollectionAMB_AUT.key_conf_collection,
                                     BTCollectionAMB_AUT.key_value_collection,
                                     BTCollectionAMB_AUT.key_value_collection))
                                            'Posso mettere la configurazione trovata
                                            'Parte di ridenominazione
                                            If BTKConfAMB_AUT IsNot Nothing Then
                                                BTKConfAMB_AUT.ConfValue = BTCollectionAMB_AUT.key_value_collection
                                            End If
                                            ' Here ADD_Object receives the collection's own key
                                            ' value. In the address branch below it receives
                                            ' PROGRESSIVE instead.
                                            ADD_Object = BTCollectionAMB_AUT.key_value_collection
                                            KeyObject.ID_RT_Collection = ID_RT_Collection
                                            Find = True
                                        End If
                                    ' enItemNoFound only moves on to the next candidate. Any other
                                    ' result ends the method with enNodata, even if an earlier
                                    ' candidate of this row was already assigned.
                                    Case SqlConnector.enTherisKoInCollection.enItemNoFound
                                    Case Else
                                        Return enMakePresetConfig.enNodata
                                End Select
                            Else
                                ' ritorno lista indirizzi con ZONE_T=0
                                ID_RT_Collection = BTCollectionAMB_AUT.ID_RT_Collection
                                ' Cleared before each call so that the Nothing check below sees
                                ' only this call's result.
                                dtsListAddress = Nothing
                                ListAddressForCollection = lcSqlConnector.GetListAddressForCollection(lcID_APARTMENT, ID_RT_Bus,
                                             KeyObject.ID_RT_System,
                                              ID_RT_Collection,
                                             MaxAddress,
                                             dtsListAddress)
                                Select Case ListAddressForCollection
                                    Case SqlConnector.enGetListAddressForCollection.enNoError
                                        ' A missing dataset skips the remaining candidates of this
                                        ' row only; the next catalogue row is still tried.
                                        If dtsListAddress Is Nothing Then
                                            Exit For
                                        End If
                                        dtListAddress = dtsListAddress.Tables.Item("LIST_ADDRESS")
                                        ' The collection is used only if at least
                                        ' NumHome4Collection addresses come back, and then only
                                        ' the first address row is taken. With NumHome4Collection
                                        ' 2 and a single address the collection is skipped; with 3
                                        ' addresses the first PROGRESSIVE is assigned. With
                                        ' NumHome4Collection 0 and no rows, the test passes but
                                        ' nothing is assigned.
                                        If dtListAddress.Rows.Count >= NumHome4Collection Then
                                            For Each dtrowAddress In dtListAddress.Rows
                                                Ins2Log("MakePresetConfig", String.Format("Find for collection Collection_type:{0} key_conf_collection:{1} key_value_collection:{2} Address:{3}",
                                 BTCollectionAMB_AUT.Collection_type,
                                 BTCollectionAMB_AUT.key_conf_collection,
                                 BTCollectionAMB_AUT.key_value_collection,
                                dtrowAddress.Item("PROGRESSIVE")))
                                                'Posso mettere la configurazione trovata
                                                'Parte di ridenominazione
                                                If BTKConfAMB_AUT IsNot Nothing Then
                                                    BTKConfAMB_AUT.ConfValue = BTCollectionAMB_AUT.key_value_collection
                                                End If
                                                If BTKConfZONE_T IsNot Nothing Then
                                                    ' The ZONE_T configuration is filled only here,
                                                    ' never in the ID_System 2 branch.
                                                    BTKConfZONE_T.ConfValue = dtrowAddress.Item("PROGRESSIVE")
                                                End If
                                                ADD_Object = dtrowAddress.Item("PROGRESSIVE")
                                                KeyObject.ID_RT_Collection = ID_RT_Collection
                                                Find = True
                                                Exit For
                                            Next
                                        End If
                                        ' This leaves the candidate loop, and the check after it
                                        ' leaves the row loop, so the first collection with enough
                                        ' addresses wins.
                                        If Find Then
                                            Exit For
                                        End If
                                    Case SqlConnector.enGetListAddressForCollection.enItemNoFound
                                    Case Else
                                        ' An unexpected result stops the whole search with
                                        ' enNodata rather than trying the next candidate.
                                        Return enMakePresetConfig.enNodata
                                End Select
                            End If

                        End If
                    Next
                    If Find Then
                        Exit For
                    End If
                Next

                Return enMakePresetConfig.enNoError
            Else
                Return enMakePresetConfig.enNodata
            End If
        Catch ex As Exception
            ' Any exception is logged and returned as enGenericError. Examples are a result table
            ' that is not in the dataset or a column name that the row lacks.
            Ins2Log("MakePresetConfig", ex.ToString)
            Return enMakePresetConfig.enGenericError
        End Try
    End Function
    ''' <summary>
    ''' Copies configuration values from BTDevice onto KeyObject in three passes, and each pass can
    ''' overwrite values set by an earlier one. The passes are same-name configurations, then symbol
    ''' mappings chosen by the type of the device's system and the key object's slot, then a chain
    ''' of conversion rules starting at KeyObject.id_conv_rule. Returns False only on an exception,
    ''' and values already copied by then stay on KeyObject.
    ''' </summary>
    Private Function TraslateConfigdevice2Keyobject(ByRef BTDevice As CyneVex.BTDevice, ByRef KeyObject As CyneVex.KeyObject) As Boolean
        Ins2Log("TraslateConfigdevice2Keyobject", "========= Start procedure =========")
        Try
            Dim Key_System As String

            Dim myListBTDeviceConf = BTDevice.GetBTConfs()

            Dim myListBTKConf = KeyObject.GetBTKConfs()
            'Aggiorno le configuration e aggiorno anche l'assegnazione del object
            Ins2Log("TraslateConfigdevice2Keyobject", "Traslate same name")
            ' The first pass joins on equal names. A key object configuration with no device
            ' counterpart keeps its value, and if the device has several configurations with that
            ' name the last one in the join wins.
            Dim cjoin = From KOConf In myListBTKConf _
                    Join DeviceConf In myListBTDeviceConf _
                    On KOConf.name Equals DeviceConf.name _
                      Select KOConf, DeviceConf.ConfValue
            If cjoin.Count > 0 Then
                For Each Conf In cjoin
                    Conf.KOConf.ConfValue = Conf.ConfValue
                Next
            End If
            'Ricavo il system su cui è installato il device
            Key_System = ""
            ' The device's system is searched for across all cached buses. The Type of the first
            ' match is used as the key into the symbol table.
            Dim idRTsystem = BTDevice.ID_RT_System

            Dim query_system = From mySystem In lcCacheBTInstallation.GetBTBuss() _
                From mySystembus In mySystem.GetBTSystems() _
                Where (mySystembus.ID_RT_System = idRTsystem) _
                Select mySystembus

            If query_system.Count > 0 Then
                For Each Hsystem In query_system
                    Key_System = Hsystem.Type
                    Exit For
                Next
            End If
            ' A system that is not found leaves Key_System empty, so the symbol pass is skipped
            ' entirely.
            If Key_System <> "" Then

                Dim TaskResult_SYM_REF As SqlConnector.enResultGetCONF_SYMBOL_REFbyKey_System
                Dim dtsListKeyObject_CONF_SYMBOL_REF As DataSet = Nothing
                Dim dtListKeyObject_CONF_SYMBOL_REF As DataTable

                TaskResult_SYM_REF = lcSqlConnector.GetCONF_SYMBOL_REFbyKey_System(Key_System, dtsListKeyObject_CONF_SYMBOL_REF)
                ' Results other than enNoError, including enItemNotFound, skip the symbol pass
                ' without any error.
                Select Case TaskResult_SYM_REF
                    Case SqlConnector.enResultGetCONF_SYMBOL_REFbyKey_System.enNoError
                        'aggiungo tutti i device che sono definiti nella " & "KeyObject SINDICAZIONI per il CALRAVIA
                        dtListKeyObject_CONF_SYMBOL_REF = dtsListKeyObject_CONF_SYMBOL_REF.Tables.Item("CONF_SYMBOL_REF")
                        If dtListKeyObject_CONF_SYMBOL_REF.Rows.Count > 0 Then
                            Dim KeySlot = KeyObject.Slot
                            ' Each CONF_SYMBOL_REF row for the key object's slot links a device
                            ' configuration name (KEY_DEVICE_CONF_SYMBOL) to a key object
                            ' configuration name (KO_CONF_SYSMBOL), and the device value is copied
                            ' across. For example, a row with slot 1 that links device
                            ' configuration X to key object configuration Y gives Y the value of X
                            ' on a key object in slot 1. Rows for other slots are ignored.
                            Dim myListSymbolConf = From ctabSymbolConf_REF In dtListKeyObject_CONF_SYMBOL_REF.AsEnumerable() _
                                                    Join BTDeviceConf In myListBTDeviceConf _
                                                    On ctabSymbolConf_REF.Field(Of String)("KEY_DEVICE_CONF_SYMBOL") Equals BTDeviceConf.name _
                                            Where
                                                    ctabSymbolConf_REF.Item("slot") = KeySlot _
                                            Select mylistBTConf_REF = ctabSymbolConf_REF, BTDeviceConf.ConfValue
                            If myListSymbolConf.Count > 0 Then
                                For Each row In myListSymbolConf
                                    Dim KoConfSymbol As String = row.mylistBTConf_REF.Item("KO_CONF_SYSMBOL")
                                    'SCrivo il valore in configurazione
                                    Dim myKOConfSymbol = From KOConf In KeyObject.GetBTKConfs() _
                                        Where (KOConf.name = KoConfSymbol) _
                                        Select KOConf
                                    If myKOConfSymbol.Count > 0 Then
                                        For Each KOConf In myKOConfSymbol
                                            KOConf.ConfValue = row.ConfValue
                                        Next
                                    End If
                                Next 'mylistBTConf_REF
                            End If
                        End If
                    Case SqlConnector.enResultGetCONF_SYMBOL_REFbyKey_System.enItemNotFound
                End Select

            End If

            'faccio il merge conv_rule 
            'cerco nella tabella sql solo le configurazioni che mi servono
            If KeyObject.id_conv_rule > 0 Then
                ' enid walks the rule chain. Each pass reads every lcDT_EN_CONV_RULE row with this
                ' ID_EN_CONV_RULE, and the loop ends only when enid becomes 0.
                Dim enid As Integer = KeyObject.id_conv_rule
                Do
                    Dim NextRule As Boolean
                    Dim myconv_rule = From dtEN_CONV_RULE As DataRow In lcDT_EN_CONV_RULE _
                           Where dtEN_CONV_RULE.Item("ID_EN_CONV_RULE") = enid _
                           Select dtEN_CONV_RULE

                    If myconv_rule.Count > 0 Then
                        ' Rows of a group are tried in order. A row matches when the device has a
                        ' configuration whose name is Item_conf and whose value is
                        ' Item_conF_value.
                        For Each dtrowtrovato In myconv_rule.ToList
                            NextRule = False
                            Dim ItemConf As String = dtrowtrovato.Item("Item_conf")

                            Dim ItemConfValue As String = dtrowtrovato.Item("Item_conF_value")

                            Dim myKOConf = From myConf In BTDevice.GetBTConfs() _
                                Where (myConf.name = ItemConf AndAlso _
                                        myConf.ConfValue = ItemConfValue) _
                                Select myConf

                            If myKOConf.Count > 0 Then
                                For Each myConf In myKOConf
                                    ' A matching row that has OBJECT_CONF writes OBJECT_CONF_VALUE
                                    ' into the key object configuration of that name and sets enid
                                    ' from jump_id_conv_rule. The scan of the group continues, so
                                    ' a later row can still change enid.
                                    If IsDBNull(dtrowtrovato.Item("OBJECT_CONF")) = False Then
                                        Dim ObjectConf As String = dtrowtrovato.Item("OBJECT_CONF")
                                        Dim myKOConfObjet = From myKOBTConfObjet In KeyObject.GetBTKConfs() _
                                            Where (myKOBTConfObjet.name = ObjectConf) _
                                            Select myKOBTConfObjet

                                        For Each myConfObjet In myKOConfObjet
                                            myConfObjet.ConfValue = dtrowtrovato.Item("OBJECT_CONF_VALUE")
                                            Ins2Log("TraslateConfigdevice2Keyobject", String.Format("Traslate Item:{0} to Keyobject:{1}", dtrowtrovato.Item("Item_conf"), dtrowtrovato.Item("OBJECT_CONF")))
                                        Next
                                        If IsDBNull(dtrowtrovato.Item("jump_id_conv_rule")) Then
                                            enid = 0
                                        Else
                                            enid = dtrowtrovato.Item("jump_id_conv_rule")
                                        End If
                                        Exit For
                                    Else
                                        ' A matching row without OBJECT_CONF writes nothing and
                                        ' acts as a plain jump: enid comes from jump_id_conv_rule,
                                        ' and NextRule ends the scan of the group at once.
                                        If IsDBNull(dtrowtrovato.Item("jump_id_conv_rule")) Then
                                            enid = 0
                                        Else
                                            enid = dtrowtrovato.Item("jump_id_conv_rule")
                                        End If
                                        NextRule = True
                                    End If
                                Next
                            Else
                                ' A row that does not match sets enid to 0, so the last row
                                ' scanned decides how the group ends. Example: rule 3 has row A,
                                ' which matches with OBJECT_CONF set and jump 5, followed by row
                                ' B, which does not match. A writes its value, then B resets enid
                                ' to 0, and the chain ends instead of going on to rule 5.
                                enid = 0
                            End If
                            If NextRule Then
                                Exit For
                            End If
                        Next
                    Else
                        ' An enid that has no rows in the table ends the chain.
                        enid = 0
                    End If
                Loop While enid <> 0
            End If
            Return True
        Catch ex As Exception
            Ins2Log("TraslateConfigdevice2Keyobject", ex.ToString)
            Return False
        End Try
    End Function

End Class
