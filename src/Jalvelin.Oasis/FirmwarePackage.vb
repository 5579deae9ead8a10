Option Explicit On 

Imports System.IO
Imports System.IO.Path
Imports System.Xml
Imports System.Xml.XPath
Imports Ionic.Zip
Imports Ionic.Zlib
Imports Jalvelin.Common

''' <summary>
''' 	<para>Encapsulates a Firmware package</para>
''' </summary>
''' <remarks>
''' 	<para>The Constructor requires the filename of a
''' 	firmware package. It will parse the XML Payload and present
''' 	methods to extract any portion of the Firmware. 
''' </para>
''' </remarks>
Public Class FirmwarePackage

#Region "Declarations, Events and Constants"
	Public Enum eFileSequence

		Start = -1
		Idle = -2
		[Stop] = -3
		Main = 0
		Main_Channel
		Main_ControlRoom
		Main_Studio
		Main_MixMinus
		Main_Spare
		Audio
		Logic
		Control_Panel
		Meter
	End Enum

	''' <summary>
	''' Start addresses on the AMD29LV160_DUAL layout. Channel, ControlRoom and Studio are 135168
	''' bytes apart, for example 2297856 - 2162688 = 135168.
	''' </summary>
	Private Enum eMainFilesStartOffsets
		Main = 0
		Main_Channel = 2162688
		Main_ControlRoom = 2297856
		Main_Studio = 2433024
		Main_MixMinus = 2568192
		Main_Spare = 2703360
	End Enum

	''' <summary>
	''' Start addresses used when the main assembly is not AMD29LV160_DUAL. From Main_Channel
	''' onwards, each image starts 65536 bytes after the previous one, for example 2162688 - 2097152
	''' = 65536.
	''' </summary>
	Private Enum eMainFilesStartOffsetsNumonyx
		Main = 0
		Main_Channel = 2097152
		Main_ControlRoom = 2162688
		Main_Studio = 2228224
		Main_MixMinus = 2293760
		Main_Spare = 2359296
	End Enum

	''' <summary>
	''' SegmentSize values passed to the updater for the NUMONYX layout. The AMD layout passes 0
	''' instead.
	''' </summary>
	Private Enum eNumonyxSegmentSizes
		Main = 23
		Main_Channel = 1
		Main_ControlRoom = 1
		Main_Studio = 1
		Main_MixMinus = 1
		Main_Spare = 1
	End Enum

	Public Event FileProgress(ByRef TheFile As FirmwareFile, ByVal e As FPGAUpdateEventArgs)
	Public Event ResetFPGA()

#End Region

#Region "Class Variables"
	Private mValid As Boolean = False
	Private mFiles As SortedList(Of FirmwareFile.FileIdentifiers, FirmwareFile)

	Private mFileSpec As String

	Private mMain As FirmwareFile
	Private mChannel As FirmwareFile
	Private mControlRoom As FirmwareFile
	Private mStudio As FirmwareFile
	Private mMixMinus As FirmwareFile
	Private mExp As FirmwareFile

	Private mAudio_USB As FirmwareFile

	Private mLogic As FirmwareFile

	Private mControlSurface As FirmwareFile

	Private mMeters As FirmwareFile
	Private mUseMeterCode As Boolean = True

	Private mPayLoad As XmlDocument
	Private mPackage As ZipFile

#End Region

