' Loads Intel HEX text from embedded resources into page arrays. A channel plan goes into 32-byte
' Eeprom pages, and a CPU image goes into 256-byte FlashRom pages indexed by address. An FPGA
' image goes into 256-byte FlashRom pages appended in file order. Each reader first resets its
' target arrays and the module address fields, picks a resource, turns CRLF into LF and pulls one
' line at a time through IsReadComplete, dispatching on the record type. The fields below are
' shared by all three readers, so calls must not overlap. A failed call returns False and leaves
' the arrays partly filled.
Option Compare Text
Imports System.Windows.Forms
Imports System.IO
Module modFile
    ''' <summary>
    ''' Staging buffer for one 256-byte FPGA page, indexed by the low address byte, with unwritten
    ''' bytes left at &amp;HFF.
    ''' </summary>
    Private PageData(&HFF) As Int16
    ''' <summary>
    ''' Staging buffer for one 32-byte Eeprom page, indexed by the low five address bits.
    ''' </summary>
    Private PageDataEeprom(&H1F) As Int16
    ''' <summary>
    ''' High address part from the latest extended-address record: a 64 KB block number for type 04,
    ''' or a byte offset for type 02 in the CPU reader.
    ''' </summary>
    Private OffsetAddress As Int32
    Private CurrentAddress As Int32
    Private StartAddress As Int32
    ''' <summary>
    ''' Next slot to fill in the staging page; reaching the page size flushes it.
    ''' </summary>
    Private PageDataIndex As Int32

    ''' <summary>
    ''' Returns True only when tgt is 12, type has a resource and the end of the text is reached
    ''' without an address outside the allowed range or a runtime error.
    ''' </summary>
    Public Function Read_Resource_Channel_Plan(ByVal tgt As Int16, ByVal type As Int32) As Boolean

        On Error GoTo ErrEnd

        ' Starts from one blank page; the loop only writes into the last entry and appends a new
        ' one each time a page fills.
        ReDim Eeprom(0)
        Eeprom(0).Initialize()


        For i As Int16 = 0 To UBound(PageDataEeprom)
            PageDataEeprom(i) = &HFF
            Eeprom(0).data(i) = PageDataEeprom(i)
        Next i

        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0

        Dim LineData As String = ""
        ' 1-based character position of the next line, as InStr and Mid expect.
        Dim ReadStart As Int64 = 1
        Dim ReadSize As Int64

        Select Case tgt
            Case 12

                Dim StrRsrc As String
                Select Case type
                    Case TYPE_CH_PLAN_JWL

                        'Channel List
                        'Applied date: 09/18/2013
                        'V2
                        StrRsrc = My.Resources.Resource1.Channel_Plan_WL__V2_130918A

                    Case TYPE_CH_PLAN_JWM

                        'Channel List
                        'Applied date: 08/20/2013
                        'V2
                        StrRsrc = My.Resources.Resource1.Channel_Plan_WM__V2_130820A

                    Case TYPE_CH_PLAN_JWH

                        'Channel List
                        'Applied date: 08/20/2013
                        'V2
                        StrRsrc = My.Resources.Resource1.Channel_Plan_WH__V2_130820A

                    Case TYPE_CH_PLAN_J1_2G

                        'Channel List
                        'Applied date: 09/18/2013
                        'V2
                        StrRsrc = My.Resources.Resource1.Channel_Plan_1_2G__V2_130918A

                    Case TYPE_CH_PLAN_JB

                        'Channel List
                        'Applied date: 03/21/2013
                        'V2
                        StrRsrc = My.Resources.Resource1.Channel_Plan_JB__V2_130321A

                    ' These types have no resource, so the call fails with Eeprom already reset to
                    ' one blank page.
                    Case TYPE_CH_PLAN_J1234B

                        GoTo ErrEnd

                    Case TYPE_CH_PLAN_J34B

                        GoTo ErrEnd

                    Case TYPE_CH_PLAN_CN2935

                        GoTo ErrEnd

                    Case Else

                        GoTo ErrEnd

                End Select

                ' Leaves a single LF per line, which IsReadComplete splits on, so LineData never
                ' keeps a trailing CR.
                StrRsrc = StrRsrc.Replace(vbCrLf, vbLf)

                Do
                    Dim RecordType As Int16

                    If True = IsReadComplete(StrRsrc, LineData, ReadStart, ReadSize) Then
                        Exit Do
                    End If

                    ' Columns follow the Intel HEX layout after the leading colon: byte count at
                    ' 2, address at 4, record type at 8 and data from 10. The trailing & makes Val
                    ' return a Long, so FFFF reads as 65535 rather than -1.
                    RecordType = CInt(Val("&H" & Mid(LineData, 8, 2) & "&"))
                    Select Case RecordType
                        Case &H4                    '04xxxxxxxxxxxx
                            ' The page is restarted without flushing, so the next data record sets
                            ' the slot from its own address.
                            OffsetAddress = CInt(Val("&H" & Mid(LineData, 10, 4) & "&"))
                            PageDataIndex = 0
                            CurrentAddress = 0
                        Case &H0                    '0000080000FFFF
                            Dim DataLine As Int16
                            DataLine = CInt(Val("&H" & Mid(LineData, 2, 2) & "&"))
                            CurrentAddress = CInt(Val("&H" & Mid(LineData, 4, 4) & "&"))

                            If tgt = 1 Or tgt = 3 Or tgt = 2 Or tgt = 7 Then
                                ' For tgt 1, 2, 3 or 7 the first byte must lie in &H200 to &HFFF;
                                ' otherwise it must lie in &H200 to &H1FFF.
                                If CurrentAddress < &H200 Or CurrentAddress > &HFFF Then
                                    Return False
                                End If
                            Else
                                If CurrentAddress < &H200 Or CurrentAddress > &H1FFF Then
                                    Return False
                                End If
                            End If

                            ' The slot comes from the record's address, so a record at &H21F
                            ' writes slot 31 and fills the page with its first byte.
                            PageDataIndex = CInt(Val("&H" & Mid(LineData, 4, 4) & "&") And &H1F)       'MOD 32

                            For i As Int32 = 0 To DataLine - 1
                                PageDataEeprom(PageDataIndex) = CInt(Val("&H" & Mid(LineData, 10 + i * 2, 2) & "&"))
                                PageDataIndex = PageDataIndex + 1

                                If PageDataIndex = 32 Then
                                    PageDataIndex = 0
                                    ' CurrentAddress is the byte just stored, in slot 31. For
                                    ' example, &H21F - 31 gives a page start of &H200 when
                                    ' OffsetAddress is 0.
                                    StartAddress = OffsetAddress * 65536 + CurrentAddress - 31
                                    Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress
                                    For k As Int16 = 0 To UBound(PageDataEeprom)
                                        Eeprom(UBound(Eeprom)).data(k) = PageDataEeprom(k)
                                        PageDataEeprom(k) = &HFF
                                    Next
                                    ' The full page is kept, and a fresh blank page becomes the
                                    ' new last entry.
                                    ReDim Preserve Eeprom(UBound(Eeprom) + 1)
                                    Eeprom(UBound(Eeprom)).Initialize()
                                End If

                                CurrentAddress = CurrentAddress + 1
                            Next i

                        Case &H1                    'Block End ""01 FFFF"
                            ' Flushes the partial page. If bytes &H200 to &H20F were written,
                            ' CurrentAddress is &H210 and PageDataIndex is 16, so the start is
                            ' &H200.
                            StartAddress = OffsetAddress * 65536 + CurrentAddress - PageDataIndex
                            Eeprom(UBound(Eeprom)).PageStartAddress = StartAddress
                            For i As Int16 = 0 To UBound(PageDataEeprom)
                                Eeprom(UBound(Eeprom)).data(i) = PageDataEeprom(i)
                                PageDataEeprom(i) = &HFF
                            Next
                            ' If data ran up to the top address, the final full page was already
                            ' flushed. For example, with &H1FE0 to &H1FFF the entry stored here is
                            ' the blank one starting at &H2000, past the limit, and it is dropped.
                            If tgt = 1 Or tgt = 3 Or tgt = 2 Or tgt = 7 Then
                                If CurrentAddress > &HFFF Then
                                    ReDim Preserve Eeprom(UBound(Eeprom) - 1)
                                End If
                            Else
                                If CurrentAddress > &H1FFF Then
                                    ReDim Preserve Eeprom(UBound(Eeprom) - 1)
                                End If
                            End If

                            PageDataIndex = 0
                    End Select
                Loop

            Case Else
                GoTo ErrEnd
        End Select

        Return True

        '   The name of file should not contain both symbols.
        'Reading
        '   "00000001FF" - End Record
        '   "000000XXXXAA" - Line of data "000000" are constant, "XXXX" is ADDRESS, "AA" is Data
        '   ":020000044000BC" - OffsetAddress
