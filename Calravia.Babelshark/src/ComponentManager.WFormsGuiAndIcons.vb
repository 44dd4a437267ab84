Imports CalraVia.Magrathea.DataManager
Imports CalraVia.PlantDatabaseManager

Partial Public Class ComponentManager

    ''' <summary>The pane is WPF only: it has no WinForms control.</summary>
    Public Overrides Function GetWFormsControlGUI() As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' The icons of the catalogue that the key object may take, each with the subtype it stands for;
    ''' an empty list where the library gives none.
    ''' </summary>
    Private Function FindIconAvailable(ByVal Key_Object As Integer) As List(Of cIcon)
        Dim Result As New List(Of cIcon)
        Dim IconsKO As New List(Of CyneVex.BTIconKO)
        DatabaseManager.GetInstance().ConnectorInterface.ListIconSubTypeForKeyObjectSubTypeForKeyObject(Key_Object, IconsKO)
        For Each IconKO In IconsKO
            For Each Icon In lcListIcon.Where(Function(i) i.Id_Icon = IconKO.Id_Icon)
                Result.Add(New cIcon With {.Id_Icon = Icon.Id_Icon, .Description = Icon.Description, .FileNameSmall = Icon.FileNameSmall,
                                           .FileNameLarge = Icon.FileNameLarge, .SubType = IconKO.SubType})
            Next
        Next
        Return Result
    End Function

End Class