#Region "Constructor"
	''' <summary>
	'''	<para>Constructor that accepts the name of a Firmware package file to open</para>
	''' </summary>
	Public Sub New(ByRef thePackage As String, Optional ByVal Updater As CFPGAUpdate = Nothing)
		' Program starts from Idle, which flashes the main image first.
		State = eFileSequence.Idle
		mFiles = New SortedList(Of FirmwareFile.FileIdentifiers, FirmwareFile)
		If File.Exists(thePackage) Then
			mUpdater = Updater
			mFileSpec = thePackage
			Dim files As ICollection
			Try

				mPackage = New ZipFile(thePackage)

			Catch ex As Exception
				MsgBox("Bad ZIP file", MsgBoxStyle.Critical)
				Exit Sub

			End Try

			' If the file does not exist or the ZIP cannot be opened, mPackage stays Nothing and
			' Valid stays False. Check Valid before calling Open.
			files = mPackage.SelectEntries("*.xml")
			If files.Count Then
				' There should be one, and only one payload xml file in each package
				' get the payload Xml file and parse it
				For Each file As ZipEntry In files
					Dim present As Boolean = False
					If file.FileName = "Firmware Payload.xml" Then
						' found a package installer
						Dim ms As New MemoryStream()
						file.Extract(ms)
						ms.Seek(0, SeekOrigin.Begin)
						mPayLoad = New XmlDocument()
						mPayLoad.Load(ms)
						' get the payload / main group
						Dim FileNames As XmlNodeList = mPayLoad.SelectNodes("payload/main")
						' The payload XML must contain each section (main, audioInput, logicInput,
						' controlSurface, meters). Only the child elements inside a section are
						' optional.
						Dim Item As XmlNode = FileNames(0)
						Dim tmpNode As XmlNode = Item.SelectSingleNode("main")

						Dim imageEntry As ZipEntry

						' each define the filenames, and if the file is present in the package
						' and create a new FirmwareFile
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("main/" & tmpNode.InnerText)
							' present records whether the named image really exists in the package
							' folder. A FirmwareFile is created either way.
							present = (imageEntry IsNot Nothing)
							mMain = New FirmwareFile(tmpNode.InnerText, "payload/main", FirmwareFile.FileIdentifiers.eMain, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eMain, mMain)
						End If

						tmpNode = Item.SelectSingleNode("channel")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("main/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mChannel = New FirmwareFile(tmpNode.InnerText, "payload/main", FirmwareFile.FileIdentifiers.eChannel, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eChannel, mChannel)
						End If

						tmpNode = Item.SelectSingleNode("controlRoom")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("main/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mControlRoom = New FirmwareFile(tmpNode.InnerText, "payload/main", FirmwareFile.FileIdentifiers.eControlRoom, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eControlRoom, mControlRoom)
						End If

						tmpNode = Item.SelectSingleNode("studio")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("main/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mStudio = New FirmwareFile(tmpNode.InnerText, "payload/main", FirmwareFile.FileIdentifiers.eStudio, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eStudio, mStudio)
						End If

						tmpNode = Item.SelectSingleNode("mixMinus")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("main/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mMixMinus = New FirmwareFile(tmpNode.InnerText, "payload/main", FirmwareFile.FileIdentifiers.eMixMinus, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eMixMinus, mMixMinus)
						End If

						tmpNode = Item.SelectSingleNode("expansion")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("main/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mExp = New FirmwareFile(tmpNode.InnerText, "payload/main", FirmwareFile.FileIdentifiers.eExpansion, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eExpansion, mExp)
						End If

						FileNames = mPayLoad.SelectNodes("payload/audioInput")
						Item = FileNames(0)

						tmpNode = Item.SelectSingleNode("usb")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("audioInput/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mAudio_USB = New FirmwareFile(tmpNode.InnerText, "payload/audioInput", FirmwareFile.FileIdentifiers.eAudioUSB, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eAudioUSB, mAudio_USB)
						End If

						FileNames = mPayLoad.SelectNodes("payload/logicInput")
						Item = FileNames(0)

						tmpNode = Item.SelectSingleNode("logic")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("logicInput/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mLogic = New FirmwareFile(tmpNode.InnerText, "payload/logicInput", FirmwareFile.FileIdentifiers.eLogic, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eLogic, mLogic)
						End If


						FileNames = mPayLoad.SelectNodes("payload/controlSurface")
						Item = FileNames(0)

						tmpNode = Item.SelectSingleNode("control")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("controlSurface/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mControlSurface = New FirmwareFile(tmpNode.InnerText, "payload/controlSurface", FirmwareFile.FileIdentifiers.eControlSurface, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eControlSurface, mControlSurface)
						End If

						FileNames = mPayLoad.SelectNodes("payload/meters")
						Item = FileNames(0)

						tmpNode = Item.SelectSingleNode("meter")
						If Not tmpNode Is Nothing Then
							imageEntry = mPackage.Item("meters/" & tmpNode.InnerText)
							present = (imageEntry IsNot Nothing)
							mMeters = New FirmwareFile(tmpNode.InnerText, "payload/meters", FirmwareFile.FileIdentifiers.eMeter, present)
							mFiles.Add(FirmwareFile.FileIdentifiers.eMeter, mMeters)
						End If


						' Only the first payload XML entry is parsed; any later one is ignored.
						Exit For


					End If


				Next

				' we have the payload object so pull out the filesnames
				mValid = True

			Else
				mValid = False

			End If

		End If
	End Sub

#End Region

#Region "Public Methods"
	''' <summary>
	'''	Inflates a file from an open ZIP package
	''' </summary>
	''' <param name="firmwareFile">File to extract and return a Stream object</param>
	''' <returns>The file as a stream object.</returns>
	''' <remarks>
	''' Use the Copy Stream to get to the data data
	''' </remarks>
	Public Function Open(ByVal firmwareFile As FirmwareFile) As Stream
		Dim files As ICollection
		Dim firmwareStream As New MemoryStream

		' check the file info object
		If firmwareFile Is Nothing Then
			' no file info was passed to method
			Return Nothing
		End If

		' An empty Filename returns Nothing, which Program also treats as a skip.
		If firmwareFile.Filename <> "" Then
			' get the package
			' only one file for this
			If Not firmwareFile.IsBinary Then
				files = mPackage.SelectEntries(firmwareFile.Filename)
				For Each file As ZipEntry In files
					Dim ms As New MemoryStream()
					file.Extract(ms)
					ms.Seek(0, SeekOrigin.Begin)
					Dim sr As New System.IO.StreamReader(ms)
					Try
						Dim IntelHex As New IntelHexFile(sr, firmwareStream)
						firmwareStream.Seek(0, SeekOrigin.Begin)
						Exit For
					Catch ex As Exception
						' something wrong with the file
					End Try
				Next

			Else
				' Binary images are copied as stored. Only the first matching entry is used.
				files = mPackage.SelectEntries(firmwareFile.Filename)
				For Each file As ZipEntry In files
					file.Extract(firmwareStream)
					firmwareStream.Seek(0, SeekOrigin.Begin)
					Exit For
				Next
			End If
		Else
			' path specified does not exist
			Return Nothing
		End If
		' When no entry matches, the stream returned is empty rather than Nothing.
		Return firmwareStream
	End Function

	''' <summary>
	''' Returns the sequence to Idle, so the next Program call starts again from the main image.
	''' </summary>
	Public Sub ResetState()
		State = eFileSequence.Idle
	End Sub

	''' <summary>
	''' Steps one board image per call. Each case moves State on before it starts the updater, so
	''' the Complete event that comes back through HandleUpdaterEvents resumes at the next
	''' step. When a step has nothing to flash, it calls itself at once to skip ahead; the chain
	''' ends at Stop, which starts nothing.
	''' </summary>
	Public Sub Program()

		If Not mUpdater Is Nothing Then
			Dim CreateAssemblyInventory As Boolean = False
			Dim BoardSelect As eBoardSelect_2
			Dim NextBoardSelectValue As eBoardSelect_2
			Dim offset As Integer
			Dim ChipType As eChipType
			' Inventory must be set before Program runs, because the chip type and the logic and
			' audio steps read it. Only Atmel selects the AMD layout; any other flash
			' value uses the NUMONYX offsets and segment sizes.
			If mInventory.MainAssemblyFlash = Protocol.eMainAssemblyFlash.Atmel Then
				ChipType = eChipType.FLASH_16MB
			Else
				ChipType = eChipType.FLASH_32MB_Numonyx
			End If

			Select Case State
				Case eFileSequence.Idle
					State = eFileSequence.Main_Channel
					' mCurrentFile is set before StartUpdate, so progress events raised during the
					' update are tagged with this file.
					mCurrentFile = mMain


					Dim FirmwareStream As System.IO.Stream = Open(mMain)
					If Not FirmwareStream Is Nothing Then
						' An empty stream means the image is missing or unreadable, and the step
						' is skipped.
						If FirmwareStream.Length > 0 Then
							If ChipType = eChipType.FLASH_16MB Then
								mUpdater.SegmentSize = 0
								offset = eMainFilesStartOffsets.Main
							Else
								mUpdater.SegmentSize = eNumonyxSegmentSizes.Main
								offset = eMainFilesStartOffsetsNumonyx.Main
							End If
							mUpdater.StartUpdate(eBoardSelect_1.MainSPI, 0, ChipType, FirmwareStream, offset)
						Else
							Program()
						End If

					Else
						Program()
					End If


				Case eFileSequence.Main_Channel
					State = eFileSequence.Main_ControlRoom
					mCurrentFile = mChannel
					Dim FirmwareStream As System.IO.Stream = Open(mChannel)
					If ChipType = eChipType.FLASH_32MB_Numonyx Then
						offset = eMainFilesStartOffsetsNumonyx.Main_Channel
						mUpdater.SegmentSize = eNumonyxSegmentSizes.Main_Channel
					Else
						offset = eMainFilesStartOffsets.Main_Channel
						mUpdater.SegmentSize = 0
					End If
					If Not FirmwareStream Is Nothing Then
						If FirmwareStream.Length > 0 Then
							mUpdater.StartUpdate(eBoardSelect_1.MainSPI, 0, ChipType, FirmwareStream, offset)
						Else
							Program()
						End If
					Else
						Program()
					End If

				Case eFileSequence.Main_ControlRoom
					State = eFileSequence.Main_Studio
					mCurrentFile = mControlRoom
					Dim FirmwareStream As System.IO.Stream = Open(mControlRoom)
					If ChipType = eChipType.FLASH_32MB_Numonyx Then
						offset = eMainFilesStartOffsetsNumonyx.Main_ControlRoom
						mUpdater.SegmentSize = eNumonyxSegmentSizes.Main_ControlRoom
					Else
						offset = eMainFilesStartOffsets.Main_ControlRoom
						mUpdater.SegmentSize = 0
					End If
					If Not FirmwareStream Is Nothing Then
						If FirmwareStream.Length > 0 Then
							mUpdater.StartUpdate(eBoardSelect_1.MainSPI, 0, ChipType, FirmwareStream, offset)
						Else
							Program()
						End If
					Else
						Program()
					End If

				Case eFileSequence.Main_Studio
					State = eFileSequence.Main_MixMinus
					mCurrentFile = mStudio
					Dim FirmwareStream As System.IO.Stream = Open(mStudio)
					If ChipType = eChipType.FLASH_32MB_Numonyx Then
						offset = eMainFilesStartOffsetsNumonyx.Main_Studio
						mUpdater.SegmentSize = eNumonyxSegmentSizes.Main_Studio
					Else
						offset = eMainFilesStartOffsets.Main_Studio
						mUpdater.SegmentSize = 0
					End If
					If Not FirmwareStream Is Nothing Then
						If FirmwareStream.Length > 0 Then
							mUpdater.StartUpdate(eBoardSelect_1.MainSPI, 0, ChipType, FirmwareStream, offset)
						Else
							Program()
						End If
					Else
						Program()
					End If

				Case eFileSequence.Main_MixMinus
					State = eFileSequence.Logic
					' Seeds the logic card loop, which walks Logic_1, Logic_2 and Logic_3 through
					' mAssemblyNumber while State stays Logic.
					mAssemblyNumber = eBoardSelect_2.Logic_1
					mCurrentFile = mMixMinus
					Dim FirmwareStream As System.IO.Stream = Open(mMixMinus)
					If ChipType = eChipType.FLASH_32MB_Numonyx Then
						offset = eMainFilesStartOffsetsNumonyx.Main_MixMinus
						mUpdater.SegmentSize = eNumonyxSegmentSizes.Main_MixMinus
					Else
						offset = eMainFilesStartOffsets.Main_MixMinus
						mUpdater.SegmentSize = 0
					End If
					If Not FirmwareStream Is Nothing Then
						If FirmwareStream.Length > 0 Then
							mUpdater.StartUpdate(eBoardSelect_1.MainSPI, 0, ChipType, FirmwareStream, offset)
						Else
							Program()
						End If
					Else
						Program()
					End If

				Case eFileSequence.Logic

