' Builds the system branch of an export XML document by walking a database hierarchy.
' MAKEXML_SYSTEM reads the systems of a bus, MAKEXML_COLLECTION reads the collections of each
' system, MAKEXML_OBJECT reads the objects of each collection, and MAKEXML_CONFOBJECT reads the
' configuration rows of each object. Each method appends its elements under the node its caller
' passes in. Rows come from the shared lcSqlConnector, and default object descriptions come from
' the shared lcDT_EN_KEY_OBJECT table, which must be filled before the export starts. Any failure,
' whether returned or thrown, becomes False and travels back up, so the rest of the branch is
' abandoned.
#Region "Imports"

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports BtLogger.BTLogger
Imports System.Linq
Imports System.Xml
Imports CalraVia.Core

#End Region ' Imports

Partial Public Class ConnectorInterface

#Region "Declarations"


#End Region ' Declarations

#Region "Methods"

#Region "Members"

#Region "Test di connessione"
#End Region


#Region "XML"

    ' geerazione xml L3

    ''' <summary>
    ''' Genera il nodo dell'impianto
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <param name="oNode"></param>
    ''' <param name="ID_RT_BUS"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAKEXML_SYSTEM(ByRef oDoc As XmlDocument, ByRef oNode As XmlNode, ByVal ID_RT_BUS As Integer, ByVal WhichType As SqlConnector.enXMLType) As Boolean

        Dim iNode As XmlNode = Nothing
        Dim dsData As DataSet = Nothing

        Try

            ' The step reported depends only on WhichType. In the XML built here WhichType only
            ' changes which L2 or L3 progress step is passed to ExportMHZState together with
            ' lccTotStepExport.
            If WhichType = SqlConnector.enXMLType.XMLType_3 Then
                ExportMHZState(enStepExport.SystemL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.SystemL2, lccTotStepExport)
            End If

            Ins2Log("MAKEXML_SYSTEM", "========= Start procedure =========")

            ' Esito is an Integer, so the Boolean results of the nested MAKEXML calls convert to
            ' it: True becomes -1 and False becomes 0. That is why every check below compares with
            ' 0 rather than with True.
            Dim Esito As Integer

            ' acquisizione dati
            Esito = (lcSqlConnector.GetSystembyID_BUS(ID_RT_BUS, dsData))
            ' A zero result from the query counts as failure and stops the method before any node
            ' is added.
            If Esito = 0 Then
                Return False
            End If

            ' acquisizione tabella
            Dim dtTable As DataTable = dsData.Tables("RT_SYSTEM")

            ' costruzione xml
            If dtTable.Rows.Count > 0 Then

                ' iNode keeps the last node this method created and carries it across iterations.
                ' The AUTOM step after the Select relies on that.
                For Each iSystemRow As DataRow In dtTable.Rows

                    ' A null ID_SYSTEM or SYSTEM_TYPE fails the conversion here. The Catch then
                    ' logs the exception and the method returns False.
                    Dim ID_SYSTEM As Integer = iSystemRow("ID_SYSTEM")
                    Dim SYSTEM_TYPE As String = iSystemRow("SYSTEM_TYPE")

                    ' Matching is case-insensitive because the value is upper-cased only for the
                    ' comparison. The row's SYSTEM_TYPE itself is left as stored.
                    Select Case UCase(iSystemRow("SYSTEM_TYPE"))

                        ' AUX systems get one COLLECTION_AUX container whose AUX children are
                        ' built directly from the collection rows. MAKEXML_COLLECTION is never
                        ' called for them, so no SYSTEM or COLLECTION_OBJECTS node appears.
                        Case "AUX" 'un sistema AUX non ha l'elenco degli oggetti ma solo le collection (menù)

                            ' si estraggono le collection di tipo AUX
                            Esito = (lcSqlConnector.GetCollectionbySystem(ID_SYSTEM, dsData))
                            If Esito = 0 Then
                                Return False
                            End If

                            ' acquisizione tabella
                            Dim dtCollAUX As DataTable = dsData.Tables("RT_COLLECTION_OBJECTS")

                            ' When the AUX system has no collections, nothing is appended, not
                            ' even an empty COLLECTION_AUX.
                            If dtCollAUX.Rows.Count > 0 Then

                                iNode = oDoc.CreateElement("COLLECTION_AUX")
                                oNode.AppendChild(iNode)

                                Dim cnt As Integer = 0
                                For Each iDataRow As DataRow In dtCollAUX.Rows
                                    cnt += 1 'Scorro i sottomenù

                                    Dim iElement As XmlElement = oDoc.CreateElement("AUX")
                                    iNode.AppendChild(iElement)

                                    ' 1. id aux
                                    Dim iSubElement As XmlElement = oDoc.CreateElement("ID_AUX")
                                    ' ID_AUX is the row's position, not a database key. The first
                                    ' row gets 1 and the third gets 3, following the order the
                                    ' query returns them.
                                    iSubElement.InnerText = cnt
                                    iElement.AppendChild(iSubElement)

                                    ' 2. canale aux 
                                    iSubElement = oDoc.CreateElement("AUX_CHANNEL")
                                    If Not IsDBNull(iDataRow("KEY_VALUE_COLLECTION")) Then
                                        iSubElement.InnerText = iDataRow("KEY_VALUE_COLLECTION")
                                    End If

                                    ' A null or empty channel leaves the element out rather than
                                    ' writing it empty. AUX_DESC and AUX_SUBTYPE below follow the
                                    ' same rule.
                                    If iSubElement.InnerText <> "" Then
                                        iElement.AppendChild(iSubElement)
                                    End If

                                    ' 3. descrizione
                                    iSubElement = oDoc.CreateElement("AUX_DESC")
                                    If Not IsDBNull(iDataRow("DESCR")) Then
                                        iSubElement.InnerText = iDataRow("DESCR")
                                    End If

                                    If iSubElement.InnerText <> "" Then
                                        iElement.AppendChild(iSubElement)
                                    End If

                                    ' 4. sottotipo
                                    iSubElement = oDoc.CreateElement("AUX_SUBTYPE")
                                    If Not IsDBNull(iDataRow("ID_AUX_SUBTYPE")) Then
                                        iSubElement.InnerText = iDataRow("ID_AUX_SUBTYPE")
                                    End If

                                    If iSubElement.InnerText <> "" Then
                                        iElement.AppendChild(iSubElement)
                                    End If
                                Next

                            End If

                        ' GROUP_AUTOM systems add no node of their own here.
                        Case "GROUP_AUTOM"

                            ' non si esportano le collection del gruppo automazione, le collection saranno in GROUPS

                        Case Else

                            ' InStr is 1-based, so only types beginning with INTERF_ are skipped.
                            ' "INTERF_KNX" gives 1 and is skipped, while "X_INTERF_" gives 3 and
                            ' is exported.
                            If InStr(UCase(iSystemRow("SYSTEM_TYPE")), "INTERF_") <> 1 Then

                                ' 1. sistema

                                iNode = oDoc.CreateElement("SYSTEM")
                                oNode.AppendChild(iNode)

                                Dim iElement As XmlElement

                                ' - ID_SYSTEM
                                iElement = oDoc.CreateElement("ID_SYSTEM")
                                If Not IsDBNull(iSystemRow("ID_SYSTEM")) Then
                                    iElement.InnerText = iSystemRow("ID_SYSTEM")
                                End If
                                ' ID_SYSTEM and SYSTEM_DESC are appended even when empty, unlike
                                ' SYSTEM_TYPE, so every SYSTEM node carries both.
                                iNode.AppendChild(iElement)

                                ' - SYSTEM_TYPE
                                iElement = oDoc.CreateElement("SYSTEM_TYPE")
                                If Not IsDBNull(iSystemRow("SYSTEM_TYPE")) Then
                                    ' TERMO is renamed to S_TEMP_CTRL. Any other type gets an S_
                                    ' prefix in its stored case, so "light" becomes "S_light".
                                    If UCase(iSystemRow("SYSTEM_TYPE")) = "TERMO" Then
                                        iElement.InnerText = "S_TEMP_CTRL"
                                    Else
                                        iElement.InnerText = "S_" & iSystemRow("SYSTEM_TYPE")
                                    End If
                                End If

                                If iElement.InnerText <> "" Then
                                    iNode.AppendChild(iElement)
                                End If


                                ' - DESCR
                                iElement = oDoc.CreateElement("SYSTEM_DESC")
                                If Not IsDBNull(iSystemRow("DESCR")) Then
                                    iElement.InnerText = iSystemRow("DESCR")
                                End If
                                iNode.AppendChild(iElement)

                                ' 2. collezione
                                Esito = MAKEXML_COLLECTION(oDoc, iNode, ID_SYSTEM, WhichType)
                                If Esito = 0 Then
                                    Return False
                                End If

                            End If

                    End Select

                    ' For an AUTOM system, iNode is the SYSTEM node just built in Case Else, so
                    ' the automation groups become its children. The call passes the bus ID, not
                    ' the system ID.
                    If UCase(SYSTEM_TYPE) = "AUTOM" Then
                        If iNode IsNot Nothing Then
                            Esito = MAKEXML_GROUP_AUTOM(oDoc, iNode, ID_RT_BUS)
                            If Esito = 0 Then
                                Return False
                            End If
                        End If
                    End If


                Next

            End If

            ' A bus with no systems still counts as success and leaves oNode unchanged.
            Return True

        Catch ex As Exception

            ' Exceptions are logged and reported as False and are never rethrown, so callers only
            ' ever see the Boolean.
            Ins2Log("MAKEXML_SYSTEM", ex.ToString)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Genera il nodo delle collection
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <param name="oNode"></param>
    ''' <param name="ID_RT_SYSTEM"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAKEXML_COLLECTION(ByRef oDoc As XmlDocument, ByRef oNode As XmlNode, ByVal ID_RT_SYSTEM As Integer, ByVal WhichType As SqlConnector.enXMLType) As Boolean

        Dim iNode As XmlNode = Nothing
        Dim dsData As DataSet = Nothing

        Try

            ' This runs once per call, which means once for every exported system.
            If WhichType = SqlConnector.enXMLType.XMLType_3 Then
                ExportMHZState(enStepExport.CollectionL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.CollectionL2, lccTotStepExport)
            End If

            Ins2Log("MAKEXML_COLLECTION", "========= Start procedure =========")

            Dim Esito As Integer

            ' acquizione dati

            Esito = (lcSqlConnector.GetCollectionbySystem(ID_RT_SYSTEM, dsData))
            ' A zero query result is treated as failure, and the caller then abandons its own
            ' loop.
            If Esito = 0 Then
                Return False
            End If

            ' acquisizione tabella
            Dim dtTable As DataTable = dsData.Tables("RT_COLLECTION_OBJECTS")

            ' costruzione xml
            If dtTable.Rows.Count > 0 Then

                ' Each row becomes one COLLECTION_OBJECTS node under the SYSTEM node, in query
                ' order, with that collection's objects nested inside it.
                For Each iDataRow As DataRow In dtTable.Rows

                    ' creazione nodo
                    iNode = oDoc.CreateElement("COLLECTION_OBJECTS")
                    oNode.AppendChild(iNode)

                    ' sviluppo singola riga
                    Dim ID_COLLECTION_OBJECTS As Integer = iDataRow("ID_COLLECTION")

                    ' - ID_COLLECTION
                    Dim iElement As XmlElement = oDoc.CreateElement("ID_COLLECTION")
                    iElement.InnerText = ID_COLLECTION_OBJECTS
                    iNode.AppendChild(iElement)

                    ' - COLLECTION_TYPE
                    iElement = oDoc.CreateElement("COLLECTION_TYPE")
                    If Not IsDBNull(iDataRow("COLLECTION_TYPE")) Then
                        iElement.InnerText = iDataRow("COLLECTION_TYPE")
                    End If

                    ' COLLECTION_TYPE, KEY_CONF_COLLECTION, KEY_VALUE_COLLECTION and the
                    ' description are all optional: a null or empty value leaves the element out.
                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If

                    ' - KEY_CONF
                    iElement = oDoc.CreateElement("KEY_CONF_COLLECTION")
                    If Not IsDBNull(iDataRow("KEY_CONF_COLLECTION")) Then
                        iElement.InnerText = iDataRow("KEY_CONF_COLLECTION")
                    End If

                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If

                    ' - KEY_VALUE
                    iElement = oDoc.CreateElement("KEY_VALUE_COLLECTION")
                    If Not IsDBNull(iDataRow("KEY_VALUE_COLLECTION")) Then
                        iElement.InnerText = iDataRow("KEY_VALUE_COLLECTION")
                    End If

                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If

                    ' - DESC
                    iElement = oDoc.CreateElement("COLLECTION_OBJECTS_DESC")
                    If Not IsDBNull(iDataRow("DESCR")) Then iElement.InnerText = iDataRow("DESCR")

                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If


                    ' 3. costruzione oggetto
                    Esito = MAKEXML_OBJECT(oDoc, iNode, ID_COLLECTION_OBJECTS, WhichType)

                    If Esito = 0 Then
                        Return False
                    End If

                Next

            End If

            Return True

        Catch ex As Exception

            Ins2Log("MAKEXML_SYSTEM", ex.ToString)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Genera il nodo degli oggetti
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <param name="oNode"></param>
    ''' <param name="ID_RT_COLLECTION"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAKEXML_OBJECT(ByRef oDoc As XmlDocument, ByRef oNode As XmlNode, ByVal ID_RT_COLLECTION As Integer, ByVal WhichType As SqlConnector.enXMLType) As Boolean

        Dim iNode As XmlNode = Nothing
        Dim dsData As DataSet = Nothing

        Try

            ' This runs once per call, which means once for every exported collection.
            If WhichType = SqlConnector.enXMLType.XMLType_3 Then
                ExportMHZState(enStepExport.KeyObjectL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.KeyObjectL2, lccTotStepExport)
            End If

            Ins2Log("MAKEXML_OBJECT", "========= Start procedure =========")

            Dim Esito As Integer

            Esito = (lcSqlConnector.GetObjectbyCollection(ID_RT_COLLECTION, dsData))
            If Esito = 0 Then
                Return False
            End If

            Dim dtTable As DataTable = dsData.Tables("RT_OBJECT")

            If dtTable.Rows.Count > 0 Then

                ' Each row becomes one OBJECT node under the collection node, in query order.
                For Each iDataRow As DataRow In dtTable.Rows

                    Dim ID_RT_OBJECT As Integer
                    Dim ID_RT_DEVICE As Integer
                    ' KEY_OBJECT stays 0 when the column is null, and that 0 is what the
                    ' configuration builder receives.
                    Dim KEY_OBJECT As Integer
                    ' ID_ROOM is reset to 0 for every row, so a null room is exported as 0 in the
                    ' ID_ROOM configuration entry.
                    Dim ID_ROOM As Integer = 0

                    ' creazione nodo
                    iNode = oDoc.CreateElement("OBJECT")
                    oNode.AppendChild(iNode)

                    ' acquisizione ID
                    ID_RT_OBJECT = iDataRow("ID_RT_OBJECT")

                    ' - ID_OBJECT
                    Dim iElement As XmlElement = oDoc.CreateElement("ID_OBJECT")
                    iElement.InnerText = ID_RT_OBJECT
                    iNode.AppendChild(iElement)

                    ' - KEY_OBJECT
                    iElement = oDoc.CreateElement("KEY_OBJECT")

                    If Not IsDBNull(iDataRow("KEY_OBJECT")) Then
                        iElement.InnerText = iDataRow("KEY_OBJECT")
                        KEY_OBJECT = iDataRow("KEY_OBJECT")
                    End If

                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If

                    ' acquisizione ID_ITEM
                    Esito = (lcSqlConnector.GetID_RT_DEVICEbyID_RT_OBJECT(ID_RT_OBJECT, ID_RT_DEVICE))
                    If Esito = 0 Then
                        Return False
                    End If

                    ' - ID_RT_DEVICE
                    iElement = oDoc.CreateElement("ID_ITEM")
                    ' ID_ITEM is always written, taking whatever value ID_RT_DEVICE holds after
                    ' the lookup.
                    iElement.InnerText = ID_RT_DEVICE
                    iNode.AppendChild(iElement)

                    ' acquisizione della descrizione DI DEFAULT
                    iElement = oDoc.CreateElement("KO_DEFAULT_DESC")
                    Dim iDefaultDescValue As Integer = Val(iDataRow("KEY_OBJECT"))
                    ' The default description is taken from the shared in-memory
                    ' lcDT_EN_KEY_OBJECT table, matched on ID_EN, rather than from a new query.
                    ' Only the first matching row's DESCR is used.
                    Dim drs = From RW In lcDT_EN_KEY_OBJECT.AsEnumerable Where RW.Item("ID_EN") = iDefaultDescValue Select RW

                    If drs.Count > 0 Then
                        For Each iDataRw In drs
                            iElement.InnerText = iDataRw("DESCR")
                            Exit For
                        Next
                    Else
                        ' An object whose KEY_OBJECT has no entry in lcDT_EN_KEY_OBJECT fails the
                        ' whole export, and no log line is written for it.
                        Return False
                    End If

                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If


                    ' acquisizione della descrizione
                    iElement = oDoc.CreateElement("KO_USER_DESC")
                    If Not IsDBNull(iDataRow("USER_DESCR")) Then
                        iElement.InnerText = iDataRow("USER_DESCR")
                    End If

                    If iElement.InnerText <> "" Then
                        iNode.AppendChild(iElement)
                    End If


                    ' - NR_ID
                    iElement = oDoc.CreateElement("NR_ID")
                    If Not IsDBNull(iDataRow("NR_ID")) Then
                        iElement.InnerText = iDataRow("NR_ID")
                    End If
                    ' NR_ID is appended even when null, as an empty element, so every OBJECT node
                    ' has one.
                    iNode.AppendChild(iElement)

                    ' - ID_ROOM
                    If Not IsDBNull(iDataRow("ID_ROOM")) Then ID_ROOM = iDataRow("ID_ROOM")

                    ' The configuration entries are nested inside the OBJECT node after its own
                    ' fields. KEY_OBJECT and ID_ROOM are passed down for use there.
                    Esito = MAKEXML_CONFOBJECT(oDoc, iNode, ID_RT_OBJECT, KEY_OBJECT, ID_ROOM, WhichType)
                    If Esito = 0 Then
                        Return False
                    End If

                Next

            End If

            Return True

        Catch ex As Exception

            Ins2Log("MAKEXML_OBJECT", ex.ToString)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Genera il nodo delle configurazioni degli oggetti
    ''' </summary>
    ''' <param name="oDoc"></param>
    ''' <param name="oNode"></param>
    ''' <param name="ID_RT_OBJECT"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function MAKEXML_CONFOBJECT(ByRef oDoc As XmlDocument, ByRef oNode As XmlNode, ByVal ID_RT_OBJECT As Integer, ByVal KEY_OBJECT As Integer, ByVal ID_ROOM As Integer, ByVal WhichType As SqlConnector.enXMLType) As Boolean

        Dim iNode As XmlNode = Nothing
        Dim dsData As DataSet = Nothing

        Try

            Ins2Log("MAKEXML_CONFOBJECT", "========= Start procedure =========")

            ' This runs once per call, which means once for every exported object.
            If WhichType = SqlConnector.enXMLType.XMLType_3 Then
                ExportMHZState(enStepExport.KeyObjectConfL3, lccTotStepExport)
            Else
                ExportMHZState(enStepExport.KeyObjectConfL2, lccTotStepExport)
            End If

            Dim Esito As Integer

            ' acquizione dati

            Esito = (lcSqlConnector.GetConfbyID_RT_OBJECT(ID_RT_OBJECT, dsData))
            ' A zero query result is treated as failure and leaves the OBJECT node without any
            ' CONF_OBJECT children.
            If Esito = 0 Then
                Return False
            End If

            ' acquisizione tabella
            Dim dtTable As DataTable = dsData.Tables("GETCONFBYID_RT_OBJECT")

            Dim Key As String
            Dim KeyConf As String
            Dim KeyValue As String

            ' costruzione xml
            If dtTable.Rows.Count > 0 Then

                For Each iDataRow As DataRow In dtTable.Rows

                    ' TYPE_ROOM, ROOM and FLOOR rows produce nothing. The room is instead exported
                    ' once, through the ID_ROOM entry added after the loop.
                    Select Case UCase(iDataRow("KEY_CONF"))

                        Case "TYPE_ROOM"

                        Case "ROOM"

                        Case "FLOOR"

                        Case Else

                            Key = ""
                            KeyConf = ""
                            KeyValue = ""

                            ' creazione nodo

                            ' - KEY_VALUE
                            If Not IsDBNull(iDataRow("KEY_VALUE")) Then
                                Key = iDataRow("KEY_VALUE")
                            End If
                            ' Key normalises the value: a null or empty KEY_VALUE becomes "0".
                            If Key = "" Then
                                Key = "0"
                            End If

                            If Not IsDBNull(iDataRow("CONF_TYPE")) Then
                                ' With CONF_TYPE 3, a zero value (stored as "0", empty or null)
                                ' drops the row entirely; for other types it is exported as "0".
                                ' For example, CONF_TYPE 2 with a null KEY_VALUE yields a
                                ' KEY_VALUE of 0, while CONF_TYPE 3 with "0" yields no
                                ' CONF_OBJECT.
                                If iDataRow("CONF_TYPE") = 3 Then
                                    If Key = "0" Then
                                        Key = ""
                                    End If
                                End If
                            End If

                            ' Key is used only for this decision. The elements below are filled
                            ' from the row again.
                            If Key <> "" Then

                                iNode = oDoc.CreateElement("CONF_OBJECT")
                                oNode.AppendChild(iNode)

                                Dim iElement As XmlElement

                                ' - KEY_CONF
                                iElement = oDoc.CreateElement("KEY_CONF")
                                If Not IsDBNull(iDataRow("KEY_CONF")) Then
                                    iElement.InnerText = iDataRow("KEY_CONF")
                                    ' KeyConf holds the KEY_CONF text and KeyValue
                                    ' holds the KEY_VALUE text. They are passed to
                                    ' MAKEXML_KPAR_CONFOBJECT in this order.
                                    KeyConf = iDataRow("KEY_CONF")
                                End If

                                If iElement.InnerText <> "" Then
                                    iNode.AppendChild(iElement)
                                End If

                                iElement = oDoc.CreateElement("KEY_VALUE")
                                If Not IsDBNull(iDataRow("KEY_VALUE")) Then
                                    iElement.InnerText = iDataRow("KEY_VALUE")
                                    KeyValue = iDataRow("KEY_VALUE")
                                End If
                                ' The written KEY_VALUE falls back to "0" when the column is null
                                ' or empty. KeyValue still holds the raw text, so the nested
                                ' builder sees "" rather than "0".
                                If iElement.InnerText = "" Then
                                    iElement.InnerText = "0"
                                End If

                                If iElement.InnerText <> "" Then
                                    iNode.AppendChild(iElement)
                                End If

                                ' The nested entries go inside this CONF_OBJECT. A failure there
                                ' stops the remaining configuration rows.
                                Esito = MAKEXML_KPAR_CONFOBJECT(oDoc, iNode, ID_RT_OBJECT, KEY_OBJECT, KeyConf, KeyValue)
                                If Esito = 0 Then
                                    Return False
                                End If

                            End If

                    End Select

                Next

            End If

            Dim iElement1 As XmlElement

            ' costruzione xml
            ' - KEY_VALUE
            iNode = oDoc.CreateElement("CONF_OBJECT")
            oNode.AppendChild(iNode)

            iElement1 = oDoc.CreateElement("KEY_CONF")
            iElement1.InnerText = "ID_ROOM"
            iNode.AppendChild(iElement1)

            iElement1 = oDoc.CreateElement("KEY_VALUE")
            ' ID_ROOM is an Integer, so its text is never empty and the "0" fallback does not
            ' trigger. A null room already arrives here as 0.
            iElement1.InnerText = ID_ROOM
            If iElement1.InnerText = "" Then
                iElement1.InnerText = "0"
            End If

            If iElement1.InnerText <> "" Then
                iNode.AppendChild(iElement1)
            End If

            ' Success requires only that every kept row and its nested entries were built. Skipped
            ' rows do not count as failures.
            Return True

        Catch ex As Exception

            ' The exception is logged under this method's name and turned into False for
            ' MAKEXML_OBJECT.
            Ins2Log("MAKEXML_CONFOBJECT", ex.ToString)

            Return False

        End Try

    End Function

#End Region ' XML

#End Region ' Members

#End Region ' Methods

End Class
