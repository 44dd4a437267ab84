Imports CyneVex

' What the MHZ import of key objects (ConnectorInterface.ImportKeyObjects.vb) reads for one key object, and the
' filters that find its bus, system, plant object and slot.

''' <summary>An interface key object of the XML: its object id in the file, its key object and the device read for it.</summary>
Friend Class IMPORT_KO_INFO
    Public ID_Object As Integer
    Public KEY_Object As Integer
    Public Device As BTDevice
End Class

''' <summary>A key object of a collection of the XML: its object id in the file.</summary>
Friend Class IMPORT_KO_INFO_SUB
    Public ID_Object As Integer
End Class

Namespace ConnectorInterfaceHelper

    ''' <summary>Finds the key object of the file in the objects that the device import made, then the device's key object in that slot.</summary>
    Friend Class FunctionnalKeyObject
        Public ItemInfoSub As IMPORT_KO_INFO_SUB
        Public lcSlot As Integer

        Public Function lcEquals(ByVal RTObject As cRT_OBJECT) As Boolean
            Return RTObject.ID_OBJECT = ItemInfoSub.ID_Object
        End Function

        Public Function lcEquals(ByVal KO As KeyObject) As Boolean
            Return KO.Slot = lcSlot
        End Function
    End Class

    ''' <summary>Finds the system, of a catalogue system, on the bus of the interface's device.</summary>
    Friend Class BTBusFilterSystem
        Private ReadOnly ItemInfo As IMPORT_KO_INFO
        Public ReadOnly ID_OBJECT_SYSTEM As Integer

        Public Sub New(ByVal Info As IMPORT_KO_INFO, ByVal ID_System As Integer)
            ItemInfo = Info
            ID_OBJECT_SYSTEM = ID_System
        End Sub

        Public Function lcEquals(ByVal Bus As BTBus, ByVal Sys As BTSystem) As Boolean
            Return Bus.ID_RT_Bus = ItemInfo.Device.ID_RT_Bus AndAlso Sys.ID_System = ID_OBJECT_SYSTEM
        End Function
    End Class

End Namespace

Namespace BusLink.UC_Item

    ''' <summary>Finds, for an interface key object of the file, the device's bus, the catalogue systems of its key object on that bus, its plant object and its key object.</summary>
    Friend Class FunctionnalBusLink
        Public ItemInfo As IMPORT_KO_INFO
        Public ID_Bus As Integer
        Public lcSlot As Integer

        Public Function lcEquals(ByVal Bus As BTBus) As Boolean
            Return Bus.ID_RT_Bus = ItemInfo.Device.ID_RT_Bus
        End Function

        Public Function lcEquals(ByVal Row As DataRow) As Boolean
            Return CInt(Row("KEY_OBJECT")) = ItemInfo.KEY_Object AndAlso CInt(Row("ID_BUS")) = ID_Bus
        End Function

        Public Function lcEquals(ByVal RTObject As cRT_OBJECT) As Boolean
            Return RTObject.ID_OBJECT = ItemInfo.ID_Object
        End Function

        Public Function lcEquals(ByVal KO As KeyObject) As Boolean
            Return KO.Slot = lcSlot
        End Function
    End Class

End Namespace
