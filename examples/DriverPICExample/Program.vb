Imports VELRELIA.DriverPIC
Imports VELRELIA.Global

Module Program
    ' Usage: DriverPICExample.exe PORT [SECONDS]. The boards on line COM<PORT> configure themselves (auto-configuration) for the
    ' entrance application; they are polled every 100 ms and each badge read is printed, while the form shows the trace of the
    ' frames. Runs SECONDS seconds, or until killed.
    Sub Main(args As String())
        Variables.ConfigIPK = New VELRELIA.Config.XMLConfig("IPK.CFG") ' the terminal's settings (none are needed here)
        Dim f As New frmTransPIC(CInt(args(0)), Appli.GestionRepas)
        Console.WriteLine("boards: " & String.Join(" ", f.CartesPIC.Keys.Cast(Of Integer).OrderBy(Function(a) a)))
        Dim scrutation As New Timer With {.Interval = 100, .Enabled = True}
        AddHandler scrutation.Tick, Sub()
                                        Dim carte = f.GetCarte()
                                        If carte <> "" Then Console.WriteLine("board {0}: badge {1}", f.LastAdresseRecu, carte)
                                    End Sub
        If args.Length > 1 Then
            Dim fin As New Timer With {.Interval = CInt(args(1)) * 1000, .Enabled = True}
            AddHandler fin.Tick, Sub() Application.ExitThread()
        End If
        Application.Run(f)
        f.FermerPort()
    End Sub
End Module
