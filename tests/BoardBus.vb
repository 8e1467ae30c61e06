Imports System.IO
Imports System.Runtime.CompilerServices

''' <summary>stubs/BoardBus on COMn in the working directory (start.sh; BOARDBUS_EXE names the built simulator).</summary>
Friend Class BoardBus
    Implements IDisposable
    Private ReadOnly Proc As Process, Com As String
    Public Sub New(com As String, args As String, <CallerFilePath> Optional src As String = "")
        Me.Com = com
        Dim sh = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(src)), "stubs", "BoardBus", "start.sh")
        Proc = Process.Start(New ProcessStartInfo("sh", String.Join(" ", sh, Environment.CurrentDirectory, com, args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        If Proc.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("BoardBus did not start")
    End Sub
    ''' <summary>Input for the simulator, taken once it has read the file.</summary>
    Public Sub Envoyer(s As String)
        File.WriteAllText(Com & ".tmp", s) : File.Move(Com & ".tmp", Com & ".in")
        While File.Exists(Com & ".in") : Threading.Thread.Sleep(10) : End While
    End Sub
    ''' <summary>What the simulator wrote to COMn + suffixe ("" while it wrote nothing).</summary>
    Public Function Lire(suffixe As String) As String
        Return If(File.Exists(Com & suffixe), File.ReadAllText(Com & suffixe, Text.Encoding.GetEncoding(28591)), "")
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        Proc.Kill() : Proc.WaitForExit()
        For Each f In Directory.GetFiles(".", Com & ".*") : File.Delete(f) : Next
    End Sub
End Class
