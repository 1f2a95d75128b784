Imports RenleTro.ADP
Imports RenleTro.Windows.Forms
Imports Xunit

' DMS XML requests
Public Class RenleTroXmlRequestTests
    ''' <summary>
    ''' Every request built from this helper carries these two connection entries and trace level 3,
    ''' which the first test reads back as attributes.
    ''' </summary>
    Private Function NewHelper() As XMLRequestHelper
        Dim c As New Connection()
        c.Add("host", "127.0.0.1")
        c.Add("user", "cart")
        Return New XMLRequestHelper(TraceLevel:=3) With {.Connection = c}
    End Function

    <Fact>
    Public Sub RequestsCarryTheConnectionAndAReadTurnsIntoAnUpdate()
        Dim h As XMLRequestHelper = NewHelper()
        Dim read As String = h.BuildVehicleUpdateRequest("READ", "KEEPFOCUS", "G1", "S100", Nothing)
        Dim doc As XDocument = XDocument.Parse(read)
        Dim ns As XNamespace = XMLRequestHelper.EOAPI_XML_NAMESPACE_URI
        ' Only the root is checked with the namespace; connection and execute are found by bare
        ' name, so the child elements are expected to be unqualified.
        Assert.Equal(ns + "dms", doc.Root.Name)
        Assert.Equal("3", doc.Root.Attribute("TraceLevel").Value)
        Dim conn As XElement = doc.Root.Element("connection")
        Assert.Equal("127.0.0.1", conn.Attribute("host").Value)
        ' Connection entries become attributes, not child elements.
        Assert.Empty(conn.Elements())
        Dim veh As XElement = doc.Root.Element("execute").Element("veh")
        Assert.Equal("S100", veh.Attribute("stockno").Value)
        ' The extractor works on a request as well as on a reply.
        Assert.Equal("READ", XMLRequestHelper.ExtractAttributeValueFromEIPReply(read, "veh", "action"))

        ' Rebuilding from the read changes action READ to UPD and stockno S100 to S200; an element
        ' name not in the read gives Nothing.
        Dim upd As String = h.BuildUpdateRequestFromRead(read, "veh", "stockno", "S200")
        Assert.Equal("UPD", XMLRequestHelper.ExtractAttributeValueFromEIPReply(upd, "veh", "action"))
        Assert.Equal("S200", XMLRequestHelper.ExtractAttributeValueFromEIPReply(upd, "veh", "stockno"))
        Assert.Null(h.BuildUpdateRequestFromRead(read, "dispati", "ronumber", "1"))

        h.IncludeTimeDate = True
        ' With IncludeTimeDate set, even an echo request gets two datetime elements directly under
        ' the root.
        Assert.Equal(2, XDocument.Parse(h.BuildEchoRequest("hi")).Root.Elements("datetime").Count())
    End Sub

    <Fact>
    Public Sub RepliesInTheEoapiNamespaceGiveErrorCodeAndMessage()
        ' Elements here carry the eoapi prefix, yet the lookups below pass the bare name veh.
        Dim reply As String = "<eoapi:dms xmlns:eoapi=""http://www.adp.com/eoapi""><eoapi:veh vin=""V1""><eoapi:error>12</eoapi:error>" &
                              "<eoapi:description>No such vehicle</eoapi:description></eoapi:veh></eoapi:dms>"
        Assert.Equal(12, XMLRequestHelper.ExtractErrorCodeFromEIPReply(reply, "veh"))
        Assert.Equal("No such vehicle", XMLRequestHelper.ExtractErrorMessageFromEIPReply(reply, "veh"))
        Assert.Equal("V1", XMLRequestHelper.ExtractAttributeValuesFromEIPReply(reply, "veh", Nothing)("vin"))
        ' A missing element gives -1 rather than an exception.
        Assert.Equal(-1, XMLRequestHelper.ExtractErrorCodeFromEIPReply(reply, "dispati"))
    End Sub
End Class

' WinForms input validation
Public Class RenleTroFormValidatorTests
    <Fact>
    Public Sub ControlsAreValidatedAsTheirTextChanges()
        Using ip As New TextBox(), port As New TextBox(), count As New TextBox(), offset As New TextBox()
            Dim v As New FormValidator()
            Dim events As New List(Of Boolean)
            ' Only ip events are kept. The expected True, False, True means one event when
            ' AddIPAddress applies its default and one for each later text change.
            AddHandler v.ControlValidated, Sub(c, ok) If c Is ip Then events.Add(ok)
            v.AddIPAddress(ip, "127.0.0.1")
            v.AddUInteger(port, CUInt(4000), CUInt(1), CUInt(65535))
            Assert.True(v.AllControlsAreValid())

            ip.Text = "300.1.1.1"
            Assert.False(v.IsControlValid(ip))
            Assert.Equal(FormValidator.InvalidBackColor, ip.BackColor)
            Assert.Same(ip, v.GetFirstInvalidControl())
            ' Surrounding spaces are accepted, but an octet of 300 is not.
            ip.Text = " 10.0.0.7 "
            Assert.True(v.IsControlValid(ip))
            Assert.Equal(New Boolean() {True, False, True}, events.ToArray())

            port.Text = "70000"
            Assert.False(v.IsControlValid(port))
            ' Minus one fails the unsigned check even though it parses as a number.
            port.Text = "-1"
            Assert.False(v.IsControlValid(port))
            ' After removal port no longer counts, though its text is still invalid.
            v.RemoveControl(port)
            Assert.True(v.AllControlsAreValid())

            v.AddUInteger(count, CUInt(0), CUInt(0), UInteger.MaxValue)
            ' 9999999999 exceeds 4294967295, so it fails even with the upper bound at the type's
            ' own maximum.
            count.Text = "9999999999"
            Assert.False(v.IsControlValid(count))
            v.AddLong(offset, 0L, -100L, 100L)
            offset.Text = "-5"
            Assert.True(v.IsControlValid(offset))
        End Using
    End Sub
End Class
