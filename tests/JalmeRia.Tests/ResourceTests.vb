''' <summary>
''' Checks the resource readers on target 12 through the shared page arrays they fill. Because each
''' call replaces those arrays, every assertion follows its own call. A channel plan fills EEPROM
''' pages 0x200 and 0x220 with a table holding the plan count minus one, then each plan low byte
''' first: WL's 101, 97, 98 and 99 give 3, 65h, 0, 61h, 0, and so on. The table is padded with zeros
''' up to byte 16 of the second page and with FFh after that. Target and type pairs without a
''' resource return False. CPU images fill pages at 0 and 100h, and ReadFlashRom matches them in
''' length. FPGA page 0 holds no FFh byte. PageData widens Short bytes to Integer so they can be
''' compared.
''' </summary>
Public Class ResourceTests
    Private Shared Function PageData(ByVal data() As Short, ByVal count As Integer) As Integer()
        Return data.Take(count).Select(Function(b) CInt(b)).ToArray()
    End Function

    <Fact>
    Public Sub ChannelPlanFillsTwoEepromPagesFrom200()
        Assert.True(Read_Resource_Channel_Plan(12, TYPE_CH_PLAN_JWL))
        Assert.Equal({&H200, &H220}, Eeprom.Select(Function(p) p.PageStartAddress).ToArray())
        Assert.Equal({3, &H65, 0, &H61, 0, &H62, 0, &H63, 0, &HFF}, PageData(Eeprom(0).data, 10))
        Assert.All(Eeprom(0).data.Skip(16), Sub(b) Assert.Equal(0, CInt(b)))
        Assert.All(Eeprom(1).data.Take(16), Sub(b) Assert.Equal(0, CInt(b)))
        Assert.All(Eeprom(1).data.Skip(16), Sub(b) Assert.Equal(&HFF, CInt(b)))
    End Sub

    <Fact>
    Public Sub EachDestinationPlanStartsWithItsTable()
        Assert.True(Read_Resource_Channel_Plan(12, TYPE_CH_PLAN_JWM))
        Assert.Equal({3, 105, 0, 102, 0}, PageData(Eeprom(0).data, 5))
        Assert.True(Read_Resource_Channel_Plan(12, TYPE_CH_PLAN_JWH))
        Assert.Equal({4, 110, 0, 106, 0}, PageData(Eeprom(0).data, 5))
        Assert.True(Read_Resource_Channel_Plan(12, TYPE_CH_PLAN_J1_2G))
        Assert.Equal({3, 114, 0, 111, 0}, PageData(Eeprom(0).data, 5))
        Assert.True(Read_Resource_Channel_Plan(12, TYPE_CH_PLAN_JB))
        Assert.Equal({0, 3, 0, &HFF}, PageData(Eeprom(0).data, 4))
    End Sub

    <Theory>
    <InlineData(12, 18)>
    <InlineData(12, 19)>
    <InlineData(12, 20)>
    <InlineData(12, 25)>
    <InlineData(11, 21)>
    Public Sub ChannelPlanWithoutAResourceFails(ByVal tgt As Short, ByVal type As Integer)
        Assert.False(Read_Resource_Channel_Plan(tgt, type))
    End Sub

    <Fact>
    Public Sub CpuImagesFillPagesByAddress()
        Assert.True(Read_Resource_CPU(12, TYPE_MAIN_CPU))
        Assert.Equal({0, &H100}, FlashRom.Select(Function(p) p.PageStartAddress).ToArray())
        Assert.Equal(2, ReadFlashRom.Length)
        Assert.Equal({1, 4, 7}, PageData(FlashRom(0).data, 3))
        Assert.All(FlashRom(1).data.Skip(16), Sub(b) Assert.Equal(&HFF, CInt(b)))
        Assert.True(Read_Resource_CPU(12, TYPE_RM_CPU))
        Assert.Equal({1, 6, 11}, PageData(FlashRom(0).data, 3))
        Assert.False(Read_Resource_CPU(12, 2))
        Assert.False(Read_Resource_CPU(11, TYPE_MAIN_CPU))
    End Sub

    <Fact>
    Public Sub FpgaImageClosesEachPage()
        Assert.True(Read_Resource_FPGA())
        Assert.Equal({0, &H100}, FlashRom.Select(Function(p) p.PageStartAddress).ToArray())
        Assert.Equal({1, 8, 15}, PageData(FlashRom(0).data, 3))
        Assert.DoesNotContain(CShort(&HFF), FlashRom(0).data)
        Assert.All(FlashRom(1).data.Skip(16), Sub(b) Assert.Equal(&HFF, CInt(b)))
    End Sub
End Class
