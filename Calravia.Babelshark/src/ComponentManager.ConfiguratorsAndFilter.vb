' Builds configurator lists and per-context filter sets for ComponentManager.
' LoadAllConfiguratorFiltered and GetConfValuebyConfName walk the shared lcListBTDevice tree
' (devices, key objects, configurators) with LINQ and fill cItem lists: configurator names with
' descriptions, or the sorted values of one configurator name. LoadFilterbyCID_ID reads the filter
' XML from lcConfigFilePath, checks the application name and version, and turns the allowed
' key-object entries of the named component into cFilters kept in lcFilters. Each method catches
' its own exceptions and reports failure through its return value instead of throwing.
Imports System.Data.OleDb
Imports System.IO
Imports CalraVia.Core
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports System.Xml
Imports CyneVex


Partial Public Class ComponentManager
    Inherits GUIMasterComponent.GUIMasterComponent
    Implements GUIMasterComponent.Interfaces.IManageProjectXml

#Region "Constructor and variables interne..."



#End Region

#Region "User Function"

    ''' <summary>
    ''' Rebuilds lcListConfigurator from scratch, so an exception part-way leaves it holding only
    ''' the items added before the failure, and False is returned.
    ''' </summary>
    Private Function LoadAllConfiguratorFiltered(ByVal ListDeviceSource As List(Of cDeviceSource)) As Boolean
        Try
            lcListConfigurator = New List(Of cItem)

            If lcListDeviceSource.Count > 0 Then
                ' The configurators of the key objects of the given sources. A configurator found on
                ' several devices, objects or sources gives one row for each, so Distinct is applied
                ' below.
                Dim lcconfig = (From ldevice In lcListBTDevice
                    From lKo In ldevice.GetKeyObjects
                    From lconf In lKo.GetBTKConfs
                    Join Source In ListDeviceSource
                    On lKo.ID_RT_Object Equals Source.ID_RT_OBJECT
                    Select Name = lconf.Name, Desc = lconf.Desc)

                ' Count enumerates the join once; the Distinct loop below enumerates it a second
                ' time.
                If lcconfig.Count > 0 Then
                    For Each Itm In lcconfig.Distinct
                        Dim lc As New cItem
                        lc.Value = Itm.Name
                        lc.Description = Itm.Desc
                        lcListConfigurator.Add(lc)
                    Next
                End If
            End If
            ' True is also returned when nothing was added, so True means the query ran, not that
            ' configurators were found.
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ListConfiguratorValue is replaced by a new list, so the caller's old list is not modified;
    ''' on False it holds the values added before the failure.
    ''' </summary>
    Private Function GetConfValuebyConfName(ByVal ConfName As String, ByRef ListConfiguratorValue As List(Of cItem)) As Boolean

        Try
            ListConfiguratorValue = New List(Of cItem)

            ' Matches configurators by exact name across all devices, with no source filter;
            ' Distinct runs before OrderBy so each value appears once in sorted order.
            Dim confvalue = (From ldevice In lcListBTDevice
                From lKo In ldevice.GetKeyObjects
                From lconf In lKo.GetBTKConfs
                Where lconf.Name = ConfName
                Select (lconf.ConfValue)).Distinct.OrderBy(Function(value) value)

            If confvalue.Count > 0 Then
                For Each Itm In confvalue
                    Dim lc As New cItem
                    lc.Value = Itm
                    ' Right-aligns the value in 15 characters for display: "42" becomes 13 spaces
                    ' then "42". A value longer than 15 characters gives Space a negative count,
                    ' which throws, so the method returns False.
                    lc.Description = Space(15 - Len(Itm)) & Itm
                    ListConfiguratorValue.Add(lc)
                Next
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try

    End Function


#End Region