#Region " Logic Assy Update"
					' Once firmware is passed switch is based on and Inventory Item
					' The card IDs in the inventory item list are reverse order to 
					' firmware ID order of cards.  Some card Id logic does not
					' have a (dropdown) selection menu and therefore does not appear in
					' card order listing.  THIS IS THE REAL PROGRAMMING REASON FOR THE uCard Inventory list.
					Select Case mAssemblyNumber
						Case eBoardSelect_2.Logic_1 'mAssemblyNumber = 8 implicitly
							BoardSelect = eBoardSelect_2.Logic_1
							If mInventory.LogicAssemblies(0) <> Protocol.eAssemblies.NotInstalled Then
								CreateAssemblyInventory = True
							End If
							NextBoardSelectValue = eBoardSelect_2.Logic_2
						Case eBoardSelect_2.Logic_2
							BoardSelect = eBoardSelect_2.Logic_2
							If mInventory.LogicAssemblies(1) <> Protocol.eAssemblies.NotInstalled Then
								CreateAssemblyInventory = True
							End If
							NextBoardSelectValue = eBoardSelect_2.Logic_3
						Case eBoardSelect_2.Logic_3
							BoardSelect = eBoardSelect_2.Logic_3
							If mInventory.LogicAssemblies(2) <> Protocol.eAssemblies.NotInstalled Then
								CreateAssemblyInventory = True
							End If

							' The code below hacks the switch to replace 
							' mAssemblyNumber = 32 being the next uCard with what
							' will work given the current code base.  
							'
							State = eFileSequence.Audio
							NextBoardSelectValue = eBoardSelect_2.Audio_1
					End Select

