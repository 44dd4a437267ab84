' Shows a list of devices as a Telerik RadGridView grid or as a card list box, and lets the user
' group the grid, filter by a configurator key/value pair, filter the cards by text, and drag a
' device's GUID out of either view. InitGui must be called first: it stores each incoming list
' twice, once as a working field and once as an untouched original. Filters replace the working
' fields with filtered copies, and clearing a filter copies the originals back. Grouping by group
' swaps the grid's items source between the flat list and the by-group list, keeping the grid's
' filters and other groupings. Configurator values come from the host through the FindConfValue
' event, and ReloadLang needs the Localize property set beforehand.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Telerik.Windows.Controls
Imports telerik.windows.data
Imports telerik.windows.controls.GridView
Imports Telerik.Windows.Controls.DragDrop
Namespace GUI
    Partial Public Class ComponentGUI
        Inherits UserControl

        ''' <summary>
        ''' Raised by cmbConfName_SelectionChanged with the selected configurator's Value. The ByRef
        ''' list starts as Nothing and the handler fills it. If the list stays Nothing or empty, the
        ''' value combo stays cleared.
        ''' </summary>
        Public Event FindConfValue(ByVal myQuery As String, ByRef GetValueMask As List(Of cItem))

        ''' <summary>
        ''' The ByRef Result lets the handler pass a Boolean back to the code that raises the event.
        ''' </summary>
        Public Event ChangeDeviceName(ByVal GUID As System.Guid, ByVal NewDescription As String, ByRef Result As Boolean)

        Public Event ChangeSubType(ByVal GUID As System.Guid, ByVal NewSubType As Integer, ByRef Result As Boolean)

        Public Event ButtonOpenClicked(ByVal sender As Object)

        ''' <summary>
        ''' Working list for the flat grid. The configurator filter replaces it with a filtered
        ''' copy, and cmdDelFilter_Click resets it to lcOriginalListDeviceSource.
        ''' </summary>
        Private lcListDeviceSource As List(Of cDeviceSource)

        ''' <summary>
        ''' List bound to lstView. Right after InitGui it is the same instance as the grid list.
        ''' Filters replace it with new lists built by ToList.
        ''' </summary>
        Private lcListDeviceSourceCard As List(Of cDeviceSource)

        ''' <summary>
        ''' Working list bound to the grid while the Group toggle is checked. It is filtered and
        ''' restored in the same way as lcListDeviceSource.
        ''' </summary>
        Private lcListDeviceSourcebyGroup As List(Of cDeviceSource)

        Private lcListConfigurator As List(Of cItem)

        ''' <summary>
        ''' Assigned only in InitGui. It is the unfiltered base that every filter starts from or
        ''' returns to.
        ''' </summary>
        Private lcOriginalListDeviceSource As List(Of cDeviceSource)

        Private lcOriginalListDeviceSourcebyGroup As List(Of cDeviceSource)

        Private lcListIcon As List(Of cIcon)

        Private lcOriginalListConfigurator As List(Of cItem)

        ''' <summary>
        ''' While True, ACTGrouping does nothing. ManageGroupGrouping sets it while unchecking the
        ''' Bus/Room/System toggles, so their Unchecked handlers leave the grid's group descriptors
        ''' alone.
        ''' </summary>
        Private lcACTColumnGroup As Boolean

        ''' <summary>
        ''' True while a configurator filter is applied. ACTFilterConf checks it to decide whether
        ''' the cards are narrowed by configurator.
        ''' </summary>
        Private lcFilterConf As Boolean = False

        ''' <summary>
        ''' True while the text filter is applied. The text filter only affects the card list.
        ''' </summary>
        Private lcFilterTxt As Boolean = False

        ''' <summary>
        ''' Pointer position at the last left-button press on either the card list or the grid,
        ''' relative to that control. The mouse-move handlers measure the drag distance from it.
        ''' </summary>
        Private _startPoint As Windows.Point

        ''' <summary>
        ''' Blocks a second DoDragDrop from starting while one is running. It is reset once
        ''' DoDragDrop returns.
        ''' </summary>
        Private _IsDragging As Boolean = False

        Public Sub New()

            InitializeComponent()

            ' Grid view is the starting mode. ChangeView reads these two flags to decide what to
            ' show.
            cmdViewInGrid.IsChecked = True

            cmdViewInCard.IsChecked = False

            AddHandler RadGridView.CellValidating, AddressOf RadGridView_CellValidating
            AddHandler RadGridView.Grouped, AddressOf RadGridView_Grouped

        End Sub

        ''' <summary>
        ''' Takes a new data set. Any active filters are cleared before the fields are replaced, so
        ''' the clearing code still works on the previous lists. Errors during that reset are
        ''' swallowed, so loading the new data always goes ahead.
        ''' </summary>
        Public Sub InitGui(ByVal ListDeviceSource As List(Of cDeviceSource),
                            ByVal ListDeviceSourcebyGroup As List(Of cDeviceSource),
                            ByVal ListConfigurator As Object,
                            ByVal ListIcon As List(Of cIcon))

            Try

                ' Unchecking a toggle that was checked fires its handler. That removes the
                ' Bus/Room/System column group, or for Group switches the grid back to the flat
                ' list.
                cmdGroupbyBus.IsChecked = False
                cmdGroupbyGroup.IsChecked = False
                cmdGroupbyRoom.IsChecked = False
                cmdGroupbySystem.IsChecked = False

                ' The delete handlers are called directly, with their own buttons as sender, to
                ' reuse their reset logic.
                If lcFilterConf Then
                    cmdDelFilter_Click(cmdDelFilter, Nothing)
                End If

                If Me.lcFilterTxt Then
                    cmdDelFiltertxt_Click(cmdDelFiltertxt, Nothing)
                End If

            Catch ex As Exception

            End Try

            ' ListConfigurator is declared As Object. It must really be a List(Of cItem), because
            ' this assignment converts it at run time.
            lcListConfigurator = ListConfigurator

            lcListDeviceSource = ListDeviceSource

            ' Grid, card and original fields start out pointing at the same list objects. An edit
            ' to an item is therefore seen through every field until a filter builds a separate
            ' list.
            lcListDeviceSourceCard = ListDeviceSource

            lcListDeviceSourcebyGroup = ListDeviceSourcebyGroup

            lcOriginalListDeviceSource = ListDeviceSource

            lcOriginalListDeviceSourcebyGroup = ListDeviceSourcebyGroup

            lcListIcon = ListIcon

            RadGridView.ShowGroupPanel = True

            ' Binds the flat list with the GroupDescri column hidden, and makes DeviceName and
            ' ID_ICON editable.
            ChangeDataSet(ListDeviceSource, ListDeviceSourcebyGroup, False)

            lstView.ItemsSource = lcListDeviceSourceCard

            lstView.Visibility = Visibility.Visible

            ' If the card panel's visual tree is not built yet, FindGrid returns Nothing and the
            ' column count is left as it is. lstView_SizeChanged recomputes it on every resize.
            CalcCols()


            ' The combo is rebuilt from scratch. Selecting index 0 fires
            ' cmbConfName_SelectionChanged, which loads the values for that configurator.
            cmbConfName.Items.Clear()

            If Not ListConfigurator Is Nothing Then

                cmbConfName.DisplayMemberPath = "Description"
                For Each item As Object In ListConfigurator
                    cmbConfName.Items.Add(item)
                Next

                If cmbConfName.Items.Count > 0 Then
                    cmbConfName.SelectedIndex = 0
                End If

            End If

            ' Both filters were cleared above, so neither delete button has anything to remove.
            cmdDelFilter.IsEnabled = False

            cmdDelFiltertxt.IsEnabled = False

            ' Reapplies the enabled state of the grouping and text-filter controls for whichever
            ' view is active.
            ChangeView()

        End Sub


        ''' <summary>
        ''' Empties both views by binding the grid to a new empty list and unbinding the cards. The
        ''' stored list fields are left as they are.
        ''' </summary>
        Public Sub Reset()
            Try

                Dim lcX As List(Of cDeviceSource)

                lcX = New List(Of cDeviceSource)

                RadGridView.ItemsSource = lcX

                lstView.ItemsSource = Nothing

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The grid and card toggles exclude each other: checking one unchecks the other, then
        ''' ChangeView switches the visible control.
        ''' </summary>
        Private Sub cmdViewInCard_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdViewInCard.Checked

            cmdViewInGrid.IsChecked = False

            ChangeView()

        End Sub

        Private Sub cmdViewInCard_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdViewInCard.Unchecked

        End Sub

        Private Sub cmdViewInGrid_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdViewInGrid.Checked

            cmdViewInCard.IsChecked = False

            ChangeView()

        End Sub

        Private Sub cmdViewInGrid_Unchecked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdViewInGrid.Unchecked

        End Sub

        ''' <summary>
        ''' The mode comes from cmdViewInGrid alone; anything other than True counts as card view.
        ''' Grid mode enables grouping and greys out the text-filter inputs, because that filter
        ''' only drives the cards. Card mode does the reverse.
        ''' </summary>
        Private Sub ChangeView()

            Dim ColBrush As SolidColorBrush

            If cmdViewInGrid.IsChecked = True Then

                RadGridView.Visibility = Visibility.Visible

                lstView.Visibility = Visibility.Hidden

                ' Setting IsChecked to the value it already has raises no Checked or Unchecked
                ' event, so these lines do not call back into ChangeView.
                cmdViewInGrid.IsChecked = True

                cmdViewInCard.IsChecked = False

                cmdGroupbyBus.IsEnabled = True

                cmdGroupbyGroup.IsEnabled = True

                cmdGroupbyRoom.IsEnabled = True

                cmdGroupbySystem.IsEnabled = True

                txtDeviceName.IsEnabled = False

                txtSystem.IsEnabled = False

                ColBrush = New SolidColorBrush

                ' This grey (192,192,192) marks inputs that cannot be edited.
                ' cmdAddFilterTxt_Click uses the same shade.
                ColBrush.Color = Color.FromRgb(192, 192, 192)

                txtDeviceName.Background = ColBrush

                txtSystem.Background = ColBrush

                cmdDelFiltertxt.IsEnabled = False

                cmdAddFilterTxt.IsEnabled = False

            Else

                RadGridView.Visibility = Visibility.Hidden

                lstView.Visibility = Visibility.Visible

                cmdViewInGrid.IsChecked = False

                cmdViewInCard.IsChecked = True

                ' Disabilito Raggruppamento per Bus|Room|Group|system
                cmdGroupbyBus.IsEnabled = False

                cmdGroupbyGroup.IsEnabled = False

                cmdGroupbyRoom.IsEnabled = False

                cmdGroupbySystem.IsEnabled = False

                txtDeviceName.IsEnabled = True

                txtSystem.IsEnabled = True

                txtSystem.Background = Brushes.White

                txtDeviceName.Background = Brushes.White

                ' In card mode exactly one of the add/delete text-filter buttons is enabled,
                ' chosen by whether a text filter is applied.
                If Me.lcFilterTxt Then

                    cmdDelFiltertxt.IsEnabled = True

                    cmdAddFilterTxt.IsEnabled = False
                Else

                    cmdDelFiltertxt.IsEnabled = False

                    cmdAddFilterTxt.IsEnabled = True

                End If

            End If

        End Sub

        ''' <summary>
        ''' IsGrouped picks which list to bind. Setting ItemsSource to Nothing first forces a full
        ''' rebind even if the same list instance is assigned again. The by-group list shows the
        ''' GroupDescri column and locks DeviceName and ID_ICON. Returns False if any step throws,
        ''' for example when a column with that unique name is missing.
        ''' </summary>
        Private Function ChangeDataSet(ByVal ListDeviceSource As List(Of cDeviceSource),
                                        ByVal ListDeviceSourcebyGroup As List(Of cDeviceSource),
                                        ByVal IsGrouped As Boolean) As Boolean

            Try

                If Not IsGrouped Then

                    ' The icon combo column gets lcListIcon in both modes.
                    cmbICON.ItemsSource = lcListIcon

                    RadGridView.ItemsSource = Nothing

                    RadGridView.ItemsSource = ListDeviceSource

                    RadGridView.Columns("GroupDescri").IsVisible = False

                    RadGridView.Columns("DeviceName").IsReadOnly = False

                    RadGridView.Columns("ID_ICON").IsReadOnly = False

                Else

                    cmbICON.ItemsSource = lcListIcon

                    RadGridView.ItemsSource = Nothing

                    RadGridView.ItemsSource = ListDeviceSourcebyGroup

                    RadGridView.Columns("GroupDescri").IsVisible = True

                    RadGridView.Columns("DeviceName").IsReadOnly = True

                    RadGridView.Columns("ID_ICON").IsReadOnly = True

                End If

                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function


        ''' <summary>
        ''' Card columns depend on the list box width, so each resize recomputes them.
        ''' </summary>
        Private Sub lstView_SizeChanged(sender As Object, e As Windows.SizeChangedEventArgs) Handles lstView.SizeChanged
            CalcCols()
        End Sub

#Region "Gestione Raggruppamento"

        ''' <summary>
        ''' One handler serves both Checked and Unchecked. It reads IsChecked from the late-bound
        ''' sender. The member string must equal the grid column's UniqueName, because ACTGrouping
        ''' looks the column up by it.
        ''' </summary>
        Private Sub cmdGroupbyBus_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdGroupbyBus.Checked, cmdGroupbyBus.Unchecked

            Try

                If sender.ischecked = True Then

                    ACTGrouping(True, "Bus")

                Else

                    ACTGrouping(False, "Bus")

                End If

            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Unlike the other toggles, Group changes the bound data source rather than adding a
        ''' column group on the flat list.
        ''' </summary>
        Private Sub cmdGroupbyGroup_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdGroupbyGroup.Checked, cmdGroupbyGroup.Unchecked

            Try

                If sender.ischecked = True Then

                    ManageGroupGrouping(Me.lcListDeviceSource, Me.lcListDeviceSourcebyGroup, True)

                Else

                    ManageGroupGrouping(lcListDeviceSource, lcListDeviceSourcebyGroup, False)

                End If

            Catch ex As Exception

            End Try

        End Sub

        Private Sub cmdGroupbyRoom_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdGroupbyRoom.Checked, cmdGroupbyRoom.Unchecked
            Try

                If sender.ischecked = True Then

                    ACTGrouping(True, "Room")

                Else

                    ACTGrouping(False, "Room")

                End If

            Catch ex As Exception

            End Try
        End Sub

        Private Sub cmdGroupbySystem_Checked(sender As Object, e As Windows.RoutedEventArgs) Handles cmdGroupbySystem.Checked, cmdGroupbySystem.Unchecked
            Try

                If sender.ischecked = True Then

                    ACTGrouping(True, "System")

                Else

                    ACTGrouping(False, "System")

                End If

            Catch ex As Exception

            End Try
        End Sub


        ''' <summary>
        ''' Action True adds a ColumnGroupDescriptor for column Member only if none exists, so
        ''' calling it twice with "Room" adds one group. Action False removes the first matching
        ''' descriptor. The whole method is skipped while lcACTColumnGroup is True. Returns False on
        ''' any error.
        ''' </summary>
        Private Function ACTGrouping(ByVal Action As Boolean, ByVal Member As String) As Boolean

            Try

                Dim lcColGroups As IEnumerable(Of ColumnGroupDescriptor)

                Dim lcColGroup As Telerik.Windows.Controls.GridView.ColumnGroupDescriptor

                If Not lcACTColumnGroup Then

                    ' The query is deferred and runs again on Count and on For Each. The As clause
                    ' casts every group descriptor, so a descriptor that is not a
                    ' ColumnGroupDescriptor throws and the method returns False.
                    lcColGroups = From myQuery As ColumnGroupDescriptor In RadGridView.GroupDescriptors.AsEnumerable
                                    Where myQuery.Column.UniqueName = Member
                                    Select myQuery

                    If lcColGroups.Count > 0 Then
                        If Not Action Then

                            For Each lcColGroup In lcColGroups

                                RadGridView.GroupDescriptors.Remove(lcColGroup)

                                ' Leaving the loop right after removing stops enumeration over
                                ' GroupDescriptors, which has just changed.
                                Exit For

                            Next
                        End If
                    ElseIf Action Then
                        lcColGroup = New ColumnGroupDescriptor
                        lcColGroup.Column = RadGridView.Columns(Member)
                        RadGridView.GroupDescriptors.Add(lcColGroup)
                    End If

                    ' Expands all groups after every call that is not suppressed, even when
                    ' nothing was added or removed.
                    RadGridView.ExpandAllGroups()
                End If

                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Rebinds the grid with Action choosing the by-group list (True) or the flat list (False).
        ''' It keeps the user's state across the rebind: it snapshots the group column names and
        ''' filter descriptors, rebinds, adds the filters back, then restores the groupings. For
        ''' example, with a Room grouping and Action True, the Room toggle is unchecked silently,
        ''' GroupDescri grouping is added, and the Room toggle is checked again. Its handler adds a
        ''' Room descriptor only if none remains.
        ''' </summary>
        Private Function ManageGroupGrouping(ByVal ListDeviceSource As List(Of cDeviceSource),
                                               ByVal ListDeviceSourcebyGroup As List(Of cDeviceSource),
                                               ByVal Action As Boolean) As Boolean

            Try

                Dim lcGrouping As IGroupDescriptor
                Dim lcGroupings As ArrayList
                Dim lcFilterings As IFilterDescriptor
                Dim lcFiltering As Telerik.Windows.Controls.GridView.ColumnFilterDescriptor
                Dim lcListFiltering As List(Of Telerik.Windows.Controls.GridView.ColumnFilterDescriptor)

                lcGroupings = New ArrayList

                For Each lcGrouping In RadGridView.GroupDescriptors

                    ' Only names are kept, because the descriptors are rebuilt afterwards through
                    ' the toggles or ACTGrouping.
                    lcGroupings.Add(CType(lcGrouping, Telerik.Windows.Controls.GridView.ColumnGroupDescriptor).Column.UniqueName)

                Next


                ' Filters are copied into a separate list before the rebind, then added back to
                ' FilterDescriptors after it.
                lcListFiltering = New List(Of Telerik.Windows.Controls.GridView.ColumnFilterDescriptor)

                For Each lcFilterings In RadGridView.FilterDescriptors

                    lcFiltering = CType(lcFilterings, ColumnFilterDescriptor)

                    lcListFiltering.Add(lcFiltering)

                Next


                If Action Then

                    Me.ChangeDataSet(ListDeviceSource, ListDeviceSourcebyGroup, True)

                Else

                    Me.ChangeDataSet(ListDeviceSource, ListDeviceSourcebyGroup, False)

                End If

                For Each lcFiltering In lcListFiltering

                    RadGridView.FilterDescriptors.Add(lcFiltering)

                Next

                ' The flag makes the Unchecked handlers below skip ACTGrouping, so unchecking a
                ' toggle only changes the button here.
                Me.lcACTColumnGroup = True

                cmdGroupbyBus.IsChecked = False
                cmdGroupbyRoom.IsChecked = False
                cmdGroupbySystem.IsChecked = False

                Me.lcACTColumnGroup = False

                If Action Then
                    ACTGrouping(True, "GroupDescri")
                End If

                For Each lcGroupName As Object In lcGroupings

                    Select Case lcGroupName.ToString.ToUpper

                        ' GROUPDESCRI is ignored here, so that grouping comes back only through
                        ' the Action branch above. Bus, Room and System are restored by checking
                        ' their toggles. Any other column name is regrouped directly by its
                        ' original name.
                        Case "GROUPDESCRI"
                        Case "BUS"
                            cmdGroupbyBus.IsChecked = True
                        Case "ROOM"
                            cmdGroupbyRoom.IsChecked = True
                        Case "SYSTEM"
                            cmdGroupbySystem.IsChecked = True
                        Case Else
                            ACTGrouping(True, lcGroupName)

                    End Select
                Next
                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

