' Extends the channel reply with an input id read from byte 3, for replies that refer to one of
' two inputs on a channel. ParseRawData reads the channel through the base class first, then the
' input. ColumnNodeToXML turns the input into a column1 or column2 element for the derived ToXML
' methods.
Imports System.Xml

Public MustInherit Class StatusResponseWithChannelNumberAndInputId
    Inherits StatusResponseWithChannelNumber

#Region " Class Member Declarations "
    Protected mInputId As eInputIDs
#End Region ' Class Member Declarations

#Region " Class Properties "
    Public Property InputId() As eInputIDs
        Get
            Return mInputId
        End Get
        Set(ByVal Value As eInputIDs)
            mInputId = Value
        End Set
    End Property
    Public Overrides ReadOnly Property ByteCount() As Byte
        Get

        End Get
    End Property
    Public Overrides ReadOnly Property Opcode() As eOpcodes
        Get

        End Get
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overloads Overrides Sub ParseRawData(ByRef oData() As Byte)
        MyBase.ParseRawData(oData)
        ' A zero byte selects Input_1, and any nonzero byte selects Input_2.
        mInputId = If(oData(3) = 0, eInputIDs.Input_1, eInputIDs.Input_2)
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Function ColumnNodeToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim strColumnName As String
        If mInputId = eInputIDs.Input_1 Then
            strColumnName = "column1"
        Else
            strColumnName = "column2"
        End If
        ' A new column element is appended on each call, even if one with that name already
        ' exists.
        Return WriteElement(strColumnName, "", theDocument, parentNode)
    End Function
#End Region
End Class
