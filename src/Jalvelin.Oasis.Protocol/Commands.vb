''' <summary>
''' Base for the commands that change a setting on the console. Each one pairs with the status
''' request that reads the setting back, and with the reply that simulation mode reports for it.
''' </summary>
Public MustInherit Class Commands : Inherits CommandsAndRequests

    Public Overridable Function GetStatusRequest() As StatusRequests
        Return StatusRequests.GetRequestObjectFromCommandObject(Me)
    End Function

    ''' <summary>
    ''' Nothing by default: no reply pairs with the command. Commands that set a reported value
    ''' override it with that reply.
    ''' </summary>
    Public Overridable Function GetResponseFromCommand() As StatusResponse
        Return Nothing
    End Function

End Class
