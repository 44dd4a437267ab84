' Converts one Babelshark device source into a project item by following the rules in a conversion
' XML file. GetXmlConvert loads that file from the configuration folder and checks that its
' appInfo name and versions match the running application. It then selects the keyObj entries for
' the given component context, page and key object. For each entry that ValidateCaseConvert
' accepts, it reads the target item cid and id and asks FindTemplate for the item template. It
' fills square, itemID and the description element, then rewrites template elements by each conf
' rule's match type using the source's KConf pairs. The filled template goes to
' InsertItem2Project; the first successful insertion returns True with an XPath in XPathAdd, and
' every other outcome, exceptions included, returns False.
Imports System.Xml
Imports System.Security.Cryptography
Imports CalraVia.GUIMasterComponent
Imports System.IO
Imports System.IO.Compression
Imports CalraviaConfUtil.DeviceConfigurator
Imports Telerik.Windows.Controls
Imports CalraVia.Core
Imports CalraVia.PlantDatabaseManager
Imports System.Text.RegularExpressions
Imports <xmlns:ns="babel_sets_xml.xsd">
Imports System.Collections
Imports CalraviaConfUtil
Imports CalraVia.Interfaces
Imports CalraVia.Common
Imports CalraVia.Common.Device
Imports System.ComponentModel
Imports System.Windows.Threading
Imports CalraVia.Lumi.Config
Imports System.Xml.Linq
Imports CalraVia.Lumi.Component
Imports CyneVex


