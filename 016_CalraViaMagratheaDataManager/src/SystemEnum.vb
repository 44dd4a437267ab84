' Catalogue systems that automatic addressing accepts (ConnectorInterface.vb imports this module).
' PLACEHOLDER VALUES: the ids of these systems in EN_SYSTEM are to be settled with automatic addressing.
Public Module SystemEnum
    Public Enum enSystem
        P500 = 1
        P500EXT = 2
    End Enum
End Module