#End Region

					mCurrentFile = mLogic
					Dim FirmwareStream As System.IO.Stream = Open(mLogic)
					' A card is flashed only when the inventory reports one in that slot. In every
					' branch mAssemblyNumber moves to the next slot, so an empty slot or an empty
					' image never stalls the loop.
					If Not FirmwareStream Is Nothing And CreateAssemblyInventory Then
						If FirmwareStream.Length > 0 Then
							' Card, control surface and meter boards all use a segment size of
							' 100.
							mUpdater.SegmentSize = 100
							mUpdater.StartUpdate(0, BoardSelect, eChipType.FLASH_2MB, FirmwareStream, 0)
							mAssemblyNumber = NextBoardSelectValue
						Else
							mAssemblyNumber = NextBoardSelectValue
							Program()
						End If
					Else
						mAssemblyNumber = NextBoardSelectValue
						Program()
					End If

				Case eFileSequence.Audio
					Select Case mAssemblyNumber
						Case eBoardSelect_2.Audio_1  ' mAssemblyNumber = 1
							BoardSelect = eBoardSelect_2.Audio_1
							' Audio slots are flashed only when they report exactly
							' USB. Any other assembly, including NotInstalled, is
							' skipped.
							If mInventory.AudioAssemblies(0) = Protocol.eAssemblies.USB Then
								CreateAssemblyInventory = True
							End If
							NextBoardSelectValue = eBoardSelect_2.Audio_2
						Case eBoardSelect_2.Audio_2 ' mAssemblyNumber = 2
							BoardSelect = eBoardSelect_2.Audio_2
							If mInventory.AudioAssemblies(1) = Protocol.eAssemblies.USB Then
								CreateAssemblyInventory = True
							End If
							NextBoardSelectValue = eBoardSelect_2.Audio_3
						Case eBoardSelect_2.Audio_3 ' mAssemblyNumber = 4
							BoardSelect = eBoardSelect_2.Audio_3
							If mInventory.AudioAssemblies(2) = Protocol.eAssemblies.USB Then
								CreateAssemblyInventory = True
							End If
							' After the third audio slot the sequence goes on to the control
							' surface.
							State = eFileSequence.Control_Panel

					End Select
					mCurrentFile = mAudio_USB
					Dim FirmwareStream As System.IO.Stream = Open(mAudio_USB)
					If Not FirmwareStream Is Nothing And CreateAssemblyInventory Then
						If FirmwareStream.Length > 0 Then
							mUpdater.SegmentSize = 100
							mUpdater.StartUpdate(0, BoardSelect, eChipType.FLASH_2MB_A, FirmwareStream, 0)
							mAssemblyNumber = NextBoardSelectValue
						Else
							mAssemblyNumber = NextBoardSelectValue
							Program()
						End If
					Else
						mAssemblyNumber = NextBoardSelectValue
						Program()
					End If

				' The control surface has no inventory check, so it is flashed whenever its image
				' is non-empty.
				Case eFileSequence.Control_Panel
					State = eFileSequence.Meter
					mCurrentFile = mControlSurface '(.zip)
					Dim FirmwareStream As System.IO.Stream = Open(mControlSurface)
					If Not FirmwareStream Is Nothing Then
						If FirmwareStream.Length > 0 Then
							mUpdater.SegmentSize = 100
							mUpdater.StartUpdate(eBoardSelect_1.ControlSurface, 0, eChipType.FLASH_2MB, FirmwareStream, 0)
						Else
							Program()
						End If
					Else
						Program()
					End If

				Case eFileSequence.Meter
					State = eFileSequence.Stop
					mCurrentFile = mMeters
					Dim FirmwareStream As System.IO.Stream = Open(mMeters)
					' Setting UseMeterCode to False skips the meter board even when the package
					' has an image for it.
					If Not FirmwareStream Is Nothing And UseMeterCode = True Then
						If FirmwareStream.Length > 0 Then
							mUpdater.SegmentSize = 100
							mUpdater.StartUpdate(eBoardSelect_1.Meter, 0, eChipType.FLASH_2MB, FirmwareStream, 0)
						Else
							Program()
						End If
					Else
						Program()
					End If

				Case eFileSequence.Stop
					' The completion event carries Nothing as the file. State stays Stop, so any
					' further Program call raises it again until ResetState is called.
					Dim upDateArgs As New FPGAUpdateEventArgs(eFPGAUpdateEventID.AllComplete, 0, "Finished all files")
					RaiseEvent FileProgress(Nothing, upDateArgs)

				' Start and any other value fall back to Idle without flashing anything.
				Case Else
					State = eFileSequence.Idle
			End Select
		End If
	End Sub
