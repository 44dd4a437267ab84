' Keeps the database and the in-memory installation cache in step when a bus, system or collection
' is renamed, a bus interface address changes, or a system is added. Each method first writes
' through lcSqlConnector. It changes the objects returned by lcCacheBTInstallation.GetBTBuss only
' after the connector reports RecordModified or NewValidRecord, so a rejected write leaves the
' cache untouched. Adding a system also reads its template row from lcDT_EN_SYSTEM, inserts the
' system's collections, reloads them with ListCollection and attaches a new BTSystem to the
' matching bus. Each method logs its steps through Ins2Log and turns any exception into a logged
' False.
Imports CyneVex
Imports System.Linq
Imports CalraVia.Core.Asynch
Imports System

Partial Public Class ConnectorInterface

#Region " Variables "

#End Region

#Region " Update methods "

    ''' <summary>
    ''' Renames a bus in the database and then in every cached bus with the same ID_RT_Bus. Returns
    ''' True whenever the database reports the record as modified, even if the cache has no such
    ''' bus.
    ''' </summary>
    Private Function ACTUpdateBusAction(ByVal ID_RT_BUS As Integer, ByVal User_Descr As String) As Boolean

        Ins2Log("ACTUpdateBus", "========= Start procedure =========")

        Try

            ' Only RecordModified counts as success. Any other result from UpdateBus returns False
            ' without touching the cache.
            If lcSqlConnector.UpdateBus(ID_RT_BUS, User_Descr) = SqlConnector.enResultSetNewBus.RecordModified Then

                'Aggiorno la cache
                Dim lcBTBuss = lcCacheBTInstallation.GetBTBuss
                ' The query is deferred, so Count runs it once and the For Each below runs it
                ' again over the same cached list.
                Dim lcResultBTBus = From lcBus In lcBTBuss
                                    Where lcBus.ID_RT_Bus = ID_RT_BUS
                                    Select lcBus

                ' A missing bus is only logged. The database row has already changed, so the
                ' method still returns True.
                If lcResultBTBus.Count = 0 Then

                    Ins2Log("ACTUpdateBus", "ID_BUS not found")
                    Return True

                Else

                    ' Every cached bus carrying this ID gets the new description, not only the
                    ' first one.
                    For Each lcBus In lcResultBTBus
                        lcBus.Desc = User_Descr
                    Next

                End If

                Ins2Log("ACTUpdateBus", "Procedure Ok")

                Return True

            Else

                Return False

            End If

        Catch ex As Exception

            ' Any exception, including one thrown while walking the cache after a successful
            ' database update, is logged and reported as False.
            Ins2Log("ACTUpdateBus", ex.ToString)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Same flow as ACTUpdateBusAction, but it writes Interface_Address to the database and then to
    ''' each matching cached bus.
    ''' </summary>
    Private Function ACTUpdateBusInterfaceAddressAction(ByVal ID_RT_BUS As Integer, ByVal InterfaceAddress As String) As Boolean

        Ins2Log("ACTUpdateBusInterfaceAddress", "========= Start procedure =========")

        Try

            ' A result other than RecordModified returns False and leaves the cached
            ' Interface_Address unchanged.
            If lcSqlConnector.UpdateBusInterface_Address(ID_RT_BUS, InterfaceAddress) = SqlConnector.enResultSetNewBus.RecordModified Then

                'Aggiorno la cache
                Dim lcBTBuss = lcCacheBTInstallation.GetBTBuss
                Dim lcResultBTBus = From lcBus In lcBTBuss
                                    Where lcBus.ID_RT_Bus = ID_RT_BUS
                                    Select lcBus

                If lcResultBTBus.Count = 0 Then

                    Ins2Log("ACTUpdateBusInterfaceAddress", "ID_BUS not found")
                    ' As with the description update, success here reflects the database write
                    ' alone.
                    Return True

                Else

                    For Each lcBus In lcResultBTBus
                        lcBus.Interface_Address = InterfaceAddress
                    Next

                End If

                Ins2Log("ACTUpdateBusInterfaceAddress", "Procedure Ok")

                Return True

            Else

                Return False

            End If

        Catch ex As Exception

            Ins2Log("ACTUpdateBusInterfaceAddress", ex.ToString)

            Return False

        End Try

    End Function


    ''' <summary>
    ''' Creates a system under a bus from the template row whose XML_Key_ID_SYSTEM matches
    ''' ID_SYSTEM. It then inserts and reloads the system's collections and adds the result to the
    ''' cached bus. ID_RT_SYSTEM is handed to SetNewSystem and afterwards used as the new system's
    ''' key. Because it is ByRef, the caller sees the value it holds at the end.
    ''' </summary>
    Private Function ACTSetNewSystem(ByVal ID_RT_BUS As Integer, ByVal ID_SYSTEM As Integer, ByVal User_Descr As String, ByRef ID_RT_SYSTEM As Integer) As Boolean

        Ins2Log("ACTSetNewSystem", "========= Start procedure =========")

        Try

            Dim flagResetControlchanges As Boolean = False

            ' The String field is compared with the Integer ID_SYSTEM, so the match depends on
            ' VB's implicit conversion between the two types.
            Dim lcResults = From lcRow In lcDT_EN_SYSTEM.AsEnumerable()
                            Where lcRow.Field(Of String)("XML_Key_ID_SYSTEM") = ID_SYSTEM
                            Select lcRow

            ' With no template row the method stops before any database write.
            If lcResults.Count = 0 Then
                Return False
            Else

                Dim Name As String = ""
                Dim XML_Key_System As String = ""
                Dim Sys_ModObj As Integer
                ' Only the first matching row is read. An empty User_Descr is replaced by that
                ' row's DESCR, and the replacement is used both in the database and in the cache.
                For Each lcRow In lcResults
                    Name = lcRow("Name")
                    XML_Key_System = lcRow("XML_Key_System")
                    Sys_ModObj = lcRow("Sys_ModObj")
                    If User_Descr = "" Then
                        User_Descr = lcRow("DESCR")
                    End If

                    Exit For
                Next

                Dim lcProgressive As Integer

                'inserisco il sistema
                Ins2Log("ACTSetNewSystem", "Insert system")
                ' lcProgressive is passed uninitialised. Whatever value it holds afterwards
                ' becomes the cached system's Progressive.
                Dim enResult As SqlConnector.enResultSetNewBus = lcSqlConnector.SetNewSystem(ID_RT_BUS, XML_Key_System, User_Descr, ID_RT_SYSTEM, lcProgressive)
                If enResult = SqlConnector.enResultSetNewBus.NewValidRecord Then

                    'inserisco le collection
                    Ins2Log("ACTSetNewSystem", "Insert collection")
                    Dim lcCollectionlSystem As New SafeObservableCollection(Of BTGroup)
                    ' Collections are created for the new ID_RT_SYSTEM from the ID_SYSTEM
                    ' template. The same call fills lcCollectionlSystem, which later supplies the
                    ' BTGroups.
                    Dim enResultCollectionSystem As SqlConnector.enResultCollection4System = lcSqlConnector.InsertCollection4System(ID_SYSTEM, ID_RT_SYSTEM, lcCollectionlSystem)
                    ' This returns False even though SetNewSystem has already reported a new
                    ' record. Nothing in this method reverses that insert.
                    If enResultCollectionSystem <> SqlConnector.enResultCollection4System.EndProcessOk Then
                        Return False
                    End If



                    'Aggiorno la cache
                    Dim lcBTBuss = lcCacheBTInstallation.GetBTBuss
                    Dim lcResultBTBus = From lcBus In lcBTBuss
                                        Select lcBus

                    ' An empty cache is only logged, and the database-side work counts as success.
                    If lcResultBTBus.Count = 0 Then

                        Ins2Log("ACTSetNewSystem", "ID_BUS not found")
                        Return True

                    Else

                        Dim lcBTSystem As BTSystem

                        For Each lcBus In lcResultBTBus

                            ' Only the bus whose ID_RT_Bus matches receives the new system. If
                            ' none matches, the loop ends without a cache change and True is still
                            ' returned.
                            If lcBus.ID_RT_Bus = ID_RT_BUS Then

                                lcBTSystem = New BTSystem
                                ' BTGroups is set to the result of CloneObject on the filled
                                ' collection, not to the collection object itself.
                                lcBTSystem.BTGroups = CType(CloneObject(lcCollectionlSystem), SafeObservableCollection(Of BTGroup))

                                lcBTSystem.Desc = User_Descr
                                lcBTSystem.ID_RT_System = ID_RT_SYSTEM
                                lcBTSystem.ID_System = ID_SYSTEM
                                lcBTSystem.ModObj = Sys_ModObj
                                lcBTSystem.Name = Name
                                lcBTSystem.Type = XML_Key_System
                                lcBTSystem.Progressive = lcProgressive

                                Dim lcDT_Collections As DataSet = Nothing
                                ' The collections are read back from the database by the new
                                ' system key so the cached objects carry the stored ids and keys.
                                Dim enResultList As SqlConnector.enResultListCollection = lcSqlConnector.ListCollection(ID_RT_SYSTEM, lcDT_Collections)
                                If enResultList <> SqlConnector.enResultListCollection.EndProcessOk Then
                                    Return False
                                End If

                                Dim lcDTInternalCollection As DataTable
                                For Each lcDTInternalCollection In lcDT_Collections.Tables
                                    Dim tblName As String
                                    tblName = lcDTInternalCollection.TableName
                                    ' Only tables named COLLECTION_OBJECTS become BTCollection
                                    ' objects. Any other table in the DataSet is ignored.
                                    Select Case tblName
                                        Case "COLLECTION_OBJECTS"

                                            If lcDTInternalCollection.Rows.Count > 0 Then

                                                For Each lcDTRowCollections As DataRow In lcDTInternalCollection.Rows

                                                    Dim lcBTCollection As New BTCollection
                                                    ' Columns holding DBNull leave the matching property
                                                    ' at its default. The descr column fills both Desc
                                                    ' and Name.
                                                    If Not IsDBNull(lcDTRowCollections.Item("descr")) Then
                                                        lcBTCollection.Desc = lcDTRowCollections.Item("descr")
                                                    End If
                                                    If Not IsDBNull(lcDTRowCollections.Item("id_collection")) Then
                                                        lcBTCollection.ID_RT_Collection = lcDTRowCollections.Item("id_collection")
                                                    End If
                                                    If Not IsDBNull(lcDTRowCollections.Item("descr")) Then
                                                        lcBTCollection.Name = lcDTRowCollections.Item("descr")
                                                    End If
                                                    If Not IsDBNull(lcDTRowCollections.Item("collection_type")) Then
                                                        lcBTCollection.Collection_type = lcDTRowCollections.Item("collection_type")
                                                    End If
                                                    If Not (IsDBNull(lcDTRowCollections.Item("key_conf_collection"))) Then
                                                        lcBTCollection.key_conf_collection = lcDTRowCollections.Item("key_conf_collection")
                                                    End If
                                                    If Not (IsDBNull(lcDTRowCollections.Item("key_value_collection"))) Then
                                                        lcBTCollection.key_value_collection = lcDTRowCollections.Item("key_value_collection")
                                                    End If
                                                    lcBTSystem.AddBTCollections(lcBTCollection)
                                                Next

                                            End If

                                    End Select

                                Next

                                ' The system is attached to the bus only after all its collections
                                ' are added. Exit For then ends the bus search.
                                lcBus.AddBTSystems(lcBTSystem)

                                Exit For

                            End If

                        Next

                    End If

                    Ins2Log("ACTSetNewSystem", "Procedure Ok")

                    Return True

                Else

                    Return False

                End If

            End If

        Catch ex As Exception

            ' Failures in any step, including the lookup, inserts or reload, are logged and
            ' returned as False.
            Ins2Log("ACTSetNewSystem", ex.ToString)

            Return False

        End Try

    End Function

#End Region

#Region " Delete methods "

    ''' <summary>
    ''' Renames a system in the database and then on the first cached system with that ID_RT_System.
    ''' Buses are searched in cache order.
    ''' </summary>
    Private Function ACTUpdateSystemAction(ByVal ID_RT_SYSTEM As Integer, ByVal User_Descr As String) As Boolean

        Ins2Log("ACTUpdateSystem", "========= Start procedure =========")

        Try

            Dim flagResetControlchanges As Boolean = False

            Dim enResult As SqlConnector.enResultSetNewBus = lcSqlConnector.UpdateSystem(ID_RT_SYSTEM, User_Descr)

            ' Only RecordModified leads to a cache update. Any other result returns False.
            If enResult = SqlConnector.enResultSetNewBus.RecordModified Then

                Dim lcBTBuss = lcCacheBTInstallation.GetBTBuss
                Dim lcResultBTBus = From lcBus In lcBTBuss
                                    Select lcBus

                If lcResultBTBus.Count = 0 Then

                    Ins2Log("ACTUpdateSystem", "ID_BUS not found")
                    Return True

                Else

                    ' Every bus is scanned because only the system ID is known. The flag set on
                    ' the first match ends both loops, so at most one cached system is renamed.
                    For Each lcBus In lcResultBTBus

                        Dim lcBTSystems = lcBus.GetBTSystems
                        Dim lcResultBTSystem = From lcSystem In lcBTSystems
                                               Where lcSystem.ID_RT_System = ID_RT_SYSTEM
                                               Select lcSystem

                        For Each lcSystem In lcResultBTSystem
                            lcSystem.Desc = User_Descr
                            flagResetControlchanges = True
                            Exit For
                        Next

                        If flagResetControlchanges Then
                            Exit For
                        End If

                    Next
                End If

                ' Reaching this point returns True whether or not a cached system was found.
                Ins2Log("ACTUpdateSystem", "Procedure Ok")

                Return True

            Else

                Return False

            End If

        Catch ex As Exception

            Ins2Log("ACTUpdateSystem", ex.ToString)

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Renames a collection in the database and then on the first cached collection with that
    ''' ID_RT_Collection, found by walking buses, then systems, then collections.
    ''' </summary>
    Private Function ACTUpdateCollectionAction(ByVal ID_RT_COLLECTION As Integer, ByVal User_Descr As String) As Boolean

        Ins2Log("ACTUpdateCollection", "========= Start procedure =========")

        Try

            Dim flagResetControlchanges As Boolean = False

            Dim enResult As SqlConnector.enResultSetNewBus = lcSqlConnector.UpdateCollection(ID_RT_COLLECTION, User_Descr)

            ' A database result other than RecordModified returns False before the cache is
            ' searched.
            If enResult = SqlConnector.enResultSetNewBus.RecordModified Then

                Dim lcBTBuss = lcCacheBTInstallation.GetBTBuss
                Dim lcResultBTBus = From lcBus In lcBTBuss
                                    Select lcBus

                If lcResultBTBus.Count = 0 Then

                    Ins2Log("ACTUpdateCollection", "ID_BUS not found")
                    Return True

                Else


                    ' The shared flag is checked after the collection loop and again after the
                    ' system loop. This unwinds all three levels once the first match is renamed.
                    For Each lcBus In lcResultBTBus

                        Dim lcBTSystems = lcBus.GetBTSystems

                        For Each lcSystem In lcBTSystems

                            Dim lcBTCollections = lcSystem.GetBTCollections
                            Dim lcResultBTCollection = From lcCollection In lcBTCollections
                                                       Where lcCollection.ID_RT_Collection = ID_RT_COLLECTION
                                                       Select lcCollection

                            For Each lcCollection In lcResultBTCollection
                                lcCollection.Desc = User_Descr
                                flagResetControlchanges = True
                                Exit For
                            Next

                            If flagResetControlchanges Then
                                Exit For
                            End If

                        Next

                        If flagResetControlchanges Then
                            Exit For
                        End If

                    Next

                End If

                ' As with the system update, True is returned even when no cached collection
                ' matched.
                Ins2Log("ACTUpdateCollection", "Procedure Ok")

                Return True

            Else

                Return False

            End If

        Catch ex As Exception

            ' Exceptions from the database call or the cache walk are logged and reported as
            ' False.
            Ins2Log("ACTUpdateCollection", ex.ToString)

            Return False

        End Try

    End Function

#End Region


End Class
