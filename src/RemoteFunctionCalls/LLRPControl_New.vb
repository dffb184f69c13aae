' Drives one networked RFID reader over LLRP from a single worker thread. That thread connects and
' configures the reader, then drains a queue of CtrlEvent commands and a queue of tag reports
' filled by the LLRPComm callback. Public methods and timers only enqueue commands; the worker
' builds ROSpecs from mConfig and mAntennaConfig and moves the CtrlState machine. Reading cycles
' from Idle to a quick scan to a muster scan that lasts until tags stop arriving, then back to
' Idle. Writing a tag first inventories exactly one tag, then runs an AccessSpec. Any failure
' drops the connection, and the next pass reconnects and resumes the last read.
Imports System.Threading

Imports NorthernApex
Imports NorthernApex.Logger
Imports NorthernApex.Collections
Imports NorthernApex.RFID
Imports NorthernApex.RFID.EPCglobal.TDS
Imports NorthernApex.RFID.EPCglobal.LLRP
Imports NorthernApex.RFID.Impinj.LLRP
Imports NorthernApex.Threading
Imports NorthernApex.Utility


Namespace RemoteFunctionCalls
    ''' <summary>
    ''' ThreadMain overrides the base worker entry and watches the base ShutdownEvent. Everything
    ''' that talks to the reader runs on that one thread, while other threads only add commands to
    ''' mCommandQueue or reports to mTagEventQueue.
    ''' </summary>
    Public Class LLRPControl_New
        Inherits ThreadManager


        ''' <summary>
        ''' Runs once before the class is first used. The vendor message and parameter types are
        ''' therefore registered with their factories before any connection decodes a reply, such as
        ''' the extensions response or the detailed version parameter.
        ''' </summary>
        Shared Sub New()
            NorthernApex.RFID.Impinj.LLRP.ParameterFactory.Register()
            NorthernApex.RFID.Impinj.LLRP.MessageFactory.Register()
        End Sub


        ''' <summary>
        ''' All four events are raised on the worker thread that runs ThreadMain, so a slow handler
        ''' delays command and tag processing. ConnectionStatusChanged fires True after InitDevice
        ''' succeeds, and False once per connection from FaultReader.
        ''' </summary>
        Public Event ConnectionStatusChanged As ConnectionStatusChangedDelegate
        Public Event TagsObserved As TagObservedDelegate
        ''' <summary>
        ''' Raised by ChangeState before mCurState is updated, so a handler that reads IsIdle still
        ''' sees the old state.
        ''' </summary>
        Public Event StatusChange As StatusChangeDelegate
        ''' <summary>
        ''' Raised when a TagWritten or TagWriteFailed command is handled. On failure DataWritten is
        ''' Nothing and FailedMsg carries the text queued by the write handlers.
        ''' </summary>
        Public Event WriteDataResponse As WriteDataResponseDelegate


        ''' <summary>
        ''' Every ROSpec built here carries this fixed id. Enabling, disabling and starting
        ''' therefore refer to the same spec, and each rebuild must delete the previous one first.
        ''' </summary>
        Protected Const ROSPEC_ID As UInt32 = 14220L
        Protected Const MODULE_NAME As String = "LLRPControl"
        ''' <summary>
        ''' Defaults copied into the interval fields by the constructor; the public interval
        ''' properties can change them afterwards.
        ''' </summary>
        Protected Const DEFAULT_QuickScanInterval As Integer = 4000 'MS
        Protected Const DEFAULT_MusterScanInterval As Integer = 15000 'MS
        Protected Const DEFAULT_IdleInterval As Integer = 6000 'MS
        Protected Const MIN_WAKEUP_INTERVAL_MS As Integer = 250
        Protected Const MAX_WAKEUP_INTERVAL_MS As Integer = 60000
        ''' <summary>
        ''' Starting timeout for the WaitAny in ThreadMain. Each time it passes with no command or
        ''' report, the reader is asked for its supported version as a liveness check.
        ''' </summary>
        Protected Const DEFAULT_WAKEUP_INTERVAL_MS As Integer = 250

        Protected mWakeupInterval As Integer 'dynamically set per read mode.

        ''' <summary>
        ''' Measures the time since a muster scan started or since the last non-empty report during
        ''' one. The LLRPComm callback restarts it on each such report, and ThreadMain queues
        ''' DisableRead once it exceeds mMusterScan_Interval_MS.
        ''' </summary>
        Protected mMusteringStopWatch As Stopwatch

        ''' <summary>
        ''' One-shot timer armed for mIdle_Interval_MS by HandleDisableRead and stopped when a quick
        ''' or muster read starts. When it fires it queues IdleTimeExpired, which the worker turns
        ''' into a QuickRead.
        ''' </summary>
        Protected mProcessIdleOutTimer As System.Threading.Timer
        ''' <summary>
        ''' One-shot timer armed for mQuickScan_Interval_MS when a quick scan starts. Its handler
        ''' ends the scan and decides whether a muster scan follows.
        ''' </summary>
        Protected mQuickScanTimer As System.Threading.Timer


        Protected mQuickScan_Interval_MS As Integer
        Protected mMusterScan_Interval_MS As Integer
        Protected mIdle_Interval_MS As Integer

        ''' <summary>
        ''' Number of TagReportData entries received while in RunningQuickScan, counted before the
        ''' inventory filter drops repeats. The worker increments it and the quick-scan timer thread
        ''' reads and resets it. Two reports with 3 and 2 entries give 5, and any value above zero
        ''' turns the scan into a muster.
        ''' </summary>
        Protected mQuickScan_TagCount As Integer

        ''' <summary>
        ''' Set once InitDevice succeeds. FaultReader raises ConnectionStatusChanged(False) only for
        ''' a connection that was reported as up, and only once per connection.
        ''' </summary>
        Protected mWasConnected As Boolean

        ''' <summary>
        ''' Upper bound on mNumAntennas; a reader that reports more antennas is treated as having
        ''' this many.
        ''' </summary>
        Protected Const MAX_ANTENNAS As Integer = 18
        ''' <summary>
        ''' Created on the first connection attempt and set to Nothing by FaultReader. Nothing makes
        ''' IsConnected False, which sends ThreadMain back to ThreadMain_Startup on its next pass.
        ''' </summary>
        Protected mLLRPComm As LLRPComm

        Protected mIPAddress As String
        Protected mPortName As String
        Protected mBaudRate As Integer

        ''' <summary>
        ''' GetReaderCapabilities fills DetailedVersion from the vendor parameter, and SerialNumber
        ''' reads it.
        ''' </summary>
        Protected mRdrCap As ReaderCapabilities 'capabilities of the actual reader   based upon received response.

        Protected mId As String
        ''' <summary>
        ''' Raw codes from the general device capabilities; MfrName and ModelName map the known
        ''' codes to names.
        ''' </summary>
        Protected mMfrNameCode As UInteger  'LLRPConstants.MANUFACTURER_NAME_CODE
        Protected mModelNameCode As UInteger 'LLRPConstants.MODEL_NAME_CODE
        Protected mFirmwareVersion As String
        ''' <summary>
        ''' Reset to 0 at the start of InitDevice and set from the capabilities response. InitDevice
        ''' fails while it is still 0, and IsValidAntennaId accepts ids from 1 up to this value.
        ''' </summary>
        Protected mNumAntennas As Integer 'antennas supported by this reader.

        ''' <summary>
        ''' Both tables are cleared and refilled on each GetReaderCapabilities call. They map dBm
        ''' values to the table indexes that LLRP antenna settings need.
        ''' </summary>
        Protected mTxPowerList As TransmitPowerTable
        Protected mRxSensitivityList As ReceiveSensitivityTable


        ''' <summary>
        ''' Last ROSpec built and sent. HandleDisableRead uses its id, and HandleWriteTagRead
        ''' replaces it with the spec that the write AccessSpec is bound to.
        ''' </summary>
        Protected mROSpec As ROSpec


        ''' <summary>
        ''' Producers are the public methods, both timer callbacks and the write-tag handlers. The
        ''' only consumer is the worker thread, which empties it completely on each loop pass,
        ''' including commands queued while it drains.
        ''' </summary>
        Protected mCommandQueue As BlockingQueue(Of CtrlEvent)
        ''' <summary>
        ''' Filled by the LLRPComm report callback with the TagReportData list of each report. The
        ''' worker drains it, at most 101 lists per loop pass.
        ''' </summary>
        Protected mTagEventQueue As BlockingQueue(Of List(Of TagReportData))

        Protected mPrevState As CtrlState
        ''' <summary>
        ''' Written only by ChangeState. It is read by the worker and by the report callback to pick
        ''' state-specific behaviour.
        ''' </summary>
        Protected mCurState As CtrlState


        'Dim currently selected power for ALL antennas.
        Protected mTxPower_dBm As Double
        ''' <summary>
        ''' Used only by SetReaderConfiguration to pick table indexes for the initial all-antenna
        ''' setting. The per-antenna values in mAntennaConfig drive every ROSpec instead.
        ''' </summary>
        Protected mRxSensitivity_dBm As Integer

        'Dim current antenna information. Indexed by Antenna ID.
        Protected mAntennaConfig As Hashtable

        'Dim semi-dynamic RFID reader configureation settings.
        Protected mConfig As RFIDMode


        ''' <summary>
        ''' Serialized TID strings already reported while filtering is on; a tag whose TID string is
        ''' in the list is not reported again. Nothing turns filtering off. The read commands and
        ''' ClearInventoryFilter replace or keep the list according to InventoryFilterType.
        ''' </summary>
        Protected mInventorySeenList As ArrayList

        ''' <summary>
        ''' Auto-reset event, created unsignalled. It is set after each successful DisableRead and
        ''' consumed by DisableReadWithWait.
        ''' </summary>
        Private mEvtDisableReadComplete As System.Threading.AutoResetEvent
        ''' <summary>
        ''' Besides deciding whether a reconnect resumes reading, it decides whether
        ''' HandleChangeAntennaSettings enables the rebuilt ROSpec or leaves it added but disabled.
        ''' </summary>
        Private mDisableReadComplete As Boolean
        ''' <summary>
        ''' The running state of the last read command, which a reconnect restores.
        ''' </summary>
        Private mReadState As CtrlState
        Protected Const ThreadSleep As Integer = 250


        ''' <summary>
        ''' Filled by GetSupportedVersion, which ThreadMain calls after each quiet wait. Only the
        ''' call's success is used, to decide whether the reader is still reachable.
        ''' </summary>
        Protected mCurVer As UInt16
        Protected mSupVer As UInt16

        Dim mLlrpStartedAt As String
        ''' <summary>
        ''' Kept between the two phases of a tag write. HandleWriteTagRequest stores it, then
        ''' HandleWriteTagRead and HandleWriteTagResponse read its antenna, data and ReWrite flag.
        ''' </summary>
        Protected mWriteTagReq As WriteTagRequest
        Protected mTagToWrite As String
        ''' <summary>
        ''' The write AccessSpec last built; its id is used to enable it after it has been added.
        ''' </summary>
        Protected mAccessSpec As AccessSpec


#Region "   General Control Fuctions "

        Public Property IPAddress() As String
            Get
                IPAddress = mIPAddress
            End Get
            Set(ByVal value As String)
                ' Read by ThreadMain_Startup on every connection attempt, so a new address takes
                ' effect at the next reconnect. While connected, setting it changes nothing on the
                ' reader.
                mIPAddress = value
            End Set
        End Property

        Public ReadOnly Property IsConnected() As Boolean
            Get
                ' Also the switch in ThreadMain between reconnecting and normal servicing.
                If (mLLRPComm Is Nothing) Then
                    Return False
                Else
                    Return mLLRPComm.IsConnected
                End If
            End Get
        End Property

        Public ReadOnly Property Id() As String
            Get
                Id = mId
            End Get
        End Property

        Public ReadOnly Property MfrName() As String
            Get
                ' Codes outside the table fall back to their decimal text; for example, a code of
                ' 12345 returns "12345".
                Select Case mMfrNameCode
                    Case 0 ', ARConstants.UNCONFIGURED_NAME_CODE
                        Return UNCONFIGURED
                    Case 25882 ', ARConstants.NORTHERN_APEX_NAME_CODE
                        Return NORTHERN_APEX
                    Case 161 ', ARConstants.IMPINJ_NAME_CODE
                        Return IMPINJ
                    Case Else
                        Return mMfrNameCode.ToString()
                End Select
            End Get
        End Property

        Public ReadOnly Property ModelName() As String
            Get
                ' Same rule as MfrName: known model codes give a name constant, and any other code
                ' gives its decimal text.
                Select Case mModelNameCode
                    Case 0 ',ARConstants.UNCONFIGURED_NAME_CODE
                        Return UNCONFIGURED
                    Case 1000000 ',ARConstants.REV_B_NAME_CODE
                        Return REV_B
                    Case 1005000 ',ARConstants.NAC9_SSA_NAME_CODE
                        Return NAC9_SSA
                    Case 2001001 ',ARConstants.REV_C_NAME_CODE
                        Return REV_C
                    Case 2001002
                        Return REV_C_2
                    Case 2001003
                        Return REV_C_3

                    Case Else
                        Return mModelNameCode.ToString
                End Select
            End Get
        End Property

        Public ReadOnly Property FirmwareVersion() As String
            Get
                ' Empty until GetReaderCapabilities has run on a connection, and reported as
                ' UNCONFIGURED until then.
                If (Not String.IsNullOrEmpty(mFirmwareVersion)) Then
                    Return (mFirmwareVersion)
                Else
                    Return UNCONFIGURED
                End If
            End Get
        End Property

        Public ReadOnly Property NumAntennas() As Integer
            Get
                Return mNumAntennas
            End Get
        End Property

        Public Overrides ReadOnly Property Name() As String
            Get
                Return MODULE_NAME
            End Get
        End Property

        'Generic if the reader is idle or more likely not I3 (Quickscan/Musterscan)
        Public ReadOnly Property IsIdle() As Boolean
            Get
                ' Faulted, Initializing, Stopped and WritingTag also read as not idle, so False
                ' alone does not mean a scan is running.
                Return mCurState = CtrlState.Idle
            End Get
        End Property

        Public ReadOnly Property SerialNumber() As String
            Get
                ' Empty string until a capabilities response has carried the vendor
                ' detailed-version parameter.
                If (mRdrCap Is Nothing OrElse mRdrCap.DetailedVersion Is Nothing) Then Return ""
                Return mRdrCap.DetailedVersion.SerialNumber
            End Get
        End Property

        Public ReadOnly Property ActivationKey() As String
            Get
                ' Joins the serial number and the reader identity with an underscore. Both come
                ' from reader replies during InitDevice, so the key is meaningful only after a
                ' successful connection.
                Return SerialNumber & "_" & Id
            End Get
        End Property

#Region "       Read Type Functions - Summary of Intervals:"
        '  QuickScanInterval   = 4000 ms
        '                          This interval governs the time that passes before the reader is paused in quick scan mode. When the reader is paused it will 
        '                          collect the number of tags seen during that interval.
        '  MusterScanInterval  = 15000 ms
        '                          Amount of time to scan for tags during a muster. Enough time should be selected to be thorough. This timer will reset if 
        '                          tags continue to be observed during a read.
        '  IdleInterval        = 6000 ms
        '                          Amount of time that must pass before putting the reader in Quck Scan mode


        Public Property IdleInterval() As Integer
            Get
                Return mIdle_Interval_MS
            End Get
            Set(ByVal Value As Integer)
                ' Read by HandleDisableRead each time a read is disabled, so a change applies to
                ' the next idle period. The value is not range-checked.
                mIdle_Interval_MS = Value
            End Set
        End Property

        Public Property QuickScanInterval() As Integer
            Get
                Return mQuickScan_Interval_MS
            End Get
            Set(ByVal Value As Integer)
                ' Read when a quick scan starts to arm mQuickScanTimer, so a change applies to the
                ' next scan only.
                mQuickScan_Interval_MS = Value
            End Set
        End Property

        Public Property MusterScanInterval() As Integer
            Get
                Return mMusterScan_Interval_MS
            End Get
            Set(ByVal Value As Integer)
                ' Compared with the muster stopwatch on every loop pass, so a change applies even
                ' to a muster that is already running.
                mMusterScan_Interval_MS = Value
            End Set
        End Property

#End Region

#Region "       Current Tag Read settings. "
        Public Sub ChangeAntennaConfig()
            ' The worker rebuilds the ROSpec from the current mAntennaConfig and mConfig. Call
            ' this after SetAntennaConfiguration or SetRFIDConfig, because those only change the
            ' stored values.
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.ChangeConfigSettings))
        End Sub


        Public Sub ClearAntennaConfiguration()
            ' Takes effect at the next ROSpec build. A build with no entries produces an AISpec
            ' with no antenna ids.
            mAntennaConfig.Clear()
        End Sub

        Public Function IsValidAntennaId(ByVal AntennaId As Integer) As Boolean
            ' Inclusive range from 1 to mNumAntennas. With four antennas, ids 1 to 4 pass and 0 or
            ' 5 fail. Before any connection mNumAntennas is 0, so every id fails.
            Return (1 <= AntennaId) AndAlso (AntennaId <= mNumAntennas)
        End Function

        ''' <summary>
        ''' Keyed by the Integer antenna id. An existing entry is updated in place; a new one starts
        ''' with Active False. The id is not range-checked, and dBm values are stored as given and
        ''' only snapped to the reader's tables in BuildAntennaConfiguration.
        ''' </summary>
        Public Sub SetAntennaConfiguration(ByVal AntennaId As Integer, ByVal Enabled As Boolean, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer)
            If (mAntennaConfig.Contains(AntennaId)) Then
                Dim AC As AntennaControl = DirectCast(mAntennaConfig(AntennaId), AntennaControl)
                AC.AntId = CType(AntennaId, UShort)
                AC.RFIDAntenna = CType(AntennaId, UShort)
                AC.Enabled = Enabled
                AC.TxPower_dBm = TxPower_dBm
                AC.RxSensitivity_dBm = RxSensitivity_dBm
            Else
                Dim AC As New AntennaControl
                AC.AntId = CType(AntennaId, UShort)
                AC.RFIDAntenna = CType(AntennaId, UShort)
                AC.Enabled = Enabled
                AC.Active = False
                AC.TxPower_dBm = TxPower_dBm
                AC.RxSensitivity_dBm = RxSensitivity_dBm
                mAntennaConfig.Add(AntennaId, AC)

            End If
        End Sub

        ''' <summary>
        ''' An unknown id yields Nothing, which converts to 0.0 for this Double result. A result of
        ''' 0 therefore cannot tell a missing antenna from a 0 dBm setting.
        ''' </summary>
        Public Function GetAntennaTxPower(ByVal AntennaId As Integer) As Double
            If (mAntennaConfig.Contains(AntennaId)) Then
                If (mAntennaConfig.Contains(AntennaId)) Then
                    Return DirectCast(mAntennaConfig(AntennaId), AntennaControl).TxPower_dBm
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' An unknown id returns Nothing, which converts to 0 for the Integer result.
        ''' </summary>
        Public Function GetAntennaRxSensitivity(ByVal AntennaId As Integer) As Integer
            If (mAntennaConfig.Contains(AntennaId)) Then
                If (mAntennaConfig.Contains(AntennaId)) Then
                    Return DirectCast(mAntennaConfig(AntennaId), AntennaControl).RxSensitivity_dBm
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the stored object itself, so a caller's edits change what the next ROSpec build
        ''' uses.
        ''' </summary>
        Public Function GetAntennaConfig(ByVal AntennaId As Integer) As AntennaControl
            If (mAntennaConfig.Contains(AntennaId)) Then
                Return DirectCast(mAntennaConfig(AntennaId), AntennaControl)
            Else
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Returns the live table rather than a copy, or Nothing when the table is empty.
        ''' </summary>
        Public Function GetAntennaList() As Hashtable
            If (Not mAntennaConfig Is Nothing AndAlso mAntennaConfig.Count > 0) Then
                Return mAntennaConfig
            Else
                Return Nothing
            End If
        End Function