Partial Public Class ComponentManager
    Inherits Global.CalraVia.GUIMasterComponent.GUIMasterComponent
    Implements Global.CalraVia.GUIMasterComponent.Interfaces.IManageProjectXml
    ''' <summary>
    ''' Returns True only after an item has been inserted, and only on that path is XPathAdd
    ''' assigned. Square and LastItemID feed the template's square and itemID elements, and
    ''' Numper_PageID is passed through to InsertItem2Project. The page, context and key object
    ''' arguments select both the conversion rules and the template. A -1 from each helper means
    ''' continue; any other value drops the current keyObj entry and moves to the next.
    ''' </summary>
    Private Function GetXmlConvert(ByVal myDeviceSource As cDeviceSource, ByVal ContextName As String, ByVal AppName As String, ByVal AppVersion As String, ByVal PageID As Integer, ByVal PageCID As Integer, ByVal Key_Object As Integer, ByVal Numper_PageID As Integer, ByVal Square As Integer, ByVal LastItemID As Integer, ByRef XPathAdd As String) As Boolean
        Try

            ' The file name is combined with the configuration folder held in fields of the class;
            ' when the file is absent the method falls straight through to Return False.
            Dim lcXmlBabel_Convert As String = IO.Path.Combine(lcConfigFilePath, lccXmlBabel_Convert_Name)
            If IO.File.Exists(lcXmlBabel_Convert) = True Then
                Dim myXmlConvertion As XmlDocument = Nothing
                myXmlConvertion = New XmlDocument
                ' Load throws on malformed XML; the outer Catch turns that into a False result
                ' instead of an error.
                myXmlConvertion.Load(lcXmlBabel_Convert)
                ' Carica prima il file per controllare se è nuova versione o vecchia versione.
                ' Se il file è nella vecchia versione allora esce senza conversione
                Dim myAppInfoNode As XmlNode = Nothing
                ' The leading // lets the babelshark_convert element sit anywhere in the document,
                ' and only the first appInfo found is examined; without appInfo no conversion is
                ' attempted.
                myAppInfoNode = myXmlConvertion.SelectSingleNode("//babelshark_convert/app/appInfo")
                If myAppInfoNode IsNot Nothing Then
                    ' Set only when a version entry matches, so a file whose name matches but
                    ' whose versions do not still returns False.
                    Dim myFindAppAndVersion As Boolean = False
                    ' Children are visited in document order, so a name mismatch returns False
                    ' whether it comes before or after the versions list; a file without a name
                    ' element skips the name check entirely.
                    For Each child1 As XmlNode In myAppInfoNode.ChildNodes
                        Select Case child1.Name
                            Case "name"
                                ' Comparison ignores case: AppName "Babel" matches
                                ' <name>BABEL</name>.
                                If AppName.ToUpper() = child1.InnerText.ToUpper() Then

                                Else
                                    Return False
                                End If
                            Case "versions"
                                For Each child2 As XmlNode In child1.ChildNodes
                                    Select Case child2.Name
                                        Case "version"
                                            ' AppVersion is a String compared with the Double
                                            ' returned by Val, so the test is numeric: "2.10"
                                            ' matches <version>2.1</version>, Val reads only
                                            ' leading digits so "2.1beta" counts as 2.1, and a
                                            ' non-numeric AppVersion fails its conversion and ends
                                            ' in the Catch.
                                            If AppVersion = Microsoft.VisualBasic.Val(child2.InnerText) Then
                                                myFindAppAndVersion = True
                                                ' Exit For leaves only the versions loop; the loop
                                                ' over appInfo children keeps going, so a later name
                                                ' element is still checked.
                                                Exit For
                                            End If
                                    End Select
                                Next
                        End Select
                    Next
                    If myFindAppAndVersion Then
                        ' Controlla in quale ramo è di appartenenza
                        Dim lcXpathConvert As String
                        ' Values are placed into the expression as plain text: ContextName
                        ' "Light", PageID 3, PageCID 7 and Key_Object 5 select
                        ' component[@name='Light']/contexts/context[@pageId='3' and
                        ' @pageCid='7']/keyObj[@ko='5']. ContextName must not contain an
                        ' apostrophe, since it would close the quoted literal and the XPath error
                        ' ends as False.
                        lcXpathConvert = String.Format("//babelshark_convert/app/components/component[@name='{0}']/contexts/context[@pageId='{1}' and @pageCid='{2}']/keyObj[@ko='{3}']", ContextName, PageID, PageCID, Key_Object)
                        Dim nodeListCont As XmlNodeList = Nothing
                        ' SelectNodes returns an empty list when nothing matches, in which case
                        ' the loop below does not run and the method returns False.
                        nodeListCont = myXmlConvertion.SelectNodes(lcXpathConvert)
                        If nodeListCont IsNot Nothing Then
                            ' Several keyObj entries may match; they are tried in document order
                            ' and the first one that gets inserted ends the method, so later
                            ' entries are not applied.
                            For Each Item As XmlNode In nodeListCont
                                Dim UseConversion As Integer
                                ' Only a result of -1 lets this entry be converted; any other
                                ' value skips to the next keyObj.
                                UseConversion = ValidateCaseConvert(myDeviceSource, Item)
                                If UseConversion = -1 Then
                                    ' Convert babelshark to Lumi
                                    Dim lcKeyDescription As String = ""
                                    ' The description text names the template element that will
                                    ' receive the device name; when it is missing, or reading it
                                    ' fails, lcKeyDescription stays empty and no element gets the
                                    ' device name.
                                    Try
                                        Dim nodeMyDesc As XmlNode = Nothing
                                        nodeMyDesc = Item.SelectSingleNode("description")
                                        If nodeMyDesc IsNot Nothing Then
                                            lcKeyDescription = nodeMyDesc.InnerText
                                        End If
                                    Catch ex As Exception
                                    End Try
                                    Dim nodeMyObjInfo As XmlNode = Nothing
                                    ' componentObj gives the cid and id of the template item to
                                    ' copy; an entry without it is skipped.
                                    nodeMyObjInfo = Item.SelectSingleNode("componentObj")
                                    If nodeMyObjInfo IsNot Nothing Then
                                        ' Both start at -1 so a missing cid or id fails the check
                                        ' below; Val yields 0 for empty or non-numeric text, so
                                        ' such text passes as 0 instead of failing.
                                        Dim lcCID As Integer = -1
                                        Dim lcID As Integer = -1
                                        For Each child1 As XmlNode In nodeMyObjInfo.ChildNodes
                                            Select Case child1.Name
                                                Case "cid"
                                                    lcCID = Microsoft.VisualBasic.Val(child1.InnerText)
                                                Case "id"
                                                    lcID = Microsoft.VisualBasic.Val(child1.InnerText)
                                            End Select
                                        Next
                                        ' Both values must be zero or greater; And evaluates both
                                        ' sides, which makes no difference for these integer
                                        ' comparisons.
                                        If lcCID >= 0 And lcID >= 0 Then
                                            Dim myXmlTmp As XElement = Nothing
                                            ' Trova il Template dell'item
                                            UseConversion = FindTemplate(PageID, PageCID, lcID, lcCID, myXmlTmp)
                                            If UseConversion = -1 Then
                                                ' Copy and change template
                                                For Each childItem As XNode In myXmlTmp.Nodes()
                                                    Dim myChildXmlElement As System.Xml.Linq.XElement = TryCast(childItem, XElement)
                                                    ' Cases are tested in order, so if the description
                                                    ' text is square or itemID that element gets the
                                                    ' earlier value, not the device name.
                                                    Select Case myChildXmlElement.Name.LocalName
                                                        Case "square"
                                                            myChildXmlElement.Value = Square
                                                        Case "itemID"
                                                            ' New item numbers continue after the last used one:
                                                            ' LastItemID 41 writes 42, stored as element text.
                                                            myChildXmlElement.Value = (LastItemID + 1)
                                                        ' An empty description matches no element, since
                                                        ' element local names cannot be empty.
                                                        Case lcKeyDescription
                                                            myChildXmlElement.Value = myDeviceSource.DeviceName
                                                    End Select
                                                Next
                                                Dim nodeConfList As XmlNodeList = Nothing
                                                ' Only conf elements directly under the keyObj entry
                                                ' are read; with none, the template is inserted with
                                                ' just the fields set above.
                                                nodeConfList = Item.SelectNodes("conf")
                                                If nodeConfList IsNot Nothing AndAlso nodeConfList.Count > 0 Then
                                                    ' These values are declared outside the conf loop,
                                                    ' so a conf that omits matchtype, conf, value or
                                                    ' key_conf keeps the value read from the previous
                                                    ' conf.
                                                    Dim MyBabelsharkToLumiMatchType As String = ""
                                                    ' L'oggetto MATCH TYPE indica come creare la coppia KEY:VALUE per fare il match con i dati di BabelShark.
                                                    Dim lcBabelsharkConfType As String = ""
                                                    Dim lcBabelsharkTypeConf As String = ""
                                                    Dim lcBabelsharkTypeValue As String = ""
                                                    Dim lcLumiKeyConf As String = ""
                                                    ' Each conf is applied to the template as soon as it
                                                    ' is read, so when two confs target the same
                                                    ' key_conf element the later one's value remains.
                                                    For Each conf As XmlNode In nodeConfList
                                                        For Each child1 As XmlNode In conf.ChildNodes
                                                            Select Case child1.Name
                                                                ' In <MATCHTYPE> c'è indicato quale tipo di lavorazione deve fare la conversione dei dati.
                                                                ' 0 Assegna il valore indicato in <VALUE> nei dati di Lumi.
                                                                ' 1 Assegna il valore della KeyConf di Babelshark rispetto alla <KEY_CONF> nella KeyConf di Lumi.
                                                                ' 2 Restituisce il valore composto dai valori definiti in <CONF> e definiti nell'attributo <CONF.TYPE>
                                                                Case "matchtype"
                                                                    MyBabelsharkToLumiMatchType = child1.InnerText
                                                                Case "conf"
                                                                    ' The text of the inner conf element is the KConf
                                                                    ' key used by match type 1; its type attribute picks
                                                                    ' the composition rule used by match type 2.
                                                                    lcBabelsharkTypeConf = child1.InnerText
                                                                    ' Solo se serve.
                                                                    For Each attrib As XmlAttribute In child1.Attributes
                                                                        Select Case attrib.Name
                                                                            Case "type"
                                                                                lcBabelsharkConfType = attrib.Value
                                                                        End Select
                                                                    Next

                                                                Case "value"
                                                                    lcBabelsharkTypeValue = child1.InnerText
                                                                Case "key_conf"
                                                                    lcLumiKeyConf = child1.InnerText
                                                            End Select
                                                        Next
                                                        ' A matchtype other than 0, 1 or 2, or none at all,
                                                        ' leaves the template unchanged for this conf.
                                                        Select Case MyBabelsharkToLumiMatchType
                                                            Case "0"
                                                                ' Every direct child element whose local name equals
                                                                ' key_conf receives the literal value text; if no
                                                                ' such element exists the conf has no effect.
                                                                Dim myNodeXmlLumi As IEnumerable(Of XElement) = (From n In myXmlTmp.Nodes() Select myChildXmlElement = TryCast(n, XElement) Where myChildXmlElement.Name.LocalName = lcLumiKeyConf Select myChildXmlElement)
                                                                If myNodeXmlLumi.Count > 0 Then
                                                                    For Each myItemElement As XElement In myNodeXmlLumi
                                                                        myItemElement.Value = lcBabelsharkTypeValue
                                                                    Next
                                                                End If

                                                            Case "1"
                                                                ' Entries are selected by Key equal to the <conf>
                                                                ' text, and the value of that entry is written.
                                                                ' It is written only if at least one
                                                                ' KConf entry has that key.
                                                                Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = lcBabelsharkTypeConf Select keyVal)
                                                                ' When several KConf entries share the key, each
                                                                ' overwrites the target in turn, so the value of the
                                                                ' last one in KConf order remains.
                                                                If myKeyConf.Count > 0 Then
                                                                    For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                        Dim myNodeXmlLumi As IEnumerable(Of XElement) = (From n In myXmlTmp.Nodes() Select myChildXmlElement = TryCast(n, XElement) Where myChildXmlElement.Name.LocalName = lcLumiKeyConf Select myChildXmlElement)
                                                                        If myKeyConf.Count > 0 Then
                                                                            For Each myItemElement As XElement In myNodeXmlLumi
                                                                                myItemElement.Value = keyVal.Value
                                                                            Next
                                                                        End If
                                                                    Next
                                                                End If

                                                            Case "2"
                                                                ' Devono esserci per forza più parametri in KeyConf.
                                                                Dim lcComposedValue As String = ""
                                                                ' An unknown type attribute leaves lcComposedValue
                                                                ' empty, so the template is not touched for this
                                                                ' conf.
                                                                Select Case lcBabelsharkConfType
                                                                    Case "autom_act"
                                                                        ' Componi l'indirizzo  da A e PL di BabelShark
                                                                        ' Il riferimento preciso è <conf key="AB;PL">15;1</conf>
                                                                        Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "A" Or keyVal.Key = "PL" Select keyVal)
                                                                        ' A and PL are each optional: a missing one stays 0
                                                                        ' when passed to GetAumationAddress, and a key
                                                                        ' listed twice takes the last entry's value.
                                                                        If myKeyConf.Count > 0 Then
                                                                            Dim lcA As Long
                                                                            Dim lcPL As Long
                                                                            For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                Select Case keyVal.Key
                                                                                    Case "A"
                                                                                        lcA = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                    Case "PL"
                                                                                        lcPL = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                End Select
                                                                            Next
                                                                            lcComposedValue = GetAumationAddress(lcA, lcPL)
                                                                        End If
                                                                        ' This append sits outside the KConf check, so a
                                                                        ' source with no A or PL entries still yields its
                                                                        ' interface address alone; with both, the interface
                                                                        ' address follows the automation address text
                                                                        ' directly, with no separator.
                                                                        If myDeviceSource.Interface_Address <> "" Then
                                                                            lcComposedValue += myDeviceSource.Interface_Address
                                                                        End If

                                                                    Case "ampli_addr"
                                                                        ' Il riferimento preciso è <conf key="AB;AMP">20;22</conf>
                                                                        ' A;AMP compongono il valore dell'indirizzo Lumi mentre AB è l'interface address, non viene utilizzato in questo contesto.
                                                                        Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "A" Or keyVal.Key = "PF" Select keyVal)
                                                                        ' The code reads the keys A and PF here; a missing
                                                                        ' one counts as 0.
                                                                        If myKeyConf.Count > 0 Then
                                                                            Dim lcA As Long
                                                                            Dim lcPF As Long
                                                                            For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                Select Case keyVal.Key
                                                                                    Case "A"
                                                                                        lcA = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                    Case "PF"
                                                                                        lcPF = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                End Select
                                                                            Next
                                                                            ' & joins the numbers as text, not as a sum: A 2 and
                                                                            ' PF 5 give "25", A 12 and PF 3 give "123", and A 4
                                                                            ' with no PF gives "40".
                                                                            lcComposedValue = lcA & lcPF
                                                                        End If

                                                                    ' KeyConfDuplicate decides whether PPT_SCE_1 or
                                                                    ' PPT_SCE_2 supplies the value; any other value
                                                                    ' leaves the result empty and nothing is written.
                                                                    Case "ppt_sce"
                                                                        ' Indica che scenario premere in base che cosa è configurato in sorgente.
                                                                        Select Case myDeviceSource.KeyConfDuplicate
                                                                            Case "PPT_SCE_1"
                                                                                ' Il riferimento preciso è <conf key="AB">20</conf>
                                                                                ' AB è l'interface address, non viene utilizzato in questo contesto.
                                                                                Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "PPT_SCE_1" Select keyVal)
                                                                                If myKeyConf.Count > 0 Then
                                                                                    For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                        lcComposedValue = keyVal.Value
                                                                                        ' Exit For keeps the first matching entry; later
                                                                                        ' entries with the same key are ignored.
                                                                                        Exit For
                                                                                    Next
                                                                                End If
                                                                            Case "PPT_SCE_2"
                                                                                ' Il riferimento preciso è <conf key="AB">20</conf>
                                                                                ' AB è l'interface address, non viene utilizzato in questo contesto.
                                                                                Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "PPT_SCE_2" Select keyVal)
                                                                                If myKeyConf.Count > 0 Then
                                                                                    For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                        lcComposedValue = keyVal.Value
                                                                                        Exit For
                                                                                    Next
                                                                                End If
                                                                        End Select

                                                                    ' lcComposedValue is still empty here, so the result
                                                                    ' is the interface address itself, or empty, with
                                                                    ' nothing written, when the source has none.
                                                                    Case "vde_addr"
                                                                        ' Indica l'indirizzo del proprio TEI
                                                                        If myDeviceSource.Interface_Address <> "" Then
                                                                            lcComposedValue += myDeviceSource.Interface_Address
                                                                        End If
                                                                    Case "scen_cmd"
                                                                        ' Il riferimento preciso è <conf key="AB;PL;DEST_LEV">20;22;1</conf>
                                                                        ' A;PL;DEST_LEV compongono il valore dell'indirizzo Lumi
                                                                        Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "A" Or keyVal.Key = "PL" Or keyVal.Key = "DEST_LEV" Select keyVal)
                                                                        If myKeyConf.Count > 0 Then
                                                                            ' Integer here, unlike the Long used by autom_act;
                                                                            ' assigning the Double from Val rounds fractional
                                                                            ' text, so "2.6" becomes 3.
                                                                            Dim lcA As Integer
                                                                            Dim lcPL As Integer
                                                                            Dim lcDestLev As Integer
                                                                            For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                Select Case keyVal.Key
                                                                                    Case "A"
                                                                                        lcA = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                    Case "PL"
                                                                                        lcPL = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                    Case "DEST_LEV"
                                                                                        lcDestLev = Microsoft.VisualBasic.Val(keyVal.Value)
                                                                                End Select
                                                                            Next
                                                                            lcComposedValue = GetAumationAddress(lcA, lcPL)
                                                                            ' I parametri DESTLEV non ha corrispondenze in Lumi, aggiunge all'address Lumi.
                                                                            If lcDestLev <> 0 Then
                                                                                ' The level is appended as text: DEST_LEV 1 adds the
                                                                                ' digit 1 to the end of the address, while 0 or a
                                                                                ' missing DEST_LEV adds nothing.
                                                                                lcComposedValue &= lcDestLev
                                                                            End If
                                                                        End If

                                                                    ' As with ppt_sce, KeyConfDuplicate SCE_BUTT_1 or
                                                                    ' SCE_BUTT_2 picks the key and the first matching
                                                                    ' entry wins; any other value writes nothing.
                                                                    Case "scen_what"
                                                                        ' Il riferimento preciso è <conf key="WHAT">1</conf>
                                                                        ' Questa informazione viene usata per capire quale Scenario Lumi che deve essere richiamato.
                                                                        Select Case myDeviceSource.KeyConfDuplicate
                                                                            Case "SCE_BUTT_1"
                                                                                Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "SCE_BUTT_1" Select keyVal)
                                                                                If myKeyConf.Count > 0 Then
                                                                                    For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                        lcComposedValue = keyVal.Value
                                                                                        Exit For
                                                                                    Next

                                                                                End If
                                                                            Case "SCE_BUTT_2"
                                                                                Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "SCE_BUTT_2" Select keyVal)
                                                                                If myKeyConf.Count > 0 Then
                                                                                    For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                        lcComposedValue = keyVal.Value
                                                                                        Exit For
                                                                                    Next
                                                                                End If
                                                                        End Select

                                                                    Case "load_where"
                                                                        ' Il riferimento preciso è <conf key="PL">2</conf>
                                                                        Dim myKeyConf As IEnumerable(Of KeyValuePair(Of String, String)) = (From keyVal As KeyValuePair(Of String, String) In myDeviceSource.KConf Where keyVal.Key = "PL" Select keyVal)
                                                                        If myKeyConf.Count > 0 Then
                                                                            For Each keyVal As KeyValuePair(Of String, String) In myKeyConf
                                                                                ' PL 2 becomes "#2"; only the first PL entry is
                                                                                ' used.
                                                                                lcComposedValue = "#" & keyVal.Value
                                                                                Exit For
                                                                            Next
                                                                        End If
                                                                End Select
                                                                ' An empty result, from a missing key or an
                                                                ' unhandled type, skips the write so that element
                                                                ' keeps the template's original text.
                                                                If lcComposedValue <> "" Then
                                                                    ' Ricerca dentro il template il tag e lo riempie con il valore logico desiderato.
                                                                    Dim myNodeXmlLumi As IEnumerable(Of XElement) = (From n In myXmlTmp.Nodes() Select myChildXmlElement = TryCast(n, XElement) Where myChildXmlElement.Name.LocalName = lcLumiKeyConf Select myChildXmlElement)
                                                                    If myNodeXmlLumi.Count > 0 Then
                                                                        For Each myItemElement As XElement In myNodeXmlLumi
                                                                            myItemElement.Value = lcComposedValue
                                                                        Next
                                                                    End If
                                                                End If
                                                        End Select
                                                    Next
                                                End If
                                                ' Insertion happens only after every conf has been
                                                ' applied, so all edits above reach the project
                                                ' together; the cid and id are the ones read from
                                                ' componentObj.
                                                UseConversion = InsertItem2Project(PageID, PageCID, lcID, lcCID, Numper_PageID, myXmlTmp)
                                                If UseConversion = -1 Then
                                                    ' The XPath locates the new item by the page id and
                                                    ' cid plus the item cid only: PageID 3, PageCID 7
                                                    ' and cid 12 give configuratore/gui/page[id=3 and
                                                    ' cid=7]/item[cid=12].
                                                    XPathAdd = String.Format("configuratore/gui/page[id={0} and cid={1}]/item[cid={2}]", PageID, PageCID, lcCID)
                                                    ' Returning here stops at the first inserted item;
                                                    ' when insertion fails the loop moves on to the next
                                                    ' keyObj entry.
                                                    Return True
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next

                        End If


                    End If
                End If
            End If
            ' Reached when the file is missing, appInfo or a matching version is absent, no keyObj
            ' entry matches, or every entry was rejected or failed to insert.
            Return False
        Catch ex As Exception
            ' Any exception, such as malformed XML, an invalid XPath, a non-element template child
            ' or a failed conversion, yields False with XPathAdd unassigned.
            Return False
        End Try
    End Function


End Class
