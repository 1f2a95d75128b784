Imports System.IO
Imports System.Xml

Public Class Utilities
    Public Enum myMailFormat
        Text = 0
        HTML = 1
    End Enum

    Public Structure tFilePathBits
        Dim Filename As String
        Dim FilenameNoExt As String
        Dim Extension As String
        Dim Path As String
        Dim PathAndFilenameNoExt As String
    End Structure

    ''' <summary>
    ''' Shared and WithEvents so that the Handles clause on bwSplashy_DoWork attaches to whichever
    ''' worker is stored here; ShowSplashScreen replaces it with a new worker on each call.
    ''' </summary>
    Public Shared WithEvents bwSplashy As System.ComponentModel.BackgroundWorker

    ''' <summary>
    ''' Reads a named value from a subkey of HKEY_CURRENT_USER as text. A missing subkey or value
    ''' ends up in the Catch and is rethrown wrapped; getMIMEType relies on that to fall back to an
    ''' empty string.
    ''' </summary>
    Public Shared Function RegGetValue(ByVal strPath As String, ByVal strEntry As String) As String
        Dim regKey As Microsoft.Win32.RegistryKey
        Try
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strPath)
            RegGetValue = regKey.GetValue(strEntry).ToString
        Catch ex As Exception
            ' The wrapping form used across this class keeps the original exception as
            ' InnerException and puts only the current method name in the message, so
            ' getFullErrorMessage can rebuild the path of calls.
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        Finally
            ' regKey is Nothing here when the subkey was missing, so the check keeps Close from
            ' failing inside Finally.
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
            regKey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' CreateSubKey opens the key if it already exists, so repeat calls still return True; failures
    ''' are rethrown rather than returned as False.
    ''' </summary>
    Public Shared Function RegCreateKey(ByVal strKey As String) As Boolean
        Try
            Microsoft.Win32.Registry.CurrentUser.CreateSubKey(strKey)
            Return True
        Catch ex As Exception
            RegCreateKey = False
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        End Try
    End Function

    Public Shared Function RegSetValue(ByVal strKey As String, ByVal strValue As String, ByVal strData As String) As Boolean
        Dim regKey As Microsoft.Win32.RegistryKey
        Try
            ' Opening with True asks for write access. The subkey must already exist (see
            ' RegCreateKey); otherwise regKey is Nothing and SetValue fails into the Catch.
            regKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(strKey, True)
            regKey.SetValue(strValue, strData)
            RegSetValue = True

        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        Finally
            If regKey IsNot Nothing Then
                regKey.Close()
            End If
            regKey = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Splits both full paths into folder and file name and defers to the four-argument overload,
    ''' which does the collision handling.
    ''' </summary>
    Public Shared Function ExtendedFileMove(ByVal oldFilePath As String, ByVal newFilePath As String) As String
        Try
            Return ExtendedFileMove(getFilePathBits(oldFilePath).Path, _
                                    getFilePathBits(oldFilePath).Filename, _
                                    getFilePathBits(newFilePath).Path, _
                                    getFilePathBits(newFilePath).Filename)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    Public Shared Function ExtendedFileMove(ByVal oldFilePath As String, ByVal newPath As String, ByVal newFileName As String) As String
        Try
            Return ExtendedFileMove(getFilePathBits(oldFilePath).Path, _
                                    getFilePathBits(oldFilePath).Filename, _
                                    newPath, _
                                    newFileName)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Moves a file, and if the target name is taken, picks the first free name of the form "name
    ''' (n).ext". Returns the file name actually used, without folder, so callers can tell whether
    ''' it changed.
    ''' </summary>
    Public Shared Function ExtendedFileMove(ByVal oldPath As String, ByVal oldFileName As String, ByVal newPath As String, ByVal newFileName As String) As String
        Dim intFileNameIterator As Integer = 1
        Dim tempNewFileName As String
        Dim returnFilename As String
        Try
            ' Both folders get a trailing backslash so that plain concatenation with a file name
            ' forms a full path.
            If oldPath.EndsWith("\") = False Then oldPath &= "\"
            If newPath.EndsWith("\") = False Then newPath &= "\"
            If Not File.Exists(oldPath & oldFileName) Then Throw New Exception("Source file for rename does not exist!")
            If File.Exists(newPath & newFileName) Then

                'File Exists in new path, find new filename.
                'We need to generate a new filename in the format "filnameNoExt (1).ext"
                tempNewFileName = getFilePathBits(oldPath & newFileName).FilenameNoExt & _
                                  " (" & intFileNameIterator & ")." & _
                                  getFilePathBits(oldPath & newFileName).Extension

                ' Example: moving to "report.txt" when "report.txt" and "report (1).txt" both
                ' exist. The first candidate is "report (1).txt"; the loop swaps " (1)" for "
                ' (2)", finds "report (2).txt" free and stops. The counter and the suffix in the
                ' name advance together, so Replace always finds the current suffix.
                While File.Exists(newPath & tempNewFileName)
                    Try
                        tempNewFileName = tempNewFileName.Replace(" (" & intFileNameIterator.ToString & ")", _
                                                                  " (" & (intFileNameIterator + 1).ToString & ")")

                    Catch ex As Exception
                        Throw New Exception("Error incrementing filename", ex)
                    End Try

                    intFileNameIterator += 1
                End While

                'We now have a new filename
                File.Move(oldPath & oldFileName, newPath & tempNewFileName)
                returnFilename = tempNewFileName
            Else
                'File doesn't exist, just rename as desired
                File.Move(oldPath & oldFileName, newPath & newFileName)
                returnFilename = newFileName
            End If

            Return returnFilename

        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns at once; the splash form is created by bwSplashy_DoWork on the worker's thread, not
    ''' the caller's.
    ''' </summary>
    Public Shared Sub ShowSplashScreen()
        bwSplashy = New System.ComponentModel.BackgroundWorker
        bwSplashy.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the thread started by RunWorkerAsync. Show does not block, so this handler returns
    ''' straight after displaying the form.
    ''' </summary>
    Public Shared Sub bwSplashy_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles bwSplashy.DoWork
        Dim _frmSplash As New frmSplash()

        _frmSplash.Show()

    End Sub

    ''' <summary>
    ''' Maps a file extension, with or without dots and in any case, to a MIME type. Known types
    ''' come from the fixed table. Others are looked up under HKCU Software\Classes, and an unknown
    ''' type gives an empty string rather than an error.
    ''' </summary>
    Public Shared Function getMIMEType(ByVal strFileType As String) As String
        Try
            'Strip out '.' char
            strFileType = strFileType.Replace(".", "").ToUpper

            Select Case strFileType
                Case "JPG", "JPEG"
                    Return "image/jpeg"
                Case "TXT"
                    Return "text/plain"
                Case "RTF"
                    Return "text/rtf"
                Case "CSV"
                    Return "text/csv"
                Case "PPT", "PPTX", "PPS"
                    Return "application/vnd.openxmlformats-officedocument.presentationml.presentation"
                Case "HTM", "HTML"
                    Return "text/html"
                Case "DOC"
                    Return "application/msword"
                Case "XML"
                    Return "text/xml"
                Case "XLS"
                    Return "application/vnd.ms-excel"
                Case "PDF"
                    Return "application/pdf"

                ' For example, ".png" becomes "PNG" and reads "Content Type" under
                ' Software\Classes\.PNG. Any failure is swallowed, leaving the result Nothing,
                ' which the check below turns into "".
                Case Else
                    'Check registry for mime type, failing that return ""
                    Try
                        getMIMEType = RegGetValue("Software\Classes\." & strFileType & "\", "Content Type")
                    Catch ex As Exception


                    End Try
            End Select

            If getMIMEType Is Nothing Then getMIMEType = ""

        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        End Try
    End Function

    ''' <summary>
    ''' Returns an empty XmlDocument that already holds a version 1.0, ISO-8859-1 declaration, with
    ''' whitespace preserved so that content added later keeps its spacing.
    ''' </summary>
    Public Shared Function setupXMLDocument() As XmlDocument
        Try
            setupXMLDocument = New XmlDocument()
            setupXMLDocument.PreserveWhitespace = True
            setupXMLDocument.AppendChild(setupXMLDocument.CreateProcessingInstruction("xml", "version=""1.0"" encoding=""ISO-8859-1"""))
        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        End Try
    End Function

    ''' <summary>
    ''' For 3725 seconds: secs 5, mins 62 Mod 60 = 2, hours 1, giving "01:02:05". Hours do not wrap
    ''' at 24, so 90000 gives "25:00:00".
    ''' </summary>
    Public Shared Function SecondsToTime(ByVal seconds As Integer) As String
        Dim secs As Integer, mins As Integer, hours As Integer

        Try
            secs = seconds Mod 60
            mins = (seconds \ 60) Mod 60
            hours = (seconds \ 60) \ 60

            SecondsToTime = Format(hours, "00") & ":" & Format(mins, "00") & ":" & Format(secs, "00")
        Catch ex As Exception
            SecondsToTime = "NaN timeunit"
        End Try

    End Function

    ''' <summary>
    ''' Replaces the last three characters of the path with Ext and moves the file there. Both are
    ''' upper-cased first, so "c:\data\a.txt" with "csv" becomes "C:\DATA\A.CSV". The method assumes
    ''' a three-character extension.
    ''' </summary>
    Public Shared Function ChangeFileExtension(ByVal FileLocation As String, ByVal Ext As String) As String
        Dim Result As String
        Try
            FileLocation = FileLocation.ToUpper
            Ext = Ext.ToUpper
            Result = Replace(FileLocation, Mid(FileLocation, Len(FileLocation) - 2), Ext, 1)
            File.Move(FileLocation, Result)
            Return Result
        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        End Try
    End Function

    ''' <summary>
    ''' With times of zero or less the loop never runs and the result is Nothing, which VB
    ''' concatenation treats as empty.
    ''' </summary>
    Public Shared Function strRepeat(ByVal str As String, ByVal times As Integer) As String
        Dim i As Integer
        Try
            For i = 1 To times
                strRepeat = strRepeat & str
            Next
        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        End Try
    End Function

    ''' <summary>
    ''' Nothing and DBNull give False. Numbers and numeric strings are True unless CLng rounds them
    ''' to zero, so "0.4" is False and "-1" is True. Anything else is True only if its trimmed text
    ''' is "true" in any case, so "yes" is False.
    ''' </summary>
    Public Shared Function anythingToBoolean(ByVal sValue As Object) As Boolean
        Try
            If sValue Is Nothing Then Return False
            If sValue Is System.DBNull.Value Then Return False
            If IsNumeric(sValue) Then
                If CLng(sValue) = 0 Then
                    Return False
                Else
                    Return True
                End If
            Else
                If sValue.ToString.Trim.ToUpper = "TRUE" Then
                    Return True
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        End Try
    End Function

    ''' <summary>
    ''' Reversible text scrambling with hexadecimal output. EncryptWithALP makes a random
    ''' eight-character hex key plus eight placement bits, and emits the bits as two hex digits
    ''' followed by the encoded data with each key character spliced onto its front or back.
    ''' DecryptWithALP reads the bits, peels the key off and reverses the byte arithmetic.
    ''' </summary>
    Public Class ALPEncryption
        Private Const keyLength As Long = 8
        Public Shared Function DecryptWithALP(ByVal strdata As String) As String
            Dim strkey As String, strrestring As String, i As Integer
            Dim NewByte As Integer, ByteAdd As Boolean, strResult As String

            If Len(strdata) = 0 Then Exit Function

            ' The first two hex digits become the placement bits, left-padded to eight, e.g. "A5"
            ' → 165 → "10100101".
            strkey = Right(strRepeat("0", keyLength) & DecimalToBinary(CLng("&H" & Left(strdata, 2))), keyLength)

            strdata = Right(strdata, Len(strdata) - 2)

            'clean key
            For i = keyLength To 1 Step -1
                ' The last key character placed sits at the outer edge. Walking i from 8 down to 1
                ' therefore takes a "1" character from the front and a "0" character from the
                ' back, rebuilding the key in order 1 to 8.
                If Mid(strkey, i, 1) = "1" Then
                    strrestring = Left(strdata, 1) & strrestring
                    strdata = Right(strdata, Len(strdata) - 1)
                Else
                    strrestring = Right(strdata, 1) & strrestring
                    strdata = Left(strdata, Len(strdata) - 1)
                End If
            Next
            i = 0

            While Len(strdata) <> 0
                i = i + 1
                If i > keyLength Then i = 1
                ByteAdd = Not (ByteAdd)
                ' Each two hex digits form one byte. Positions alternate between subtracting and
                ' adding the key character's code, undoing encryption with the key cycling every
                ' eight bytes. Example: "74" (116) at position one minus "3" (51) gives 65, "A".
                NewByte = IIf(ByteAdd, CInt("&H" & Left(strdata, 2)) - Asc(Mid(strrestring, i, 1)), CInt("&H" & Left(strdata, 2)) + Asc(Mid(strrestring, i, 1)))

                If NewByte > 255 Then NewByte = NewByte - 255
                If NewByte < 0 Then NewByte = NewByte + 255
                strResult = strResult & Chr(NewByte)
                strdata = Right(strdata, Len(strdata) - 2)
            End While
            DecryptWithALP = strResult
        End Function

        ''' <summary>
        ''' Empty input returns Nothing. Randomize reseeds from the timer, so the same text usually
        ''' encrypts differently each time.
        ''' </summary>
        Public Shared Function EncryptWithALP(ByVal strdata As String) As String
            Dim strkey As String, nPARITY As String, i As Integer, ByteAdd As Boolean, NewByte As Integer
            Dim strTemp As String

            If Len(strdata) = 0 Then Exit Function

            Randomize()
            For i = 1 To keyLength
                ' Each key character is a hex digit, so its code is 48–57 or 65–70; the matching
                ' parity character decides where it is stored.
                strkey = strkey & Trim(Hex(Int(16 * Rnd)))
                nPARITY = nPARITY & Trim(CInt(2 * Rnd))
            Next
            i = 0

            While Len(strdata) <> 0
                i = i + 1
                If i > keyLength Then i = 1
                ByteAdd = Not (ByteAdd)
                ' Odd positions add the key code and even ones subtract it; "A" (65) at position
                ' one with key "3" (51) gives 116, written "74".
                NewByte = IIf(ByteAdd, Asc(Left(strdata, 1)) + Asc(Mid(strkey, i, 1)), Asc(Left(strdata, 1)) - Asc(Mid(strkey, i, 1)))
                If NewByte > 255 Then
                    NewByte = NewByte - 255
                Else
                    If NewByte < 0 Then NewByte = NewByte + 255
                End If
                ' Every byte is written as exactly two hex digits, so DecryptWithALP can read the
                ' data back in pairs.
                strTemp = strTemp & Right(strRepeat("0", 2) & Hex(NewByte), 2)
                strdata = Right(strdata, Len(strdata) - 1)
            End While

            ' Key character i is prepended for bit "1" and appended otherwise; later prepends land
            ' further out, which is why decryption walks i backwards.
            For i = 1 To keyLength
                If Mid(nPARITY, i, 1) = "1" Then
                    strTemp = Mid(strkey, i, 1) & strTemp
                Else
                    strTemp = strTemp & Mid(strkey, i, 1)
                End If
            Next

            ' The first placement bit becomes the most significant bit of the byte, matching the
            ' left-padding in DecryptWithALP.
            EncryptWithALP = Right(strRepeat("0", 2) & Hex(BinaryToDecimal(nPARITY)), 2) & strTemp
        End Function


        ''' <summary>
        ''' Reads the string from the right, adding 2^i for each "1"; "101" gives 1 + 4 = 5.
        ''' </summary>
        Private Shared Function BinaryToDecimal(ByVal strBinary As String) As Double
            Dim i As Integer, ndec As Double
            While Len(strBinary) <> 0
                ndec = ndec + IIf(Right(strBinary, 1) = "1", 2 ^ i, 0)
                strBinary = Left(strBinary, Len(strBinary) - 1)
                i = i + 1
            End While
            BinaryToDecimal = ndec
        End Function

        ''' <summary>
        ''' Builds the bits most significant first, e.g. 5 → "101", unpadded. Zero yields Nothing,
        ''' which the caller's zero-padding turns into "00000000".
        ''' </summary>
        Private Shared Function DecimalToBinary(ByVal dblValue As Double) As String
            Dim i As Integer, nbin As String
            While 2 ^ i <= dblValue
                nbin = IIf((2 ^ i And dblValue) > 0, "1", "0") & nbin
                i = i + 1
            End While
            DecimalToBinary = nbin
        End Function
    End Class

    Public Class FreeThreadMsgbox
        Private Shared msgBoxThread As System.Threading.Thread

        ''' <summary>
        ''' Shows the box on a new thread so the caller does not wait for the user; which button was
        ''' clicked is not reported. msgBoxThread holds only the most recently started thread.
        ''' </summary>
        Public Shared Sub Show(ByVal Prompt As String, Optional ByVal Buttons As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal Title As String = "")
            ' Each thread is handed its own values, so a second Show cannot change the first box.
            msgBoxThread = New System.Threading.Thread(Sub() ShowMsgBox(Prompt, Buttons, Title))
            msgBoxThread.Start()
        End Sub

        Private Shared Sub ShowMsgBox(ByVal Prompt As String, ByVal Buttons As MsgBoxStyle, ByVal Title As String)
            MsgBox(Prompt, Buttons, Title)
            Try
                System.Threading.Thread.CurrentThread.Abort()
                msgBoxThread = Nothing
            Catch
                'Prevent exit when manually aborting thread
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' Splits on the last backslash and last dot: "C:\dir\file.txt" gives Filename "file.txt",
    ''' Extension "txt", FilenameNoExt "file", Path "C:\dir\", PathAndFilenameNoExt "C:\dir\file".
    ''' Each part has its own Try, so a part that fails stays Nothing while the others are still
    ''' set.
    ''' </summary>
    Public Shared Function getFilePathBits(ByVal strFilepath As String) As tFilePathBits
        Try
            getFilePathBits.Filename = strFilepath.Substring(strFilepath.LastIndexOf("\") + 1)
        Catch
        End Try
        Try
            ' With no dot, LastIndexOf returns -1 and Extension becomes the whole input.
            getFilePathBits.Extension = strFilepath.Substring(strFilepath.LastIndexOf(".") + 1)
        Catch
        End Try
        Try
            ' A file name without a dot makes the length -1, so FilenameNoExt stays Nothing.
            getFilePathBits.FilenameNoExt = getFilePathBits.Filename.Substring(0, getFilePathBits.Filename.LastIndexOf("."))
        Catch
        End Try
        Try
            ' Path keeps its trailing backslash, and is empty when there is no backslash.
            getFilePathBits.Path = strFilepath.Substring(0, strFilepath.LastIndexOf("\") + 1)
        Catch
        End Try
        Try
            getFilePathBits.PathAndFilenameNoExt = getFilePathBits.Path & getFilePathBits.FilenameNoExt
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Overwrites a file named after the app in a fixed folder with the current time. Errors such
    ''' as a missing folder are ignored.
    ''' </summary>
    Public Shared Sub WriteAppMonitorFile(ByVal strAppName As String)
        Dim sw As StreamWriter
        Try
            sw = New StreamWriter("C:\Program Files\AppMonitor\" & strAppName & ".monitor")
            sw.WriteLine(Now().ToString)
        Catch ex As Exception
        Finally
            If sw IsNot Nothing Then
                If sw.BaseStream.CanWrite = True Then
                    sw.Close()
                End If
            End If
            sw = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns a new DataSet holding the first table's rows in the order of sortOrder, a DataView
    ''' sort expression such as "Name ASC". Clone copies schema without rows, so ImportRow fills it
    ''' in view order. The input DataSet is disposed in Finally, so callers must not use it
    ''' afterwards.
    ''' </summary>
    Public Shared Function SortDataSet(ByVal oDS As DataSet, ByVal sortOrder As String) As DataSet
        Dim dv As DataView
        Dim iRow As Integer
        Dim outputDS As DataSet
        Try
            dv = oDS.Tables(0).DefaultView
            dv.Sort = sortOrder
            outputDS = oDS.Clone
            For iRow = 0 To (oDS.Tables(0).Rows.Count - 1)
                outputDS.Tables(0).ImportRow(dv.Item(iRow).Row)
            Next
            Return outputDS
        Catch ex As Exception
            Throw New Exception(vbCrLf & "   ->" & New System.Diagnostics.StackFrame().GetMethod().Name & vbCrLf, ex)
        Finally
            If dv IsNot Nothing Then dv.Dispose()
            dv = Nothing
            If oDS IsNot Nothing Then oDS.Dispose()
            oDS = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Walks the InnerException chain from the outside in, adding a block per level: the type and
    ''' method where it was thrown when known, then exception type and message. With this class's
    ''' wrapping, the result traces caller down to the original error. ex must not be Nothing.
    ''' </summary>
    Public Shared Function getFullErrorMessage(ByVal ex As Exception) As String
        Dim tmpEx As Exception

        getFullErrorMessage = String.Empty

        tmpEx = ex
        Do
            If tmpEx.TargetSite IsNot Nothing Then
                getFullErrorMessage &= vbCrLf & tmpEx.TargetSite.ReflectedType.FullName & "." & tmpEx.TargetSite.Name & vbCrLf & tmpEx.GetType().Name & ": " & tmpEx.Message & vbCrLf
            Else
                getFullErrorMessage &= vbCrLf & tmpEx.GetType().Name & vbCrLf & tmpEx.Message & vbCrLf
            End If

            tmpEx = tmpEx.InnerException
        Loop Until tmpEx Is Nothing
        tmpEx = Nothing
    End Function

    ''' <summary>
    ''' True if any exception in the chain, the outer one included, has exactly exToFind's runtime
    ''' type; derived types do not match, and exToFind serves only as a sample of the type.
    ''' </summary>
    Public Shared Function searchExceptions(ByVal exToSearch As Exception, ByVal exToFind As Exception) As Boolean
        Dim tmpEx As Exception
        Dim foundEx As Boolean

        tmpEx = exToSearch
        Do
            If tmpEx.GetType.Equals(exToFind.GetType) Then foundEx = True
            tmpEx = tmpEx.InnerException
        Loop Until tmpEx Is Nothing Or foundEx = True
        tmpEx = Nothing

        Return foundEx
    End Function

    ''' <summary>
    ''' Returns the first exception in the chain, from the outside in, whose type equals exToGet's,
    ''' or Nothing when none matches.
    ''' </summary>
    Public Shared Function getInnerException(ByVal exToSearch As Exception, ByVal exToGet As Exception) As Exception
        Dim tmpEx As Exception

        tmpEx = exToSearch
        Do
            If tmpEx.GetType.Equals(exToGet.GetType) Then Return tmpEx
            tmpEx = tmpEx.InnerException
        Loop Until tmpEx Is Nothing

        Return Nothing
    End Function

End Class
