Imports CyneVex

' PLACEHOLDERS, NOT THE LIBRARY'S LOGIC: members that the device, conversion and MHZ-import pieces call
' and that no piece defines. They belong to the next issue (devices and key objects, conversions,
' MHZ exchange), which replaces each of them with its real body; until then each one throws.
Partial Public Class ConnectorInterface

    Private Shared Function Pending(ByVal Name As String) As Exception
        Return New NotImplementedException(Name & " is not written yet (devices, conversions and MHZ import come next)")
    End Function

    Private Function ACTNewDeviceAction(ByVal ParamArray Args() As Object) As enRetriveNewDevice
        Throw Pending("ACTNewDeviceAction")
    End Function

    Private Function ACTListDeviceAction(ByVal ParamArray Args() As Object) As enListDevice
        Throw Pending("ACTListDeviceAction")
    End Function

    Private Function ACTUpdateDeviceAction(ByVal ParamArray Args() As Object) As enRetriveUpdateDevice
        Throw Pending("ACTUpdateDeviceAction")
    End Function

    Private Function ACTUpdateDevice(ByVal ID_RT_Device As Integer, ByVal ConfigMode As CyneVex.ConfigModeEnum) As enRetriveUpdateDevice
        Throw Pending("ACTUpdateDevice(ID_RT_Device, ConfigMode)")
    End Function

    Private Function ACTUpdateKeyObjectAction(ByVal ParamArray Args() As Object) As Object
        Throw Pending("ACTUpdateKeyObjectAction")
    End Function

    Private Sub AlignID_ICON4KO(ByVal Device As BTDevice)
        Throw Pending("AlignID_ICON4KO")
    End Sub

    Private Function IsNumber(ByVal ParamArray Args() As Object) As Boolean
        Throw Pending("IsNumber")
    End Function

    Private Function IsValidKOConfigurator(ByVal Conf As Object) As Boolean
        Throw Pending("IsValidKOConfigurator")
    End Function

    Private Function ImportCOLLECTION_ROOMS(ByVal ParamArray Args() As Object) As Boolean
        Throw Pending("ImportCOLLECTION_ROOMS")
    End Function

    Private Function ImportCOLLECTION_BOXES(ByVal ParamArray Args() As Object) As Boolean
        Throw Pending("ImportCOLLECTION_BOXES")
    End Function

    Private Function ImportAPARTMENT_FUNCTIONS(ByVal ParamArray Args() As Object) As Boolean
        Throw Pending("ImportAPARTMENT_FUNCTIONS")
    End Function

    Private Function ImportAPARTMENT_PHY(ByVal ParamArray Args() As Object) As Boolean
        Throw Pending("ImportAPARTMENT_PHY")
    End Function

    ' ConnectorInterface.30.vb, which holds the real ImportAPARTMENT_FUNCTIONS_KO, stays out of the build until
    ' IMPORT_KO_INFO, IMPORT_KO_INFO_SUB, FunctionnalKeyObject and BusLink.UC_Item.FunctionnalBusLink exist.
    Private Function ImportAPARTMENT_FUNCTIONS_KO(ByVal ParamArray Args() As Object) As Boolean
        Throw Pending("ImportAPARTMENT_FUNCTIONS_KO")
    End Function

End Class

Partial Public Class SqlConnector

    Public Function InsertNewDevice(ByVal ParamArray Args() As Object) As enResultInsertNewDevice
        Throw New NotImplementedException("InsertNewDevice")
    End Function

    Public Function InsertRT_Object_In_Struct(ByVal ParamArray Args() As Object) As Object
        Throw New NotImplementedException("InsertRT_Object_In_Struct")
    End Function

    Public Function TherIsKoInCollection(ByVal ParamArray Args() As Object) As enTherisKoInCollection
        Throw New NotImplementedException("TherIsKoInCollection")
    End Function

    Public Function GetListAddressForCollection(ByVal ParamArray Args() As Object) As enGetListAddressForCollection
        Throw New NotImplementedException("GetListAddressForCollection")
    End Function

End Class

' Structures of the MHZ import of key object configurators (ConnectorInterface.31.vb).
Friend Structure Struct_Object
    Public ID_OBJECT As Integer
End Structure

Friend Structure Struct_DEVICE
    Public Struct_Object As Struct_Object
    Public ID_SLOT As Integer
End Structure

Friend Structure Struct_CONF_OBJECT
    Public KEY_CONF As String
    Friend Structure Struct_KEY_PAR
        Public PAR_CONF As String
    End Structure
End Structure
