' Runs a form that ties an RFID reader to SAP remote function calls. A single tag read, or a
' barcode typed by hand, is sent to one SAP function, and the number it returns is posted to a
' second function whose outcome is shown. On load the form registers an in-memory RFC destination,
' pings it, then configures the reader from application settings and starts it. Reader events
' arrive on other threads, so each handler re-posts itself to the UI thread with BeginInvoke
' before touching controls. The dest field is set by pingRfcDest and is required by both RFC
' calls; rfcSand_Rueck carries the looked-up number from the first call to the second.
Imports Westwind.Utilities
Imports NorthernApex
Imports NorthernApex.GalaxyTrack
Imports NorthernApex.GalaxyTrack.TagStructure
Imports NorthernApex.Logger
Imports NorthernApex.RFID.Impinj
Imports NorthernApex.Windows.Forms

Imports SAP.Middleware.Connector


Namespace RemoteFunctionCalls

Public Class frmMain

#Region "Constants"

    Private Const cPRODSYS = "NCO_TESTS"
    ''' <summary>
    ''' Name of the registered RFC destination. The same key selects the parameters in Load and the
    ''' destination in pingRfcDest.
    ''' </summary>
    Private Const cPRODLB = "NCO_LB_TESTS"
    ''' <summary>
    ''' Holds the value of the FINISHED parameter from the last lookup. EnterConfirmSandNbr sends
    ''' whatever this holds, including a value left over from an earlier lookup.
    ''' </summary>
    Private rfcSand_Rueck As String = String.Empty
    'Defines the SAP System to use
    Dim dest As RfcDestination = Nothing
    Private Shared INMEMDST As New InMemoryDestinationConfiguration
    Dim myRfcParams As RfcConfigParameters = New RfcConfigParameters
    Private Shared extBagWebService As RfcDestinationManager
    ''' <summary>
    ''' The three error fields keep the TYPE, NUMBER and MESSAGE values from the last confirmation.
    ''' Nothing resets them between calls or on Clear.
    ''' </summary>
    Private strErrType As String = String.Empty
    Private strErrNr As String = String.Empty
    Private strErrMsg As String = String.Empty

    Private Reader As LLRPControl_New
    Protected ReaderIsConnected As Boolean = False
    ''' <summary>
    ''' Set once the reader has connected and never cleared. It only decides whether a later
    ''' disconnect gets the extra log line.
    ''' </summary>
    Protected HandleReaderConnectionStatusChangedWasConnected As Boolean
    Protected ReaderCtrlState As LLRPControl_New.CtrlState = LLRPControl_New.CtrlState.Initializing
    ''' <summary>
    ''' Shared tag manager array. Only slot 0 is created and used, and it decides whether a sighting
    ''' counts as new.
    ''' </summary>
    Protected Shared mTagMgrs As TagManager()

#End Region

