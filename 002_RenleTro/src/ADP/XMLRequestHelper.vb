Imports System.Xml

Namespace ADP
    ''' <summary>
    ''' Builds request strings in two steps. The Build...Element functions write a bare fragment,
    ''' and BuildDMSRequest wraps fragments in a dms envelope that carries the options and the
    ''' connection element. The Shared Extract... functions parse reply text and use no instance
    ''' state.
    ''' </summary>
    Public Class XMLRequestHelper

        ''' <summary>XML Namespace for EOAPI requests</summary>
        Public Const EOAPI_XML_NAMESPACE As String = "eoapi"
        ''' <summary>XML Namespace URI for EOAPI requests</summary>
        Public Const EOAPI_XML_NAMESPACE_URI As String = "http://www.adp.com/eoapi"
        ''' <summary>XML EOAPI Response Schema Version</summary>
        Public Const EOAPI_XML_VERSION As String = "1.0"
        ''' <summary>Default EOAPI Connection Port which is 10223</summary>
        Public Const EOAPI_CONNECTION_PORT_DEFAULT As Integer = 10223
        ''' <summary>Lowest TraceLevel of 0 - No EOAPI trace logging</summary>
        Public Const EOAPI_MIN_TRACE_LEVEL = 0
        ''' <summary>Highest TraceLevel of 9 - Maximum EOAPI trace logging</summary>
        Public Const EOAPI_MAX_TRACE_LEVEL = 9

        ' XMLRequest options which control the building of XML Requests
        Private mShowUnknownElementErrors As Boolean = True
        Private mPreserveControlSequences As Boolean = False
        Private mSuppressEmptyTags As Boolean = False
        Private mEliminateNamespace As Boolean = False
        ''' <summary>
        ''' The default of 1 matches BuildDMSRequest, which writes the TraceLevel attribute only for
        ''' other values.
        ''' </summary>
        Private mTraceLevel As Integer = 1
        Private mPassThroughBadRecords As Boolean = False

        ' XMLConnection element is the ADP provided EOAPI connection properties
        ' which should be included in every EOAPI XML Request
        Private mConnection As Connection

        Private mIncludeTimeDate As Boolean = False

        ''' <summary>Initialize a new XMLRequestHelper class instance</summary>
        Public Sub New(Optional ByVal ShowUnknownElementErrors As Boolean = True, Optional ByVal PreserveControlSequences As Boolean = False, Optional ByVal SuppressEmptyTags As Boolean = False, Optional ByVal EliminateNamespace As Boolean = False, Optional ByVal TraceLevel As Integer = 1, Optional ByVal PassThroughBadRecords As Boolean = False)
            ' Values are stored as given. The 0 to 9 range check on TraceLevel applies only
            ' through the property setter.
            mShowUnknownElementErrors = ShowUnknownElementErrors
            mPreserveControlSequences = PreserveControlSequences
            mSuppressEmptyTags = SuppressEmptyTags
            mEliminateNamespace = EliminateNamespace
            mTraceLevel = TraceLevel
            mPassThroughBadRecords = PassThroughBadRecords
        End Sub

        ''' <summary>Get or set the ShowUnknownElementErrors option for the connection.</summary>
        Public Property ShowUnknownElementErrors() As Boolean
            Get
                Return mShowUnknownElementErrors
            End Get
            Set(ByVal value As Boolean)
                mShowUnknownElementErrors = value
            End Set
        End Property

        ''' <summary>Get or set the PreserveControlSequences option for the connection.</summary>
        Public Property PreserveControlSequences() As Boolean
            Get
                Return mPreserveControlSequences
            End Get
            Set(ByVal value As Boolean)
                mPreserveControlSequences = value
            End Set
        End Property

        ''' <summary>Get or set the SuppressEmptyTags option for the connection.</summary>
        Public Property SuppressEmptyTags() As Boolean
            Get
                Return mSuppressEmptyTags
            End Get
            Set(ByVal value As Boolean)
                mSuppressEmptyTags = value
            End Set
        End Property

        ''' <summary>Get or set the EliminateNamespace (EliminateXMLNamespace) option for the connection</summary>
        Public Property EliminateNamespace() As Boolean
            Get
                Return mEliminateNamespace
            End Get
            Set(ByVal value As Boolean)
                mEliminateNamespace = value
            End Set
        End Property

        ''' <summary>Get or set the TraceLevel option for the connection. The minimum TraceLevel = 0 and the maximum TraceLevel = 9</summary>
        Public Property TraceLevel() As Integer
            Get
                Return mTraceLevel
            End Get
            Set(ByVal Value As Integer)
                ' Example: -1 or 10 throws ArgumentOutOfRangeException, while 0 and 9 are
                ' accepted.
                If Value < EOAPI_MIN_TRACE_LEVEL Or EOAPI_MAX_TRACE_LEVEL < Value Then
                    Dim msg As String = String.Format("Invalid value for the TraceLevel connection option. It must be between {0} and {1}", EOAPI_MIN_TRACE_LEVEL, EOAPI_MAX_TRACE_LEVEL)
                    Throw New ArgumentOutOfRangeException("TraceLevel", Value, msg)
                End If
                mTraceLevel = Value
            End Set
        End Property

        ''' <summary>Get or set an indication of whether to pass through bad records that cause EOAPI to abend.</summary>
        Public Property PassThroughBadRecords() As Boolean
            Get
                Return mPassThroughBadRecords
            End Get
            Set(value As Boolean)
                mPassThroughBadRecords = value
            End Set
        End Property

        ''' <summary>Get or set the Connection object which contains the ADP provided EOAPI connection properties which should be included in every EOAPI XML Request</summary>
        Public Property Connection() As Connection
            Get
                Return mConnection
            End Get
            Set(ByVal value As Connection)
                ' Connection must be set before any Build...Request call, because BuildDMSRequest
                ' calls WriteTo on it unconditionally.
                mConnection = value
            End Set
        End Property

        ''' <summary>Get or set an indication to include additional time and date information elements in the Eoapi XMLResponse.</summary>
        Public Property IncludeTimeDate() As Boolean
            Get
                Return mIncludeTimeDate
            End Get
            Set(ByVal value As Boolean)
                mIncludeTimeDate = value
            End Set
        End Property

#Region "EOAPI XMLRequest Message Element Builders (GET, GETSET, EXECUTE, ECHO)"

        ''' <summary>Build the eoapi GET message element based on the specified Object, Group, and ItemId data values.</summary>
        ''' <param name="Object">The eoapi object name</param>
        ''' <param name="Group">The eoapi group name</param>
        ''' <param name="ItemId">The eoapi itemid</param>
        ''' <returns>A string containing the eoapi GET message element.</returns>
        ''' <remarks></remarks>
        Public Function BuildGetElement(ByVal [Object] As String, ByVal [Group] As String, ByVal [ItemId] As String) As String
            Dim builder As New System.Text.StringBuilder()
            ' The fragment writer omits the XML declaration so its output can be spliced into the
            ' envelope with WriteRaw.
            Dim writer As XmlWriter = CreateXmlWriter(builder)

            writer.WriteStartElement("get")
            writer.WriteElementString("object", [Object])
            writer.WriteElementString("group", [Group])
            writer.WriteElementString("itemid", [ItemId])
            writer.WriteEndElement()
            ' Close flushes the writer into builder. ToString before Close can return incomplete
            ' text.
            writer.Close()

            Return builder.ToString()
        End Function

        ''' <summary>Build the eoapi GETSET message element based on the specified Object, Group, and optional Selection expression.</summary>
        ''' <param name="Object">The eoapi object name</param>
        ''' <param name="Group">The eoapi group name</param>
        ''' <param name="Selection">An optional selection expression</param>
        ''' <returns>A string containing the eoapi GETSET message element</returns>
        ''' <remarks></remarks>
        Public Function BuildGetSetElement(ByVal [Object] As String, ByVal [Group] As String, Optional ByVal Selection As String = Nothing) As String
            Dim builder As New System.Text.StringBuilder()
            Dim writer As XmlWriter = CreateXmlWriter(builder)

            writer.WriteStartElement("getset")
            writer.WriteElementString("object", [Object])
            writer.WriteElementString("group", [Group])
            ' A Nothing or empty selection leaves the selection element out rather than sending it
            ' empty.
            If Not String.IsNullOrEmpty(Selection) Then
                writer.WriteElementString("selection", Selection)
            End If
            writer.WriteEndElement()
            writer.Close()

            Return builder.ToString()
        End Function

        ''' <summary>Build the eoapi EXECUTE message element based on the specified EIP Name and list of Data</summary>
        ''' <param name="EIPName">The specific EIP name to execute</param>
        ''' <param name="Data">A collection of name/value pairs containing the EOAPI Data values to send</param>
        ''' <returns>A string containing the eoapi EXECUTE message element</returns>
        ''' <remarks></remarks>
        Public Function BuildExecuteElement(ByVal EIPName As String, ByVal Data As System.Collections.Generic.IDictionary(Of String, String)) As String
            Dim builder As New System.Text.StringBuilder()
            Dim writer As XmlWriter = CreateXmlWriter(builder)

            writer.WriteStartElement("execute")
            ' EIPName becomes an element name and each Data key becomes an attribute name, so all
            ' of them must be valid XML names or the writer throws ArgumentException. Data must
            ' not be Nothing. Dictionary keys are unique, so no attribute is written twice.
            writer.WriteStartElement(EIPName)
            For Each key As String In Data.Keys
                writer.WriteAttributeString(key, Data(key))
            Next
            writer.WriteEndElement() ' EIPName
            writer.WriteEndElement() ' execute
            writer.Close()

            Return builder.ToString()
        End Function

        ''' <summary>Build the eoapi ECHO message element based on the specified Text value to send</summary>
        ''' <param name="Text">The Text value to send in the ECHO message element</param>
        ''' <returns>A string containing the eoapi ECHO message element</returns>
        ''' <remarks></remarks>
        Public Function BuildEchoElement(ByVal Text As String) As String
            Return BuildEchoElement(Nothing, Text)
        End Function

        ''' <summary>Build the eoapi ECHO message element based on the specified Text value to send</summary>
        ''' <param name="Attributes">Attributes included on the echo element</param>
        ''' <param name="Text">The Text value to send in the ECHO message element</param>
        ''' <returns>A string containing the eoapi ECHO message element</returns>
        ''' <remarks></remarks>
        Public Function BuildEchoElement(ByVal Attributes As System.Collections.Generic.IDictionary(Of String, String), ByVal Text As String) As String
            Dim builder As New System.Text.StringBuilder()
            Dim writer As XmlWriter = CreateXmlWriter(builder)

            writer.WriteStartElement("echo")
            If Attributes IsNot Nothing Then
                For Each Key As String In Attributes.Keys
                    writer.WriteAttributeString(Key, Attributes(Key))
                Next
            End If
            ' With Text Nothing, the echo element has no content.
            If Text IsNot Nothing Then writer.WriteString(Text)
            writer.WriteEndElement()
            writer.Close()

            Return builder.ToString()
        End Function

#End Region

#Region "EOAPI XMLRequest Builders (GET, GETSET, EXECUTE, ECHO)"

        ''' <summary>Build an eoapi XMLRequest which issues an eoapi GET message element based on the specified Object, Group, and ItemId data values.</summary>
        ''' <param name="Object">The eoapi object name</param>
        ''' <param name="Group">The eoapi group name</param>
        ''' <param name="ItemId">The eoapi itemid</param>
        ''' <returns>A string containing the eoapi XMLRequest.</returns>
        ''' <remarks></remarks>
        Public Function BuildGetRequest(ByVal [Object] As String, ByVal [Group] As String, ByVal [ItemId] As String) As String
            Return BuildDMSRequest(BuildGetElement([Object], [Group], [ItemId]))
        End Function

        ''' <summary>Build the eoapi XMLRequest which issues an eoapi GETSET message element based on the specified Object, Group, and optional Selection expression.</summary>
        ''' <param name="Object">The eoapi object name</param>
        ''' <param name="Group">The eoapi group name</param>
        ''' <param name="Selection">An optional selection expression</param>
        ''' <returns>A string containing the eoapi XMLRequest element</returns>
        ''' <remarks></remarks>
        Public Function BuildGetSetRequest(ByVal [Object] As String, ByVal [Group] As String, ByVal Selection As String) As String
            Return BuildDMSRequest(BuildGetSetElement([Object], [Group], Selection))
        End Function

        ''' <summary>Build an eoapi XMLRequest which issues an eoapi EXECUTE message element based on the specified EIP Name and list of Data</summary>
        ''' <param name="EIPName">The specific EIP name to execute</param>
        ''' <param name="Data">A collection of name/value pairs containing the EOAPI Data values to send</param>
        ''' <returns>A string containing the eoapi XMLRequest which issues an eoapi EXECUTE message element</returns>
        ''' <remarks></remarks>
        Public Function BuildExecuteRequest(ByVal EIPName As String, ByVal Data As System.Collections.Generic.IDictionary(Of String, String)) As String
            Return BuildDMSRequest(BuildExecuteElement(EIPName, Data))
        End Function

        ''' <summary>Build an eoapi XMLRequest which issues an eoapi ECHO message element based on the specified Text value to send</summary>
        ''' <param name="Text">The Text value to send in the ECHO message element</param>
        ''' <returns>A string containing the eoapi XMLRequest element</returns>
        ''' <remarks></remarks>
        Public Function BuildEchoRequest(ByVal Text As String) As String
            Return BuildDMSRequest(BuildEchoElement(Text))
        End Function

        ''' <summary>Build an eoapi XMLRequest which issues an eoapi ECHO message element based on the specified Attributes and Text values to send</summary>
        ''' <param name="Attributes">Attributes included on the echo element</param>
        ''' <param name="Text">The Text value to send in the ECHO message element</param>
        ''' <returns>A string containing the eoapi XMLRequest element</returns>
        ''' <remarks></remarks>
        Public Function BuildEchoRequest(ByVal Attributes As System.Collections.Generic.IDictionary(Of String, String), ByVal Text As String) As String
            Return BuildDMSRequest(BuildEchoElement(Attributes, Text))
        End Function

#End Region

#Region "EOAPI XMLRequests for Specific data elements"

        ''' <summary>Build the DMS XMLRequest used to get Diagnostics</summary>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildDiagnosticsRequest() As String
            ' One request carries three getset fragments, each asking group SYS for one of these
            ' object names. The first is
            ' <getset><object>object</object><group>SYS</group></getset>.
            Dim SetObject() As String = New String() {"object", "group", "itemid"}
            ' A VB array bound is the upper index, so SetObject.Length - 1 = 2 gives three slots,
            ' one per name.
            Dim GetElement(SetObject.Length - 1) As String
            For i As Integer = 0 To SetObject.Length - 1
                GetElement(i) = BuildGetSetElement(SetObject(i), "SYS")
            Next i

            Return BuildDMSRequest(GetElement)
        End Function

        ''' <summary>Build the DMS XMLRequest used to update Dispatch information</summary>
        ''' <param name="Action">
        '''   ADD for add row.
        '''   DEL for delete row
        '''   UPD for update row
        ''' </param>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="RONumber">RO number</param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildDispatchUpdateRequest(ByVal [Action] As String, ByVal GroupName As String, ByVal RONumber As String) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><dispati action="" gd="" ronumber=""/></execute></dms>

            Dim AttrList As New Dictionary(Of String, String)
            ' XmlWriter escapes attribute values as it writes them, so callers pass raw text.
            AttrList.Add("action", [Action])
            AttrList.Add("gd", GroupName)
            AttrList.Add("ronumber", RONumber)

            Return BuildExecuteRequest("dispati", AttrList)
        End Function

        ''' <summary>Build the DMS XMLRequest used to lookup a CarPASS vehicle</summary>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="VIN">VIN </param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildVehIdfromVINRequest(ByVal GroupName As String, ByVal VIN As String) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><vehidfromvin gd="" vin=""/></execute></dms>

            Dim AttrList As New Dictionary(Of String, String)
            AttrList.Add("gd", GroupName)
            AttrList.Add("vin", VIN)

            Return BuildExecuteRequest("vehidfromvin", AttrList)
        End Function

        ''' <summary>Build the DMS XMLRequest to validate a VIN against a DMS database</summary>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="VIN">VIN of DMS vehicle</param>
        ''' <param name="Model">Model code</param>
        ''' <param name="Year">Model year</param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildValidateVINRequest(ByVal GroupName As String, ByVal VIN As String, ByVal Model As String, ByVal Year As String) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><validatevin gd="" vin="" model="" year=""/></execute></dms>

            Dim AttrList As New Dictionary(Of String, String)
            AttrList.Add("gd", GroupName)
            AttrList.Add("vin", VIN)
            AttrList.Add("model", Model)
            AttrList.Add("year", Year)

            Return BuildExecuteRequest("validatevin", AttrList)
        End Function

        ''' <summary>Build the DMS XMLRequest to explode a VIN to get Make/Model/Year info</summary>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="VIN">VIN of DMS vehicle</param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildVINExplosionRequest(ByVal GroupName As String, ByVal VIN As String) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><vinexplgt gd="" vin=""/></execute></dms>

            Dim AttrList As New Dictionary(Of String, String)
            AttrList.Add("gd", GroupName)
            AttrList.Add("vin", VIN)

            Return BuildExecuteRequest("vinexplgt", AttrList)
        End Function

        ''' <summary>Build the Request used to get a vehicle</summary>
        ''' <param name="Action">
        '''   ADD for add row.
        '''   DEL for delete row
        '''   UPD for update row
        '''   READ for read row
        ''' </param>
        ''' <param name="ActionControl">
        '''   NOBLANK, Unprotect update fields after validation.
        '''   KEEPFOCUS, Keep focus on the same EIP field an update return to the server.
        '''   VALIDFOC, Keep focus on the same EIP field after this function is executed if it is valid.
        '''   null, no action
        ''' </param>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="AddData">Additional parameters to add the request</param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildVehicleUpdateRequest(ByVal [Action] As String, ByVal [ActionControl] As String, ByVal GroupName As String, ByVal [AddData] As System.Collections.Generic.IDictionary(Of String, String)) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><veh action='' gd='' ... /></execute></dms>

            Dim AttrList As New Dictionary(Of String, String)
            AttrList.Add("action", [Action])
            AttrList.Add("actioncontrol", [ActionControl])
            AttrList.Add("gd", GroupName)

            ' The fixed keys win: an AddData entry for action, actioncontrol or gd is skipped.
            ' Keys compare case-sensitively, so "GD" would be added beside "gd". AddData must not
            ' be Nothing.
            For Each KVP In [AddData]
                If Not AttrList.ContainsKey(KVP.Key) Then
                    AttrList.Add(KVP.Key, KVP.Value)
                End If
            Next

            Return BuildExecuteRequest("veh", AttrList)
        End Function

        ''' <summary>Build the Request used to get a vehicle</summary>
        ''' <param name="Action">
        '''   ADD for add row.
        '''   DEL for delete row
        '''   UPD for update row
        '''   READ for read row
        ''' </param>
        ''' <param name="ActionControl">
        '''   NOBLANK, Unprotect update fields after validation.
        '''   KEEPFOCUS, Keep focus on the same EIP field an update return to the server.
        '''   VALIDFOC, Keep focus on the same EIP field after this function is executed if it is valid.
        '''   null, no action
        ''' </param>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="StockNo">Vehicle Stock number </param>
        ''' <param name="VehId">Unique id for each vehicle</param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildVehicleUpdateRequest(ByVal [Action] As String, ByVal [ActionControl] As String, ByVal GroupName As String, ByVal StockNo As String, ByVal VehId As String) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><veh action='' gd='' ... /></execute></dms>

            Dim AttrList As New Dictionary(Of String, String)
            ' A Nothing or empty stockno or vehid is omitted instead of being sent as an empty
            ' attribute.
            If Not String.IsNullOrEmpty(StockNo) Then
                AttrList.Add("stockno", StockNo)
            End If

            If Not String.IsNullOrEmpty(VehId) Then
                AttrList.Add("vehid", VehId)
            End If

            Return BuildVehicleUpdateRequest([Action], [ActionControl], GroupName, [AttrList])
        End Function

        ''' <summary>Build the Request used to add a vehicle</summary>
        ''' <param name="ActionControl">
        '''   NOBLANK, Unprotect update fields after validation.
        '''   KEEPFOCUS, Keep focus on the same EIP field an update return to the server.
        '''   VALIDFOC, Keep focus on the same EIP field after this function is executed if it is valid.
        '''   null, no action
        ''' </param>
        ''' <param name="GroupName">Group name</param>
        ''' <param name="Data">Information specific to the vehicle to add.
        ''' </param>
        ''' <returns>A string containing the DMS Request</returns>
        ''' <remarks></remarks>
        Public Function BuildVehicleUpdateAddRequest(ByVal [ActionControl] As String, ByVal GroupName As String, ByVal [Data] As System.Collections.Generic.IDictionary(Of String, String)) As String

            ' DMS XMLRequest would look like the following:
            ' <dms><parms ver='1.0' ns='eoapi'/><connection ... /><execute><veh action='' gd='' ... /></execute></dms>

            Return BuildVehicleUpdateRequest("add", [ActionControl], GroupName, [Data])
        End Function

        ''' <summary>Creates a Update Request from a Read Response XML</summary>
        ''' <param name="RespText">XML Response Text</param>
        ''' <param name="EIPName">EOAPI EIP name</param>
        ''' <param name="AttrName">EOAPI Attribute name</param>
        ''' <param name="AttrValue">OData Value</param>
        ''' <returns>Update Request XML</returns>
        ''' <remarks></remarks>
        Public Function BuildUpdateRequestFromRead(ByVal RespText As String, ByVal EIPName As String, ByVal AttrName As String, ByVal AttrValue As String) As String
            Dim ReqText As String = Nothing

            Dim xmlDoc As New XmlDocument()
            ' Without a resolver, LoadXml does not fetch external DTDs or entities that the reply
            ' refers to.
            xmlDoc.XmlResolver = Nothing
            ' Malformed RespText raises XmlException to the caller.
            xmlDoc.LoadXml(RespText)
            ' The // path takes the first element with this name at any depth. EIPName is pasted
            ' into the XPath, so it must be a plain element name.
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode(EIPPath(EIPName))
            If xmlNode IsNot Nothing Then
                ' The found element must carry both an action attribute and AttrName. GetNamedItem
                ' returns Nothing for a missing one, and setting Value on Nothing throws
                ' NullReferenceException.
                xmlNode.Attributes.GetNamedItem("action").Value = "UPD"
                xmlNode.Attributes.GetNamedItem(AttrName).Value = AttrValue
                ' Only the element name and its attributes go into the new request. Child elements
                ' and text of the reply element are dropped.
                ReqText = BuildDMSRequest(xmlNode)
            End If

            ' Returns Nothing when the reply holds no element named EIPName.
            Return ReqText
        End Function

#End Region

#Region "EOAPI XMLRequest Builders (DMS)"

        ''' <summary>Build the entire eoapi XMLRequest contained within the dms element.</summary>
        ''' <param name="SubElement">The eoapi XMLRequest sub-element built by the other functions.</param>
        ''' <returns>A string containing the eoapi XMLRequest.</returns>
        ''' <remarks></remarks>
        Public Function BuildDMSRequest(ByVal SubElement As String, Optional ByVal IncludeTimeDate As Boolean = False) As String
            ' A single fragment is wrapped in a one-element array so both overloads share one
            ' envelope builder.
            Return BuildDMSRequest(New String() {SubElement}, IncludeTimeDate)
        End Function

        ''' <summary>Build the entire eoapi XMLRequest contained within the dms element.</summary>
        ''' <param name="SubElements">The eoapi XMLRequest sub-elements built by the other functions.</param>
        ''' <returns>A string containing the eoapi XMLRequest.</returns>
        ''' <remarks></remarks>
        Public Function BuildDMSRequest(ByVal SubElements() As String, Optional ByVal IncludeTimeDate As Boolean = False) As String

            Dim builder As New System.Text.StringBuilder()
            Dim writerSettings As New XmlWriterSettings()
            writerSettings.Encoding = System.Text.Encoding.UTF8
            ' Output goes to a StringBuilder, so the Encoding setting does not change the
            ' resulting string. Because OmitXmlDeclaration stays False, the request begins with an
            ' XML declaration, unlike the fragments.
            Dim writer As XmlWriter = XmlWriter.Create(builder, writerSettings)

            ' Start dms element
            writer.WriteStartElement(EOAPI_XML_NAMESPACE, "dms", EOAPI_XML_NAMESPACE_URI)
            ' The dms root is the only element placed in the eoapi namespace, under the prefix
            ' eoapi. ver and the option flags are unqualified attributes.
            writer.WriteAttributeString("ver", Nothing, EOAPI_XML_VERSION)
            ' Each option attribute is written only when it differs from its default. For example,
            ' sue="0" appears only when ShowUnknownElementErrors is False, and TraceLevel="5"
            ' appears only for a level other than 1.
            If Not mShowUnknownElementErrors Then writer.WriteAttributeString("sue", Nothing, "0")
            If mPreserveControlSequences Then writer.WriteAttributeString("epcs", Nothing, "1")
            If mSuppressEmptyTags Then writer.WriteAttributeString("setags", Nothing, "1")
            If mEliminateNamespace Then writer.WriteAttributeString("eoxn", Nothing, "1")
            If mTraceLevel <> 1 Then writer.WriteAttributeString("TraceLevel", Nothing, mTraceLevel.ToString())
            If mPassThroughBadRecords = True Then
                writer.WriteAttributeString("ptbr", Nothing, "1")
            End If

            ' Create the connection element at the beginning of the writeRequest. It closes at once,
            ' so the sub-elements follow it as its siblings.
            writer.WriteStartElement("connection")
            mConnection.WriteTo(writer)
            writer.WriteEndElement() ' end of connection
            ' The IncludeTimeDate property asks for the datetime elements as well.
            If IncludeTimeDate Or mIncludeTimeDate Then
                ' WriteRaw neither escapes nor checks this text.
                writer.WriteRaw("<datetime buid=""DATE"" begin=""success"" datetime=""true"" />")
            End If

            ' Add the Sub Element(s)
            For Each s As String In SubElements
                ' Each sub-element must already be a well-formed fragment without an XML
                ' declaration, since WriteRaw passes it through unchanged.
                writer.WriteRaw(s)
            Next

            ' The same datetime element is written both before and after the sub-elements.
            If IncludeTimeDate Or mIncludeTimeDate Then
                writer.WriteRaw("<datetime buid=""DATE"" begin=""success"" datetime=""true"" />")
            End If

            writer.WriteEndElement() ' end of dms
            writer.Close()

            Return builder.ToString()
        End Function

        ''' <summary>Attempts to extract an error code from the indicated EIP within the EIPData portion of the EOAPI response.</summary>
        ''' <param name="RespText"></param>
        ''' <param name="EIPName"></param>
        ''' <returns>The error code value or the default of -1.</returns>
        ''' <remarks>Typically the error code will be a value of zero when there is no error.</remarks>
        Public Overloads Shared Function ExtractErrorCodeFromEIPReply(ByVal RespText As String, ByVal EIPName As String) As Integer
            ' -1 covers both a missing error element and text that CInt cannot convert.
            Dim EIPError As Integer = -1

            ' Load the XML into an XMLDocument object to make it easier to parse the data
            Dim xmlDoc As New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            ' Only the conversion is guarded. Malformed RespText makes LoadXml throw to the
            ' caller.
            xmlDoc.LoadXml(RespText)
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode(EIPPath(EIPName, "error"))
            If xmlNode IsNot Nothing Then
                Try
                    ' CInt rounds fractional text to even: "2.5" gives 2 and "3.5" gives 4.
                    EIPError = CInt(xmlNode.InnerText)
                Catch ex As Exception

                End Try
            End If

            Return EIPError
        End Function

        ''' <summary>Attempts to extract an error message from the indicated EIP within the EIPData portion of the EOAPI response.</summary>
        ''' <param name="RespText"></param>
        ''' <param name="EIPName"></param>
        ''' <returns>The error message text or the default value.</returns>
        ''' <remarks>Typically the error message will be an empty string when there is no error.</remarks>
        Public Overloads Shared Function ExtractErrorMessageFromEIPReply(ByVal RespText As String, ByVal EIPName As String) As String
            ' Returns an empty string rather than Nothing when no description element is found.
            Dim EIPMessage As String = ""

            ' Load the XML into an XMLDocument object to make it easier to parse the data
            Dim xmlDoc As New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(RespText)
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode(EIPPath(EIPName, "description"))
            If xmlNode IsNot Nothing Then
                Try
                    EIPMessage = xmlNode.InnerText
                Catch ex As Exception

                End Try
            End If

            Return EIPMessage
        End Function

        ''' <summary>Attempts to extract a collection of attribute values from the indicated EIP within the EIPData portion of the EOAPI response.</summary>
        ''' <param name="RespText">EOAPI Response as text</param>
        ''' <param name="EIPName">EIPName used to identify the proper section of the EOAPI response.</param>
        ''' <param name="AttrName">AttrName used to extract the value of the attribute</param>
        ''' <returns>Collection of attribute values for the specified EIPName</returns>
        ''' <remarks>Typically reply values are populated when a GET/GETSET request is issued.</remarks>
        Public Overloads Shared Function ExtractAttributeValuesFromEIPReply(ByVal RespText As String, ByVal EIPName As String, ByVal AttrName As String) As IDictionary(Of String, String)
            ' Keys are attribute names as written, prefix included. XML forbids repeated
            ' attributes on one element, so Add never meets a duplicate key.
            Dim AttributeValues As New Dictionary(Of String, String)

            ' Load the XML into an XMLDocument object to make it easier to parse the data
            Dim xmlDoc As New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(RespText)
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode(EIPPath(EIPName))
            If xmlNode IsNot Nothing Then
                ' Namespace declarations on the element are attributes in the DOM, so xmlns
                ' entries are returned too.
                For Each node As XmlNode In xmlNode.Attributes
                    AttributeValues.Add(node.Name, node.Value)
                Next
            End If

            Return AttributeValues
        End Function

        ''' <summary>Attempts to extract an attribute value from the indicated EIP within the EIPData portion of the EOAPI response.</summary>
        ''' <param name="RespText">EOAPI Response as text</param>
        ''' <param name="EIPName">EIPName used to identify the proper section of the EOAPI response.</param>
        ''' <param name="AttrName">AttrName used to extract the value of the attribute</param>
        ''' <returns>Attribute value</returns>
        ''' <remarks>Typically reply values are populated when a GET/GETSET request is issued.</remarks>
        Public Overloads Shared Function ExtractAttributeValueFromEIPReply(ByVal RespText As String, ByVal EIPName As String, ByVal AttrName As String) As String
            Dim AttributeValue As String = Nothing

            ' Load the XML into an XMLDocument object to make it easier to parse the data
            Dim xmlDoc As New XmlDocument()
            xmlDoc.XmlResolver = Nothing
            xmlDoc.LoadXml(RespText)
            Dim xmlNode As XmlNode = xmlDoc.SelectSingleNode(EIPPath(EIPName))
            If xmlNode IsNot Nothing Then
                Dim xmlAttr As XmlNode = xmlNode.Attributes.GetNamedItem(AttrName)
                ' Nothing means the attribute is absent. An attribute present with no value gives
                ' an empty string.
                If xmlAttr IsNot Nothing Then AttributeValue = xmlAttr.Value
            End If

            Return AttributeValue
        End Function

        ''' <summary>
        ''' XPath to the first element named Names(0) at any depth, then down its children named by the
        ''' rest. Names match whether or not the element is in the eoapi namespace: replies qualify
        ''' them, the requests built here do not.
        ''' </summary>
        Private Shared Function EIPPath(ByVal ParamArray Names() As String) As String
            Return "/" & String.Concat(Names.Select(Function(n) "/*[local-name()='" & n & "']"))
        End Function

        ''' <summary>
        ''' Shared by all fragment builders. No declaration is written, so fragments can be nested
        ''' with WriteRaw.
        ''' </summary>
        Private Shared Function CreateXmlWriter(ByVal builder As System.Text.StringBuilder) As XmlWriter
            Dim writerSettings As New XmlWriterSettings()
            writerSettings.OmitXmlDeclaration = True
            writerSettings.Encoding = System.Text.Encoding.UTF8
            Return XmlWriter.Create(builder, writerSettings)
        End Function

        ''' <summary>Build the entire eoapi XMLRequest contained within the dms element.</summary>
        ''' <param name="Node">The eoapi XMLRequest.</param>
        ''' <returns>A string containing the eoapi XMLRequest.</returns>
        ''' <remarks></remarks>
        Private Function BuildDMSRequest(ByVal Node As XmlNode) As String
            Dim builder As New System.Text.StringBuilder()
            Dim writer As XmlWriter = CreateXmlWriter(builder)

            writer.WriteStartElement("execute")

            ' The element name and attributes are copied, but child nodes are not.
            writer.WriteStartElement(Node.Name)
            For Each attr As XmlAttribute In Node.Attributes
                writer.WriteAttributeString(attr.Name, attr.Value)
            Next attr

            writer.WriteEndElement()

            writer.WriteEndElement()
            writer.Close()

            ' Wrapped through the string overload; the IncludeTimeDate property still applies.
            Return BuildDMSRequest(builder.ToString())
        End Function

#End Region

    End Class
End Namespace