#Region "Filter Managment"

    ''' <summary>
    ''' Loads the filters of one application, version and context name from the filter XML into
    ''' lcFilters, returning FilterAlreadyLoaded, FilterLoaded or ErrorLoadFilter; any exception,
    ''' such as a non-numeric version or a missing attribute, ends in ErrorLoadFilter.
    ''' </summary>
    Private Function LoadFilterbyCID_ID(ByVal ContextType As Integer, ByVal AppName As String, ByVal AppVersion As String, ByVal ContextName As String) As enResultLoadFilterbyCID_ID


        Try

            'Controllo se è stato già caricato
            Dim lcFilterCustom = (From lfilter In lcFilters
                                  Where _
                                   lfilter.AppName = AppName And
                                    lfilter.AppVersion = AppVersion And
                                     lfilter.ContextName = ContextName And
                                      lfilter.ContextType = ContextType
                                  Select (lfilter)
            )
            ' A match on all four keys skips the file entirely. Otherwise lcFilters is emptied
            ' before the file is even checked, so only one application and context is held at a
            ' time and a failed load leaves it empty or partly filled.
            If lcFilterCustom.Count > 0 Then
                Return enResultLoadFilterbyCID_ID.FilterAlreadyLoaded
            End If

            'Resetto La collection
            lcFilters = New List(Of cFilters)

            'Costruisco il path xml
            Dim lcPathConfig As String = Path.Combine(lcConfigFilePath, lccXmlBabel_Filter_Name)
            If Not (File.Exists(lcPathConfig)) Then
                Return enResultLoadFilterbyCID_ID.ErrorLoadFilter
            End If

            Dim lcXdoc As XmlDocument = Nothing
            lcXdoc = New XmlDocument
            ' With no resolver the document is loaded without fetching external DTDs or entities.
            lcXdoc.XmlResolver = Nothing
            lcXdoc.Load(lcPathConfig)

            Dim lcAppXnode As XmlNode = Nothing
            ' Only the first appInfo node is read; if there is none the method falls through to
            ' ErrorLoadFilter.
            lcAppXnode = lcXdoc.SelectSingleNode("//babelshark_filter/app/appInfo")

            If lcAppXnode IsNot Nothing Then
                Dim lcValCtrl As Boolean = False

                ' If appInfo has no name child, the name check never runs and only the version
                ' decides.
                For Each appsnode As XmlNode In lcAppXnode.ChildNodes

                    Select Case appsnode.Name
                        Case "name"
                            If AppName.ToUpper = appsnode.InnerText.ToUpper Then
                            Else
                                ' A name that differs other than by case returns Nothing, the
                                ' enum's default value, before any version is read; lcFilters is
                                ' already empty at this point.
                                Return Nothing
                            End If
                        Case "versions"
                            For Each lcvxml As XmlNode In appsnode.ChildNodes
                                Select Case lcvxml.Name
                                    Case "version"
                                        ' Both sides are compared as numbers: AppVersion "3"
                                        ' matches a version node "3.0", and Val reads only the
                                        ' leading numeric part of the node text. Exit For leaves
                                        ' only this versions loop, so later appInfo children are
                                        ' still visited.
                                        If CType(AppVersion, Double) = Val(lcvxml.InnerText) Then
                                            lcValCtrl = True
                                            Exit For
                                        End If
                                End Select
                            Next


                    End Select

                Next


                ' lcValCtrl is True only when some version matched; otherwise the result is
                ' ErrorLoadFilter.
                If lcValCtrl Then
                    Dim lcContextAllowed As XmlNodeList = Nothing
                    ' Selects every allowed_ko under every context of the component whose name
                    ' attribute equals ContextName; other components are ignored.
                    Dim lcXPath As String = $"//babelshark_filter/app/components/component[@name='{ContextName}']/contexts/context/allowed_ko"

                    lcContextAllowed = lcXdoc.SelectNodes(lcXPath)
                    If lcContextAllowed IsNot Nothing Then
                        ' If no allowed_ko matched, nothing is added yet FilterLoaded is still
                        ' returned.
                        For Each lcnoderoot In lcContextAllowed

                            Dim lcParentNode As XmlNode = Nothing
                            lcParentNode = lcnoderoot.ParentNode
                            If lcParentNode IsNot Nothing Then

                                'Carico pageid e pagecid
                                Dim lcfilter As New cFilter
                                ' The parent is the context element, which must carry integer
                                ' pageId and pageCid attributes; a missing one throws and the load
                                ' ends in ErrorLoadFilter.
                                lcfilter.PageId = CInt(lcParentNode.Attributes("pageId").Value)
                                lcfilter.PageCid = CInt(lcParentNode.Attributes("pageCid").Value)

                                For Each lconf As XmlNode In lcnoderoot.ChildNodes
                                    Select Case lconf.Name
                                        Case "ko"
                                            ' Only the val attribute creates a cFilterKO, and its
                                            ' value must parse as Integer; a ko without val
                                            ' contributes nothing.
                                            For Each lcattrXml As XmlAttribute In lconf.Attributes
                                                Select Case lcattrXml.Name
                                                    Case "val"
                                                        Dim lcfilterKO As New cFilterKO
                                                        lcfilterKO.KO = CType(lcattrXml.Value, Integer)
                                                        For Each lcControls As XmlNode In lconf.ChildNodes
                                                            Select Case lcControls.Name
                                                                Case "controls"
                                                                    For Each lcControl As XmlNode In lcControls.ChildNodes
                                                                        Select Case lcControl.Name
                                                                            Case "control"
                                                                                Dim lcfilterKOControl As New cFilterKOControl
                                                                                For Each lcControlDetail As XmlNode In lcControl.ChildNodes
                                                                                    Select Case lcControlDetail.Name
                                                                                        Case "keyconf"
                                                                                            lcfilterKOControl.Keyconf = lcControlDetail.InnerText
                                                                                        Case "keyvalue"
                                                                                            lcfilterKOControl.Keyvalue = lcControlDetail.InnerText
                                                                                    End Select
                                                                                Next
                                                                                ' A control missing keyconf or keyvalue is still
                                                                                ' added with that field left unset.
                                                                                lcfilterKO.FilterKOControls.Add(lcfilterKOControl)
                                                                        End Select

                                                                    Next
                                                                Case "duplicate"
                                                                    For Each lcControl As XmlNode In lcControls.ChildNodes
                                                                        Select Case lcControl.Name
                                                                            Case "keyconf"
                                                                                Dim lcfilterKODuplicate As New cFilterKODuplicate
                                                                                lcfilterKODuplicate.Keyconf = lcControl.InnerText
                                                                                ' Each keyconf under duplicate becomes its own
                                                                                ' cFilterKODuplicate on the same key object.
                                                                                lcfilterKO.FilterKODuplicate.Add(lcfilterKODuplicate)
                                                                        End Select
                                                                    Next
                                                            End Select


                                                        Next
                                                        lcfilter.FilterKOs.Add(lcfilterKO)

                                                End Select
                                            Next
                                    End Select

                                Next

                                ' Each allowed_ko gets its own cFilters holding one cFilter, so
                                ' several entries in lcFilters can share the same four keys.
                                ' AppVersion is stored through CInt, so a fractional version
                                ' string is rounded to a whole number.
                                Dim lcNewFilters As New cFilters
                                lcNewFilters.AppName = AppName
                                lcNewFilters.AppVersion = CInt(AppVersion)
                                lcNewFilters.ContextName = ContextName
                                lcNewFilters.ContextType = ContextType
                                lcNewFilters.Filters.Add(lcfilter)
                                lcFilters.Add(lcNewFilters)
                            End If
                        Next
                        Return enResultLoadFilterbyCID_ID.FilterLoaded
                    End If
                    Return enResultLoadFilterbyCID_ID.ErrorLoadFilter
                End If
                Return enResultLoadFilterbyCID_ID.ErrorLoadFilter
            End If
            Return enResultLoadFilterbyCID_ID.ErrorLoadFilter
        Catch ex As Exception
            Return enResultLoadFilterbyCID_ID.ErrorLoadFilter
        End Try

    End Function
#End Region

End Class
