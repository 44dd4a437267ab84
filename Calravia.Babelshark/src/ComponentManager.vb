' Host-facing manager for a plugin component that links an embedded WPF GUI to a project database
' and to XML filter and convert configuration files. The host drives it through
' IncomingCallHandler: INIT reads paths, language and theme, checks that the configuration folder
' holds the required files and runs ACTInit; CURRENTCONTEXT loads and applies the filter for the
' current application context, narrows the device-source lists to the selected ID/CID and hands
' them to the GUI; DRAGPOSITION converts a dragged device source into project XML and reports the
' change. A successful INIT must come first, because lcIsInited gates the other two calls. GUI
' events flow the other way: they rename key objects, change a device subtype in the database
' (which forces the next CURRENTCONTEXT to reapply the filter) or open another project database
' and rerun ACTInit. SetProjectXml supplies the document that DRAGPOSITION sends with its
' modification event.
Imports Calravia.Babelshark.GUI
Imports CalraVia.GUIMasterComponent
Imports CalraVia.GUIMasterComponent.Interfaces
Imports System.Xml
Imports CyneVex
Imports System.IO
Imports CyneVex.BTCommonLibrary
Imports CalraVia.GUI.Template.v2
Imports CalraVia.Core.CommonEnums
Imports CalraVia.PlantDatabaseManager
Imports System.Linq
Imports CalraVia.Magrathea.DataManager
Imports CalraVia.Magrathea
Imports Calravia.Babelshark.specProjXml
Imports Microsoft.Win32
Imports Telerik.Windows.Controls

Partial Public Class ComponentManager
    Inherits CalraVia.GUIMasterComponent.GUIMasterComponent
    Implements IManageProjectXml

#Disable Warning BC42105 ' La funzione non restituisce un valore su tutti i percorsi del codice
#Disable Warning BC42106 ' La funzione non restituisce un valore su tutti i percorsi del codice
#Disable Warning BC42105 ' La funzione non restituisce un valore su tutti i percorsi del codice
#Disable Warning BC42106 ' La funzione non restituisce un valore su tutti i percorsi del codice
    ''' <summary>
    ''' Backing field of the Gui property; it is created in the constructor and shared by every
    ''' handler that updates the view.
    ''' </summary>
    Private m_Gui As ComponentGUI
    ''' <summary>
    ''' contiene il project.xml su cui opera il plugin.
    ''' </summary>
    Private lcPrjXmlDocument As Xml.XmlDocument
    ''' <summary>
    ''' Devices whose key objects and configurations GUI_ChangeSubType edits and writes back through
    ''' the database connector; the lookup matches on ID_RT_Device.
    ''' </summary>
    Private lcListBTDevice As List(Of BTDevice)
    ''' <summary>
    ''' Full list of device sources searched by GUID for drag, rename and subtype requests, and
    ''' filtered by page context in CURRENTCONTEXT.
    ''' </summary>
    Private lcListDeviceSource As List(Of cDeviceSource)
    ''' <summary>
    ''' Grouped counterpart of lcListDeviceSource; CURRENTCONTEXT filters it by the same ID/CID rule
    ''' and passes it to the GUI as a separate list.
    ''' </summary>
    Private lcListDeviceSourcebyGroup As List(Of cDeviceSource)


    ''' <summary>
    ''' Configurator items passed to the GUI together with the selected device sources after
    ''' LoadAllConfiguratorFiltered succeeds.
    ''' </summary>
    Private lcListConfigurator As List(Of cItem)
    Private lcListIcon As List(Of cIcon) = New List(Of cIcon)
    Private lcFilters As List(Of cFilters) = New List(Of cFilters)
    ''' <summary>
    ''' Log setting taken from the "log" entry of the INIT parameters.
    ''' </summary>
    Private lcLog As Integer
    Private lcLanguage As String
    Private lcThemeParser As BTThemeParser
    Private lcConfigFilePath As String
    Private lcBasePath As String
    ''' <summary>
    ''' Project identifier set by INIT and replaced when the user opens another database from the
    ''' GUI.
    ''' </summary>
    Private lcProjectGuid As Guid
    ''' <summary>
    ''' File names resolved against lcConfigFilePath; ValidationDataInput requires the filter,
    ''' convert and BabelShark.xml files to exist there.
    ''' </summary>
    Private Const lccXmlBabel_Filter_Name As String = "babelshark_filter.xml"
    Private Const lccXmlBabel_Convert_Name As String = "babelshark_convert.xml"
    Private Const lccXmlBabel_Template_Name As String = "project_template.xml"
    Private Const lccXmlBabel_Project_Name As String = "project.xml"
    Private Const lccXmlBabel_IconPath_Name As String = "BabelShark.xml"
    Private lcLocalize As Localize
    ''' <summary>
    ''' True only between a successful INIT and DISPOSE; CURRENTCONTEXT and DRAGPOSITION do nothing
    ''' while it is False.
    ''' </summary>
    Private lcIsInited As Boolean = False
    ''' <summary>
    ''' Set after a subtype is saved to the database, so that the next CURRENTCONTEXT treats an
    ''' already loaded filter as newly loaded and applies it again; that call resets it.
    ''' </summary>
    Private lcSubTypeChanged As Boolean = False

