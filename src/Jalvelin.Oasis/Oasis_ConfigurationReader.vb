' Reads an XML configuration file and turns its sections into protocol message objects, raising
' each through ConfigurationData and reporting each problem through ConfigurationError, which also
' clears Success. Init parses a named or default file once. Setting SimulationMode to True parses
' the default file and then watches it, so each write starts a one-second hold-off timer whose
' Elapsed handler parses it again. ProcessConfigurationFile reads the sections in a fixed order:
' permission map and inventory (raised only in simulation mode), input channels, monitoring,
' external I/O, telco and program outputs. It stops at the first problem, and messages raised
' before it stay raised.
Option Explicit On
Imports System.Xml

Public Class Oasis_ConfigurationReader
    ''' <summary>
    ''' Every message built by ProcessConfigurationFile leaves through this event, one RaiseEvent
    ''' per message, in the order the sections are read. For the two-column input commands the same
    ''' message variable is filled for column 1 and raised. It then gets new field values for column
    ''' 2 and is raised again.
    ''' </summary>
    Public Event ConfigurationData(ByRef sender As Object, ByRef Data As Jalvelin.Oasis.Protocol)
    ''' <summary>
    ''' Raised only from ReportConfigurationFileError, always with the title "Configuration File
    ''' Error". The message names the missing entry or carries the exception text.
    ''' </summary>
    Public Event ConfigurationError(ByVal sender As Object, ByVal ErrorTitle As String, ByVal ErrorMessage As String)
    ''' <summary>
    ''' ProcessConfigurationFile reads this to decide whether the permission map and inventory
    ''' messages are raised. The SimulationMode setter also starts or stops file watching.
    ''' </summary>
    Private mSimulationMode As Boolean = False
    ''' <summary>
    ''' Set True only by Init, just before it parses a file that exists, and cleared by every
    ''' reported error. A reparse started by SimulationMode or by the hold-off timer never sets it
    ''' back. After one error it stays False until Init is called again with a file that exists.
    ''' </summary>
    Private mSuccess As Boolean = False
    ''' <summary>
    ''' Each Changed event from the watcher starts it, and its own Elapsed handler stops it, so a
    ''' burst of writes leads to one parse. As a System.Timers.Timer with no synchronizing object it
    ''' raises Elapsed on a thread-pool thread. The parse and every event it raises therefore run
    ''' there, not on the thread that set SimulationMode.
    ''' </summary>
    Private WithEvents mFileChangeHoldOff As New Timers.Timer()
    ''' <summary>
    ''' Hold-off in milliseconds. Setting Interval on a running System.Timers.Timer restarts its
    ''' count, so the parse runs one second after the last write. Writes at 0 ms, 400 ms and 700 ms
    ''' give a single parse at about 1700 ms.
    ''' </summary>
    Private Const cHoldoffTime As Integer = 1000
    Private Const cCompanyFolder As String = "Jalvelin"
    Private Const cProductFolder As String = "Oasis"
    Private Const cDefaultConfigName As String = "DefaultOasisConfiguration.xml"
    Private Const cSimulationConfigName As String = "Oasis_Simulation.xml"
    ''' <summary>
    ''' Created lazily by SetupFileMonitoring and kept afterwards. It stays Nothing until
    ''' SimulationMode is first set True. HandleHoldOfftimer rebuilds the file path from its Path
    ''' and Filter.
    ''' </summary>
    Private WithEvents mFileWatcher As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Updated by Init and by the ConfigurationFilename setter. The timer-driven reparse does not
    ''' use it; it reads the watcher's path instead.
    ''' </summary>
    Private mConfigurationFilename As String = ""
    ''' <summary>
    ''' Filled by the parameterless constructor. The constructor that takes a file name leaves it
    ''' empty, so Init without a name, SimulationMode and ConfigHome then rely on
    ''' DefaultConfigurationFilename having been set first.
    ''' </summary>
    Private mDefaultConfigurationFilename As String = ""
    ''' <summary>
    ''' Replaced with a new XmlDocument at the start of every ProcessConfigurationFile call, so it
    ''' holds only the file parsed last.
    ''' </summary>
    Private mDoc As XmlDocument
    Private mUsingSimFile As Boolean = False

    ''' <summary>
    ''' Builds the CommonApplicationData\Jalvelin\Oasis folder, creating each level if needed. It
    ''' prefers Oasis_Simulation.xml when that file exists and otherwise names
    ''' DefaultOasisConfiguration.xml, whose existence is not checked here.
    ''' </summary>
    Public Sub New()
        mDefaultConfigurationFilename = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        mDefaultConfigurationFilename += "/" + cCompanyFolder
        If Not System.IO.Directory.Exists(mDefaultConfigurationFilename) Then
            System.IO.Directory.CreateDirectory(mDefaultConfigurationFilename)
        End If
        mDefaultConfigurationFilename += "/" + cProductFolder
        If Not System.IO.Directory.Exists(mDefaultConfigurationFilename) Then
            System.IO.Directory.CreateDirectory(mDefaultConfigurationFilename)
        End If
        mDefaultConfigurationFilename += "/" + cSimulationConfigName
        If Not System.IO.File.Exists(mDefaultConfigurationFilename) Then
            ' GetDirectoryName drops the simulation file name appended just above and returns to
            ' the product folder, so the fallback name lands in that same folder.
            mDefaultConfigurationFilename = System.IO.Path.GetDirectoryName(mDefaultConfigurationFilename)
            mDefaultConfigurationFilename += "/" + cDefaultConfigName
        End If
    End Sub
    ''' <summary>
    ''' Only stores the name: no folders are created and the default file name stays empty. Filename
    ''' is never assigned here, so ByRef has no effect on the caller's variable.
    ''' </summary>
    Public Sub New(ByRef Filename As String)
        mConfigurationFilename = Filename
    End Sub
    ''' <summary>
    ''' Filename is ByRef and is assigned when empty, so a caller passing an empty string variable
    ''' gets the default path written back into it. mSuccess is set before parsing so that any error
    ''' raised during the parse clears it. A file that does not exist leaves Success unchanged and
    ''' raises no event. The Boolean returned by ProcessConfigurationFile is not used, so callers
    ''' must read Success.
    ''' </summary>
    Public Sub Init(Optional ByRef Filename As String = "")
        If Filename = "" Then
            Filename = mDefaultConfigurationFilename
        End If
        mConfigurationFilename = Filename
        If System.IO.File.Exists(mConfigurationFilename) Then
            mSuccess = True
            ProcessConfigurationFile(mConfigurationFilename)
        End If
    End Sub
    ''' <summary>
    ''' mSimulationMode is stored before the parse so ProcessConfigurationFile sees it and raises
    ''' the permission map and inventory messages. True watches and parses the default file name,
    ''' not ConfigurationFilename, and setting True again repeats the parse. False only turns off
    ''' watcher events. A hold-off timer already counting is not stopped and may still run one
    ''' parse, now outside simulation mode.
    ''' </summary>
    Public Property SimulationMode As Boolean
        Get
            Return mSimulationMode
        End Get
        Set(value As Boolean)
            mSimulationMode = value
            If value Then
                SetupFileMonitoring(mDefaultConfigurationFilename)
                ProcessConfigurationFile(mDefaultConfigurationFilename)
            Else
                DisableFileMonitoring()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Folder part of the default file name, which the parameterless constructor places in the
    ''' product data folder.
    ''' </summary>
    Public ReadOnly Property ConfigHome As String
        Get
            Return System.IO.Path.GetDirectoryName(mDefaultConfigurationFilename)
        End Get
    End Property
    ''' <summary>
    ''' Storing a name here parses nothing, and Init replaces it with its own argument or the
    ''' default.
    ''' </summary>
    Public Property ConfigurationFilename As String
        Get
            Return mConfigurationFilename
        End Get
        Set(value As String)
            mConfigurationFilename = value
        End Set
    End Property
    ''' <summary>
    ''' Changes the file that Init without a name and SimulationMode use. A watcher already running
    ''' keeps its old target until SimulationMode is set True again, which calls SetupFileMonitoring
    ''' with the new name.
    ''' </summary>
    Public Property DefaultConfigurationFilename As String
        Get
            Return mDefaultConfigurationFilename
        End Get
        Set(value As String)
            mDefaultConfigurationFilename = value
        End Set
    End Property
    Public ReadOnly Property Success As Boolean
        Get
            Return mSuccess
        End Get
    End Property
    ''' <summary>
    ''' Disabling first matters because the timer's AutoReset defaults to True; without it the file
    ''' would be parsed again every second. The path is rebuilt from the watcher, so this reparses
    ''' the file the watcher was last pointed at, even if DefaultConfigurationFilename has changed
    ''' since.
    ''' </summary>
    Private Sub HandleHoldOfftimer(source As Object, e As Timers.ElapsedEventArgs) Handles mFileChangeHoldOff.Elapsed
        Dim Filename As String

        mFileChangeHoldOff.Enabled = False
        Filename = mFileWatcher.Path + "/" + mFileWatcher.Filter
        ProcessConfigurationFile(Filename)
    End Sub
    ''' <summary>
    ''' The watcher reports only last-write changes to the one filtered file, and a single save can
    ''' raise several Changed events. Each event resets Interval and enables the timer, which
    ''' restarts the one-second wait instead of queuing more parses.
    ''' </summary>
    Private Sub HandleFileChangeEvents(ByVal source As Object, e As System.IO.FileSystemEventArgs) Handles mFileWatcher.Changed
        mFileChangeHoldOff.Interval = cHoldoffTime
        mFileChangeHoldOff.Enabled = True
    End Sub
    ''' <summary>
    ''' Builds the same folder as the parameterless constructor but does not create it.
    ''' SetupFileMonitoring uses it when given no file name.
    ''' </summary>
    Private Function GetProductDataFolder() As String
        Dim strProductFolder As String

        strProductFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData)
        strProductFolder += "/" + cCompanyFolder
        strProductFolder += "/" + cProductFolder
        Return strProductFolder
    End Function
    Private Function GetDefaultConfigurationFilename() As String
        Dim strFullConfigFilename As String

        strFullConfigFilename = GetProductDataFolder()
        strFullConfigFilename += "/" + cDefaultConfigName

        Return strFullConfigFilename

    End Function
    ''' <summary>
    ''' Reuses an existing watcher, so calling again retargets it rather than adding a second one.
    ''' With a name, Path takes the folder and Filter the exact file name, so writes to other files
    ''' in that folder are ignored. The folder must exist when Path is set, or FileSystemWatcher
    ''' throws. An empty name falls back to the product folder and the default file name.
    ''' </summary>
    Private Sub SetupFileMonitoring(Optional ByRef Filename As String = "")
        If mFileWatcher Is Nothing Then
            mFileWatcher = New IO.FileSystemWatcher()
        End If
        mFileChangeHoldOff.Interval = cHoldoffTime
        If Filename = "" Then
            mFileWatcher.Path = GetProductDataFolder()
            mFileWatcher.Filter = cDefaultConfigName
        Else
            mFileWatcher.Path = System.IO.Path.GetDirectoryName(Filename)
            mFileWatcher.Filter = System.IO.Path.GetFileName(Filename)
        End If
        mFileWatcher.IncludeSubdirectories = False
        ' Only changes to the last-write time raise Changed; renames, attribute changes and new
        ' files in the folder do not.
        mFileWatcher.NotifyFilter = IO.NotifyFilters.LastWrite

        ' Begin watching.
        mFileWatcher.EnableRaisingEvents = True

    End Sub
    ''' <summary>
    ''' Keeps the watcher object so a later SetupFileMonitoring call can reuse it.
    ''' </summary>
    Private Sub DisableFileMonitoring()
        If mFileWatcher IsNot Nothing Then mFileWatcher.EnableRaisingEvents = False
    End Sub
    ''' <summary>
    ''' Returns NoEntry when monitorMode is absent, and the callers test for that value. Unknown text
    ''' gives Stereo.
    ''' </summary>
    Private Function GetMonitorMode(ByVal xmlNode As XmlNode) As Jalvelin.Oasis.Protocol.eMonitorMode

        Dim mode As Jalvelin.Oasis.Protocol.eMonitorMode = Jalvelin.Oasis.Protocol.eMonitorMode.Stereo
        Dim monitorModeNode As XmlNode

        ' Looks only at a direct child named monitorMode. Texts are compared exactly and
        ' case-sensitively, so "Stereo" or "L" fall through to Stereo like any unknown value. The
        ' initial Stereo in mode is always overwritten.
        monitorModeNode = xmlNode.SelectSingleNode("monitorMode")
        If Not monitorModeNode Is Nothing Then
            Select Case monitorModeNode.InnerText
                Case "stereo"
                    mode = Jalvelin.Oasis.Protocol.eMonitorMode.Stereo
                Case "l"
                    mode = Jalvelin.Oasis.Protocol.eMonitorMode.Left
                Case "r"
                    mode = Jalvelin.Oasis.Protocol.eMonitorMode.Right
                Case "lr"
                    mode = Jalvelin.Oasis.Protocol.eMonitorMode.LeftRightSum
                Case Else
                    mode = Jalvelin.Oasis.Protocol.eMonitorMode.Stereo
            End Select
        Else
            mode = Jalvelin.Oasis.Protocol.eMonitorMode.NoEntry
        End If
        Return mode

    End Function
    ''' <summary>
    ''' Returns NoEntry when the node is absent, and the callers test for that value. "monitor" and
    ''' unknown text both give Monitor.
    ''' </summary>
    Private Function GetOutputAssignment(ByVal xmlNode As XmlNode, ByRef nodeName As String)
        ' The function has no declared return type, so the enum value comes back as Object. It is
        ' converted when the caller compares it with NoEntry and stores it in a typed field.
        ' nodeName is a direct child name, "outputA" or "outputB" at the call sites.
        Dim mode As Jalvelin.Oasis.Protocol.eMonitorOutputs
        Dim outputNode As XmlNode

        outputNode = xmlNode.SelectSingleNode(nodeName)
        If (Not outputNode Is Nothing) Then
            Select Case outputNode.InnerText
                Case "monitor"
                    mode = Protocol.eMonitorOutputs.Monitor
                Case "guest"
                    mode = Protocol.eMonitorOutputs.Guest
                Case "host"
                    mode = Protocol.eMonitorOutputs.Host
                Case Else
                    mode = Protocol.eMonitorOutputs.Monitor
            End Select
        Else
            mode = Protocol.eMonitorOutputs.NoEntry
        End If
        Return mode
    End Function
    ''' <summary>
    ''' Nothing gives Local, though the callers check that the node exists before calling. Texts are
    ''' exact and case-sensitive, so "usbext" or "Net" map to Local like any unknown value.
    ''' </summary>
    Private Function GetInputSource(ByRef xmlNode As XmlNode) As Protocol.eInputSources
        Dim source As Protocol.eInputSources

        If xmlNode Is Nothing Then
            source = Protocol.eInputSources.Local
        Else
            Select Case xmlNode.InnerText
                Case "local"
                    source = Protocol.eInputSources.Local
                Case "net"
                    source = Protocol.eInputSources.Network
                Case "USBExt"
                    source = Protocol.eInputSources.USBExt
                Case Else
                    source = Protocol.eInputSources.Local
            End Select
        End If
        Return source
    End Function
    ''' <summary>
    ''' Follows the same pattern as GetInputSource. Nothing, or any text other than the exact
    ''' "normal", "telco1" or "telco2", gives Normal, so "Telco1" selects Normal.
    ''' </summary>
    Private Function GetBehavior(ByRef xmlNode As XmlNode) As Protocol.eBehaviors
        Dim behavior As Protocol.eBehaviors

        If xmlNode Is Nothing Then
            behavior = Protocol.eBehaviors.Normal
        Else
            Select Case xmlNode.InnerText
                Case "normal"
                    behavior = Protocol.eBehaviors.Normal
                Case "telco1"
                    behavior = Protocol.eBehaviors.Telco1
                Case "telco2"
                    behavior = Protocol.eBehaviors.Telco2
                Case Else
                    behavior = Protocol.eBehaviors.Normal
            End Select
        End If
        Return behavior
    End Function
    ''' <summary>
    ''' Accepted texts run from 1A to 12B; anything else gives notAssigned.
    ''' </summary>
    Private Function GetTelcoSource(ByVal xmlNode As XmlNode, ByRef nodeName As String)
        Dim telcoSource As XmlNode
        Dim selectedSource As Protocol.eInputAssignments

        ' The path goes two levels down: to the element named by nodeName inside a telcoSources
        ' child of xmlNode. Matching is exact, so "7b" or " 7B" give notAssigned.
        telcoSource = xmlNode.SelectSingleNode("telcoSources/" + nodeName)
        Select Case telcoSource.InnerText
            Case "1A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input1A
            Case "1B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input1B
            Case "2A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input2A
            Case "2B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input2B
            Case "3A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input3A
            Case "3B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input3B
            Case "4A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input4A
            Case "4B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input4B
            Case "5A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input5A
            Case "5B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input5B
            Case "6A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input6A
            Case "6B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input6B
            Case "7A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input7A
            Case "7B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input7B
            Case "8A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input8A
            Case "8B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input8B
            Case "9A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input9A
            Case "9B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input9B
            Case "10A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input10A
            Case "10B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input10B
            Case "11A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input11A
            Case "11B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input11B
            Case "12A"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input12A
            Case "12B"
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.Input12B
            Case Else
                selectedSource = Jalvelin.Oasis.Protocol.eInputAssignments.notAssigned
        End Select
        Return selectedSource
    End Function
    ''' <summary>
    ''' Reports the missing entry itself and returns NotSet, which the caller tests. Only the exact
    ''' text "48.0" gives 48 kHz; "48" or any other text gives 44.
    ''' </summary>
    Private Function GetDigitalOutputSampleRate(ByVal xmlNode As XmlNode, ByRef channel As String) As Protocol.eSampleRates
        Dim rate As Protocol.eSampleRates
        Dim selectedNode As XmlNode

        ' channel is the name of a direct child of the sampleRate element, "pgm1" or "pgm2" at the
        ' call sites.
        selectedNode = xmlNode.SelectSingleNode(channel)
        If selectedNode Is Nothing Then
            ReportConfigurationFileError("Sample rate entry missing for " & channel)
            rate = Protocol.eSampleRates.NotSet
        Else
            Select Case selectedNode.InnerText
                Case "48.0"
                    rate = Protocol.eSampleRates.SR_48
                Case Else
                    rate = Protocol.eSampleRates.SR_44_1
            End Select
        End If
        Return rate
    End Function
    ''' <summary>
    ''' Reports a missing entry itself and returns notSet. The caller then raises its own error too,
    ''' so one missing pgm1 gives two ConfigurationError events. Only the exact text "mono" gives
    ''' Mono; "Mono", "stereo" or any other text gives Stereo.
    ''' </summary>
    Private Function GetProgramOutputModality(ByVal xmlNode As XmlNode, ByRef channel As String) As Protocol.eAudioMode
        Dim modality As Protocol.eAudioMode
        Dim selectedNode As XmlNode

        selectedNode = xmlNode.SelectSingleNode(channel)
        If selectedNode Is Nothing Then
            ReportConfigurationFileError("Program Output Modality missing for  " & channel)
            modality = Protocol.eAudioMode.notSet
        Else
            Select Case selectedNode.InnerText
                Case "mono"
                    modality = Protocol.eAudioMode.Mono
                Case Else
                    modality = Protocol.eAudioMode.Stereo
            End Select
        End If
        Return modality
    End Function
    ''' <summary>
    ''' A missing node, or any text other than the exact lowercase "true", gives False, so "True" or
    ''' "1" count as False here.
    ''' </summary>
    Private Function GetBooleanEntry(ByRef xmlNode As XmlNode) As Boolean
        Dim result As Boolean = False

        If Not xmlNode Is Nothing Then
            If xmlNode.InnerText = "true" Then
                result = True
            End If
        End If
        Return result
    End Function
    ''' <summary>
    ''' mSuccess is cleared before the event is raised, so a handler reading Success during the
    ''' event already sees False.
    ''' </summary>
    Private Sub ReportConfigurationFileError(ByVal strMessage As String)
        mSuccess = False
        RaiseEvent ConfigurationError(Me, "Configuration File Error", strMessage)
    End Sub
    ''' <summary>
    ''' Parses Filename and raises one message per configured item. It returns False at the first
    ''' problem, after reporting it. Otherwise it returns True, even when whole sections are absent.
    ''' Its callers ignore the result.
    ''' </summary>
    Private Function ProcessConfigurationFile(ByRef Filename As String) As Boolean
        Dim frameSize As Jalvelin.Oasis.Protocol.eFrameSize
        Dim inventoryMessage As SResp_SystemInventoryStatus
        Dim groupPosition As Integer
        Dim assemblyType As Protocol.eAssemblies
        Dim groupNodeList As XmlNodeList
        Dim xmlNode As XmlNode
        Dim xmlSourceNode As XmlNode
        Dim cr_MonitorControlMessage As CMD_ControlRoom_MonitorControl
        Dim st_MonitorControlMessage As CMD_Studio_MonitorControl
        Dim externalIoMessage As CMD_ExternalIO
        Dim telcoControlMessage As CMD_TelcoControl

        mDoc = New XmlDocument()
        ' Clearing XmlResolver stops Load from fetching external DTDs or entities the file might
        ' reference, so only the file itself is read.
        mDoc.XmlResolver = Nothing
        If Not System.IO.File.Exists(Filename) Then
            ReportConfigurationFileError("Configuration File not found" + vbCrLf + Filename)
            Return False
        End If

        Try
            ' Any load failure lands here, not only an empty file: malformed XML, a missing root
            ' element, or a file another process still holds open. The reported text is the same
            ' in every case.
            mDoc.Load(Filename)
        Catch ex As Exception
            ReportConfigurationFileError("The selected configuration file is empty. Nothing to execute")
            Return False
        End Try

        If SimulationMode Then
            ' GetElementsByTagName searches the whole document, and Item(0) gives Nothing on an
            ' empty list, so in simulation mode a file without permissionReport is rejected here.
            ' Of its children only vistaMax is required; telco and digitalInputs default to False
            ' through GetBooleanEntry.
            groupNodeList = mDoc.GetElementsByTagName("permissionReport")
            xmlNode = groupNodeList.Item(0)
            If xmlNode Is Nothing OrElse xmlNode.SelectSingleNode("vistaMax") Is Nothing Then
                ReportConfigurationFileError("permissionReport vistaMax entry missing")
                Return False
            End If

            Dim permissionMapMessage As New SResp_PermissionMap

            xmlSourceNode = xmlNode.SelectSingleNode("telco")
            permissionMapMessage.TelcoEnable = GetBooleanEntry(xmlSourceNode)
            xmlSourceNode = xmlNode.SelectSingleNode("digitalInputs")
            permissionMapMessage.DigitalInputEnable = GetBooleanEntry(xmlSourceNode)
            xmlSourceNode = xmlNode.SelectSingleNode("vistaMax")
            ' Only the exact texts "basic" and "advanced" select a level; anything else gives
            ' Disabled.
            If xmlSourceNode.InnerText = "basic" Then
                permissionMapMessage.VistaMax = Protocol.eVistaMaxPermissions.Basic
            ElseIf xmlSourceNode.InnerText = "advanced" Then
                permissionMapMessage.VistaMax = Protocol.eVistaMaxPermissions.Advanced
            Else
                permissionMapMessage.VistaMax = Protocol.eVistaMaxPermissions.Disabled
            End If
            ' Raised before the inventory, so in simulation mode the permission map is the first
            ' message of every pass.
            RaiseEvent ConfigurationData(Me, permissionMapMessage)

        End If
        ' An exception anywhere in the group and channel passes jumps to the Catch below.
        ' Examples are non-numeric text, a value too large for its type, or a missing node
        ' being read. It is reported and processing stops there, while messages already raised
        ' for earlier channels stay raised.
        Try
            groupNodeList = mDoc.GetElementsByTagName("information")
            xmlNode = groupNodeList.Item(0)
            If Not xmlNode Is Nothing Then
                ' get the group count
                xmlSourceNode = xmlNode.SelectSingleNode("inGroupQty")
                ' inGroupQty must be a whole number that fits UInt16. "3" gives ThreeGroups, and
                ' "2" or "4" give TwoGroups. "-1", "three" or a missing node throw and reach the
                ' Catch. Without an information element, frameSize keeps its enum type's default
                ' value.
                If Convert.ToUInt16(xmlSourceNode.InnerText) = 3 Then
                    frameSize = Protocol.eFrameSize.ThreeGroups
                Else
                    frameSize = Protocol.eFrameSize.TwoGroups
                End If
            End If
            inventoryMessage = New SResp_SystemInventoryStatus
            ' The inventory is built in both modes, because the group checks below still reject a
            ' file lacking position or groupType. It is raised only in simulation mode.
            inventoryMessage.FrameSize = frameSize
            ' The main assembly is always reported as Atmel.
            inventoryMessage.Main = Protocol.eMainAssemblyFlash.Atmel

            groupNodeList = mDoc.GetElementsByTagName("inputGroup")
            For Each xmlNode In groupNodeList

                ' get group position
                xmlSourceNode = xmlNode.SelectSingleNode("position")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("Input group position entry missing")
                    Return False
                End If
                ' CInt rounds text with a fraction, rounding halves to even: "2.6" becomes 3 and
                ' "2.5" becomes 2. Non-numeric text throws into the Catch.
                groupPosition = CInt(xmlSourceNode.InnerText)

                ' Get the group type
                xmlSourceNode = xmlNode.SelectSingleNode("groupType")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("groupType entry missing from configuration file")
                    Return False
                End If
                Dim foundAnInput As Boolean = True     ' assume that there is a connected input
                ' Both "notPresent" and unrecognised text end up as NotInstalled.
                Select Case xmlSourceNode.InnerText
                    Case "analogMicLine"
                        assemblyType = Protocol.eAssemblies.MicPre
                    Case "analogLine"
                        assemblyType = Protocol.eAssemblies.Analog
                    Case "digitalAES"
                        assemblyType = Protocol.eAssemblies.Digital
                    Case "digitalUSBAES"
                        assemblyType = Protocol.eAssemblies.USB
                    Case "notPresent"
                        assemblyType = Protocol.eAssemblies.NotInstalled
                        foundAnInput = False
                    Case Else
                        assemblyType = Protocol.eAssemblies.NotInstalled
                End Select

                ' Positions 1 to 3 fill the matching slot, and any other position is ignored. When
                ' two groups share a position the later one wins, and slots no group names keep
                ' the message's defaults. Position 3 is forced to NotInstalled on a two-group
                ' frame: inGroupQty 2 with a position-3 "analogLine" group still reports slot 3 as
                ' NotInstalled.
                Select Case groupPosition
                    Case 1
                        If Not foundAnInput Then
                            inventoryMessage.AudioAssy_1 = Protocol.eAssemblies.NotInstalled
                        Else
                            inventoryMessage.AudioAssy_1 = assemblyType
                        End If
                    Case 2
                        If Not foundAnInput Then
                            inventoryMessage.AudioAssy_2 = Protocol.eAssemblies.NotInstalled
                        Else
                            inventoryMessage.AudioAssy_2 = assemblyType
                        End If
                    Case 3
                        If frameSize = Jalvelin.Oasis.Protocol.eFrameSize.TwoGroups Then
                            inventoryMessage.AudioAssy_3 = Protocol.eAssemblies.NotInstalled
                        Else
                            If Not foundAnInput Then
                                inventoryMessage.AudioAssy_3 = Protocol.eAssemblies.NotInstalled
                            Else
                                inventoryMessage.AudioAssy_3 = assemblyType
                            End If
                        End If
                End Select
            Next
            If SimulationMode Then
                RaiseEvent ConfigurationData(Me, inventoryMessage)
            End If

            '***************************************************************
            ' BUILD CHANNEL RELATED MESSAGES
            '***************************************************************

            For Each xmlNode In groupNodeList
                Dim channelNodeList As XmlNodeList
                Dim channelWorkingNode As XmlNode
                Dim channelSourceNode As XmlNode
                Dim channelIndex As Byte
                Dim channelName As String
                Dim swapMessage As CMD_AudioInputControl_Swap
                Dim modalityMessage As CMD_AudioInputControl_Modality
                Dim lineLevelMessage As CMD_AudioInputControl_LineLevelTrim
                Dim muteLocationMessage As CMD_AudioInputControl_MuteLocation
                Dim logicMessage As CMD_AudioInputControl_LogicProperties
                Dim localLogicSelectMessage As CMD_AudioInputControl_LocalLogicSelect
                Dim sourceAndBehaviorMessage As CMD_AudioInputControl_SourceAndBehavior
                Dim micLevelMessage As CMD_AudioInputControl_MicLevelTrim

                ' The second pass walks the same inputGroup list in document order and builds the
                ' channel commands. position is read again because groupPosition still holds the
                ' last group's value from the first pass.
                xmlSourceNode = xmlNode.SelectSingleNode("position")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("No entry found in file for group position")
                    Return False
                Else
                    groupPosition = CInt(xmlNode.SelectSingleNode("position").InnerText)
                End If

                ' The first pass has already returned if any group lacked groupType, so this
                ' node exists. Here assemblyType only decides between mic and line trim.
                xmlSourceNode = xmlNode.SelectSingleNode("groupType")
                Select Case xmlSourceNode.InnerText
                    Case "analogMicLine"
                        assemblyType = Protocol.eAssemblies.MicPre
                    Case "analogLine"
                        assemblyType = Protocol.eAssemblies.Analog
                    Case "digitalAES"
                        assemblyType = Protocol.eAssemblies.Digital
                    Case "digitalUSBAES"
                        assemblyType = Protocol.eAssemblies.USB
                    Case Else
                        assemblyType = Protocol.eAssemblies.NotInstalled
                End Select
                ' get the channel nodes from this input group
                channelNodeList = xmlNode.SelectNodes("channel")
                ' build up all of the commands for one group
                ' each loop is one channel in the group
                For Each channelWorkingNode In channelNodeList
                    channelSourceNode = channelWorkingNode.SelectSingleNode("number")
                    If channelSourceNode Is Nothing Then
                        ReportConfigurationFileError("Channel number entry not found")
                        Return False
                    End If
                    ' The file numbers channels from 1, while the index used to build ChannelID
                    ' counts from 0, so "3" becomes index 2. Text that is not a base-10 number, or
                    ' a number above 255, throws into the Catch.
                    channelIndex = Convert.ToByte(channelSourceNode.InnerText, 10)
                    channelIndex -= 1

                    channelSourceNode = channelWorkingNode.SelectSingleNode("label")
                    If channelSourceNode Is Nothing Then
                        channelName = ""
                    Else
                        channelName = channelSourceNode.InnerText
                    End If

                    channelSourceNode = channelWorkingNode.SelectSingleNode("swap")
                    ' swap is optional. Any text other than the exact lowercase "false" turns
                    ' swapping on, so "False" or "no" give Swap True.
                    If Not channelSourceNode Is Nothing Then
                        swapMessage = New CMD_AudioInputControl_Swap
                        swapMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                        If channelSourceNode.InnerText = "false" Then
                            swapMessage.Swap = False
                        Else
                            swapMessage.Swap = True
                        End If
                        RaiseEvent ConfigurationData(Me, swapMessage)
                    End If

                    '***********************
                    ' Input Modality
                    channelSourceNode = channelWorkingNode.SelectSingleNode("modality/column1")
                    ' One modality message serves both columns. Column 1 fills and raises it with
                    ' Input_1; column 2 overwrites ChannelID, InputId and Modality and raises it
                    ' with Input_2. Either column may be absent, but a column present without a
                    ' mode child stops the pass.
                    modalityMessage = New CMD_AudioInputControl_Modality
                    If Not channelSourceNode Is Nothing Then
                        modalityMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                        modalityMessage.InputId = Protocol.eInputIDs.Input_1
                        If GetModality(channelSourceNode, modalityMessage) Then
                            RaiseEvent ConfigurationData(Me, modalityMessage)
                        Else
                            ReportConfigurationFileError("Mode entry missing for column 1 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        End If
                    End If

                    channelSourceNode = channelWorkingNode.SelectSingleNode("modality/column2")
                    If Not channelSourceNode Is Nothing Then
                        modalityMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                        modalityMessage.InputId = Protocol.eInputIDs.Input_2
                        If GetModality(channelSourceNode, modalityMessage) Then
                            RaiseEvent ConfigurationData(Me, modalityMessage)
                        Else
                            ReportConfigurationFileError("Mode entry missing for column 2 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        End If
                    End If


                    ' Level Adjustments ... handles both Line and Mic trim commands
                    lineLevelMessage = New CMD_AudioInputControl_LineLevelTrim
                    channelSourceNode = channelWorkingNode.SelectSingleNode("levelAdjust/column1")
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("levelAdjust/column1/level")
                        If Not channelSourceNode Is Nothing Then
                            ' Only column 1 of a mic group gets the mic trim command, which needs
                            ' no consumer entry and has no InputId. Column 1 of any other group
                            ' type, and column 2 of every group including mic groups, build the
                            ' line trim command with a consumer flag.
                            If (assemblyType = Protocol.eAssemblies.MicPre) Then
                                ' mic trim
                                micLevelMessage = New CMD_AudioInputControl_MicLevelTrim
                                micLevelMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                                ' level is parsed as a base-10 Int16 and then converted to Byte,
                                ' so "12" gives GainTrim 12. Non-numeric text throws
                                ' FormatException and text beyond the Int16 range throws
                                ' OverflowException; the Catch reports both.
                                micLevelMessage.GainTrim = CByte(Convert.ToInt16(channelSourceNode.InnerText, 10))
                                RaiseEvent ConfigurationData(Me, micLevelMessage)
                            Else    ' line level trim
                                lineLevelMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                                lineLevelMessage.InputId = Protocol.eInputIDs.Input_1
                                lineLevelMessage.GainTrim = CByte(Convert.ToInt16(channelSourceNode.InnerText, 10))
                                channelSourceNode = channelWorkingNode.SelectSingleNode("levelAdjust/column1/consumer")
                                If Not channelSourceNode Is Nothing Then
                                    ' Unlike GetBooleanEntry, CBool accepts both "true" and
                                    ' "True", and numeric text such as "0" or "1". Text like "yes"
                                    ' throws InvalidCastException, which the Catch reports.
                                    lineLevelMessage.ConsumerLevel = CBool(channelSourceNode.InnerText)
                                    RaiseEvent ConfigurationData(Me, lineLevelMessage)
                                Else
                                    ReportConfigurationFileError("Consumer entry missing for column 1 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                                    Return False
                                End If
                            End If
                        Else
                            ReportConfigurationFileError("Level entry missing for column 1 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        End If
                    End If
                    channelSourceNode = channelWorkingNode.SelectSingleNode("levelAdjust/column2")
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("levelAdjust/column2/level")
                        If Not channelSourceNode Is Nothing Then
                            ' Column 2 reuses the line trim message filled for column 1, replacing
                            ' ChannelID, InputId, GainTrim and ConsumerLevel before raising it.
                            lineLevelMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            lineLevelMessage.InputId = Protocol.eInputIDs.Input_2
                            lineLevelMessage.GainTrim = CByte(Convert.ToInt16(channelSourceNode.InnerText, 10))
                            channelSourceNode = channelWorkingNode.SelectSingleNode("levelAdjust/column2/consumer")
                            If Not channelSourceNode Is Nothing Then
                                lineLevelMessage.ConsumerLevel = CBool(channelSourceNode.InnerText)
                                RaiseEvent ConfigurationData(Me, lineLevelMessage)
                            Else
                                ReportConfigurationFileError("Consumer entry missing for column 2 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                                Return False
                            End If
                        Else
                            ReportConfigurationFileError("Level entry missing for column 2 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        End If
                    End If

                    ' MUTE LOCATION
                    muteLocationMessage = New CMD_AudioInputControl_MuteLocation
                    channelSourceNode = channelWorkingNode.SelectSingleNode("muteLocation/column1")
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("muteLocation/column1/mute")
                        If Not channelSourceNode Is Nothing Then
                            muteLocationMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            muteLocationMessage.InputId = Protocol.eInputIDs.Input_1
                            ' The match is exact and case-sensitive. Unknown text falls back to
                            ' NoMute, the same as "noMute", so "Studio" also gives NoMute.
                            Select Case channelSourceNode.InnerText
                                Case "controlRoom"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.ControlRoom
                                Case "studio"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.Studio
                                Case "noMute"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.NoMute
                                Case "micNoMute"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.MicBehaviorNoMute
                                Case Else
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.NoMute
                            End Select
                            RaiseEvent ConfigurationData(Me, muteLocationMessage)
                        Else
                            ReportConfigurationFileError("Mute entry missing for column 1 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        End If
                    End If
                    channelSourceNode = channelWorkingNode.SelectSingleNode("muteLocation/column2")
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("muteLocation/column2/mute")
                        If Not channelSourceNode Is Nothing Then
                            muteLocationMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            muteLocationMessage.InputId = Protocol.eInputIDs.Input_2
                            Select Case channelSourceNode.InnerText
                                Case "controlRoom"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.ControlRoom
                                Case "studio"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.Studio
                                Case "noMute"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.NoMute
                                Case "micNoMute"
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.MicBehaviorNoMute
                                Case Else
                                    muteLocationMessage.MuteLocation = Protocol.eMuteLocations.NoMute
                            End Select
                            RaiseEvent ConfigurationData(Me, muteLocationMessage)
                        Else
                            ReportConfigurationFileError("Mute entry missing for column 2 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        End If
                    End If

                    ' LOGIC
                    channelSourceNode = channelWorkingNode.SelectSingleNode("logic")
                    ' logic is optional, but once present it must hold localLogicIO. Its column1
                    ' and column2 children are each optional.
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("logic/localLogicIO")
                        If channelSourceNode Is Nothing Then
                            ReportConfigurationFileError("Local Logic I/O entry missing for channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        Else
                            localLogicSelectMessage = New CMD_AudioInputControl_LocalLogicSelect
                            localLogicSelectMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            ' Only the exact text "1" selects Input_1; anything else selects
                            ' Input_2.
                            If channelSourceNode.InnerText = "1" Then
                                localLogicSelectMessage.LocalLogicSelect = Protocol.eLocalLogicSelect.Input_1
                            Else
                                localLogicSelectMessage.LocalLogicSelect = Protocol.eLocalLogicSelect.Input_2
                            End If
                            RaiseEvent ConfigurationData(Me, localLogicSelectMessage)
                        End If

                        ' One logic message serves both columns. ChannelID and InputId are set
                        ' before GetLogicProperties runs, because it uses them to name the column
                        ' and channel in its error. It reports that error itself, so the caller
                        ' only returns False.
                        logicMessage = New CMD_AudioInputControl_LogicProperties
                        channelSourceNode = channelWorkingNode.SelectSingleNode("logic/column1")
                        If Not channelSourceNode Is Nothing Then
                            logicMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            logicMessage.InputId = Protocol.eInputIDs.Input_1
                            If GetLogicProperties(channelSourceNode, logicMessage) Then
                                RaiseEvent ConfigurationData(Me, logicMessage)
                            Else
                                Return False
                            End If
                        End If

                        channelSourceNode = channelWorkingNode.SelectSingleNode("logic/column2")
                        If Not channelSourceNode Is Nothing Then
                            logicMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            logicMessage.InputId = Protocol.eInputIDs.Input_2
                            If GetLogicProperties(channelSourceNode, logicMessage) Then
                                RaiseEvent ConfigurationData(Me, logicMessage)
                            Else
                                Return False
                            End If
                        End If

                    End If

                    ' Input sources and behaviors
                    sourceAndBehaviorMessage = New CMD_AudioInputControl_SourceAndBehavior

                    channelSourceNode = channelWorkingNode.SelectSingleNode("input/column1")
                    ' A column under input is optional, but when present it needs both source and
                    ' behavior. The message is raised only after both are read.
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("input/column1/source")
                        If channelSourceNode Is Nothing Then
                            ReportConfigurationFileError("Input source missing for column 1 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        Else
                            sourceAndBehaviorMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                            sourceAndBehaviorMessage.InputId = Protocol.eInputIDs.Input_1
                            sourceAndBehaviorMessage.Source = GetInputSource(channelSourceNode)
                        End If

                        channelSourceNode = channelWorkingNode.SelectSingleNode("input/column1/behavior")
                        If channelSourceNode Is Nothing Then
                            ReportConfigurationFileError("Input behavior missing for column 1 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        Else
                            sourceAndBehaviorMessage.Behavior = GetBehavior(channelSourceNode)
                        End If
                        RaiseEvent ConfigurationData(Me, sourceAndBehaviorMessage)
                    End If

                    ' ChannelID and InputId for column 2 are set even when input/column2 is
                    ' absent; nothing further is raised in that case. When it is present, Source
                    ' and Behavior both overwrite the column 1 values.
                    sourceAndBehaviorMessage.ChannelID = CByte(Protocol.BuildChannelIdFromChannelAndGroup(channelIndex, groupPosition))
                    sourceAndBehaviorMessage.InputId = Protocol.eInputIDs.Input_2
                    channelSourceNode = channelWorkingNode.SelectSingleNode("input/column2")
                    If Not channelSourceNode Is Nothing Then
                        channelSourceNode = channelWorkingNode.SelectSingleNode("input/column2/source")
                        If channelSourceNode Is Nothing Then
                            ReportConfigurationFileError("Input source missing for column 2 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        Else
                            sourceAndBehaviorMessage.Source = GetInputSource(channelSourceNode)
                        End If
                        channelSourceNode = channelWorkingNode.SelectSingleNode("input/column2/behavior")
                        If channelSourceNode Is Nothing Then
                            ReportConfigurationFileError("Input behavior missing for column 2 on channel " & Protocol.GetChannelNumberFromIndexAndGroup(channelIndex, groupPosition))
                            Return False
                        Else
                            sourceAndBehaviorMessage.Behavior = GetBehavior(channelSourceNode)
                        End If
                        RaiseEvent ConfigurationData(Me, sourceAndBehaviorMessage)
                    End If


                Next

            Next

        Catch ex As Exception
            ' Reached by any exception in the two group passes. ex.Message is appended so the
            ' report shows which conversion or node read failed.
            ReportConfigurationFileError("Input group or channel entry not readable" + vbCrLf + ex.Message)
            Return False
        End Try

        '***************************************************************
        ' BUILD THE MONITOR CONTROL MESSAGES 
        '***************************************************************

        cr_MonitorControlMessage = New CMD_ControlRoom_MonitorControl
        ' Everything from here on is outside the Try, and each section is optional.
        ' GetElementsByTagName takes the first element with that name anywhere in the document.
        ' When controlRoom exists, all six entries read below are required, and the message is
        ' raised only after the last of them is read.
        groupNodeList = mDoc.GetElementsByTagName("controlRoom")
        xmlNode = groupNodeList.Item(0)
        If Not xmlNode Is Nothing Then
            cr_MonitorControlMessage.Mode = GetMonitorMode(xmlNode)
            If cr_MonitorControlMessage.Mode = Protocol.eMonitorMode.NoEntry Then
                ReportConfigurationFileError("Control Room monitorMode entry is missing")
                Return False
            End If
            cr_MonitorControlMessage.OutputControl_A = GetOutputAssignment(xmlNode, "outputA")
            If cr_MonitorControlMessage.OutputControl_A = Protocol.eMonitorOutputs.NoEntry Then
                ReportConfigurationFileError("Control Room outputA entry is missing")
                Return False
            End If
            cr_MonitorControlMessage.OutputControl_B = GetOutputAssignment(xmlNode, "outputB")
            If cr_MonitorControlMessage.OutputControl_B = Protocol.eMonitorOutputs.NoEntry Then
                ReportConfigurationFileError("Control Room outputB entry is missing")
                Return False
            End If
            xmlSourceNode = xmlNode.SelectSingleNode("operatorHP")
            If xmlSourceNode Is Nothing Then
                ReportConfigurationFileError("Control Room operatorHP entry is missing")
                Return False
            Else
                ' Only exact texts match; an unknown operatorHP value gives CueMon, the same as
                ' "cue-mon".
                Select Case xmlSourceNode.InnerText
                    Case "cue-mon"
                        cr_MonitorControlMessage.AutoCue = Protocol.eHeadphonesAutoCue.CueMon
                    Case "cue"
                        cr_MonitorControlMessage.AutoCue = Protocol.eHeadphonesAutoCue.Cue
                    Case "defeat"
                        cr_MonitorControlMessage.AutoCue = Protocol.eHeadphonesAutoCue.Defeat
                    Case Else
                        cr_MonitorControlMessage.AutoCue = Protocol.eHeadphonesAutoCue.CueMon
                End Select

            End If

            xmlSourceNode = xmlNode.SelectSingleNode("talkbackInt")
            If xmlSourceNode Is Nothing Then
                ReportConfigurationFileError("Control Room talkbackInt entry is missing")
                Return False
            Else
                ' Only the exact lowercase "true" sets the flag; any other text, including "True",
                ' gives False. CueInMeter2 and remFader below follow the same rule.
                cr_MonitorControlMessage.TalkbackInterrupt = (xmlSourceNode.InnerText = "true")
            End If
            xmlSourceNode = xmlNode.SelectSingleNode("CueInMeter2")
            If xmlSourceNode Is Nothing Then
                ReportConfigurationFileError("Control Room CueInMeter2 entry is missing")
                Return False
            Else
                cr_MonitorControlMessage.CueInMeter2 = (xmlSourceNode.InnerText = "true")
                RaiseEvent ConfigurationData(Me, cr_MonitorControlMessage)
            End If
        End If

        st_MonitorControlMessage = New CMD_Studio_MonitorControl
        ' Follows the same pattern as the control room. If a studio element exists, monitorMode,
        ' outputA, outputB and remFader are all required, and the message is raised after remFader
        ' is read.
        groupNodeList = mDoc.GetElementsByTagName("studio")
        xmlNode = groupNodeList.Item(0)
        If Not xmlNode Is Nothing Then
            st_MonitorControlMessage.Mode = GetMonitorMode(xmlNode)
            If st_MonitorControlMessage.Mode = Protocol.eMonitorMode.NoEntry Then
                ReportConfigurationFileError("Studio Monitor monitorMode entry is missing")
                Return False
            End If
            st_MonitorControlMessage.OutputControl_A = GetOutputAssignment(xmlNode, "outputA")
            If st_MonitorControlMessage.OutputControl_A = Protocol.eMonitorOutputs.NoEntry Then
                ReportConfigurationFileError("Studio Monitor outputA entry is missing")
                Return False
            End If
            st_MonitorControlMessage.OutputControl_B = GetOutputAssignment(xmlNode, "outputB")
            If st_MonitorControlMessage.OutputControl_B = Protocol.eMonitorOutputs.NoEntry Then
                ReportConfigurationFileError("Studio Monitor outputB entry is missing")
                Return False
            End If
            xmlSourceNode = xmlNode.SelectSingleNode("remFader")
            If xmlSourceNode Is Nothing Then
                ReportConfigurationFileError("Studio Monitor remFader entry is missing")
                Return False
            Else
                st_MonitorControlMessage.EnableRemoteFader = (xmlSourceNode.InnerText = "true")
                RaiseEvent ConfigurationData(Me, st_MonitorControlMessage)
            End If
        End If

        externalIoMessage = New CMD_ExternalIO
        groupNodeList = mDoc.GetElementsByTagName("external")
        xmlNode = groupNodeList.Item(0)
        ' inputs and outputs are read independently, but the external I/O message is raised only
        ' from the outputs branch. A file with inputs but no outputs raises nothing for this
        ' section.
        If Not xmlNode Is Nothing Then
            xmlNode = xmlNode.SelectSingleNode("inputs")
            If Not xmlNode Is Nothing Then
                xmlSourceNode = xmlNode.SelectSingleNode("extInput1")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("External entry extInput1 is missing")
                    Return False
                Else
                    ' External inputs combine as flags. Any text other than "local" selects
                    ' the input, so both inputs non-local give Input_1 + Input_2. If
                    ' inputs is absent, ExternalInputs keeps its default.
                    If xmlSourceNode.InnerText <> "local" Then
                        externalIoMessage.ExternalInputs = Protocol.eExternalInputs.Input_1
                    End If
                End If
                xmlSourceNode = xmlNode.SelectSingleNode("extInput2")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("External entry extInput2 is missing")
                    Return False
                Else
                    If xmlSourceNode.InnerText <> "local" Then
                        externalIoMessage.ExternalInputs += Protocol.eExternalInputs.Input_2
                    End If
                End If
            End If
            ' xmlNode was moved to the inputs child above, so the external element is fetched
            ' again before looking for outputs.
            xmlNode = groupNodeList.Item(0)
            xmlNode = xmlNode.SelectSingleNode("outputs")
            If Not xmlNode Is Nothing Then
                xmlSourceNode = xmlNode.SelectSingleNode("usbSource")
                If Not xmlSourceNode Is Nothing Then
                    ' Only exact texts match; an unknown usbSource gives Telrec, the same as
                    ' "telrec".
                    Select Case xmlSourceNode.InnerText
                        Case "none"
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.NotAssigned
                        Case "pgm1"
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.Program1
                        Case "pgm2"
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.Program2
                        Case "mm1"
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.MixMinus1
                        Case "mm2"
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.MixMinus2
                        Case "telrec"
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.Telrec
                        Case Else
                            externalIoMessage.USBRecordSource = Protocol.eUSBRecordSources.Telrec
                    End Select
                    RaiseEvent ConfigurationData(Me, externalIoMessage)
                Else
                    ReportConfigurationFileError("External output usbSource is missing")
                    Return False
                End If
            End If
        End If

        '----------------------------------------------------------------------------
        ' telco control
        telcoControlMessage = New CMD_TelcoControl
        ' permissionReport also has a telco child, and a saved file writes it first, so the
        ' telco section is the telco element that holds offlineMix.
        groupNodeList = mDoc.SelectNodes("//telco[offlineMix]")
        xmlNode = groupNodeList.Item(0)
        If Not xmlNode Is Nothing Then

            xmlSourceNode = xmlNode.SelectSingleNode("offlineMix")
            ' Without offlineMix no telco message is raised. When offlineMix is present,
            ' autoFoldback and OLPost are both required.
            If Not xmlSourceNode Is Nothing Then
                xmlSourceNode = xmlNode.SelectSingleNode("offlineMix/autoFoldback")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("Telco autoFoldback entry missing")
                    Return False
                End If

                ' Control is built as a sum of flags starting from this assignment, and only the
                ' exact text "true" counts. autoFoldback "true" with OLPost "false" gives
                ' AutoFoldback. Both "true" give AutoFoldback + OLPost, and neither gives 0.
                telcoControlMessage.Control = If(xmlSourceNode.InnerText = "true", Protocol.eTelcoControl.AutoFoldback, 0)
                xmlSourceNode = xmlNode.SelectSingleNode("offlineMix/OLPost")
                If xmlSourceNode Is Nothing Then
                    ReportConfigurationFileError("Telco OLPost entry missing")
                    Return False
                End If
                telcoControlMessage.Control += If(xmlSourceNode.InnerText = "true", Protocol.eTelcoControl.OLPost, 0)
                RaiseEvent ConfigurationData(Me, telcoControlMessage)
            End If
        End If

        '---------------------------------------------------------------------------
        ' Program Output Modality
        Dim programOutModalityMessage As CMD_ProgramOutputModality
        Dim digitalSampleRate As CMD_DigitalOutputSampleRate

        groupNodeList = mDoc.GetElementsByTagName("programOut")
        xmlNode = groupNodeList.Item(0)
        If Not xmlNode Is Nothing Then
            programOutModalityMessage = New CMD_ProgramOutputModality
            ' modality and sampleRate under programOut are each optional and handled separately. A
            ' valid modality is raised before the sample rates are looked at. pgm1 is checked
            ' before pgm2 is read.
            xmlSourceNode = xmlNode.SelectSingleNode("modality")
            If Not xmlSourceNode Is Nothing Then
                programOutModalityMessage.Program1 = GetProgramOutputModality(xmlSourceNode, "pgm1")
                If programOutModalityMessage.Program1 <> Protocol.eAudioMode.notSet Then
                    programOutModalityMessage.Program2 = GetProgramOutputModality(xmlSourceNode, "pgm2")
                    If programOutModalityMessage.Program2 <> Protocol.eAudioMode.notSet Then
                        RaiseEvent ConfigurationData(Me, programOutModalityMessage)
                    Else
                        ReportConfigurationFileError("Program Output Modality for pgm2 entry missing")
                        Return False
                    End If
                Else
                    ReportConfigurationFileError("Program Output Modality for pgm1 entry missing")
                    Return False
                End If
            End If
            '---------------------------------------------------------------------------
            ' Program digital output sample rate
            digitalSampleRate = New CMD_DigitalOutputSampleRate
            ' xmlNode now points at the sampleRate child instead of the programOut element.
            xmlNode = xmlNode.SelectSingleNode("sampleRate")
            If Not xmlNode Is Nothing Then
                digitalSampleRate.Program1 = GetDigitalOutputSampleRate(xmlNode, "pgm1")
                ' GetDigitalOutputSampleRate has already reported the missing entry, so only the
                ' return is needed. pgm2 is not read when pgm1 is missing.
                If digitalSampleRate.Program1 = Protocol.eSampleRates.NotSet Then
                    Return False
                End If
                digitalSampleRate.Program2 = GetDigitalOutputSampleRate(xmlNode, "pgm2")
                If digitalSampleRate.Program2 = Protocol.eSampleRates.NotSet Then
                    Return False
                End If
                RaiseEvent ConfigurationData(Me, digitalSampleRate)
            End If
        End If

        ' Reached when no check failed, including files that lack some or all of the optional
        ' sections.
        Return True


    End Function
    ''' <summary>
    ''' Fills only Modality; the caller sets ChannelID and InputId before calling. Returns False
    ''' only when the mode child is missing. The match is case-sensitive, and unknown text gives
    ''' Left, the same as "l".
    ''' </summary>
    Private Function GetModality(ByRef xmlChannelWorkingNode As XmlNode, ByRef oModalityMessage As CMD_AudioInputControl_Modality) As Boolean
        Dim channelSourceNode As XmlNode

        channelSourceNode = xmlChannelWorkingNode.SelectSingleNode("mode")
        If channelSourceNode Is Nothing Then
            Return False
        Else
            Select Case channelSourceNode.InnerText
                Case "l"
                    oModalityMessage.Modality = Protocol.eModalities.Left
                Case "r"
                    oModalityMessage.Modality = Protocol.eModalities.Right
                Case "lr"
                    oModalityMessage.Modality = Protocol.eModalities.LeftRight
                Case "split"
                    oModalityMessage.Modality = Protocol.eModalities.Split
                Case "stereo"
                    oModalityMessage.Modality = Protocol.eModalities.Stereo
                Case "inactive"
                    oModalityMessage.Modality = Protocol.eModalities.Inactive
                Case Else
                    oModalityMessage.Modality = Protocol.eModalities.Left
            End Select
            Return True
        End If
    End Function
    ''' <summary>
    ''' Returns "" both for a missing child and for one with no text. GetLogicProperties therefore
    ''' treats an empty element such as &lt;noSS/&gt; as missing.
    ''' </summary>
    Private Function GetThisNodeInnerText(ByVal oParent As XmlNode, ByVal theName As String) As String
        Dim returnText As String
        Dim xmlSourceNode As XmlNode

        returnText = ""
        xmlSourceNode = oParent.SelectSingleNode(theName)
        If Not xmlSourceNode Is Nothing Then
            returnText = xmlSourceNode.InnerText
        End If
        Return returnText
    End Function
    ''' <summary>
    ''' Builds LogicProperties as a sum of flags, starting from 0. For example, ignoreCmds and
    ''' faderStart "true" with the rest "false" give IgnoreCommands + FaderStart. Only the
    ''' exact text "true" sets a flag; any other non-empty text counts as false.
    ''' </summary>
    Private Function GetLogicProperties(ByRef xmlChannelWorkingNode As XmlNode, ByRef oLogicPropertiesMessage As CMD_AudioInputControl_LogicProperties) As Boolean
        Dim bEntryFound As Boolean = False
        Dim missingEntry As String = ""
        Dim sourceText As String
        Dim inputNumber As String

        ' The caller reuses one message for both columns, so this reset keeps column 1 flags out
        ' of column 2. After the reset each flag is added at most once.
        oLogicPropertiesMessage.LogicProperties = 0
        ' The seven entries are checked in fixed order, and the first empty or missing one stops
        ' the chain. With noSS missing, the report names noSS. The flags already added for
        ' ignoreCmds, extReady and timerEnable stay in the message, which the caller then does not
        ' raise.
        sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "ignoreCmds")
        If sourceText = "" Then
            missingEntry = "ignoreCmds"
        Else

            If sourceText = "true" Then
                oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.IgnoreCommands
            End If
            sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "extReady")
            If sourceText = "" Then
                missingEntry = "extReady"
            Else

                If sourceText = "true" Then
                    oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.ExternalReady
                End If
                sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "timerEnable")
                If sourceText = "" Then
                    missingEntry = "timerEnable"
                Else

                    If sourceText = "true" Then
                        oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.TimerEnable
                    End If
                    sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "noSS")
                    If sourceText = "" Then
                        missingEntry = "noSS"
                    Else

                        If sourceText = "true" Then
                            oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.NoStartStop
                        End If
                        sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "extSS")
                        If sourceText = "" Then
                            missingEntry = "extSS"
                        Else

                            If sourceText = "true" Then
                                oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.ExtStartStop
                            End If
                            sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "multiSS")
                            If sourceText = "" Then
                                missingEntry = "multiSS"
                            Else

                                If sourceText = "true" Then
                                    oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.MultiStartStop
                                End If
                                sourceText = GetThisNodeInnerText(xmlChannelWorkingNode, "faderStart")
                                If sourceText = "" Then
                                    missingEntry = "faderStart"
                                Else

                                    If sourceText = "true" Then
                                        oLogicPropertiesMessage.LogicProperties += Protocol.eLogicProperties.FaderStart
                                    End If
                                    bEntryFound = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If Not bEntryFound Then
            ' The column number comes from InputId, so the caller must set InputId and ChannelID
            ' before calling for the report to name the right column and channel.
            inputNumber = If(oLogicPropertiesMessage.InputId = Protocol.eInputIDs.Input_1, "1", "2")
            ReportConfigurationFileError("Entry " + missingEntry + " is missing for column " + inputNumber + " on channel " & Protocol.GetChannelNumberFromChannelIdentifier(oLogicPropertiesMessage.ChannelID))
        End If
        Return bEntryFound
    End Function
End Class
