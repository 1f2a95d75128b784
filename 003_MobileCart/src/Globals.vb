Option Strict On

Imports System.Collections.Generic
Imports System.Text
Imports ENA = RenleTro.RFID.EPCglobal
Imports RenleTro

''' <summary>
''' Members of a Module are shared and can be reached without qualification throughout the
''' namespace.
''' </summary>
Public Module Globals

    ''' <summary>
    ''' Maximum possible number of tag positions
    ''' </summary>
    Public Const MaxTagPositions As Integer = 4

    ''' <summary>
    ''' Message parts of wrapped exceptions: ERR &amp; method name &amp; UNEXPECTED_ERR. ERR is declared
    ''' here so that it does not bind to Visual Basic's Err object.
    ''' </summary>
    Public Const ERR As String = "Error in "
    Public Const UNEXPECTED_ERR As String = ": unexpected error"

    ''' <summary>Heading and caption of the handheld sync summary.</summary>
    Public Const SUMMARY As String = "Sync with handheld summary:"
    Public Const RESULTS As String = "Sync Results"

    ''' <summary>
    ''' Folder of the tag commission files, on the handheld and beside the program; it ends with its
    ''' separator so that file names are appended to it directly.
    ''' </summary>
    Public Const COLLECTION_DATA As String = "CollectionData\"
    ''' <summary>Pattern of the tag association files on the handheld.</summary>
    Public Const TAG_ASSOCIATION_DATA As String = "TagAssociation*.xml"

    ''' <summary>Elements of a tag commission file: its start time and one element per tag record.</summary>
    Public Const UTC_TIMESTAMP As String = "UTCTimeStamp"
    Public Const HH_XML_RECORD As String = "TagRecord"

    ''' <summary>The status message flashes while scanning, waiting or in fault.</summary>
    Public gFlashStatusMessageColor As Boolean = True

    ''' <summary>Set to refuse any further tag list changes (remove, single read, product reload).</summary>
    Public gbStopScansNow As Boolean = False


    ''' <summary>
    ''' Time the current production order was started
    ''' </summary>
    Public OrderStartTime As DateTime
    Public Class OrderRecord
        Public OrderNumber As String
        Public ContainerId As String
        Public PalletQty As Integer
    End Class


    ''' <summary>
    ''' Product information record tied to product ID.
    ''' In practice this is the item master data.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class ProductRecord

        ''' <summary>
        ''' Characters used to represent enabled or disabled tag positions in string format
        ''' </summary>
        ''' <remarks></remarks>
        Public Const TagPosEnabledChar As Char = "T"c
        Public Const TagPosDisabledChar As Char = "-"c

        ''' <summary>
        ''' This product's ID (item number)
        ''' </summary>
        ''' <remarks></remarks>
        Public ProductId As String

        ''' <summary>
        ''' Other possibly human-understandable descriptions of this product
        ''' </summary>
        ''' <remarks></remarks>
        Public Description As String

        Public desc_1 As String
        Public desc_2 As String

        ''' <summary>
        ''' Bit enabled for each tag position that this product uses.
        ''' </summary>
        Public TagPositionSet() As Boolean = New Boolean(MaxTagPositions - 1) {}

        ''' <summary>
        ''' Number of enabled tag positions
        ''' </summary>
        Public ReadOnly Property TagCount() As Integer
            Get
                ' Counts True entries, so positions "T-T-" give 2. The result ranges from 0 to
                ' the array length.
                Dim cnt As Integer = 0
                For Each b As Boolean In TagPositionSet
                    If b Then cnt += 1
                Next
                Return cnt
            End Get
        End Property


        ''' <summary>
        ''' GRAI96 filter value for products (always all-other)
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly GRAI96FilterValue As Byte = 0

        ''' <summary>
        ''' Partition value for this product's GRAI-96 encoding
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly GRAI96Partitionvalue As Byte = 3

        ''' <summary>
        ''' Company prefix integer for this product's GRAI-96 code
        ''' </summary>
        Public GRAI96CompanyPrefix As ULong

        ''' <summary>
        ''' Asset type integer for this product's GRAI-96 code
        ''' </summary>
        Public GRAI96AssetType As UInteger


        ''' <summary>
        ''' Container ID of this product as a string
        ''' </summary>
        ''' <remarks></remarks>
        Public ContainerID As String

        ''' <summary>
        ''' Item master number
        ''' </summary>
        ''' <remarks></remarks>
        Public ItemMaster As String


        ''' <summary>
        ''' Get the ordered quantity of a given item 
        ''' </summary>
        ''' <remarks></remarks>
        Public QuantityOrdered As Integer


        ''' <summary>
        ''' Quantity of items to be shipped
        ''' </summary>
        ''' <remarks></remarks>
        Public QuantityToShip As Integer


        ''' <summary>
        ''' Optional field that is the same as ItemMaster unless there is was a "SHOW".
        ''' </summary>
        ''' <remarks></remarks>
        Public Item_no As String


        ''' <summary>
        ''' Get sales order number
        ''' </summary>
        ''' <remarks></remarks>
        Public ord_no As String

        ''' <summary>
        ''' Get Customer Number
        ''' </summary>
        ''' <remarks></remarks>
        Public Cus_no As String

        ' Bill to and ship to addresses
        Public Bill_To_Name As String
        Public Bill_To_Addr_1 As String
        Public Bill_To_Addr_2 As String
        Public Bill_to_addr_3 As String
        Public Bill_to_country As String
        Public Ship_to_name As String
        Public Ship_to_addr_1 As String
        Public Ship_to_addr_2 As String
        Public Ship_to_addr_3 As String
        Public Ship_to_Country As String


        ''' <summary>
        ''' GRAI-96 encoding string of this product code with the given serial number.
        ''' </summary>
        Public ReadOnly Property GRAI96Pattern() As String
            Get
                Try
                    ' Serial 0 is used because it encodes as one trailing character, which the
                    ' following line trims off to leave the pattern prefix.
                    Dim instance As String = New ENA.GRAI96(GRAI96FilterValue, GRAI96Partitionvalue, GRAI96CompanyPrefix, GRAI96AssetType, 0UL).GetEncodingString

                    ' Trim off the serial number and replace it with RFID URN wildcard character
                    Return instance.Substring(0, instance.Length - 1) & "*"
                Catch ex As Exception
                    ' Any failure building the code returns this text instead of throwing, so
                    ' the property and ToString never raise here. Callers cannot tell an error
                    ' from a pattern by type.
                    Return String.Format("Invalid GRAI96 codes in product record {0}: filter={1}, part={2}, cp={3}, type={4}", ProductId, GRAI96FilterValue, GRAI96Partitionvalue, GRAI96CompanyPrefix, GRAI96AssetType)
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Return string containing info about tag positions set in this record
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function GetTagPositionSetAsString() As String
            ' One character per array element, in position order: positions 0 and 2 enabled
            ' give "T-T-".
            Dim ResultStr As String = ""
            For Each b As Boolean In TagPositionSet
                ResultStr &= CType(IIf(b, TagPosEnabledChar, TagPosDisabledChar), Char)
            Next
            Return ResultStr
        End Function

        ''' <summary>
        ''' Set tag position set array from string
        ''' </summary>
        ''' <param name="Str"></param>
        ''' <remarks></remarks>
        Public Sub SetTagPositionSetFromString(ByVal Str As String)
            ' ReDim without Preserve resets every position to disabled first, so "T" gives
            ' "T---" and an empty string disables all. A Nothing string throws at Str.Length.
            ReDim TagPositionSet(MaxTagPositions - 1)
            For i = 0 To Str.Length - 1
                ' Characters beyond the array are ignored, so "TTTTTT" enables only the four
                ' positions.
                If i >= TagPositionSet.Length Then Exit For
                ' Only an exact uppercase T enables a position; lowercase t or any other
                ' character reads as disabled.
                TagPositionSet(i) = (Str.Chars(i) = TagPosEnabledChar)
            Next

        End Sub

        ''' <summary>
        ''' Create a GRAI96 code from this product record and given serial number
        ''' </summary>
        ''' <param name="SerialNumber"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function CreateGRAI96(ByVal SerialNumber As ULong) As ENA.GRAI96
            ' Filter and partition are fixed per record; only the serial changes from one
            ' pallet to the next.
            Return New ENA.GRAI96(GRAI96FilterValue, GRAI96Partitionvalue, GRAI96CompanyPrefix, GRAI96AssetType, SerialNumber)
        End Function

        ''' <summary>
        ''' Show product info in human readable format
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            Return String.Format("Product '{0}', pattern {1}", ProductId, GRAI96Pattern)
        End Function

    End Class


    ''' <summary>
    ''' Structure for holding nonvolatile information that is updated and saved whenever
    ''' a GRAI96 hexcode has been successfully written to a tag. 
    ''' </summary>
    Public Class ProductionStatusRecord
        Public GRAI96CompanyPrefix As ULong
        Public GRAI96AssetType As UInteger
        Public LastGRAI96SerialNumber As ULong
        Public Timestamp As DateTime

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Only prefix, asset type and serial are kept. Filter and partition are not stored in
        ''' this record.
        ''' </summary>
        Public Sub New(ByVal GRAI96Value As ENA.GRAI96, ByVal Timestamp As DateTime)
            Me.GRAI96CompanyPrefix = GRAI96Value.CompanyPrefix
            Me.GRAI96AssetType = GRAI96Value.AssetType
            Me.LastGRAI96SerialNumber = GRAI96Value.SerialNumber
            Me.Timestamp = Timestamp
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("GRAI96 production state: Prefix={0}, Type={1}, Serial={2}, Time {3}", GRAI96CompanyPrefix, GRAI96AssetType, LastGRAI96SerialNumber, Timestamp)
        End Function
    End Class

    ''' <summary>
    ''' Record structure for saving information about tag commissioning in a flat ASCII file
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TagCommissionRecord
        Public GRAI96 As String
        Public GRAI96Hex As String
        Public TagQty As Integer
        Public StationId As String
        Public Timestamp As DateTime

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The encoding and hex text are captured at construction, so the record does not
        ''' follow later changes to GRAI96Value.
        ''' </summary>
        Public Sub New(ByVal GRAI96Value As ENA.GRAI96, ByVal TagQty As Integer, ByVal StationId As String, ByVal Timestamp As DateTime)
            Me.GRAI96 = GRAI96Value.GetEncodingString
            Me.GRAI96Hex = GRAI96Value.GetHexString
            Me.TagQty = TagQty
            Me.StationId = StationId
            Me.Timestamp = Timestamp
        End Sub

        Public Overrides Function ToString() As String
            Return String.Format("Tag commission record: GRAI96 = {0}, hex = {1}, Qty = {2}, StationID = {3}, time {4}", GRAI96, GRAI96Hex, TagQty, StationId, Timestamp)
        End Function
    End Class

    ''' <summary>
    ''' No explicit values are given, so Undefined is 0 and an uninitialised field of this type
    ''' reads as Undefined.
    ''' </summary>
    Public Enum ResultCode As Integer
        Undefined       ' State has not been defined
        NoResult        ' Valid state name unknown but there is no valid RFID tag present and result of ongoing process not known
        Failed          ' There is a valid RFID tag here and the main process cannot complete (warning, critical, or fatal)
        Passed          ' There is a valid tag here and the main process has completed successfully
    End Enum

    ''' <summary>
    ''' Lifecycle: NoTag never changes. TagUnprocessed goes to TagWriting in SetWritingState,
    ''' TagWriting goes to TagWriteSuccess or TagWriteFailed in UpdateResults, and
    ''' TagWriteFailed goes back to TagWriting in SetRewriteState.
    ''' </summary>
    Public Enum TagHolderState As Integer
        NoTag = 0               ' No tag
        TagUnprocessed = 1      ' Tag present, but has not been written to or read yet
        TagWriting = 2          ' Tag is being written to 
        TagWriteFailed = 3      ' Tag write failed
        TagWriteSuccess = 4     ' Tag write success
    End Enum

    ''' <summary>
    ''' Status for a single location on a tag holder.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class TagHolderStatus

        Public State As TagHolderState = TagHolderState.NoTag
        Public WriteAttemptFailCount As Integer = 0

        Public Sub New(ByVal HasTag As Boolean)
            If HasTag Then
                State = TagHolderState.TagUnprocessed
            Else
                State = TagHolderState.NoTag
            End If
            WriteAttemptFailCount = 0
        End Sub

        ''' <summary>
        ''' Any state but NoTag counts, so failed and written positions still report a tag.
        ''' </summary>
        Public ReadOnly Property HasTag() As Boolean
            Get
                Return Not (State = TagHolderState.NoTag)
            End Get
        End Property

        Public ReadOnly Property WritingTag() As Boolean
            Get
                Return State = TagHolderState.TagWriting
            End Get
        End Property

        Public ReadOnly Property TagWriteComplete() As Boolean
            Get
                Return State = TagHolderState.TagWriteSuccess
            End Get
        End Property

        Public ReadOnly Property TagWriteFailed() As Boolean
            Get
                Return State = TagHolderState.TagWriteFailed
            End Get
        End Property

        Public Sub SetWriteSuccess()
            State = TagHolderState.TagWriteSuccess
            ' Resetting on success makes the count the number of failures since the last
            ' success.
            WriteAttemptFailCount = 0
        End Sub

        Public Sub SetWriteFailed()
            State = TagHolderState.TagWriteFailed
            ' No upper bound; each call adds one.
            WriteAttemptFailCount += 1
        End Sub

    End Class

    ''' <summary>
    ''' Structure used to track the status of a pallet that is currently under action
    ''' </summary>
    ''' <remarks></remarks>
    Public Class PalletStatus

        Public GRAI96Value As ENA.GRAI96 = Nothing

        ''' <summary>
        ''' Elements are Nothing until the constructor fills each of them.
        ''' </summary>
        Public TagHolderStatus(MaxTagPositions - 1) As TagHolderStatus

        Public WriteAttempts As Integer
        Public RetryAttempts As Integer

        ''' <summary>
        ''' Create a new pallet status record
        ''' </summary>
        ''' <param name="GRAI96Value"></param>
        ''' <param name="TagPositionSet">Which tag positions are set for this product</param>
        ''' <remarks></remarks>
        Public Sub New(ByVal GRAI96Value As ENA.GRAI96, ByVal TagPositionSet() As Boolean)
            ' A Nothing GRAI96Value throws here. The pallet holds the Clone result, not the
            ' caller's reference.
            Me.GRAI96Value = CType(GRAI96Value.Clone, ENA.GRAI96)
            ' The loop covers all MaxTagPositions holders, so TagPositionSet needs at least
            ' that many elements or IndexOutOfRangeException is thrown.
            For i = 0 To TagHolderStatus.Length - 1
                TagHolderStatus(i) = New TagHolderStatus(TagPositionSet(i))
            Next
            WriteAttempts = 0
            RetryAttempts = 0
        End Sub


        ''' <summary>
        ''' Get the number of tag positions currently populated with a tag
        ''' </summary>
        Public ReadOnly Property TagCount() As Integer
            Get
                Dim cnt As Integer = 0
                For Each ths As TagHolderStatus In TagHolderStatus
                    If ths.HasTag Then cnt += 1
                Next
                Return cnt
            End Get
        End Property

        ''' <summary>
        ''' All tags successfully written
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property AllTagsWritten() As Boolean
            Get
                ' Only failures count, so a pallet with no tags, or with tags still
                ' unprocessed or writing, reports True.
                Return NumWriteFailedTags = 0
            End Get
        End Property


        ''' <summary>
        ''' Number of tags where a write failure was recorded
        ''' </summary>
        ''' <remarks></remarks>
        Public ReadOnly Property NumWriteFailedTags() As Integer
            Get
                Dim cnt As Integer = 0
                For Each ths As TagHolderStatus In Me.TagHolderStatus
                    If ths.TagWriteFailed Then cnt += 1
                Next
                Return cnt
            End Get
        End Property


        ''' <summary>
        ''' Set all unprocessed tags to the writing state that are processed
        ''' while the pallet is under normal initial processing
        ''' </summary>
        Public Sub SetWritingState()
            For i = 0 To Me.TagHolderStatus.Length - 1
                ' Failed holders are left for SetRewriteState. WriteAttempts still rises when
                ' no holder changed.
                If Me.TagHolderStatus(i).State = TagHolderState.TagUnprocessed Then Me.TagHolderStatus(i).State = TagHolderState.TagWriting
            Next
            WriteAttempts += 1
        End Sub

        ''' <summary>
        ''' Set writing state to all tag holders whose previous state was failed
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub SetRewriteState()
            For i = 0 To Me.TagHolderStatus.Length - 1
                ' Unlike SetWritingState, this changes neither WriteAttempts nor
                ' RetryAttempts.
                If Me.TagHolderStatus(i).State = TagHolderState.TagWriteFailed Then Me.TagHolderStatus(i).State = TagHolderState.TagWriting
            Next
        End Sub


        ''' <summary>
        ''' Return an array with enabled states for all tag enables which are in the 
        ''' currently writing state (ready to write a tag)
        ''' </summary>
        ''' <param name="AntennaStates"></param>
        ''' <param name="NumEnabled"></param>
        ''' <remarks></remarks>
        Public Sub GetAntennaStates(ByRef AntennaStates() As Boolean, ByRef NumEnabled As Integer)
            ' Replaces the caller's array. Index i is both antenna i and tag position i.
            ReDim AntennaStates(TagHolderStatus.Length - 1)
            NumEnabled = 0
            For i = 0 To TagHolderStatus.Length - 1
                AntennaStates(i) = TagHolderStatus(i).WritingTag
                If AntennaStates(i) Then NumEnabled += 1
            Next
        End Sub


        ''' <summary>
        ''' Update tag write status from the AntennaResults array returned from an
        ''' RFID pallet write. Counts pass & fail results and assigns state from 
        ''' pass/fail and writing state.
        ''' </summary>
        ''' <param name="AntennaResults"></param>
        ''' <param name="PassCount"></param>
        ''' <param name="FailCount"></param>
        ''' <remarks></remarks>
        Public Sub UpdateResults(ByVal AntennaResults() As Boolean, ByRef PassCount As Integer, ByRef FailCount As Integer)
            PassCount = 0
            FailCount = 0
            ' PassCount plus FailCount equals the number of holders that were in TagWriting at
            ' the call.
            For i = 0 To TagHolderStatus.Length - 1

                ' This logic used to work fine with only one disabled antenna, but SuperCart
                ' uses both antennae and thus may have none disabled. Therefore we need to
                ' check whether the loop counter is within range for the result array.

                If TagHolderStatus(i).WritingTag Then
                    ' A result array shorter than the positions counts the missing entries as
                    ' failures: four writing holders and two results leave positions 2 and 3
                    ' failed.
                    If (i < AntennaResults.Length) AndAlso AntennaResults(i) Then
                        TagHolderStatus(i).SetWriteSuccess() : PassCount += 1
                    Else
                        TagHolderStatus(i).SetWriteFailed() : FailCount += 1
                    End If
                End If
                ' Tag positions not being written keep their current state
            Next
        End Sub


    End Class

    ''' <summary>
    ''' Structure used in recording production totals
    ''' </summary>
    Public Class ProductionStatistics
        Public TotalPalletTagWrites As Integer
        Public TotalPalletTagWriteRetries As Integer
        Public TotalTagWrites As Integer            ' Total number of tag writes in this order
        Public TotalTagWriteSuccesses As Integer    ' Total number of successful tag writes in this order
        Public TotalTagWriteFailures As Integer     ' Total number of failed tag writes in this order
        Public TagWriteFailuresInARow As Integer    ' Number of tag write failures in a row

    End Class

    ''' <summary>
    ''' Product record structure from the external product list table
    ''' </summary>
    Public Class ProductRecordStub
        Public CompanyPrefix As String
        Public AssetType As String
        Public ProductID As String

        Public Overrides Function ToString() As String
            Return ProductID
        End Function

    End Class

    ''' <summary>
    ''' Shipment detail record structure from the external product list table
    ''' </summary>
    Public Class ShipmentDetailRecordStub
        Public ShipmentID As String
        Public GRAI96 As String
        Public TimeStamp As DateTime

        Public Overrides Function ToString() As String
            Return ShipmentID
        End Function
    End Class

End Module
