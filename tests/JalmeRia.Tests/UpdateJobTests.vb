Imports JalmeRia.My
Imports Microsoft.Win32

''' <summary>
''' Runs the whole Write job against a StandIn unit on a pseudo-terminal pair, then checks the boxes
''' shown, the lines the unit printed and the memories it dumped.
''' </summary>
Public Class UpdateJobTests
    Private Const UPDATED As String = "Firmware of ZALMENEX-P01DN was updated to 1.18." & vbCrLf &
                                      "Please confirm a version from a VERSION menu of ZALMENEX-P01DN."
    Private Const FAILED As String = "An error occurred during update. After rebooting ZALMENEX-P01DN, please update it again."

    ''' <summary>Starts the form, presses Write and returns the boxes the job showed.</summary>
    Private Shared Function PressWrite() As List(Of String)
        Dim form = MyProject.Forms.FrmMain
        Try
            ' The first Shown absorbs the version box from Load, so the returned list holds only
            ' the boxes shown by the job.
            MsgBoxes.Shown(Sub() form.Show())
            Return MsgBoxes.Shown(Sub() form.BtnWrite.PerformClick())
        Finally
            ' Disposing the default form makes each PressWrite start a new form with its own Load.
            form.Close()
        End Try
    End Function

    ''' <summary>
    ''' Only as many bytes as a page's data holds are compared, starting at its PageStartAddress.
    ''' For example, a 256-byte page at 100h is checked against memory 100h to 1FFh.
    ''' </summary>
    Private Shared Sub AssertHolds(ByVal memory() As Byte, ByVal pages As IEnumerable(Of Integer), ByVal data As Func(Of Integer, IEnumerable(Of Short)), ByVal starts As Func(Of Integer, Integer))
        For Each page In pages
            Dim expected = data(page).Select(Function(b) CByte(b)).ToArray()
            Assert.Equal(expected, memory.Skip(starts(page)).Take(expected.Length).ToArray())
        Next
    End Sub

    Private Shared Sub AssertHoldsTheImages(ByVal unit As StandIn)
        ' Finish must come first, because the unit writes its memory files only when its standard
        ' input closes.
        unit.Finish()
        ' Each reader call reloads the shared arrays, so every image is reloaded just before its
        ' comparison.
        Assert.True(Read_Resource_Channel_Plan(12, TYPE_CH_PLAN_JWL))
        AssertHolds(unit.Memory("eeprom"), Enumerable.Range(0, Eeprom.Length), Function(i) Eeprom(i).data, Function(i) Eeprom(i).PageStartAddress)
        Assert.True(Read_Resource_CPU(12, TYPE_MAIN_CPU))
        AssertHolds(unit.Memory("cpu"), Enumerable.Range(0, FlashRom.Length), Function(i) FlashRom(i).data, Function(i) FlashRom(i).PageStartAddress)
        Assert.True(Read_Resource_CPU(12, TYPE_RM_CPU))
        AssertHolds(unit.Memory("rm"), Enumerable.Range(0, FlashRom.Length), Function(i) FlashRom(i).data, Function(i) FlashRom(i).PageStartAddress)
        ' The FPGA image goes bit-reversed: 01 08 0F becomes 80 10 F0.
        Assert.Equal(New Byte() {&H80, &H10, &HF0}, unit.Memory("fpga").Take(3).ToArray())
        Assert.True(Read_Resource_FPGA())
        ' Each expected byte is reversed bit by bit: 1 becomes "00000001", then "10000000", then
        ' 80h.
        AssertHolds(unit.Memory("fpga"), Enumerable.Range(0, FlashRom.Length),
                    Function(i) FlashRom(i).data.Select(Function(b) CShort(Convert.ToInt32(StrReverse(Convert.ToString(b, 2).PadLeft(8, "0"c)), 2))),
                    Function(i) FlashRom(i).PageStartAddress)
        ' The mode file reads "run" only after the unit has received the command that leaves
        ' boot-loader mode.
        Assert.Equal("run", unit.Mode)
    End Sub

    <Fact>
    Public Sub WriteUpdatesTheUnit()
        Using unit As New StandIn()
            Assert.Equal({UPDATED}, PressWrite())
            AssertHoldsTheImages(unit)
            ' The old main CPU firmware (zeros) is erased page by page up to 01DF00, past the two pages the image fills.
            Assert.True(unit.Memory("cpu").Skip(&H200).Take(480 * &H100 - &H200).All(Function(b) b = &HFF))
        End Using
    End Sub

    <Fact>
    Public Sub SecondUpdateLeavesTheMatchingPlanUnwritten()
        Using unit As New StandIn()
            Assert.Equal({UPDATED}, PressWrite())
            ' The count after the first run separates that run's lines from the second run's.
            Dim first As Integer = unit.Lines.Count
            Assert.Equal({UPDATED}, PressWrite())
            Assert.Contains("EEPROM write 0200", unit.Lines.Take(first))
            ' On the second run the plan table already matches WL, so no EEPROM page is written,
            ' but the FPGA is still rewritten.
            Assert.DoesNotContain(unit.Lines.Skip(first), Function(l) l.StartsWith("EEPROM write"))
            Assert.Contains("FPGA write 000000", unit.Lines.Skip(first))
        End Using
    End Sub

    <Fact>
    Public Sub NoRegisteredUnitAsksForTheConnection()
        ' With no key registered, GetUseComNo finds no port, and the job stops at the connection
        ' message.
        Registry.LocalMachine.DeleteSubKeyTree(PATH_REG & PATH_ZALMENEX_P01DN, False)
        Assert.Equal({"Please identify connection between ZALMENEX-P01DN and PC." & vbCrLf & "Or please install USB driver."}, PressWrite())
    End Sub

    <Fact>
    Public Sub PlansOfNoKnownDestinationAreRefused()
        ' Plan 101 is WL and plan 105 is WM, so no single set holds both, and nothing is written.
        Using unit As New StandIn("--plans", "101,105")
            Assert.Equal({"Unknown destination was detected."}, PressWrite())
            Assert.DoesNotContain(unit.Lines, Function(l) l.Contains("write"))
        End Using
    End Sub

    <Fact>
    Public Sub BlankMainCpuIsRewrittenAndTheUpdateCompletes()
        ' A blank unit answers only group 5, so reading the plan table gets no reply. The main CPU
        ' is written once by the recovery and once by the update.
        Using unit As New StandIn("--blank-cpu")
            Assert.Equal({UPDATED}, PressWrite())
            Assert.Equal(2, unit.Lines.Where(Function(l) l = "main CPU write 000000").Count())
            AssertHoldsTheImages(unit)
        End Using
    End Sub

    <Fact>
    Public Sub UnitThatStopsAnsweringFailsTheUpdate()
        Using unit As New StandIn()
            ' The unit is killed when sector 03 is erased, so the job's wait times out before the
            ' remote CPU is reached.
            unit.StopAt = "FPGA erase sector 03"
            Assert.Equal({FAILED}, PressWrite())
            Assert.DoesNotContain(unit.Lines, Function(l) l.StartsWith("remote CPU"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadsTheDestinationByteOfThePlanTable()
        Using unit As New StandIn("--plans", "105,102,103,104")
            Dim dst As Byte
            ' GetUseComNo fills strSelectComPort, which PortOpen then opens on
            ' FrmMain.SerialPort1.
            Assert.True(GetUseComNo(TARGET_ZALMENEX_P01DN, strSelectComPort))
            Assert.True(PortOpen(ParityNONE, 1))
            Try
                Assert.True(SubSendReadEepromPage_Destination(TARGET_ZALMENEX_P01DN, EEP_CH_PLAN_ADR, dst))
            Finally
                PortClose()
                ' Touching SerialPort1 created the default form, so it is disposed here to leave a
                ' fresh form for later tests.
                MyProject.Forms.FrmMain.Dispose()
            End Try
            ' The unit stores a count byte of 3 at 200h and the first plan, 105, at 201h.
            Assert.Equal(CByte(105), dst)
        End Using
    End Sub
End Class
