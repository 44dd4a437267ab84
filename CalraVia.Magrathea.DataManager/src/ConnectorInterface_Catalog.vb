' Loads one catalogue device for the lookup values in a string dictionary. A single SQL call
' returns a set of named tables, and each table is mapped onto a CatalogueBTDevice: general data,
' mod objects, systems, config modes, BT configurations with their values, and default and virgin
' key objects. Two values from the device table, the main system id and the slot count, are kept
' in locals and used by later tables, so the order of tables in the dataset matters. Default key
' objects are picked slot by slot from single-slot candidates. The load succeeds only if the
' number of defaults matches the device's slot count, and every failure is reported through
' Ins2Log and a False result.
Imports CyneVex
Imports System.Data.DataTableExtensions

Partial Public Class ConnectorInterface

    ''' <summary>
    ''' Procedure per estrarre tutto quello che è necessario visualizzare/conoscere ad una determinata data di catalogo
    ''' </summary>
    ''' <param name="Device">Contiene la lista dei Mod Obj Primary , Secondary , SystemOthers </param>
    Private Function ActionRetriveCatalogDevice(ByVal DictionaryIn As Dictionary(Of String, String), ByRef Device As CatalogueBTDevice) As Boolean
        ' Counts the slots still to be filled by default key objects. It is set from the device
        ' row and counted down in the KEYOBJECT case, and it starts at 0, so if no device row sets
        ' it the KEYOBJECT case adds nothing.
        Dim KeyObjectsSlots As Integer

        Try

            Ins2Log("ActionRetriveCatalogDevice", "Start")

            Dim ds As DataSet = Nothing
            Dim ID_SYSTEM_MAIN As Integer = 0
            ' The result code picks one of three outcomes: Ok builds the device, while NoData and
            ' any other value only log and return False.
            Dim resultGetCatalogueDeviceGeneralData As SqlConnector.enResultGetCatalogueDeviceGeneralData = lcSqlConnector.GetCatalogueDeviceGeneralData(DictionaryIn, ds)

            If resultGetCatalogueDeviceGeneralData = SqlConnector.enResultGetCatalogueDeviceGeneralData.Ok Then
                'Carichiamo il device dal catalogo 
                Device = New CatalogueBTDevice

                ' Tables are handled in dataset order. CATALOGUEBTDEVICE must come before MODOBJ
                ' and KEYOBJECT, because they read ID_SYSTEM_MAIN and KeyObjectsSlots set
                ' here.
                For Each tb As DataTable In ds.Tables
                    Select Case tb.TableName
                        Case "CATALOGUEBTDEVICE"
                            If tb.Rows.Count > 0 Then

                                ' Only the first row is read, and any further rows in the device
                                ' table are ignored. Each column is copied only when not null, so
                                ' otherwise the matching property keeps its default.
                                If Not IsDBNull(tb.Rows(0)("Brand_Name")) Then
                                    Device.Brand = CType(tb.Rows(0)("Brand_Name"), String)
                                End If
                                If Not IsDBNull(tb.Rows(0)("Code")) Then
                                    Device.Code = CType(tb.Rows(0)("Code"), String)
                                End If
                                If Not IsDBNull(tb.Rows(0)("descr")) Then
                                    Device.Desc = CType(tb.Rows(0)("descr"), String)
                                End If
                                If Not IsDBNull(tb.Rows(0)("Id_device")) Then
                                    Device.ID_Device = CInt(tb.Rows(0)("Id_device"))
                                End If
                                If Not IsDBNull(tb.Rows(0)("line_name")) Then
                                    Device.Line = CType(tb.Rows(0)("line_name"), String)
                                End If
                                If Not IsDBNull(tb.Rows(0)("name")) Then
                                    Device.Name = CType(tb.Rows(0)("name"), String)
                                End If
                                If Not IsDBNull(tb.Rows(0)("ID_FAMILY")) Then
                                    Device.Device_Family = CType(tb.Rows(0)("ID_FAMILY"), String)
                                End If

                                ' The system id is kept twice: as a string on the device, and as
                                ' an integer in ID_SYSTEM_MAIN, which the MODOBJ case compares
                                ' against to flag the main system.
                                If Not IsDBNull(tb.Rows(0)("ID_SYSTEM")) Then
                                    Device.Default_System = CType(tb.Rows(0)("ID_SYSTEM"), String)


                                    ID_SYSTEM_MAIN = CInt(tb.Rows(0)("ID_SYSTEM"))
                                End If
                                ' KeyObjectsSlots starts as a copy of Slots because the KEYOBJECT
                                ' case counts it down, while Device.Slots must stay intact for the
                                ' final count check.
                                If Not IsDBNull(tb.Rows(0)("slots")) Then
                                    Device.Slots = CInt(tb.Rows(0)("slots"))
                                    KeyObjectsSlots = Device.Slots
                                End If
                                If Not IsDBNull(tb.Rows(0)("Is_Gateway")) Then
                                    Device.Is_Gateway = CType(tb.Rows(0)("Is_Gateway"), Boolean)
                                End If

                                If Not IsDBNull(tb.Rows(0)("ModObj")) Then
                                    Device.PrimaryModObj = CInt(tb.Rows(0)("ModObj"))
                                End If

                                ' Any exception in this block is caught by the handler below, so
                                ' Is_Interface keeps its default and the rest of the load goes on.
                                ' One such case is a dataset with no KEYOBJECT table, which leaves
                                ' dt_KeyObject as Nothing.
                                Try
                                    'Carichiamo le informazioni necessarie per identificare se il dispositivo è un interfaccia
                                    Dim dt_KeyObject As DataTable
                                    dt_KeyObject = ds.Tables("KEYOBJECT")
                                    If dt_KeyObject.Rows.Count > 0 Then
                                        ' A device counts as an interface when at least one of its
                                        ' key objects matches a row of lcDT_EN_KEY_OBJECT whose
                                        ' KO_CPL_SLot is 2, matching Id_mod_Obj to Id_key_Object.
                                        ' A null in any of these columns makes Field(Of Integer)
                                        ' throw, which lands in the handler below.
                                        Dim join = From o In dt_KeyObject Join ok In lcDT_EN_KEY_OBJECT On o.Field(Of Integer)("Id_mod_Obj") Equals ok.Field(Of Integer)("Id_key_Object") Where ok.Field(Of Integer)("KO_CPL_SLot") = 2 Select o
                                        If join.Count > 0 Then
                                            Device.Is_Interface = True
                                        End If
                                    End If

                                Catch ex As Exception

                                End Try

                            End If

                        Case "MODOBJ"
                            If tb.Rows.Count > 0 Then

                                ' One ObjectModel is added per row, so duplicate device_modobj
                                ' values give duplicate entries in the list.
                                For Each row As DataRow In tb.Rows
                                    Dim ModObj As New ObjectModel

                                    If Not IsDBNull(row("device_modobj")) Then

                                        ModObj.ModObj = CInt(row("device_modobj"))
                                    End If

                                    If Not IsDBNull(row("ID_SYSTEM")) Then

                                        ModObj.System = CType(row("ID_SYSTEM"), String)

                                        ' Stays False when the device row had no ID_SYSTEM,
                                        ' because ID_SYSTEM_MAIN is then 0.
                                        If ID_SYSTEM_MAIN = row("ID_SYSTEM") Then
                                            ModObj.MainSystem = True
                                        End If
                                    End If

                                    Device.AddModObjs(ModObj)

                                Next

                                Dim ModNumber As Integer = 0
                                ' NumberModObj counts distinct mod object numbers, not rows. For
                                ' example, rows with device_modobj 5, 5 and 7 add three
                                ' ObjectModel entries but set NumberModObj to 2. Unlike the loop
                                ' above, Field(Of Integer) throws on a null device_modobj, and the
                                ' outer handler then returns False.
                                Dim join = From o In tb Select o.Field(Of Integer)("device_modobj")
                                ModNumber = join.Distinct.Count
                                Device.NumberModObj = ModNumber

                            End If


                        Case "SYSTEMS"
                            If tb.Rows.Count > 0 Then

                                For Each row As DataRow In tb.Rows

                                    If Not IsDBNull(row("ID_SYSTEM")) Then
                                        ' Rows with a null ID_SYSTEM are skipped without a log
                                        ' entry.
                                        Device.AddSystems(CType(row("ID_SYSTEM"), String))

                                    End If

                                Next

                            End If

                        Case "CONFIGMODES"
                            If tb.Rows.Count > 0 Then

                                For Each row As DataRow In tb.Rows

                                    If Not IsDBNull(row("config_mode")) Then
                                        Device.AddConfigModes(CType(row("config_mode"), ConfigModeEnum))

                                    End If

                                Next

                            End If


                        Case "BTCONF"
                            If tb.Rows.Count > 0 Then

                                For Each row As DataRow In tb.Rows

                                    ' Each configuration row becomes one BTConf, and its values
                                    ' are gathered from BTCONFVALUES before it is added to the
                                    ' device.
                                    Dim BTConf As New BTConf

                                    If Not IsDBNull(row("conf_type")) Then
                                        ' conf_type goes through CInt first, so the enum member is
                                        ' chosen by the column's numeric value.
                                        BTConf.ConfigType = CType(CInt(row("conf_type")), ConfigTypeEnum)
                                    End If

                                    If Not IsDBNull(row("data_type")) Then
                                        BTConf.DataType = CType(row("data_type"), String)
                                    End If

                                    If Not IsDBNull(row("Default_value")) Then
                                        BTConf.DefaultValue = CType(row("Default_value"), String)
                                    End If

                                    If Not IsDBNull(row("Descr")) Then
                                        BTConf.Desc = CType(row("Descr"), String)
                                    End If

                                    If Not IsDBNull(row("max_value")) Then
                                        BTConf.MaxValue = CType(row("max_value"), String)
                                    End If

                                    If Not IsDBNull(row("min_value")) Then
                                        BTConf.MinValue = CType(row("min_value"), String)
                                    End If

                                    If Not IsDBNull(row("item_conf")) Then
                                        BTConf.Name = CType(row("item_conf"), String)
                                    End If

                                    If Not IsDBNull(row("padding")) Then
                                        BTConf.Padding = CInt(row("padding"))
                                    End If

                                    If Not IsDBNull(row("progressive")) Then
                                        BTConf.Progressive = CInt(row("progressive"))
                                    End If


                                    Dim BTConfValues_Enum As DataTable = Nothing
                                    ' If the dataset has no BTCONFVALUES table, Tables returns
                                    ' Nothing and the configuration is added with no values.
                                    BTConfValues_Enum = ds.Tables("BTCONFVALUES")
                                    If Not BTConfValues_Enum Is Nothing Then
                                        Dim BTConfValues_List As EnumerableRowCollection(Of DataRow) = Nothing

                                        ' Values belong to this configuration when their id_conf
                                        ' equals the one on the current BTCONF row, and they are
                                        ' taken in ascending progressive order. For example,
                                        ' values with progressive 3, 1 and 2 end up in the list as
                                        ' 1, 2, 3. The query scans the whole values table once for
                                        ' each configuration row, and a null id_conf or
                                        ' progressive makes Field(Of Integer) throw, which ends
                                        ' the load through the outer handler.
                                        BTConfValues_List = (From row1 In BTConfValues_Enum Where row1.Field(Of Integer)("id_conf") = row.Field(Of Integer)("id_conf") Order By row1.Field(Of Integer)("progressive") Select row1)

                                        Dim BTConfValues As BTConfValue = Nothing

                                        For Each row2 As DataRow In BTConfValues_List

                                            ' A new BTConfValue is created for each row, so each
                                            ' added entry is a separate object.
                                            BTConfValues = New BTConfValue

                                            If Not IsDBNull(row2("descr")) Then

                                                BTConfValues.Desc = CType(row2("descr"), String)
                                            End If

                                            If Not IsDBNull(row2("name")) Then

                                                BTConfValues.Name = CType(row2("name"), String)
                                            End If

                                            If Not IsDBNull(row2("descr_ext")) Then

                                                BTConfValues.Desc_Ext = CType(row2("descr_ext"), String)
                                            End If

                                            If Not IsDBNull(row2("VALUE")) Then

                                                BTConfValues.ConfValue = CType(row2("VALUE"), String)
                                            End If

                                            If Not IsDBNull(row2("DEFAULT")) Then

                                                BTConfValues.Confdefault = CType(row2("DEFAULT"), String)
                                            End If

                                            BTConf.AddBTConfValues(BTConfValues)

                                        Next
                                    End If

                                    Device.AddBTConfs(BTConf)

                                Next

                            End If

                        Case "KEYOBJECT"
                            ' If this table comes before CATALOGUEBTDEVICE, or the device row had
                            ' no slots value, KeyObjectsSlots is still 0. Nothing is added, and
                            ' the count check after the table loop returns False.
                            If KeyObjectsSlots > 0 Then

                                'Adesso abbiamo tutti i key objects possibili , 
                                'dobbiamo trovare quelli di default per riempiere tutti gli slots assegnati al device 

                                Dim ValIndex As Integer = 1
                                Do
                                    ' Only single-slot key objects at or above the current slot
                                    ' are candidates. The one with the lowest FIRST_SLOT comes
                                    ' first and is the one taken, so the slots fill in order.
                                    Dim q = (From slots In tb Where slots.Field(Of Integer?)("FIRST_SLOT") >= ValIndex And slots.Field(Of Integer)("slots") = 1 Order By slots.Field(Of Integer?)("FIRST_SLOT") Select slots)

                                    If q.Count = 0 Then

                                        ' If the candidates run out before every slot is filled,
                                        ' the whole load fails at once, even though tables later
                                        ' in the dataset have not been read yet.
                                        Ins2Log("ActionRetriveCatalogDevice", "Defaul KeyObject not found")
                                        Return False

                                    Else

                                        ' The query runs again on each pass of the Do loop, and
                                        ' because of the Exit For below only its first row is
                                        ' used.
                                        For Each row As DataRow In q

                                            Dim defkeyobj As New DefaultKeyObject

                                            If Not IsDBNull(row("descr")) Then

                                                defkeyobj.Desc = CType(row("descr"), String)
                                            End If

                                            If Not IsDBNull(row("key_object")) Then

                                                defkeyobj.Name = CType(row("key_object"), String)
                                                ' The key_object value serves as both the name and
                                                ' the object id.
                                                defkeyobj.ID_Object = CType(row("key_object"), String)
                                            End If

                                            If Not IsDBNull(row("slots")) Then

                                                defkeyobj.SlotsSize = CInt(row("slots"))
                                            End If

                                            If Not IsDBNull(row("FIRST_SLOT")) Then

                                                defkeyobj.Slot = CInt(row("FIRST_SLOT"))

                                            Else
                                                defkeyobj.Slot = 0
                                            End If

                                            If Not IsDBNull(row("id_conv_rule")) Then

                                                defkeyobj.id_conv_rule = CInt(row("id_conv_rule"))
                                            End If

                                            Device.AddDefaultKeyObjects(defkeyobj)
                                            ' ValIndex advances by the slot size, not to the slot
                                            ' just taken. Since only rows with slots = 1 qualify,
                                            ' each pass lowers KeyObjectsSlots by exactly one and
                                            ' moves ValIndex forward by one.
                                            KeyObjectsSlots = KeyObjectsSlots - row("slots")
                                            ValIndex += row("slots")

                                            Exit For

                                        Next

                                    End If


                                Loop Until KeyObjectsSlots <= 0

                                If KeyObjectsSlots <= 0 Then Ins2Log("ActionRetriveCatalogDevice", "All Slots for Item are filled")


                            End If
                        Case "VIRGIN_KEYOBJECT"
                            If tb.Rows.Count > 0 Then

                                ' Every row adds a VirginKeyObject, including rows with a null
                                ' name, which are added with Name unset.
                                For Each row As DataRow In tb.Rows

                                    Dim virginkeyobj As New VirginKeyObject

                                    If Not IsDBNull(row("virgin_key_object")) Then

                                        virginkeyobj.Name = CType(row("virgin_key_object"), String)
                                    End If
                                    Device.AddVirginKeyObject(virginkeyobj)

                                Next

                            End If

                    End Select


                Next

                ' A device with no slots, or whose slots column was null, is rejected here even if
                ' every other table loaded.
                If Device.Slots = 0 Then
                    Ins2Log("ActionRetriveCatalogDevice", "Found 0 slots for device:" & Device.ID_Device)
                    Return False
                End If

                ' The KEYOBJECT loop adds one single-slot object per slot until the counter
                ' reaches zero. A mismatch is reached, for example, when the dataset has no
                ' KEYOBJECT table, so no defaults were added.
                If Device.Slots <> Device.DefaultKeyobjects.Count Then
                    Ins2Log("ActionRetriveCatalogDevice", String.Format("Found less slots for device:{0} found:{1} expect:{2}", Device.ID_Device, Device.DefaultKeyobjects.Count, Device.Slots))
                    Return False
                End If

                Ins2Log("ActionRetriveCatalogDevice", "Procedure Ok")
                Return True

            ElseIf resultGetCatalogueDeviceGeneralData = SqlConnector.enResultGetCatalogueDeviceGeneralData.NoData Then
                Ins2Log("ActionRetriveCatalogDevice", "No data")
                Return False
            Else
                Ins2Log("ActionRetriveCatalogDevice", "Sql Provider Error")
                Return False
            End If

        Catch ex As Exception
            ' Any exception thrown while reading the tables, such as a failed cast or a null in a
            ' Field(Of Integer) column, is logged with its full text and turned into a False
            ' result.
            Ins2Log("ActionRetriveCatalogDevice", ex.ToString)
            Return False
        End Try

    End Function

End Class
