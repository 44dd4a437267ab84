Imports Xunit
Imports System.Data.SQLite
Imports System.IO
Imports CalraVia.Magrathea.DataManager

''' <summary>
''' A catalogue and a project template made from the shipped schema scripts, with the test's own rows,
''' in a folder of their own, and a library set on them.
''' </summary>
Public NotInheritable Class Plant
    Implements IDisposable

    ''' <summary>
    ''' The Guid in "N" format adds 32 hex digits with no dashes, so parallel tests never share a
    ''' folder.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "dm" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Catalogue As String = Path.Combine(Folder, "MHCatalogue.db")
    Public ReadOnly Template As String = Path.Combine(Folder, "MHPrj.db")
    ''' <summary>
    ''' The library is only created here. The constructor sets its paths, and Init is left to
    ''' WithProject or to the test.
    ''' </summary>
    Public ReadOnly Library As New ConnectorInterface

    ''' <summary>
    ''' Runs the schema script found in the Schema folder beside the test binaries, with Rows
    ''' appended. Both go through one command, so the tables and the test's rows come from a single
    ''' batch. Opening the connection creates the file if it is missing.
    ''' </summary>
    Public Shared Sub MakeDb(ByVal File As String, ByVal Script As String, ByVal Rows As String)
        Using Connection As New SQLiteConnection("data source=" & File)
            Connection.Open()
            Using Command As New SQLiteCommand(IO.File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", Script)) & Rows, Connection)
                Command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    Public Sub New()
        ' The folder must exist before SQLite can create the two database files in it.
        Directory.CreateDirectory(Folder)
        MakeDb(Catalogue, "MHCatalogue.sql",
            "INSERT INTO EN_BRAND VALUES (1,'Brand A');" &
            "INSERT INTO EN_LINE VALUES (1,1,'Line A');" &
            "INSERT INTO EN_ITEM VALUES (10,4);" &
            "INSERT INTO EN_SYSTEM VALUES (1,'Automation','Lights and shutters',0,1,'AUTOM','1'),(2,'Audio','Sound',0,8,'SOUND','2');" &
            "INSERT INTO EN_OBJECT_DEVICE_FAMILY VALUES (1,'Actuators','Relay actuators',1);" &
            "INSERT INTO EN_DEVICE VALUES (100,'F411','Actuator','Two relay actuator',1,1,1,1,1,1,1,10,0,0,0),(101,'F412','Gateway','Bus gateway',1,1,1,1,2,1,1,10,0,0,1);" &
            "INSERT INTO AS_DEVICE_SYSTEM VALUES (100,1,1),(101,1,1);" &
            "INSERT INTO AS_ITEM_CONFIG_MODE VALUES (10,1);" &
            "INSERT INTO EN_BUS_TYPE VALUES (1,'SCS');" &
            "INSERT INTO EN_BUS VALUES (1,'Riser',1,2,'Level 2'),(2,'Local bus',1,3,'Level 3');" &
            "INSERT INTO AS_BUS_SYSTEM VALUES (2,1);" &
            "INSERT INTO EN_KEY_OBJECT (KEY_OBJECT,ID_EN,ID_KEY_OBJECT,DESCR,ID_FAMILY,SLOTS,VISIBLE,ID_MOD_OBJ,KO_CPL_SLOT,IS_INTERFACE,ID_ITEM,IDVAL) VALUES (5,5,5,'Light',1,1,1,1,1,0,5,5);" &
            "INSERT INTO AS_OBJECT_SYSTEM VALUES (5,1);" &
            "INSERT INTO AS_OBJECT_ITEM VALUES (10,5,NULL,0,0,4,1,0,0);" &
            "INSERT INTO AS_ITEM_VIRGIN_OBJECT VALUES (10,9,1);" &
            "INSERT INTO AS_OBJECT_VIRGIN_OBJECT VALUES (9,5);" &
            "INSERT INTO AS_OBJECT_CONF VALUES (5,'MODE',7,1,1,1,0,'MODE','Mode',1,'INT','0','0','9',0);" &
            "INSERT INTO EN_CONF_RANGE VALUES (7,1,'OFF','0','Off','',1,0,NULL),(7,2,'ON','1','On','',0,0,NULL);" &
            "INSERT INTO AS_ITEM_CONF VALUES (10,'ADDR',7,1,1,'ADDR','Address',2,'INT','0','0','9',0);" &
            "INSERT INTO EN_ICON VALUES (1,'lamp.png',1,'Lamp');" &
            "INSERT INTO AS_ICON_KO VALUES (1,5,2,'Lamp KO',1);" &
            "INSERT INTO EN_PICTURE VALUES (4,'f411.png');INSERT INTO AS_DEVICE_PICTURE VALUES (100,4);" &
            "INSERT INTO RIF_MH_COLLECTION_OBJECTS VALUES (1,1,1,1,'A','1','Lights',0),(2,1,2,2,'GR','1','Group lights',0);" &
            "INSERT INTO RIF_MH_OBJECT VALUES (1,1,1,5);" &
            "INSERT INTO RIF_ANA_GROUP VALUES (1,1,'Group 1',1,'red'),(2,2,'Group 2',0,'blue');")
        ' Room types 1 and 2, floor types 0 and 1 and box type 3 are the only ones the tests may
        ' use. NewBox with type 99, for example, finds no row.
        MakeDb(Template, "MHPrj.sql",
            "INSERT INTO RT_ROOM_TYPE VALUES (1,'Kitchen'),(2,'Bedroom');" &
            "INSERT INTO RT_FLOOR_TYPE VALUES (0,'Ground floor'),(1,'First floor');" &
            "INSERT INTO RT_BOX_TYPE VALUES (3,'Three module box');")
        ' Working copies and logs go to the same folder as the databases, so Dispose removes
        ' everything a test wrote.
        Library.DBPathMHCatalogue = Catalogue
        Library.DBPathMHPrj = Template
        Library.PathWorking = Folder
        Library.PathLogging = Folder
    End Sub

    ''' <summary>Init, then a new empty project named Flat.</summary>
    Public Function WithProject() As Plant
        ' Asserting inside the helper fails the calling test at the step that broke. Returning Me
        ' lets a test chain the call and take Library.
        Assert.Equal(ConnectorInterface.enResultInit.enNoError, Library.Init())
        Assert.Equal(ConnectorInterface.enNewProject.enNoError, Library.NewProject("Flat", "1", Guid.NewGuid))
        Return Me
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleanup closes the library's connections, and ClearAllPools drops pooled handles, so the
        ' files are not held open when the folder is deleted. An IOException from the delete is
        ' ignored, so a leftover folder never fails a test.
        Library.Cleanup()
        SQLiteConnection.ClearAllPools()
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
