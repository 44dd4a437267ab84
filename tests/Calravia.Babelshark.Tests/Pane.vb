Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Xml
Imports CalraVia.GUI.Template.v2
Imports CalraVia.GUIMasterComponent
Imports CalraVia.Magrathea.DataManager
Imports CalraVia.PlantDatabaseManager
Imports Xunit

''' <summary>
''' The pane on a plant of one bus, system and room holding one actuator, reached through the
''' plant database manager as the program sets it up; the project-modified events it raises are kept.
''' The pane's WPF view cannot be made under Mono, nor the pane by its constructor, which makes the
''' view first: the pane is made here as the constructor makes it, less the view.
''' </summary>
Public NotInheritable Class Pane
    Implements IDisposable

    Public Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance
    Public ReadOnly Plant As New Plant
    Public ReadOnly Library As ConnectorInterface
    Public ReadOnly Project As Guid = Guid.NewGuid
    Public ReadOnly Component As ComponentManager
    Public ReadOnly Events As New List(Of Dictionary(Of String, Object))

    ''' <summary>Rows are more catalogue rows.</summary>
    Public Sub New(Optional ByVal Rows As String = "")
        Devices.Run(Plant.Catalogue, Devices.CatalogueRows & Rows)
        Dim Db = DatabaseManager.GetInstance(DatabaseManager.Databases.VirtualConfiguration)
        Dim Err As String = Nothing
        Assert.True(Db.VCInit(Plant.Catalogue, Plant.Template, Plant.Folder, Plant.Folder, 0, Err), Err)
        Library = Db.ConnectorInterface
        Library.NewProject("Flat", "1", Project)
        Dim IdBus, IdSys, IdRoom, IdDevice As Integer
        Library.NewBus(2, "Local", IdBus)
        Library.NewSystem(IdBus, 1, "Lights", IdSys)
        Library.NewRoom("Kitchen", 1, 0, IdRoom)
        Library.NewDevice(100, IdSys, "A1", "Lamp", IdRoom, Nothing, IdDevice)

        Component = CType(FormatterServices.GetUninitializedObject(GetType(ComponentManager)), ComponentManager)
        Field("lcBasePath") = AppDomain.CurrentDomain.BaseDirectory
        Field("lcListIcon") = New List(Of cIcon)
        Field("lcFilters") = New List(Of cFilters)
        Field("lcLocalize") = New Localize
        ' Mono fails to load the view's class the first time a call names it, and then lets the calls
        ' run up to the view: a first call takes that failure.
        Try
            Component.IncomingCallHandler("", Nothing, Nothing)
        Catch ex As TypeLoadException
        End Try
        AddHandler Component.GMCEvent, Function(Key As String, EventKey As String, Parameters As Dictionary(Of String, Object), ByRef Value As Object)
                                           Events.Add(Parameters)
                                           Return EventAssignmentStatus.Assigned
                                       End Function
    End Sub

    Public Property Field(ByVal Name As String) As Object
        Get
            Return GetType(ComponentManager).GetField(Name, Flags).GetValue(Component)
        End Get
        Set(value As Object)
            GetType(ComponentManager).GetField(Name, Flags).SetValue(Component, value)
        End Set
    End Property

    Public ReadOnly Property Sources As List(Of cDeviceSource)
        Get
            Return CType(Field("lcListDeviceSource"), List(Of cDeviceSource))
        End Get
    End Property

    Public Function Call_(ByVal MethodKey As String, ByVal Parameters As Dictionary(Of String, Object), ByRef Value As Object) As IncomingCallResult
        Return Component.IncomingCallHandler(MethodKey, Parameters, Value)
    End Function

    ''' <summary>INIT with the configuration files shipped with the part, or those of ConfigFilePath.</summary>
    Public Function Init(Optional ByVal ConfigFilePath As String = Nothing, Optional ByRef Value As Object = Nothing) As IncomingCallResult
        Return Call_("INIT", New Dictionary(Of String, Object) From {
            {"log", 0}, {"LanguageCodes", "en"}, {"btThemeParser", New BTThemeParser},
            {"ConfigFilePath", If(ConfigFilePath, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config"))}, {"ProjectGuid", Project}}, Value)
    End Function

    ''' <summary>A copy of the shipped configuration files whose filter file Filter changes (Nothing leaves it out).</summary>
    Public Function Config(ByVal Filter As Func(Of String, String)) As String
        Dim Folder = Path.Combine(Plant.Folder, "config")
        Directory.CreateDirectory(Folder)
        For Each Name In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Config"))
            File.Copy(Name, Path.Combine(Folder, Path.GetFileName(Name)))
        Next
        Dim FilterFile = Path.Combine(Folder, "babelshark_filter.xml")
        If Filter Is Nothing Then File.Delete(FilterFile) Else File.WriteAllText(FilterFile, Filter(File.ReadAllText(FilterFile)))
        Return Folder
    End Function

    ''' <summary>The parameters of a context call of the application Lumi 1 on the Home pages.</summary>
    Public Shared Function Context(ByVal Id As Integer, ByVal Cid As Integer, ParamArray More() As Object) As Dictionary(Of String, Object)
        Dim ParamList As New Dictionary(Of String, Object) From {{"ID", Id}, {"CID", Cid}}
        For i = 0 To More.Length - 1 Step 2
            ParamList(CStr(More(i))) = More(i + 1)
        Next
        Return New Dictionary(Of String, Object) From {
            {"ContextType", 0}, {"ContextName", "Home"}, {"AppName", "Lumi"}, {"AppVersion", "1"}, {"paramList", ParamList}}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Library.Cleanup()
        Plant.Dispose()
    End Sub
End Class
