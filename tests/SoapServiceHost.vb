Imports System.Configuration
Imports System.IO
Imports VELRELIA.BravoNia

''' <summary>
''' Starts the SOAP stand-in (stubs/SoapService, copied beside the tests) on the port of the
''' addresses in tests/app.config, with a key and a bookings file, and stops it at the end.
''' Mono reads a library's settings from the entry program's config only (here the test host's),
''' so the proxies get their Url from the same settings of tests/app.config.
''' </summary>
Public Class SoapServiceHost
    Implements IDisposable

    Public Const Key As String = "TEST-KEY"
    Public ReadOnly BookingsFile As String = Path.GetTempFileName()
    Private ReadOnly Proc As Process

    Public Sub New()
        Dim uri As New Uri(Url("BravoNia_com_fenraren_ws_ServiceCateringSales"))
        If uri.Host <> "127.0.0.1" Then Throw New InvalidOperationException("tests/app.config must point the services at 127.0.0.1")
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SoapService.exe")
        Proc = Process.Start(New ProcessStartInfo(exe, uri.Port & " --key " & Key & " --file """ & BookingsFile & """ booking,2030-01-10,3,123.00042.7") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        If Proc.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("SoapService did not start")
    End Sub

    ' Read before any proxy is built: once Mono's settings provider has run, GetSection returns Nothing.
    Private Shared ReadOnly Section As ClientSettingsSection = CType(ConfigurationManager.GetSection("applicationSettings/VELRELIA.BravoNia.My.MySettings"), ClientSettingsSection)

    Public Shared Function Url(setting As String) As String
        Return Section.Settings.Get(setting).Value.ValueXml.InnerText
    End Function

    Public Shared Function Sales() As Conso.ServiceCateringSales
        Return New Conso.ServiceCateringSales With {.Url = Url("BravoNia_com_fenraren_ws_ServiceCateringSales")}
    End Function

    Public Shared Function Trade() As Hote.ExternalTrade
        Return New Hote.ExternalTrade With {.Url = Url("BravoNia_Comptes_ExternalTrade")}
    End Function

    Public Shared Function Bookings() As Reserv.ExternalTrade
        Return New Reserv.ExternalTrade With {.Url = Url("BravoNia_Reserv_ExternalTrade")}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Proc.Kill()
        Proc.WaitForExit()
        File.Delete(BookingsFile)
    End Sub
End Class
