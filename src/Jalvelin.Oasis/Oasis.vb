Option Explicit On

Imports Jalvelin.Common

Public Class Oasis
       Private Const cConnectionHoldOff As Integer = 1000
	Public Enum ConfigOperationType
           eStarted
		eFailed
		eSave
		eExec
	End Enum
	Public Delegate Sub OasisResponseEventEventHandler(ByRef oMessage As StatusResponse)
	Public Event OasisResponseEvent As OasisResponseEventEventHandler
	Public Delegate Sub OasisConnectionEventEventHandler(ByRef strSerialNumber As String, ByVal IsConnected As Boolean)
	Public Event OasisConnectionEvent As OasisConnectionEventEventHandler
	Public Delegate Sub OasisErrorEventHandler(sender As Object, ErrorTitle As String, ErrorMessage As String)
	Public Event OasisError As OasisErrorEventHandler
	Public Delegate Sub OasisConfigFileOperationStatusEventHandler(sender As Object, OperationType As ConfigOperationType)
	Public Event OasisConfigFileOperationStatus As OasisConfigFileOperationStatusEventHandler
	Private mSimulationActive As Boolean = False
	Private mInventory As Oasis_Inventory

#Region "Oasis config"
	WithEvents mOasis_Configuration As Oasis_ConfigurationReader
#End Region

#Region "Other components"
	WithEvents mOasis_Hardware As CFtdi
	Private mLogProtocol As Boolean = False
	Private mAutoExecuteConfig As Boolean = False
	Private mOasis_Updater As CFPGAUpdate
	WithEvents mAutoExecFileWatcher As System.IO.FileSystemWatcher
	Private cAutoExecFile As String = "Oasis_AutoExec.txt"
	Private cAutoExecHoldoff As Integer = 500
	WithEvents mAutoExecHoldoff As System.Timers.Timer
	WithEvents mConnectionHoldOff As System.Timers.Timer
	Private mStartupActive As Boolean = False
	Private mSaveState As Boolean = False
	Private mConfigWriter As Oasis_ConfigurationWriter
	Private mConfigReader As Oasis_ConfigurationReader
#End Region

