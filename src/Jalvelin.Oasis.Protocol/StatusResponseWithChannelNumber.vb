' Adds the channel identifier shared by the per-channel replies. ParseRawData reads it from byte
' 2. ToXML finds the matching channel element in an existing tree of inputGroup elements so that
' derived classes can write beneath it. Derived classes call this ParseRawData before reading
' their own bytes, and call this ToXML to get the channel node first.
Imports System.Xml

Public MustInherit Class StatusResponseWithChannelNumber
    Inherits StatusResponse

#Region " Class Member Declarations "
    Protected mChannelId As Byte
#End Region ' Class Member Declarations

#Region " Class Properties "
    Public Property ChannelId() As Byte
        Get
            Return mChannelId
        End Get
        Set(ByVal Value As Byte)
            mChannelId = Value
        End Set
    End Property
#End Region ' Class Properties

#Region " Public Methods "
    Public Overrides Sub ParseRawData(ByRef oData() As Byte)
        mChannelId = oData(2)
    End Sub
#End Region  'Class Methods

#Region " XML Generation"
    Public Overrides Overloads Function ToXML(ByVal parentNode As System.Xml.XmlNode, ByRef theDocument As System.Xml.XmlDocument) As System.Xml.XmlNode
        Dim nodeList As System.Xml.XmlNodeList
        Dim inputGroupNode, positionNode, channelNode, theNode As System.Xml.XmlNode


        ' Groups are matched by comparing their position text with the group index taken from the
        ' channel id. The inputGroup elements must already exist, because this method never
        ' creates them.
        nodeList = parentNode.SelectNodes("inputGroup")
        For Each inputGroupNode In nodeList
            positionNode = inputGroupNode.SelectSingleNode("position")
            If positionNode.InnerText = Protocol.GetGroupIndexFromChannelIdentifier(mChannelId).ToString Then
                nodeList = inputGroupNode.SelectNodes("channel")
                For Each channelNode In nodeList
                    positionNode = channelNode.SelectSingleNode("number")
                    ' Channel numbers in the XML are one-based, so a channel index of 0 matches
                    ' number "1".
                    If positionNode.InnerText = (GetChannelIndexFromChannelIdentifier(mChannelId) + 1).ToString Then
                        Return channelNode ' return the Channel Node
                    End If
                Next
                ' We didnt find an existing channel Node so lets create it
                theNode = StatusResponse.WriteElement("channel", "", theDocument, inputGroupNode)
                ' A newly created channel gets its one-based number so that later replies for the
                ' same channel find it in the loop above.
                StatusResponse.WriteElement("number", CStr(GetChannelIndexFromChannelIdentifier(mChannelId) + 1), theDocument, theNode)
                Exit For
            End If
        Next
        ' Returns Nothing when no inputGroup has a matching position, so callers then get no
        ' channel node.
        Return theNode
    End Function
#End Region
End Class
