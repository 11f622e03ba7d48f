Namespace GalvaRa.Networking
Public Module Networking

    ''' <summary>
    ''' Whether a network is available and, when an address is given, whether it answers a ping
    ''' </summary>
    ''' <param name="sAddress">The address to ping, or Nothing to check the network alone</param>
    Public Function ConnectedToInternet(ByVal sAddress As String) As Boolean
        If My.Computer.Network.IsAvailable = False Then Return False

        If sAddress Is Nothing Then Return True

        Return Common.CanPing(sAddress)
    End Function

End Module
End Namespace
