Imports System.Runtime.CompilerServices

''' <summary>
''' Reading the project XML, whose item data are child elements (configuratore/gui/page[id and cid]).
''' </summary>
Public Module CoreExtension

    ''' <summary>
    ''' The number in the child element Name of Element, else in its attribute Name; -1 where it
    ''' has neither.
    ''' </summary>
    <Extension>
    Public Function Attribute(ByVal Element As XElement, ByVal Name As XName) As Integer
        Dim Child As XElement = Element.Element(Name)
        If Child IsNot Nothing Then Return CInt(Child.Value)
        Dim Attr As XAttribute = Element.Attribute(Name)
        If Attr IsNot Nothing Then Return CInt(Attr.Value)
        Return -1
    End Function

End Module
