' Implements the part of ConnectorInterface that decides which hidden configurations of a device's
' key objects are shown, and finds a collection for a key object. Each public entry point returns
' its enum's busy value while lcBusy is set; otherwise it hands off to a worker that does no busy
' check. The hidden-configuration worker needs lcLibInit and both cached objects (installation and
' device) to be set. It works on a clone of the device. The collection search relies on
' lcCacheBTInstallation and on lcSqlConnector queries.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Xml.Serialization


Imports CalraVia.Magrathea.SqlConnector

Imports CalraVia.Core

Imports CalraVia.Core.Asynch

#Region "Library Specif Class"


#End Region


#Region "Mef Interface and CLass"
#End Region

Partial Public Class ConnectorInterface

    'Gestione Seriata

#Region "Private COnstant"


#End Region

#Region "Public Function"

    ''' <summary>
    ''' Fills BTDeviceOut only when not busy; in the busy case BTDeviceOut is not assigned.
    ''' </summary>
    Public Function EvaluateKeyObjectToHiddenConf(ByVal BTDeviceIn As CyneVex.BTDevice, ByRef BTDeviceOut As CyneVex.BTDevice) As enEvaluateKeyObjectToHiddenConf

        If lcBusy Then
            Return enEvaluateKeyObjectToHiddenConf.enBusy
        End If

        Return ACTEvaluateKeyObjectToHiddenConf(BTDeviceIn, BTDeviceOut)

    End Function

    ''' <summary>
    ''' Reports busy through enDeviceCompare; otherwise the result comes from ACTDeviceCompare.
    ''' </summary>
    Public Function DeviceCompare(ByVal BTDeviceIn As CyneVex.BTDevice, ByVal ID_RT_DEVICE As Integer) As enDeviceCompare

        If lcBusy Then
            Return enDeviceCompare.enBusy
        End If

        Return ACTDeviceCompare(BTDeviceIn, ID_RT_DEVICE)

    End Function

#End Region

