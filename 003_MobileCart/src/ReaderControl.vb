' Wraps a Speedway RFID reader connection to set it up and to write and lock tag EPCs. A caller
' connects, runs Initialize, may run GetReaderInfo, and then runs one Configure overload before
' issuing inventory or write calls. The setup methods return 0 on success, or a number that
' identifies which reader step failed. WriteMultipleTags calls WriteTag once per pass until every
' chosen antenna is written, and WriteTag chains antenna selection, a halting inventory, TagWrite
' and TagLock, each waiting on the matching reader notification. Every method shares the mSpeedway
' field, and antenna alerts raised on it are logged and handed to the overridable OnAntennaAlert.
Imports RenleTro
Imports RenleTro.Logger
Imports RenleTro.RFID
Imports RenleTro.RFID.Impinj
Imports RenleTro.RFID.EPCglobal
Imports RenleTro.Utility

Public Class ReaderControl
    ''' <summary>
    ''' Bounds the whole retry loop in WriteMultipleTags, checked after each pass, so a pass that is
    ''' already running can finish past this limit.
    ''' </summary>
    Public Const TotalWriteTagsTimeout As Long = 5000 ' ms
    ''' <summary>
    ''' Passed by WriteMultipleTags as the Timeout_ms that WriteTag waits for an inventory
    ''' notification on each pass.
    ''' </summary>
    Public Const InventoryTimeout As Long = 1000 ' ms
    ''' <summary>
    ''' Both limits are 3, and the consecutive count never exceeds the total count. So the total
    ''' limit ends the loop on the third failure overall, whether or not there were successes
    ''' between failures.
    ''' </summary>
    Public Const MaxFailedAttempsInARow As Integer = 3
    Public Const MaxFailedAttempsTotal As Integer = 3

    ''' <summary>
    ''' The lock payload WriteTag sends through TagLock when its LockTag argument is True.
    ''' </summary>
    Protected Const PermaLockEPCMemoryPayload As UInteger = &HC000UI ' Lock the EPC memory bank

    Protected Const LOG_PREFIX As String = "ReaderControl: "

    ''' <summary>
    ''' Created lazily by Connect and reused on later connects. Every other method reads it, and
    ''' most of them return a failure code while it is Nothing or disconnected.
    ''' </summary>
    Protected mSpeedway As Speedway

    ''' <summary>
    ''' Stores only a power that passed Mach1Misc.IsValidTxPower. Configure sets it before any
    ''' reader call, so it keeps the new value even if a later Configure step fails.
    ''' </summary>
    Protected mTxPower_dBm As Double = 0.0
    ''' <summary>
    ''' Set only by the two-argument Configure, through ArrayEx.Clone of the caller's array, and
    ''' then sent to SetAntenna.
    ''' </summary>
    Protected mEnabledAntennas As Boolean()

    ''' <summary>
    ''' Filled by reference in GetReaderInfo. Together with mOCSVersion and mReaderInfo, it is
    ''' available to derived classes.
    ''' </summary>
    Protected mMCSVersion As String
    Protected mOCSVersion As String

    Protected mReaderInfo As ReaderInformation

    Public ReadOnly Property IsConnected As Boolean
        Get
            ' Short-circuits so that it returns False before the first Connect, without touching a
            ' Nothing reader.
            Return (mSpeedway IsNot Nothing) AndAlso mSpeedway.IsConnected
        End Get
    End Property

    ''' <summary>
    ''' Returns 0 on success and 1 when ConnectAndWait fails. The antenna alert handler is attached
    ''' only after a successful connection.
    ''' </summary>
    Public Function Connect(ByVal IPAddress As String) As Integer
        If mSpeedway Is Nothing Then
            mSpeedway = New Speedway
        End If

        If Not mSpeedway.ConnectAndWait(IPAddress) Then
            Return 1
        Else
            AddHandler mSpeedway.AntennaAlert, AddressOf mSpeedway_AntennaAlert

            Return 0
        End If
    End Function

    ''' <summary>
    ''' Returns 0 whether or not anything was connected, so callers cannot tell from the result that
    ''' a disconnect happened.
    ''' </summary>
    Public Function Disconnect() As Integer
        If mSpeedway IsNot Nothing Then
            If mSpeedway.IsConnected Then
                mSpeedway.Disconnect()
            End If
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Runs the steps in a fixed order: shut down the modem, set TCP options, boot the modem, then
    ''' set the region. It stops at the first failing step and returns 3 to 6 to name that step, or
    ''' 1 or 2 when there is no reader or it is disconnected.
    ''' </summary>
    Public Function Initialize() As Integer
        If mSpeedway Is Nothing Then
            Return 1
        End If

        If Not mSpeedway.IsConnected Then
            Return 2
        End If

        If Not mSpeedway.ShutdownModem() Then
            Return 3
        End If

        If Not mSpeedway.SetTCPConnectionOptions(CByte(1)) Then
            Return 4
        End If

        If Not mSpeedway.BootModemAndWait() Then
            Return 5
        End If

        ' The region is fixed to USA fixed power, and nothing in this class lets a caller change
        ' it.
        If Not mSpeedway.SetRegulatoryRegionAndWait(RegulatoryRegion.Region_USA_FixedPower) Then
            Return 6
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Returns 3, 4 or 5 for whichever query fails first. Fields filled by queries that ran before
    ''' the failure keep their new values.
    ''' </summary>
    Public Function GetReaderInfo() As Integer
        If mSpeedway Is Nothing Then
            Return 1
        End If

        If Not mSpeedway.IsConnected Then
            Return 2
        End If

        If Not mSpeedway.GetMCSVersion(mMCSVersion) Then
            Return 3
        End If

        If Not mSpeedway.GetOCSVersion(mOCSVersion) Then
            Return 4
        End If

        If Not mSpeedway.GetReaderInfo(mReaderInfo) Then
            Return 5
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Single-argument setup that leaves the reader's antenna selection untouched. It returns 1 or
    ''' 2 when there is no connected reader, 3 for an invalid power, and 4 to 6 for the failing
    ''' reader step.
    ''' </summary>
    Public Function Configure(ByVal TxPower_dBm As Double) As Integer
        If mSpeedway Is Nothing Then
            Return 1
        End If

        If Not mSpeedway.IsConnected Then
            Return 2
        End If

        If Not Mach1Misc.IsValidTxPower(TxPower_dBm) Then
            Return 3
        End If

        mTxPower_dBm = TxPower_dBm

        If Not mSpeedway.SetGen2Params(SessionCode.UnmodulatedCW, AutoSetCode.None) Then
            Return 4
        End If

        ' The dBm value is converted to the reader's byte encoding only after validation, so
        ' TxPowerdBmToByte receives only values that IsValidTxPower accepted.
        If Not mSpeedway.SetTxPower(Mach1Misc.TxPowerdBmToByte(mTxPower_dBm)) Then
            Return 5
        End If

        If Not mSpeedway.SetInventoryReport(False) Then
            Return 6
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Same as the single-argument overload, with an added SetAntenna step. Because of that step,
    ''' the inventory report failure code shifts from 6 to 7.
    ''' </summary>
    Public Function Configure(ByVal TxPower_dBm As Double, _
                              ByVal EnabledAntennas As Boolean()) As Integer
        If mSpeedway Is Nothing Then
            Return 1
        End If

        If Not mSpeedway.IsConnected Then
            Return 2
        End If

        If Not Mach1Misc.IsValidTxPower(TxPower_dBm) Then
            Return 3
        End If

        mTxPower_dBm = TxPower_dBm
        mEnabledAntennas = ArrayEx.Clone(EnabledAntennas)

        If Not mSpeedway.SetGen2Params(SessionCode.UnmodulatedCW, AutoSetCode.None) Then
            Return 4
        End If

        If Not mSpeedway.SetTxPower(Mach1Misc.TxPowerdBmToByte(mTxPower_dBm)) Then
            Return 5
        End If

        If Not mSpeedway.SetAntenna(mEnabledAntennas) Then
            Return 6
        End If

        If Not mSpeedway.SetInventoryReport(False) Then
            Return 7
        End If

        Return 0
    End Function

    ''' <summary>
    ''' Unlike the setup methods, this wrapper and the ones below call mSpeedway directly, so they
    ''' need Connect to have run first. ReportTagWhenAdded only picks 1 or 0 for the third byte, and
    ''' the other bytes are fixed.
    ''' </summary>
    Public Function SetInventoryReport(ByVal ReportTagWhenAdded As Boolean) As Boolean
        Return mSpeedway.SetInventoryReport(CByte(1), _
                                            CByte(1), _
                                            CByte(IIf(ReportTagWhenAdded, 1, 0)), _
                                            CByte(255), _
                                            CByte(0), _
                                            CByte(0), _
                                            CByte(255))
    End Function 'SetInventoryReport

    Public Function Inventory() As Boolean
        Return mSpeedway.Inventory()
    End Function 'Inventory

    Public Function InventoryWithHaltOnEPCPC(ByVal Value As UShort, ByVal Compare As Byte) As Boolean
        ' Caller's Value and Compare are passed straight into the reader's halt filter A,
        ' alongside the fixed arguments 1, 1 and UShort.MaxValue.
        Return mSpeedway.InventoryWithHaltFilterA(CByte(1), 1, UShort.MaxValue, Value, Compare)
    End Function

    Public Function GetNextInventoryNtf() As InventoryNtf
        ' Passes 0 as the wait argument, whereas WriteTag passes its Timeout_ms to the same reader
        ' call.
        Return mSpeedway.GetNextInventoryNtf(0)
    End Function

    Public Function InventoryContinue() As Boolean
        Return mSpeedway.InventoryContinue()
    End Function 'InventoryContinue

    ''' <summary>
    ''' Returns False instead of failing when there is no reader or it is disconnected. Otherwise it
    ''' returns the reader's own stop result.
    ''' </summary>
    Public Function ModemStopAndWait() As Boolean
        ' Error checking

        If mSpeedway Is Nothing Then
            Return False
        End If

        If Not mSpeedway.IsConnected Then
            Return False
        End If

        Return mSpeedway.ModemStopAndWait()
    End Function

    ''' <summary>
    ''' Writes the same 6-word EPC to one tag per enabled antenna. AntennaResults is reallocated to
    ''' the length of AntennaStates, and an entry becomes True only for an antenna whose write and
    ''' lock both succeeded. After the input checks pass, it returns True even when some antennas
    ''' were never written, so callers must inspect AntennaResults.
    ''' </summary>
    Public Function WriteMultipleTags(ByVal GRAI96Value As GRAI96, _
                                      ByVal AntennaStates As Boolean(), _
                                      ByRef AntennaResults As Boolean()) As Boolean
        If mSpeedway Is Nothing Then
            Return False
        End If

        If Not mSpeedway.IsConnected Then
            Return False
        End If

        Dim EPCValue As UShort() = GRAI96Value.GetWords()
        If EPCValue Is Nothing Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "EPC value is nothing")
            Return False
        End If

        If EPCValue.Length <> 6 Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "EPCValue array has unexpected length ({0})", EPCValue.Length)
            Return False
        End If

        If AntennaStates Is Nothing Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "Antenna states is nothing")
            Return False
        End If

        ' The loop clears written antennas from RemainingAntennaStates, which holds the result of
        ' ArrayEx.Clone rather than the caller's AntennaStates reference itself.
        Dim RemainingAntennaStates As Boolean() = ArrayEx.Clone(AntennaStates)

        Dim CountEnabledAntennas As Integer = 0
        For I As Integer = 0 To RemainingAntennaStates.Length - 1
            If RemainingAntennaStates(I) Then
                CountEnabledAntennas += 1
            End If
        Next

        ReDim AntennaResults(RemainingAntennaStates.Length - 1)
        For I As Integer = 0 To AntennaResults.Length - 1
            AntennaResults(I) = False
        Next

        ' With no enabled antennas, the result is True and every AntennaResults entry is False.
        If CountEnabledAntennas = 0 Then Return True ' No antenna to use

        ' Write tags all antenna loops

        Dim WrittenAntennaIndex As Integer = -1
        Dim ConsecutiveFailedAttempts As Integer = 0
        Dim TotalFailedAttempts As Integer = 0
        Dim Sw As New Stopwatch
        Sw.Start()

        ' Each pass offers WriteTag only the antennas still pending. For example, with states
        ' {T,F,T}, a tag written on antenna 2 leaves {T,F,F} and a count of 1 for the next pass.
        While (CountEnabledAntennas > 0)
            ' Get one tag

            WriteTag(EPCValue, RemainingAntennaStates, True, InventoryTimeout, WrittenAntennaIndex)

            ' WriteTag leaves -1 here when no tag was found, the write failed, or the lock failed,
            ' so any of these counts as a failed attempt.
            If WrittenAntennaIndex <> -1 Then
                ' Good

                AntennaResults(WrittenAntennaIndex) = True
                RemainingAntennaStates(WrittenAntennaIndex) = False
                CountEnabledAntennas -= 1

                ' Reset only the consecutive count on success. Earlier failures still count toward
                ' MaxFailedAttempsTotal.
                ConsecutiveFailedAttempts = 0
            Else
                ' Bad

                ConsecutiveFailedAttempts += 1
                TotalFailedAttempts += 1
            End If

            ' Keep looping until all write are good, or we have failed too many times in a row, or too many times total, or taken too much time

            If ConsecutiveFailedAttempts >= MaxFailedAttempsInARow Then
                AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "{0} consecutive write failures", ConsecutiveFailedAttempts)
                Exit While
            End If

            If TotalFailedAttempts >= MaxFailedAttempsTotal Then
                AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "{0} total write failures", TotalFailedAttempts)
                Exit While
            End If

            If Sw.ElapsedMilliseconds >= ReaderControl.TotalWriteTagsTimeout Then
                AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "WriteMultipleTags) Taking too much time")
                Exit While
            End If
        End While

        Return True
    End Function

    ''' <summary>
    ''' Selects the given antennas, runs an inventory that halts on the first tag seen, writes
    ''' EPCValue into memory bank 1 at word offset 2, and optionally locks the tag.
    ''' WrittenAntennaIndex is set to -1 only after the input checks pass, so an early False return
    ''' leaves the caller's value unchanged.
    ''' </summary>
    Public Function WriteTag(ByVal EPCValue As UShort(), _
                             ByVal AntennaStates As Boolean(), _
                             ByVal LockTag As Boolean, _
                             ByVal Timeout_ms As Integer, _
                             ByRef WrittenAntennaIndex As Integer) As Boolean
        If mSpeedway Is Nothing Then
            Return False
        End If

        If Not mSpeedway.IsConnected Then
            Return False
        End If

        If EPCValue Is Nothing Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "EPC value is nothing")
            Return False
        End If

        If EPCValue.Length <> 6 Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "EPCValue array has unexpected length ({0})", EPCValue.Length)
            Return False
        End If

        If AntennaStates Is Nothing Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "Antenna states is nothing")
            Return False
        End If

        WrittenAntennaIndex = -1

        If Not mSpeedway.SetAntenna(AntennaStates) Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "Set antenna failed")

            Return False
        End If

        If Not mSpeedway.InventoryWithHaltOnAny() Then
            AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "Inventory Halt on Any failed")

            Return False
        End If

        ' Waits up to Timeout_ms. A Nothing result means no tag answered the halting inventory
        ' within that time.
        Dim Ntf = mSpeedway.GetNextInventoryNtf(Timeout_ms)
        If Ntf IsNot Nothing Then
            ' Good

            Dim Locked As Boolean = False

            ' Allows up to 3 write attempts and 2 lock attempts, the TagLock default.
            If TagWrite(1, 2, EPCValue, 3) Then
                If LockTag Then
                    Locked = TagLock(PermaLockEPCMemoryPayload, 2)
                End If

                ' When locking is not requested, a successful write alone is enough to report the
                ' antenna.
                If Locked Or Not LockTag Then
                    ' Reports the lowest set bit among bits 0 to 4 of the notification's antenna
                    ' mask. For example, Antenna = 4 (binary 100) gives index 2, and a mask with
                    ' none of those bits set leaves -1, so the call returns False.
                    For I As Integer = 0 To 4
                        If (CInt(Ntf.Antenna) And (1 << I)) <> 0 Then
                            WrittenAntennaIndex = I
                            Exit For
                        End If
                    Next
                Else
                    AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "Tag lock failed (Antenna: {0}, EPC: {1})", Ntf.Antenna, ArrayEx.AsString(Ntf.EPC, " ", ""))
                End If
            Else
                AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "Tag write failed (Antenna: {0}, EPC: {1}, New EPC: {2})", Ntf.Antenna, ArrayEx.AsString(Ntf.EPC, " ", ""), ArrayEx.AsString(EPCValue, " ", ""))
            End If
        Else
            ' Bad

            AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "No inventory received")
        End If

        ' Reached on every path after the inventory started, whether a tag was found or not. Its
        ' result is ignored.
        mSpeedway.ModemStopAndWait()

        If WrittenAntennaIndex >= 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Empty here. It is called after each antenna alert is logged, so derived classes override it
    ''' to react.
    ''' </summary>
    Public Overridable Sub OnAntennaAlert()
    End Sub

    ''' <summary>
    ''' Reads Length words from Membank starting at WordAddress and waits up to 1000 for the
    ''' notification. ReadData stays Nothing unless a notification arrives.
    ''' </summary>
    Protected Function TagRead(ByVal Membank As Byte, _
                               ByVal WordAddress As UShort, _
                               ByVal Length As Byte, _
                               ByRef ReadData As UShort()) As Boolean
        ReadData = Nothing
        Dim RetVal As Boolean = False

        If mSpeedway.TagRead(Membank, WordAddress, Length, 0) Then ' Read all EPC

            Dim TagRead_Ntf = mSpeedway.GetTagReadNtf(1000)

            If TagRead_Ntf IsNot Nothing Then ' Good

                ReadData = ArrayEx.Clone(TagRead_Ntf.ReadData)

                RetVal = True

            Else ' Bad
            End If
        End If

        Return RetVal
    End Function 'TagRead

    ''' <summary>
    ''' Returns True only when the reader reports Success. A failed send, a missing notification, or
    ''' ErrorNoTagReply sets NeedRetry, which ends the loop with False. Other result codes and
    ''' exceptions go round again until MaxWriteAttempts attempts have been made.
    ''' </summary>
    Protected Function TagWrite(ByVal Membank As Byte, _
                                ByVal EPCOffset As UShort, _
                                ByVal EPCData As UShort(), _
                                Optional ByVal MaxWriteAttempts As Integer = 3) As Boolean
        ' Error checking

        If MaxWriteAttempts < 1 Then
            ' Values below 1 are raised to 1, so at least one write is always attempted.
            MaxWriteAttempts = 1
        End If

        ' Initializations

        Dim Success As Boolean = False
        Dim NeedRetry As Boolean = False
        Dim GiveUp As Boolean = False

        Dim AttemptNb As Integer = 0

        ' Loop until success, need another retry or giving up

        Do
            Try
                ' Check giving up

                If AttemptNb >= MaxWriteAttempts Then
                    AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "Giving up writing after {0} attempts", AttemptNb)
                    GiveUp = True
                Else
                    ' Write tag

                    AttemptNb += 1
                    If mSpeedway.TagWrite(Membank, EPCOffset, EPCData) Then
                        Dim TagWrite_Ntf = mSpeedway.GetTagWriteNtf(1000)

                        If TagWrite_Ntf IsNot Nothing Then
                            ' Analyze write result

                            Select Case TagWrite_Ntf.WriteResult
                                Case Impinj.TagWriteNtf.WriteResultCode.Success
                                    Success = True

                                Case Impinj.TagWriteNtf.WriteResultCode.ErrorNoTagReply
                                    AppLogger.LogMsg(LogLevel.Warning, "(Catch) " + LOG_PREFIX + "Tag write failed: {0}", TagWrite_Ntf)
                                    NeedRetry = True

                                Case Impinj.TagWriteNtf.WriteResultCode.ErrorInsufficientPower
                                    AppLogger.LogMsg(LogLevel.Warning, "(Catch) " + LOG_PREFIX + "Tag write failed: {0}", TagWrite_Ntf)
                                    ' Drops the words before the row where the error was reported
                                    ' and writes the rest from that row on the next pass. For
                                    ' example, with 6 words at offset 2 and an error at row 4,
                                    ' OldLength is 6 - (4 - 2) = 4, words 2 to 5 move to the
                                    ' front, the array shrinks to 4, and EPCOffset becomes 4.
                                    Dim OldLength As Integer = EPCData.Length - (TagWrite_Ntf.ErrorRowAddress - EPCOffset)
                                    Array.ConstrainedCopy(EPCData, TagWrite_Ntf.ErrorRowAddress - EPCOffset, EPCData, 0, OldLength)
                                    Array.Resize(EPCData, OldLength)
                                    EPCOffset = TagWrite_Ntf.ErrorRowAddress

                                Case Else
                                    AppLogger.LogMsg(LogLevel.Warning, "(Catch) " + LOG_PREFIX + "Tag write failed: {0}", TagWrite_Ntf)
                            End Select
                        Else
                            AppLogger.LogMsg(LogLevel.Errors, "(Catch) " + LOG_PREFIX + "Write to tag failed NO Response")
                            NeedRetry = True
                        End If
                    Else
                        AppLogger.LogMsg(LogLevel.Errors, "(Catch) " + LOG_PREFIX + "Write to tag failed")
                        NeedRetry = True
                    End If
                End If
            Catch e As Exception
                AppLogger.LogMsg(LogLevel.Errors, "(Catch) " + LOG_PREFIX + "Write to tag failed (Exception: {0})", e)
            End Try
        Loop While (Not Success And Not NeedRetry And Not GiveUp)

        Return Success
    End Function

    ''' <summary>
    ''' Uses the same loop as TagWrite: Success returns True, while NeedRetry or GiveUp ends the
    ''' loop with False. Other result codes and exceptions try again up to MaxLockAttempts.
    ''' </summary>
    Protected Function TagLock(ByVal Payload As UInteger, Optional ByVal MaxLockAttempts As Integer = 2) As Boolean
        ' Error checking

        If MaxLockAttempts < 1 Then
            MaxLockAttempts = 1
        End If

        ' Initializations

        Dim Success As Boolean = False
        Dim NeedRetry As Boolean = False
        Dim GiveUp As Boolean = False

        Dim AttemptNb As Integer = 0

        ' Loop until success, need another retry or giving up

        Do
            Try
                ' Check giving up

                If AttemptNb >= MaxLockAttempts Then
                    AppLogger.LogMsg(LogLevel.Errors, LOG_PREFIX + "Giving up locking after {0} attempts", AttemptNb)
                    GiveUp = True
                Else
                    ' Lock tag

                    AttemptNb += 1
                    If mSpeedway.TagLock(Payload, 0) Then
                        ' Waits up to 1000 for the lock notification. Nothing here is treated like
                        ' a failed send.
                        Dim TagLock_Ntf = mSpeedway.GetTagLockNtf(1000)

                        If TagLock_Ntf IsNot Nothing Then
                            Select Case TagLock_Ntf.LockResult
                                Case TagLockNtf.LockResultCode.Success
                                    Success = True

                                Case TagLockNtf.LockResultCode.ErrorNoTagReply
                                    AppLogger.LogMsg(LogLevel.Warning, "(Catch) " + LOG_PREFIX + "Tag lock failed: {0}", TagLock_Ntf)
                                    NeedRetry = True

                                Case Else
                                    AppLogger.LogMsg(LogLevel.Warning, "(Catch) " + LOG_PREFIX + "Tag lock failed: {0}", TagLock_Ntf)
                            End Select
                        Else
                            AppLogger.LogMsg(LogLevel.Errors, "(Catch) " + LOG_PREFIX + "Lock tag failed NO Response")
                            NeedRetry = True
                        End If
                    Else
                        AppLogger.LogMsg(LogLevel.Errors, "(Catch) " + LOG_PREFIX + "Lock tag failed")
                        NeedRetry = True
                    End If
                End If
            Catch e As Exception
                AppLogger.LogMsg(LogLevel.Errors, "(Catch) " + LOG_PREFIX + "Lock tag failed (Exception: {0})", e)
            End Try
        Loop While (Not Success And Not NeedRetry And Not GiveUp)

        Return Success
    End Function

    ''' <summary>
    ''' Attached in Connect after each successful connection. It logs the alert before calling
    ''' OnAntennaAlert, so the log entry comes first even when an override throws.
    ''' </summary>
    Protected Sub mSpeedway_AntennaAlert(ByVal sender As Speedway, ByVal Ntf As AntennaAlertNtf)
        AppLogger.LogMsg(LogLevel.Warning, LOG_PREFIX + "Antenna alert: {0}", Ntf)

        OnAntennaAlert()
    End Sub
End Class
