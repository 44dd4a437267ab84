' Matches the configured filters against the device sources and marks each matched device with the
' page contexts it belongs to. Where a filter lists duplicate keys, it also clones the device once
' per extra key, and then attaches visible icons to matching pages. ApplyFilterOverDevice writes
' ParentGUID and KeyConfDuplicate onto lcListDeviceSource. AlignListbyGroup then copies those
' values, and each device's page contexts, onto the entries of lcListDeviceSourcebyGroup.
' ValidateFilterXMLFile separately checks that the filter file on disk names the given
' application.
Imports System.Xml
Imports System.Xml.Linq
Imports System.Linq

Imports CalraVia.Core
Imports CalraVia.GUIMasterComponent
Imports CalraVia.GUIMasterComponent.BsModule
Imports CalraVia.GUIMasterComponent.Interfaces
Imports CalraVia.GUIMasterComponent.ConnectorHelper
Imports CalraVia.GUIMasterComponent.CustomComponent

Imports CalraVia.Babelshark.cPageControllers

Partial Public Class ComponentManager
    Inherits CalraVia.GUIMasterComponent.GUIMasterComponent
    Implements IManageProjectXml

#Region "Fields Property"

#End Region

    ''' <summary>
    ''' Returns True when all passes finish and False on any exception or failed clone; in both
    ''' False cases the devices keep whatever changes were made so far. When no filter matches,
    ''' every device is still left with empty page contexts and a cleared flag.
    ''' </summary>
    Private Function ApplyFilterOverDevice(ByVal ContextType As Integer, ByVal AppName As String, ByVal AppVersion As String, ByVal ContextName As String) As Boolean


        Try
            Dim myfilter As New cFilters
            Dim myfilterControl As New cFilter

            ' Resets every device first, so contexts and duplicate flags from an earlier call
            ' never carry over into this one.
            For Each myDevicesource As cDeviceSource In lcListDeviceSource

                myDevicesource.PagesContext.Clear()
                myDevicesource.GeneralFlag = False

            Next
            DebugWriteAlldevice()
            ' Deferred query: it is re-evaluated by Count and by each For Each below rather than
            ' stored once. A filter is selected only when context type, application name, version
            ' and filter name all match.
            Dim myfilters = From filters In lcFilters Where filters.FilterContext.ContextType = ContextType And filters.AppName = AppName And filters.AppVersion = AppVersion And filters.FilterContext.FilterName = ContextName Select filters
            If myfilters.Count > 0 Then

                For Each myfilter In myfilters

                    For Each myfilterControl In myfilter.Filters


                        ' First pass: for each KO entry, find the devices it controls and give
                        ' them the control's page context.
                        For Each myfilterKO In myfilterControl.FilterKOs

                            ' Devices with an empty ControlledGroup are excluded, so an empty KO
                            ' value never matches anything.
                            Dim res = From ts As cDeviceSource In lcListDeviceSource Where Not ts.ControlledGroup = String.Empty AndAlso ts.ControlledGroup = myfilterKO.KO
                            If res.Count > 0 Then
                                ' Default context to attach; it is replaced below when a device
                                ' already holds a page with the same PageCId.
                                Dim ContextFind As New cPageContext With {.PageCId = myfilterControl.PageCid, .PageId = myfilterControl.PageId}

                                If myfilterKO.FilterKOControls.Count > 0 Then

                                    ' Each KO control narrows this list in turn, keeping only
                                    ' devices that already hold a page whose ControlId equals its
                                    ' Keyvalue. With controls 5 then 7, a device must hold pages
                                    ' for both to survive.
                                    Dim myresList As List(Of cDeviceSource) = res.ToList

                                    For Each myfilterKOControl In myfilterKO.FilterKOControls
                                        Dim res2 = From ts As cDeviceSource In myresList From myPage In ts.PagesContext Where myPage.ControlId = myfilterKOControl.Keyvalue Select ts

                                        If res2.Count > 0 Then
                                            myresList = res2.ToList
                                        Else
                                            ' One unmatched control empties the result, and the
                                            ' remaining controls are skipped.
                                            myresList.Clear()
                                            Exit For
                                        End If
                                    Next
                                    If myresList.Count > 0 Then
                                        Dim RestartScan As Boolean
                                        ' Adding clones ends the current scan through Exit For,
                                        ' and the scan then starts again. Devices already flagged
                                        ' are skipped by the duplicate step, which lets the loop
                                        ' end.
                                        Do
                                            RestartScan = False
                                            For Each myres As cDeviceSource In myresList
                                                Dim pages = From myPage In myres.PagesContext Where myPage.PageCId = myfilterControl.PageCid

                                                ' Only the first matching page is taken, and it
                                                ' becomes ContextFind for the devices handled after
                                                ' this one.
                                                If pages.Count > 0 Then
                                                    For Each mypage1 In pages
                                                        ContextFind = mypage1
                                                        Exit For
                                                    Next
                                                Else

                                                    myres.PagesContext.Add(ContextFind)
                                                End If

                                                ' GeneralFlag makes each device go through the
                                                ' duplicate step at most once per call, even when
                                                ' several KOs reach it.
                                                If myfilterKO.FilterKODuplicate.Count > 0 And myres.GeneralFlag = False Then
                                                    myres.GeneralFlag = True

                                                    Dim SequentialNumber As Integer = 0
                                                    Dim myParentGuid As Guid = Guid.Empty
                                                    ' The first duplicate key stays on the original
                                                    ' device, and each later key produces a clone. With
                                                    ' keys A, B and C, the original gets A, and two
                                                    ' clones get B and C, both with ParentGUID set to
                                                    ' the original's GUID.
                                                    For Each myFilterKODuplicate In myfilterKO.FilterKODuplicate
                                                        SequentialNumber += 1
                                                        If SequentialNumber > 1 Then
                                                            Dim tempDeviceSource As cDeviceSource = Nothing
                                                            tempDeviceSource = DirectCast(CloneObject(myres), cDeviceSource)
                                                            ' A failed clone aborts the whole method with False.
                                                            If tempDeviceSource Is Nothing Then Return False
                                                            tempDeviceSource.GUID = Guid.NewGuid()
                                                            tempDeviceSource.KeyConfDuplicate = myFilterKODuplicate.Keyconf
                                                            tempDeviceSource.ParentGUID = myParentGuid

                                                            ' The clone joins the shared device list, which
                                                            ' AlignListbyGroup reads later through its
                                                            ' ParentGUID.
                                                            lcListDeviceSource.Add(tempDeviceSource)
                                                            RestartScan = True

                                                        Else
                                                            myParentGuid = myres.GUID
                                                            myres.KeyConfDuplicate = myFilterKODuplicate.Keyconf
                                                        End If
                                                    Next

                                                    If RestartScan Then Exit For
                                                End If


                                            Next
                                        Loop While RestartScan
                                    End If


                                Else
                                    ' Branch for KOs without controls: every device in the group
                                    ' gets the control's page context if it lacks one with the
                                    ' same PageCId and PageId.
                                    Dim RestartScan As Boolean
                                    Do
                                        RestartScan = False
                                        ' res is a live query over lcListDeviceSource. After a
                                        ' clone is added to that list, enumeration cannot go on,
                                        ' hence Exit For and the restart. The rescan also reaches
                                        ' the new clones, which carry the flag only if CloneObject
                                        ' copies it, since it is set before cloning.
                                        For Each myres As cDeviceSource In res

                                            Dim reslistDevice As List(Of cDeviceSource) = res.ToList

                                            Dim pages = From myPage In myres.PagesContext Where myPage.PageCId = ContextFind.PageCId AndAlso myPage.PageId = ContextFind.PageId


                                            If pages.Count <= 0 Then
                                                myres.PagesContext.Add(ContextFind)
                                            End If

                                            If myfilterKO.FilterKODuplicate.Count > 0 And myres.GeneralFlag = False Then
                                                myres.GeneralFlag = True

                                                Dim SequentialNumber As Integer = 0
                                                Dim myParentGuid As Guid = Guid.Empty

                                                For Each myFilterKODuplicate In myfilterKO.FilterKODuplicate
                                                    SequentialNumber += 1
                                                    If SequentialNumber > 1 Then

                                                        Dim tempDeviceSource As cDeviceSource = Nothing
                                                        tempDeviceSource = DirectCast(CloneObject(myres), cDeviceSource)
                                                        If tempDeviceSource Is Nothing Then Return False
                                                        tempDeviceSource.GUID = Guid.NewGuid()
                                                        tempDeviceSource.KeyConfDuplicate = myFilterKODuplicate.Keyconf
                                                        tempDeviceSource.ParentGUID = myParentGuid

                                                        lcListDeviceSource.Add(tempDeviceSource)
                                                        RestartScan = True

                                                    Else
                                                        myParentGuid = myres.GUID
                                                        myres.KeyConfDuplicate = myFilterKODuplicate.Keyconf
                                                    End If
                                                Next

                                                If RestartScan Then Exit For
                                            End If

                                        Next
                                    Loop While RestartScan
                                End If

                            End If

                        Next


                    Next
                Next

                ' Second pass, run only after all contexts and clones exist: make the KO's visible
                ' icon available on the matching pages.
                For Each myfilter In myfilters

                    For Each myfilterControl In myfilter.Filters


                        For Each myfilterKO In myfilterControl.FilterKOs

                            ' Only numeric Keyvalues are used, because they are compared to
                            ' integer ControlIds.
                            Dim myKOControls = From myKOControl In myfilterKO.FilterKOControls Where IsNumeric(myKOControl.Keyvalue) Select myKOControl

                            If myKOControls.Count > 0 Then
                                For Each myfilterKOControl In myKOControls
                                    Dim myKeyValue As Integer = CInt(myfilterKOControl.Keyvalue)
                                    ' The join yields one row per matching page, so a device with
                                    ' two matching pages appears twice. The Id check further down
                                    ' keeps its icons from being added twice.
                                    Dim res = From ts As cDeviceSource In lcListDeviceSource From myPage In ts.PagesContext Where myPage.PageCId = myfilterControl.PageCid AndAlso myPage.ControlId = myKeyValue Select ts

                                    If res.Count > 0 Then


                                        For Each devices As cDeviceSource In res
                                            Dim pages = From myPage In devices.PagesContext Where myPage.PageCId = myfilterControl.PageCid AndAlso myPage.ControlId = myKeyValue

                                            If pages.Count > 0 Then

                                                For Each mypage In pages

                                                    ' The icon must come from the device's own
                                                    ' AvailableIconFromDb. If it is absent there, the
                                                    ' page gets nothing.
                                                    Dim Icon = From myIcon In devices.AvailableIconFromDb Where myIcon.Id_Icon = myfilterKO.FilterIconVisible

                                                    If Icon.Count > 0 Then
                                                        For Each myicon1 In Icon
                                                            ' Adds the icon only when no icon with the same
                                                            ' Id_Icon is already on the page.
                                                            Dim res3 = From Icons As cIcon In mypage.AvailableIcon Where Icons.Id_Icon = myicon1.Id_Icon
                                                            If res3.Count = 0 Then
                                                                mypage.AvailableIcon.Add(myicon1)
                                                            End If
                                                        Next

                                                    End If
                                                Next

                                            End If
                                        Next
                                    End If

                                Next
                            End If
                        Next


                    Next
                Next

            End If
            DebugWriteAlldevice()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Depends on the ParentGUID and KeyConfDuplicate values written by the duplicate step of
    ''' ApplyFilterOverDevice. Returns False on any exception, with lcListDeviceSourcebyGroup
    ''' possibly half updated.
    ''' </summary>
    Private Function AlignListbyGroup() As Boolean
        Try
            ' Only clones carry a non-empty ParentGUID, so only they get a group entry copied
            ' here.
            For Each mydevice In lcListDeviceSource.Where(Function(x) Not x.ParentGUID = Guid.Empty)

                ' Finds the group entries that belong to the clone's parent, comparing
                ' ControlledGroup with the parent GUID.
                Dim findparent = From p In lcListDeviceSourcebyGroup Where p.ControlledGroup = mydevice.ParentGUID
                If findparent.Count > 0 Then
                    For Each p In findparent

                        ' Copies the first parent entry and re-keys it with the clone's GUID and
                        ' ParentGUID.
                        Dim myDeviceDuplicateParent As cDeviceSource = DirectCast(CloneObject(p), cDeviceSource)

                        myDeviceDuplicateParent.GUID = mydevice.GUID
                        myDeviceDuplicateParent.ParentGUID = mydevice.ParentGUID

                        lcListDeviceSourcebyGroup.Add(myDeviceDuplicateParent)
                        ' Stops right after the add, because findparent is a live query over the
                        ' list that was just extended; continuing the enumeration would fail.
                        Exit For
                    Next
                End If

            Next


            DebugWriteAlldevice()

            ' Pushes each device's page contexts, parent and duplicate key onto every group entry
            ' whose ControlledGroup equals that device's GUID.
            For Each mydevice In lcListDeviceSource

                Dim res1 = From D As cDeviceSource In lcListDeviceSourcebyGroup Where D.ControlledGroup = mydevice.GUID


                If res1.Count > 0 Then
                    For Each dev In res1
                        dev.PagesContext = mydevice.PagesContext
                        dev.ParentGUID = mydevice.ParentGUID
                        dev.KeyConfDuplicate = mydevice.KeyConfDuplicate

                    Next
                End If
            Next
            DebugWriteAlldevice()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the filter file exists, loads, has an appInfo node, and no "name"
    ''' child differs from AppName. A missing file, an absent node or a load error gives False.
    ''' </summary>
    Private Function ValidateFilterXMLFile(ByVal AppName As String) As Boolean

        Try
            Dim lcfilterfileName As String = System.IO.Path.Combine(lcConfigFilePath, lccXmlBabel_Filter_Name)
            If (System.IO.File.Exists(lcfilterfileName) = True) Then


                Dim FilterXml As XmlDocument = Nothing
                FilterXml = New XmlDocument()
                ' Stops the loader from resolving external DTDs or entities while reading the
                ' file.
                FilterXml.XmlResolver = Nothing
                FilterXml.Load(lcfilterfileName)
                Dim FilterXmlNode As System.Xml.XmlNode = Nothing
                ' Only the first appInfo found is checked, even if the file holds several app
                ' entries.
                FilterXmlNode = FilterXml.SelectSingleNode("//babelshark_filter/app/appInfo")
                If (Not FilterXmlNode Is Nothing) Then

                    For Each myFilter As XmlNode In FilterXmlNode.ChildNodes

                        ' Comparison ignores case via ToUpper. Every "name" child must match, and
                        ' other children are ignored.
                        Select Case myFilter.Name
                            Case "name"
                                If AppName.ToUpper <> myFilter.InnerText.ToUpper Then
                                    Return False
                                End If
                        End Select

                    Next
                Else
                    Return False
                End If

                ' An appInfo with no "name" child still passes.
                Return True

            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function

End Class