#Region "Private Function"


    ''' <summary>
    ''' Valorizza l'ID_RT_Collection dell'oggetto KeyObject cercando la collection nel BusSystem al quale appartiene
    ''' </summary>
    ''' <param name="ID_RT_BUS">Id del bus</param>
    ''' <param name="myKeyObjectAlign">KeyObject da caricare</param>
    ''' <returns>False se non trovata la collection</returns>
    ''' <remarks></remarks>
    Private Function FindCollection4RTKeyObject(ByVal ID_RT_BUS As Integer, ByRef myKeyObjectAlign As CyneVex.KeyObject) As Boolean

        ' These stay 0 when no bus/system pair matches, and the zeros are still passed to the SQL
        ' query.
        Dim myIdBus As Integer
        Dim myIdSystem As Integer
        Dim myIdCollection As Integer
        Dim myNumKeyObject As Integer

        Try

            Dim myIdRtSystem As Integer = myKeyObjectAlign.ID_RT_System
            Dim myDataSet As DataSet

            'Identifico il Bus ed il System
            Dim myQueryBusSystem = From myQueryBus In lcCacheBTInstallation.GetBTBuss.AsEnumerable, myQuerySystem In myQueryBus.GetBTSystems Where myQueryBus.ID_RT_Bus = ID_RT_BUS And myQuerySystem.ID_RT_System = myIdRtSystem Select myQueryBus, myQuerySystem

            Dim myResult As Integer

            ' If several pairs match, the ids of the last pair in the enumeration are used.
            If myQueryBusSystem.Count > 0 Then
                For Each myItem In myQueryBusSystem
                    myIdBus = CType(myItem.myQueryBus, CyneVex.CatalogueBTBus).Id_Bus
                    myIdSystem = CInt(CType(myItem.myQuerySystem, CyneVex.CatalogueBTSystem).ID_System)
                Next
            End If

            Ins2Log("FindCollection4RTKeyObject", "Found ID_RT_SYSTEM:" & CStr(myKeyObjectAlign.ID_RT_System))

            myDataSet = New DataSet
            ' The key object's Name is converted to an integer, so a non-numeric name throws and
            ' the function returns False through the Catch.
            myResult = CInt(lcSqlConnector.GetCollection4KeyObject(CInt(CType(myKeyObjectAlign, CyneVex.ABaseKeyObject).Name), myIdBus, myIdSystem, myDataSet))

            ' Only a result of -1 goes on to scan the candidate collections; any other value
            ' returns False.
            If myResult = -1 Then

                Dim myRow As DataRow
                Dim myTable As DataTable = myDataSet.Tables("COLLECTION")

                Ins2Log("FindCollection4RTKeyObject", "Find ID_RT_Collection")

                For Each myRow In myTable.Rows

                    Dim myQtaMax As Integer
                    Dim myXmlKeyCollection As String
                    Dim myXmlKeyConf As String = ""
                    Dim myXmlKeyValue As String = ""

                    myXmlKeyCollection = ""
                    myQtaMax = -1

                    ' Null columns become empty strings so they can be logged and passed to the
                    ' count query.
                    If IsDBNull(myRow("xml_key_collection")) Then
                        myXmlKeyCollection = ""
                    Else
                        myXmlKeyCollection = CStr(myRow("xml_key_collection"))
                    End If

                    If IsDBNull(myRow("xml_key_conf")) Then
                        myXmlKeyConf = ""
                    Else
                        myXmlKeyConf = CStr(myRow("xml_key_conf"))
                    End If

                    If IsDBNull(myRow("xml_key_value")) Then
                        myXmlKeyValue = ""
                    Else
                        myXmlKeyValue = CStr(myRow("xml_key_value"))
                    End If

                    Ins2Log("FindCollection4RTKeyObject", String.Format("Try xml_key_collection:{0} xml_key_conf:{1} xml_key_value:{2}", myXmlKeyCollection, myXmlKeyConf, myXmlKeyValue))

                    ' A QTA_MAX of "N" leaves myQtaMax at -1, which means unlimited. Any other
                    ' text that is not numeric makes CInt throw and ends the search with False.
                    If myRow("QTA_MAX").ToString.ToUpper = "N" Then
                        'Nessun limite di quantità
                    Else
                        myQtaMax = CInt(myRow("QTA_MAX"))
                    End If

                    ' Fills myIdCollection and myNumKeyObject by reference for the current row.
                    myResult = CInt(lcSqlConnector.GetNumerKeyObject4Collection(CInt(CType(myKeyObjectAlign, CyneVex.ABaseKeyObject).Name), myKeyObjectAlign.ID_RT_System, myXmlKeyCollection, myXmlKeyConf, myXmlKeyValue, myIdCollection, myNumKeyObject))

                    ' A result of 0 returns True at once, without assigning ID_RT_Collection.
                    If myResult = 0 Then
                        Return True
                    End If

                    If myQtaMax >= 0 Then
                        ' This accepts the collection while the returned count is at most QTA_MAX.
                        ' Example: QTA_MAX 3 with count 3 gives 3 > 2, so it is accepted; with
                        ' count 4 it gives 3 > 3, so the next row is tried.
                        If myQtaMax > myNumKeyObject - 1 Then
                            myKeyObjectAlign.ID_RT_Collection = myIdCollection
                            Ins2Log("FindCollection4RTKeyObject", "Found ID_RT_Collection:" & CStr(myKeyObjectAlign.ID_RT_Collection))
                            Return True
                        End If
                    Else
                        ' Unlimited collections are taken as soon as they are reached, so row
                        ' order decides the choice.
                        myKeyObjectAlign.ID_RT_Collection = myIdCollection
                        Ins2Log("FindCollection4RTKeyObject", "Found ID_RT_Collection:" & CStr(myKeyObjectAlign.ID_RT_Collection))
                        Return True
                    End If

                Next

                ' All rows were full, or the table had no rows.
                Return False

            End If

            Return False

        Catch ex As Exception
            ' Any error, including a missing "COLLECTION" table or column, is logged and reported
            ' as not found.
            Ins2Log("FindCollection4RTKeyObject", ex.ToString)
            Return False
        End Try

    End Function


#End Region

#Region "Private Functions that lavorano senza controlli"
    ''' <summary>
    ''' Checks initialisation in order and returns the first failing state. Both missing caches
    ''' report the same enProjectNotinitialise value.
    ''' </summary>
    Private Function ACTEvaluateKeyObjectToHiddenConf(ByVal BTDeviceIn As CyneVex.BTDevice, ByRef BTDeviceOut As CyneVex.BTDevice) As enEvaluateKeyObjectToHiddenConf

        Ins2Log("EvaluateKeyObjectToHiddenConf", "========= Start procedure =========")
        Try

            If lcLibInit = False Then
                Ins2Log("EvaluateKeyObjectToHiddenConf", "Lib not Init")
                Return enEvaluateKeyObjectToHiddenConf.enLibNotInit
            End If

            If lcCacheBTInstallation Is Nothing Then
                Ins2Log("EvaluateKeyObjectToHiddenConf", "Project not Init")
                Return enEvaluateKeyObjectToHiddenConf.enProjectNotinitialise
            End If

            If lcCacheBtDevice Is Nothing Then
                Ins2Log("EvaluateKeyObjectToHiddenConf", "Project not Init")
                Return enEvaluateKeyObjectToHiddenConf.enProjectNotinitialise
            End If

            ' All visibility changes are made on the object CloneObject returns, which is assigned
            ' to BTDeviceOut before any key object is touched.
            BTDeviceOut = CloneObject(BTDeviceIn)
            ' Each key object is handled on its own: hidden links are matched only against confs
            ' of the same key object.
            For Each kEyObject As CyneVex.KeyObject In BTDeviceOut.GetKeyObjects

                'Setto tutte le conf come non visible
                For Each myBTKConf As CyneVex.BTKConf In CType(kEyObject, CyneVex.CatalogueKeyObject).GetBTKConfs
                    ' The reset must finish before the second pass. If it were done inside the
                    ' second loop, a conf shown by an earlier conf's link could be hidden again.
                    myBTKConf.Visible = False
                Next

                For Each myBTKConf As CyneVex.BTKConf In CType(kEyObject, CyneVex.CatalogueKeyObject).GetBTKConfs

                    Dim PBTConfValues As SafeObservableCollection(Of CyneVex.BTConfValue) = CType(myBTKConf, CyneVex.CatalogueBTKConf).GetBTConfValues

                    ' The conf's currently selected value picks which BTConfValue entries apply.
                    ' Duplicate entries with the same value all contribute their links.
                    Dim myConfValue As String = myBTKConf.ConfValue

                    ''Cerco un confValue  
                    Dim myTempBTConfValues = From itemBTConfValue In PBTConfValues.AsEnumerable Where itemBTConfValue.ConfValue = myConfValue Select itemBTConfValue

                    If myTempBTConfValues.Count > 0 Then 'Almeno n1 BTConvValue trovato
                        For Each myBtConfValue As CyneVex.BTConfValue In myTempBTConfValues

                            ' Each hidden link is an OID_KCONF. Every conf with that OID is made
                            ' visible, and a link with no match changes nothing.
                            For Each myHiddeLink As String In myBtConfValue.GetHiddenLinks

                                'Leggo gli hiddenConf per il KeyVal
                                Dim HBTConfValues = From itemKConf In CType(kEyObject, CyneVex.CatalogueKeyObject).GetBTKConfs Where itemKConf.OID_KCONF = myHiddeLink Select itemKConf


                                If HBTConfValues.Count > 0 Then

                                    For Each myHidden_KConfvalue As CyneVex.BTKConf In HBTConfValues

                                        myHidden_KConfvalue.Visible = True

                                    Next

                                End If

                            Next


                        Next

                    End If
                Next

            Next


            ' After this, a conf is visible only if some conf's selected value links to it.
            ' Visibility is never set back to False after the reset.
            Return enEvaluateKeyObjectToHiddenConf.enNoError

        Catch ex As Exception
            ' BTDeviceOut may already hold a partly processed clone when this error result is
            ' returned.
            Ins2Log("EvaluateKeyObjectToHiddenConf", ex.ToString)
            Return enEvaluateKeyObjectToHiddenConf.enGenericError

        End Try

    End Function

#End Region


End Class
