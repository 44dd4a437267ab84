''' <summary>
''' Extends the automatic-addressing data holder, with its Mode and IdSystem, by a family ID stored
''' and returned unchanged.
''' </summary>
Friend Class cSlotEnabling
    Inherits cAutomaticAddressing


    Private _ID_Family As Int32

    '''<summary>
    ''' Set ID_Family
    ''' </summary>
    ''' <value>ID_Family</value>
    Public Property ID_Family() As Int32
        Get
            Return _ID_Family
        End Get
        Set(ByVal value As Int32)
            _ID_Family = value
        End Set
    End Property


End Class
