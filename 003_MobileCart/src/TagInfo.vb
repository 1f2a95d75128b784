''' <summary>
''' Parses a tag URI into numeric company prefix, asset type and serial fields, then writes them as
''' an Item element into an XML document. The constructor reads fixed character positions; any parse
''' failure is swallowed, leaving fields at zero. The append method takes container and order number
''' as arguments rather than reading the matching fields.
''' </summary>
Public Class TagInfo
    Public CompanyPrefix As ULong
    Public AssetType As UInteger
    Public SerialNumber As ULong
    Public Container As String
    Public OrderNumber As String

    Public Sub New(ByVal TagURI As String)
        Try
            ' Drops the first ten characters; a shorter string throws and is silently caught.
            TagURI = TagURI.Substring(10) '(strip first part)

            ' Example: after stripping, "123456789.001.42" gives prefix 123456789, asset type 1
            ' (indexes 10 to 12) and serial 42 (index 14 onward).
            CompanyPrefix = CULng(TagURI.Substring(0, 9))
            AssetType = CUInt(TagURI.Substring(10, 3))
            SerialNumber = CULng(TagURI.Substring(14))
        Catch ex As Exception

        End Try
    End Sub

    Public Function AppendItemToXMLRoot(ByVal odoc As Xml.XmlDocument, _
                                        Optional ByVal Container As String = "", _
                                        Optional ByVal OrderNumber As String = "") As Xml.XmlDocument
        'assumes that the root node is always at 1
        Try
            ' The document's first child must be the element that receives items; otherwise the
            ' append fails and is rethrown.
            Dim ElemNodeRoot As Xml.XmlNode = odoc.ChildNodes(0)
            Dim ElemNodeItem, ElemNodeItemChild As Xml.XmlElement
            'this will add an item with nodes:company,class,serial,container,ordernumber
            ElemNodeItem = odoc.CreateElement("Item")
            'company prefix

            ElemNodeItemChild = odoc.CreateElement("CompanyPrefix")
            ElemNodeItemChild.InnerText = Me.CompanyPrefix.ToString
            ElemNodeItem.AppendChild(ElemNodeItemChild)
            'asset type
            ElemNodeItemChild = odoc.CreateElement("AssetType")
            ElemNodeItemChild.InnerText = Me.AssetType.ToString
            ElemNodeItem.AppendChild(ElemNodeItemChild)
            'serial num
            ElemNodeItemChild = odoc.CreateElement("SerialNumber")
            ElemNodeItemChild.InnerText = Me.SerialNumber.ToString
            ElemNodeItem.AppendChild(ElemNodeItemChild)
            'container
            ElemNodeItemChild = odoc.CreateElement("Container")
            ' This is the parameter, which shadows the field of the same name.
            ElemNodeItemChild.InnerText = Container
            ElemNodeItem.AppendChild(ElemNodeItemChild)
            'order num
            ElemNodeItemChild = odoc.CreateElement("OrderNumber")
            ElemNodeItemChild.InnerText = OrderNumber
            ElemNodeItem.AppendChild(ElemNodeItemChild)

            'now, add that item node to the document at the root node
            ElemNodeRoot.AppendChild(ElemNodeItem)
            ' The same document instance is returned, changed in place.
            Return odoc
        Catch ex As Exception
            Throw New Exception("Failed to append a new item node to the existing XML Root node" & ex.Message)
        End Try
    End Function

End Class
