Friend Class cAutomaticAddressing


    ''' <summary>
    ''' Mode of automatic addressing (True/False)
    ''' </summary>
    Private _Mode As Int32

    ''' <summary>
    ''' Set the mode of automatic addressing
    ''' </summary>
    ''' <value>Mode of automatic addressing (True/False)</value>
    Public Property Mode() As Boolean
        Get
            Return _Mode
        End Get
        Set(ByVal value As Boolean)
            ' The Boolean is stored in an Int32: True is kept as -1 and False as 0, and the getter
            ' turns any nonzero value into True.
            _Mode = value
        End Set
    End Property


    ''' <summary>
    ''' Object ID
    ''' </summary>
    Private _IdSystem As Int32

    ''' <summary>
    ''' Set the Object ID
    ''' </summary>
    ''' <value>Object ID</value>
    Public Property IdSystem() As Int32
        Get
            Return _IdSystem
        End Get
        Set(ByVal value As Int32)
            _IdSystem = value
        End Set
    End Property


End Class
