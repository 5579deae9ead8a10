Public Class Oasis_ConfigurationWriter
    Private mDocument As Xml.XmlDocument
    Private mFilename As String
    Private mDeviceNode As Xml.XmlNode
    Private mCurrentNode As Xml.XmlNode
    Public Sub New(ByVal theConfigurationFile As String)
        mFilename = theConfigurationFile
        mDocument = New Xml.XmlDocument
        Dim declareNode As Xml.XmlDeclaration = mDocument.CreateXmlDeclaration("1.0", "utf-8", String.Empty)
        mCurrentNode = mDocument.CreateElement("device")
        ' DocumentElement is still Nothing here, so the declaration simply becomes the first
        ' child. It must be added before the root element.
        mDocument.InsertBefore(declareNode, mDocument.DocumentElement)
        mDocument.AppendChild(mCurrentNode)
        mDeviceNode = mDocument.SelectSingleNode("device")
    End Sub
    ''' <summary>
    ''' Saves the device status.
    ''' </summary>
    ''' <param name="oMessage">Message containing device status.</param>
    Public Sub SaveStatus(ByVal oMessage As StatusResponse)
        oMessage.ToXML(mDeviceNode, mDocument)
    End Sub
    ''' <summary>
    ''' Overloaded function to save the serial number for the device. 
    ''' </summary>
    ''' <param name="serialNumber">Serial number of device.</param>
    Public Sub SaveStatus(ByVal serialNumber As String)
        ' Reuse an existing information section so repeated calls do not create a second one.
        Dim lNode As Xml.XmlNode = mDeviceNode.SelectSingleNode("information")
        If (lNode Is Nothing) Then
            lNode = StatusResponse.WriteElement("information", "", mDocument, mDeviceNode)
        End If

        StatusResponse.WriteElement("serialNumber", serialNumber, mDocument, lNode)
    End Sub
    ''' <summary>
    ''' Writes the XML file.
    ''' </summary>
    Public Sub WriteFile()
        ' Nothing reaches disk until this runs, and any existing file at the path is overwritten.
        mDocument.Save(mFilename)
    End Sub
End Class
