Namespace Global.VELRELIA.Environnement

    ''' <summary>Environment of the machine: currency of the culture, IP address and name.</summary>
    Public Module Environnement

        ''' <summary>Currency symbol of the current culture (€ in French).</summary>
        Public Function GetCurrencySymbol() As String
            Return Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencySymbol
        End Function

        ''' <summary>First IPv4 address of this machine other than the loopback; 127.0.0.1 when it has none.</summary>
        Public Function GetIpAdresse() As String
            For Each ip As Net.IPAddress In Net.Dns.GetHostAddresses(Net.Dns.GetHostName())
                If ip.AddressFamily = Net.Sockets.AddressFamily.InterNetwork AndAlso Not Net.IPAddress.IsLoopback(ip) Then Return ip.ToString
            Next
            Return "127.0.0.1"
        End Function

        Public Function GetMachineName() As String
            Return Environment.MachineName
        End Function

    End Module

End Namespace