#Enable Warning BC42105 ' La funzione non restituisce un valore su tutti i percorsi del codice
#Enable Warning BC42106 ' La funzione non restituisce un valore su tutti i percorsi del codice
#Enable Warning BC42105 ' La funzione non restituisce un valore su tutti i percorsi del codice
#Enable Warning BC42106 ' La funzione non restituisce un valore su tutti i percorsi del codice

    ''' <summary>
    ''' Creates the GUI and subscribes to its four events before anything else runs; exceptions
    ''' during construction are caught and discarded.
    ''' </summary>
    Public Sub New(ByVal langCode As String, ByVal themeParser As BTThemeParser, ByVal basePath As String)
        Try
            m_Gui = New ComponentGUI
            lcBasePath = basePath
            ' The Gui property returns m_Gui, which was assigned on the line above, so the
            ' handlers attach to this instance.
            AddHandler Gui.FindConfValue, AddressOf Gui_FindConfValue
            AddHandler Gui.ChangeDeviceName, AddressOf Gui_ChangeDeviceName
            AddHandler Gui.ChangeSubType, AddressOf GUI_ChangeSubType
            AddHandler Gui.ButtonOpenClicked, AddressOf GUI_ButtonOpenClicked
            ' The same Localize object is shared with the GUI; later language changes update it
            ' and reassign it.
            lcLocalize = New Localize()
            m_Gui.Localize = lcLocalize
        Catch ex As Exception

        End Try

    End Sub

    Public Property Gui() As ComponentGUI
        Get
            Return m_Gui
        End Get
        Private Set(ByVal value As ComponentGUI)
            m_Gui = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps the document that DRAGPOSITION later sends with RaiseGMCProjectModifiedEvent; the
    ''' action and additional parameters do not affect what is stored.
    ''' </summary>
    Public Sub SetProjectXml(ByVal sender As Object, ByVal projectXml As System.Xml.XmlDocument,
                             ByVal action As CalraVia.Core.CommonEnums.SetProjectXmlAction,
                             ByVal additionalParameters As System.Collections.Generic.Dictionary(Of String, Object)) _
                        Implements CalraVia.GUIMasterComponent.Interfaces.IManageProjectXml.SetProjectXml

        Try
            ' The assignment copies only the reference, so later changes to the document are seen
            ' by both this class and the caller.
            lcPrjXmlDocument = projectXml
        Catch ex As Exception
            lcPrjXmlDocument = Nothing
        End Try
    End Sub


    ''' <summary>
    ''' Dispatches host calls by key. returnValue carries a RetValueError code and the function
    ''' result reports the outcome; any exception inside, such as a missing parameter key, ends in
    ''' GenericError with Failed.
    ''' </summary>
    Public Overrides Function IncomingCallHandler(ByVal methodKey As String, ByVal parameters As Dictionary(Of String, Object),
                                                   ByRef returnValue As Object) As CalraVia.GUIMasterComponent.IncomingCallResult
        Try
            returnValue = Nothing

            ' Upper-casing makes the keys case-insensitive, so "init" and "Init" both reach the
            ' INIT branch.
            Select Case methodKey.ToUpper
                Case "CHANGELANGUAGE"
                    ' Switches the shared Localize object to the new language and makes the GUI
                    ' reload its texts; it does not require a prior INIT.
                    lcLanguage = parameters.Item("langCode").ToString()
                    lcLocalize.Language = lcLanguage
                    lcLocalize.BttreeResourceManager = GetResourceManager(lcLanguage)
                    m_Gui.Localize = lcLocalize
                    m_Gui.ReloadLang()
                Case "DISPOSE"
                    lcIsInited = False
                Case "INIT"
                    ' The parameter values are assigned without explicit conversion, so a value of
                    ' the wrong type fails at run time and is reported as GenericError by the
                    ' outer handler.
                    lcLog = parameters.Item("log")
                    lcLanguage = parameters.Item("LanguageCodes")
                    lcThemeParser = parameters("btThemeParser")
                    lcConfigFilePath = parameters("ConfigFilePath")
                    lcProjectGuid = parameters("ProjectGuid")
                    Dim lRet As ComponentManager.RetValueError
                    ' Passing an empty application name limits validation to the folder and the
                    ' three files, because no application is known yet.
                    lRet = ValidationDataInput(lcConfigFilePath, "")
                    If lRet = RetValueError.Noerror Then
                        Dim init As Boolean = ACTInit()
                        If init Then
                            Try
                                ' A failure while applying the theme or the language is swallowed,
                                ' and INIT still reports success because ACTInit already
                                ' succeeded.
                                lcThemeParser.ApplyTheme(Gui)
                                lcLocalize.Language = lcLanguage
                                lcLocalize.BttreeResourceManager = GetResourceManager(lcLanguage)
                                m_Gui.Localize = lcLocalize
                                m_Gui.ReloadLang()
                                m_Gui.Reset()
                            Catch ex As Exception

                            End Try
                            lcIsInited = True
                            returnValue = RetValueError.Noerror
                            Return IncomingCallResult.Success
                        Else
                            returnValue = RetValueError.ErrorDuringInit
                            Return IncomingCallResult.Error
                        End If
                    Else
                        returnValue = lRet
                        Return IncomingCallResult.Error
                    End If

                Case "CURRENTCONTEXT"
                    Dim caseResult As Integer
                    If lcIsInited Then
                        Dim MySelectedId As Integer
                        Dim MySelectedCID As Integer
                        Dim ContextType As Integer
                        Dim ContextName As String
                        Dim AppName As String
                        Dim AppVersion As String
                        ' All six values must be present; paramList is indexed by "ID" and "CID"
                        ' to identify the page context the user selected.
                        ContextType = CInt(parameters.Item("ContextType"))
                        ContextName = CStr(parameters.Item("ContextName"))
                        AppName = CStr(parameters.Item("AppName"))
                        AppVersion = CStr(parameters.Item("AppVersion"))
                        MySelectedId = CInt(parameters.Item("paramList")("ID"))
                        MySelectedCID = CInt(parameters.Item("paramList")("CID"))

                        Dim lRet As ComponentManager.RetValueError
                        lRet = ValidationDataInput(lcConfigFilePath, AppName)
                        If lRet = RetValueError.Noerror Then
                            Dim lResultLoad As ComponentManager.enResultLoadFilterbyCID_ID
                            lResultLoad = LoadFilterbyCID_ID(ContextType, AppName, AppVersion, ContextName)
                            ' When a subtype change is pending, an already loaded filter is
                            ' promoted to FilterLoaded so that ApplyFilterOverDevice and
                            ' AlignListbyGroup run again with the new database values.
                            If lResultLoad = ComponentManager.enResultLoadFilterbyCID_ID.FilterAlreadyLoaded And lcSubTypeChanged Then
                                lResultLoad = ComponentManager.enResultLoadFilterbyCID_ID.FilterLoaded
                                lcSubTypeChanged = False
                            End If

                            Select Case lResultLoad
                                Case ComponentManager.enResultLoadFilterbyCID_ID.ErrorLoadFilter
                                    returnValue = RetValueError.ErrorDuringSetCurrentContext
                                    Return IncomingCallResult.Error
                                ' With the filter already applied and no pending subtype change,
                                ' the lists built earlier are reused as they stand.
                                Case ComponentManager.enResultLoadFilterbyCID_ID.FilterAlreadyLoaded
                                Case ComponentManager.enResultLoadFilterbyCID_ID.FilterLoaded
                                    caseResult = ApplyFilterOverDevice(ContextType, AppName, AppVersion, ContextName)
                                    ' ApplyFilterOverDevice signals success with -1; any other
                                    ' value aborts the call with ErrorDuringSetCurrentContext.
                                    If caseResult = -1 Then
                                        ' Negating a Boolean gives 1 for True and 0 for False, so
                                        ' a successful AlignListbyGroup yields 1, the If treats it
                                        ' as true, and the Select is left to continue with the
                                        ' selection.
                                        caseResult = -(AlignListbyGroup())
                                        If caseResult Then
                                            Exit Select
                                        Else
                                            returnValue = RetValueError.ErrorDuringSetCurrentContext
                                            Return IncomingCallResult.Error
                                        End If
                                    Else
                                        returnValue = RetValueError.ErrorDuringSetCurrentContext
                                        Return IncomingCallResult.Error
                                    End If
                            End Select

                            Dim lcListDeviceSourceSelected As New List(Of cDeviceSource)


                            ' The query pairs each device source with each of its page contexts,
                            ' so a source with two contexts matching the ID/CID appears twice;
                            ' Distinct below keeps one entry per source.
                            Dim lsCDS = From rootDS In lcListDeviceSource, conf In rootDS.PagesContext
                                        Where conf.ID = MySelectedId And conf.CID = MySelectedCID
                                        Select rootDS

                            If lsCDS.Count > 0 Then
                                lcListDeviceSourceSelected = lsCDS.Distinct.ToList

                                For Each cdeviceSources In lcListDeviceSourceSelected

                                    Dim lsconfig = From codeviceSources In cdeviceSources.PagesContext
                                                   Where codeviceSources.ID = MySelectedId And codeviceSources.CID = MySelectedCID
                                                   Select codeviceSources

                                    If lsconfig.Count > 0 Then
                                        For Each cPageContexts In lsconfig
                                            ' Icons defined on the matching page context take
                                            ' precedence over those read from the database; if
                                            ' several contexts match, the last one in the loop
                                            ' decides.
                                            If cPageContexts.AvailableIcon.Count > 0 Then
                                                cdeviceSources.AvailableIcon = cPageContexts.AvailableIcon
                                            Else
                                                cdeviceSources.AvailableIcon = cdeviceSources.AvailableIconFromDb
                                            End If

                                        Next
                                    End If

                                Next

                            Else
                                lcListDeviceSourceSelected.Clear()
                            End If

                            Dim lcListDeviceSourcebyGroupSelected As New List(Of cDeviceSource)


                            ' Applies the same ID/CID rule to the grouped list, without the icon
                            ' handling done for the full list.
                            Dim lsCDS_grp = From rootDS In lcListDeviceSourcebyGroup, conf In rootDS.PagesContext
                                            Where conf.ID = MySelectedId And conf.CID = MySelectedCID
                                            Select rootDS

                            If lsCDS_grp.Count > 0 Then
                                lcListDeviceSourcebyGroupSelected = lsCDS_grp.Distinct.ToList
                            Else
                                lcListDeviceSourcebyGroupSelected.Clear()
                            End If
                            ' Configurators are loaded only for the selected device sources; on -1
                            ' the GUI is rebuilt with the selected lists, the configurators and
                            ' lcListIcon.
                            caseResult = LoadAllConfiguratorFiltered(lcListDeviceSourceSelected)
                            If caseResult = -1 Then
                                m_Gui.InitGui(lcListDeviceSourceSelected, lcListDeviceSourcebyGroupSelected, lcListConfigurator, lcListIcon)
                                returnValue = RetValueError.Noerror
                                Return IncomingCallResult.Success
                            Else
                                returnValue = RetValueError.ErrorDuringSetCurrentContext
                                Return IncomingCallResult.Error
                            End If
                        Else
                            returnValue = lRet
                            Return IncomingCallResult.Error
                        End If

                    End If
                Case "DRAGPOSITION"
                    If lcIsInited Then
                        Dim SelectedRowID As Guid
                        Dim ContextType As Integer
                        Dim ContextName As String
                        Dim AppName As String
                        Dim AppVersion As String
                        Dim MySelectedDeviceSourceID As Integer
                        Dim MySelectedCID As Integer
                        Dim SelectedPageID As Integer
                        Dim SelectedSquare As Integer
                        Dim SelectedLastItemID As Integer
                        ContextType = CInt(parameters.Item("ContextType"))
                        ContextName = CStr(parameters.Item("ContextName"))
                        AppName = CStr(parameters.Item("AppName"))
                        AppVersion = CStr(parameters.Item("AppVersion"))
                        MySelectedDeviceSourceID = CInt(parameters.Item("paramList")("ID"))
                        MySelectedCID = CInt(parameters.Item("paramList")("CID"))
                        SelectedPageID = CInt(parameters.Item("paramList")("PageId"))
                        SelectedSquare = CInt(parameters.Item("paramList")("Square"))
                        SelectedLastItemID = CInt(parameters.Item("paramList")("LastItemID"))
                        ' RowId identifies the dragged row by the GUID of a device source in
                        ' lcListDeviceSource, while paramList gives the page, square and last item
                        ' at the drop target.
                        SelectedRowID = CType(parameters.Item("RowId"), Guid)

                        Dim lRet As ComponentManager.RetValueError
                        lRet = ValidationDataInput(lcConfigFilePath, AppName)
                        If lRet = RetValueError.Noerror Then
                            ' Only the first matching device source is processed, because both
                            ' outcomes of the loop body return.
                            Dim result = From cds In lcListDeviceSource Where cds.GUID = SelectedRowID Select cds
                            If result.Count > 0 Then
                                For Each lcDeviceSource In result
                                    Dim key_object As Integer
                                    key_object = lcDeviceSource.Key_Object
                                    Dim caseResult As Integer
                                    Dim lRetLog As String = ""
                                    ' GetXmlConvert receives the device source's Key_Object
                                    ' together with the drop position, and fills lRetLog with text
                                    ' for the modification event.
                                    caseResult = GetXmlConvert(lcDeviceSource, ContextName, AppName, AppVersion, MySelectedDeviceSourceID, MySelectedCID, key_object, SelectedPageID, SelectedSquare, SelectedLastItemID, lRetLog)
                                    If caseResult = -1 Then
                                        Dim lmList As New List(Of String)
                                        lmList.Add(lRetLog)

                                        ' The event sends the document last given by
                                        ' SetProjectXml, with the single log line from
                                        ' GetXmlConvert.
                                        Me.RaiseGMCProjectModifiedEvent(Me, lcPrjXmlDocument, lmList, Nothing)
                                        returnValue = RetValueError.Noerror
                                        Return IncomingCallResult.Success
                                    Else
                                        returnValue = RetValueError.ErrorDuringDragPosition
                                        Return IncomingCallResult.Failed
                                    End If
                                Next
                            End If
                        Else
                            returnValue = lRet
                            Return IncomingCallResult.Error
                        End If
                    End If

                ' Unknown keys report NotImplemented, with GenericError in returnValue.
                Case Else
                    returnValue = RetValueError.GenericError
                    Return IncomingCallResult.NotImplemented
            End Select
        Catch ex As Exception
            returnValue = RetValueError.GenericError
            Return IncomingCallResult.Failed
        End Try
        ' Reached when CURRENTCONTEXT or DRAGPOSITION runs before INIT, when DRAGPOSITION finds no
        ' device source with the given GUID, or after CHANGELANGUAGE and DISPOSE; returnValue then
        ' stays Nothing.
        Return IncomingCallResult.Success
    End Function


    ''' <summary>
    ''' Returns the same ComponentGUI instance created in the constructor on every call.
    ''' </summary>
    Public Overrides Function GetWpfControlGUI() As System.Windows.Controls.UserControl
        Return Gui
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and the first failure decides the code: the folder, then
    ''' BabelShark.xml, the filter file and the convert file. Only with a non-empty application name
    ''' are the filter and convert entries for that application also checked.
    ''' </summary>
    Private Function ValidationDataInput(ByVal ConfigFilePath As String, ByVal AppName As String) As RetValueError
        Try
            If Not (Directory.Exists(ConfigFilePath)) Then
                Return RetValueError.GenericError
            End If
            If Not (File.Exists(Path.Combine(ConfigFilePath, lccXmlBabel_IconPath_Name))) Then
                Return RetValueError.BabelSharkConfigFileNotFound
            End If
            If Not (File.Exists(Path.Combine(ConfigFilePath, lccXmlBabel_Filter_Name))) Then
                Return RetValueError.BabelSharkFilterFileNotFound
            End If
            If Not (File.Exists(Path.Combine(ConfigFilePath, lccXmlBabel_Convert_Name))) Then
                Return RetValueError.BabelSharkConvertFileNotFound
            End If
            If AppName <> "" Then
                If Not (ValidateFilterXMLFile(AppName)) Then
                    Return RetValueError.AppNameFilterNotFound
                End If
                If Not (ValidateConvertXMLFile(AppName)) Then
                    Return RetValueError.AppNameConvertNotFound
                End If
            End If
            Return RetValueError.Noerror
        Catch ex As Exception
            Return RetValueError.GenericError
        End Try
    End Function

#Region "GUI_EVENTS"

    ''' <summary>
    ''' gestisce l'evento della gui in cui è richiesta la bonifica della configurazione.
    ''' </summary>
    Private Sub Gui_FindConfValue(ByVal ConfName As String, ByRef ListConfigurator As System.Collections.Generic.List(Of cItem))
        Dim lCaseResult As Integer

        Try
            ' Negation turns the Boolean result into 1 on success and 0 on failure. The list
            ' reference received from the GUI is passed on unchanged, and exceptions are
            ' discarded.
            lCaseResult = -(GetConfValuebyConfName(ConfName, ListConfigurator))
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Renames the key object of the device source with the given GUID through the database
    ''' connector, using ID_RT_OBJECT as the key. Result reflects the last update and stays
    ''' unchanged when no source matches.
    ''' </summary>
    Private Sub Gui_ChangeDeviceName(ByVal GUID As Guid, ByVal NewDecription As String, ByRef Result As Boolean)
        Try
            Dim result_ = From cds In lcListDeviceSource Where cds.GUID = GUID Select cds

            If result_.Count > 0 Then
                For Each lcDeviceSource In result_

                    Dim key_object As Integer
                    key_object = lcDeviceSource.ID_RT_OBJECT
                    Dim actCI As ConnectorInterface = DatabaseManager.GetInstance().ConnectorInterface
                    Dim ci As ConnectorInterface.enUpdateKeyObject = actCI.UpdateKeyObject(key_object, NewDecription, Nothing, "")
                    If ci = ConnectorInterface.enUpdateKeyObject.NoError Then
                        Result = True
                    Else
                        Result = False
                    End If

                Next
            End If

        Catch ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Writes a new subtype into every configuration of the matching key object, for example 3
    ''' becomes the string "3", then saves the whole device. Result and lcSubTypeChanged are set
    ''' only when the update reports NoError.
    ''' </summary>
    Private Sub GUI_ChangeSubType(ByVal GUID As Guid, ByVal NewSUBTYPE As Integer, ByRef Result As Boolean)
        Try
            Dim result_ = From cds In lcListDeviceSource Where cds.GUID = GUID Select cds

            If result_.Count > 0 Then
                For Each lcDeviceSource In result_
                    Dim ID_RT_DEVICE = lcDeviceSource.ID_RT_DEVICE
                    Dim ID_RT_OBJECT = lcDeviceSource.ID_RT_OBJECT

                    ' Devices are matched to the source through ID_RT_DEVICE, and their key
                    ' objects through ID_RT_OBJECT.
                    Dim deviceL = From cdl In lcListBTDevice Where cdl.ID_RT_Device = ID_RT_DEVICE Select cdl
                    If deviceL.Count > 0 Then
                        For Each dev In deviceL
                            Dim confs = From keyObj In dev.GetKeyObjects, conf In keyObj.GetBTKConfs
                                        Where keyObj.ID_RT_Object = ID_RT_OBJECT
                                        Select conf

                            If confs.Count > 0 Then
                                For Each conf In confs
                                    conf.ConfValue = CStr(NewSUBTYPE)
                                Next
                                Dim actCI As ConnectorInterface = DatabaseManager.GetInstance().ConnectorInterface
                                Dim ci As ConnectorInterface.enRetriveUpdateDevice = actCI.UpdateDevice(dev)
                                If ci = ConnectorInterface.enRetriveUpdateDevice.NoError Then
                                    lcSubTypeChanged = True
                                    Result = True
                                End If
                            End If
                            ' Only the first device matching the ID is updated, whether or not it
                            ' had matching configurations.
                            Exit For

                        Next
                    End If
                Next
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub GUI_ButtonOpenClicked(sender As Object)
        Try

            ' This is the Microsoft.Win32 dialog. When the user cancels, FileName stays empty,
            ' which the check below uses to skip loading.
            Dim OFD As New OpenFileDialog()
            OFD.Filter = "DB file (*.db)|*.db"
            OFD.Title = "Open Database"
            OFD.CheckFileExists = True
            OFD.ShowDialog()
            Dim path As String = OFD.FileName
            If path <> "" Then
                Dim adds As Integer
                Dim actCI As ConnectorInterface = DatabaseManager.GetInstance().ConnectorInterface
                Dim projGuid As Guid
                ' On success LoadProject returns the new project identifier through projGuid, and
                ' the component is then initialised again for it.
                Dim loadResult = actCI.LoadProject(path, projGuid)
                If loadResult = ConnectorInterface.enLoadProject.NoError Then
                    lcProjectGuid = projGuid
                    ' As in Gui_FindConfValue, negation maps True to 1 and False to 0, so 0 means
                    ' ACTInit failed and the user is warned.
                    adds = -(ACTInit())
                    If adds = 0 Then
                        MsgBox("Error during init project", MsgBoxStyle.Exclamation, "Warning")
                    End If
                Else
                    MsgBox("Error during load project", MsgBoxStyle.Exclamation, "Warning")
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub

#End Region
End Class
