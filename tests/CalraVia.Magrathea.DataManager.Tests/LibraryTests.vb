Imports Xunit
Imports System.IO
Imports System.Reflection
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

''' <summary>
''' Every test makes its own Plant, so each one gets fresh databases and logs in a new temporary
''' folder, and disposing the Plant removes that folder.
''' </summary>
Public Class LibraryTests

    <Fact>
    Public Sub InitOpensBothDatabasesLogsAndCleanupCloses()
        Using P As New Plant
            ' Logging is set before Init. The final assertion then searches the folder and its
            ' subfolders for the *.log files it produced.
            P.Library.Logging = 1
            Assert.Equal(ConnectorInterface.enResultInit.enNoError, P.Library.Init())
            Assert.True(P.Library.LibStatus)
            ' Cleanup answers True here and turns LibStatus back to False. It is the call the
            ' Plant also makes on dispose.
            Assert.True(P.Library.Cleanup())
            Assert.False(P.Library.LibStatus)
            Assert.NotEmpty(Directory.GetFiles(P.Folder, "*.log", SearchOption.AllDirectories))
        End Using
    End Sub

    <Fact>
    Public Sub AMissingDatabaseFileStopsInit()
        Using P As New Plant
            ' While only the project path is wrong, Init answers enNoNoDBProject.
            P.Library.DBPathMHPrj = Path.Combine(P.Folder, "none.db")
            Assert.Equal(ConnectorInterface.enResultInit.enNoNoDBProject, P.Library.Init())
            ' With both paths wrong, the answer is enNoDBCatalogue. So the catalogue file is
            ' checked before the project file.
            P.Library.DBPathMHCatalogue = Path.Combine(P.Folder, "none.db")
            Assert.Equal(ConnectorInterface.enResultInit.enNoDBCatalogue, P.Library.Init())
            Assert.False(P.Library.LibStatus)
            ' An uninitialised library refuses NewProject with enLibNotInit.
            Assert.Equal(ConnectorInterface.enNewProject.enLibNotInit, P.Library.NewProject("Flat", "1", Guid.NewGuid))
        End Using
    End Sub

    <Fact>
    Public Sub ANewProjectThatTheTemplateCannotStoreIsAnInsertError()
        Using P As New Plant
            ' Init still succeeds without this template table. The missing table only shows when
            ' NewProject tries to store into it.
            Run(P.Template, "DROP TABLE RT_APARTMENT_FUNCTIONS;")
            Assert.Equal(ConnectorInterface.enResultInit.enNoError, P.Library.Init())
            Assert.Equal(ConnectorInterface.enNewProject.enErrorDuringInsert, P.Library.NewProject("Flat", "1", Guid.NewGuid))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedReInitLeavesTheLibraryNotInitialised()
        Using P As New Plant
            Dim L = P.WithProject().Library
            L.DBPathMHCatalogue = Path.Combine(P.Folder, "broken.db")
            ' The file exists, so it passes the existence check. It fails only when static data is
            ' read. LibStatus then drops to False, even though the earlier Init in WithProject had
            ' succeeded.
            File.WriteAllText(L.DBPathMHCatalogue, "not a database")
            Assert.Equal(ConnectorInterface.enResultInit.enErrorLoadingStaticData, L.Init())
            Assert.False(L.LibStatus)
        End Using
    End Sub

    <Fact>
    Public Sub ACallWhileBusyAnswersBusy()
        Using P As New Plant
            Dim L = P.WithProject().Library
            ' The private busy flag is set by reflection, as a call already running would set it.
            ' NewBus, ListDevicesCatalogue and Init then answer enBusy, and Cleanup answers False.
            GetType(ConnectorInterface).GetField("lcBusy", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(L, True)
            Dim IdBus As Integer
            Assert.Equal(ConnectorInterface.enNewBus.enBusy, L.NewBus(2, "Local", IdBus))
            Assert.Equal(ConnectorInterface.enRetriveListDevicesCatalogue.enBusy, L.ListDevicesCatalogue(New List(Of CatalogueBTDevice)))
            Assert.Equal(ConnectorInterface.enResultInit.enBusy, L.Init())
            Assert.False(L.Cleanup())
        End Using
    End Sub

End Class
