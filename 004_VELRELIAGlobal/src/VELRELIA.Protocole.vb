Namespace Global.VELRELIA.Protocole

    ''' <summary>Orders sent to the TeamBox on its command port (AsynchronousClient.Send).</summary>
    Public Enum Action
        ''' <summary>Update the TeamBox.</summary>
        MAJTeamBox = 1
    End Enum

End Namespace
