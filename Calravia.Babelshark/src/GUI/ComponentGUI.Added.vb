Imports Telerik.Windows.Controls.GridView

Namespace GUI
    Partial Public Class ComponentGUI

        ''' <summary>
        ''' An edit of a device's name or icon in the grid: the owner stores it (ChangeDeviceName,
        ''' ChangeSubType with the subtype of the icon) and, once stored, every list of the pane takes
        ''' it; an edit not stored is refused.
        ''' </summary>
        Private Sub RadGridView_CellValidating(sender As Object, e As GridViewCellValidatingEventArgs)
            Dim Device As cDeviceSource = TryCast(e.Item, cDeviceSource)
            If Device Is Nothing Then Exit Sub
            Dim Result As Boolean = False
            Select Case e.Column.UniqueName
                Case "DeviceName"
                    RaiseEvent ChangeDeviceName(Device.GUID, CStr(e.NewValue), Result)
                    If Result Then UpDateDescriName(Device.GUID, CStr(e.NewValue))
                Case "ID_ICON"
                    Dim Icon As cIcon = Device.AvailableIcon.FirstOrDefault(Function(i) i.Id_Icon = CInt(e.NewValue))
                    If Icon IsNot Nothing Then RaiseEvent ChangeSubType(Device.GUID, Icon.SubType, Result)
                    If Result Then UpdateSubType(Device.GUID, Icon.Id_Icon, Icon.SubType)
                Case Else
                    Exit Sub
            End Select
            e.IsValid = Result
        End Sub

        ''' <summary>A grouping made from the group panel shows its groups open, as the toggles do.</summary>
        Private Sub RadGridView_Grouped(sender As Object, e As GridViewGroupedEventArgs)
            RadGridView.ExpandAllGroups()
        End Sub

    End Class
End Namespace
