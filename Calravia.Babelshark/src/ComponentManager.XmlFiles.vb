' Looks up template items in the template XML file by page and item id/cid, grafts a chosen
' template item into the project XML held in lcPrjXmlDocument, and checks the conversion XML and a
' device's key/value configuration before a conversion runs. It also reads the icon folder from
' its own XML file and loads the language resources. The XML file paths are built from
' lcConfigFilePath and constant file names of ComponentManager, and the icon folder is resolved
' against lcBasePath. FindTemplate is meant to feed InsertItem2Project, which converts the project
' XmlDocument to LINQ to XML and back with the utility converters. The file and XML methods turn a
' missing file, a missing node or an exception into False or Nothing rather than throwing.
#Region " Option Statements "

Option Explicit On
Option Strict On
Option Infer Off

#End Region

#Region " Imports "
Imports System.Xml
Imports System.IO

Imports System.Xml.Linq

Imports CalraVia.Core.Resources
Imports CalraVia.Localization
Imports CalraVia.PlantDatabase
Imports CyneVex
Imports System.Collections.Generic

#End Region

#Region "BabelShark Component Manager Partial Class"

Partial Public Class ComponentManager
    Inherits CalraVia.GUIMasterComponent.GUIMasterComponent
    Implements CalraVia.GUIMasterComponent.Interfaces.IManageProjectXml


#Region " Variables - Private "


    'Database and other resources



#End Region

