Module Program
    ' Usage: VELRELIAExample.exe BOARDFILE [SECONDS]. Loads the boards and the line of BOARDFILE (as Trans.SaveConfig writes it),
    ' opens the line, polls the boards and prints each badge read, while the trace window shows the frames. Runs SECONDS
    ' seconds, or until killed.
    Sub Main(args As String())
        Dim t As New VELRELIA.Trans
        AddHandler t.Trans, Sub(s, e) If e.CarteDecodee <> "" Then Console.WriteLine("board {0}: badge {1}", e.PIC.Adresse, e.CarteDecodee)
        AddHandler t.ErreurTrans, Sub(s, e) Console.WriteLine("error {0}: {1}", e.CodeErreur, e.Description)
        t.ChargeConfig(args(0))
        If Not t.OpenCom() Then Return
        t.StartTrans()
        t.ShowTrans()
        If args.Length > 1 Then
            Dim fin As New Timer With {.Interval = CInt(args(1)) * 1000, .Enabled = True}
            AddHandler fin.Tick, Sub() Application.ExitThread()
        End If
        Application.Run()
        t.StopTrans()
        t.CloseCom()
    End Sub
End Module
