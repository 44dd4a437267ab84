Imports Xunit
Imports CyneVex
Imports CalraVia.Magrathea.DataManager

Public Class StatusTests

    <Fact>
    Public Sub StatusOfDevicesAndKeyObjectsIsKeptWithItsHistory()
        Using P As New Plant
            Dim IdSys, Id As Integer
            Dim L = WithSystem(P, IdSys)
            L.NewDevice(100, IdSys, Nothing, Nothing, Id)
            Dim D As BTDevice = Nothing
            L.ReadDeviceDetail(Id, D)
            Dim IdKO = D.GetKeyObjects(0).ID_RT_Object
            ' The device gets status 3 and the key object status 2. Each comes with its own
            ' message and time.
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoError, L.UpdateStatus(Id, Error_History.Error_History_TypeEnum.Device, 3, "Not answering", 1700000000))
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoError, L.UpdateStatus(IdKO, Error_History.Error_History_TypeEnum.KeyObject, 2, "Wrong mode", 1700000100))
            ' Id 999 is no device, so the answer is enNoData. The history below keeps only two
            ' entries, so this failed call wrote nothing.
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoData, L.UpdateStatus(999, Error_History.Error_History_TypeEnum.Device, 3, "None", 1700000200))

            Dim Status As Error_History.Error_History_StatusEnum
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoError, L.ReadDeviceStatus(Id, Status))
            Assert.Equal(3, CInt(Status))
            ' ReadKeyOStatus answers 2, so device and key object statuses are stored apart even
            ' though both were set by UpdateStatus.
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoError, L.ReadKeyOStatus(IdKO, Status))
            Assert.Equal(2, CInt(Status))
            Dim Msg As String = Nothing, Time As Long
            ' ReadStatusLog returns the message and time given in the key object's last update.
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoError, L.ReadStatusLog(IdKO, Error_History.Error_History_TypeEnum.KeyObject, Msg, Time))
            Assert.Equal({"Wrong mode", "1700000100"}, {Msg, CStr(Time)})
            Dim History As New List(Of Error_History)
            Assert.Equal(ConnectorInterface.enResultErrorHistory.enNoError, L.ListStatusLog(History))
            ' The history lists both successful updates in the order they were made.
            Assert.Equal({"Not answering", "Wrong mode"}, History.Select(Function(h) h.Error_Msg))
        End Using
    End Sub

End Class
