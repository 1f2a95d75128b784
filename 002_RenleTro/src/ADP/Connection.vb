Imports System.Xml

Namespace ADP
    ''' <summary>
    ''' The ADP provided EOAPI connection properties included in every EOAPI XML request. They are
    ''' written as the attributes of the request's connection element, in the order added.
    ''' </summary>
    Public Class Connection
        Private ReadOnly mProperties As New List(Of KeyValuePair(Of String, String))

        ''' <summary>Adds one connection property (an attribute of the connection element).</summary>
        Public Sub Add(ByVal Name As String, ByVal Value As String)
            mProperties.Add(New KeyValuePair(Of String, String)(Name, Value))
        End Sub

        ''' <summary>Writes the properties into the connection element the writer has open.</summary>
        Public Sub WriteTo(ByVal writer As XmlWriter)
            For Each p As KeyValuePair(Of String, String) In mProperties
                writer.WriteAttributeString(p.Key, p.Value)
            Next
        End Sub
    End Class
End Namespace