#Region "Gestione file xml - " 


    'Cerca elemento template
    Private Function FindTemplate(ByVal PageID As Integer, ByVal PageCID As Integer, ByVal ID4Find As Integer, ByVal CID4Find As Integer, ByRef XElementTemplate As XElement) As Boolean
        ' Searches every item under configuratore/gui/page for one whose page matches PageID and
        ' PageCID and whose own id and cid match ID4Find and CID4Find; on success the first match
        ' is returned through XElementTemplate, which is otherwise left as the caller passed it.
        Dim filePath As String

        Dim elemenTemplate As IEnumerable(Of XElement)

        ' The empty namespace makes these plain local names, so the lookups only match elements
        ' and attributes written without a namespace.
        Dim lcn As XNamespace = XNamespace.Get("")
        'Creo gli XName da utilizzare per l'accesso agli elementi del DOM
        Dim nsConfiguratore As XName = lcn.GetName("configuratore")
        Dim nsGUI As XName = lcn.GetName("gui")
        Dim nsPage As XName = lcn.GetName("page")
        Dim nsItem As XName = lcn.GetName("item")
        Dim nsID As XName = lcn.GetName("id")
        Dim nsCID As XName = lcn.GetName("cid")

        Try
            filePath = Path.Combine(lcConfigFilePath, ComponentManager.lccXmlBabel_Template_Name)

            If File.Exists(filePath) Then
                Dim lcDoc As XDocument
                lcDoc = XDocument.Load(filePath)

                ' Each page is paired with each of its item children, and VB's And evaluates all
                ' four attribute comparisons for every pair. The query is deferred, so it runs
                ' once for Count and again for the loop below.
                elemenTemplate = From Contanier In lcDoc.Descendants(nsConfiguratore).Elements(nsGUI).Elements(nsPage), myItem In Contanier.Elements(nsItem)
                          Where CoreExtension.Attribute(Contanier, nsID) = PageID _
                                And CoreExtension.Attribute(Contanier, nsCID) = PageCID _
                                And CoreExtension.Attribute(myItem, nsID) = ID4Find _
                                And CoreExtension.Attribute(myItem, nsCID) = CID4Find
                          Select myItem

                If elemenTemplate.Count > 0 Then 'Verifica se almeno esiste una struttura dati precedente                            
                    ' The loop returns on its first pass, so only the first matching item in
                    ' document order is used.
                    For Each myElem As XElement In elemenTemplate
                        XElementTemplate = myElem
                        Return True
                    Next
                Else
                    Return False
                End If
            Else
                Return False
            End If


        Catch ex As Exception
            Return False
        End Try
    End Function

    'Inserisce elemento xml nel progetto
    Private Function InsertItem2Project(ByVal PageID As Integer, ByVal PageCID As Integer, ByVal ID4Find As Integer, ByVal CID4Find As Integer, ByVal Numper_PageID As Integer, ByVal XElementTemplate As XElement) As Boolean
        ' Adds XElementTemplate as a new last child of the first page whose id and cid equal
        ' PageID and PageCID, then stores the edited tree back in lcPrjXmlDocument.
        Dim myXDocNew As XDocument

        Dim elementPrj As IEnumerable(Of XElement)

        Dim lcn As XNamespace = XNamespace.Get("")
        'Creo gli XName da utilizzare per l'accesso agli elementi del DOM
        Dim nsConfiguratore As XName = lcn.GetName("configuratore")
        Dim nsGUI As XName = lcn.GetName("gui")
        Dim nsPage As XName = lcn.GetName("page")
        Dim nsID As XName = lcn.GetName("id")
        Dim nsCID As XName = lcn.GetName("cid")
        Dim nsPageID As XName = lcn.GetName("pageID")


        Try
            ' Work happens on an XDocument copy; lcPrjXmlDocument changes only when the assignment
            ' inside the loop runs. If the conversion yields Nothing, the Descendants call throws
            ' and the Catch returns False.
            myXDocNew = XMLDocument2XDocument(lcPrjXmlDocument)

            ' Only -1 is handled; any other value returns False without touching the project.
            Select Case Numper_PageID
                Case -1 'Inserimento in pagina e nei contenitore
                    elementPrj = From Contanier In myXDocNew.Descendants(nsConfiguratore).Elements(nsGUI).Elements(nsPage)
                            Where CoreExtension.Attribute(Contanier, nsID) = PageID _
                                And CoreExtension.Attribute(Contanier, nsCID) = PageCID
                            Select Contanier

                    If elementPrj.Count > 0 Then 'Verifica se almeno esiste una struttura dati precedente                            
                        For Each myElem As XElement In elementPrj
                            ' The template element found by FindTemplate still has a parent in the
                            ' template document, so LINQ to XML adds a copy of it rather than
                            ' moving it.
                            myElem.Add(XElementTemplate)
                            lcPrjXmlDocument = XDocument2XMLDocument(myXDocNew)
                            Return True
                        Next
                    Else
                        Return False
                    End If

                Case Else
                    Return False

            End Select
        Catch ex As Exception
            Return False
        End Try

    End Function

    'Verifica che le configurazioni richieste dai controlli siano presenti nel dispositivo
    Private Function ValidateCaseConvert(ByVal DeviceSource As cDeviceSource, ByVal XmlNodeKO As XmlNode) As Object
        Try
            ' Walks the controls/control children of XmlNodeKO; each control must name a keyconf
            ' and keyvalue pair present in DeviceSource.KConf. The result is a boxed Boolean:
            ' False at the first control whose pair is missing, True when every control matched or
            ' there were none, and False on any exception.
            For Each koChild As XmlNode In XmlNodeKO.ChildNodes
                Select Case koChild.Name
                    Case "controls"
                        For Each controlNode As XmlNode In koChild.ChildNodes
                            Select Case controlNode.Name
                                Case "control"
                                    Dim keyConf As String = ""
                                    Dim keyValue As String = ""
                                    ' If keyconf or keyvalue appears more than once in a control,
                                    ' the last one read wins.
                                    For Each controlChild As XmlNode In controlNode.ChildNodes
                                        Select Case controlChild.Name
                                            Case "keyconf"
                                                keyConf = controlChild.InnerText
                                            Case "keyvalue"
                                                keyValue = controlChild.InnerText
                                        End Select
                                    Next

                                    Dim myQueryConf As IEnumerable(Of KeyValuePair(Of String, String))
                                    ' Key and value must both match; for example keyconf "A" with
                                    ' keyvalue "1" matches only a KConf entry whose key is "A" and
                                    ' whose value is "1".
                                    myQueryConf = From myConf In DeviceSource.KConf
                                                  Where myConf.Key = keyConf And myConf.Value = keyValue
                                                  Select myConf

                                    If myQueryConf.Count = 0 Then
                                        Return False
                                    End If
                            End Select
                        Next
                End Select
            Next

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Cerca il file XML della procedura di conversione da eseguire
    ''' </summary>
    Private Function ValidateConvertXMLFile(ByVal AppName As String) As Boolean
        Dim filePath As String

        ' Returns False if the conversion file is missing or cannot be loaded. When appInfo
        ' exists, each name child is compared with AppName ignoring case, so "Plant" matches
        ' "PLANT", and any mismatch returns False. If appInfo or its name child is absent, the
        ' file counts as valid.
        Try
            filePath = Path.Combine(lcConfigFilePath, ComponentManager.lccXmlBabel_Convert_Name)

            If File.Exists(filePath) Then
                ' Carica XML                
                Dim xDoc As XmlDocument = Nothing
                xDoc = New XmlDocument
                xDoc.Load(filePath)

                Dim appInfoElement As XmlNode = Nothing
                appInfoElement = xDoc.SelectSingleNode("//babelshark_convert/app/appInfo")

                If Not appInfoElement Is Nothing Then

                    For Each appInfoElementChild As XmlNode In appInfoElement.ChildNodes

                        Select Case appInfoElementChild.Name
                            Case "name"
                                If AppName.ToUpper() <> appInfoElementChild.InnerText.ToUpper Then
                                    Return False
                                End If


                        End Select

                    Next

                End If

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
    Private Function GetIconPath(ByRef IconPath As String) As Boolean
        Dim filePath As String

        Try
            ' Succeeds only when the icon XML file exists, contains babelShark/iconsRelativePath,
            ' and the folder it names, combined with lcBasePath, exists on disk; only then is
            ' IconPath written.
            filePath = Path.Combine(lcConfigFilePath, ComponentManager.lccXmlBabel_IconPath_Name)

            If File.Exists(filePath) Then
                ' Carica XML                
                Dim xDoc As XmlDocument = Nothing
                xDoc = New XmlDocument
                xDoc.Load(filePath)

                Dim iconsRelativePathElement As XmlNode = Nothing
                iconsRelativePathElement = xDoc.SelectSingleNode("//babelShark/iconsRelativePath")

                If Not iconsRelativePathElement Is Nothing Then

                    Dim xIconsPath As String = iconsRelativePathElement.InnerText
                    Dim xiconsRelativePath As String
                    ' Path.Combine returns xIconsPath unchanged when it is already rooted, so an
                    ' absolute path in the XML bypasses lcBasePath.
                    xiconsRelativePath = Path.Combine(lcBasePath, xIconsPath)
                    If Directory.Exists(xiconsRelativePath) Then
                        IconPath = xiconsRelativePath
                        Return True
                    End If

                End If


            End If

            Return False 'Se non è presente il file o qualcosa non va... generazione senza file XML
        Catch ex As Exception
            Return False 'Se non è presente il file o qualcosa non va... generazione senza file XML
        End Try


    End Function

    ''' <summary>
    ''' Legge la vista corrente nell'language manager
    ''' </summary>
    Public Function GetResourceManager(ByVal langCode As String) As CalraVia.Core.Resources.TxtResourceManager
        Try
            ' The string resource name is built from langCode, so "it" gives
            ' Calravia.Babelshark.strings.it, and the directory of the executing assembly is also
            ' passed to InitLanguage. A failure yields Nothing, so callers must check the result.
            Return LanguageManager.InitLanguage("Calravia.Babelshark.Resources", String.Format("Calravia.Babelshark.strings.{0}", langCode), langCode, System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly.Location))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