#End Region
#Region "       Current RFID Reader Settings"

        ''' <summary>
        ''' Only changes the stored mode. The reader receives it at the next ROSpec build, which
        ''' comes from an enable read or from ChangeAntennaConfig.
        ''' </summary>
        Public Sub SetRFIDConfig(ByVal ReaderMode As RFIDMode.RFIDModeIdentifier, ByVal Session As RFIDMode.RFIDSession, ByVal SearchMode As RFIDMode.RFIDSearchMode)
            mConfig.ReaderMode = ReaderMode
            mConfig.Session = Session
            mConfig.SearchMode = SearchMode
        End Sub

        Public Function GetRFIDConfig() As RFIDMode
            ' Returns a copy made by the copy constructor, so changing the result does not alter
            ' mConfig.
            Return New RFIDMode(mConfig)
        End Function

#End Region
#Region "       Tag read toggle requests"
        ''' <summary>
        ''' ReadType picks which read command is queued, such as EnableRead, QuickRead or
        ''' MusterRead. The command carries no data, so the inventory filter setting stays as it is.
        ''' </summary>
        Public Sub EnableRead(Optional ByVal ReadType As CtrlEventId = CtrlEventId.EnableRead)

            mCommandQueue.Enqueue(New CtrlEvent(ReadType))
        End Sub

        Public Sub DisableRead()
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
        End Sub

        ''' <summary>
        ''' Queues DisableRead and waits for the auto-reset event that a successful disable sets.
        ''' False after Timeout_ms means the disable failed or had not yet run. An earlier completed
        ''' disable that nobody waited for leaves the event set, and the wait then returns at once.
        ''' </summary>
        Public Function DisableReadWithWait(Optional ByVal Timeout_ms As Integer = 1500) As Boolean
            DisableReadWithWait = False
            DisableRead()

            If (mEvtDisableReadComplete.WaitOne(Timeout_ms, False)) Then
                DisableReadWithWait = True
            Else
                AppLogger.LogMsgUncond(LogLevel.Warning, "LLRPControl:DisableReadWithWait() - Failed to disable read.")
            End If

        End Function

#End Region

        Public Sub ClearInventoryFilter()
            ' Replaces the list with an empty one, which also switches filtering on if it was off.
            mInventorySeenList = New ArrayList
        End Sub
#End Region


        ''' <summary>
        ''' Queues the first phase of a write with ReWrite False, so HandleWriteTagResponse expects
        ''' seven words to be written. The result arrives later through WriteDataResponse.
        ''' </summary>
        Public Sub StartWriteTag(ByVal AntennaId As UInt16, ByVal TimeOut_ms As UInt32, ByVal TagData As EPCEncoding)
            Dim Req As New WriteTagRequest(AntennaId, TagData, False, TimeOut_ms)
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStart, Req))
        End Sub

        ''' <summary>
        ''' Each pass of the worker loop polls ShutdownEvent for 100 ms and reconnects if the reader
        ''' is not connected. Otherwise it runs every queued command, handles up to 101 tag lists
        ''' and waits on WaitList for up to mWakeupInterval. An exception faults the controller and
        ''' tears down the connection, but the loop continues, so the next pass reconnects. The loop
        ''' ends only when ShutdownEvent is seen.
        ''' </summary>
        Protected Overrides Sub ThreadMain()
            ' The order here fixes the WaitAny results: 0 for shutdown, 1 for the command queue, 2
            ' for the tag queue.
            Dim WaitList As WaitHandle() = New WaitHandle() _
            {ShutdownEvent, _
             mCommandQueue.WaitDequeue, _
             mTagEventQueue.WaitDequeue}
            Dim Bye As Boolean = False
            Dim WaitResult As Integer = -1

            'OK, this is a HACK if we are receiving tag data at a constant rate,  this loop never
            'checks it's wait result and thrus doesn't service the mCommandQueue.  This condition
            'can stall the system when it's attempting to shutdown.

            Dim HandleTagCounter As Integer = 0
            Do
                Try
                    ' A signalled shutdown is acted on here within 100 ms; the WaitAny below only
                    ' wakes the loop early for it.
                    If (ShutdownEvent.WaitOne(100, False)) Then
                        Bye = True
                    Else
                        ' While disconnected, no commands or tag reports are handled; commands
                        ' stay queued until a connection is set up again.
                        If (Not IsConnected()) Then
                            ThreadMain_Startup()
                        Else
                            HandleTagCounter = 0
                            ' Commands run before tag reports. A queued DisableRead or other state
                            ' change is therefore applied before the reports of the same pass are
                            ' judged by mCurState.
                            Do While (Not mCommandQueue.IsEmpty())
                                ThreadMain_HandleCommand(mCommandQueue.Dequeue())
                            Loop
                            ' The counter starts at 0 and the test is <= 100, so at most 101 lists
                            ' are handled before the loop returns to commands and shutdown.
                            Do While (Not mTagEventQueue.IsEmpty AndAlso HandleTagCounter <= 100)
                                HandleTagReport(mTagEventQueue.Dequeue())
                                HandleTagCounter += 1
                            Loop

                            ' Wakes early when any handle in WaitList is signalled. The Select
                            ' acts only on a timeout, because queued work is picked up at the
                            ' start of the next pass.
                            WaitResult = WaitHandle.WaitAny(WaitList, mWakeupInterval, False)
                            Select Case WaitResult
                                Case 0 'shutdown event
                                    'do nothing, we will handle the shutdown below.

                                Case 1 ' unsolicided command

                                Case 2 'unsolicited tag report

                                Case Else
                                    ' Only a full quiet interval triggers the version request. If
                                    ' the reader does not answer, the controller faults and the
                                    ' next pass reconnects.
                                    If WaitResult = WaitHandle.WaitTimeout Then
                                        If (Not mLLRPComm Is Nothing) Then
                                            If (Not mLLRPComm.GetSupportedVersion(mCurVer, mSupVer)) Then
                                                ChangeState(CtrlState.Faulted)
                                                FaultReader()
                                            End If
                                        End If

                                    End If

                            End Select

                            ' The report callback restarts the stopwatch, so a muster ends one
                            ' interval after the last non-empty report. With 15000 ms and reports
                            ' at 0, 5 and 9 s, DisableRead is queued shortly after 24 s.
                            If (mCurState = CtrlState.RunningMusterScan AndAlso mMusteringStopWatch.ElapsedMilliseconds > mMusterScan_Interval_MS) Then
                                mMusteringStopWatch.Stop()
                                mMusteringStopWatch.Reset()
                                mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
                            End If
                        End If
                    End If
                Catch ex As Exception
                    ChangeState(CtrlState.Faulted)
                    FaultReader()
                    AppLogger.LogMsg(LogLevel.Error, "LLRPControl:ThreadMain() - Caught Exception, system set to faulted state and thread terminated.\nException - {0}", ex.Message)

                End Try
            Loop Until (Bye)
            ' After shutdown the reader, if connected, is reset and disconnected before Stopped is
            ' announced.
            FaultReader()
            ChangeState(CtrlState.Stopped)

        End Sub

        ''' <summary>
        ''' Runs one queued command on the worker thread. Ids with no Case here, such as
        ''' GetReaderStatus, are taken off the queue with no effect.
        ''' </summary>
        Private Sub ThreadMain_HandleCommand(ByVal e As CtrlEvent)

            Select Case e.EventId

                Case CtrlEventId.ROSpecStopped
                    'No action available, used to trigger the ThreadMain loop.

                Case CtrlEventId.ChangeConfigSettings
                    ' A failed rebuild leaves the reader without a working ROSpec, so the
                    ' controller faults. Entering Faulted disconnects through OnStateEntry.
                    If (Not HandleChangeAntennaSettings()) Then
                        ChangeState(CtrlState.Faulted)
                        Return
                    End If

                Case CtrlEventId.QuickRead
                    '=========================================================================================================
                    '   Quick Reader is used by the product cognition system.  It keeps track of the tags that are found and 
                    '   will reset the Idle Timer each time a requested tag is observed. Used by the product cognition.  
                    '   Timer for tags in the collection are used by the Product Cognition.  

                    '   This is a change in requirements from earlier when tags were continually reported back to the user via
                    '   filter after the initial cut off. This caused load issue on some computers. For this change, a Timer
                    '   Instance was added, and when it fires, QuickScanTimeoutHandler which will process to IDLE
                    '   state of the reader.

                    AppLogger.LogMsg(LogLevel.Info, "LLRPControl:ThreadMain_HandleCommand - Quick Read Initiated.")
                    ' A quick read is honoured only from Idle. In any other state, including
                    ' another scan, Faulted or Initializing, the command is dropped.
                    If (mCurState = CtrlState.Idle) Then
                        ' Stops the idle timer so it cannot queue another QuickRead while this
                        ' scan runs.
                        mProcessIdleOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

                        ' Recorded before the read is enabled, so a reconnect after a failure here
                        ' still resumes a quick scan.
                        mDisableReadComplete = True
                        mReadState = CtrlState.RunningQuickScan

                        ' Data is an InventoryFilterType: None turns filtering off, ClearFilter
                        ' starts an empty seen list, and FilterNoClear keeps the existing list or
                        ' creates one. Commands queued without data, such as those from
                        ' IdleTimeExpired and EnableRead, leave the filter alone.
                        If Not e.Data Is Nothing Then
                            Select Case DirectCast(e.Data, InventoryFilterType)
                                Case InventoryFilterType.None
                                    mInventorySeenList = Nothing
                                Case InventoryFilterType.ClearFilter
                                    mInventorySeenList = New ArrayList
                                Case InventoryFilterType.FilterNoClear
                                    If (mInventorySeenList Is Nothing) Then
                                        mInventorySeenList = New ArrayList
                                    End If
                            End Select
                        End If

                        ' Reset before reading starts so the timer handler counts only this scan's
                        ' entries.
                        mQuickScan_TagCount = 0
                        If (HandleEnableRead()) Then
                            AppLogger.LogMsg(LogLevel.Info, "LLRPControl:ThreadMain_HandleCommand - Start Quick Scan. Interval-{0}, IdleInterval-{1}", mQuickScan_Interval_MS.ToString(), mIdle_Interval_MS.ToString())
                            ' A period of Infinite makes the timer fire once,
                            ' mQuickScan_Interval_MS after the scan was enabled.
                            mQuickScanTimer.Change(mQuickScan_Interval_MS, System.Threading.Timeout.Infinite)

                            ChangeState(CtrlState.RunningQuickScan)
                        Else
                            ChangeState(CtrlState.Faulted)
                        End If
                    End If

                ' Unlike QuickRead, a muster is accepted in any state and restarts reading from
                ' scratch through HandleEnableRead.
                Case CtrlEventId.MusterRead

                    '=====================================================================================================
                    '   The reader will post all observed tags to the system. When the timeout expires after the last
                    '   tag is observed, the system is put into the idle state. Idle state in a Muster is essentially
                    '   a receive–only state and commands received by the system are processed, but no tag data is 
                    '   collected by the system. A timer is started when the tag report is observed.  When the timer
                    '   expires the reader is put into receive-only state.

                    AppLogger.LogMsg(LogLevel.Info, "LLRPControl:ThreadMain_HandleCommand - Muster Read Initiated.")
                    mDisableReadComplete = True
                    mReadState = CtrlState.RunningMusterScan

                    ' Stops the idle timer that the preceding DisableRead armed, so no quick scan
                    ' interrupts the muster.
                    mProcessIdleOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                    If Not e.Data Is Nothing Then
                        Select Case DirectCast(e.Data, InventoryFilterType)
                            Case InventoryFilterType.None
                                mInventorySeenList = Nothing
                            Case InventoryFilterType.ClearFilter
                                mInventorySeenList = New ArrayList
                            Case InventoryFilterType.FilterNoClear
                                If (mInventorySeenList Is Nothing) Then
                                    mInventorySeenList = New ArrayList
                                End If
                        End Select
                    End If

                    mQuickScan_TagCount = 0
                    ' The state is set before the stopwatch restarts. From then on the report
                    ' callback sees RunningMusterScan and restarts the stopwatch while tags keep
                    ' arriving.
                    If (HandleEnableRead()) Then
                        ChangeState(CtrlState.RunningMusterScan)
                        mMusteringStopWatch.Restart()
                        mMusteringStopWatch.Start()
                    Else
                        ChangeState(CtrlState.Faulted)
                    End If

                Case CtrlEventId.EnableRead
                    '================================================================================================
                    '   Even though this read type is not heavily used. It is the Quick Reader that appears to 
                    '   run for long times. This read may run for long times.  Used by AppSDK.

                    AppLogger.LogMsg(LogLevel.Info, "LLRPControl:ThreadMain_HandleCommand - Enable Read Initiated.")
                    mDisableReadComplete = True
                    mReadState = CtrlState.Running

                    If Not e.Data Is Nothing Then
                        Select Case DirectCast(e.Data, InventoryFilterType)
                            Case InventoryFilterType.None
                                mInventorySeenList = Nothing
                            Case InventoryFilterType.ClearFilter
                                mInventorySeenList = New ArrayList
                            Case InventoryFilterType.FilterNoClear
                                If (mInventorySeenList Is Nothing) Then
                                    mInventorySeenList = New ArrayList
                                End If
                        End Select
                    End If


                    ' Plain Running has no timer or stopwatch, so reading continues until a
                    ' DisableRead is queued.
                    If (HandleEnableRead()) Then
                        ChangeState(CtrlState.Running)
                    Else
                        ChangeState(CtrlState.Faulted)
                    End If

                Case CtrlEventId.WriteTagStart
                    ' The state changes first so that BuildROSpec and HandleTagReport treat the
                    ' following reports as the read phase of a write.
                    ChangeState(CtrlState.WritingTag)
                    HandleWriteTagRequest(DirectCast(e.Data, WriteTagRequest))

                Case CtrlEventId.TagWritten
                    ' StopWriteTag only queues WriteTagStop. The event below is therefore raised
                    ' while the state is still WritingTag, and the stop runs after this command.
                    StopWriteTag()
                    ' TryCast gives Nothing if Data is not an EPCEncoding, and handlers then
                    ' receive Nothing as DataWritten.
                    RaiseEvent WriteDataResponse(Me, True, TryCast(e.Data, EPCEncoding), Nothing)

                Case CtrlEventId.TagWriteFailed
                    StopWriteTag()
                    ' e.Data is the failure text queued by HandleWriteTagRead or
                    ' HandleWriteTagResponse.
                    RaiseEvent WriteDataResponse(Me, False, Nothing, e.Data.ToString)

                Case CtrlEventId.IdleTimeExpired
                    ' The timer is stopped before QuickRead is queued. QuickRead then starts a
                    ' scan only if the controller is still Idle when it runs.
                    mProcessIdleOutTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
                    mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.QuickRead))

                Case CtrlEventId.DisableRead, CtrlEventId.WriteTagStop
                    '====================================================================
                    '   Please Note: Disable Read command is the only read command not
                    '   timed by the tread timer thread.


                    If (HandleDisableRead()) Then
                        ' Clearing the flag means a later reconnect comes back Idle instead of
                        ' reading. Setting the event lets DisableReadWithWait return True.
                        mDisableReadComplete = False
                        mEvtDisableReadComplete.Set()
                        ' HandleDisableRead armed the idle timer, so Idle lasts mIdle_Interval_MS
                        ' before a new quick scan starts, including after a tag write stops.
                        ChangeState(CtrlState.Idle)
                    Else
                        ' A failed disable faults and disconnects. mDisableReadComplete stays
                        ' True, so the reconnect resumes the last read.
                        ChangeState(CtrlState.Faulted)
                    End If


                Case CtrlEventId.ReaderFault
                    ChangeState(CtrlState.Faulted)
            End Select
        End Sub

        ''' <summary>
        ''' Repeating the current state does nothing, not even the event. Otherwise StatusChange is
        ''' raised first, then the exit and entry actions run. Exceptions from them are logged and
        ''' not rethrown.
        ''' </summary>
        Protected Sub ChangeState(ByVal NewState As CtrlState)

            If mCurState <> NewState Then
                RaiseEvent StatusChange(Me, NewState)
                Try
                    OnStateExit(mCurState)
                    mPrevState = mCurState
                    mCurState = NewState
                    OnStateEntry(mCurState)
                Catch ex As Exception
                    AppLogger.LogMsg(LogLevel.Error, "LLRPControl:ChangeState() Failed to properly change state, Err:{0}", ex)
                End Try
            End If

        End Sub

        ''' <summary>
        ''' Only Faulted has an entry action: FaultReader, which drops the connection so ThreadMain
        ''' reconnects on its next pass.
        ''' </summary>
        Protected Sub OnStateEntry(ByVal EnteringState As CtrlState)
            Try
                Select Case EnteringState
                    Case CtrlState.Initializing

                    Case CtrlState.Idle

                    Case CtrlState.Running

                    Case CtrlState.Stopped

                    Case CtrlState.Faulted
                        ' Callers such as ThreadMain also call FaultReader right after
                        ' ChangeState(Faulted). The second call finds mLLRPComm Nothing and
                        ' mWasConnected False, so it does nothing.
                        FaultReader()
                    Case CtrlState.RunningQuickScan

                    Case CtrlState.RunningMusterScan

                    Case CtrlState.WritingTag

                End Select
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl:EnterNewState() Caught Exception: {0}", ex)
            End Try
        End Sub


        Protected Sub OnStateExit(ByVal ExitingState As CtrlState)
            Try
                Select Case ExitingState
                    Case CtrlState.Initializing


                    Case CtrlState.Idle
                    Case CtrlState.Running


                    Case CtrlState.RunningQuickScan

                    Case CtrlState.RunningMusterScan

                    Case CtrlState.WritingTag

                    Case CtrlState.Stopped

                    Case CtrlState.Faulted

                End Select
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl:OnStateExit() Caught Exception: {0}", ex)
            End Try
        End Sub


        '
        '   LLRP System Connection and Initialization  
        '   Process called when thread is startedup.  
        Private Sub ThreadMain_Startup()
            ' Each connection attempt starts here. After a failed connection the state is Faulted,
            ' so StatusChange reports every new attempt.
            ChangeState(CtrlState.Initializing)

            Dim WasInit As Boolean = False

            ' Without an address no connection is tried, and the attempt counts as failed.
            If Not String.IsNullOrEmpty(mIPAddress) Then
                'First try to communicate with the reader
                WasInit = InitializeReaderCommunication(mIPAddress)
            End If

            If Not WasInit AndAlso Not IsConnected() Then
                ChangeState(CtrlState.Faulted)
                ' Together with the 100 ms shutdown poll, failed attempts repeat about every 1.1
                ' s.
                Thread.Sleep(1000)

            Else

                'reader communication was successful, now set the reader configuration

                If InitDevice() Then

                    mWasConnected = True
                    RaiseEvent ConnectionStatusChanged(True) 'raise connected event

                    ' mDisableReadComplete is True while a read command is in effect. It is set by
                    ' EnableRead, QuickRead and MusterRead and cleared after a successful
                    ' DisableRead. A reconnect therefore reads again, with the ROSpec that the reset
                    ' deleted added anew, and reports a running state if reading was last
                    ' requested, and Idle otherwise. The state is that of the last read command, kept
                    ' in mReadState because mCurState is Initializing here.
                    If (mDisableReadComplete) Then
                        HandleEnableRead()
                        If (mReadState = CtrlState.RunningMusterScan) Then
                            ChangeState(CtrlState.RunningMusterScan)
                        ElseIf (mReadState = CtrlState.RunningQuickScan) Then
                            ChangeState(CtrlState.RunningQuickScan)
                        Else
                            ChangeState(CtrlState.Running)
                        End If
                    Else
                        ' Entering Idle here does not arm the idle timer, so no quick scan follows
                        ' until a read command arrives or an earlier arming fires.
                        ChangeState(CtrlState.Idle)
                    End If


                Else
                    ' A connection that fails during setup is dropped without a state change, so
                    ' Initializing stays. No disconnected event fires, because mWasConnected is
                    ' still False. The next pass tries again.
                    FaultReader()


                End If

            End If
        End Sub



        '               Faulted State Handlers

        Private Function InitializeReaderCommunication(ByVal e As String) As Boolean

            ' Handlers are attached only when a new LLRPComm is created; an existing one is
            ' disconnected and reused with the handlers it already has. ConnectAndWait blocks the
            ' worker until it returns, and the outcome is read from IsConnected.
            If mLLRPComm Is Nothing Then
                mLLRPComm = New LLRPComm()
                AddHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
                AddHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
                AddHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive
            Else
                mLLRPComm.Disconnect()
            End If

            mLLRPComm.ConnectAndWait(e)
            Return mLLRPComm.IsConnected
        End Function


        ''' <summary>
        ''' Handlers are removed first so reports produced during teardown no longer reach the tag
        ''' queue. A live connection is reset before disconnecting, which deletes all ROSpecs on the
        ''' reader. The object is then discarded so IsConnected turns False.
        ''' </summary>
        Protected Sub FaultReader()
            If (mWasConnected) Then
                mWasConnected = False
                RaiseEvent ConnectionStatusChanged(False)
            End If

            If Not mLLRPComm Is Nothing Then
                RemoveHandler mLLRPComm.OnRoAccessReportReceived, AddressOf mLLRPComm_OnROAccessReportReceived
                RemoveHandler mLLRPComm.OnReaderEventNotification, AddressOf mLLRPComm_OnReaderEventNotification
                RemoveHandler mLLRPComm.OnKeepAlive, AddressOf mLLRPComm_OnKeepAlive

                If (mLLRPComm.IsConnected()) Then
                    ResetDevice()
                    mLLRPComm.Disconnect()
                End If

                mLLRPComm = Nothing
            End If

        End Sub

        ''' <summary>
        ''' Runs on a thread-pool thread and only queues a command, so all reader traffic stays on
        ''' the worker.
        ''' </summary>
        Private Sub ProcessIdleOutTimerTimeoutHandler(ByVal data As Object)
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.IdleTimeExpired))
        End Sub

        Private Sub QuickScanTimeoutHandler(ByVal data As Object)
            ' The timer is one-shot (period Infinite) and is stopped again so it cannot fire twice.
            ' DisableRead is queued before MusterRead, so the scan returns to Idle first.
            ' MusterRead then stops the idle timer that DisableRead armed.
            mQuickScanTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.DisableRead))
            ' With tags seen, the queue holds DisableRead followed by MusterRead. Without tags
            ' only DisableRead is queued, and it re-arms the idle timer. An empty area is
            ' therefore rescanned every mIdle_Interval_MS plus mQuickScan_Interval_MS, which is 10
            ' s with the defaults.
            If (mQuickScan_TagCount > 0) Then
                mQuickScan_TagCount = 0
                mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.MusterRead))
            End If
        End Sub


        ''' <summary>
        ''' Each step runs only if the previous ones succeeded. Capabilities come before the antenna
        ''' check and SetReaderConfiguration because they fill mNumAntennas and the power tables
        ''' those steps use. Reports and events are enabled last, once the configuration is in
        ''' place.
        ''' </summary>
        Protected Function InitDevice() As Boolean
            InitDevice = False
            mNumAntennas = 0

            InitDevice = ResetDevice()

            If (InitDevice) Then
                InitDevice = EnableImpinjExtensions()
            End If
            If (InitDevice) Then InitDevice = GetReaderCapabilities()
            If (InitDevice) Then InitDevice = GetReaderIdentification()

            If (InitDevice) Then
                ' Fails when the reader reports no antennas or no transmit power levels, since no
                ' usable power index could then be chosen.
                InitDevice = mNumAntennas > 0 AndAlso mTxPowerList.Count > 0
            End If
            If (InitDevice) Then InitDevice = SetReaderConfiguration()

            'If we get to here the communication on the reader is ready but no events are enabled.
            If (InitDevice) Then InitDevice = mLLRPComm.EnableEventsAndReports()

        End Function

        ''' <summary>
        ''' Resets the reader to factory defaults and deletes every ROSpec, since a ROSpecID of 0
        ''' addresses all ROSpecs in LLRP. Used on connect and before disconnecting.
        ''' </summary>
        Protected Function ResetDevice() As Boolean
            ResetDevice = False

            ResetDevice = mLLRPComm.ResetToFactoryDefaults()

            If (ResetDevice) Then ResetDevice = mLLRPComm.DeleteROSpec(0)

            Return ResetDevice


        End Function

        'Added this call since it is vendor specific.
        Protected Function EnableImpinjExtensions() As Boolean


            ' Sends the vendor message that enables its LLRP extensions. It succeeds only on a
            ' response with status M_Success. An error message or a missing response is logged and
            ' returns False, which stops InitDevice.
            Dim EIE As New IMPINJ_ENABLE_EXTENSIONS(0)
            Dim ResponseMsg As Message = Nothing
            Dim ErrorMsg As ERROR_MESSAGE = Nothing
            mLLRPComm.SendMessage(EIE, ResponseMsg, ErrorMsg)

            Dim IsOK As Boolean = False
            If (Not ResponseMsg Is Nothing) Then
                Dim EIER As IMPINJ_ENABLE_EXTENSIONS_RESPONSE = Nothing
                EIER = DirectCast(ResponseMsg, IMPINJ_ENABLE_EXTENSIONS_RESPONSE)
                If (Not EIER Is Nothing) Then

                    If (EIER.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                        IsOK = True
                    Else
                        AppLogger.LogMsg(LogLevel.Warning, "LLRPControl:EnableImpinjExtensions() - Error {0}", EIER.LLRPStatus.ToString)
                    End If
                End If
            Else
                If (ErrorMsg Is Nothing) Then ErrorMsg = DirectCast(ResponseMsg, ERROR_MESSAGE)
                If (Not ErrorMsg Is Nothing) Then
                    AppLogger.LogMsg(LogLevel.Warning, "LLRPControl:EnableImpinjExtensions() - Error {0}: {1}, Desc: {2}", CUShort(ErrorMsg.LLRPStatus.StatusCode), ErrorMsg.LLRPStatus.StatusCode.ToString, ErrorMsg.LLRPStatus.ErrorDescription)
                Else
                    AppLogger.LogMsg(LogLevel.Error, "LLRPControl:EnableImpinjExtensions() - Failed")
                End If
            End If

            Return IsOK
        End Function


        Protected Function GetReaderIdentification() As Boolean
            Dim Params As List(Of Parameter) = Nothing
            ' Requests only the Identification data. If several Identification parameters come
            ' back, the last one sets mId.
            If (mLLRPComm.GetReaderConfig(GetReaderConfigRequestedData.Identification, Params, 0, 0, 0)) Then
                For Each p As Parameter In Params
                    Select Case p.Type
                        Case ParameterType.Identification
                            Dim ID As Identification = DirectCast(p, Identification)
                            Select Case ID.IDType
                                Case IdentificationType.EPC
                                    mId = ArrayEx.AsString(ID.ReaderID.ToArray, "-")
                                Case IdentificationType.MAC
                                    ' MAC ids get their bit length in front. An eight-byte
                                    ' ReaderID gives the prefix MAC64-, followed by the bytes as
                                    ' formatted by ArrayEx.AsString.
                                    mId = String.Format("MAC{0}-{1}", ID.ReaderID.Count * 8, ArrayEx.AsString(ID.ReaderID.ToArray, "-", ""))
                                Case Else
                                    mId = ArrayEx.AsString(ID.ReaderID.ToArray, "-")
                            End Select

                    End Select
                Next

                Return True
            Else
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl:GetReaderIdentification() - GetReaderConfig(ID) failed.")
                Return False
            End If
        End Function

        Protected Function GetReaderCapabilities() As Boolean

            ' Cleared first so that a reconnect does not add the same indexes a second time.
            mTxPowerList.Clear()
            mRxSensitivityList.Clear()

            Dim Params As List(Of Parameter) = Nothing
            If (mLLRPComm.GetReaderCapabilities(GetReaderCapabilitiesRequestedData.All, Params)) Then
                For Each p As Parameter In Params

                    Select Case p.Type
                        Case ParameterType.GeneralDeviceCapabilities
                            Dim GDC As GeneralDeviceCapabilities = DirectCast(p, GeneralDeviceCapabilities)
                            mMfrNameCode = GDC.DeviceManufacturerName
                            mModelNameCode = GDC.ModelName
                            mFirmwareVersion = GDC.ReaderFirmwareVersion
                            ' Capped at MAX_ANTENNAS, so a reader reporting 32 antennas is treated
                            ' as having 18.
                            mNumAntennas = Math.Min(CInt(GDC.MaxNumberOfAntennaSupported), MAX_ANTENNAS)

                            For Each sp As Parameter In GDC.SubParameters
                                If (sp.Type = ParameterType.ReceiveSensitivityTableEntry) Then
                                    Dim RxSTE As ReceiveSensitivityTableEntry = DirectCast(sp, ReceiveSensitivityTableEntry)
                                    ' Receive sensitivity entries are nested in the general device
                                    ' capabilities and stored by table index.
                                    mRxSensitivityList.Add(RxSTE.Index, RxSTE.ReceiveSensitivityValue)
                                End If
                            Next


                        Case ParameterType.RegulatoryCapabilities
                            Dim RCap As RegulatoryCapabilities = DirectCast(p, RegulatoryCapabilities)
                            ' Transmit power entries are nested two levels down, first in
                            ' regulatory capabilities and then in UHF band capabilities, and are
                            ' stored by table index.
                            For Each sp As Parameter In RCap.SubParameters
                                If (sp.Type = ParameterType.UHFBandCapabilities) Then
                                    Dim UBCap As UHFBandCapabilities = DirectCast(sp, UHFBandCapabilities)
                                    For Each pp As Parameter In UBCap.SubParameters
                                        If (pp.Type = ParameterType.TransmitPowerLevelTableEntry) Then
                                            Dim TxPLTE As TransmitPowerLevelTableEntry = DirectCast(pp, TransmitPowerLevelTableEntry)
                                            mTxPowerList.Add(TxPLTE.Index, TxPLTE.TransmitPowerValue)
                                        End If
                                    Next
                                End If
                            Next
                        Case ParameterType.CustomParameter
                            ' Vendor parameters arrive as custom parameters whose subtype tells
                            ' which one they are; only the detailed version is kept.
                            Dim parmSubType As UInteger = DirectCast(p, CustomParameter).ParameterSubtype

                            Select Case (parmSubType)
                                Case ParameterType.ImpinjDetailedVersion
                                    mRdrCap.DetailedVersion = DirectCast(p, ImpinjDetailedVersion)
                            End Select

                    End Select

                Next

                Return True
            Else
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl:GetReaderCapabilities() - Failed.")
                Return False
            End If
        End Function

#Region "   Connected State Handlers "

        ''' <summary>
        ''' Sends one SET_READER_CONFIG holding the event notification settings, an all-antenna
        ''' setting, two GPI settings and two GPO settings. It returns True only on M_Success.
        ''' ROSpec and AISpec events are turned off, while buffer warnings, reader exceptions and
        ''' antenna events are requested.
        ''' </summary>
        Protected Function SetReaderConfiguration() As Boolean

            '   Events to be reported to the host.
            Dim RESpec As New ReaderEventNotificationSpec
            ' Event to be reported to the host.
            RESpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ROSpecEvent, False))
            RESpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ReportBufferFillWarning, True))
            RESpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.ReaderExceptionEvent, True))
            RESpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AISpecEvent, False))
            RESpec.EventNotificationState.Add(New EventNotificationState(NotificationEventType.AntennaEvent, True))


            '=================================================================================================================================================================
            '   Tx Power and Rx sensitivity are hard coded at default values. if desired in the future this could be exposed to the host.

            Dim txPowerIdx As UInt16 = mTxPowerList.GetTxPowerIndex(mTxPower_dBm)
            Dim rxSensitivityIdx As UInt16 = mRxSensitivityList.GetRxSensitivityIndex(mRxSensitivity_dBm)

            'AntennaConfiguration Section
            Dim AntConfig As New AntennaConfiguration(0)
            AntConfig.RFReceiver.Add(New RFReceiver(1))
            AntConfig.RFTransmitter.Add(New RFTransmitter(1, 0, txPowerIdx))

            Dim InvCmd As New C1G2InventoryCommand(False)
            ' The singulation session here is 1, while BuildROSpec uses the configured session.
            InvCmd.SubParameters.Add(New C1G2RFControl(CUShort(RFIDMode.RFIDModeIdentifier.AutoSet), 0))
            InvCmd.SubParameters.Add(New C1G2SingulationControl(1, 10, 0))
            InvCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

            AntConfig.AirProtocolInventoryCommandSettings.Add(InvCmd)

            'GPIO Configuration Section
            Dim GPI_3 As New GPIPortCurrentState(3, True, GPIPortState.Low)
            Dim GPI_4 As New GPIPortCurrentState(4, True, GPIPortState.Low)

            Dim GPO_1 As New ImpinjAdvancedGPOConfiguration(1, ImpinjGPOMode.LLRPConnectionStatus)
            Dim GPO_2 As New ImpinjAdvancedGPOConfiguration(2, ImpinjGPOMode.ReaderInventoryStatus)

            '============================================================================================================
            Dim SetCfg As New SET_READER_CONFIG(0, False)
            SetCfg.SubParameters.Add(RESpec)
            SetCfg.SubParameters.Add(AntConfig)
            SetCfg.SubParameters.Add(GPI_3)
            SetCfg.SubParameters.Add(GPI_4)
            SetCfg.SubParameters.Add(GPO_1)
            SetCfg.SubParameters.Add(GPO_2)

            Dim ResponseMsg As Message = Nothing
            Dim ErrorMsg As ERROR_MESSAGE = Nothing
            mLLRPComm.SendMessage(SetCfg, ResponseMsg, ErrorMsg)

            Dim IsOK As Boolean = False
            ' A response of another type makes the DirectCast throw. The exception passes through
            ' InitDevice to the catch in ThreadMain, which faults the controller.
            If (Not ResponseMsg Is Nothing) Then
                Dim SetCfgResp As SET_READER_CONFIG_RESPONSE = Nothing
                SetCfgResp = DirectCast(ResponseMsg, SET_READER_CONFIG_RESPONSE)
                If (Not SetCfgResp Is Nothing) Then

                    If (SetCfgResp.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                        IsOK = True
                    Else
                        AppLogger.LogMsg(LogLevel.Warning, "LLRPControl:SetReaderConfiguration() - Error {0}", SetCfgResp.LLRPStatus.ToString)
                    End If
                End If
            Else
                If (ErrorMsg Is Nothing) Then ErrorMsg = DirectCast(ResponseMsg, ERROR_MESSAGE)
                If (Not ErrorMsg Is Nothing) Then
                    AppLogger.LogMsg(LogLevel.Warning, "LLRPControl:SetReaderConfiguration() - Error {0}: {1}, Desc: {2}", CUShort(ErrorMsg.LLRPStatus.StatusCode), ErrorMsg.LLRPStatus.StatusCode.ToString, ErrorMsg.LLRPStatus.ErrorDescription)
                Else
                    AppLogger.LogMsg(LogLevel.Error, "LLRPControl:SetReaderConfiguration() - Failed")
                End If
            End If

            Return IsOK
        End Function

        ''' <summary>
        ''' Writes one GPO port through SET_READER_CONFIG. Because of the TryCast, a response of
        ''' another type returns False without logging.
        ''' </summary>
        Protected Function SetGPOWriteData(ByVal PortNum As UInt16, ByVal State As Boolean) As Boolean
            Dim GPOWriteData As New GPOWriteData(PortNum, State)
            Dim SetCfg As New SET_READER_CONFIG(0, False)
            SetCfg.SubParameters.Add(GPOWriteData)

            Dim Response As Message = Nothing
            Dim ErrorMsg As ERROR_MESSAGE = Nothing
            mLLRPComm.SendMessage(SetCfg, Response, ErrorMsg)

            Dim IsOK As Boolean = False
            If (Not Response Is Nothing) Then
                Dim SetCfgResp As SET_READER_CONFIG_RESPONSE = Nothing
                SetCfgResp = TryCast(Response, SET_READER_CONFIG_RESPONSE)
                If (Not SetCfgResp Is Nothing) Then
                    If (SetCfgResp.LLRPStatus.StatusCode = StatusCode.M_Success) Then
                        IsOK = True
                    Else
                        AppLogger.LogMsg(LogLevel.Warning, "LLRP_ClassControl-SetGPOWriteData - Error {0}", SetCfgResp.LLRPStatus.ToString)
                    End If
                End If
            Else
                If (Not ErrorMsg Is Nothing) Then
                    AppLogger.LogMsg(LogLevel.Warning, "LLRP_ClassControl-SetGPOWriteData - Error {0}: {1}, Desc: {2}", CUShort(ErrorMsg.LLRPStatus.StatusCode), ErrorMsg.LLRPStatus.StatusCode.ToString, ErrorMsg.LLRPStatus.ErrorDescription)
                Else
                    AppLogger.LogMsg(LogLevel.Error, "LLRP_ClassControl-SetGPOWriteData - Failed")
                End If
            End If

            Return IsOK

        End Function

        Protected Function DeleteAllSpecs() As Boolean
            DeleteAllSpecs = True
            ' Deletes every AccessSpec and ROSpec, since id 0 means all of them in LLRP. With no
            ' connection object it returns True without sending anything.
            If (Not mLLRPComm Is Nothing) Then

                DeleteAllSpecs = mLLRPComm.DeleteAccessSpec(0)
                DeleteAllSpecs = mLLRPComm.DeleteROSpec(0)
            End If
        End Function

        ''' <summary>
        ''' Runs on the LLRPComm thread, not the worker, and only hands the report over through the
        ''' tag queue. Empty reports are queued too but do not extend a muster. Any exception is
        ''' swallowed so it cannot reach LLRPComm.
        ''' </summary>
        Protected Sub mLLRPComm_OnROAccessReportReceived(ByVal sender As LLRPComm, ByVal ROAccessReport As RO_ACCESS_REPORT)
            Try
                If (Not ROAccessReport Is Nothing) Then
                    If (ROAccessReport.TagReportData.Count > 0) Then

                        If (mCurState = CtrlState.RunningMusterScan) Then
                            mMusteringStopWatch.Restart()
                        End If

                        AppLogger.LogMsg(LogLevel.Info, "LLRPControl:ROAccessReportReceived() - Event Observed, {0} tags reported. LLRPStart={1}", ROAccessReport.TagReportData.Count.ToString(), mLlrpStartedAt)
                    End If

                    mTagEventQueue.Enqueue(ROAccessReport.TagReportData, 250)

                End If
            Catch ex As Exception
                'ignore all errors
            End Try
        End Sub

        ' ==============================================================================
        ' The RFID Reader needs to provide LLRP notification of the events are done
        ' This allow the App SDK to then track presence and present notifications of 
        ' interest.
        '
        ' No additional work is done in this routine.
        ' ==============================================================================
        Protected Sub mLLRPComm_OnReaderEventNotification(ByVal sender As LLRPComm, ByVal ReaderEventNtfData As ReaderEventNotificationData)
            For Each p As Parameter In ReaderEventNtfData.SubParameters
                Dim msg As String = Nothing

                Select Case p.Type
                    Case ParameterType.ROSpecEvent
                        Dim ROSE As ROSpecEvent = DirectCast(p, ROSpecEvent)
                        msg = String.Format("ROSpecEvent - ID {0}, Type {1}, PreemptingID {2}", ROSE.ROSpecID, ROSE.EventType, ROSE.PreemptingROSpecID)
                        If (ROSE.ROSpecID = mROSpec.ROSpecID AndAlso ROSE.EventType = ROSpecEventType.EndOfROSpec) Then
                        End If
                    Case ParameterType.AntennaEvent
                        Dim ANTE As AntennaEvent = DirectCast(p, AntennaEvent)
                        msg = String.Format("AntennaEvent - ID {0}, type {1}", ANTE.AntennaID, ANTE.EventType)

                    Case ParameterType.ConnectionAttemptEvent
                        Dim CNTA As ConnectionAttemptEvent = DirectCast(p, ConnectionAttemptEvent)
                        msg = String.Format("ConnectionAttemptEvent - Status {0}", CNTA.Status)

                    Case ParameterType.ConnectionCloseEvent
                        Dim CNTC As ConnectionCloseEvent = DirectCast(p, ConnectionCloseEvent)
                        msg = String.Format("ConnectionStatus - Event ???")

                    Case ParameterType.AISpecEvent

                    Case Else
                        msg = p.ToString()
                End Select
            Next

        End Sub


        Protected Sub mLLRPComm_OnKeepAlive(ByVal sender As LLRPComm)
        End Sub


        ''' <summary>
        ''' Turns the requested dBm values into values present in the reader's tables with the
        ''' FindClosest methods, then into their indexes. GetTxPowerIndex and GetRxSensitivityIndex
        ''' are therefore given table values. All antennas share the same inventory command object.
        ''' </summary>
        Protected Function BuildAntennaConfiguration(ByVal AntennaId As UInt16, ByVal TxPower_dBm As Double, ByVal RxSensitivity_dBm As Integer, ByVal C1G2IC As C1G2InventoryCommand) As AntennaConfiguration
            'AntennaConfiguration Section
            TxPower_dBm = mTxPowerList.FindClosestTxPower(TxPower_dBm)
            RxSensitivity_dBm = mRxSensitivityList.FindClosestRxSensitivity(RxSensitivity_dBm)

            Dim AntConfig As New AntennaConfiguration(AntennaId)
            AntConfig.RFReceiver.Add(New RFReceiver(mRxSensitivityList.GetRxSensitivityIndex(RxSensitivity_dBm)))
            AntConfig.RFTransmitter.Add(New RFTransmitter(1, 0, mTxPowerList.GetTxPowerIndex(TxPower_dBm)))
            AntConfig.AirProtocolInventoryCommandSettings.Add(C1G2IC)

            Return AntConfig

        End Function

        ''' <summary>
        ''' Builds an inventory ROSpec from Config and the enabled entries of mAntennaConfig. It
        ''' starts as soon as it is enabled and has no stop trigger, so it runs until it is disabled
        ''' or deleted. It asks for a report after every tag.
        ''' </summary>
        Protected Function BuildROSpec(ByVal Config As RFIDMode) As ROSpec
            'Build a inventory command depending on the reader configuration.

            'Build the ROSpec.
            Dim BSTrigger As New ROBoundarySpec()
            BSTrigger.ROSpecStartTrigger = New ROSpecStartTrigger(ROSpecStartTriggerType.Immediate) 'App call -> LLRPComm.SendToReader
            BSTrigger.ROSpecStopTrigger = New ROSpecStopTrigger(ROSpecStopTriggerType.None, 0) 'LLRPComm.SendToReader -> Hardware Tag Drop -> LLRPComm.ReadFromReader

            Dim StopTrigger As UInt32 = 0
            If mCurState = CtrlState.WritingTag Then
                StopTrigger = StopTrigger
            End If

            Dim AISStopTrigger As New AISpecStopTrigger(AISpecStopTriggerType.None, StopTrigger)
            Dim C1G2inventoryCmd As New C1G2InventoryCommand(False)
            ' ReaderMode is sent as its numeric value, so the values in RFIDModeIdentifier must
            ' match the reader's mode indexes; AutoSet, for example, is sent as 1000.
            C1G2inventoryCmd.SubParameters.Add(New C1G2RFControl(CUShort(Config.ReaderMode), 0))
            ' The session enum is cast straight to its number, 0 to 3.
            C1G2inventoryCmd.SubParameters.Add(New C1G2SingulationControl(CByte(Config.Session), 100, 0))
            Select Case (Config.SearchMode)
                Case RFIDMode.RFIDSearchMode.Dual_Target
                    C1G2inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.DualTarget))

                Case RFIDMode.RFIDSearchMode.Reader_Selected
                    C1G2inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.ReaderSelected))


                Case RFIDMode.RFIDSearchMode.Single_Target
                    C1G2inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.SingleTarget))

                Case RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
                    C1G2inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.SingleTargetWithSuppression))

                ' Any search mode without its own Case falls back to reader-selected.
                Case Else
                    C1G2inventoryCmd.SubParameters.Add(New ImpinjInventorySearchMode(ImpinjInventorySearchType.ReaderSelected))

            End Select

            Dim AISpe As New AISpec()
            Dim invParmSpe As New InventoryParameterSpec(1, AirProtocols.EPCGlobalClass1Gen2)
            ' Only enabled antennas are added, each with its own power and sensitivity. Hashtable
            ' order is not defined, so the order of antenna ids in the AISpec can vary between
            ' builds.
            For Each AC As AntennaControl In mAntennaConfig.Values
                If (AC.Enabled) Then
                    AISpe.AntennaIDs.Add(AC.AntId)

                    invParmSpe.SubParameters.Add(BuildAntennaConfiguration(AC.AntId, AC.TxPower_dBm, AC.RxSensitivity_dBm, C1G2inventoryCmd))
                End If
            Next

            AISpe.SubParameters.Add(AISStopTrigger)
            AISpe.SubParameters.Add(invParmSpe)


            Dim tagReportContSel As New TagReportContentSelector()
            ' Reports carry the AccessSpec id, antenna id and peak RSSI, which are the values
            ' HandleTagReport reads besides the EPC and TID.
            tagReportContSel.EnableAccessSpecID = True
            tagReportContSel.EnableAntennaID = True
            tagReportContSel.EnableChannelIndex = False
            tagReportContSel.EnableFirstSeenTimestamp = False
            tagReportContSel.EnableInventoryParameterSpecID = False
            tagReportContSel.EnableLastSeenTimestamp = False
            tagReportContSel.EnablePeakRSSI = True
            tagReportContSel.EnableROSpecID = False
            tagReportContSel.EnableSpecIndex = False
            tagReportContSel.EnableTagSeenCount = False
            Dim epcdMemorySel As New C1G2EPCMemorySelector(False, True)

            tagReportContSel.SubParameters.Add(epcdMemorySel)

            Dim IMPINJTagReportContentSelector As New ImpinjTagReportContentSelector()
            ' The serialized TID is requested because HandleTagReport uses its string form as the
            ' inventory filter key.
            IMPINJTagReportContentSelector.SubParameters.Add(New ImpinjEnableSerializedTID(ImpinjSerializedTIDMode.Enabled))

            ' A report trigger of N = 1 makes the reader report after every tag.
            Dim ROReportSpe As New ROReportSpec(ROReportTriggerType.UponNTagReportDataOrEndOfROSpec, 1)
            ROReportSpe.SubParameters.Add(tagReportContSel)

            ROReportSpe.SubParameters.Add(IMPINJTagReportContentSelector)

            ' Added in the Disabled state, so the separate EnableROSpec call is what starts it
            ' through the immediate start trigger.
            Dim ROSpe As New ROSpec(ROSPEC_ID, 0, ROSpecState.Disabled) 'Disabled caused ENABLE ROSPEC to make the device enable the ROSpecID.
            ROSpe.SubParameters.Add(BSTrigger)
            ROSpe.SubParameters.Add(AISpe)
            ROSpe.SubParameters.Add(ROReportSpe)

            Return ROSpe
        End Function

        ''' <summary>
        ''' Runs on the worker for one queued report. Each entry is decoded into antenna, RSSI, PC
        ''' bits, EPC words, serialized TID and any write result, then handled according to
        ''' mCurState. Running states build TagActivity items for TagsObserved, WritingTag feeds the
        ''' two write phases, and other states drop the entry.
        ''' </summary>
        Protected Sub HandleTagReport(ByVal TRDList As List(Of TagReportData))

            If (TRDList Is Nothing) Then
                AppLogger.LogMsg(LogLevel.Error, "LLRPControl:HandleTagReport() - Invalid reference")
                Return
            End If

            Try
                If mCurState = CtrlState.RunningQuickScan Then
                    ' Counted per entry before filtering, so repeated tags still push the quick
                    ' scan into a muster.
                    mQuickScan_TagCount += TRDList.Count
                End If

                Dim AntennaId As UInt16
                Dim PCValue As UInt16
                Dim EPCTag() As UInt16
                Dim SerializedTID As ArrayList
                Dim TID As List(Of UInt16)
                Dim RSSI As SByte

                Dim WriteTagResult As C1G2WriteOpSpecResult

                Dim ra As New ArrayList

                'Process the reported tags into the TagData format.
                For Each TRD As TagReportData In TRDList
                    ' Reset for each entry so that a value from the previous entry cannot carry
                    ' over.
                    AntennaId = 0
                    PCValue = 0
                    EPCTag = Nothing
                    SerializedTID = Nothing
                    RSSI = 0
                    WriteTagResult = Nothing

                    For Each Prm As Parameter In TRD.SubParameters
                        Select Case Prm.Type
                            Case ParameterType.AntennaID
                                AntennaId = DirectCast(Prm, NorthernApex.RFID.EPCglobal.LLRP.AntennaID).AntennaID
                            Case ParameterType.PeakRSSI
                                RSSI = DirectCast(Prm, PeakRSSI).PeakRSSI
                            Case ParameterType.C1G2PC
                                PCValue = DirectCast(Prm, C1G2PC).PCBits
                            Case ParameterType.EPC96
                                EPCTag = DirectCast(Prm, EPC96).EPCAsWords
                            Case ParameterType.EPCData
                                EPCTag = DirectCast(Prm, EPCData).EPCAsWords
                            Case ParameterType.CustomParameter
                                Dim CustomParamSubType As UInteger = (DirectCast(Prm, CustomParameter).ParameterSubtype)

                                Select Case (CustomParamSubType)
                                    Case ParameterType.ImpinjSerializedTID
                                        TID = DirectCast(Prm, ImpinjSerializedTID).TID
                                        If (TID.Count > 0) Then
                                            SerializedTID = New ArrayList
                                            For Each wd As UInt16 In TID
                                                SerializedTID.Add(wd)
                                            Next
                                        End If

                                End Select

                            Case ParameterType.C1G2WriteOpSpecResult
                                ' TryCast gives Nothing for a parameter of another class, which
                                ' then counts as no write result.
                                WriteTagResult = TryCast(Prm, C1G2WriteOpSpecResult)

                            Case ParameterType.AccessSpecID
                                Dim accessSpecIDParm As AccessSpecID
                                accessSpecIDParm = TryCast(Prm, AccessSpecID)
                                If (Not accessSpecIDParm Is Nothing) Then
                                    Dim tmp As UInteger = accessSpecIDParm.AccessSpecID
                                End If


                        End Select
                    Next


                    ' ===========================================================
                    ' Lets not assume this value was validated.  Make a copy.
                    Dim EPC As EPCEncoding = Nothing
                    If Not EPCTag Is Nothing Then
                        ' Without an EPC parameter, EPC stays Nothing, and TagActivity then holds
                        ' Nothing as its tag.
                        EPC = EPCEncodingFactory.Create(PCValue, EPCTag)

                    End If

                    Select Case mCurState
                        Case CtrlState.Idle
                            ' Return leaves the whole method, so the rest of the report is dropped
                            ' and TRDList is not cleared.
                            Return

                        Case CtrlState.Running, CtrlState.RunningQuickScan, CtrlState.RunningMusterScan

                            Dim TagAct As New TagActivity(DirectCast(EPC, EPCMemory), AntennaId, RSSI, SerializedTID)
                            If Not mInventorySeenList Is Nothing Then
                                ' With filtering on, only tags whose TID string is new are
                                ' reported, and that string is remembered. With FilterNoClear, the
                                ' same tag seen in three reports is raised once. With filtering
                                ' off, every entry is reported.
                                If Not mInventorySeenList.Contains(TagAct.SerializedTIDString()) Then
                                    mInventorySeenList.Add(TagAct.SerializedTIDString())
                                    ra.Add(TagAct)
                                End If
                            Else
                                ra.Add(TagAct)
                            End If

                        Case CtrlState.WritingTag
                            ' An entry without a write result belongs to the read phase and is
                            ' collected. An entry with a result is the outcome of the AccessSpec
                            ' and is handled at once.
                            If (WriteTagResult Is Nothing) Then
                                ra.Add(EPCEncodingFactory.Create(EPC))
                            Else
                                HandleWriteTagResponse(EPCEncodingFactory.Create(EPC), WriteTagResult)
                            End If


                         'intentionally left out the case Faulted:
                        Case Else

                    End Select

                Next


                Select Case mCurState
                    Case CtrlState.Running, CtrlState.RunningQuickScan, CtrlState.RunningMusterScan
                        If ra.Count > 0 Then
                            ' Local time without padding, for example 9:5:3:7 for 09:05:03.007.
                            Dim tmp As String = Now.Hour.ToString & ":" & Now.Minute.ToString & ":" & Now.Second.ToString & ":" & Now.Millisecond.ToString
                            AppLogger.LogMsg(LogLevel.Info, "LLRPControlHandleTagReport - {0} TAGS processed HOST SEND requests, LLRP Date/Time = {1}", ra.Count.ToString, tmp)
                            HandleProductTags(ra)
                        End If
                    Case CtrlState.WritingTag
                        ' Only a report in which no entry carried a write result is the first phase.
                        If (ra.Count = TRDList.Count) Then HandleWriteTagRead(ra)
                End Select

                'Clear the Tag Data...
                TRDList.Clear()
            Catch ex As Exception
                AppLogger.LogMsg(LogLevel.Warning, "LLRPControl:HandleTagReport() - {0}", ex)
            End Try
        End Sub

        Protected Sub HandleProductTags(ByVal TagList As ArrayList)
            ' The list holds TagActivity items and is raised on the worker thread.
            RaiseEvent TagsObserved(Me, TagList)
        End Sub

        ''' <summary>
        ''' Replaces the ROSpec with one built from the current settings. It is enabled only while a
        ''' read is in effect; otherwise it stays added but disabled until the next enable read.
        ''' </summary>
        Protected Function HandleChangeAntennaSettings() As Boolean
            Dim IsOK As Boolean = False
            If (DeleteAllSpecs()) Then
                mROSpec = BuildROSpec(mConfig)

                IsOK = mLLRPComm.AddROSpec(mROSpec)
                If (mDisableReadComplete) Then
                    If (IsOK) Then IsOK = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
                End If

            Else
                ChangeState(CtrlState.Faulted)
            End If
            Return IsOK
        End Function

        ''' <summary>
        ''' Deletes all specs and sends a freshly built ROSpec, so changed settings are picked up on
        ''' every enable. The immediate start trigger makes EnableROSpec start the inventory.
        ''' </summary>
        Protected Function HandleEnableRead() As Boolean
            Dim IsOK As Boolean = False
            If (DeleteAllSpecs()) Then
                mROSpec = BuildROSpec(mConfig)

                IsOK = mLLRPComm.AddROSpec(mROSpec)
                If (IsOK) Then IsOK = mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            End If
            Return IsOK
        End Function

        Protected Function HandleDisableRead() As Boolean
            ' The idle timer is armed first, whether or not the disable and delete succeed.
            mProcessIdleOutTimer.Change(mIdle_Interval_MS, System.Threading.Timeout.Infinite)
            If (Not mROSpec Is Nothing) Then mLLRPComm.DisableROSpec(mROSpec.ROSpecID)
            Return DeleteAllSpecs()
        End Function

        ''' <summary>
        ''' Builds a disabled AccessSpec bound to ROSpecId that runs its command once. The command
        ''' writes TagDataToWrite into the EPC bank of the tag whose data matches TagToEncode, and a
        ''' report is sent when the spec completes.
        ''' </summary>
        Protected Function BuildTagWriteAccessSpec(ByVal TagToEncode As EPCEncoding, ByVal TagDataToWrite As EPCEncoding, ByVal AccessSpecId As UInt32, ByVal AntennaId As UInt16, ByVal ROSpecId As UInt32) As AccessSpec
            '=========================================================================================================================================================================
            '   AccessSpecId - The ID number of the AccessSpec. Because it is part of the Access Report, the application should set it to a unique value to be able to recognize
            '                  it too.
            '   AntennaId - The ID number of the Antenna where the tag write operation will take place.
            '   ROSpecId - The ID number of the RO spec that this access spec will keep and execute the Access Commands within the ROSpec's AISpecs. The ROSpec with that
            '              particular ID must be enabled for the Access Spec to be executed.
            '=========================================================================================================================================================================
            '   AccessSpec Start Trigger - every ROSpecId containing an ImmediateStartTrigger is active. <as soon as the ROSpec is enabled, it is running>

            '=========================================================================================================================================================================
            'AccessSpec StopTrigger - Execute ImmediateStopTrigger (0) or until O_Operation execution count.

            Dim AccessSpecStopTrigger As New AccessSpecStopTrigger(AccessSpecStopTriggerType.Execution_Count, 1)


            '=========================================================================================================================================================================
            ' 'C1G2TargetTag' is a parameter of the AccessCommand parameter type and it is the one within which the application will specify which tag to write a value onto.
            Dim TagSpec As New C1G2TagSpec()
            ' The match covers 112 bits starting at bit 16 of the EPC bank. The mask array has 14
            ' bytes, the same 112 bits.
            TagSpec.SubParameters.Add(New C1G2TargetTag(C1G2MemoryBank.EPC, True, 16, 112, _
                                                   New Byte() {&HFF, &HFF, &HFF, &HFF, _
                                                               &HFF, &HFF, &HFF, &HFF, _
                                                               &HFF, &HFF, &HFF, &HFF, _
                                                               &HFF, &HFF}, 112, DirectCast(TagToEncode, EPCMemory).GetFullDataAsBytes()))
            Dim AccessCommand As New AccessCommand()
            AccessCommand.SubParameters.Add(TagSpec)


            '=========================================================================================================================================================================
            'AccessSpec - Start Trigger is triggered immediatly after AccessSpec Enabled. Stop trigger waits for the execution count = 1. Start trigger restarts counter the count.
            Dim WordList As New List(Of System.UInt16)(DirectCast(TagDataToWrite, EPCMemory).GetFullData)
            ' WordList holds the full data of TagDataToWrite. HandleWriteTagResponse expects seven
            ' words for a plain write, so data of another length is reported as failed.
            AccessCommand.SubParameters.Add(New C1G2Write(3, 0, C1G2MemoryBank.EPC, 1, WordList))


            '=========================================================================================================================================================================
            'AccessSpec - Access Report Spec is triggered inmeadiately after the StopTrigger is executed.
            Dim AccessReportSpec As New AccessReportSpec(AccessReportTriggerType.WhenAccessSpecIsComplete)


            '=========================================================================================================================================================================
            'AccessSpec - All three parameters are stored as sub-parameters into the AccessSpec.
            Dim AccessSpecification As New AccessSpec(AccessSpecId, AntennaId, AirProtocols.EPCGlobalClass1Gen2, AccessSpecState.Disabled, ROSpecId)
            AccessSpecification.SubParameters.Add(AccessSpecStopTrigger)
            AccessSpecification.SubParameters.Add(AccessCommand)
            AccessSpecification.SubParameters.Add(AccessReportSpec)

            Return AccessSpecification

        End Function

        ''' <summary>
        ''' Second write phase, called with the tags from a report that had no write results.
        ''' Exactly one tag is required; zero or several queue TagWriteFailed, which queues
        ''' WriteTagStop and ends the write. With one tag, the read ROSpec is replaced by a new one
        ''' plus an AccessSpec that writes to that tag.
        ''' </summary>
        Protected Sub HandleWriteTagRead(ByVal TagList As ArrayList)

            If TagList.Count = 0 Then
                'tried, but failed to detect tag.
                mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "No tag found"))
                Return
            End If

            If TagList.Count > 1 Then
                'detected too many tags to do a save write.
                mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, "Multiple tags detected, can not write to multiple tags with this function."))
                Return
            End If

            'Now delete all current ROSpecs before writing to the tag.
            mLLRPComm.DeleteROSpec(0)

            Dim CP As EPCEncoding = DirectCast(TagList.Item(0), EPCEncoding)

            mROSpec = BuildROSpec(mConfig)

            ' The found tag is the match target, and the requested data is what gets written, on
            ' the antenna named in the request.
            mAccessSpec = BuildTagWriteAccessSpec(CP, mWriteTagReq.TagData, 42, mWriteTagReq.AntennaId, mROSpec.ROSpecID)

            'Activate the ROSpec that has the AccessSpec.
            mLLRPComm.AddROSpec(mROSpec)

            'Set the AccessSpec into action.
            mLLRPComm.AddAccessSpec(mAccessSpec)

            'Set AccessSpec into the Access report. The add, enable and start occur in the LLRPComm sub routine.
            mLLRPComm.EnableAccessSpec(mAccessSpec.AccessSpecID)

            'Enable the ROSpec and start it.
            mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            ' The ROSpec is added before the AccessSpec that names its id, and the AccessSpec is
            ' enabled before the ROSpec starts, so the write is ready when inventory resumes.
            mLLRPComm.StartROSpec(mROSpec.ROSpecID)

        End Sub


        ''' <summary>
        ''' Turns the AccessSpec result into a TagWritten or TagWriteFailed command. Success also
        ''' requires the written word count to match: seven for a plain write, three for a rewrite.
        ''' For example, a plain write reporting 6 words queues "Failed to write all words. Wrote 6
        ''' words."
        ''' </summary>
        Protected Sub HandleWriteTagResponse(ByVal EPCTag As EPCEncoding, ByVal WriteResult As C1G2WriteOpSpecResult)

            If (WriteResult.Result = C1G2WriteResultType.Success) Then
                'Calculate the size of the data to validate the size written.

                Dim ExpectedWordCount As UInt16 = 3
                Dim UserData As EPCEncoding = Nothing
                If (mWriteTagReq.ReWrite) Then
                    ExpectedWordCount = 3
                    ' For a rewrite, the reported data combines words taken from the requested
                    ' data and from the tag's current EPC with ArrayEx.GetSubset, under the tag's
                    ' own PC bits.
                    UserData = EPCEncodingFactory.Create(DirectCast(EPCTag, EPCMemory).ProtocolControl, ArrayEx.Concat(ArrayEx.GetSubset(CType(mWriteTagReq.TagData, EPCMemory).GetEPCData(), 0, 3), ArrayEx.GetSubset(CType(EPCTag, EPCMemory).GetEPCData(), 3, 3)))
                Else
                    ExpectedWordCount = 7
                    UserData = mWriteTagReq.TagData
                End If

                If WriteResult.NumWordsWritten = ExpectedWordCount Then
                    mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWritten, UserData))
                Else
                    AppLogger.LogMsg(LogLevel.Error, "LLRPControl:WriteTag Response Received, but failed to write all words. Write {0} words. Error - {1}", WriteResult.NumWordsWritten, WriteResult.Result.ToString())
                    mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, String.Format("Failed to write all words. Wrote {0} words.", WriteResult.NumWordsWritten)))
                End If

            Else
                AppLogger.LogMsg(LogLevel.Info, "LLRPControl:WriteTag Response Received, but failed. ErrCode - {0}", WriteResult.Result.ToString())
                mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.TagWriteFailed, WriteResult.Result.ToString()))
            End If
        End Sub

        ''' <summary>
        ''' First write phase, run with the state already WritingTag. It removes all ROSpecs, keeps
        ''' a copy of the request, and starts an inventory whose reports reach HandleWriteTagRead
        ''' through HandleTagReport. A Nothing request returns False after the delete.
        ''' </summary>
        Protected Function HandleWriteTagRequest(ByVal WTR As WriteTagRequest) As Boolean

            'ON RO Spec,
            '------------

            '"Access Reports are transmitted to the Client when the ROReportTriggerType
            'is set to the value 'Upon_N_Tag_Report_Data' or 'Upon_End_Of_ROSpec'".

            '"CurrentState is set to 'Enabled' when the RO Spec is enabled. "


            '"RO Spec is enabled by the Client by explicitly enabling it using the ENABLE_ROSPEC (Section 10.1.6)
            'message. Or, RO Spec can be enabled automatically by the Reader if there is no immediate start trigger
            'specified".


            '"Reader transmits ROAccessReport messages back to the client periodically. The periodicty of these reports is
            'governed by the value of the ReportTrigger TLV field and the contents of the report is governed by the content
            'selectors TLV fields available as parameters of the ROSpec".


            '"Start of the ROSpec could be triggered by an explicit Start ROSpec command. A successful execution of a 'Start
            'ROSpec' command is answered by an START_ROSPEC_RESPONSE LLRPMessage. "

            '-------------------------------------------------------------------------------------------------------------------------------------

            'ON Access Spec,
            '------------

            '"An Access Spec is enabled by the Client by explicitly enabling it using the ENABLE_ACCESSSPEC(Section 12.4.6) message. Or,
            'it can be enabled automatically by the Reader when the access spec start trigger condition is met."

            '"When the access spec is enabled, it is active. This means that pending commands in the Access spec are ready for
            'execution."

            '"The ENABLE_ACCESSSPEC message is always successfully processed unless it refers to a non-existent Access Spec.
            'As soon as Access Spec is enabled, if Null start trigger is specified in the access spec, then the commands
            'contained in the spec are ready for execution."



            'delete any old ROSpecs

            mLLRPComm.DeleteROSpec(0)

            If (WTR Is Nothing) Then Return False
            mWriteTagReq = New WriteTagRequest(WTR)

            mROSpec = BuildROSpec(mConfig)

            'Activate the ROSpec that has the AccessSpec.
            mLLRPComm.AddROSpec(mROSpec)
            mLLRPComm.EnableROSpec(mROSpec.ROSpecID)
            ' The result of the start request is what this function returns.
            Return mLLRPComm.StartROSpec(mROSpec.ROSpecID)


        End Function

        ''' <summary>
        ''' Queues WriteTagStop, which takes the same path as DisableRead and returns the controller
        ''' to Idle.
        ''' </summary>
        Public Sub StopWriteTag()
            mCommandQueue.Enqueue(New CtrlEvent(CtrlEventId.WriteTagStop))
        End Sub


#End Region


#Region "   Internial Classes"

        ''' <summary>
        ''' Queued command made of an id plus optional data. Data is an InventoryFilterType for read
        ''' commands, a WriteTagRequest for WriteTagStart, an EPCEncoding for TagWritten and a
        ''' String for TagWriteFailed.
        ''' </summary>
        Public Class CtrlEvent
            Public EventId As CtrlEventId
            Public Data As Object

            Public Sub New(ByVal EventId As CtrlEventId)
                Me.New(EventId, Nothing)
            End Sub

            Public Sub New(ByVal EventId As CtrlEventId, ByVal Data As Object)
                Me.EventId = EventId
                Me.Data = Data
            End Sub

            ''' <summary>
            ''' For example, TagWriteFailed with the data "No tag found" gives "TagWriteFailed: No
            ''' tag found".
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim Str As String = EventId.ToString()
                If (Not Data Is Nothing) Then
                    Str = Str & ": " & Data.ToString()
                End If
                Return Str
            End Function
        End Class

        ''' <summary>
        ''' Inventory settings that BuildROSpec reads for every ROSpec it builds.
        ''' </summary>
        Public Class RFIDMode
            Public ReaderMode As RFIDModeIdentifier
            Public SearchMode As RFIDSearchMode
            Public Session As RFIDSession

            Public Sub New()
                ReaderMode = RFIDModeIdentifier.AutoSet
                SearchMode = RFIDSearchMode.Single_Target
                Session = RFIDSession.Session0
            End Sub

            Public Sub New(ByVal ReaderMode As RFIDModeIdentifier, ByVal SearchMode As RFIDSearchMode, ByVal Session As RFIDSession, ByVal ROSpec_TriggerDuration As UInt32)
                Me.ReaderMode = ReaderMode
                Me.SearchMode = SearchMode
                Me.Session = Session
            End Sub

            ''' <summary>
            ''' Copy constructor used by GetRFIDConfig to hand out a separate object.
            ''' </summary>
            Public Sub New(ByVal NewValue As RFIDMode)
                ReaderMode = NewValue.ReaderMode
                SearchMode = NewValue.SearchMode
                Session = NewValue.Session
            End Sub

            Public Overrides Function ToString() As String
                Return ReaderMode.ToString() & ", " & SearchMode.ToString() & ", " & Session.ToString()
            End Function

            ''' <summary>
            ''' BuildROSpec sends these values to the reader as numbers, so changing one changes the
            ''' mode the reader is asked for.
            ''' </summary>
            Public Enum RFIDModeIdentifier
                MaxThroughput = 0
                HybridMode = 1
                DenseReader_M4 = 2
                DenseReader_M8 = 3
                MaxMiller = 4
                AutoSet = 1000
                AutoSet_Static = 1002
                AutoSet_Static_Fast = 1003
                AutoSet_Static_DRM = 1004
            End Enum

            ''' <summary>
            ''' Mapped by a Select in BuildROSpec, not by value; a value without a Case is sent as
            ''' reader-selected.
            ''' </summary>
            Public Enum RFIDSearchMode
                Reader_Selected = 0
                Single_Target = 1
                Dual_Target = 2
                Single_Target_With_Suppression = 3
            End Enum

            ''' <summary>
            ''' Cast straight to the byte that is sent as the session.
            ''' </summary>
            Public Enum RFIDSession
                Session0 = 0
                Session1 = 1
                Session2 = 2
                Session3 = 3
            End Enum
        End Class

        Public Class AntennaStatus
            Public Active As Boolean
            Public TxPower_dBm As Double
            Public RxSensitivity_dBm As Integer

            Public Sub New(ByVal Active As Boolean, ByVal TxPower_dBm As Double, ByVal RxSens_dBm As Integer)
                Me.Active = Active
                Me.TxPower_dBm = TxPower_dBm
                RxSensitivity_dBm = RxSens_dBm
            End Sub
        End Class

        ''' <summary>
        ''' Entry type of mAntennaConfig. BuildROSpec reads only AntId, Enabled, TxPower_dBm and
        ''' RxSensitivity_dBm.
        ''' </summary>
        Public Class AntennaControl
            Public AntId As UShort
            Public RFIDAntenna As UShort
            Public Enabled As Boolean
            Public Active As Boolean
            Public TxPower_dBm As Double
            Public RxSensitivity_dBm As Integer
            Public TagQueue As BlockingQueue(Of TagActivity)
        End Class

        Partial Public Class TagActivity
            Public EPCTag As EPCEncoding
            Public Antenna As Integer
            Public RSSI As SByte
            Public SerializedTID As ArrayList
            Public UserMem As ArrayList

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte)
                Me.New(Tag, Ant, RSSI, Nothing, Nothing)
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As ArrayList)
                Me.New(Tag, Ant, RSSI, SerializedTID, Nothing)
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As ArrayList, ByVal UserMem As ArrayList)
                EPCTag = Tag
                Antenna = Ant
                Me.RSSI = RSSI
                Me.SerializedTID = SerializedTID
                Me.UserMem = UserMem
            End Sub

            Public Function SerializedTIDAsBytes() As Byte()
                Dim Writer As New ByteWriter()
                ' The list must be non-null and hold only UShort words, as HandleTagReport fills
                ' it; otherwise the call throws.
                Dim Words As UShort() = DirectCast(SerializedTID.ToArray(GetType(UShort)), UShort())
                Writer.Write(Words)
                Return Writer.Data
            End Function

            Public Function SerializedTIDString() As String
                If (SerializedTID Is Nothing OrElse SerializedTID.Count = 0) Then
                    Return Nothing
                Else
                    ' Words joined by spaces; this string is the inventory filter key. Returns
                    ' Nothing when there is no TID.
                    Return ArrayEx.AsString(DirectCast(SerializedTID.ToArray(GetType(UShort)), UShort()), " ", "")
                End If
            End Function

            ''' <summary>
            ''' Falls back to the type name when there is no EPC or when formatting throws.
            ''' </summary>
            Public Overrides Function ToString() As String
                Dim Str As String = ""
                Try
                    If (Not EPCTag Is Nothing) Then
                        Str = "EPC=" & EPCTag.ToString() & ", Antenna=" & Antenna.ToString() & ", RSSI=" & RSSI.ToString() & "; "
                        If (Not SerializedTID Is Nothing) Then
                            Str = Str & "TID=" & SerializedTIDString() & "; "
                        End If
                        If (Not UserMem Is Nothing) Then
                            Dim UserMemStr As String = ArrayEx.AsString(DirectCast(UserMem.ToArray(GetType(UShort)), UShort()), " ", "")
                            Str = Str & "UserMem=" & UserMemStr & "; "
                        End If
                    End If
                Catch ex As Exception
                    Str = Nothing
                End Try
                If String.IsNullOrEmpty(Str) Then
                    Return MyBase.ToString()
                End If
                Return Str
            End Function
        End Class

        Public Class ReaderCapabilities
            Public MaxSupportedAntennas As Integer
            Public DeviceManufacturer As UInteger
            Public ModelName As UInteger
            Public FirmwareVersion As String
            Public DetailedVersion As ImpinjDetailedVersion
        End Class

        Partial Public Class TagData
            Public EPCTag As EPCEncoding
            Public Antenna As Integer
            Public RSSI As SByte
            Public SerializedTID As ArrayList
            Public UserMemoryWordCount As Integer
            Public UserMemory As ArrayList

            Public Sub New()
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte)
                Me.New(Tag, Ant, RSSI, Nothing, Nothing)
            End Sub

            ''' <summary>
            ''' DirectCast requires Tag to be an EPCMemory at run time; otherwise the constructor
            ''' throws.
            ''' </summary>
            Public Sub New(ByVal Tag As EPCEncoding, ByVal Ant As Integer, ByVal RSSI As SByte)
                Me.New(DirectCast(Tag, EPCMemory), Ant, RSSI, Nothing, Nothing)
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As ArrayList)
                Me.New(Tag, Ant, RSSI, SerializedTID, Nothing)
            End Sub

            Public Sub New(ByVal Tag As EPCMemory, ByVal Ant As Integer, ByVal RSSI As SByte, ByVal SerializedTID As ArrayList, ByVal UserMem As ArrayList)
                EPCTag = Tag
                Antenna = Ant
                Me.RSSI = RSSI
                Me.SerializedTID = SerializedTID
                UserMemory = UserMem
            End Sub

            Public ReadOnly Property SerializedTIDString() As String
                Get
                    If (SerializedTID Is Nothing OrElse SerializedTID.Count = 0) Then
                        Return Nothing
                    Else
                        Return ArrayEx.AsString(DirectCast(SerializedTID.ToArray(GetType(UShort)), UShort()), " ", "")
                    End If
                End Get
            End Property

            Public ReadOnly Property UserMemoryHexString() As String
                Get
                    If (UserMemory Is Nothing OrElse UserMemory.Count = 0) Then
                        Return Nothing
                    Else
                        Return ArrayEx.AsString(DirectCast(UserMemory.ToArray(GetType(UShort)), UShort()), " ", "")
                    End If
                End Get
            End Property
        End Class

        Public Class InventoryRequest
            Public TagTimeout_ms As Integer

            Public Sub New(ByVal TagTimeout_ms As Integer)
                Me.TagTimeout_ms = TagTimeout_ms
            End Sub
        End Class

        ''' <summary>
        ''' Completion is a manual-reset event. After SetComplete, IsComplete stays True and every
        ''' wait returns at once.
        ''' </summary>
        Public Class ReadTagRequest
            Public AntennaId As Integer
            Public TagDataList As ArrayList
            Public DurationTime_ms As UInt32
            Protected mReadCompleteEvent As ManualResetEvent

            Public Sub New(ByVal DurationTime_ms As UInt32)
                Me.DurationTime_ms = DurationTime_ms
                TagDataList = New ArrayList
                mReadCompleteEvent = New ManualResetEvent(False)
            End Sub

            Public ReadOnly Property IsComplete() As Boolean
                Get
                    ' A zero timeout makes this a non-blocking check.
                    Return mReadCompleteEvent.WaitOne(0, False)
                End Get
            End Property

            Public ReadOnly Property WaitHandle() As System.Threading.WaitHandle
                Get
                    Return mReadCompleteEvent
                End Get
            End Property

            Public Function WaitForComplete(ByVal Timeout_ms As Integer) As Boolean
                Return mReadCompleteEvent.WaitOne(Timeout_ms, False)
            End Function

            Public Sub SetComplete()
                mReadCompleteEvent.Set()
            End Sub
        End Class

        ''' <summary>
        ''' Protected, so outside code starts writes through StartWriteTag. ReWrite selects the
        ''' three-word check and combined result in HandleWriteTagResponse; without it, seven words
        ''' are expected.
        ''' </summary>
        Protected Class WriteTagRequest
            Public AntennaId As UShort
            Public ReWrite As Boolean
            Public TagData As EPCEncoding
            Public Timeout_ms As UInt32

            Public Sub New(ByVal AntennaId As UShort, ByVal TagData As EPCEncoding, ByVal ReWrite As Boolean, ByVal Timeout_ms As UInt32)
                Me.AntennaId = AntennaId
                Me.TagData = EPCEncodingFactory.Create(TagData)
                Me.ReWrite = ReWrite
                Me.Timeout_ms = Timeout_ms
            End Sub

            Public Sub New(ByVal NewValue As WriteTagRequest)
                AntennaId = NewValue.AntennaId
                TagData = EPCEncodingFactory.Create(NewValue.TagData)
                ReWrite = NewValue.ReWrite
                Timeout_ms = NewValue.Timeout_ms
            End Sub
        End Class

        Public Delegate Sub ConnectionStatusChangedDelegate(ByVal IsConnected As Boolean)

        Public Enum CtrlEventId
            ChangeConfigSettings = 0
            EnableRead = 1
            QuickRead = 2
            MusterRead = 3
            IdleTimeExpired = 4
            DisableRead = 5
            ROSpecStopped = 6
            WriteTagStart = 7
            WriteTagStop = 8
            ReWriteTagStart = 9
            ReWriteTagStop = 10
            TagWritten = 11
            TagWriteFailed = 12
            ReaderFault = 13
            GetReaderStatus = 14
        End Enum

        Public Enum CtrlState
            Initializing = 0
            Idle = 1
            Running = 2
            RunningQuickScan = 3
            RunningMusterScan = 4
            WritingTag = 5
            Stopped = 6
            Faulted = 7
        End Enum

        Public Enum InventoryFilterType
            None = 0
            ClearFilter = 1
            FilterNoClear = 2
        End Enum

        Public Delegate Sub StatusChangeDelegate(ByVal sender As LLRPControl_New, ByVal Status As CtrlState)
        ''' <summary>
        ''' The ArrayList holds TagActivity items built by HandleTagReport.
        ''' </summary>
        Public Delegate Sub TagObservedDelegate(ByVal sender As Object, ByVal TagActivity As ArrayList)
        Public Delegate Sub WriteDataResponseDelegate(ByVal sender As LLRPControl_New, ByVal Status As Boolean, ByVal DataWritten As NorthernApex.RFID.EPCglobal.TDS.EPCEncoding, ByVal FailedMsg As String)

#End Region

        ''' <summary>
        ''' Only sets the address; the connection itself is made later by ThreadMain.
        ''' </summary>
        Public Sub New(ByVal IPAddress As String)
            Me.New()
            mIPAddress = IPAddress
        End Sub

        ''' <summary>
        ''' Creates the queues, tables and default settings. Both timers are created disarmed, with
        ''' due time and period Infinite.
        ''' </summary>
        Protected Sub New()
            MyBase.New(MODULE_NAME)

            mMusteringStopWatch = New Stopwatch

            'Completed Types - Summary of Intervals:
            '                   △   QuickScanInterval   = 4000 ms
            '                   △   MusterScanInterval  = 15000 ms
            '                   △   IdleInterval        = 6000 ms

            'IMPORTANT CURRENTLY MUST BE LARGER THAN TagReportContentSelector ROReportTrigger
            mQuickScan_Interval_MS = DEFAULT_QuickScanInterval
            mMusterScan_Interval_MS = DEFAULT_MusterScanInterval
            mIdle_Interval_MS = DEFAULT_IdleInterval

            mCommandQueue = New BlockingQueue(Of CtrlEvent)
            mTagEventQueue = New BlockingQueue(Of List(Of TagReportData))

            ' Starts unsignalled, so DisableReadWithWait waits until a disable actually completes.
            mEvtDisableReadComplete = New AutoResetEvent(False)

            '
            'Process LLRP read events DURING quick scan timer window. 
            '   0   = no wait
            '   50  = small wait but still fast
            '   >50 = windows typically get sluggish.
            '
            mWakeupInterval = DEFAULT_WAKEUP_INTERVAL_MS

            mRdrCap = New ReaderCapabilities
            mTxPowerList = New TransmitPowerTable
            mRxSensitivityList = New ReceiveSensitivityTable
            ' The antenna table starts empty, so a ROSpec built before SetAntennaConfiguration
            ' names no antennas.
            mAntennaConfig = New Hashtable

            mConfig = New RFIDMode

            ' Filtering starts switched on, with an empty seen list.
            mInventorySeenList = New ArrayList

            '   Process idle out timer is (rf-mode independent)
            mProcessIdleOutTimer = New System.Threading.Timer(New TimerCallback(AddressOf ProcessIdleOutTimerTimeoutHandler), Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

            '   Quick Scan Timer - quick scan only
            mQuickScanTimer = New System.Threading.Timer(New TimerCallback(AddressOf QuickScanTimeoutHandler), Nothing, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite)

        End Sub

    End Class
End Namespace