#End Region


#Region "Aggiornamento elementi"


        ''' <summary>
        ''' Sets DeviceName on every item with the given GUID, in each of the five list fields in
        ''' turn (steps 1 to 5). Fields often share lists or item objects, so the same item can be
        ''' set more than once, which changes nothing further. A field that is Nothing makes the
        ''' query throw, which returns False and skips the remaining steps.
        ''' </summary>
        Private Function UpDateDescriName(ByVal GUID As System.Guid, ByVal NewDescription As String) As Boolean

            Try

                Dim lcListToUpdate As List(Of cDeviceSource) = Nothing
                Dim StepUpdate As Integer
                StepUpdate = 1
                Do

                    Select Case StepUpdate
                        Case 1
                            lcListToUpdate = lcListDeviceSource

                        Case 2
                            lcListToUpdate = lcListDeviceSourceCard

                        Case 3
                            lcListToUpdate = lcListDeviceSourcebyGroup

                        Case 4
                            lcListToUpdate = lcOriginalListDeviceSource

                        Case 5
                            lcListToUpdate = lcOriginalListDeviceSourcebyGroup

                    End Select

                    Dim myqueryCdevices = From myQuery In lcListToUpdate
                           Where myQuery.GUID = GUID
                           Select myQuery

                    If myqueryCdevices.Count > 0 Then
                        For Each lcMyDevice In myqueryCdevices

                            lcMyDevice.DeviceName = NewDescription

                        Next
                    End If
                    StepUpdate = StepUpdate + 1

                Loop Until StepUpdate > 5

                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Walks the same five list fields as UpDateDescriName. For each matching GUID it sets
        ''' ID_ICON and the "SUBTYPE" entry of KConf.
        ''' </summary>
        Private Function UpdateSubType(ByVal GUID As System.Guid, ByVal ID_ICON As Integer, ByVal NewSUBTYPE As Integer)

            Try

                Dim lcListToUpdate As List(Of cDeviceSource) = Nothing
                Dim StepUpdate As Integer
                StepUpdate = 1
                Do

                    Select Case StepUpdate
                        Case 1
                            lcListToUpdate = Me.lcListDeviceSource

                        Case 2
                            lcListToUpdate = Me.lcListDeviceSourceCard

                        Case 3
                            lcListToUpdate = Me.lcListDeviceSourcebyGroup

                        Case 4
                            lcListToUpdate = Me.lcOriginalListDeviceSource

                        Case 5
                            lcListToUpdate = Me.lcOriginalListDeviceSourcebyGroup

                    End Select

                    Dim myqueryCdevices = From myQueryKO In lcListToUpdate
                                          Where myQueryKO.GUID = GUID
                                          Select myQueryKO

                    If myqueryCdevices.Count > 0 Then

                        For Each lcMyDevice In myqueryCdevices

                            lcMyDevice.ID_ICON = ID_ICON

                            ' Only this item's SUBTYPE assignment is abandoned if it throws.
                            ' ID_ICON stays set and the loop goes on.
                            Try

                                lcMyDevice.KConf("SUBTYPE") = NewSUBTYPE

                            Catch ex As Exception

                            End Try


                        Next
                    End If

                    StepUpdate = StepUpdate + 1

                Loop Until StepUpdate > 5

                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

