' Stand-in for the ZALMENEX-P01DN receiver unit at the far end of its USB serial line; not the
' real device. It answers the frames the updater sends and keeps the unit's memories itself:
' EEPROM (32-byte pages), main CPU flash (256-byte pages, erase/write/read in boot-loader mode
' only), FPGA flash (64 KB sectors, 256-byte pages, 2-byte NVR) and remote CPU flash. Flash
' writes only clear bits, as on a real part, so an unerased page shows on read-back.
'
' mono Receiver.exe --line PATH --port PATH [--plans N,N,...] [--blank-cpu] [--dump DIR]
'   --line       its own end of the serial line
'   --port       the updater's end, registered under HKEY_LOCAL_MACHINE as a USB driver does
'   --plans      the plan numbers of the table at EEPROM 0x0200 (default the WL set)
'   --blank-cpu  no main CPU firmware: only main CPU commands are answered until it is written
'                and run mode entered
'   --dump DIR   ends when standard input ends, writing its memories to DIR first
Option Strict On
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports Microsoft.Win32

Module Receiver
    Const REG_MODEL As String = "SYSTEM\CurrentControlSet\Enum\USB\Vid_054c&Pid_0a99\"

    ReadOnly Eeprom(&H1FFF) As Byte
    ReadOnly MainCpu(&H1FFFF) As Byte
    ReadOnly Fpga(&H1FFFFF) As Byte
    ReadOnly RmCpu(&HFFFF) As Byte
    Dim Nvr As UShort = 0
    Dim BootLoader As Boolean = False
    Dim CpuBlank As Boolean = False
    ReadOnly Sync As New Object()

    Function Main(ByVal args() As String) As Integer
        Dim opts As New Dictionary(Of String, String)
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--blank-cpu" Then
                opts(args(i)) = ""
            ElseIf i + 1 < args.Length Then
                opts(args(i)) = args(i + 1)
                i += 1
            End If
        Next
        If Not opts.ContainsKey("--line") OrElse Not opts.ContainsKey("--port") Then
            Console.Error.WriteLine("usage: Receiver.exe --line PATH --port PATH [--plans N,N,...] [--blank-cpu] [--dump DIR]")
            Return 2
        End If

        Dim plans As String = If(opts.ContainsKey("--plans"), opts("--plans"), "101,97,98,99")
        Fill(Eeprom, &HFF)
        Dim nums() As String = plans.Split(","c)
        Eeprom(&H200) = CByte(nums.Length - 1)
        For i As Integer = 0 To nums.Length - 1
            Eeprom(&H201 + 2 * i) = CByte(CInt(nums(i)) And &HFF)
            Eeprom(&H202 + 2 * i) = CByte(CInt(nums(i)) >> 8)
        Next
        CpuBlank = opts.ContainsKey("--blank-cpu")
        BootLoader = CpuBlank
        Fill(MainCpu, If(CpuBlank, &HFF, 0))
        Fill(Fpga, 0)
        Fill(RmCpu, 0)

        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey(REG_MODEL & "Receiver\Device Parameters")
            key.SetValue("PortName", opts("--port"))
        End Using

        Dim server As New Thread(Sub() Serve(opts("--line")))
        server.IsBackground = True
        server.Start()
        Console.WriteLine("ready: " & opts("--port"))

        If Not opts.ContainsKey("--dump") Then
            server.Join()
            Return 0
        End If
        While Console.In.ReadLine() IsNot Nothing
        End While
        SyncLock Sync
            Dim dir As String = opts("--dump")
            File.WriteAllBytes(Path.Combine(dir, "eeprom.bin"), Eeprom)
            File.WriteAllBytes(Path.Combine(dir, "cpu.bin"), MainCpu)
            File.WriteAllBytes(Path.Combine(dir, "fpga.bin"), Fpga)
            File.WriteAllBytes(Path.Combine(dir, "rm.bin"), RmCpu)
            File.WriteAllText(Path.Combine(dir, "mode.txt"), If(BootLoader, "boot loader", "run"))
        End SyncLock
        Return 0
    End Function

    Sub Fill(ByVal mem() As Byte, ByVal value As Integer)
        For i As Integer = 0 To mem.Length - 1
            mem(i) = CByte(value)
        Next
    End Sub

    Sub Serve(ByVal line As String)
        Using port As New SerialPort(line, 38400, Parity.None, 8, StopBits.One)
            ' A read that never times out would keep Mono from ending the process.
            port.ReadTimeout = 100
            port.Open()
            Do
                If ReadBytes(port, 1)(0) <> 2 Then Continue Do
                Dim count() As Byte = ReadBytes(port, 2)
                Dim frame() As Byte = ReadBytes(port, count(0) * 256 + count(1))
                Dim reply() As Byte
                SyncLock Sync
                    reply = Answer(frame)
                End SyncLock
                If reply Is Nothing Then Continue Do
                Dim out(reply.Length + 2) As Byte
                out(0) = 2
                out(1) = CByte(reply.Length >> 8)
                out(2) = CByte(reply.Length And &HFF)
                reply.CopyTo(out, 3)
                port.Write(out, 0, out.Length)
            Loop
        End Using
    End Sub

    Function ReadBytes(ByVal port As SerialPort, ByVal count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got As Integer = 0
        While got < count
            Try
                got += port.Read(buf, got, count - got)
            Catch ex As TimeoutException
            End Try
        End While
        Return buf
    End Function

    ''' <summary>
    ''' frame is group, command and arguments; the reply is "A" or "N" and its data, or Nothing
    ''' when the unit does not answer.
    ''' </summary>
    Function Answer(ByVal frame() As Byte) As Byte()
        Dim group As Integer = If(frame.Length > 0, frame(0), -1)
        Dim cmd As Integer = If(frame.Length > 1, frame(1), -1)
        Dim addr16 As Integer = If(frame.Length > 3, frame(2) * 256 + frame(3), 0)
        Dim addr24 As Integer = If(frame.Length > 4, (CInt(frame(2)) << 16) + frame(3) * 256 + frame(4), 0)

        If CpuBlank AndAlso group <> 5 Then
            Console.WriteLine("no answer: main CPU firmware missing")
            Return Nothing
        End If

        Select Case True
            Case group = 3 AndAlso cmd = 9 AndAlso frame.Length = 4 AndAlso addr16 + 32 <= Eeprom.Length
                Console.WriteLine("EEPROM read {0:X4}", addr16)
                Return Ack(Eeprom, addr16, 32)
            Case group = 3 AndAlso cmd = &HA AndAlso frame.Length = 36 AndAlso addr16 + 32 <= Eeprom.Length
                Console.WriteLine("EEPROM write {0:X4}", addr16)
                Array.Copy(frame, 4, Eeprom, addr16, 32)
                Return Ack()
            Case group = 5 AndAlso cmd = &HC
                Console.WriteLine("main CPU: boot loader mode")
                BootLoader = True
                Return Ack()
            Case group = 5 AndAlso cmd = &HB
                Console.WriteLine("main CPU: run mode")
                BootLoader = False
                CpuBlank = False
                Return Ack()
            Case group = 5 AndAlso cmd = 1 AndAlso BootLoader AndAlso frame.Length = 5 AndAlso addr24 < MainCpu.Length
                Console.WriteLine("main CPU erase {0:X6}", addr24)
                EraseRange(MainCpu, addr24 And Not &HFF, 256)
                Return Ack()
            Case group = 5 AndAlso cmd = 3 AndAlso BootLoader AndAlso frame.Length = 261 AndAlso addr24 + 256 <= MainCpu.Length
                Console.WriteLine("main CPU write {0:X6}", addr24)
                Program(MainCpu, addr24, frame)
                Return Ack()
            Case group = 5 AndAlso cmd = 4 AndAlso BootLoader AndAlso frame.Length = 5 AndAlso addr24 + 256 <= MainCpu.Length
                Console.WriteLine("main CPU read {0:X6}", addr24)
                Return Ack(MainCpu, addr24, 256)
            Case group = 1 AndAlso cmd = 0
                Console.WriteLine("FPGA flash type")
                Return New Byte() {65, &H20, &HBA}
            Case group = 1 AndAlso cmd = 5
                Console.WriteLine("FPGA NVR read {0:X4}", Nvr)
                Return New Byte() {65, CByte(Nvr >> 8), CByte(Nvr And &HFF)}
            Case group = 1 AndAlso cmd = 6 AndAlso frame.Length = 4
                Nvr = CUShort(frame(2) * 256 + frame(3))
                Console.WriteLine("FPGA NVR write {0:X4}", Nvr)
                Return Ack()
            Case group = 1 AndAlso cmd = 1 AndAlso frame.Length = 5 AndAlso addr24 < Fpga.Length
                Console.WriteLine("FPGA erase sector {0:X2}", frame(2))
                EraseRange(Fpga, addr24 And Not &HFFFF, &H10000)
                Return Ack()
            Case group = 1 AndAlso cmd = 3 AndAlso frame.Length = 261 AndAlso addr24 + 256 <= Fpga.Length
                Console.WriteLine("FPGA write {0:X6}", addr24)
                Program(Fpga, addr24, frame)
                Return Ack()
            Case group = 2 AndAlso cmd = 0
                Console.WriteLine("remote CPU flash type")
                Return New Byte() {65, &H20, &H20}
            Case group = 2 AndAlso cmd = 2
                Console.WriteLine("remote CPU bulk erase")
                EraseRange(RmCpu, 0, RmCpu.Length)
                Return Ack()
            Case group = 2 AndAlso cmd = 3 AndAlso frame.Length = 261 AndAlso addr24 + 256 <= RmCpu.Length
                Console.WriteLine("remote CPU write {0:X6}", addr24)
                Program(RmCpu, addr24, frame)
                Return Ack()
        End Select
        Console.WriteLine("NAK group {0:X2} command {1:X2}", group, cmd)
        Return New Byte() {78}
    End Function

    Function Ack(Optional ByVal mem() As Byte = Nothing, Optional ByVal start As Integer = 0, Optional ByVal count As Integer = 0) As Byte()
        Dim reply(count) As Byte
        reply(0) = 65
        If mem IsNot Nothing Then Array.Copy(mem, start, reply, 1, count)
        Return reply
    End Function

    Sub EraseRange(ByVal mem() As Byte, ByVal start As Integer, ByVal count As Integer)
        For i As Integer = start To start + count - 1
            mem(i) = &HFF
        Next
    End Sub

    ''' <summary>
    ''' Writes the 256 data bytes after a page frame's 3-byte address; flash only clears bits.
    ''' </summary>
    Sub Program(ByVal mem() As Byte, ByVal addr As Integer, ByVal frame() As Byte)
        For i As Integer = 0 To 255
            mem(addr + i) = mem(addr + i) And frame(5 + i)
        Next
    End Sub
End Module
