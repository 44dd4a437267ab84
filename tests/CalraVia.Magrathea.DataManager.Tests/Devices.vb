Imports System.Data.SQLite
Imports CalraVia.Magrathea.DataManager

''' <summary>The plant of the tests, with the catalogue rows that a device insert needs, and a project with a bus and a system; Rows are more catalogue rows.</summary>
Public Module Devices

    ''' <summary>Collection "A 1" of the automation system for key object 5 and the device's configurators.</summary>
    Public Const CatalogueRows As String =
        "INSERT INTO EN_COLLECTION_TYPE VALUES (1,'1');" &
        "INSERT INTO EN_COLLECTION VALUES (1,1,1,'Lights','A','1');" &
        "INSERT INTO AS_OBJECT_COLLECTION VALUES (5,1,1);" &
        "INSERT INTO AS_GROUP_MAX_DEVICE VALUES (1,1,99);INSERT INTO AS_BUS_SYSTEM VALUES (1,2);INSERT INTO AS_OBJECT_SYSTEM VALUES (5,2);" &
        "INSERT INTO AS_ITEM_CONF VALUES (10,'AID',9,2,1,'AID','Position in the box',2,'TEXT','','','',0);" &
        "INSERT INTO AS_OBJECT_CONF VALUES (5,'POSITION',8,2,2,1,0,'POSITION','Position',2,'INT','0','0','99',0);"

    Public Sub Run(ByVal File As String, ByVal Sql As String)
        Using C As New SQLiteConnection("data source=" & File)
            C.Open()
            Call New SQLiteCommand(Sql, C).ExecuteNonQuery()
        End Using
        SQLiteConnection.ClearAllPools()
    End Sub

    ''' <summary>A project "Flat" with the local bus and a Lights system; IdSys gets the system.</summary>
    Public Function WithSystem(ByVal P As Plant, ByRef IdSys As Integer, Optional ByVal Rows As String = "") As ConnectorInterface
        Run(P.Catalogue, CatalogueRows & Rows)
        Dim L = P.WithProject().Library
        Dim IdBus As Integer
        L.NewBus(2, "Local", IdBus)
        L.NewSystem(IdBus, 1, "Lights", IdSys)
        Return L
    End Function

End Module
