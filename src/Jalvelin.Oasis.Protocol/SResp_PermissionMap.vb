' Turns validated status-response byte arrays from a console into typed fields, and for the
' permission map also into XML. Each class derives from StatusResponse and reports its fixed byte
' count and opcode. ParseRawData runs ValidateMessage first and copies or decodes payload bytes
' into private fields only when that passes. The fields can then be read or overwritten through
' properties. Only the permission map builds an XML node; the other three classes return Nothing
' from ToXML.
Option Explicit On
Option Strict On
Imports System

''' <summary>
''' This class represents the currently active permissions and limitations of the installed
''' product.
''' </summary>
Public Class SResp_PermissionMap : Inherits StatusResponse


       Private mTelcoEnable As Boolean = False
       Private mDigitalInputEnable As Boolean
       ''' <summary>
       ''' Holds the tier decoded from bits &amp;H4 and &amp;H8 of byte 2, or whatever a caller
       ''' later assigns through VistaMax.
       ''' </summary>
       Private mVistaMax As Protocol.eVistaMaxPermissions

       Overrides ReadOnly Property ByteCount() As Byte
           Get
               Return 4
           End Get
       End Property
       Overrides ReadOnly Property Opcode() As Protocol.eOpcodes
           Get
               Return Protocol.eOpcodes.SRR_PermissionMap
           End Get
       End Property
       ''' <summary>
       ''' When ValidateMessage fails, nothing is assigned and every field keeps its earlier value.
       ''' </summary>
       Public Overrides Sub ParseRawData(ByRef oData() As Byte)

           If ValidateMessage(oData) Then

               ' Byte 2
               mTelcoEnable = CBool(oData(2) And &H1)
               mDigitalInputEnable = CBool(oData(2) And &H2)

               ' The tier is reset before the bit tests so a parse with neither bit set cannot
               ' leave an earlier tier in place.
               mVistaMax = Protocol.eVistaMaxPermissions.Disabled
               If ((oData(2) And &H4) = &H4) Then mVistaMax = Protocol.eVistaMaxPermissions.Basic
               ' This test runs last, so when both bits are set (as in &H0E) Advanced overrides
               ' Basic.
               If ((oData(2) And &H8) = &H8) Then mVistaMax = Protocol.eVistaMaxPermissions.Advanced


           End If

       End Sub
	''' <summary>This sub takes a ByVal parameter of an existing Node Object from Microsoft.XmlNode and parses
	''' that node in a manner that will always produce the same XML output.
	''' </summary>
	''' <param name="parentNode">The parent node to use to create the noce for this CMD</param>
       Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode

           Dim aNode As System.Xml.XmlNode
           aNode = GetNode(theDocument, parentNode, "permissionReport")

           ' The literal strings give lowercase "true" and "false", whereas Boolean.ToString would
           ' give "True" and "False".
           WriteElement("telco", If(mTelcoEnable, "true", "false"), theDocument, aNode)
           WriteElement("digitalInputs", If(mDigitalInputEnable, "true", "false"), theDocument, aNode)


           Dim strValue As String
           ' Any value outside the three named cases, including one assigned through the VistaMax
           ' setter, is written as "disabled", so the element always holds one of three words.
           Select Case mVistaMax
               Case Protocol.eVistaMaxPermissions.Disabled
                   strValue = "disabled"
               Case Protocol.eVistaMaxPermissions.Basic
                   strValue = "basic"
               Case Protocol.eVistaMaxPermissions.Advanced
                   strValue = "advanced"
               Case Else
                   strValue = "disabled"
           End Select
           WriteElement("vistaMax", strValue, theDocument, aNode)

           Return aNode

       End Function
       ''' <summary>
       ''' These setters let callers change values without parsing, and ToXML writes whatever values
       ''' are current.
       ''' </summary>
       Public Property TelcoEnable() As Boolean
           Get
               Return mTelcoEnable
           End Get
           Set(ByVal Value As Boolean)
               mTelcoEnable = Value
           End Set
       End Property
       Public Property DigitalInputEnable() As Boolean
           Get
               Return mDigitalInputEnable
           End Get
           Set(ByVal Value As Boolean)
               mDigitalInputEnable = Value
           End Set
       End Property
       Public Property VistaMax() As Protocol.eVistaMaxPermissions
           Get
               Return mVistaMax
           End Get
           Set(ByVal Value As Protocol.eVistaMaxPermissions)
               mVistaMax = Value
           End Set
       End Property
   End Class
   ''' <summary>
   ''' Declares a 15-byte message under its own opcode, but keeps no fields and parses nothing.
   ''' </summary>
   Public Class SResp_AudioInputFaderStatus : Inherits StatusResponse


       Public Overrides ReadOnly Property ByteCount() As Byte
           Get
               Return 15
           End Get
       End Property


       Public Overrides ReadOnly Property Opcode() As Jalvelin.Oasis.Protocol.eOpcodes
           Get
               Return Protocol.eOpcodes.SRR_AudioInputFaderStatus
           End Get
       End Property

       Public Overrides Sub ParseRawData(ByRef oData() As Byte)
           'nada
       End Sub

       ''' <summary>
       ''' Always returns Nothing, so callers that build XML from responses must allow for a missing
       ''' node.
       ''' </summary>
       Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
           Return Nothing
       End Function
   End Class
   Public Class SResp_ControlRoomFaderStatus : Inherits StatusResponse


       Public Overrides ReadOnly Property ByteCount() As Byte
           Get
               Return 4
           End Get
       End Property


       Public Overrides ReadOnly Property Opcode() As Jalvelin.Oasis.Protocol.eOpcodes
           Get
               Return Protocol.eOpcodes.SRR_ControlRoomFaderStatus
           End Get
       End Property

       ''' <summary>
       ''' After validation, the cue, monitor and headphone values are copied from bytes 2, 3 and 4
       ''' as raw byte levels with no scaling.
       ''' </summary>
       Public Overrides Sub ParseRawData(ByRef oData() As Byte)

           If Me.ValidateMessage(oData) Then
               Me.mCue = oData(2)
               Me.mMonitor = oData(3)
               Me.mHeadphones = oData(4)
           End If

       End Sub

       ''' <summary>
       ''' No XML is produced for this response, so its values are available only through the
       ''' properties.
       ''' </summary>
       Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode

           Return Nothing

       End Function


       Private mCue As Byte
       Public Property Cue() As Byte
           Get
               Return mCue
           End Get
           Set(ByVal Value As Byte)
               mCue = Value
           End Set
       End Property


       Private mMonitor As Byte
       Public Property Monitor() As Byte
           Get
               Return Me.mMonitor
           End Get
           Set(ByVal Value As Byte)
               Me.mMonitor = Value
           End Set
       End Property


       Private mHeadphones As Byte
       Public Property Headphones() As Byte
           Get
               Return Me.mHeadphones
           End Get
           Set(ByVal Value As Byte)
               Me.mHeadphones = Value
           End Set
       End Property
   End Class
   Public Class SResp_StudioMonitorFaderStatus : Inherits StatusResponse


       Public Overrides ReadOnly Property ByteCount() As Byte
           Get
               Return 4
           End Get
       End Property


       Public Overrides ReadOnly Property Opcode() As Jalvelin.Oasis.Protocol.eOpcodes
           Get
               Return Protocol.eOpcodes.SRR_StudioMonitorFaderStatus
           End Get
       End Property

       ''' <summary>
       ''' Only byte 2, the monitor level, is read, and it is kept as a raw byte.
       ''' </summary>
       Public Overrides Sub ParseRawData(ByRef oData() As Byte)


           If Me.ValidateMessage(oData) Then
               Me.mMonitor = oData(2)
           End If

       End Sub

       ''' <summary>
       ''' As with the other fader responses, this returns Nothing instead of a node.
       ''' </summary>
       Public Overrides Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode

           Return Nothing

       End Function


       Private mMonitor As Byte
       Public Property Monitor() As Byte
           Get
               Return Me.mMonitor
           End Get
           Set(ByVal Value As Byte)
               Me.mMonitor = Value
           End Set
       End Property
   End Class