#End Region

#Region "Filtraggio Configuratore"

        ''' <summary>
        ''' The selected configurator's Value becomes the key that is asked for through
        ''' FindConfValue. The returned items fill cmbConfValue sorted by Description, with the
        ''' first one selected. For example, items described "B" and "A" are listed A, B with A
        ''' selected.
        ''' </summary>
        Private Sub cmbConfName_SelectionChanged(sender As Object, e As Windows.Controls.SelectionChangedEventArgs) Handles cmbConfName.SelectionChanged

            Dim lcConf As String
            Dim lcItem As cItem
            Dim mylistConf As List(Of cItem)

            Try

                lcItem = cmbConfName.SelectedItem

                If lcItem Is Nothing Then
                    Exit Sub
                End If
                ' Estraggo la chiave da cercare nei valori
                lcConf = lcItem.Value

                ' Cleared before the event so values from the previous key never remain, even when
                ' the handler returns nothing.
                cmbConfValue.Items.Clear()
                ' Estraggo tutti i possibili values 
                mylistConf = Nothing

                RaiseEvent FindConfValue(lcConf, mylistConf)

                If Not mylistConf Is Nothing Then

                    If mylistConf.Count > 0 Then

                        cmbConfValue.DisplayMemberPath = "Description"

                        Dim _cConf = From myQuery In mylistConf
                                        Order By myQuery.Description
                                        Select myQuery

                        For Each lcitem In _cConf

                            cmbConfValue.Items.Add(lcitem)

                        Next

                        If cmbConfValue.Items.Count > 0 Then
                            cmbConfValue.SelectedIndex = 0
                        End If

                    End If

                End If

            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' The flag is set before ACTFilterConf because its card branch checks lcFilterConf to
        ''' decide whether to narrow the cards. If ACTFilterConf returns False (it catches its own
        ''' errors), the flag is reset and the buttons keep their state.
        ''' </summary>
        Private Sub cmdAddFilter_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdAddFilter.Click

            Try

                lcFilterConf = True

                If Not ACTFilterConf() Then
                    lcFilterConf = False
                    Exit Sub
                End If

            Catch ex As Exception

            End Try

            Me.cmbConfName.IsEnabled = False
            Me.cmbConfValue.IsEnabled = False

            cmdDelFilter.IsEnabled = True

            cmdAddFilter.IsEnabled = False

        End Sub

        ''' <summary>
        ''' Applies the current configurator key/value pair. A device is kept when one of its KConf
        ''' entries has that Key and that Value. FilterGrid narrows both working grid lists and
        ''' rebinds through ManageGroupGrouping, keeping grouping and grid filters. FilterCard
        ''' rebuilds the card list and, if a text filter is active, reapplies it on top. The
        ''' text-filter handlers call this with (False, True) to refresh only the cards. Returns
        ''' False if nothing is selected in either combo, since reading .value then throws.
        ''' </summary>
        Private Function ACTFilterConf(Optional ByVal FilterGrid As Boolean = True,
                                         Optional ByVal FilterCard As Boolean = True) As Boolean
            Try

                Dim lcConf As String, lcItem As String
                Dim lcqueryGrid As IEnumerable(Of cDeviceSource)
                Dim lcqueryCard As IEnumerable(Of cDeviceSource)

                lcConf = cmbConfName.SelectedItem.value

                lcItem = cmbConfValue.SelectedItem.value

                If FilterGrid Then

                    lcqueryGrid = From myQuery In lcListDeviceSource
                                    From myQueryBTKCONF In myQuery.KConf
                                    Where myQueryBTKCONF.Key = lcConf And myQueryBTKCONF.Value = lcItem
                                    Select myQuery

                    ' The filter runs on the current working list, not the original, and ToList
                    ' makes it a list separate from the originals.
                    Me.lcListDeviceSource = lcqueryGrid.ToList

                    lcqueryGrid = From myQuery In lcListDeviceSourcebyGroup
                                    From myQueryBTKCONF In myQuery.KConf
                                    Where myQueryBTKCONF.Key = lcConf And myQueryBTKCONF.Value = lcItem
                                    Select myQuery

                    Me.lcListDeviceSourcebyGroup = lcqueryGrid.ToList

                    ' Aggiorno il raggruppamento
                    If cmdGroupbyGroup.IsChecked = True Then

                        ManageGroupGrouping(Me.lcListDeviceSource, Me.lcListDeviceSourcebyGroup, True)

                    Else

                        ManageGroupGrouping(lcListDeviceSource, lcListDeviceSourcebyGroup, False)

                    End If

                End If

                If FilterCard Then

                    If Me.lcFilterConf Then
                        ' The cards always start from the unfiltered original, so configurator and
                        ' text filters combine cleanly however often this runs.
                        lcqueryCard = From myQuery In Me.lcOriginalListDeviceSource
                            From myQueryBTKCONF In myQuery.KConf
                            Where myQueryBTKCONF.Key = lcConf And myQueryBTKCONF.Value = lcItem
                            Select myQuery

                        Me.lcListDeviceSourceCard = lcqueryCard.ToList

                    Else
                        Me.lcListDeviceSourceCard = Me.lcOriginalListDeviceSource
                    End If


                    ' Verifico anche il filtro per testo
                    If Me.lcFilterTxt Then
                        ' The argument is read before ACTFilterTxt reassigns
                        ' lcListDeviceSourceCard, so the text filter narrows the configurator
                        ' result.
                        ACTFilterTxt(Me.txtSystem.Text, Me.txtDeviceName.Text, Me.lcListDeviceSourceCard)
                    End If

                    ' Aggiorno i dati per la Card
                    Me.lstView.ItemsSource = Nothing
                    Me.lstView.ItemsSource = Me.lcListDeviceSourceCard

                End If


                Return True
            Catch ex As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' Puts the grid lists back to the originals and rebinds, keeping the current grouping
        ''' mode. It then rebuilds the cards from the originals, with the text filter if one is
        ''' active. lcFilterConf is cleared only at the end, after the controls are re-enabled.
        ''' </summary>
        Private Sub cmdDelFilter_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdDelFilter.Click

            Try

                Me.lcListDeviceSource = Me.lcOriginalListDeviceSource

                Me.lcListDeviceSourcebyGroup = Me.lcOriginalListDeviceSourcebyGroup

                ' Aggiorno il raggruppamento
                If cmdGroupbyGroup.IsChecked = True Then

                    ManageGroupGrouping(Me.lcListDeviceSource, Me.lcListDeviceSourcebyGroup, True)

                Else

                    ManageGroupGrouping(lcListDeviceSource, lcListDeviceSourcebyGroup, False)

                End If

                If Me.lcFilterTxt Then

                    ' ACTFilterTxt sets lcListDeviceSourceCard itself. When both text boxes are
                    ' empty it takes none of its branches, so the card list keeps its previous
                    ' contents.
                    ACTFilterTxt(Me.txtSystem.Text, Me.txtDeviceName.Text, Me.lcOriginalListDeviceSource)

                Else
                    Me.lcListDeviceSourceCard = Me.lcOriginalListDeviceSource
                End If

                lstView.ItemsSource = lcListDeviceSourceCard


            Catch ex As Exception

            End Try

            Me.cmbConfName.IsEnabled = True
            Me.cmbConfValue.IsEnabled = True

            cmdDelFilter.IsEnabled = False

            cmdAddFilter.IsEnabled = True

            lcFilterConf = False

        End Sub

