''' <summary>
''' Builds host:port URL strings and decides whether a local port is free by scanning the machine's
''' current TCP connections, TCP listeners and UDP listeners through IPGlobalProperties. The two
''' shared functions are independent and keep no state.
''' </summary>
Public Class NetworkHelper
    Public Shared Function GetIpAddress(host As String, port As String, Optional protocol As String = "http")
        If host = "*" Or host = "http://*" Then
            Return protocol + "://" + "localhost" + ":" + port
        ElseIf Not host.StartsWith("http://") And Not host.StartsWith("https://") Then
            Return protocol + "://" + host + ":" + port
        Else
            ' A host that already has a scheme is kept as given and only gets ":" and the port
            ' appended.
            Return host + ":" + port
        End If
    End Function
    ''' <summary>
    ''' Checks active TCP connections, then TCP listeners, then UDP listeners; the first match
    ''' decides the result.
    ''' </summary>
    Public Shared Function IsPortAvailable(port As Integer, Optional ignoreRemoteConnections As Boolean = False) As Boolean
        Dim properties As System.Net.NetworkInformation.IPGlobalProperties = System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties()
        Dim isAvailable As Boolean = True
        Dim connections() As Net.NetworkInformation.TcpConnectionInformation = properties.GetActiveTcpConnections()


        ' With ignoreRemoteConnections set, a port held only by an established connection still
        ' counts as free.
        If Not ignoreRemoteConnections Then
            For Each tcpi In connections
                If tcpi.LocalEndPoint.Port = port Then
                    CommonAPI.Debugger.Log("TCP Port {0} is used by remote connection {1}:{2}", {tcpi.LocalEndPoint.Port, tcpi.RemoteEndPoint.Address.ToString(), tcpi.RemoteEndPoint.Port})
                    Return False
                End If
            Next
        End If

        Dim listeners As Net.IPEndPoint() = properties.GetActiveTcpListeners()
        For Each lstn In listeners
            If lstn.Port = port Then
                CommonAPI.Debugger.Log("Port {0} is used by listener {1} ", {lstn.Port, lstn.Address.ToString()})

                ' A TCP listener bound to the IPv4 wildcard address returns True at once, so UDP
                ' listeners are then never checked.
                If lstn.Address.ToString() = "0.0.0.0" Then
                    Return True
                End If

                Return False
            End If
        Next

        Dim udp As Net.IPEndPoint() = properties.GetActiveUdpListeners()
        For Each udpi In udp
            If udpi.Port = port Then
                CommonAPI.Debugger.Log("UDP Port {0} is used by listener {1} ", {udpi.Port, udpi.Address.ToString()})
                Return False
            End If
        Next

        ' isAvailable is never changed, so reaching here means no entry matched the port.
        Return isAvailable
    End Function
End Class