#End Region

#Region "Public Properties"

	''' <summary>
	'''	Valid package flag.
	''' </summary>
	Public ReadOnly Property Valid() As Boolean
		Get
			Return mValid
		End Get
	End Property

	Public Property Inventory() As Oasis_Inventory
		Get
			Return mInventory
		End Get
		Set(ByVal value As Oasis_Inventory)
			mInventory = value
		End Set
	End Property

	Public Property Updater() As CFPGAUpdate
		Get
			Return mUpdater
		End Get
		Set(ByVal value As CFPGAUpdate)
			mUpdater = value
		End Set
	End Property


	''' <summary>
	'''	Access to the contents of our file properties.
	''' </summary>
	''' <param name="FileID">The file id</param>
	''' <value>The object in the mPayload SortedList, identified by the file id.</value>
	Default Public ReadOnly Property Files(ByVal FileID As FirmwareFile.FileIdentifiers) As Object
		Get
			Return mFiles(FileID)
		End Get
	End Property

	'' Direct File Access Properties
	Public ReadOnly Property FileSpec() As String
		Get
			Return mFileSpec
		End Get
	End Property
	'' 
	Public ReadOnly Property Main() As FirmwareFile
		Get
			Return mMain
		End Get
	End Property

	Public ReadOnly Property Channel() As FirmwareFile
		Get
			Return mChannel
		End Get
	End Property

	Public ReadOnly Property ControlRoom() As FirmwareFile
		Get
			Return mControlRoom
		End Get
	End Property

	Public ReadOnly Property Studio() As FirmwareFile
		Get
			Return mStudio
		End Get
	End Property

	Public ReadOnly Property MixMinus() As FirmwareFile
		Get
			Return mMixMinus
		End Get
	End Property

	Public ReadOnly Property Exp() As FirmwareFile
		Get
			Return mExp
		End Get
	End Property

	Public ReadOnly Property Audio_USB() As FirmwareFile
		Get
			Return mAudio_USB
		End Get
	End Property

	Public ReadOnly Property Logic() As FirmwareFile
		Get
			Return mLogic
		End Get
	End Property

	Public ReadOnly Property ControlSurface() As FirmwareFile
		Get
			Return mControlSurface
		End Get
	End Property

	Public ReadOnly Property Meters() As FirmwareFile
		Get
			Return mMeters
		End Get
	End Property

	Public Property UseMeterCode() As Boolean
		Get
			Return mUseMeterCode
		End Get
		Set(ByVal value As Boolean)
			mUseMeterCode = value
		End Set
	End Property

#End Region

#Region "Private Properties"
	''' <summary>
	''' This is the only path that drives the sequence after the first call. Every updater event is
	''' forwarded with the file that is being flashed, and only Complete advances to the next
	''' step.
	''' </summary>
	Private Sub HandleUpdaterEvents(ByVal sender As Object, ByVal e As FPGAUpdateEventArgs) Handles mUpdater.FPGAUpdateEvent
		' Get the file that generated this event
		RaiseEvent FileProgress(mCurrentFile, e)
		' Against the file that goes with that event
		If e.EId = eFPGAUpdateEventID.Complete Then
			Program()
		End If

	End Sub

	Private WithEvents mUpdater As CFPGAUpdate

	Private mInventory As Oasis_Inventory

	Private mState As eFileSequence


	Private Property State() As eFileSequence
		Get
			Return mState
		End Get
		Set(ByVal value As eFileSequence)
			mState = value
			If value = eFileSequence.Idle Then
				mState = value
			End If
		End Set
	End Property

	Dim mAssemblyNumber As Integer

	Dim mCurrentFile As FirmwareFile

#End Region

End Class