ErrEnd:

        Return False

    End Function

    ''' <summary>
    ''' Builds FlashRom as a dense array where entry n holds bytes n*&amp;H100 to
    ''' n*&amp;H100+&amp;HFF. ReadFlashRom is grown alongside it as a same-sized buffer whose data
    ''' is never set from the file.
    ''' </summary>
    Public Function Read_Resource_CPU(ByVal tgt As Int16, ByVal type As Int32) As Boolean
        '   The name of file should not contain both symbols.
        'Reading
        '   "00000001FF" - End Record
        '   "000000XXXXAA" - Line of data "000000" are constant, "XXXX" is ADDRESS, "AA" is Data
        '   ":020000044000BC" - OffsetAddress
        On Error GoTo ErrEnd
        ' Entry 0 of FlashRom starts filled with &HFF, while entry 0 of ReadFlashRom starts with
        ' zeros.
        ReDim FlashRom(0)           'for Write
        ReDim ReadFlashRom(0)       'for Read
        FlashRom(0).Initialize()
        ReadFlashRom(0).Initialize()

        For i As Int16 = 0 To UBound(PageData)
            PageData(i) = &HFF
            FlashRom(0).data(i) = PageData(i)
            ReadFlashRom(0).data(i) = &H0
        Next i

        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0

        Dim LineData As String = ""
        Dim ReadStart As Int64 = 1
        Dim ReadSize As Int64

        Select Case tgt
            Case 12

                Dim StrRsrc As String
                Select Case type
                    Case TYPE_MAIN_CPU
                        'Version 1.18
                        StrRsrc = My.Resources.Resource1.ZALMENEX_P01DN_CPU_V1_18_170323A

                    Case TYPE_RM_CPU
                        StrRsrc = My.Resources.Resource1.ZALMENEX_S01D_RM_141008A

                    Case Else
                        GoTo ErrEnd
                End Select

                StrRsrc = StrRsrc.Replace(vbCrLf, vbLf)

                Do
                    Dim RecordType As Int16

                    If True = IsReadComplete(StrRsrc, LineData, ReadStart, ReadSize) Then
                        Exit Do
                    End If

                    RecordType = CInt(Val("&H" & Mid(LineData, 8, 2) & "&"))
                    Select Case RecordType
                        Case &H2                    '02xxxxxxxxxxxx
                            ' A type 02 record carries a segment, so multiplying by 16 turns it
                            ' into a byte offset. For example, &H1000 gives &H10000.
                            OffsetAddress = CInt(Val("&H" & Mid(LineData, 10, 4) & "&") * 16)
                        Case &H0                    '0000080000FFFF
                            Dim DataLine As Int16

                            DataLine = CInt(Val("&H" & Mid(LineData, 2, 2) & "&"))
                            ' The absolute byte address is the record address plus the segment
                            ' offset, so &H0010 under &H10000 is &H10010.
                            CurrentAddress = CInt(Val("&H" & Mid(LineData, 4, 4) & "&") + OffsetAddress)

                            For i As Int32 = 0 To DataLine - 1

                                ' Grows both arrays up to the page holding this byte, filling gaps
                                ' with &HFF pages. Address &H10010 needs page index &H100, offset
                                ' &H10.
                                While UBound(FlashRom) < CurrentAddress \ &H100
                                    ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                                    FlashRom(UBound(FlashRom)).Initialize()

                                    ReDim Preserve ReadFlashRom(UBound(ReadFlashRom) + 1)
                                    ReadFlashRom(UBound(ReadFlashRom)).Initialize()

                                    For k As Int16 = 0 To &HFF
                                        FlashRom(UBound(FlashRom)).data(k) = &HFF
                                        ReadFlashRom(UBound(ReadFlashRom)).data(k) = &HFF
                                    Next k

                                    FlashRom(UBound(FlashRom)).PageStartAddress = UBound(FlashRom) * &H100
                                    ReadFlashRom(UBound(ReadFlashRom)).PageStartAddress = UBound(ReadFlashRom) * &H100
                                End While

                                ' Bytes land by address, so records may come in any order and may
                                ' skip gaps.
                                FlashRom(CurrentAddress \ &H100).data(CurrentAddress Mod &H100) = CInt(Val("&H" & Mid(LineData, 10 + i * 2, 2) & "&"))
                                CurrentAddress = CurrentAddress + 1

                            Next i

                    End Select
                Loop

            Case Else
                GoTo ErrEnd
        End Select
        Return True

ErrEnd:
        Return False

    End Function

    ''' <summary>
    ''' Reads the single FPGA resource into FlashRom in 256-byte pages in file order, using the same
    ''' flow as the channel-plan reader but without range checks.
    ''' </summary>
    Public Function Read_Resource_FPGA() As Boolean
        '   The name of file should not contain both symbols.
        'Reading
        '   "00000001FF" - End Record
        '   "000000XXXXAA" - Line of data "000000" are constant, "XXXX" is ADDRESS, "AA" is Data
        '   ":020000044000BC" - OffsetAddress

        Dim StrRsrc As String = ""

        On Error GoTo ErrEnd
        ReDim FlashRom(0)       'for Write
        FlashRom(0).Initialize()
        For i As Int16 = 0 To UBound(PageData)
            PageData(i) = &HFF
            FlashRom(0).data(i) = PageData(i)
        Next i

        OffsetAddress = 0
        PageDataIndex = 0
        CurrentAddress = 0
        StartAddress = 0

        Dim LineData As String = ""
        Dim ReadStart As Int64 = 1
        Dim ReadSize As Int64

        StrRsrc = My.Resources.Resource1.ZALMENEX_P01DN_FPGA_170116A

        StrRsrc = StrRsrc.Replace(vbCrLf, vbLf)
        Do
            Dim RecordType As Int16

            If True = IsReadComplete(StrRsrc, LineData, ReadStart, ReadSize) Then
                Exit Do
            End If

            RecordType = CInt(Val("&H" & Mid(LineData, 8, 2) & "&"))
            Select Case RecordType
                Case &H4                    '04xxxxxxxxxxxx
                    OffsetAddress = CInt(Val("&H" & Mid(LineData, 10, 4) & "&"))
                    PageDataIndex = 0
                    CurrentAddress = 0
                Case &H0                    '0000080000FFFF
                    Dim DataLine As Int16
                    DataLine = CInt(Val("&H" & Mid(LineData, 2, 2) & "&"))
                    CurrentAddress = CInt(Val("&H" & Mid(LineData, 4, 4) & "&"))

                    ' For a record at &H00F0 with 16 bytes, the slots run 240 to 255. After the
                    ' byte at &H00FF the page flushes with start &HFF - 255, which is 0 under
                    ' offset 0.
                    PageDataIndex = CInt(Val("&H" & Mid(LineData, 4, 4) & "&") And &HFF)            'MOD 256
                    For i As Int32 = 0 To DataLine - 1
                        PageData(PageDataIndex) = CInt(Val("&H" & Mid(LineData, 10 + i * 2, 2) & "&"))
                        PageDataIndex = PageDataIndex + 1

                        If PageDataIndex = 256 Then
                            PageDataIndex = 0
                            StartAddress = OffsetAddress * 65536 + CurrentAddress - 255
                            FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
                            For k As Int16 = 0 To UBound(PageData)
                                FlashRom(UBound(FlashRom)).data(k) = PageData(k)
                                PageData(k) = &HFF
                            Next
                            ReDim Preserve FlashRom(UBound(FlashRom) + 1)
                            FlashRom(UBound(FlashRom)).Initialize()
                        End If

                        CurrentAddress = CurrentAddress + 1
                    Next i

                Case &H1                    'Block End ""01 FFFF"
                    ' Start is the next address minus the bytes already staged, so a partial last
                    ' page keeps its real base address.
                    StartAddress = OffsetAddress * 65536 + CurrentAddress - PageDataIndex
                    FlashRom(UBound(FlashRom)).PageStartAddress = StartAddress
                    For i As Int16 = 0 To UBound(PageData)
                        FlashRom(UBound(FlashRom)).data(i) = PageData(i)
                        PageData(i) = &HFF
                    Next
                    PageDataIndex = 0

            End Select

        Loop
        Return True
ErrEnd:
        Return False

    End Function
    ''' <summary>
    ''' Copies the text between pStartIndex and the next LF into pTmp and advances pStartIndex past
    ''' that LF. It returns True once no LF remains, so text after the last LF is never returned.
    ''' </summary>
    Private Function IsReadComplete(ByRef pStrRsrc As String, ByRef pTmp As String, ByRef pStartIndex As Int64, ByRef pBackGetSize As Int64) As Boolean

        Dim TmpVBLFIndex As Int64
        Dim ret As Boolean

        TmpVBLFIndex = InStr(CInt(pStartIndex), pStrRsrc, vbLf)

        ' For "ab" & vbLf starting at 1, the LF is at 3, so the size is 3. Mid then takes the 2
        ' characters "ab" and the next start is 4.
        pBackGetSize = TmpVBLFIndex - pStartIndex + 1

        If 0 < TmpVBLFIndex Then
            'Read successful
            pTmp = Mid(pStrRsrc, pStartIndex, pBackGetSize - 1)
            pStartIndex = pStartIndex + pBackGetSize
            ret = False
        Else
            'overflow
            ret = True
        End If
        IsReadComplete = ret
    End Function


End Module
