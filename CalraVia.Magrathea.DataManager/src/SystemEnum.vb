' Catalogue systems that automatic addressing accepts (ConnectorInterface.vb imports this module): the two
' whose key objects the device insert addresses (system 1 by NormalAddress, system 2 by PicoAddress).
Public Module SystemEnum
    Public Enum enSystem
        P500 = 1
        P500EXT = 2
    End Enum
End Module