#End Region

#Region "Filtraggio per Testo"

        ''' <summary>
        ''' When a configurator filter is active, the card-only configurator refresh is run so both
        ''' filters are rebuilt from the originals. Otherwise the originals are filtered by text
        ''' directly. lcFilterTxt is set first because that refresh checks it.
        ''' </summary>
        Private Sub cmdAddFilterTxt_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdAddFilterTxt.Click

            Dim ColBrush As SolidColorBrush

            Try

                lcFilterTxt = True

                If lcFilterConf Then
                    ACTFilterConf(False, True)
                Else
                    ACTFilterTxt(Me.txtSystem.Text, Me.txtDeviceName.Text, Me.lcOriginalListDeviceSource)
                End If

            Catch ex As Exception

            End Try

            ' The text boxes are locked and greyed while the filter is applied, so the displayed
            ' criteria always match the cards shown.
            ColBrush = New SolidColorBrush

            cmdDelFiltertxt.IsEnabled = True

            cmdAddFilterTxt.IsEnabled = False

            ColBrush.Color = Color.FromRgb(192, 192, 192)

            txtDeviceName.Background = ColBrush

            txtDeviceName.IsEnabled = False

            txtSystem.IsEnabled = False

            txtSystem.Background = ColBrush

            txtDeviceName.Background = ColBrush

        End Sub


        ''' <summary>
        ''' Case-insensitive substring match, using ToUpper on both sides, against System,
        ''' DeviceName or both, depending on which arguments are non-empty. The result becomes the
        ''' new card list and is bound. For example, System "light" with an empty DeviceName keeps
        ''' an item whose System is "Lighting". With both arguments empty, nothing changes and the
        ''' method still returns True. An item whose System or DeviceName is Nothing makes the query
        ''' throw, which returns False.
        ''' </summary>
        Private Function ACTFilterTxt(ByVal System As String,
                                       ByVal DeviceName As String,
                                       ByVal ListDeviceSourceCard As List(Of cDeviceSource)) As Boolean

            Try

                Dim _cDevices As IEnumerable(Of cDeviceSource)

                If System <> "" And DeviceName = "" Then

                    _cDevices = From myQuery In ListDeviceSourceCard
                                        Where myQuery.System.ToUpper.Contains(System.ToUpper)
                                   Select myQuery

                    Me.lcListDeviceSourceCard = _cDevices.ToList

                    lstView.ItemsSource = lcListDeviceSourceCard

                ElseIf System = "" And DeviceName <> "" Then

                    _cDevices = From myQuery In ListDeviceSourceCard
                                        Where myQuery.DeviceName.ToUpper.Contains(DeviceName.ToUpper)
                                Select myQuery

                    Me.lcListDeviceSourceCard = _cDevices.ToList

                    lstView.ItemsSource = lcListDeviceSourceCard

                ElseIf System <> "" And DeviceName <> "" Then

                    _cDevices = From myQuery In ListDeviceSourceCard
                                        Where myQuery.DeviceName.ToUpper.Contains(DeviceName.ToUpper) And _
                               myQuery.System.ToUpper.Contains(System.ToUpper)
                                       Select myQuery

                    Me.lcListDeviceSourceCard = _cDevices.ToList

                    lstView.ItemsSource = lcListDeviceSourceCard

                End If

                Return True

            Catch ex As Exception

                Return False

            End Try

        End Function

        ''' <summary>
        ''' lcFilterTxt is cleared first so that the configurator refresh below does not reapply the
        ''' text filter. The cards end up configurator-filtered or fully unfiltered, and the text
        ''' boxes become editable and white again.
        ''' </summary>
        Private Sub cmdDelFiltertxt_Click(sender As Object, e As Windows.RoutedEventArgs) Handles cmdDelFiltertxt.Click

            Try

                Me.lcFilterTxt = False

                If Me.lcFilterConf Then
                    ACTFilterConf(False, True)

                Else
                    Me.lcListDeviceSourceCard = lcOriginalListDeviceSource

                    lstView.ItemsSource = Me.lcListDeviceSourceCard

                End If

            Catch ex As Exception

            End Try
            cmdDelFiltertxt.IsEnabled = False

            cmdAddFilterTxt.IsEnabled = True

            txtDeviceName.IsEnabled = True

            txtSystem.IsEnabled = True

            txtSystem.Background = Brushes.White

            txtDeviceName.Background = Brushes.White

            Me.lcFilterTxt = False

        End Sub

