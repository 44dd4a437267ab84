' Builds the BUS section of an XML export by appending BUS elements under a node supplied by the
' caller. Every element is filled from database rows fetched through lcSqlConnector into one
' DataSet, which each query reuses. The method runs in two passes. The first writes the buses
' returned for interfaces, with interface detail only for L2 exports. The second writes every bus
' from the general bus query, each followed by its interfaces, their configuration keys and the
' systems added by MAKEXML_SYSTEM. Default key-object descriptions come from lcDT_EN_KEY_OBJECT,
' so that table must be loaded before the call.
Imports CalraVia.Core.v3.IO
Imports BTLogger
Partial Public Class ConnectorInterface


#Region "Funzioni Private di supporto"


    ''' <summary>
    ''' Returns True only after both passes complete, and False at the first failure; elements
    ''' appended before a failure stay in the document. BusFound is only ever set to True here,
    ''' never reset, so the caller must initialise it. oDoc is used only to create elements, and all
    ''' output goes under oNode.
    ''' </summary>
    Private Function MAKEXML_BUS(ByRef oDoc As Xml.XmlDocument, ByRef oNode As Xml.XmlNode, _
       ByVal WhichType As SqlConnector.enXMLType, ByRef BusFound As Boolean) As Boolean
        ' Each sNodeN holds the element at depth N below oNode: BUS, then its direct children,
        ' then the description or INTERFACE element, then its fields and CONF_INTERFACE, and
        ' finally the KEY_CONF/KEY_VALUE pair.
        Dim sNode1 As Xml.XmlNode
        Dim sNode2 As Xml.XmlNode
        Dim sNode3 As Xml.XmlNode
        Dim sNode4 As Xml.XmlNode
        Dim sNode5 As Xml.XmlNode
        Dim stKeyValue As String
        ' One DataSet is refilled by every lcSqlConnector query, and each result is read through
        ' its table name right after the call that fills it.
        Dim MyDatasetBus As DataSet
        Dim dtable As DataTable
        Dim drow As DataRow
        Dim ID_BUS As Integer
        Dim ID_BUSSRC As Integer
        Dim iret As Integer

        Try
            'Verifica Bus
            Call Ins2Log("MAKEXML_BUS", "========= Start procedure =========")

            ' The progress step depends on the export level: IsL3 reports BusL3 and any other type
            ' reports BusL2, with lccTotStepExport passed as the total.
            If WhichType = SqlConnector.enXMLType.IsL3 Then
                ExportMHZState(enStepExport.BusL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.BusL2, lccTotStepExport)
            End If


            'precarica le tabelle che serviranno dopo
            MyDatasetBus = New DataSet

            iret = lcSqlConnector.Getbus4Interface(WhichType, MyDatasetBus)
            ' A result of 0 from any lcSqlConnector getter is treated as failure and ends the
            ' whole export with False.
            If iret = 0 Then
                Return False
            End If

            'CREA NODO BUS
            dtable = MyDatasetBus.Tables("BUS4INTERFACE")
            If dtable.Rows.Count > 0 Then

                'carica pagina
                For Each drow In dtable.Rows

                    ID_BUS = drow("ID_BUS")
                    ' ID_BUSSRC holds the bus written for the previous row, so consecutive rows
                    ' for one bus yield a single BUS element. For example, ID_BUS values 4, 4, 7
                    ' give two elements, but 4, 7, 4 give three, so the row order of the query
                    ' matters.
                    If ID_BUS <> ID_BUSSRC Then

                        sNode1 = oDoc.CreateElement("BUS")
                        oNode.AppendChild(sNode1)

                        'CREA NODO ID_BUS
                        sNode2 = oDoc.CreateElement("ID_BUS")
                        ' Optional children are appended only when their text is non-empty.
                        ' BUS_DESC is the exception and is always appended, even when empty.
                        If Not IsDBNull(drow("ID_BUS")) Then sNode2.InnerText = drow("ID_BUS")
                        If sNode2.InnerText <> "" Then sNode1.AppendChild(sNode2)

                        'CREA NODO ID_BUS_TYPE 
                        sNode2 = oDoc.CreateElement("BUS_TYPE")
                        If Not IsDBNull(drow("BUS_TYPE")) Then sNode2.InnerText = drow("BUS_TYPE")
                        If sNode2.InnerText <> "" Then sNode1.AppendChild(sNode2)

                        'CREA NODO DESCRIPTION
                        sNode2 = oDoc.CreateElement("BUS_DESC")
                        If Not IsDBNull(drow("DESCR")) Then sNode2.InnerText = drow("DESCR")
                        sNode1.AppendChild(sNode2)

                        'CREA NODO LEVEL
                        sNode2 = oDoc.CreateElement("BUS_LEVEL")
                        If Not IsDBNull(drow("LEVEL")) Then sNode2.InnerText = drow("LEVEL")
                        If sNode2.InnerText <> "" Then sNode1.AppendChild(sNode2)

                        ' Only L2 exports get interface detail in this pass; for any other type
                        ' the BUS element carries just its header fields.
                        Select Case WhichType
                            Case Is = SqlConnector.enXMLType.IsL2
                                iret = lcSqlConnector.GetInterface(ID_BUS, MyDatasetBus)
                                If iret = 0 Then
                                    Return False
                                End If
                                'Interfacce
                                dtable = MyDatasetBus.Tables("RT_AS_BUS_INTERFACE")
                                If dtable.Rows.Count > 0 Then
                                    For Each drowinterface As DataRow In dtable.Rows
                                        'CREA NODO INTERFACCIA
                                        Dim lcID_RT_OBJECT As Integer = 0
                                        Dim lcID_ITEM As Integer = 0

                                        ' In this pass each interface gets its own
                                        ' COLLECTION_INTERFACE, and its fields and CONF_INTERFACE
                                        ' entries all go inside the COLLECTIONS_INTERFACE_DESC
                                        ' child.
                                        sNode2 = oDoc.CreateElement("COLLECTION_INTERFACE")
                                        sNode1.AppendChild(sNode2)

                                        sNode3 = oDoc.CreateElement("COLLECTIONS_INTERFACE_DESC")
                                        sNode2.AppendChild(sNode3)

                                        sNode4 = oDoc.CreateElement("ID_OBJECT")
                                        If Not IsDBNull(drowinterface("ID_RT_OBJECT")) Then
                                            sNode4.InnerText = drowinterface("ID_RT_OBJECT")
                                            ' lcID_RT_OBJECT stays 0 when ID_RT_OBJECT is null,
                                            ' and that 0 is then used for both the device lookup
                                            ' and the configuration query below.
                                            lcID_RT_OBJECT = drowinterface("ID_RT_OBJECT")
                                        End If
                                        sNode3.AppendChild(sNode4)

                                        sNode4 = oDoc.CreateElement("KEY_OBJECT")
                                        If Not IsDBNull(drowinterface("KEY_OBJECT")) Then
                                            sNode4.InnerText = drowinterface("KEY_OBJECT")
                                        End If
                                        sNode3.AppendChild(sNode4)


                                        'Non serve piu la usermap!!! 0610A
                                        iret = lcSqlConnector.GetID_RT_DEVICEbyID_RT_OBJECT(lcID_RT_OBJECT, lcID_ITEM)
                                        ' lcID_ITEM is passed by reference and filled by the
                                        ' lookup; the ID_ITEM element is written even when it is
                                        ' still 0.
                                        If iret = 0 Then Return False

                                        sNode4 = oDoc.CreateElement("ID_ITEM")
                                        sNode4.InnerText = lcID_ITEM
                                        sNode3.AppendChild(sNode4)

                                        sNode4 = oDoc.CreateElement("KO_DEFAULT_DESC")
                                        ' 1010A
                                        Dim lcIntVal_KO As Integer = CInt(Val(drowinterface("KEY_OBJECT")))
                                        Dim lcRows = (From row As DataRow In lcDT_EN_KEY_OBJECT _
                                         Where row.Field(Of Integer)("IDVAL") = lcIntVal_KO _
                                            Select row)

                                        ' Only the first matching row's DESCR is used. If no row
                                        ' of lcDT_EN_KEY_OBJECT has that IDVAL, the whole export
                                        ' stops with False rather than leaving the element out.
                                        If lcRows.Count > 0 Then
                                            For Each lcDR In lcRows
                                                sNode4.InnerText = lcDR("DESCR")
                                                Exit For
                                            Next
                                        Else
                                            Return False
                                            '26-04-12
                                        End If

                                        If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                                        sNode4 = oDoc.CreateElement("KO_USER_DESC")
                                        If Not IsDBNull(drowinterface("user_descr")) Then sNode4.InnerText = drowinterface("user_descr")
                                        If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                                        ' NR_ID is always appended, empty when the column is null,
                                        ' whereas BUS_IN and BUS_OUT are dropped when empty.
                                        sNode4 = oDoc.CreateElement("NR_ID")
                                        If Not IsDBNull(drowinterface("NR_ID")) Then sNode4.InnerText = drowinterface("NR_ID")
                                        sNode3.AppendChild(sNode4)

                                        sNode4 = oDoc.CreateElement("BUS_IN")
                                        If Not IsDBNull(drowinterface("ID_BUS_IN")) Then sNode4.InnerText = drowinterface("ID_BUS_IN")
                                        If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                                        sNode4 = oDoc.CreateElement("BUS_OUT")
                                        If Not IsDBNull(drowinterface("ID_BUS_OUT")) Then sNode4.InnerText = drowinterface("ID_BUS_OUT")
                                        If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)


                                        '*************************************************************
                                        '** Legge tutte le configurazioni dell'interfaccia *****
                                        '*************************************************************
                                        iret = lcSqlConnector.GetConfbyID_RT_OBJECT(lcID_RT_OBJECT, MyDatasetBus)
                                        If iret = 0 Then
                                            Return False
                                        End If
                                        dtable = MyDatasetBus.Tables("GETCONFBYID_RT_OBJECT")


                                        'Configurazione
                                        '------------------------------------------
                                        If dtable.Rows.Count > 0 Then
                                            ' Keys are compared upper-cased, so "room" and "Room"
                                            ' are skipped just like "ROOM". TYPE_ROOM, ROOM and
                                            ' FLOOR produce nothing, and every other key becomes a
                                            ' CONF_INTERFACE entry.
                                            For Each drowConf As DataRow In dtable.Rows
                                                'Find chiave all'interno della tabella CONFIGURATION KEY COLLECTION_INTERFACE 1203A
                                                'tutti i miei KEY_CONF
                                                Select Case UCase(drowConf("KEY_CONF"))
                                                    Case "TYPE_ROOM"
                                                    Case "ROOM"
                                                    Case "FLOOR"
                                                    Case Else
                                                        'aggiunta aprile 2011
                                                        'al posto di Roomcod c'è una stringa vuota
                                                        stKeyValue = ""
                                                        If Not IsDBNull(drowConf("KEY_VALUE")) Then stKeyValue = drowConf("KEY_VALUE")
                                                        ' A null or empty KEY_VALUE becomes "0", so every
                                                        ' key that is not skipped is written. The KEY_VALUE
                                                        ' element below applies the same default, while
                                                        ' KEY_CONF keeps its original casing.
                                                        If stKeyValue = "" Then stKeyValue = "0"
                                                        If stKeyValue <> "" Then
                                                            'crea configurazione
                                                            sNode4 = oDoc.CreateElement("CONF_INTERFACE")
                                                            sNode3.AppendChild(sNode4)

                                                            sNode5 = oDoc.CreateElement("KEY_CONF")
                                                            If Not IsDBNull(drowConf("KEY_CONF")) Then sNode5.InnerText = drowConf("KEY_CONF")
                                                            sNode4.AppendChild(sNode5)

                                                            sNode5 = oDoc.CreateElement("KEY_VALUE")
                                                            If Not IsDBNull(drowConf("KEY_VALUE")) Then sNode5.InnerText = drowConf("KEY_VALUE")
                                                            If sNode5.InnerText = "" Then sNode5.InnerText = "0"
                                                            sNode4.AppendChild(sNode5)
                                                        End If
                                                End Select
                                            Next
                                        End If

                                        '*************************************************************
                                        '** Legge la config dell'interfaccia specifica (di default locazione) *****
                                        '*************************************************************
                                        'crea configurazione
                                        sNode4 = oDoc.CreateElement("CONF_INTERFACE")
                                        ' After the key-table entries, each interface in this pass
                                        ' gets one more CONF_INTERFACE whose KEY_CONF is ID_ROOM
                                        ' and whose value comes from the interface row. A null
                                        ' ID_ROOM is written as "0", so the KEY_VALUE child is
                                        ' always present.
                                        sNode3.AppendChild(sNode4)

                                        sNode5 = oDoc.CreateElement("KEY_CONF")
                                        sNode5.InnerText = "ID_ROOM"
                                        sNode4.AppendChild(sNode5)

                                        sNode5 = oDoc.CreateElement("KEY_VALUE")
                                        If Not IsDBNull(drowinterface("ID_ROOM")) Then sNode5.InnerText = drowinterface("ID_ROOM")
                                        If sNode5.InnerText = "" Then sNode5.InnerText = "0"
                                        If sNode5.InnerText <> "" Then sNode4.AppendChild(sNode5)


                                    Next
                                End If
                        End Select

                        ' Updated only after the bus has been written, so the next row is compared
                        ' against the last bus emitted.
                        ID_BUSSRC = ID_BUS
                    End If
                Next
            End If


            '*****************************************************************************
            '** Carica tutti i Bus (3 tipi RT Bus, 2 tipi RT Bus con label=Bus e RT Bus con label=GEN
            iret = lcSqlConnector.GetBus(WhichType, MyDatasetBus)
            ' The second pass runs for every export type and does not consult ID_BUSSRC, so it
            ' writes one BUS element per RT_BUS row.
            If iret = 0 Then Return False

            dtable = MyDatasetBus.Tables("RT_BUS")

            If dtable.Rows.Count > 0 Then

                'carica pagina
                'è come
                For Each drowBus As Object In dtable.Rows

                    ' Reached once per RT_BUS row, so BusFound becomes True only when the query
                    ' returned at least one bus; zero rows leave it unchanged.
                    BusFound = True
                    'CREA NODO BUS
                    sNode1 = oDoc.CreateElement("BUS")
                    oNode.AppendChild(sNode1)

                    'CREA NODO ID_BUS
                    ID_BUS = drowBus.item("ID_BUS")
                    ' drowBus is typed Object, so Item is resolved late-bound at run time. ID_BUS
                    ' is converted before any null check, so a null value raises an exception that
                    ' the Catch turns into False.
                    sNode2 = oDoc.CreateElement("ID_BUS")
                    If Not IsDBNull(drowBus.Item("ID_BUS")) Then sNode2.InnerText = drowBus.item("ID_BUS")
                    sNode1.AppendChild(sNode2)

                    'CREA NODO ID_BUS_TYPE 
                    sNode2 = oDoc.CreateElement("BUS_TYPE")
                    If Not IsDBNull(drowBus.Item("BUS_TYPE")) Then sNode2.InnerText = drowBus.item("BUS_TYPE")
                    ' Here BUS_TYPE and BUS_DESC are appended even when empty, whereas the first
                    ' pass drops an empty BUS_TYPE.
                    sNode1.AppendChild(sNode2)

                    'CREA NODO DESCRIPTION
                    sNode2 = oDoc.CreateElement("BUS_DESC")
                    If Not IsDBNull(drowBus.Item("DESCR")) Then sNode2.InnerText = drowBus.item("DESCR")
                    sNode1.AppendChild(sNode2)

                    'CREA NODO LEVEL
                    sNode2 = oDoc.CreateElement("BUS_LEVEL")
                    If Not IsDBNull(drowBus.Item("LEVEL")) Then sNode2.InnerText = drowBus.item("LEVEL")
                    If sNode2.InnerText <> "" Then sNode1.AppendChild(sNode2)


                    ' Fetches the interfaces of the bus whose ID_BUS was just read from the RT_BUS
                    ' row.
                    iret = lcSqlConnector.GetInterfacebyBus(ID_BUS, MyDatasetBus)
                    If iret = 0 Then Return False

                    Dim mydatatable As DataTable = MyDatasetBus.Tables("INTERFACEBYBUS")
                    If mydatatable.Rows.Count > 0 Then

                        'CREA NODO INTERFACCIA
                        sNode2 = oDoc.CreateElement("COLLECTION_INTERFACE")
                        sNode1.AppendChild(sNode2)

                        ' The shared description comes from the first interface row only.
                        ' GetInterFaceDescrbySystem is called with that row's ID_SYSTEM_IN and
                        ' ID_COLLECTION_IN, and the loop exits at once, so later rows never change
                        ' it.
                        sNode3 = oDoc.CreateElement("COLLECTIONS_INTERFACE_DESC")
                        For Each drow2 As DataRow In mydatatable.Rows
                            Dim mystring As String = ""
                            iret = lcSqlConnector.GetInterFaceDescrbySystem(drow2("ID_SYSTEM_IN"), drow2("ID_COLLECTION_IN"), mystring)
                            If iret = 0 Then Return False
                            sNode3.InnerText = mystring
                            Exit For
                        Next

                        sNode2.AppendChild(sNode3)
                        'Loop giro le interfacce
                        For Each drowinterface As DataRow In mydatatable.Rows

                            ' Unlike the first pass, each interface here is a separate INTERFACE
                            ' element inside the bus's single COLLECTION_INTERFACE, and its
                            ' CONF_INTERFACE entries go inside that INTERFACE.
                            sNode3 = oDoc.CreateElement("INTERFACE")
                            sNode2.AppendChild(sNode3)

                            sNode4 = oDoc.CreateElement("ID_OBJECT")
                            ' ID_OBJECT and KEY_OBJECT have no null check in this pass; a DBNull
                            ' makes the assignment throw, and the Catch returns False.
                            sNode4.InnerText = drowinterface("ID_RT_OBJECT")
                            sNode3.AppendChild(sNode4)

                            sNode4 = oDoc.CreateElement("KEY_OBJECT")
                            sNode4.InnerText = drowinterface("KEY_OBJECT")
                            sNode3.AppendChild(sNode4)

                            Dim iID_ITEM As Integer = 0
                            ' This device lookup is keyed by the interface row's input bus,
                            ' system, collection and object. iID_ITEM is passed by reference and
                            ' is written even if it is still 0.
                            iret = lcSqlConnector.GetID_RT_DEVICEbyID_SYSTEM(drowinterface("ID_BUS_IN"), drowinterface("ID_SYSTEM_IN"), drowinterface("ID_COLLECTION_IN"), drowinterface("ID_RT_OBJECT"), iID_ITEM)
                            If iret = 0 Then Return False

                            sNode4 = oDoc.CreateElement("ID_ITEM")
                            sNode4.InnerText = iID_ITEM
                            sNode3.AppendChild(sNode4)

                            sNode4 = oDoc.CreateElement("KO_DEFAULT_DESC")
                            ' 1010A
                            Dim lcIntVal_KO As Integer = CInt(Val(drowinterface("KEY_OBJECT")))
                            Dim lcRows = (From row As DataRow In lcDT_EN_KEY_OBJECT _
                             Where row.Field(Of Integer)("IDVAL") = lcIntVal_KO _
                                Select row)

                            If lcRows.Count > 0 Then
                                For Each lcDR In lcRows
                                    sNode4.InnerText = lcDR("DESCR")
                                    Exit For
                                Next
                            Else
                                Return False
                                '26-04-12
                            End If

                            If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                            sNode4 = oDoc.CreateElement("KO_USER_DESC")
                            If Not IsDBNull(drowinterface("USER_DESCR")) Then sNode4.InnerText = drowinterface("USER_DESCR")
                            If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                            ' NR_ID is always written empty in this pass.
                            sNode4 = oDoc.CreateElement("NR_ID")
                            sNode3.AppendChild(sNode4)

                            sNode4 = oDoc.CreateElement("BUS_IN")
                            If Not IsDBNull(drowinterface("ID_BUS_IN")) Then sNode4.InnerText = drowinterface("ID_BUS_IN")
                            If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                            sNode4 = oDoc.CreateElement("BUS_OUT")
                            If Not IsDBNull(drowinterface("ID_BUS_OUT")) Then sNode4.InnerText = drowinterface("ID_BUS_OUT")
                            If sNode4.InnerText <> "" Then sNode3.AppendChild(sNode4)

                            '*************************************************************
                            '** Legge tutte le configurazioni dell'interfaccia *****
                            '*************************************************************
                            iret = lcSqlConnector.GetConfbyID_RT_OBJECT(drowinterface("ID_RT_OBJECT"), MyDatasetBus)
                            ' Configuration rows are filtered and defaulted exactly as in the
                            ' first pass, but no ID_ROOM entry is added afterwards.
                            If iret = 0 Then Return False

                            dtable = MyDatasetBus.Tables("GETCONFBYID_RT_OBJECT")

                            'Configurazione
                            '------------------------------------------
                            If dtable.Rows.Count > 0 Then
                                For Each drowConf As DataRow In dtable.Rows
                                    '1203A
                                    Select Case UCase(drowConf("KEY_CONF"))
                                        Case "TYPE_ROOM"
                                        Case "ROOM"
                                        Case "FLOOR"
                                        Case Else
                                            'aggiunta aprile 2011
                                            'al posto di Roomcod c'è una stringa vuota
                                            stKeyValue = ""
                                            If Not IsDBNull(drowConf("KEY_VALUE")) Then stKeyValue = drowConf("KEY_VALUE")
                                            If stKeyValue = "" Then stKeyValue = "0"
                                            If stKeyValue <> "" Then
                                                'crea configurazione
                                                sNode4 = oDoc.CreateElement("CONF_INTERFACE")
                                                sNode3.AppendChild(sNode4)

                                                sNode5 = oDoc.CreateElement("KEY_CONF")
                                                If Not IsDBNull(drowConf("KEY_CONF")) Then sNode5.InnerText = drowConf("KEY_CONF")
                                                sNode4.AppendChild(sNode5)

                                                sNode5 = oDoc.CreateElement("KEY_VALUE")
                                                If Not IsDBNull(drowConf("KEY_VALUE")) Then sNode5.InnerText = drowConf("KEY_VALUE")
                                                If sNode5.InnerText = "" Then sNode5.InnerText = "0"
                                                sNode4.AppendChild(sNode5)
                                            End If
                                    End Select
                                Next
                            End If

                        Next
                    End If


                    'CREA NODO SISTEMA
                    iret = MAKEXML_SYSTEM(oDoc, sNode1, ID_BUS, WhichType)
                    ' MAKEXML_SYSTEM appends the bus's systems under this BUS element, after its
                    ' interfaces; a zero result stops the export.
                    If iret = 0 Then Return False

                Next
            End If

            ' Reached only when both passes finished without a failed query, a missing default
            ' description or an exception.
            Return True
            '
        Catch ex As Exception
            ' Any exception is logged with its full text under the method name and reported as
            ' False, and the elements already built remain under oNode.
            Call Ins2Log("MAKEXML_BUS", ex.ToString)
            Return False

        End Try
    End Function
#End Region


End Class