#Region "Form Methods"


    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Maps the Error Labels both identifiier, comment and Value Labels
        lblErrorNbr.Visible = False
        lblErrorMsg.Visible = False
        lblErrType.Visible = False
        lblErrorNbrRslt.Visible = False
        lblErrorMsgRslt.Visible = False
        lblErrTypeRslt.Visible = False

        ' The destination must be added and registered before pingRfcDest, because GetDestination
        ' looks it up by cPRODLB. That lookup sits outside the ping's Try, so a failure there
        ' escapes Load.
        DestinationConfiguration.AddDestination()
        myRfcParams = DestinationConfiguration.inMemoryDestinationConfiguration.availableDestinations(cPRODLB)
        RfcDestinationManager.RegisterDestinationConfiguration(DestinationConfiguration.inMemoryDestinationConfiguration)
        pingRfcDest()

        'Subverts Exception in Subthread:
        AddHandler GetSandRueck, AddressOf GetSandRueck_handler

        'Sets the Reader
        ReDim mTagMgrs(1)
        ' The timing arguments are passed to TagManager as given; their effect lies inside that
        ' class.
        mTagMgrs(0) = New TagManager(0, PfTimeoutMs:=30000,
                                     MaxSightingDeadTimeMs:=15000,
                                     ResolutionMs:=7500)

        With App.Configuration
            Reader = New LLRPControl_New(App.Configuration.Impinj_Reader_Address)

            Dim PfMode As New LLRPControl_New.RFIDMode

            ' Setting strings are matched exactly; any other value, including empty, falls back to
            ' AutoSet. The search mode falls back to Single_Target and the session to Session1, so
            ' for example "Session5" yields Session1.
            Select Case App.Configuration.RFID_ReaderMode
                Case "MaxThroughput"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.MaxThroughput
                Case "HybridMode"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.HybridMode
                Case "DenseReader_M4"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M4
                Case "DenseReader_M8"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.DenseReader_M8
                Case "MaxMiller"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.MaxMiller
                Case "AutoSet"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet
                Case "AutoSet_Static"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static
                Case "AutoSet_Static_Fast"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static_Fast
                Case "AutoSet_Static_DRM"
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet_Static_DRM
                Case Else
                    PfMode.ReaderMode = LLRPControl_New.RFIDMode.RFIDModeIdentifier.AutoSet
            End Select

            Select Case App.Configuration.RFID_SearchMode
                Case "Reader_Selected"
                    PfMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Reader_Selected
                Case "Single_Target"
                    PfMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target
                Case "Dual_Target"
                    PfMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Dual_Target
                Case "Single_Target_With_Suppression"
                    PfMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target_With_Suppression
                Case Else
                    PfMode.SearchMode = LLRPControl_New.RFIDMode.RFIDSearchMode.Single_Target
            End Select

            Select Case App.Configuration.RFID_Session
                Case "Session0"
                    PfMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session0
                Case "Session1"
                    PfMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session1
                Case "Session2"
                    PfMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session2
                Case "Session3"
                    PfMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session3
                Case Else
                    PfMode.Session = LLRPControl_New.RFIDMode.RFIDSession.Session1
            End Select

            ' The three choices are applied together in one call after all of them are resolved.
            Reader.SetRFIDConfig(PfMode.ReaderMode, PfMode.Session, PfMode.SearchMode)

            ' Clearing first means antenna 1, set next, is the only configuration this code adds.
            Reader.ClearAntennaConfiguration()
            ' The receive sensitivity is passed negated, so a configured value of 70 becomes -70
            ' dBm.
            Reader.SetAntennaConfiguration(antennaId:=1, Enabled:=True, txPower_dBm:=.Ant1TxPower_dBm, rxSensitivity_dBm:=-.Ant1RxSens_dBm)
            ' Handlers are attached before Start, so events raised as soon as the reader starts
            ' reach the form.
            AddHandler Reader.ConnectionStatusChanged, AddressOf Reader_ConnectionStatusChanged
            AddHandler Reader.StatusChange, AddressOf Reader_StateChange
            AddHandler Reader.TagsObserved, AddressOf Reader_TagsObserved
            Reader.Start()
        End With

    End Sub

    Sub frmMain_formclosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' Every step is in one Try with an empty Catch, so a failure in any step skips the rest
        ' but never stops the form from closing.
        Try
            If dest IsNot Nothing Then
                dest = Nothing
            End If
            RemoveHandler GetSandRueck, AddressOf GetSandRueck_handler
            ' The reader is shut down before its handlers are removed, so status events raised
            ' during shutdown still reach the form.
            Reader.ShutdownWithWait(2000) 'Reader Control Block
            RemoveHandler Reader.ConnectionStatusChanged, AddressOf Reader_ConnectionStatusChanged
            RemoveHandler Reader.StatusChange, AddressOf Reader_StateChange
            RemoveHandler Reader.TagsObserved, AddressOf Reader_TagsObserved
            mTagMgrs = Nothing
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Sets dest even when the ping fails, so the later RFC calls still use this destination
    ''' object.
    ''' </summary>
    Private Sub pingRfcDest()

        'Checks the SAP Connection
        dest = RfcDestinationManager.GetDestination(cPRODLB)

        Try
            dest.Ping()
            ' The label's Tag holds a format string whose {0} receives the status text; the other
            ' status labels use the same pattern.
            lblSAPStatus.Text = String.Format(lblSAPStatus.Tag.ToString, cAPPLET_OK)
            lblSAPStatus.BackColor = Color.LimeGreen
            lblSAPStatus.ForeColor = Color.Black
        Catch ex As Exception
            lblSAPStatus.Text = String.Format(lblSAPStatus.Tag.ToString, cNOT_AVAILABLE)
            lblSAPStatus.BackColor = Color.Red
            lblSAPStatus.ForeColor = Color.White

            BigMessageBox.Show("ERROR: Pinging SAP service: " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Builds one line of system attributes, each after a space, from the given object only; it
    ''' touches no form state.
    ''' </summary>
    Private Shared Function printRfcSystemAttributes(rfcSysAttr As RfcSystemAttributes) As String
        Dim sb As New System.Text.StringBuilder()
        sb.Append(String.Format("Logged on to SAP system {0}:", rfcSysAttr.Destination))
        sb.Append(String.Format(" Host: {0}", rfcSysAttr.HostName))
        sb.Append(String.Format(" User: {0}", rfcSysAttr.User))
        sb.Append(String.Format(" Client: {0}", rfcSysAttr.Client))
        sb.Append(String.Format(" Language: {0}", rfcSysAttr.ISOLanguage))
        sb.Append(String.Format(" SAP Language: {0}", rfcSysAttr.Language))
        sb.Append(String.Format(" KernelRelease: {0}", rfcSysAttr.KernelRelease))
        sb.Append(String.Format(" CodePage: {0}", rfcSysAttr.CodePage))
        sb.Append(String.Format(" PartnerCodePage: {0}", rfcSysAttr.PartnerCodePage))
        sb.Append(String.Format(" PartnerHost: {0}", rfcSysAttr.PartnerHost))
        sb.Append(String.Format(" PartnerRelease: {0}", rfcSysAttr.PartnerRelease))
        sb.Append(String.Format(" PartnerReleaseNumber: {0}", rfcSysAttr.PartnerReleaseNumber))
        sb.Append(String.Format(" PartnerType: {0}", rfcSysAttr.PartnerType))
        sb.Append(String.Format(" Release: {0}", rfcSysAttr.Release))
        sb.Append(String.Format(" RfcRole: {0}", rfcSysAttr.RfcRole))
        sb.Append(String.Format(" SystemID: {0}", rfcSysAttr.SystemID))
        sb.Append(String.Format(" SystemNumber: {0}", rfcSysAttr.SystemNumber))
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes each parameter to the console. Like getBarCodeToRunConfirmSand, it copies any
    ''' parameter whose name contains FINISHED into rfcSand_Rueck and the status label.
    ''' </summary>
    Private Sub printFunctionParameters(ByVal [function] As IRfcFunction)

        Console.WriteLine("ExportParameter List of  function module '{0}':", [function].Metadata.Name)
        For Each parameter As IRfcParameter In [function]

            Console.WriteLine("Name: {0} Value: {1}", parameter.Metadata.Name, parameter.GetString())

            If parameter.Metadata.Name.Contains("FINISHED") Then
                rfcSand_Rueck = parameter.GetString
                lblGetSandRueckStatus.Text = String.Format(lblGetSandRueckStatus.Tag.ToString, parameter.GetString)
            End If
        Next

    End Sub

#End Region

#Region "Event Functions"

    Private Sub btnGetSandRueck_Click(sender As Object, e As EventArgs) Handles btnGetSandRueck.Click

        getBarCodeToRunConfirmSand()

    End Sub

    Private Sub btnConfirmSandingNbr_Click(sender As Object, e As EventArgs) Handles btnConfirmSandingNbr.Click

        ' Sends the current rfcSand_Rueck directly, without a new lookup.
        EnterConfirmSandNbr()

    End Sub

    Private Sub EnterConfirmSandNbr()

        ' Calls the SAP function with the stored number in the RUECKMNR field of the IS_OPPN_DATA
        ' structure, then reads the result parameters by name.
        Dim [function] As IRfcFunction = dest.Repository.CreateFunction("ZRFC_PM_DATA_TRANSMISSION")
        [function].SetValue("IS_OPPN_DATA-RUECKMNR", rfcSand_Rueck)

        [function].Invoke(dest)

        For Each parameter As IRfcParameter In [function]

            ' Matching uses Contains, so any parameter whose name includes TYPE, NUMBER or MESSAGE
            ' is taken. When several match, the last one in iteration order wins.
            If parameter.Metadata.Name.Contains("TYPE") Then
                strErrType = parameter.GetString
                lblErrTypeRslt.Text = strErrType
            End If
            If parameter.Metadata.Name.Contains("NUMBER") Then
                strErrNr = parameter.GetString
                lblErrorNbrRslt.Text = strErrNr
            End If
            If parameter.Metadata.Name.Contains("MESSAGE") Then
                strErrMsg = parameter.GetString
                lblErrorMsgRslt.Text = strErrMsg
            End If
        Next

        ' Only a type of exactly "E" counts as failure. Any other value, even empty, shows the
        ' success text, and the error labels keep their earlier visibility.
        If strErrType <> "E" Then
            lblConfirmationRslt.Text = "Rückmeldung erfolgreich."
        Else
            'Enables the Error Display
            lblConfirmationRslt.Text = "Rückmeldung fehlgeschlagen."
            lblErrorNbr.Visible = True
            lblErrorMsg.Visible = True
            lblErrType.Visible = True
            lblErrorNbrRslt.Visible = True
            lblErrorMsgRslt.Visible = True
            lblErrTypeRslt.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' Shared by the lookup button and the tag handler. Both run it on the UI thread, so the event
    ''' it raises reaches GetSandRueck_handler directly.
    ''' </summary>
    Private Sub getBarCodeToRunConfirmSand()

        Dim [function] As IRfcFunction = dest.Repository.CreateFunction("TH_POINT_LIST")
        ' Sends the text box content as-is, so an empty box is sent as an empty barcode.
        [function].SetValue("BARCODE_NUMBER", txtBarCode.Text)
        [function].Invoke(dest)

        For Each parameter As IRfcParameter In [function]

            Console.WriteLine("Name: {0} Value: {1}", parameter.Metadata.Name, parameter.GetString())

            ' rfcSand_Rueck is not cleared before this loop. If no parameter name contains
            ' FINISHED, the previous number stays and is confirmed again.
            If parameter.Metadata.Name.Contains("FINISHED") Then
                rfcSand_Rueck = parameter.GetString
                lblGetSandRueckStatus.Text = String.Format(lblGetSandRueckStatus.Tag.ToString, rfcSand_Rueck)

            End If
        Next

        ' An empty or missing FINISHED value stops the flow here, and no confirmation call is
        ' made.
        If Not String.IsNullOrEmpty(rfcSand_Rueck) Then RaiseEvent GetSandRueck(rfcSand_Rueck)

    End Sub

    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Resets only the display. rfcSand_Rueck and the stored error fields keep their values.
    ''' </summary>
    Private Sub btnClear_Click(sender As Object, e As EventArgs) Handles btnClear.Click

        Try 'Clears the fields
            lblGetSandRueckStatus.Text = "Empfangsversuch 1 noch nicht starten."
            lblConfirmationRslt.Text = ""
            lblErrorMsgRslt.Text = ""
            lblErrorNbrRslt.Text = ""
            lblErrTypeRslt.Text = ""
            txtBarCode.Text = ""
            lblErrorNbr.Visible = False
            lblErrorMsg.Visible = False
            lblErrType.Visible = False
            lblErrorNbrRslt.Visible = False
            lblErrorMsgRslt.Visible = False
            lblErrTypeRslt.Visible = False
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Events"
    ''' <summary>
    ''' Handles Reader Connection Status Changes, invoke BeginInvoke is required.
    ''' </summary>
    ''' <param name="IsConnected"></param>
    ''' <remarks></remarks>
    Private Sub Reader_ConnectionStatusChanged(ByVal IsConnected As Boolean)
        Try
            ' When called from the reader's thread, the handler posts the same call to the UI
            ' thread and returns. The second pass takes the Else branch.
            If InvokeRequired Then
                BeginInvoke(New LLRPControl_New.ConnectionStatusChangedDelegate(AddressOf Reader_ConnectionStatusChanged), New Object() {IsConnected})
            Else
                ReaderIsConnected = IsConnected

                AppLogger.LogMsg(LogLevel.Info, "Reader_ConnectionStatusChanged", ReaderIsConnected.ToString())
                If IsConnected Then
                    lblReaderStatus.Text = String.Format(lblReaderStatus.Tag.ToString, cAPPLET_OK)
                    lblReaderStatus.BackColor = Color.LimeGreen
                    lblReaderStatus.ForeColor = Color.Black
                    HandleReaderConnectionStatusChangedWasConnected = True

                Else
                    lblReaderStatus.Text = String.Format(lblReaderStatus.Tag.ToString, cNOT_AVAILABLE)
                    lblReaderStatus.BackColor = Color.Red
                    lblReaderStatus.ForeColor = Color.White
                    ' The extra log line marks a loss of a connection that once existed, as
                    ' opposed to a failure to connect at start.
                    If (HandleReaderConnectionStatusChangedWasConnected) Then
                        AppLogger.LogMsg(LogLevel.Info, "Reader Disconnect, Was Connected", HandleReaderConnectionStatusChangedWasConnected.ToString())

                    End If

                End If
            End If

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Error, "Reader_ConnectionStatusChanged (1): {0}", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Handles Engine State changes, invoke BeginInvoke is required.
    ''' </summary>
    ''' <param name="CtrlState"></param>
    ''' <remarks></remarks>
    Private Sub Reader_StateChange(ByVal sender As Object, ByVal CtrlState As LLRPControl_New.CtrlState)
        Try
            If InvokeRequired Then
                BeginInvoke(New LLRPControl_New.StatusChangeDelegate(AddressOf Reader_StateChange), New Object() {sender, CtrlState})
            Else
                ' State changes only update the label while the reader reports a connection;
                ' states other than the four listed are ignored.
                Dim bIsConnected As Boolean = Reader.IsConnected
                ReaderCtrlState = CtrlState
                If bIsConnected Then
                    Select Case CtrlState
                        Case LLRPControl_New.CtrlState.Idle
                            lblReaderState.Text = String.Format(lblReaderState.Tag.ToString, cAPPLET_OK)
                            lblReaderState.BackColor = Color.LimeGreen
                            lblReaderState.ForeColor = Color.Black
                            ' Every return to Idle while connected re-enables reading, so the
                            ' reader resumes after each idle period.
                            If Reader.IsConnected Then
                                Reader.EnableRead(LLRPControl_New.CtrlEventId.EnableRead)
                            End If

                        Case LLRPControl_New.CtrlState.Running
                            lblReaderState.Text = String.Format(lblReaderState.Tag.ToString, cAPPLET_RUNNING)
                            lblReaderState.BackColor = Color.DarkGreen
                            lblReaderState.ForeColor = Color.Black
                        Case LLRPControl_New.CtrlState.Faulted, LLRPControl_New.CtrlState.Stopped
                            lblReaderState.Text = String.Format(lblReaderState.Tag.ToString, cNOT_AVAILABLE)
                            lblReaderState.BackColor = Color.Red
                            lblReaderState.ForeColor = Color.White
                            AppLogger.LogMsg(LogLevel.Info, "Reader Fault")
                    End Select
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Handles Tags Seen By Reader, invoke BeginInvoke is required.
    ''' </summary>
    ''' <param name="tagList"></param>
    ''' <remarks></remarks>
    Private Sub Reader_TagsObserved(ByVal sender As Object, ByVal tagList As ArrayList)

        ' In a single-line If, both the BeginInvoke and the Return belong to the condition. On the
        ' UI thread, execution continues below.
        If InvokeRequired Then Me.BeginInvoke(New LLRPControl_New.TagObservedDelegate(AddressOf Reader_TagsObserved), New Object() {sender, tagList}) : Return

        Try

            For Each ActivityValue As LLRPControl_New.TagActivity In tagList
                ' The warning opens once for the whole list. The lookup branch below runs only
                ' when exactly one tag is in the list.
                If tagList.Count > 1 Then
                    BigMessageBox.Show("Multiple Tags Detected." & vbCrLf &
                                       "One Tag Only Allowed." & vbCrLf &
                                       "Remove all Tags Immediately.",
                                       "EXCEPTION: Tag(s) Detected at OPG",
                                       MessageBoxButtons.OK,
                                       MessageBoxIcon.Exclamation,
                                       MessageBoxDefaultButton.Button1)
                    Exit For

                ElseIf tagList.Count >= 1 Then

                    ' The Tag96 conversion and the AddTag call both use the full hex string of the
                    ' same tag.
                    Dim tagStatus As TagManager.TagStatus = TagManager.TagStatus.New
                    Dim gT96Tag As Tag96 = Tag96.TryConvertTagHexToTag96(ActivityValue.EPCTag.GetHexStringFull)
                    tagStatus = mTagMgrs(0).AddTag(ActivityValue.EPCTag.GetHexStringFull)

                    ' Only a sighting the tag manager reports as New starts a lookup. Repeated
                    ' reads of the same tag do not call SAP again while the manager still treats
                    ' the tag as known.
                    If tagStatus = TagManager.TagStatus.New Then

                        ' A tag that cannot be converted shows "NO TAG" in the text box and starts
                        ' no lookup.
                        Dim strMsg As String = If(gT96Tag IsNot Nothing, gT96Tag.TagValue.ToString, "NO TAG")

                        txtBarCode.Text = strMsg
                        If strMsg <> "NO TAG" Then
                            getBarCodeToRunConfirmSand()
                        End If

                    End If

                End If
            Next

        Catch ex As Exception
            AppLogger.LogMsg(LogLevel.Info, "RFID_OPG_Track: {0}", ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Runs EnterConfirmSandNbr on the UI thread. The argument is not used; the confirmation reads
    ''' rfcSand_Rueck, which was set before the event was raised.
    ''' </summary>
    Private Sub GetSandRueck_handler(ByVal rfc_Sand_Rueck As String)

        If Me.InvokeRequired Then
            Me.BeginInvoke(New TextReceivedHandler(AddressOf GetSandRueck_handler), New Object() {rfc_Sand_Rueck})
            Return
        End If

        EnterConfirmSandNbr()

    End Sub

    ''' <summary>
    ''' Raised only by getBarCodeToRunConfirmSand with a non-empty number. Its one handler is added
    ''' in Load and removed on closing.
    ''' </summary>
    Private Event GetSandRueck As TextReceivedHandler

    Private Delegate Sub TextReceivedHandler(ByVal Rueck As String)

#End Region

End Class

End Namespace