#End Region


#Region "DragandDrop Card"

        ''' <summary>
        ''' Starts a drag once the left button is held and the pointer has moved past the system
        ''' minimum drag distance, on either axis, from _startPoint. The element under the pointer
        ''' is hit-tested, and its DataContext must be a cDeviceSource. Only that device's GUID is
        ''' dragged, with the Copy effect. An empty spot returns Nothing from InputHitTest, and the
        ''' late-bound DataContext access then throws into the inner Catch.
        ''' </summary>
        Private Sub lstView_PreviewMouseMove(sender As System.Object,
                                                 e As System.Windows.Input.MouseEventArgs) Handles lstView.PreviewMouseMove

            Try

                Dim mylistbox As ListBox = TryCast(sender, ListBox)

                If mylistbox IsNot Nothing AndAlso e.LeftButton = MouseButtonState.Pressed And Not Me._IsDragging Then

                    Dim currentPoint As Windows.Point = e.GetPosition(sender)

                    If (Math.Abs(currentPoint.X - Me._startPoint.X) > SystemParameters.MinimumHorizontalDragDistance) _
                                                                       Or (Math.Abs(currentPoint.Y - Me._startPoint.Y) _
                                                                       > SystemParameters.MinimumVerticalDragDistance) Then

                        ' DoDragDrop does not return until the drop ends, so the flag covers the
                        ' whole operation and move events during the drag do not start another.
                        Me._IsDragging = True

                        Try

                            Dim _control As Object = mylistbox.InputHitTest(currentPoint)

                            Dim _source As cDeviceSource = TryCast(_control.datacontext, cDeviceSource)

                            ' Se non erro cade qua
                            If _source IsNot Nothing Then

                                ' Selects the card first, so the dragged card is also the selected
                                ' one.
                                mylistbox.SelectedItem = _source

                                Windows.DragDrop.DoDragDrop(mylistbox, _source.GUID, Windows.DragDropEffects.Copy)

                            End If

                        Catch ex As Exception

                        End Try


                        Me._IsDragging = False
                    End If
                End If
            Catch ex As Exception

            End Try

        End Sub


        ''' <summary>
        ''' Walks up the visual tree one parent at a time and returns the nearest ancestor of type
        ''' T, or Nothing when the root is reached without a match.
        ''' </summary>
        Public Shared Function FindParent(Of T As Class)(ByVal from As DependencyObject) As T

            Dim _result As T = Nothing

            Dim parent As DependencyObject = VisualTreeHelper.GetParent(from)

            If TypeOf parent Is T Then
                _result = TryCast(parent, T)
            ElseIf parent IsNot Nothing Then
                _result = FindParent(Of T)(parent)
            End If

            Return _result
        End Function

        ''' <summary>
        ''' Records where the press happened, relative to the list box. The mouse-move handler
        ''' measures the drag distance from this point.
        ''' </summary>
        Private Sub lstView_PreviewMouseLeftButtonDown(sender As System.Object,
                                                          e As System.Windows.Input.MouseButtonEventArgs) Handles _
                                                                                lstView.PreviewMouseLeftButtonDown

            Try

                Me._startPoint = e.GetPosition(sender)

            Catch ex As Exception

            End Try

        End Sub

#End Region

#Region "DragandDrop Grid"

        ''' <summary>
        ''' Same drag start as for the cards, but on the grid. The hit-tested element is a cell
        ''' inside a row, whose DataContext is the row's cDeviceSource. The payload is again the
        ''' GUID.
        ''' </summary>
        Private Sub RadGridView_PreviewMouseMove(sender As System.Object,
                                                  e As System.Windows.Input.MouseEventArgs) Handles RadGridView.PreviewMouseMove

            Try

                ' Qua arrivo anche con il drag and drop carico l oggetto dalla lista e non dalla oggetto GUI del processo corrente
                If e.LeftButton = MouseButtonState.Pressed And Not Me._IsDragging Then

                    Dim currentPoint As Windows.Point = e.GetPosition(sender)
                    If (Math.Abs(currentPoint.X - Me._startPoint.X) > SystemParameters.MinimumHorizontalDragDistance) _
                                                                       Or (Math.Abs(currentPoint.Y - Me._startPoint.Y) _
                                                                       > SystemParameters.MinimumVerticalDragDistance) Then

                        Me._IsDragging = True

                        Try

                            Dim mylistbox As RadGridView = TryCast(sender, RadGridView)

                            Dim _control As Object = mylistbox.InputHitTest(currentPoint)

                            Dim _source As cDeviceSource = TryCast(_control.datacontext, cDeviceSource)

                            ' Se non erro cade qua
                            If _source IsNot Nothing Then

                                mylistbox.SelectedItem = _source

                                Windows.DragDrop.DoDragDrop(mylistbox, _source.GUID, Windows.DragDropEffects.Copy)

                            End If

                        Catch ex As Exception

                        End Try

                        Me._IsDragging = False
                    End If
                End If
            Catch ex As Exception

            End Try

        End Sub

        ''' <summary>
        ''' Checks the immediate parent, then hands the rest of the climb to FindParent, so it
        ''' returns the same ancestor FindParent would.
        ''' </summary>
        Public Shared Function FindParentcDeviceSource(Of T As Class)(ByVal from As DependencyObject) As T

            Dim _result As T = Nothing

            Dim parent As DependencyObject = VisualTreeHelper.GetParent(from)

            If TypeOf parent Is T Then
                _result = TryCast(parent, T)
            ElseIf parent IsNot Nothing Then
                _result = FindParent(Of T)(parent)
            End If

            Return _result
        End Function

        Private Sub RadGridView_PreviewMouseLeftButtonDown(sender As System.Object,
                                                               e As System.Windows.Input.MouseButtonEventArgs) Handles _
                                                                                        RadGridView.PreviewMouseLeftButtonDown

            Try

                Me._startPoint = e.GetPosition(sender)

            Catch ex As Exception

            End Try

        End Sub

        Private Sub OnDropInfoGrid(ByVal sender As Object, ByVal e As DragDropEventArgs)

        End Sub

        Private Sub OnDropQueryGrid(ByVal sender As Object,
                                    ByVal e As DragDropQueryEventArgs)

        End Sub

        ''' <summary>
        ''' While a Telerik drag is in progress, shows a drag cue: the first selected grid item
        ''' rendered with the "ListTemplate" resource. With no selection, selection(0) throws and no
        ''' cue is set.
        ''' </summary>
        Private Sub OnDragInfoGrid(ByVal sender As Object, ByVal e As DragDropEventArgs)

            Try

                Dim grid = TryCast(sender, RadGridView)

                If (grid IsNot Nothing) And e.Options.Status = DragStatus.DragInProgress Then

                    Dim selection = grid.SelectedItems.ToList()

                    Dim adorner = New ContentControl()

                    adorner.ContentTemplate = TryCast(Me.Resources("ListTemplate"), DataTemplate)

                    adorner.Content = selection(0)

                    e.Options.DragCue = adorner

                End If

            Catch ex As Exception

            End Try

        End Sub


        ''' <summary>
        ''' Answers Telerik drag queries for the grid. A drag may start only from a GridViewRow
        ''' while the grid has a selection, and the payload is the first selected device's GUID. A
        ''' source that is not a row is refused. DropSourceQuery is always accepted. The other
        ''' statuses are left as received.
        ''' </summary>
        Protected Overridable Sub OnDragQueryGrid(ByVal sender As Object, ByVal e As DragDropQueryEventArgs)

            Try

                Select Case e.Options.Status

                    Case DragStatus.DragQuery

                        Dim source = TryCast(e.Options.Source, GridViewRow)

                        If (source IsNot Nothing) Then

                            Dim grid = TryCast(sender, RadGridView)

                            If (grid IsNot Nothing) Then

                                Dim selection = grid.SelectedItems.ToList()

                                If selection.Count > 0 Then

                                    ' The first selected item is converted to cDeviceSource
                                    ' implicitly. A selected item of another type throws and is
                                    ' refused in the Catch.
                                    Dim sourcedevice As cDeviceSource = selection.Item(0)

                                    e.QueryResult = True

                                    e.Handled = True

                                    e.Options.Payload = sourcedevice.GUID

                                End If

                            End If


                        Else
                            e.QueryResult = False
                            e.Handled = False
                        End If

                    Case DragStatus.DragInProgress
                    Case DragStatus.DragComplete
                    Case DragStatus.DragCancel
                    Case DragStatus.DropDestinationQuery

                    Case DragStatus.DropSourceQuery

                        e.QueryResult = True
                        e.Handled = True

                End Select

            Catch ex As Exception

                ' Any error during the query refuses the drag.
                e.QueryResult = False

            End Try

        End Sub

#End Region

        ''' <summary>
        ''' Follows a fixed template path down from the list box: Border, ScrollViewer,
        ''' ItemsPresenter, then the presenter's first child, expected to be a RadUniformGrid. If
        ''' any level differs, TryCast yields Nothing and the next member access throws, which is
        ''' caught and returns Nothing.
        ''' </summary>
        Private Function FindGrid(ByRef imagesListBox As ListBox) As Telerik.Windows.Controls.Primitives.RadUniformGrid

            Try

                Dim Border = TryCast(VisualTreeHelper.GetChild(imagesListBox, 0), Border)

                Dim ScroolV = TryCast(Border.Child, ScrollViewer)

                Dim presenter = TryCast(ScroolV.Content, ItemsPresenter)

                Dim uniformGrid = TryCast(VisualTreeHelper.GetChild(presenter, 0), Telerik.Windows.Controls.Primitives.RadUniformGrid)

                If TypeOf uniformGrid Is Telerik.Windows.Controls.Primitives.RadUniformGrid Then

                    Return uniformGrid

                Else

                    Return Nothing

                End If

            Catch ex As Exception

                Return Nothing

            End Try

        End Function

        ''' <summary>
        ''' Sets the card column count to 90% of the list width divided by 150, converted with CInt,
        ''' which rounds halves to even. For example, width 1000 gives 900/150 = 6 columns; width
        ''' 750 gives 4.5, which rounds to 4. Any width under about 83.4 gives 0. Returns False when
        ''' the panel cannot be found.
        ''' </summary>
        Private Function CalcCols() As Boolean

            Dim uniformGrid As Telerik.Windows.Controls.Primitives.RadUniformGrid = Nothing

            Try

                uniformGrid = FindGrid(lstView)

                If Not uniformGrid Is Nothing Then
                    uniformGrid.Columns = CInt(lstView.RenderSize.Width * 0.9 / 150)
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception

                Return False

            End Try

        End Function

#Region "GESTIONE LINGUISTICA"

        ''' <summary>
        ''' Must be set through the Localize property before ReloadLang. ReloadLang has no Try, so a
        ''' Nothing value throws to the caller.
        ''' </summary>
        Private lcLocalize As Localize
        ''' <summary>
        ''' Each resource key is the control name and property joined by a dot, matching the control
        ''' it fills.
        ''' </summary>
        Public Sub ReloadLang()
            ' Qua implemento il metodo che ricarica la lingua
            Me.cmdViewInGrid.ToolTip = lcLocalize.GetString("cmdViewInGrid.ToolTip")
            Me.cmdViewInCard.ToolTip = lcLocalize.GetString("cmdViewInCard.ToolTip")
            Me.cmdGroupbyBus.ToolTip = lcLocalize.GetString("cmdGroupbyBus.ToolTip")
            Me.cmdGroupbySystem.ToolTip = lcLocalize.GetString("cmdGroupbySystem.ToolTip")
            Me.cmdGroupbyRoom.ToolTip = lcLocalize.GetString("cmdGroupbyRoom.ToolTip")
            Me.cmdGroupbyGroup.ToolTip = lcLocalize.GetString("cmdGroupbyGroup.ToolTip")
            Me.lblDeviceName.Content = lcLocalize.GetString("lblDeviceName.Content")
            Me.lblSystem.Content = lcLocalize.GetString("lblSystem.Content")
            Me.cmdAddFilterTxt.ToolTip = lcLocalize.GetString("cmdAddFilterTxt.ToolTip")
            Me.cmdDelFiltertxt.ToolTip = lcLocalize.GetString("cmdDelFiltertxt.ToolTip")
            Me.lblConfigurators.Content = lcLocalize.GetString("lblConfigurators.Content")
            Me.cmdAddFilter.ToolTip = lcLocalize.GetString("cmdAddFilter.ToolTip")
            Me.cmdDelFilter.ToolTip = lcLocalize.GetString("cmdDelFilter.ToolTip")
            Me.Colgroup.Header = lcLocalize.GetString("Colgroup.Header")
            Me.ColDeviceName.Header = lcLocalize.GetString("ColDeviceName.Header")
            Me.ColDeviceDecription.Header = lcLocalize.GetString("ColDeviceDecription.Header")
            Me.ColDeviceCode.Header = lcLocalize.GetString("ColDeviceCode.Header")
            Me.ColSystem.Header = lcLocalize.GetString("ColSystem.Header")
            Me.ColBus.Header = lcLocalize.GetString("ColBus.Header")
            Me.ColRoom.Header = lcLocalize.GetString("ColRoom.Header")
            Me.cmbICON.Header = lcLocalize.GetString("cmbICON.Header")


            ' The manager is assigned on the LocalizationManager class itself, not on this grid.
            ' Then ControlName is set and the grid's template is removed and reapplied, which
            ' makes the grid rebuild its parts with the new strings.
            Telerik.Windows.Controls.LocalizationManager.Manager = lcLocalize.TelerikCustomLocalizationManager
            ' Questo è il codice per forzare il reload 
            Dim controlTemplate As ControlTemplate = Me.RadGridView.Template
            Me.lcLocalize.ControlName = "RadGridView"
            Me.RadGridView.Template = Nothing
            Me.RadGridView.Template = controlTemplate

        End Sub
        Public Property Localize As Localize
            Get
                Return lcLocalize
            End Get
            Set(ByVal value As Localize)
                lcLocalize = value
            End Set
        End Property

#End Region

    End Class
End Namespace
