' Registers a secure TCP client channel with binary formatting and identification-level
' impersonation, then hands out remoting proxies to a reporting service agent on the local
' machine. The shared constructor runs before GetReportingServiceAgent is first used, so the
' channel exists before any proxy is made.
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports RemotingShared

Class RemotingClient
    ''' <summary>
    ''' The private constructor blocks instances, since all members are shared.
    ''' </summary>
    Private Sub New()
    End Sub
    Shared Sub New()
        Dim ChannelProperties As New Specialized.ListDictionary
        ChannelProperties.Add("secure", "true")
        ChannelProperties.Add("tokenImpersonationLevel", "Identification")
        Dim tcpClientChannel As New TcpClientChannel(ChannelProperties, New BinaryClientFormatterSinkProvider)
        ' The type test is true for TcpClientChannel, so registration also asks for channel
        ' security.
        Channels.ChannelServices.RegisterChannel(tcpClientChannel, TypeOf tcpClientChannel Is ISecurableChannel)
    End Sub
    Public Shared Function GetReportingServiceAgent() As RemotingShared.ReportingServiceAgent
        ' GetObject only builds a proxy; the server is first contacted when a method is called
        ' through it.
        Return System.Activator.GetObject(GetType(RemotingShared.ReportingServiceAgent), "tcp://localhost:59123/BWReportingService")
    End Function
End Class