#Region "Component Events"
	Private Sub HandleAutoExecFileChanged(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs) Handles mAutoExecFileWatcher.Changed
		'Automated process to run a built in config script during startup/power up without screen interaction that only is enabled using mAutoExecuteConfig = True
		'Sometimes multiple events are fired as the editor is running and fiddling with the file so holdoff the system for a given time then process. 
		If Not mAutoExecHoldoff.Enabled Then
			mAutoExecHoldoff.Enabled = True
		End If
		' Setting Interval on a running System.Timers.Timer restarts its countdown. A burst of
		' Changed events therefore runs the file only once, 500 ms after the last write.
		mAutoExecHoldoff.Interval = cAutoExecHoldoff
	End Sub
	Private Sub HandleAutoExecHoldoff(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mAutoExecHoldoff.Elapsed
		' Stop the timer first so that one burst runs the file once. The timer's AutoReset
		' would otherwise fire again every 500 ms.
		mAutoExecHoldoff.Enabled = False
		Dim Started As Boolean = False
		Try
			' The first line of the file names the config to run. An empty line or a missing
			' file does nothing, and any error reading the file is ignored.
			Dim AutoExecFile As IO.TextReader = New IO.StreamReader(mAutoExecFileWatcher.Path & "/" & cAutoExecFile)
			Dim AutoExecConfigFile As String = AutoExecFile.ReadLine
			AutoExecFile.Close()
			If AutoExecConfigFile <> "" Then
				If IO.File.Exists(AutoExecConfigFile) Then
                       ' eStarted is raised only for auto-exec runs. ExecuteOasisConfig then
                       ' raises eExec or eFailed.
                       RaiseEvent OasisConfigFileOperationStatus(Me, ConfigOperationType.eStarted)
                       Started = True
					ExecuteOasisConfig(AutoExecConfigFile)
				End If
			End If
		Catch ex As Exception
			' A run that fails once started is reported as failed.
			If Started Then
				RaiseEvent OasisError(Me, "Auto Execute Error", ex.Message)
				RaiseEvent OasisConfigFileOperationStatus(Me, ConfigOperationType.eFailed)
			End If
		End Try
	End Sub
       Private Sub HandleConnectionHoldoff(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles mConnectionHoldOff.Elapsed
           'Sometimes events get fired twice due to multiple mulitvibrator calls so holdoff the system for a given time then process. 
           mConnectionHoldOff.Enabled = False
           ' If the console was removed during the holdoff, the startup query is cancelled.
           If mOasis_Hardware IsNot Nothing Then
               mStartupActive = True
               Dim oRequest As New SReq_SystemInventoryStatus
               SendMessageToOasis(oRequest)
           Else
               mStartupActive = False
           End If
       End Sub
       Private Sub HandleFTDIEvents(ByVal sender As Object, ByVal args As FtdiEventArgs)
           If args.EId = eFtdiEventID.AddFtdi Then 'New device
               ' Only serial numbers starting with "Z0" are treated as a console. Other devices
               ' are ignored.
               If Not args.SerialNumber.StartsWith("Z0") Then
                   Exit Sub
               End If
               ' Only one console is handled at a time. A newly connected one replaces the
               ' current one.
               If mOasis_Hardware IsNot Nothing Then
                   mOasis_Hardware.Close()
                   mOasis_Hardware = Nothing
               End If
               ' Assigning to the WithEvents field hooks ProtocolEvent to the new device. Setting
               ' the field to Nothing unhooks it.
               mOasis_Hardware = New CFtdi(args.SerialNumber, mLogProtocol)
               ' Reset the existing inventory rather than replacing it, so any object already
               ' handed out by Inventory stays current.
               If mInventory IsNot Nothing Then
                   mInventory.SetDefault()
               Else
                   mInventory = New Oasis_Inventory
               End If
               RaiseEvent OasisConnectionEvent(args.SerialNumber, True)
               'Jump start the connection. Data needs to come out asynchronously so use a timer to "tickle" the application
               If mConnectionHoldOff Is Nothing Then
                   mConnectionHoldOff = New System.Timers.Timer
                   mConnectionHoldOff.Interval = cConnectionHoldOff
               End If
               ' Assigning the timer to its WithEvents field wires HandleConnectionHoldoff. The
               ' inventory request goes out 1000 ms after the connect.
               mConnectionHoldOff.Enabled = True
		ElseIf mOasis_Hardware IsNot Nothing Then
			' Removal of any device other than the current console is ignored.
			If mOasis_Hardware.SerialNumber = args.SerialNumber Then
				mOasis_Hardware.Close()
				mOasis_Hardware = Nothing
				RaiseEvent OasisConnectionEvent(args.SerialNumber, False)
			End If
		End If
	End Sub
       Private Sub HandleOasisHardwareEvents(sender As Object, message As Jalvelin.Common.ProtocolEventArgs) Handles mOasis_Hardware.ProtocolEvent
           Select Case message.EId
               Case Jalvelin.Common.eProtocolEventID.ProtocolError
                   RecoverFromProtocolError()
               Case Jalvelin.Common.eProtocolEventID.MsgReceived
                   HandleOasisResponses(message.MsgBuffer)
               Case Jalvelin.Common.eProtocolEventID.FtdiReadError
                   RecoverFromProtocolError()
           End Select
       End Sub
#End Region

       Private Sub HandleConfigurationEvents(ByRef sender As Object, ByRef Data As Protocol) Handles mOasis_Configuration.ConfigurationData
		'Inbound From config file reader and possibly simulation mode
           If TypeOf sender Is Oasis_ConfigurationReader Then  'Commands that get routed directly to the hardware
               ' Commands from the reader are sent as if from the operator, but flagged so that
               ' simulation mode answers them.
               If TypeOf Data Is Commands Then
                   DoIssueOasisCommands(CType(Data, Commands), True)
               Else    'Command responses that get simulated 
                   ' Anything from the reader that is not a command is passed on as a response
                   ' without touching the hardware.
                   RaiseEvent OasisResponseEvent(CType(Data, StatusResponse))
               End If
		Else 'Command responses that get simulated (case never seen)
			RaiseEvent OasisResponseEvent(CType(Data, StatusResponse))
		End If
	End Sub
	Private Sub HandleConfigurationErrors(sender As Object, ErrorTitle As String, ErrorMessage As String) Handles mOasis_Configuration.ConfigurationError
		RaiseEvent OasisError(Me, ErrorTitle, ErrorMessage)
	End Sub
	Public Sub New(ByVal LogProtocol As Boolean, ByVal AutoExecuteConfig As Boolean)
		mLogProtocol = LogProtocol
		mAutoExecuteConfig = AutoExecuteConfig
	End Sub
	Public Sub Init()
		AddHandler CFtdi.FtdiEvent, AddressOf HandleFTDIEvents
		CFtdi.Monitor()
           ' The watched folder is the reader's ConfigHome, so the reader has to exist before the
           ' watcher is set up.
           mOasis_Configuration = New Oasis_ConfigurationReader  'Constructor needed to overide default path
		If mAutoExecuteConfig Then
			If mAutoExecHoldoff Is Nothing Then
				mAutoExecHoldoff = New Timers.Timer
				mAutoExecHoldoff.Interval = cAutoExecHoldoff
			End If
			mAutoExecFileWatcher = New System.IO.FileSystemWatcher
			mAutoExecFileWatcher.Path = mOasis_Configuration.ConfigHome
			mAutoExecFileWatcher.Filter = cAutoExecFile
			mAutoExecFileWatcher.IncludeSubdirectories = False
			' Only last-write changes to this one file in ConfigHome, not in subfolders, start
			' the holdoff.
			mAutoExecFileWatcher.NotifyFilter = IO.NotifyFilters.LastWrite
			mAutoExecFileWatcher.EnableRaisingEvents = True
		End If
	End Sub
       Public Sub Close()
           RemoveHandler CFtdi.FtdiEvent, AddressOf HandleFTDIEvents
           CFtdi.StopMonitor()
           ' Init sets up a new watcher, so this one is released.
           If mAutoExecFileWatcher IsNot Nothing Then mAutoExecFileWatcher.Dispose()
           If mAutoExecHoldoff IsNot Nothing Then mAutoExecHoldoff.Enabled = False
           If mConnectionHoldOff IsNot Nothing Then mConnectionHoldOff.Enabled = False
           If mOasis_Hardware IsNot Nothing Then
               ' The updater is aborted only while a console is attached.
               If mOasis_Updater IsNot Nothing Then
                   mOasis_Updater.abort()
               End If
               mOasis_Hardware.Close()
           End If
       End Sub
       Public Sub ExecuteOasisCommand(ByRef oMessage As Protocol)
		DoIssueOasisCommands(CType(oMessage, CommandsAndRequests))
	End Sub
	''' <summary>
	''' The save is driven by replies. The inventory reply triggers the full state dump, and
	''' eSave is raised once the last reply is written.
	''' </summary>
	Public Sub SaveOasisState(ByVal theFilename As String)
		mConfigWriter = New Oasis_ConfigurationWriter(theFilename)
		mSaveState = True
		Dim oRequest As New SReq_SystemInventoryStatus
		SendMessageToOasis(oRequest)
	End Sub
	Public Sub ExecuteOasisConfig(ByVal strFilename As String)
		mOasis_Configuration.Init(strFilename)
           Dim ResultType As ConfigOperationType = ConfigOperationType.eExec
		' Success is read from the reader after Init, so a failed run reports eFailed instead
		' of eExec.
		If Not mOasis_Configuration.Success Then
               ResultType = ConfigOperationType.eFailed
		End If
		RaiseEvent OasisConfigFileOperationStatus(Me, ResultType) 'Notify that config has been executed
	End Sub
	Public Sub UpdateFirmware(ByRef FirmwarePackage As FirmwarePackage)
		If mOasis_Hardware IsNot Nothing Then
			' Firmware is programmed only on an open device. Otherwise the call does nothing.
			If mOasis_Hardware.IsOpen Then
				mOasis_Updater = New CFPGAUpdate(mOasis_Hardware)
				FirmwarePackage.Updater = mOasis_Updater
				FirmwarePackage.Inventory = mInventory
				FirmwarePackage.Program()
			End If
		End If
	End Sub
	Public Property SimulationActive() As Boolean
		Get
			Return mSimulationActive
		End Get
		Set(ByVal Value As Boolean)
			mSimulationActive = Value
			' The reader is created in Init, so Init must run before this setter is used.
			mOasis_Configuration.SimulationMode = Value
		End Set
	End Property
       Public ReadOnly Property Device() As CFtdi
           Get
               Return mOasis_Hardware
           End Get
       End Property
       Public ReadOnly Property SerialNumber() As String
           Get
               If mOasis_Hardware IsNot Nothing Then
                   Return mOasis_Hardware.SerialNumber
               Else
                   ' An empty string means no console is attached.
                   Return ""
               End If
           End Get
       End Property
	Public ReadOnly Property Inventory() As Oasis_Inventory
		Get
			Return mInventory
		End Get
	End Property
	Private Sub HandleOasisResponses(ByVal rawData() As Byte)
		' Empty buffers are ignored, and replies whose opcode yields no response object are
		' dropped.
		If rawData.Length <> 0 Then
			Dim oResponse As StatusResponse = StatusResponse.GetResponseObjectFromOpcode(rawData)
			If oResponse IsNot Nothing Then
				'Some status commands (sys inv status) are handeled special in this case. Others are fed back as-is
				Dim SendEvent As Boolean = True
				Select Case oResponse.Opcode
					Case Protocol.eOpcodes.SRR_SystemInventoryStatus
                           mInventory.Update(CType(oResponse, SResp_SystemInventoryStatus))
                           If mSaveState AndAlso mConfigWriter IsNot Nothing Then
                               mConfigWriter.SaveStatus(oResponse)
                               ' The file gets the inventory status first, then the serial number
                               ' of the console it came from.
                               mConfigWriter.SaveStatus(mOasis_Hardware.SerialNumber)
                           End If
                           ' This inventory reply starts the full state dump after a connect or a
                           ' save. mStartupActive is cleared so that later inventory replies do
                           ' not start another dump.
                           If mStartupActive Or mSaveState Then
                               mStartupActive = False
                               'Get the latest state of the box each time it is plugged in
                               RequestCurrentStateOfOasis()
                           End If
                       ' FPGA update status replies are consumed by CFPGAUpdate while flashing:
                       ' they are neither reported to the user nor written to a save file.
                       Case Protocol.eOpcodes.SRR_FPGAUpdateStatus
                           SendEvent = False
                       Case Else
                           If mSaveState AndAlso mConfigWriter IsNot Nothing Then
                               mConfigWriter.SaveStatus(oResponse)
                               ' Saving ends only when this opcode arrives. Until then mSaveState
                               ' stays True and every other response is added to the file.
                               If oResponse.Opcode = Protocol.eOpcodes.SRR_SystemFirmware Then   'Last one
                                   mConfigWriter.WriteFile()
                                   mSaveState = False
                                   RaiseEvent OasisConfigFileOperationStatus(Me, ConfigOperationType.eSave)    'Notify that config has been saved
                               End If
                           End If
                   End Select
                   If SendEvent Then
                       RaiseEvent OasisResponseEvent(oResponse)   'Report straight up to the user
                   End If
               End If
           End If
       End Sub
	Private Sub RequestCurrentStateOfOasis()
		'Do all initial queries
           Dim oRequestMonitor As New SReq_ControlRoom_MonitorControl
           Dim oRequestMeter As New SReq_MeterAndTimerControl
           Dim oRequestExternal As New SReq_ExternalIO_Control
           Dim oRequestTelco As New SReq_TelcoControl
           Dim oFirmware As New SReq_SystemFirmwareRequest
           Dim oSampleRate As New SReq_DigitalOutputSampleRate
           Dim oOutputModality As New SReq_ProgramOutputModality
           Dim oPermissionMap As New SReq_PermissionMap
           Dim oYourIP As New SReq_VistaMaxLinkID
           'monitor #2
           Dim oRequestMonitor2 As New SReq_StudioMonitor_MonitorControl
           DoIssueOasisCommands(oPermissionMap)
           DoIssueOasisCommands(oYourIP)
           'Audio inputs 1-3
           For i As Integer = 0 To 2
               ' mInventory(i) gives the assembly in slot i. Empty slots send no channel
               ' requests.
               If mInventory(i) <> Protocol.eAssemblies.NotInstalled Then
                   For j As Integer = 0 To 3
                       'Declare all needed requests
                       Dim oRequestSwap As New SReq_AudioInputControl_Swap
                       Dim oRequestSourceAndBehavior As New SReq_AudioInputControl_SourceAndBehavior
                       Dim oRequestModality As New SReq_AudioInputControl_Modality
                       Dim oRequestMicLevel As New SReq_AudioInputControl_MicLevel
                       Dim oRequestLineLevel As New SReq_AudioInputControl_LineLevel
                       Dim oRequestMute As New SReq_AudioInputControl_MuteLocation
                       Dim oRequestLocalLogic As New SReq_AudioInputControl_LocalLogicSelect
                       Dim oRequestLogicProperties As New SReq_AudioInputControl_LogicProperties
                       'Set the channel
                       oRequestSwap.ChannelId = Protocol.BuildChannelIdFromChannelAndGroup(j, i + 1)
                       DoIssueOasisCommands(oRequestSwap)
                       oRequestSourceAndBehavior.ChannelId = oRequestSwap.ChannelId
                       'Disect prior the input ID is zero to set the src and beh
                       oRequestSourceAndBehavior.InputId = Protocol.eInputIDs.Input_1
                       DoIssueOasisCommands(oRequestSourceAndBehavior)
                       oRequestSourceAndBehavior.InputId = Protocol.eInputIDs.Input_2
                       DoIssueOasisCommands(oRequestSourceAndBehavior)
                       oRequestModality.ChannelId = oRequestSwap.ChannelId
                       'Set the modality
                       oRequestModality.InputId = Protocol.eInputIDs.Input_1
                       DoIssueOasisCommands(oRequestModality)
                       oRequestModality.InputId = Protocol.eInputIDs.Input_2
                       DoIssueOasisCommands(oRequestModality)
                       ' MicPre assemblies get one mic level request and one line level request on
                       ' the line input. Other assemblies get a line level request for both
                       ' inputs.
                       If mInventory(i) = Protocol.eAssemblies.MicPre Then
                           'Get mic levels
                           oRequestMicLevel.ChannelId = oRequestSwap.ChannelId
                           DoIssueOasisCommands(oRequestMicLevel)
                           'Line level
                           oRequestLineLevel.ChannelId = oRequestSwap.ChannelId
                           oRequestLineLevel.InputId = Protocol.eInputIDs.Input_2
                           DoIssueOasisCommands(oRequestLineLevel)
                       Else
                           oRequestLineLevel.ChannelId = oRequestSwap.ChannelId
                           oRequestLineLevel.InputId = Protocol.eInputIDs.Input_1
                           DoIssueOasisCommands(oRequestLineLevel)
                           oRequestLineLevel.InputId = Protocol.eInputIDs.Input_2
                           DoIssueOasisCommands(oRequestLineLevel)
                       End If
                       oRequestMute.ChannelId = oRequestSwap.ChannelId
                       'Have to set both inputs
                       oRequestMute.InputId = Protocol.eInputIDs.Input_1
                       DoIssueOasisCommands(oRequestMute)
                       oRequestMute.InputId = Protocol.eInputIDs.Input_2
                       DoIssueOasisCommands(oRequestMute)
                       'Logic inputs
                       oRequestLocalLogic.ChannelId = oRequestSwap.ChannelId
                       DoIssueOasisCommands(oRequestLocalLogic)
                       oRequestLogicProperties.ChannelId = oRequestSwap.ChannelId
                       'Dual channels
                       oRequestLogicProperties.InputId = Protocol.eInputIDs.Input_1
                       DoIssueOasisCommands(oRequestLogicProperties)
                       oRequestLogicProperties.InputId = Protocol.eInputIDs.Input_2
                       DoIssueOasisCommands(oRequestLogicProperties)
                   Next
               End If
           Next
           'All global requests
           DoIssueOasisCommands(oRequestMonitor)
           DoIssueOasisCommands(oRequestMonitor2)
           DoIssueOasisCommands(oRequestExternal)
           DoIssueOasisCommands(oRequestTelco)
           DoIssueOasisCommands(oRequestMeter)
           DoIssueOasisCommands(oOutputModality)
           'Firmware
           DoIssueOasisCommands(oSampleRate)
           DoIssueOasisCommands(oFirmware)
       End Sub
       Private Sub RecoverFromProtocolError()
		'To recover from a corrupt data stream et the port by closign and reopening
           If mOasis_Hardware IsNot Nothing Then
               Dim Serial As String = mOasis_Hardware.SerialNumber
               mOasis_Hardware.Close()
               ' Reopen the same serial number. The new object goes through the WithEvents field,
               ' so protocol events follow it.
               mOasis_Hardware = New CFtdi(Serial, mLogProtocol)
           End If
       End Sub
       Private Sub DoIssueOasisCommands(ByRef oMessage As CommandsAndRequests, Optional ByVal fromConfigReader As Boolean = False)
           If mSimulationActive Then
               ' In simulation only commands from the config reader get a canned response.
               ' Operator commands and all requests are dropped without a reply.
               If TypeOf oMessage Is Commands And fromConfigReader Then
                   'Canned response to all commands. One timer is used so that all fake responses are handeled in the same 
                   ' timing domain to prevent timing inconsistencies. 
                   Dim oSimulatedResponse As StatusResponse = DirectCast(oMessage, Commands).GetResponseFromCommand()
                   RaiseEvent OasisResponseEvent(oSimulatedResponse)
               End If
		Else
			SendMessageToOasis(oMessage)
               ' Every real command is followed by its matching status request, so the console
               ' reports the new state back. Requests get no follow-up.
               If TypeOf oMessage Is Commands Then
                   Dim oRequest As StatusRequests = StatusRequests.GetRequestObjectFromCommandObject(CType(oMessage, Commands))
                   If oRequest IsNot Nothing Then SendMessageToOasis(oRequest)
               End If
           End If
       End Sub
	Private Sub SendMessageToOasis(ByRef oMessage As CommandsAndRequests)
		Dim rawBytes() As Byte = Nothing
		oMessage.GetRawMessage(rawBytes)
		' Without a console attached, nothing is sent.
		If mOasis_Hardware IsNot Nothing Then mOasis_Hardware.SendProtocolMessage(rawBytes)
	End Sub
End Class
