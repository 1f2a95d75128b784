' Turns scanner reads into logged scans for the main form, and keeps the list view, the in-memory
' tag lists and the tag count consistent with each other. Menu items and the single-read panel set
' mode flags and turn the reader on or off. The tag log view lets the user drop entries through
' RemoveTagFromReads, which prunes the matching list and lowers mTagCount. Either
' WriteTagsToDatabase overload inserts one readergroup row and then one tag row per tag, and every
' row of a scan shares the same timestamp string. Most handlers do nothing while gbStopScansNow is
' set.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.RFID
Imports RenleTro.RFID.EPCglobal
Imports GardeNix.Utilities
Imports System.Xml

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Running total shown in lblTagCount; RemoveTagFromReads lowers it by one for each entry it
    ''' actually finds in a list.
    ''' </summary>
    Dim mTagCount As Integer
    ''' <summary>
    ''' Declared without New, so it must be assigned before RemoveTagFromReads uses it; otherwise
    ''' the resulting exception is caught there and shown as a message box.
    ''' </summary>
    Dim mTagList As List(Of EPCAbstract)
    ''' <summary>
    ''' Raw strings for reads that did not become EPC objects; the second WriteTagsToDatabase
    ''' overload stores them as they are.
    ''' </summary>
    Dim mTagStringList As List(Of String)
    ''' <summary>
    ''' Created up front, unlike the two lists above, so removal from the single-read lists works
    ''' even before any full scan.
    ''' </summary>
    Dim mSingleTagList As New List(Of EPCAbstract)
    Dim mSingleTagStringList As New List(Of String)
    ''' <summary>
    ''' In btnSingleReadOK_Click, True means lvTagLog item tags are compared as strings, and False
    ''' means they are compared as GRAI96 URIs.
    ''' </summary>
    Dim mbReadAmazonTags As Boolean
    Dim mbReadPeltaLinTags As Boolean
    ''' <summary>
    ''' Set when the single-read panel opens and cleared only when its OK button is pressed.
    ''' </summary>
    Dim mbSingleReadActive As Boolean
    ''' <summary>
    ''' Stays True only for the span of the EnableRead call in btnSingleRead_Click.
    ''' </summary>
    Dim mbSingleRead As Boolean

    ''' <summary>
    ''' Sets one mode flag and clears the other before reading, so the string comparison mode is
    ''' switched off.
    ''' </summary>
    Private Sub EuropeanUniTagsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EuropeanUniTagsToolStripMenuItem.Click
        mbReadPeltaLinTags = True
        mbReadAmazonTags = False
        ReadTags()
    End Sub

    ''' <summary>
    ''' Only the string-mode flag is set here; the other mode flag keeps whatever value it already
    ''' had.
    ''' </summary>
    Private Sub AmazonTagsToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AmazonTagsToolStripMenuItem.Click
        mbReadAmazonTags = True
        ReadTags()
    End Sub

    Private Sub mImpinj_Tags(ByVal sender As Object, ByVal e As EventArgs)
        Exit Sub
    End Sub

    ''' <summary>
    ''' The first node supplies the readergroup fields, then every node, the first included, gets
    ''' its own tag row. On failure the error is logged and shown, and the function ends without a
    ''' Return, so the caller receives Nothing.
    ''' </summary>
    Private Function WriteTagsToDatabase(ByVal xmlNodeList As List(Of XmlNode)) As String
        Dim SQLcmd As String = ""
        Dim now_date As String = ""
        Try
            'We get a list of XmlNodes that represent tag metadata.  Each node has several child nodes
            'that contain pieces of data.

            Dim oNode As XmlNode
            Dim tag_uri As String
            Dim tag_container As String
            Dim tag_company As String
            Dim tag_order As String
            Dim tag_upc As String
            Dim tag_kanban As String
            Dim tag_product As String
            ' The first node should be the driver, which contains container, product, company, and order
            oNode = xmlNodeList(0)
            ' Child names are upper-cased, so matching ignores case. Unknown children are skipped,
            ' and a repeated child overwrites the earlier value.
            For Each childnode As XmlNode In oNode
                Select Case childnode.Name.ToUpper
                    Case "URI"
                        tag_uri = childnode.InnerText
                    Case "CONTAINER"
                        tag_container = childnode.InnerText
                    Case "COMPANY"
                        tag_company = childnode.InnerText
                    Case "ORDER"
                        tag_order = childnode.InnerText
                    Case "UPC"
                        tag_upc = childnode.InnerText
                    Case "KANBAN"
                        tag_kanban = childnode.InnerText
                    Case "PRODUCT"
                        tag_product = childnode.InnerText
                End Select
            Next
            ' Parse info into metadata table

            now_date = Format(Now(), "yyyy-MM-dd HH:mm:ss")
            ' The order and URI values read above are not written to this row. barcode and enddate
            ' both get Now.ToString(), which follows the current culture's format, not the fixed
            ' format used for date.
            SQLcmd = "INSERT INTO readergroup " _
                + "(date,containerid,upc,kanban,product,company,barcode,enddate) " _
                + "VALUES(" _
                + "'" + now_date + "'," _
                + "'" + EscapeSql(tag_container) + "'," _
                + "'" + EscapeSql(tag_upc) + "'," _
                + "'" + EscapeSql(tag_kanban) + "'," _
                + "'" + EscapeSql(tag_product) + "'," _
                + "'" + EscapeSql(tag_company) + "'," _
                + "'" + Now.ToString() + "'," _
                + "'" + Now.ToString() + "'" _
                + ")"

            ' Any affected-row count other than one throws before any tag row is inserted.
            If mDataAccess.ExecuteNonQuery(SQLcmd) <> 1 Then
                Throw New Exception("database insert failed: readergroup")
            End If

            ' Now that the metadata is output, parse other nodes into the tag entry list
            For Each oNode In xmlNodeList
                ' SelectSingleNode matches the lowercase name "uri" exactly, unlike the
                ' case-insensitive loop above. A node without it throws here, and rows already
                ' inserted in this method stay in the table.
                tag_uri = oNode.SelectSingleNode("uri").InnerText
                ' The driverid column receives the current time as text.
                SQLcmd = "INSERT INTO tag " _
                    + "(scandate,uri,driverid) " _
                    + "VALUES(" _
                    + "'" + now_date + "'," _
                    + "'" + EscapeSql(tag_uri) + "'," _
                    + "'" + Now.ToString() + "'" _
                    + ")"

                If mDataAccess.ExecuteNonQuery(SQLcmd) <> 1 Then
                    Throw New Exception("database insert failed: tag")
                End If
            Next
            Return now_date
        Catch ex As Exception
            ' The error is logged and shown but not rethrown, so the caller learns of failure only
            ' from the return value.
            AppLogger.LogMsgUncond(LogLevel.ERROR, "WriteTagsToDatabase failed: {0}", _
                                    getFullErrorMessage(ex))
            MsgBox(getFullErrorMessage(ex))
        End Try
    End Function

    ''' <summary>
    ''' Write data to the database
    ''' </summary>
    ''' <param name="tagList">List of EPCAbstract objects that were read as a result of the user pressing the Scan Tags button</param>
    ''' <param name="tagStringList">List of unrecognized tags read for the user pressing the Scan Tags button</param>
    Private Function WriteTagsToDatabase(ByVal tagList As List(Of EPCAbstract), ByVal tagStringList As List(Of String)) As String
        Dim SQLcmd As String = ""
        Dim tag_entry_date As String = ""

        Try
            ' If nothing is selected, currentRecord is Nothing. The If() operators below read it
            ' only when tagStringList is empty, so reading a field then throws into the Catch.
            Dim currentRecord As ProductRecordStub = cboProduct.SelectedItem
            Dim uri As String
            'Insert a "container record" with data from the main screen
            tag_entry_date = Format(Now(), "yyyy-MM-dd HH:mm:ss")
            ' Column mapping: containerid gets the company prefix, upc the container text, kanban
            ' the order number, product the combo text, company the asset type, and barcode
            ' OrderStartTime. For example, with two unrecognized strings, containerid and company
            ' are both stored as empty strings.
            SQLcmd = "INSERT INTO readergroup " _
                + "(date,containerid,upc,kanban,product,company,barcode,enddate) " _
                + "VALUES(" _
                + "'" + tag_entry_date + "'," _
                + "'" + EscapeSql(If(tagStringList.Count > 0, String.Empty, currentRecord.CompanyPrefix)) + "'," _
                + "'" + EscapeSql(txtContainer.Text) + "'," _
                + "'" + EscapeSql(txtOrderNumber.Text) + "'," _
                + "'" + EscapeSql(cboProduct.Text) + "'," _
                + "'" + EscapeSql(If(tagStringList.Count > 0, String.Empty, currentRecord.AssetType)) + "'," _
                + "'" + CStr(OrderStartTime) + "'," _
                + "'" + Now.ToString() + "'" _
                + ")"

            ' Unlike the tag inserts below, this one must affect exactly one row, or the method
            ' throws.
            If mDataAccess.ExecuteNonQuery(SQLcmd) <> 1 Then
                Throw New Exception("database insert failed: readergroup")
            End If

            'And insert records for other the other tags read
            For Each oNode As GRAI96 In tagList
                ' Replace removes every occurrence of the prefix, not only a leading one, leaving
                ' the bare URI that is stored.
                uri = Replace(oNode.GetEPCTagURIString(), oNode.UriEpcTagPrefix, "")
                SQLcmd = "INSERT INTO tag " _
                    + "(scandate,uri,driverid) " _
                    + "VALUES(" _
                    + "'" + tag_entry_date + "'," _
                    + "'" + EscapeSql(uri) + "'," _
                    + "'" + Now.ToString() + "'" _
                    + ")"

                ' The affected-row count is ignored here, so a zero count passes quietly and only
                ' exceptions reach the Catch.
                mDataAccess.ExecuteNonQuery(SQLcmd)
            Next

            'Also insert records for tags read that aren't recognizable
            For Each tag_entry As String In tagStringList
                SQLcmd = "INSERT INTO tag " _
                    + "(scandate,uri,driverid) " _
                    + "VALUES(" _
                    + "'" + tag_entry_date + "'," _
                    + "'" + EscapeSql(tag_entry) + "'," _
                    + "'" + Now.ToString() + "'" _
                    + ")"

                mDataAccess.ExecuteNonQuery(SQLcmd)
            Next

            Return tag_entry_date
        Catch ex As Exception
            AppLogger.LogMsgUncond(LogLevel.ERROR, "WriteTagsToDatabase failed: {0}", _
                                    getFullErrorMessage(ex))
            MsgBox(getFullErrorMessage(ex))
            tag_entry_date = ""
        Finally
            ' A failed write returns an empty string, because the Catch clears the timestamp
            ' before this assignment sets the result.
            WriteTagsToDatabase = tag_entry_date
        End Try

    End Function

    Private Sub tmrStatusFlasher_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrStatusFlasher.Tick
        ' The exception is swallowed so a single failed repaint does not surface an error on every
        ' timer tick.
        Try
            FlashStatusMessageColor()
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Each tick swaps the panel background between a strong shade and its pale partner, and gives
    ''' the label the other shade, so text and background trade colors. A background outside the six
    ''' listed colors is left unchanged. Color equality also compares known-color identity, so a
    ''' color built from the same ARGB values matches no case.
    ''' </summary>
    Private Sub FlashStatusMessageColor()
        If gFlashStatusMessageColor Then
            Try
                Select Case pnlStatusHolder.BackColor
                    Case Color.LimeGreen
                        pnlStatusHolder.BackColor = Color.PaleGreen
                        lblStatusMessage.ForeColor = Color.LimeGreen
                    Case Color.PaleGreen
                        pnlStatusHolder.BackColor = Color.LimeGreen
                        lblStatusMessage.ForeColor = Color.PaleGreen
                    Case Color.Red
                        pnlStatusHolder.BackColor = Color.PaleVioletRed
                        lblStatusMessage.ForeColor = Color.Red
                    Case Color.PaleVioletRed
                        pnlStatusHolder.BackColor = Color.Red
                        lblStatusMessage.ForeColor = Color.PaleVioletRed
                    Case Color.Yellow
                        pnlStatusHolder.BackColor = Color.PaleGoldenrod
                        lblStatusMessage.ForeColor = Color.Yellow
                    Case Color.PaleGoldenrod
                        pnlStatusHolder.BackColor = Color.Yellow
                        lblStatusMessage.ForeColor = Color.PaleGoldenrod
                End Select
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub lblStatusValue_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblStatusValue.Click
        ' Every click reruns initialization, so this label doubles as a retry control. Success
        ' shows nothing.
        Select Case mSysMgr.Initialize
            Case SystemManager.eInitErrMsg.InitESuccess
            Case SystemManager.eInitErrMsg.InitEApexFail
                MsgBox("Please configure the reader.")
            Case SystemManager.eInitErrMsg.InitELLRPFail
                MsgBox("Reader configuration failed.")
            Case SystemManager.eInitErrMsg.InitEUnknown
                MsgBox("An unknown error occurred.")
        End Select
    End Sub


    Private Sub lvTagLog_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lvTagLog.SelectedIndexChanged
        ' The remove button is enabled, and drawn in the brighter red, only while at least one log
        ' entry is selected.
        If lvTagLog.SelectedItems.Count > 0 Then
            btnRemoveEntry.BackColor = Color.Tomato
            btnRemoveEntry.Enabled = True
        Else
            btnRemoveEntry.BackColor = Color.DarkSalmon
            btnRemoveEntry.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' Removes a selected item from the listview and its backing list of tags and list of strings
    ''' </summary>
    Private Sub btnRemoveEntry_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnRemoveEntry.Click
        If gbStopScansNow Then
            Exit Sub
        End If

        Dim deleteTextUri As String = ""
        Dim deleteEpcUri As GRAI96 = Nothing
        Dim bNoRedsLeft As Boolean = True

        Try
            For Each selectedItem As ListViewItem In lvTagLog.SelectedItems
                Try
                    ' A Tag of Nothing throws here, and the Catch drops the row from the view
                    ' without touching the tag lists.
                    deleteTextUri = selectedItem.Tag.ToString
                    ' With late binding, a String Tag fails this cast after deleteTextUri is
                    ' already set, leaving deleteEpcUri as Nothing, so RemoveTagFromReads takes
                    ' its string path.
                    deleteEpcUri = selectedItem.Tag
                Catch exSelecting As Exception
                    lvTagLog.Items.Remove(selectedItem)
                End Try

                If Not deleteTextUri Is Nothing Then
                    RemoveTagFromReads(deleteTextUri, deleteEpcUri)
                    lvTagLog.Items.Remove(selectedItem)
                End If
                ' Resetting both variables for each item stops one item's values from carrying
                ' into the next item's removal.
                deleteTextUri = ""
                deleteEpcUri = Nothing
            Next

            ' The log background goes back to white only once no remaining row has a red
            ' background.
            For Each itemInListView As ListViewItem In lvTagLog.Items
                If itemInListView.BackColor = Color.Red Then
                    bNoRedsLeft = False
                End If
            Next
            If bNoRedsLeft = True Then lvTagLog.BackColor = Color.White


        Catch ex As Exception
            MsgBox("RemoveEntry_Click failed: " + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Find a tag by String and remove it from our list.  We have to handle 
    ''' both GRAI96 objects and strings here.  That's ugly.
    ''' </summary>
    ''' <param name="textEpcUri">Text representation of the tag URI.  It gets compared to the list of Strings.</param>
    ''' <param name="deleteEpcUri">EPC object.  If we call RemoveTagFromReads from the user clicking the btnRemoveEntry button,
    ''' we may have a GRAI96 object, but otherwise the tags' string representations will be passed with Nothing for the EPC.
    ''' We just have to figure out which object we should use right here.</param>
    Private Sub RemoveTagFromReads(ByVal textEpcUri As String, ByVal deleteEpcUri As GRAI96)
        If gbStopScansNow Then
            Exit Sub
        End If

        Try
            Dim bCanDecrementCount As Boolean = False

            ' An EPC object is searched only in the EPC lists, and text only in the string lists.
            ' List.Remove drops just the first match, so a duplicate entry stays.
            If Not deleteEpcUri Is Nothing Then
                If mTagList.Contains(deleteEpcUri) Then
                    mTagList.Remove(deleteEpcUri)
                    bCanDecrementCount = True
                End If
                If mSingleTagList.Contains(deleteEpcUri) Then
                    mSingleTagList.Remove(deleteEpcUri)
                    bCanDecrementCount = True
                End If
            Else
                If mTagStringList.Contains(textEpcUri) Then
                    mTagStringList.Remove(textEpcUri)
                    bCanDecrementCount = True
                End If
                If mSingleTagStringList.Contains(textEpcUri) Then
                    mSingleTagStringList.Remove(textEpcUri)
                    bCanDecrementCount = True
                End If
            End If

            ' The count drops by one even if the tag was removed from both the full list and the
            ' single list.
            If bCanDecrementCount Then
                mTagCount -= 1
                lblTagCount.Text = mTagCount.ToString
            End If

        Catch ex As Exception
            MsgBox("RemoveEntry_Click failed: " + ex.Message)
        End Try
    End Sub

    Private Sub PopulateProducts()
        Dim dsProductList As DataSet
        If Not gbStopScansNow Then
            Try
                dsProductList = mDataAccess.ExecuteQuery("SELECT companyprefix, assettype, productid FROM product")
                ' The combo is cleared before the query result is checked, so a Nothing result
                ' leaves it empty.
                cboProduct.Items.Clear()

                If Not dsProductList Is Nothing Then
                    ' Only the first table is read. A DBNull field becomes an empty string through
                    ' ToString.
                    For Each datarowPackage As DataRow In dsProductList.Tables(0).Rows
                        Dim productHolder As New ProductRecordStub
                        productHolder.CompanyPrefix = datarowPackage("companyprefix").ToString
                        productHolder.AssetType = datarowPackage("assettype").ToString
                        productHolder.ProductID = datarowPackage("productid").ToString
                        cboProduct.Items.Add(productHolder)
                    Next
                    ' Restores the product saved by cboProduct_SelectedIndexChanged.
                    cboProduct.Text = My.Settings.LastProductUsed
                End If
            Catch ex As Exception
                RenleTro.Windows.Forms.BigMessageBox.Show("cbkProduct_Click failed: " + ex.Message, Nothing, MessageBoxButtons.OK, MessageBoxIcon.None, MessageBoxDefaultButton.Button1, 0)
            End Try
        End If
    End Sub


    Private Sub cboProduct_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboProduct.SelectedIndexChanged
        ' Every selection change is persisted at once, so the choice survives a restart.
        My.Settings.LastProductUsed = cboProduct.Text
        My.Settings.Save()
    End Sub

    Private Sub btnSingleReadOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSingleReadOK.Click
        If gbStopScansNow Then
            Exit Sub
        End If

        Dim listIndex As Integer
        Try
            ' With zero or several selections nothing is matched, but the panel below still
            ' closes.
            If lvSingleRead.SelectedItems.Count = 1 Then
                If mbReadAmazonTags Then
                    'We're reading by string
                    Dim selectedTagUri As String = DirectCast(lvSingleRead.SelectedItems(0).Tag, String)

                    ' For Each gives no index, so listIndex follows the position by hand. Every
                    ' matching entry is selected, not just the first.
                    For Each tagItem As ListViewItem In lvTagLog.Items
                        Dim existingTagUri As String = DirectCast(tagItem.Tag, String)
                        If selectedTagUri = existingTagUri Then
                            lvTagLog.Items(listIndex).Selected = True
                            lvTagLog.Select()
                            lvTagLog.Items(listIndex).EnsureVisible()
                        End If
                        listIndex += 1
                    Next
                Else
                    'We're reading by EPC
                    Dim selectedTagUri As GRAI96 = lvSingleRead.SelectedItems(0).Tag

                    For Each tagItem As ListViewItem In lvTagLog.Items
                        ' An entry whose Tag is not a GRAI96 is skipped. listIndex still advances
                        ' because its increment sits outside this Try.
                        Try
                            Dim existingTagUri As GRAI96 = tagItem.Tag
                            If selectedTagUri.GetEPCTagURIString = existingTagUri.GetEPCTagURIString Then
                                lvTagLog.Items(listIndex).Selected = True
                                lvTagLog.Select()
                                lvTagLog.Items(listIndex).EnsureVisible()
                            End If
                        Catch
                        End Try
                        listIndex += 1
                    Next
                End If
            End If

            ' This step is skipped if the matching above throws, because the outer Catch only
            ' shows the message.
            pnlSingleRead.Visible = False
            mbSingleReadActive = False

            ' The flags are reset and reading turned off only while btnStartOrder is enabled;
            ' otherwise the reader is left running.
            If btnStartOrder.Enabled Then
                mbSingleRead = False
                mbReadAmazonTags = False
                mbReadPeltaLinTags = False
                mSysMgr.mImpinj.DisableRead()
            End If

        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Private Sub btnSingleRead_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSingleRead.Click
        If gbStopScansNow Then
            Exit Sub
        End If

        Try
            mbSingleRead = True   'We're here, so we want to enable read; NOT set single read to False.
            mbSingleReadActive = True

            lvSingleRead.Items.Clear()
            ' Leaves 20 pixels beside the single column.
            colTags.Width = lvSingleRead.Width - 20
            ' The panel takes pnlDetails' size and position, then grows 80 pixels taller, so it
            ' covers that panel and extends below it.
            pnlSingleRead.Size = pnlDetails.Size
            pnlSingleRead.Location = pnlDetails.Location
            pnlSingleRead.Height += 80
            pnlSingleRead.Visible = True
            pnlSingleRead.BringToFront()

            ' Reading stays enabled after this handler returns, until btnSingleReadOK_Click turns
            ' it off.
            mSysMgr.mImpinj.EnableRead(LLRPControl.CtrlEventId.EnableRead)
            mbSingleRead = False
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value stays inside its quoted SQL literal; for example, it's
    ''' becomes it''s. Nothing is returned unchanged, and VB's + concatenation treats Nothing as an
    ''' empty string.
    ''' </summary>
    Private Shared Function EscapeSql(ByVal value As String) As String
        If value Is Nothing Then
            Return value
        End If
        Return value.Replace("'", "''")
    End Function
End Class
