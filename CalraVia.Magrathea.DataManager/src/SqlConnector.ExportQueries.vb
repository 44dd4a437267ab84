' Reads project configuration from SQLite: buses to systems, systems to collections, collections
' to objects, and objects to their configuration rows and devices, plus group lookups and one
' catalogue query. Each method builds its SELECT text, logs it through Ins2Log, enlists the
' command in the class's open transaction when lcTransactionInAction is set, fills a freshly named
' DataTable through a SQLiteDataAdapter, logs the row count and returns True. On an exception it
' logs the exception and returns False instead. Results come back through ByRef arguments, either
' a new DataSet holding that single table or a scalar copied from the rows, so True means the
' query ran, not that anything matched.
Imports System
Imports System.Data
Imports System.EventArgs
Imports System.Data.SqlClient

Imports CalraVia.Core

Imports System.Data.SQLite


Partial Public Class SqlConnector


#Region "GET"

    ''' <summary>
    ''' Looks up the DESCR of the collection identified by its system and collection ids. DESCRI is
    ''' written only when a row comes back, so on no match the caller's value is kept and the result
    ''' is still True. If several rows match, each overwrites the previous one and the last row read
    ''' wins. A NULL DESCR makes CStr throw, which ends in the Catch with False.
    ''' </summary>
    Public Function GetInterFaceDescrbySystem(ByVal ID_SYSTEM As Integer, ByVal ID_COLLECTION As Integer, ByRef DESCRI As String) As Boolean
        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetInterFaceDescrbySystem", "========= Start procedure =========")

            ' The integers are written into the text as decimal digits, e.g. ID_SYSTEM 4 and
            ' ID_COLLECTION 12 give "... WHERE  ID_SYSTEM=4  AND ID_COLLECTION=12 ".
            Dim lcSQLText As String = "SELECT * FROM RT_COLLECTION_OBJECTS WHERE  ID_SYSTEM=" & ID_SYSTEM & "  AND ID_COLLECTION=" & ID_COLLECTION & " "


            Ins2Log("GetInterFaceDescrbySystem", "SQL:" & lcSQLText)

            ' When the class has a transaction open, the command joins it so the read runs inside
            ' that transaction rather than beside it.
            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            Dim lcCurrentTable_RT_COLLECTION_OBJECTS As New DataTable
            lcCurrentTable_RT_COLLECTION_OBJECTS.TableName = "GETINTERFACEDESCRBYSYSTEM"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            ' Reads go through the project database connection; DbDataAdapter.Fill opens a closed
            ' connection for the call and returns it to its earlier state afterwards.
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            ' Fill returns the number of rows it added to the table, and that number is both
            ' tested below and logged.
            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_RT_COLLECTION_OBJECTS)

            ' With zero rows the loop is skipped entirely and DESCRI keeps its incoming value.
            If lcNRecord > 0 AndAlso lcCurrentTable_RT_COLLECTION_OBJECTS.Rows.Count > 0 Then
                For Each Obj As DataRow In lcCurrentTable_RT_COLLECTION_OBJECTS.Rows
                    DESCRI = CStr(Obj.Item("DESCR"))
                Next
            End If

            Ins2Log("GetInterFaceDescrbySystem", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            ' Any failure, including a cast of a NULL column, is logged with its full text and
            ' reported as False rather than rethrown.
            Ins2Log("GetInterFaceDescrbySystem", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the device linked to one object in RT_AS_KO_DEVICE, matching bus, system, collection
    ''' and object ids all together. ID_RT_DEVICE is set only if a row matches, so a caller that
    ''' needs to tell "not found" apart must preset it before the call. With several matches the
    ''' last row read wins. A NULL ID_RT_DEVICE makes CInt throw and the method returns False.
    ''' </summary>
    Public Function GetID_RT_DEVICEbyID_SYSTEM(ByVal ID_BUS As Integer, ByVal ID_SYSTEM As Integer, ByVal ID_COLLECTION As Integer, ByVal ID_RT_OBJECT As Integer, ByRef ID_RT_DEVICE As Integer) As Boolean
        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetID_RT_DEVICEbyID_SYSTEM", "========= Start procedure =========")

            ' ID_BUS 1, ID_SYSTEM 3, ID_COLLECTION 7 and ID_RT_OBJECT 40 give "WHERE ID_BUS = 1
            ' AND ID_SYSTEM=3 AND ID_COLLECTION=7 AND ID_RT_OBJECT=40".
            Dim lcSQLText As String = "SELECT * FROM RT_AS_KO_DEVICE WHERE ID_BUS = " & ID_BUS & " AND ID_SYSTEM=" & ID_SYSTEM & " AND ID_COLLECTION=" & ID_COLLECTION & " AND ID_RT_OBJECT=" & ID_RT_OBJECT

            Ins2Log("GetIT_RT_DEVICEbyID_SYSTEM", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            Dim lcCurrentTable_GETID_RT_DEVICEBYID_SYSTEM As New DataTable
            lcCurrentTable_GETID_RT_DEVICEBYID_SYSTEM.TableName = "GETID_RT_DEVICEBYID_SYSTEM"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_GETID_RT_DEVICEBYID_SYSTEM)

            ' No match leaves ID_RT_DEVICE untouched while the method still returns True.
            If lcNRecord > 0 AndAlso lcCurrentTable_GETID_RT_DEVICEBYID_SYSTEM.Rows.Count > 0 Then
                For Each Obj As DataRow In lcCurrentTable_GETID_RT_DEVICEBYID_SYSTEM.Rows
                    ID_RT_DEVICE = CInt(Obj.Item("ID_RT_DEVICE"))
                Next
            End If

            Ins2Log("GetID_RT_DEVICEbyID_SYSTEM", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetID_RT_DEVICEbyID_SYSTEM", ex.ToString)
            Return False
        End Try
    End Function

#End Region


    ''' <summary>
    ''' Returns in DS_out one table, GETCONFBYID_RT_OBJECT, with the configuration rows of one
    ''' object that have HIDDEN=0 and VISIBLE other than 1, ordered by PROGRESSIVE so callers get
    ''' them in sequence. Rows whose VISIBLE or HIDDEN is NULL are excluded as well, because a
    ''' comparison with NULL never passes in SQL.
    ''' </summary>
    Public Function GetConfbyID_RT_OBJECT(ByVal ID_RT_OBJECT As Integer, ByRef DS_out As DataSet) As Boolean
        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetConfbyID_RT_OBJECT", "========= Start procedure =========")

            Dim lcSQLText As String = "SELECT * FROM RT_OBJECT_CONF WHERE ID_RT_OBJECT=" & ID_RT_OBJECT & " AND " & _
                                      "HIDDEN=0 AND VISIBLE <>1 ORDER BY PROGRESSIVE"

            Ins2Log("GetConfbyID_RT_OBJECT", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            ' DS_out is replaced before the query runs, so if Fill throws the caller gets False
            ' together with an empty DataSet rather than the one it passed in.
            DS_out = New DataSet
            Dim lcCurrentTable_RT_CONF As New DataTable
            lcCurrentTable_RT_CONF.TableName = "GETCONFBYID_RT_OBJECT"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_RT_CONF)
            ' The table is added even when it is empty, so after a True return Tables(0) exists
            ' and callers must check its row count themselves.
            DS_out.Tables.Add(lcCurrentTable_RT_CONF)

            Ins2Log("GetConfbyID_RT_OBJECT", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetConfbyID_RT_OBJECT", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists every RT_SYSTEM row on one bus, ordered by ID_SYSTEM, in a table named RT_SYSTEM
    ''' inside a new DS_out. Its ID_SYSTEM values are the key that GetCollectionbySystem and
    ''' GetCollectionComplexbySystem take.
    ''' </summary>
    Public Function GetSystembyID_BUS(ByVal ID_RT_BUS As Integer, ByRef DS_out As DataSet) As Boolean

        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetSystembyID_BUS", "========= Start procedure =========")

            Dim lcSQLText As String = "SELECT * FROM RT_SYSTEM WHERE ID_BUS = " & ID_RT_BUS & " ORDER BY ID_SYSTEM"
            Ins2Log("GetSystembyID_BUS", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_RT_SYSTEM As New DataTable
            lcCurrentTable_RT_SYSTEM.TableName = "RT_SYSTEM"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_RT_SYSTEM)
            DS_out.Tables.Add(lcCurrentTable_RT_SYSTEM)

            Ins2Log("GetSystembyID_BUS", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetSystembyID_BUS", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns in table RT_COLLECTION_OBJECTS the collections of one system that have at least one
    ''' row in RT_OBJECT, with twelve chosen columns and one row per collection.
    ''' </summary>
    Public Function GetCollectionbySystem(ByVal ID_RT_SYSTEM As Integer, ByRef DS_out As DataSet) As Boolean

        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetCollectionbySystem", "========= Start procedure =========")

            Dim lcSQLText As String = "SELECT * FROM RT_COLLECTION_OBJECTS WHERE ID_SYSTEM=" & ID_RT_SYSTEM & "  ORDER BY ID_COLLECTION"
            ' The LEFT OUTER JOIN followed by the test that RT_OBJECT.id_collection is not NULL
            ' drops collections with no objects, so it behaves like an inner join. The GROUP BY
            ' over every selected column folds the one-row-per-object result back to one row per
            ' collection. Example: a collection with three objects yields one row, and one with
            ' none yields no row.
            lcSQLText = "SELECT        RT_COLLECTION_OBJECTS.id_collection, RT_COLLECTION_OBJECTS.collection_type, RT_COLLECTION_OBJECTS.key_conf_collection, " & _
                        "RT_COLLECTION_OBJECTS.key_value_collection, RT_COLLECTION_OBJECTS.descr, RT_COLLECTION_OBJECTS.id_system, " & _
                        "RT_COLLECTION_OBJECTS.progressive, RT_COLLECTION_OBJECTS.aux_action, RT_COLLECTION_OBJECTS.aux_present, " & _
                        "RT_COLLECTION_OBJECTS.num_obj, RT_COLLECTION_OBJECTS.visible, RT_COLLECTION_OBJECTS.id_aux_subtype " & _
                        "FROM            RT_COLLECTION_OBJECTS LEFT OUTER JOIN " & _
                        "RT_OBJECT ON RT_COLLECTION_OBJECTS.id_collection = RT_OBJECT.id_collection WHERE(Not (RT_OBJECT.id_collection Is NULL)) And (RT_COLLECTION_OBJECTS.id_system = " & ID_RT_SYSTEM & ")" & _
                        " GROUP BY RT_COLLECTION_OBJECTS.id_collection, RT_COLLECTION_OBJECTS.collection_type, RT_COLLECTION_OBJECTS.key_conf_collection, " & _
                        " RT_COLLECTION_OBJECTS.key_value_collection, RT_COLLECTION_OBJECTS.descr, RT_COLLECTION_OBJECTS.id_system, " & _
                        " RT_COLLECTION_OBJECTS.progressive, RT_COLLECTION_OBJECTS.aux_action, RT_COLLECTION_OBJECTS.aux_present, " & _
                        "RT_COLLECTION_OBJECTS.num_obj, " & _
                        " RT_COLLECTION_OBJECTS.visible, RT_COLLECTION_OBJECTS.id_aux_subtype"

            Ins2Log("GetCollectionbySystem", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_RT_COLLECTION_OBJECTS As New DataTable
            lcCurrentTable_RT_COLLECTION_OBJECTS.TableName = "RT_COLLECTION_OBJECTS"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_RT_COLLECTION_OBJECTS)
            DS_out.Tables.Add(lcCurrentTable_RT_COLLECTION_OBJECTS)

            Ins2Log("GetCollectionbySystem", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetCollectionbySystem", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Stricter form of GetCollectionbySystem. An INNER JOIN keeps only collections of the system
    ''' that have at least one object with ESISTENZA true and HIDDEN false. Only five columns come
    ''' back, one row per collection after GROUP BY, sorted by ID_COLLECTION.
    ''' </summary>
    Public Function GetCollectionComplexbySystem(ByVal ID_RT_SYSTEM As Integer, ByRef DS_out As DataSet) As Boolean

        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetCollectionComplexbySystem", "========= Start procedure =========")

            ' For ID_RT_SYSTEM 5 the filter reads "ID_SYSTEM = 5". A collection with two
            ' qualifying objects and one hidden one joins twice, and the GROUP BY reduces that to
            ' a single row.
            Dim lcSQLText As String = "SELECT" & _
                                      " RT_COLLECTION_OBJECTS.ID_COLLECTION," & _
                                      " RT_COLLECTION_OBJECTS.COLLECTION_TYPE," & _
                                      " RT_COLLECTION_OBJECTS.KEY_CONF_COLLECTION," & _
                                      " RT_COLLECTION_OBJECTS.KEY_VALUE_COLLECTION," & _
                                      " RT_COLLECTION_OBJECTS.DESCR" & _
                                      " FROM RT_COLLECTION_OBJECTS INNER JOIN RT_OBJECT ON " & _
                                      " (RT_COLLECTION_OBJECTS.ID_COLLECTION = RT_OBJECT.ID_COLLECTION)" & _
                                      " Where RT_COLLECTION_OBJECTS.ID_SYSTEM = " & ID_RT_SYSTEM & _
                                      " And RT_OBJECT.ESISTENZA = True AND RT_OBJECT.HIDDEN=FALSE  " & _
                                      " GROUP BY RT_COLLECTION_OBJECTS.ID_COLLECTION, RT_COLLECTION_OBJECTS.COLLECTION_TYPE, RT_COLLECTION_OBJECTS.KEY_CONF_COLLECTION, " & _
                                      " RT_COLLECTION_OBJECTS.KEY_VALUE_COLLECTION, RT_COLLECTION_OBJECTS.DESCR ORDER BY RT_COLLECTION_OBJECTS.ID_COLLECTION;"

            Ins2Log("GetCollectionComplexbySystem", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_RT_COLLECTION_OBJECTS As New DataTable
            ' Callers that look this table up by name must use RH_COLLECTION_OBJECTS exactly as
            ' written here.
            lcCurrentTable_RT_COLLECTION_OBJECTS.TableName = "RH_COLLECTION_OBJECTS"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_RT_COLLECTION_OBJECTS)
            DS_out.Tables.Add(lcCurrentTable_RT_COLLECTION_OBJECTS)

            Ins2Log("GetCollectionComplexbySystem", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetCollectionComplexbySystem", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns the objects of one collection whose ESISTENZA is non-zero and DISABLE is zero,
    ''' ordered by ID_RT_OBJECT, in table RT_OBJECT of a new DS_out. A NULL in either column fails
    ''' its test, so such objects are left out. The ID_RT_OBJECT values are the key taken by
    ''' GetConfbyID_RT_OBJECT and GetID_RT_DEVICEbyID_RT_OBJECT.
    ''' </summary>
    Public Function GetObjectbyCollection(ByVal ID_RT_COLLECTION As Integer, ByRef DS_out As DataSet) As Boolean

        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetObjectbyCollection", "========= Start procedure =========")

            Dim lcSQLText As String = "SELECT * FROM RT_OBJECT WHERE ID_COLLECTION=" & ID_RT_COLLECTION & " AND ESISTENZA<>0 AND DISABLE=0 ORDER BY ID_RT_OBJECT"

            Ins2Log("GetObjectbyCollection", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_RT_OBJECT As New DataTable
            lcCurrentTable_RT_OBJECT.TableName = "RT_OBJECT"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_RT_OBJECT)
            DS_out.Tables.Add(lcCurrentTable_RT_OBJECT)

            Ins2Log("GetObjectbyCollection", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetObjectbyCollection", ex.ToString)
            Return False
        End Try

    End Function

#Region "GET"
    ''' <summary>
    ''' Looser form of GetID_RT_DEVICEbyID_SYSTEM that matches on the object id alone, with the same
    ''' output rules. ID_RT_DEVICE is written only on a match, the last row wins if the object links
    ''' to several devices, and a NULL device id ends in False.
    ''' </summary>
    Public Function GetID_RT_DEVICEbyID_RT_OBJECT(ByVal ID_RT_OBJECT As Integer, ByRef ID_RT_DEVICE As Integer) As Boolean
        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetID_RT_DEVICEbyID_RT_OBJECT", "========= Start procedure =========")

            ' ID_RT_OBJECT 40 gives "SELECT * FROM RT_AS_KO_DEVICE WHERE ID_RT_OBJECT=40".
            Dim lcSQLText As String = "SELECT * FROM RT_AS_KO_DEVICE WHERE ID_RT_OBJECT=" & ID_RT_OBJECT

            Ins2Log("GetIT_RT_DEVICEbyID_SYSTEM", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            Dim lcCurrentTable_GETID_RT_DEVICEBYID_RT_OBJECT As New DataTable
            lcCurrentTable_GETID_RT_DEVICEBYID_RT_OBJECT.TableName = "GETID_RT_DEVICEBYID_RT_OBJECT"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_GETID_RT_DEVICEBYID_RT_OBJECT)

            If lcNRecord > 0 AndAlso lcCurrentTable_GETID_RT_DEVICEBYID_RT_OBJECT.Rows.Count > 0 Then
                For Each Obj As DataRow In lcCurrentTable_GETID_RT_DEVICEBYID_RT_OBJECT.Rows
                    ID_RT_DEVICE = CInt(Obj.Item("ID_RT_DEVICE"))
                Next
            End If

            Ins2Log("GetID_RT_DEVICEbyID_RT_OBJECT", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetID_RT_DEVICEbyID_RT_OBJECT", ex.ToString)
            Return False
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Queries the catalogue database rather than the project one. It starts from the catalogue
    ''' configuration KEY_CONF of KEY_OBJECT, finds the range entry whose Value equals KEY_VALUE,
    ''' and follows that entry's HIDDEN_LINK through AS_HIDDEN_KCONF to further configuration ids.
    ''' It then returns those configurations of the same KEY_OBJECT, ordered by PROGRESSIVE, in
    ''' table GETKEYPARBYKO_KCONF_KVALUE.
    ''' </summary>
    Public Function GetKeyParbyKO_KCOnf_KValue(ByVal KEY_OBJECT As Integer, KEY_CONF As String, KEY_VALUE As String, ByRef DS_out As DataSet) As Boolean
        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetKeyParbyKO_KCOnf_KValue", "========= Start procedure =========")

            ' AS_OBJECT_CONF appears twice: the plain name is the starting configuration and
            ' AS_OBJECT_CONF_1 is the target, and only the target's columns are selected. The last
            ' condition keeps only range entries whose HIDDEN_LINK is not NULL, since a non-NULL
            ' value already makes its first half true and a NULL makes the whole test fail.
            Dim lcSQLText As String = "SELECT AS_OBJECT_CONF_1.* FROM ((AS_OBJECT_CONF INNER JOIN EN_CONF_RANGE ON AS_OBJECT_CONF.ID_CONF = EN_CONF_RANGE.ID_CONF) " & _
                                      "INNER JOIN AS_HIDDEN_KCONF ON  EN_CONF_RANGE.HIDDEN_LINK = AS_HIDDEN_KCONF.HIDDEN_LINK) " & _
                                      "INNER JOIN AS_OBJECT_CONF AS AS_OBJECT_CONF_1 ON AS_HIDDEN_KCONF.ID_CONF =  AS_OBJECT_CONF_1.ID_CONF  " & _
                                      "Where AS_OBJECT_CONF.KEY_OBJECT = " & KEY_OBJECT & " And  AS_OBJECT_CONF_1.KEY_OBJECT = " & KEY_OBJECT & " " & _
                                      "AND AS_OBJECT_CONF.KEY_CONF = @KEY_CONF And  EN_CONF_RANGE.Value = @KEY_VALUE " & _
                                      "And  (Not (EN_CONF_RANGE.HIDDEN_LINK) Is Null Or (EN_CONF_RANGE.HIDDEN_LINK) <> 0) ORDER BY AS_OBJECT_CONF_1.PROGRESSIVE"
            Ins2Log("GetConfbyIR_RT_OBJECT", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_AS_CONF As New DataTable
            lcCurrentTable_AS_CONF.TableName = "GETKEYPARBYKO_KCONF_KVALUE"

            lcSQLiteCommand.CommandText = lcSQLText
            ' Both strings are bound as parameters rather than written into the text, and Nothing
            ' is turned into an empty string so AddWithValue gets a string value; the logged SQL
            ' therefore shows the placeholders, not the values.
            lcSQLiteCommand.Parameters.AddWithValue("@KEY_CONF", If(KEY_CONF, ""))
            lcSQLiteCommand.Parameters.AddWithValue("@KEY_VALUE", If(KEY_VALUE, ""))
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            ' This is the only method in the file whose adapter runs on
            ' lcSQLiteConnectionCatalogue; the AS_ and EN_ tables it queries are read through that
            ' connection.
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionCatalogue

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_AS_CONF)
            DS_out.Tables.Add(lcCurrentTable_AS_CONF)

            Ins2Log("GetKeyParbyKO_KCOnf_KValue", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetKeyParbyKO_KCOnf_KValue", ex.ToString)
            Return False
        End Try
    End Function

    Public Function GetConfbyID_RT_OBJECT_KEY_CONF(ByVal ID_RT_OBJECT As Integer, ByVal KEY_CONF As String, ByRef DS_out As DataSet) As Boolean
        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetConfbyID_RT_OBJECT_KEY_CONF", "========= Start procedure =========")

            Dim lcSQLText As String = "SELECT * FROM RT_OBJECT_CONF WHERE ID_RT_OBJECT=" & ID_RT_OBJECT & " AND KEY_CONF=@KEY_CONF"

            Ins2Log("GetConfbyID_RT_OBJECT_KEY_CONF", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_GETCONFBYID_RT_OBJECT_KEY_CONF As New DataTable
            lcCurrentTable_GETCONFBYID_RT_OBJECT_KEY_CONF.TableName = "GETCONFBYID_RT_OBJECT_KEY_CONF"

            lcSQLiteCommand.CommandText = lcSQLText
            ' A Nothing key is bound as an empty string rather than as a null parameter.
            lcSQLiteCommand.Parameters.AddWithValue("@KEY_CONF", If(KEY_CONF, ""))
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_GETCONFBYID_RT_OBJECT_KEY_CONF)
            DS_out.Tables.Add(lcCurrentTable_GETCONFBYID_RT_OBJECT_KEY_CONF)

            Ins2Log("GetConfbyID_RT_OBJECT_KEY_CONF", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetConfbyID_RT_OBJECT_KEY_CONF", ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the RT_GROUP rows of one bus ordered by GROUP_NUMBER, in table GETGROUPAUTOMBYID_BUS
    ''' of a new DS_out.
    ''' </summary>
    Public Function GetGroupAutombyID_BUS(ByVal ID_RT_BUS As Integer, ByRef DS_out As DataSet) As Boolean

        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetGroupAutombyID_BUS", "========= Start procedure =========")

            Dim lcSQLText As String = "SELECT * FROM RT_GROUP WHERE ID_BUS =" & ID_RT_BUS & " ORDER BY GROUP_NUMBER"
            Ins2Log("GetGroupAutombyID_BUS", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            DS_out = New DataSet
            Dim lcCurrentTable_GETGROUPAUTOMBYID_BUS As New DataTable
            lcCurrentTable_GETGROUPAUTOMBYID_BUS.TableName = "GETGROUPAUTOMBYID_BUS"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_GETGROUPAUTOMBYID_BUS)
            DS_out.Tables.Add(lcCurrentTable_GETGROUPAUTOMBYID_BUS)

            Ins2Log("GetGroupAutombyID_BUS", "Recordcount:" & lcNRecord)

            Return True

        Catch ex As Exception
            Ins2Log("GetGroupAutombyID_BUS", ex.ToString)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reports in IS_PRESENT whether any configuration row of CONF_TYPE 3 on the bus has KEY_VALUE
    ''' equal to ID_GROUP. It walks from RT_OBJECT_CONF to RT_OBJECT, then RT_COLLECTION_OBJECTS,
    ''' then RT_SYSTEM to reach the bus. Unlike the scalar lookups above, IS_PRESENT is set on every
    ''' successful run, to True or False. It stays unchanged only when an exception makes the method
    ''' return False.
    ''' </summary>
    Public Function GetGroupAutomPresentbyID_BUS_ID_GROUP(ByVal ID_RT_BUS As Integer, ByVal ID_GROUP As Integer, ByRef IS_PRESENT As Boolean) As Boolean

        Try
            Dim lcSQLiteCommand As New SQLiteCommand
            Dim lcSQLiteAdapter As New SQLiteDataAdapter
            Dim lcNRecord As Integer

            Ins2Log("GetGroupAutomPresentbyID_BUS_ID_GROUP", "========= Start procedure =========")

            ' For ID_RT_BUS 2 and ID_GROUP 5 the filter is CONF_TYPE=3, RT_SYSTEM.ID_BUS=2 and
            ' KEY_VALUE=5, so one such row in any object of any collection of any system on bus 2
            ' is enough.
            Dim lcSQLText As String = "SELECT RT_OBJECT_CONF.KEY_VALUE FROM " & _
                                      "RT_OBJECT INNER JOIN RT_OBJECT_CONF ON RT_OBJECT.id_rt_object = RT_OBJECT_CONF.id_rt_object " & _
                                      "INNER JOIN RT_COLLECTION_OBJECTS ON RT_OBJECT.id_collection = RT_COLLECTION_OBJECTS.id_collection " & _
                                      "INNER JOIN RT_SYSTEM ON RT_COLLECTION_OBJECTS.id_system = RT_SYSTEM.id_system " & _
                                      "WHERE RT_OBJECT_CONF.CONF_TYPE=3 AND RT_SYSTEM.ID_BUS=" & ID_RT_BUS & " AND ([RT_OBJECT_CONF].[KEY_VALUE])=" & ID_GROUP
            Ins2Log("GetGroupAutomPresentbyID_BUS_ID_GROUP", "SQL:" & lcSQLText)

            If lcTransactionInAction = True Then
                lcSQLiteCommand.Transaction = lcSQLiteTransaction
            End If

            Dim lcCurrentTable_GETGROUPAUTOMPRESENTBYID_BUS_ID_GROUP As New DataTable
            lcCurrentTable_GETGROUPAUTOMPRESENTBYID_BUS_ID_GROUP.TableName = "GETGROUPAUTOMPRESENTBYID_BUS_ID_GROUP"

            lcSQLiteCommand.CommandText = lcSQLText
            lcSQLiteAdapter.SelectCommand = lcSQLiteCommand
            lcSQLiteAdapter.SelectCommand.Connection = lcSQLiteConnectionPrj

            lcNRecord = lcSQLiteAdapter.Fill(lcCurrentTable_GETGROUPAUTOMPRESENTBYID_BUS_ID_GROUP)

            Ins2Log("GetGroupAutomPresentbyID_BUS_ID_GROUP", "Recordcount:" & lcNRecord)
            ' The rows themselves are not inspected: a count of one or more gives True, and zero
            ' gives False.
            If lcNRecord > 0 Then
                IS_PRESENT = True
            Else
                IS_PRESENT = False
            End If

            Return True

        Catch ex As Exception
            Ins2Log("GetGroupAutomPresentbyID_BUS_ID_GROUP", ex.ToString)
            Return False
        End Try

    End Function


End Class
