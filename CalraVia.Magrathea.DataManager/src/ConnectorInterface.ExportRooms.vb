' Writes one ROOM element under the given node for each room that holds a device on a bus of the
' types chosen for the requested XML kind. Room IDs come from cached devices joined to
' installation buses, then get matched to cached rooms. A set of written IDs keeps each room to
' one element, and failures are logged and returned as False.
Imports BtLogger
Imports SqlConnector
Imports System.Xml
Imports CyneVex
Imports System.Linq
Imports CalraVia.Core.Asynch

Partial Public Class ConnectorInterface

#Region "Get Data"


#Region "XML"

    Private Function MAKEXML_COLLECTION_ROOMS(ByRef oDoc As XmlDocument, ByRef oNode As XmlNode, ByVal WhichType As SqlConnector.enXMLType) As Boolean
        Try
            ' Holds the room IDs already written, whatever their value.
            Dim RoomList As New HashSet(Of Integer)()
            Dim t1Buss As Integer
            Dim t2Buss As Integer
            Ins2Log("MAKEXML_COLLECTION_ROOMS", "========= Start procedure =========")

            ' Front-controller output takes bus types 0 and 3 and cache output takes types 2 and
            ' 5; any other value leaves both at 0, so only type-0 buses match.
            Select Case WhichType
                Case enXMLType.xmlfrontcontroll
                    t1Buss = 0
                    t2Buss = 3
                Case enXMLType.xmlcache
                    t1Buss = 2
                    t2Buss = 5
            End Select
            ' Gives one room ID per matching device, so a room with three qualifying devices
            ' appears three times.
            Dim oQueryDev As IEnumerable(Of Integer) = (From d In lcCacheBtDevice
                                      Join b In lcCacheBTInstallation.GetBTBuss On d.ID_RT_Bus _
                                      Equals b.ID_RT_Bus
                                      Where b.type = t1Buss Or b.type = t2Buss
                                      Select d.ID_RT_Room)

            If oQueryDev.Count > 0 Then
                Dim oLDev As New List(Of Integer)(oQueryDev.ToList())
                Dim oQuery As IEnumerable(Of Room) = Nothing
                ' Room IDs with no matching room are dropped, and repeated IDs carry through as
                ' repeated Room entries.
                oQuery = (From p In oLDev
                         Join a In lcCacheBTInstallation.GetBTRooms On _
                         p Equals a.ID_RT_ROOM
                         Select a)
                If oQuery Is Nothing = False Then
                    If oQuery.Count > 0 Then
                        For Each e As Room In oQuery.Distinct()
                            ' Dedup by ID happens here, whatever Distinct treats as equal.
                            If RoomList.Contains(e.ID_RT_ROOM) = False Then
                                ' ROOM is attached before its children, so an exception partway
                                ' leaves a partly filled ROOM in the document.
                                Dim nod As XmlNode = oDoc.CreateElement("ROOM")
                                oNode.AppendChild(nod)

                                Dim chNode As XmlNode = oDoc.CreateElement("ID_ROOM")
                                If IsDBNull(e.ID_RT_ROOM) = False Then chNode.InnerText = e.ID_RT_ROOM
                                ' A blank or missing field produces no tag rather than an empty
                                ' one.
                                If chNode.InnerText <> "" Then nod.AppendChild(chNode)

                                chNode = oDoc.CreateElement("ROOM_TYPE")
                                If IsDBNull(e.Type) = False Then chNode.InnerText = e.Type
                                If chNode.InnerText <> "" Then nod.AppendChild(chNode)

                                chNode = oDoc.CreateElement("ROOM_TYPE_DESC")
                                If IsDBNull(e.Name) = False Then chNode.InnerText = e.Name
                                If chNode.InnerText <> "" Then nod.AppendChild(chNode)

                                chNode = oDoc.CreateElement("ROOM_DESC")
                                If IsDBNull(e.Desc) = False Then chNode.InnerText = e.Desc
                                If chNode.InnerText <> "" Then nod.AppendChild(chNode)

                                chNode = oDoc.CreateElement("ROOM_FLOOR")
                                If IsDBNull(e.Room_Floor) = False Then chNode.InnerText = e.Room_Floor
                                If chNode.InnerText <> "" Then nod.AppendChild(chNode)

                                RoomList.Add(e.ID_RT_ROOM)
                            End If
                        Next
                    End If
                End If
            End If

        Catch ex As Exception
            Ins2Log("MAKEXML_COLLECTION_ROOMS", ex.ToString)
            Return False
        End Try
        ' No matching devices still counts as success and returns True.
        Return True
    End Function

#End Region
#End Region

End Class
