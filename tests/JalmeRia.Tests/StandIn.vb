Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' The receiver stand-in (stubs/Receiver) on a socat pair of pseudo-terminals, as stubs/start.sh
''' starts it, registered afresh; collects the lines it prints and, once finished, its memories.
''' tests/run.sh builds it and sets RECEIVER_EXE, LD_PRELOAD and MONO_REGISTRY_PATH.
''' </summary>
Friend Class StandIn
    Implements IDisposable

    Public ReadOnly Lines As New List(Of String)
    ''' <summary>The unit stops answering once it prints a line starting with this.</summary>
    Public StopAt As String = Nothing
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private ReadOnly socat As Process
    Private ReadOnly unit As Process

    Public Sub New(ByVal ParamArray options() As String)
        Directory.CreateDirectory(folder)
        Registry.LocalMachine.DeleteSubKeyTree(PATH_REG & PATH_ZALMENEX_P01DN, False)
        socat = Process.Start("socat", String.Format("pty,raw,echo=0,link={0}/unit pty,raw,echo=0,link={0}/com", folder))
        Await(Function() File.Exists(folder & "/unit") AndAlso File.Exists(folder & "/com"))
        Dim info As New ProcessStartInfo("mono", String.Format("{0} --line {1}/unit --port {1}/com --dump {1} {2}",
                                                               Environment.GetEnvironmentVariable("RECEIVER_EXE"), folder, String.Join(" ", options)))
        info.UseShellExecute = False
        info.RedirectStandardInput = True
        info.RedirectStandardOutput = True
        unit = Process.Start(info)
        AddHandler unit.OutputDataReceived,
            Sub(sender, e)
                If e.Data Is Nothing Then Return
                SyncLock Lines
                    Lines.Add(e.Data)
                End SyncLock
                If StopAt IsNot Nothing AndAlso e.Data.StartsWith(StopAt) Then unit.Kill()
            End Sub
        unit.BeginOutputReadLine()
        Await(Function() Printed("ready"))
    End Sub

    Public Function Printed(ByVal start As String) As Boolean
        SyncLock Lines
            Return Lines.Exists(Function(l) l.StartsWith(start))
        End SyncLock
    End Function

    Private Shared Sub Await(ByVal done As Func(Of Boolean))
        Dim until As Date = Now.AddSeconds(20)
        While Not done()
            If Now > until Then Throw New TimeoutException()
            Thread.Sleep(50)
        End While
    End Sub

    ''' <summary>Ends the stand-in; its memories are then in Memory.</summary>
    Public Sub Finish()
        unit.StandardInput.Close()
        If Not unit.WaitForExit(20000) Then Throw New TimeoutException()
    End Sub

    Public Function Memory(ByVal name As String) As Byte()
        Return File.ReadAllBytes(Path.Combine(folder, name & ".bin"))
    End Function

    Public ReadOnly Property Mode As String
        Get
            Return File.ReadAllText(Path.Combine(folder, "mode.txt"))
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not unit.HasExited Then unit.Kill()
        socat.Kill()
        socat.WaitForExit()
        Directory.Delete(folder, True)
    End Sub
End Class
