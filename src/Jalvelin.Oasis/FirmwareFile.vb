''' <summary>
''' One image named in a firmware package's payload. Filename is the name the payload gives; the
''' package finds the entry of that name in its folder of the ZIP.
''' </summary>
Public Class FirmwareFile

    ''' <summary>
    ''' The images a package can hold, one for each payload entry.
    ''' </summary>
    Public Enum FileIdentifiers As Integer
        eMain
        eChannel
        eControlRoom
        eStudio
        eMixMinus
        eExpansion
        eAudioUSB
        eLogic
        eControlSurface
        eMeter
    End Enum

    Private mFilename As String

    ''' <summary>
    ''' PayloadPath, FileIdentifier and Present describe where the payload names the image; the
    ''' package keeps them itself, so only the name is held here.
    ''' </summary>
    Public Sub New(ByVal Filename As String, ByVal PayloadPath As String, ByVal FileIdentifier As FileIdentifiers, ByVal Present As Boolean)
        mFilename = Filename
    End Sub

    Public ReadOnly Property Filename() As String
        Get
            Return mFilename
        End Get
    End Property

    ''' <summary>
    ''' An Intel HEX image, a name ending ".hex", is decoded when opened; any other is copied as
    ''' stored.
    ''' </summary>
    Public ReadOnly Property IsBinary() As Boolean
        Get
            Return Not mFilename.EndsWith(".hex", StringComparison.OrdinalIgnoreCase)
        End Get
    End Property

End Class