#End Region

#Region "UTILITY"

    Private Function CloneObject(ByVal obj As Object) As Object
        Try
            ' Makes a deep copy by binary-serializing obj into memory and reading it back; the
            ' whole object graph must be serializable, otherwise Nothing is returned. The Clone
            ' context state tells serialization callbacks that the stream is used for copying.
            Dim ms As New IO.MemoryStream()
            Dim sc As New System.Runtime.Serialization.StreamingContext(Runtime.Serialization.StreamingContextStates.Clone)
            Dim b As New Runtime.Serialization.Formatters.Binary.BinaryFormatter(Nothing, sc)
            b.Serialize(ms, obj)

            ' The stream must be rewound after writing, or Deserialize would start reading at its
            ' end.
            ms.Seek(0, IO.SeekOrigin.Begin)

            Return b.Deserialize(ms)

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#Region "DEBUG DEVICE"

    Private Sub DebugWriteAlldevice()
    End Sub

#End Region

    Private Function GetAumationAddress(ByVal conf_A As Integer, ByVal conf_PL As Integer) As String
        ' Joins conf_A and conf_PL with zero padding: a conf_PL above 9 gets a leading zero before
        ' conf_A unless conf_A is 10, and a smaller conf_PL gets a zero before it only when conf_A
        ' is 10. Examples: (3, 12) gives "0312", (10, 12) gives "1012", (10, 5) gives "1005", (3,
        ' 5) gives "35".
        Select Case conf_PL
            Case Is > 9
                Select Case conf_A
                    Case 10
                        Return CStr(conf_A) & CStr(conf_PL)
                    Case Else
                        Return "0" & CStr(conf_A) & CStr(conf_PL)
                End Select
            Case Else
                Select Case conf_A
                    Case 10
                        Return CStr(conf_A) & "0" & CStr(conf_PL)
                    Case Else
                        Return CStr(conf_A) & CStr(conf_PL)
                End Select
        End Select
    End Function

    Private Function XMLDocument2XDocument(ByVal xmlDocument As XmlDocument) As XDocument
        Try
            Dim xmlNodeReader As New XmlNodeReader(xmlDocument)
            ' MoveToContent skips the declaration, comments and processing instructions before the
            ' root element, so those are not carried into the XDocument.
            xmlNodeReader.MoveToContent()
            Return XDocument.Load(xmlNodeReader)
        Catch e As Exception
            Return Nothing
        End Try
    End Function

    Private Function XDocument2XMLDocument(ByVal XDocument As XDocument) As XmlDocument
        Try
            ' Builds a separate XmlDocument by reading through the XDocument, so later edits to
            ' one do not affect the other; any load error yields Nothing.
            Dim xmlDocument As XmlDocument = New XmlDocument()
            Dim xmlReader As XmlReader = XDocument.CreateReader()
            xmlDocument.Load(xmlReader)
            Return xmlDocument
        Catch e As Exception
            Return Nothing
        End Try
    End Function


#End Region

End Class


#End Region
