''' <summary>
''' Holder pairing an object ID with its real-time object ID and bus slot. The setters store values
''' unchanged and check no range, so a zero or negative slot is kept as given.
''' </summary>
Friend Class cRT_OBJECT

    ''' <summary>
    ''' Object ID
    ''' </summary>
    Private _ID_OBJECT As Int32

    ''' <summary>
    ''' Set the Object ID
    ''' </summary>
    ''' <value>Object ID</value>
    Public Property ID_OBJECT() As Int32
        Get
            Return _ID_OBJECT
        End Get
        Set(ByVal value As Int32)
            _ID_OBJECT = value
        End Set
    End Property
    ''' <summary>
    ''' Real-Time Object ID
    ''' </summary>
    Private _ID_RT_OBJECT As Int32

    ''' <summary>
    ''' Set the Real-Time Object ID
    ''' </summary>
    ''' <value>Real-Time Object ID</value>
    Public Property ID_RT_OBJECT() As Int32
        Get
            Return _ID_RT_OBJECT
        End Get
        Set(ByVal value As Int32)
            _ID_RT_OBJECT = value
        End Set
    End Property
    ''' <summary>
    ''' Bus Real-Time Object slot
    ''' </summary>
    Private _SLOT As Int32

    ''' <summary>
    ''' Set the Bus Real-Time Object slot
    ''' </summary>
    ''' <value>Bus Real-Time Object slot</value>
    Public Property SLOT() As Int32
        Get
            Return _SLOT
        End Get
        Set(ByVal value As Int32)
            _SLOT = value
        End Set
    End Property


End Class
