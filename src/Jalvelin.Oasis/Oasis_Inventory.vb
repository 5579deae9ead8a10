''' <summary>
''' Holds which assemblies are fitted and their revision characters. The revision getters put a dash
''' in place of any assembly marked NotInstalled.
''' </summary>
Public Class Oasis_Inventory

    Private mFrameSize As Protocol.eFrameSize
    Private mMainAssemblyFlash As Protocol.eMainAssemblyFlash
    Private mMainFirmware As Char
    Private mControlPanelFirmware As Char
    Private mMeterFirmware As Char
    ''' <summary>
    ''' Declared with an upper bound of 3, so each of these arrays has four slots, 0 to 3.
    ''' SetRevisions, Update and the revision getters only touch slots 0 to 2. Slot 3 is set only by
    ''' SetDefault or through the indexed properties.
    ''' </summary>
    Private mLogicFirmware(3) As Char
    Private mAudioFirmware(3) As Char
    Private mControlPanel As Protocol.eAssemblies
    Private mMeterAssy As Protocol.eAssemblies
    Private mAudioAssemblies(3) As Protocol.eAssemblies
    Private mLogicAssemblies(3) As Protocol.eAssemblies

    ''' <summary>
    ''' A new instance starts from the same state SetDefault produces. Every assembly reads
    ''' NotInstalled until Update is called.
    ''' </summary>
    Public Sub New()
        Me.SetDefault()
    End Sub

    ''' <summary>
    ''' Resets the frame size, the flash type, every assembly slot and the audio and logic revision
    ''' characters. The main, control panel and meter revision characters keep whatever value they
    ''' already had. Because all assemblies become NotInstalled, the control panel, meter, logic and
    ''' audio getters show dashes until Update marks something installed.
    ''' </summary>
    Public Sub SetDefault()
        mMainAssemblyFlash = Protocol.eMainAssemblyFlash.Atmel
        mFrameSize = Protocol.eFrameSize.TwoGroups
        mControlPanel = Protocol.eAssemblies.NotInstalled
        mMeterAssy = Protocol.eAssemblies.NotInstalled
        Dim X As Int16
        ' Set unknowns
        For X = 0 To Me.mAudioAssemblies.GetUpperBound(0)
            mAudioAssemblies(X) = Protocol.eAssemblies.NotInstalled
        Next

        For X = 0 To Me.mLogicAssemblies.GetUpperBound(0)
            mLogicAssemblies(X) = Protocol.eAssemblies.NotInstalled
        Next
        For X = 0 To Me.mAudioFirmware.GetUpperBound(0)
            mAudioFirmware(X) = "x"c
        Next

        For X = 0 To Me.mLogicFirmware.GetUpperBound(0)
            mLogicFirmware(X) = "x"c
        Next
    End Sub

    ''' <summary>
    ''' Copies revision characters only and does not change which assemblies are fitted. A character
    ''' stored here is shown only once Update has marked its assembly as installed.
    ''' </summary>
    Public Sub SetRevisions(ByRef oMessage As SResp_SystemFirmware)
        mMainFirmware = oMessage.Main
        mControlPanelFirmware = oMessage.ControlPanel
        mMeterFirmware = oMessage.Meter
        mAudioFirmware(0) = oMessage.AudioAssy_1
        mAudioFirmware(1) = oMessage.AudioAssy_2
        mAudioFirmware(2) = oMessage.AudioAssy_3

        mLogicFirmware(0) = oMessage.LogicAssy_1
        mLogicFirmware(1) = oMessage.LogicAssy_2
        mLogicFirmware(2) = oMessage.LogicAssy_3

    End Sub

    ''' <summary>
    ''' FrameSize must be assigned before the TwoGroups test below, because the test reads the
    ''' property. That way the third-slot decision follows the frame size in this same response, not
    ''' the previous one.
    ''' </summary>
    Public Sub Update(ByRef oResponse As SResp_SystemInventoryStatus)
        ' Master box responded, update our inventory
        mMainAssemblyFlash = oResponse.Main
        mControlPanel = oResponse.ControlPanel
        mMeterAssy = oResponse.Meter
        ' Goes through the property setter, which writes mFrameSize directly.
        FrameSize = oResponse.FrameSize

        mAudioAssemblies(0) = oResponse.AudioAssy_1
        mAudioAssemblies(1) = oResponse.AudioAssy_2

        ' With two groups, the third audio and logic slots are forced to NotInstalled and the
        ' response values for them are ignored.
        If FrameSize = Protocol.eFrameSize.TwoGroups Then
            ' no assemblies
            mAudioAssemblies(2) = Protocol.eAssemblies.NotInstalled
            mLogicAssemblies(2) = Protocol.eAssemblies.NotInstalled
        Else
            mAudioAssemblies(2) = oResponse.AudioAssy_3
            mLogicAssemblies(2) = oResponse.LogicAssy_3
        End If

        ' The first two logic slots are always taken from the response, whatever the frame size.
        mLogicAssemblies(0) = oResponse.LogicAssy_1
        mLogicAssemblies(1) = oResponse.LogicAssy_2

    End Sub

    Public Property FrameSize() As Protocol.eFrameSize
        Get
            Return mFrameSize
        End Get
        Set(ByVal Value As Protocol.eFrameSize)
            mFrameSize = Value
        End Set
    End Property

    Public Property MainAssemblyFlash() As Protocol.eMainAssemblyFlash
        Get
            Return mMainAssemblyFlash
        End Get
        Set(ByVal Value As Protocol.eMainAssemblyFlash)
            mMainAssemblyFlash = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the other revision getters, this one has no installed check. It always returns the
    ''' stored character.
    ''' </summary>
    ReadOnly Property MainFirmware() As Char
        Get
            MainFirmware = mMainFirmware
        End Get
    End Property

    ''' <summary>
    ''' An installed control panel returns its stored character. Otherwise a dash is returned even
    ''' if SetRevisions supplied a character.
    ''' </summary>
    Public ReadOnly Property ControlPanelFirmware() As Char
        Get
            If Me.mControlPanel = Protocol.eAssemblies.NotInstalled Then
                Return "-"c
            Else
                Return mControlPanelFirmware
            End If
        End Get
    End Property
    Public ReadOnly Property MeterFirmware() As Char
        Get
            If Me.mMeterAssy = Protocol.eAssemblies.NotInstalled Then
                Return "-"c
            Else
                Return mMeterFirmware
            End If
        End Get
    End Property
    ''' <summary>
    ''' Always builds three comma-separated fields, one per logic slot 0 to 2, for example "B,-,C"
    ''' when slot 1 is NotInstalled and slots 0 and 2 hold B and C. After SetDefault and before any
    ''' Update, the result is "-,-,-".
    ''' </summary>
    Public ReadOnly Property LogicFirmware() As String
        Get
            If Me.mLogicAssemblies(0) = Protocol.eAssemblies.NotInstalled Then
                LogicFirmware = "-,"
            Else
                LogicFirmware = mLogicFirmware(0) & ","
            End If
            If Me.mLogicAssemblies(1) = Protocol.eAssemblies.NotInstalled Then
                LogicFirmware = LogicFirmware & "-,"
            Else
                LogicFirmware = LogicFirmware & mLogicFirmware(1) & ","
            End If
            If Me.mLogicAssemblies(2) = Protocol.eAssemblies.NotInstalled Then
                LogicFirmware = LogicFirmware & "-"
            Else
                LogicFirmware = LogicFirmware & mLogicFirmware(2)
            End If
        End Get
    End Property
    ''' <summary>
    ''' Same three-field layout as LogicFirmware, built from the audio slots. With a TwoGroups
    ''' frame, Update forces the third field to a dash, giving something like "A,A,-".
    ''' </summary>
    Public ReadOnly Property AudioFirmware() As String
        Get
            If Me.mAudioAssemblies(0) = Protocol.eAssemblies.NotInstalled Then
                AudioFirmware = "-,"
            Else
                AudioFirmware = mAudioFirmware(0) & ","
            End If
            If Me.mAudioAssemblies(1) = Protocol.eAssemblies.NotInstalled Then
                AudioFirmware = AudioFirmware & "-,"
            Else
                AudioFirmware = AudioFirmware & mAudioFirmware(1) & ","
            End If
            If Me.mAudioAssemblies(2) = Protocol.eAssemblies.NotInstalled Then
                AudioFirmware = AudioFirmware & "-"
            Else
                AudioFirmware = AudioFirmware & mAudioFirmware(2)
            End If
        End Get
    End Property

    Public Property ControlPanel() As Protocol.eAssemblies
        Get
            Return mControlPanel
        End Get
        Set(ByVal Value As Protocol.eAssemblies)
            mControlPanel = Value
        End Set
    End Property

    Public Property MeterAssy() As Protocol.eAssemblies
        Get
            Return mMeterAssy
        End Get
        Set(ByVal Value As Protocol.eAssemblies)
            mMeterAssy = Value
        End Set
    End Property

    ''' <summary>
    ''' As the Default property, obj(i) on an instance reads or writes the audio slot i. An index
    ''' outside 0 to 3 does not throw. It is redirected to slot 0, so AudioAssemblies(7) returns
    ''' slot 0, and assigning to it overwrites slot 0.
    ''' </summary>
    Default Public Property AudioAssemblies(ByVal AssemblyIndex As Integer) As Protocol.eAssemblies
        Get
            If AssemblyIndex >= 0 And AssemblyIndex <= Me.mAudioAssemblies.GetUpperBound(0) Then
                Return mAudioAssemblies(AssemblyIndex)
            Else
                Return mAudioAssemblies(0)
            End If
        End Get
        Set(ByVal Value As Protocol.eAssemblies)
            If AssemblyIndex >= 0 And AssemblyIndex <= Me.mAudioAssemblies.GetUpperBound(0) Then
                mAudioAssemblies(AssemblyIndex) = Value
            Else
                mAudioAssemblies(0) = Value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same bounds handling as AudioAssemblies: an index outside 0 to 3 reads or writes logic slot
    ''' 0 instead of raising an error. This property is not the default, so it must be called by
    ''' name.
    ''' </summary>
    Public Property LogicAssemblies(ByVal AssemblyIndex As Integer) As Protocol.eAssemblies
        Get
            If AssemblyIndex >= 0 And AssemblyIndex <= Me.mLogicAssemblies.GetUpperBound(0) Then
                Return mLogicAssemblies(AssemblyIndex)
            Else
                Return mLogicAssemblies(0)
            End If
        End Get
        Set(ByVal Value As Protocol.eAssemblies)
            If AssemblyIndex >= 0 And AssemblyIndex <= Me.mLogicAssemblies.GetUpperBound(0) Then
                mLogicAssemblies(AssemblyIndex) = Value
            Else
                mLogicAssemblies(0) = Value
            End If
        End Set
    End Property

End Class
