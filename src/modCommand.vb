' Updates a serial-connected device. SubWriteChannelPlan, SubWriteFPGA, SubWriteRmCPU and
' SubWriteMainCPU each load an image through a Read_Resource_* call into the shared Eeprom or
' FlashRom arrays, open the port, and send a chain of command frames; each returns a Boolean and
' leaves the failing step's code in pErrCode. Every frame passes through fncSendBinary, or through
' fncSendBinary_erasePage for main-CPU page erase, and both pump messages while RxBuffer and
' RxReceivedIndex fill. Callers must zero RxBuffer and reset RxReceivedIndex and
' ReadRequestByteCount before each send, then read reply fields from RxBuffer. Main-CPU work
' switches into boot-loader mode and waits in waitComPort for the port to return.
Option Strict Off
Option Explicit On

Imports System.Math
Module modCommand

    ''' <summary>
    ''' Asks the device for one EEPROM page at srcAdr and unpacks the reply into pReadAdr as 16-bit
    ''' values, low byte first. Reply byte 4 is the highest index, so pReadAdr gets RxBuffer(4)+1
    ''' entries; e.g. byte 4 = 1 and bytes 5..8 = 10,2,0,1 give {522, 256}. An unlisted type returns
    ''' False without sending. A failed send closes the port, returns False and leaves pReadAdr
    ''' untouched.
    ''' </summary>
    Public Function SubSendReadEepromPage_Address(ByVal type As Integer, ByVal srcAdr As Integer, ByRef pReadAdr() As Integer) As Boolean

        Dim maxAdr As Integer
        Dim txAry(6) As Byte
        Dim bRet As Boolean
        Dim i As Integer

        bRet = True

        ' Bytes 1 and 2 hold, high byte first, the count of bytes after byte 2, which is the same
        ' rule fncSendBinary uses to size replies; here 0,4 covers bytes 3..6.
        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H4S
        txAry(3) = &H3S

        ' The type only picks the read command in byte 4; both groups share the rest of the frame.
        Select Case type
            Case 1, 3, 4, 5, 6, 8, 12 'DP-DN54DL RMINF  DP-DNxxx RRU INF,DP-P01DNxxAL,DP-P01DN44AWL,DP-P01DN40AWL
                txAry(4) = CMD_TX_READ_EEPROM_PAGE
            Case 2, 7, 11 'DP-DNxxx LNA INF,DP-P01DN40AWLA,DP-P01DN44AWLA
                txAry(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                bRet = False
                GoTo Exit_Function
        End Select

        ' The address goes high byte first, e.g. 300 gives 1 and 44. srcAdr must lie in 0..65535,
        ' since CByte raises an overflow outside that range and this function has no error
        ' handler.
        txAry(5) = CByte(srcAdr \ 256)
        txAry(6) = CByte(srcAdr Mod 256)

        ' Without this, stale bytes from an earlier reply would be read as this reply's fields;
        ' ReadRequestByteCount = -1 marks that no reply length is known yet.
        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        '通信処理 
        If fncSendBinary(txAry) = 1 Then
            ' On failure the port is closed here, so the caller must reopen it before sending any
            ' further command.
            PortClose()
            bRet = False
        Else
            maxAdr = RxBuffer(4)
            ' ReDim without Preserve replaces whatever array the caller passed in.
            ReDim pReadAdr(maxAdr)
            For i = 0 To maxAdr
                pReadAdr(i) = RxBuffer(5 + 2 * i) + 256 * RxBuffer(6 + 2 * i)
            Next i
        End If

Exit_Function:
        SubSendReadEepromPage_Address = bRet
        Exit Function

    End Function

    ''' <summary>
    ''' Sends the same request frame as SubSendReadEepromPage_Address but returns only reply byte 5
    ''' through pDstSts. An unlisted type returns False without sending. A failed send closes the
    ''' port and leaves pDstSts as it was.
    ''' </summary>
    Public Function SubSendReadEepromPage_Destination(ByVal type As Integer, ByVal srcAdr As Integer, ByRef pDstSts As Byte) As Boolean

        Dim txAry(6) As Byte
        Dim bRet As Boolean

        bRet = True

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H4S
        txAry(3) = &H3S

        Select Case type
            Case 1, 3, 4, 5, 6, 8, 12 'DP-DN54DL RMINF  DP-DNxxx RRU INF,DP-P01DNxxAL,DP-P01DN44AWL,DP-P01DN40AWL
                txAry(4) = CMD_TX_READ_EEPROM_PAGE
            Case 2, 7, 11 'DP-DNxxx LNA INF,DP-P01DN40AWLA,DP-P01DN44AWLA
                txAry(4) = CMD_RX1_READ_EEPROM_PAGE
            Case Else
                bRet = False
                GoTo Exit_Function
        End Select

        txAry(5) = CByte(srcAdr \ 256)
        txAry(6) = CByte(srcAdr Mod 256)

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        '通信処理 
        If fncSendBinary(txAry) = 1 Then
            PortClose()
            bRet = False
        Else
            pDstSts = RxBuffer(5)
            bRet = True
        End If

Exit_Function:
        SubSendReadEepromPage_Destination = bRet
        Exit Function
    End Function
    ''' <summary>
    ''' Brings the device's channel plan in line with the plan named by strText. It loads that plan
    ''' into Eeprom, reads the device's copy page by page, and writes the new plan only when
    ''' compareBuffer finds a difference. The resource is chosen with tgt, but reading, comparing
    ''' and writing use the global TargetType. An unmatched strText returns False with
    ''' MSG_ERR_CH_DEST.
    ''' </summary>
    Public Function SubWriteChannelPlan(ByVal tgt As Short, _
                                    ByRef pErrCode As Short, _
                                    ByVal strText As String) As Boolean
        Dim buf1() As stEepromData = Nothing
        Dim buf2() As stEepromData = Nothing
        Dim createType As Integer
        Dim i As Integer

        On Error GoTo Exit_Function

        ' pErrCode is set before each step, so whichever step fails leaves its own code behind.
        pErrCode = MSG_ERR_CH_DEST

        Select Case strText
            Case STR_WL : createType = TYPE_CH_PLAN_JWL
            Case STR_WM : createType = TYPE_CH_PLAN_JWM
            Case STR_WH : createType = TYPE_CH_PLAN_JWH
            Case STR_1_2G : createType = TYPE_CH_PLAN_J1_2G
            Case STR_JB : createType = TYPE_CH_PLAN_JB 'AWM
            Case Else : GoTo Exit_Function
        End Select

        'チャンネルプランデータファイルのオープン
        pErrCode = MSG_ERR_RESOURCE_READ
        ' Exit Function here and on the next check returns False, the Boolean default, because the
        ' result was never set.
        If Not Read_Resource_Channel_Plan(tgt, createType) Then Exit Function


        'COMポートの初期化、オープン
        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then Exit Function

        ' buf1 and buf2 get one entry per Eeprom page, and each entry is initialized before
        ' readChannelPlan writes into its data array.
        ReDim Preserve buf1(UBound(Eeprom))
        ReDim Preserve buf2(UBound(Eeprom))

        For i = 0 To UBound(Eeprom)
            buf1(i).Initialize()
            buf2(i).Initialize()
        Next

        SetProgressBarValue(0)
        PutProgressBarMsg("Channel plan update :" & vbCrLf & "Reading data ...")

        '機器のﾃﾞｰﾀを読み込む
        If Not readChannelPlan(TargetType, pErrCode, buf1, buf2) Then GoTo Exit_Function


        '機器側のチャンネルプランといまのと似ているか？
        If Not compareBuffer(TargetType, Eeprom, buf1, buf2) Then

            'バージョンが異なるなら新しい物を書き込む
            SetProgressBarValue(0)
            PutProgressBarMsg("Channel plan update :" & vbCrLf & "Writing new data ...")

            ' This is reached only when compareBuffer returned False; an identical plan skips the
            ' write step entirely.
            If Not writeChannelPlan(TargetType, pErrCode) Then GoTo Exit_Function

        Else
            '計算する必要が無い！パス
        End If

        ' This close is reached only on success; send helpers that fail have already closed the
        ' port themselves.
        PortClose()

        SubWriteChannelPlan = True
        Exit Function

Exit_Function:
        SubWriteChannelPlan = False
        Exit Function
    End Function

    ''' <summary>
    ''' Reprograms the FPGA configuration flash. It loads FlashRom, identifies the flash chip,
    ''' updates the EPCQ register if needed, erases a tgt-dependent number of sectors, then writes
    ''' every page from the last FlashRom entry down to the first. tgt also decides in
    ''' subSendPageData whether each data byte is bit-reversed.
    ''' </summary>
    Public Function SubWriteFPGA(ByRef pErrCode As Short, ByVal tgt As Integer) As Boolean

        Dim sendIndex As Integer
        Dim sendPages As Short
        Dim i As Short
        On Error GoTo Exit_Function

        pErrCode = MSG_ERR_FPGA_READ
        If Not Read_Resource_FPGA() Then GoTo Exit_Function

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then GoTo Exit_Function

        ' The type read here sets the global FlashType that subFlashTypeProcess acts on, so the
        ' two calls must stay in this order.
        pErrCode = MSG_ERR_FPGA_READ_FLASHTYPE
        If Not subSendReadFlashType() Then GoTo Exit_Function

        pErrCode = MSG_ERR_FPGA_READ_FLASHTYPE
        ' Both steps report MSG_ERR_FPGA_READ_FLASHTYPE, so a failed register update gives the
        ' same code as a failed type read.
        If Not subFlashTypeProcess() Then GoTo Exit_Function

        SetProgressBarValue(0)
        PutProgressBarMsg("FPGA Update :" & vbCrLf & "Erasing old data ...")

        'Erase
        pErrCode = MSG_ERR_FPGA_ERASE
        ' Sector count per target: 11 and 12 erase 32 sectors, 9 and 10 erase 8, and 13 erases 16.
        ' Any other tgt fails before anything is erased.
        Select Case tgt
            Case 11, 12
                sendPages = &H20S
            Case 9, 10
                sendPages = &H8S
            Case 13
                sendPages = &H10S
            Case Else
                GoTo Exit_Function
        End Select

        pErrCode = MSG_ERR_FPGA_ERASE

        For i = 0S To sendPages - 1S
            If Not subSendSectorErase(i) Then GoTo Exit_Function
            ' Sectors are numbered from 0, and progress reaches 100 on the last one; e.g. with 8
            ' sectors, i = 7 gives 7/7*100.
            SetProgressBarValue(i / (sendPages - 1S) * 100)
        Next


        SetProgressBarValue(0)
        PutProgressBarMsg("FPGA Update :" & vbCrLf & "Writing new data ...")

        'Write
        pErrCode = MSG_ERR_FPGA_WRITE
        ' Pages go out highest index first.
        For sendIndex = UBound(FlashRom) To 0 Step -1
            If Not subSendPageData(tgt, sendIndex) Then GoTo Exit_Function

            ' Progress is the share already sent; e.g. with UBound 9, index 9 shows 0 and index 0
            ' shows 100.
            SetProgressBarValue((UBound(FlashRom) - sendIndex) / (UBound(FlashRom)) * 100)
        Next

        PortClose()

        SubWriteFPGA = True
        Exit Function

Exit_Function:
        SubWriteFPGA = False
        Exit Function
    End Function

    ''' <summary>
    ''' Reprograms the RF remote CPU. It loads FlashRom, sends the flash-type request, bulk-erases
    ''' the flash in one command, then writes every page from the last FlashRom entry down to the
    ''' first without bit reversal.
    ''' </summary>
    Public Function SubWriteRmCPU(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        Dim sendIndex As Integer

        On Error GoTo Exit_Function

        pErrCode = MSG_ERR_RM_READ
        If Not Read_Resource_CPU(tgt, TYPE_RM_CPU) Then GoTo Exit_Function

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then GoTo Exit_Function

        pErrCode = MSG_ERR_RM_READ_FLASHTYPE
        If Not subSendReadFlashTypeForRM() Then GoTo Exit_Function

        PutProgressBarMsg("RF REMOTE CPU Update :" & vbCrLf & "Erasing old data ...")

        pErrCode = MSG_ERR_RM_ERASE
        ' A single bulk erase replaces the per-sector loop used for the FPGA, so no erase progress
        ' is shown.
        If Not subSendBulkEraseForRM() Then GoTo Exit_Function

        SetProgressBarValue(0)
        PutProgressBarMsg("RF REMOTE CPU Update :" & vbCrLf & "Writing new data ...")
        pErrCode = MSG_ERR_RM_WRITE
        For sendIndex = UBound(FlashRom) To 0 Step -1
            If Not subSendPageDataForRM(sendIndex) Then GoTo Exit_Function
            SetProgressBarValue((UBound(FlashRom) - sendIndex) / (UBound(FlashRom)) * 100)
        Next

        PortClose()

        SubWriteRmCPU = True
        Exit Function

Exit_Function:
        SubWriteRmCPU = False
        Exit Function
    End Function

    ''' <summary>
    ''' Updates the main CPU through its boot loader. The steps are: enter boot-loader mode,
    ''' reconnect, erase every application page, write FlashRom pages, read them back into
    ''' ReadFlashRom, compare byte for byte, then switch to run mode and reconnect once more. Any
    ''' mismatch or failed step returns False before run mode is requested.
    ''' </summary>
    Public Function SubWriteMainCPU(ByVal tgt As Short, ByRef pErrCode As Short) As Boolean

        ' ret holds only each page's erase result for the Select inside the erase loop.
        Dim ret As E_RCV = E_RCV.NG
        'ジャンプ先アドレスへの登録の配列
        Dim pErasePage(255) As Byte
        Dim cnt As Integer
        Dim sendIndex As Integer
        Dim pageNo As Integer
        Dim bootLoaderMode As Short

        On Error GoTo Exit_Function

        pErrCode = MSG_ERR_CPU_READ
        If Not Read_Resource_CPU(tgt, TYPE_MAIN_CPU) Then GoTo Exit_Function

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then GoTo Exit_Function

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Entring to boot loader mode ...")

        pErrCode = MSG_ERR_CPU_BOOT1
        bootLoaderMode = ENTER_BOOT_LOADER
        If Not subSendEnterBootLoaderForMainCpu(bootLoaderMode) Then GoTo Exit_Function

        ' The port is closed after the mode change and reopened by waitComPort, which first waits
        ' about five seconds and then retries PortOpen.
        PortClose()

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not waitComPort() Then GoTo Exit_Function

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Erasing old data ...")

        pErrCode = MSG_ERR_CPU_ERASE
        '成功するまで繰り返し
        For sendIndex = 0 To MAIN_CPU_APL_SIZE_MAX - 1
            ' Every page from 0 to MAIN_CPU_APL_SIZE_MAX-1 is erased, whatever the number of
            ' FlashRom pages. Retries on NG or TIMEOUT happen inside subErasePageDataForMainCpu.
            ret = subErasePageDataForMainCpu(sendIndex)

            Select Case ret

                Case E_RCV.ACK
                    '次のページへ 

                Case E_RCV.NAK
                    ' A NAK is accepted only if reading the page back shows all 256 bytes as &HFF;
                    ' any other byte fails the update.
                    If Not subReadPageDataForMainCpu_ErasePage(sendIndex, pErasePage) Then GoTo Exit_Function

                    For cnt = 0 To 255
                        If pErasePage(cnt) <> &HFFS Then
                            GoTo Exit_Function
                        End If
                    Next

                ' TIMEOUT or NG here means every retry was used up, and the port has already been
                ' closed.
                Case Else 'E_RCV.TIMEOUT E_RCV.NG 
                    GoTo Exit_Function

            End Select
            ' Progress for page p is p/(MAIN_CPU_APL_SIZE_MAX-1)*100, which reaches 100 on the
            ' last page.
            SetProgressBarValue((sendIndex / (MAIN_CPU_APL_SIZE_MAX - 1) * 100))

        Next 'ページ分ぐるぐる
        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Writing new data ...")
        'Write

        pErrCode = MSG_ERR_CPU_WRITE
        For sendIndex = UBound(FlashRom) To 0 Step -1
            If Not subSendPageDataForMainCpu(sendIndex) Then GoTo Exit_Function
            SetProgressBarValue((UBound(FlashRom) - sendIndex) / (UBound(FlashRom)) * 100)
        Next

        SetProgressBarValue(0)
        PutProgressBarMsg("MAIN CPU Update :" & vbCrLf & "Reading data ...")
        'Read

        pErrCode = MSG_ERR_CPU_READ_FLASH
        ' Read-back uses ReadFlashRom's own page list and start addresses, highest index first;
        ' each call copies 256 reply bytes into ReadFlashRom(pageNo).data.
        For pageNo = UBound(ReadFlashRom) To 0 Step -1 'RXにdataが入っている

            If Not subReadPageDataForMainCpu(pageNo) Then GoTo Exit_Function
            SetProgressBarValue((UBound(ReadFlashRom) - pageNo) / (UBound(ReadFlashRom)) * 100)
        Next

        pErrCode = MSG_ERR_CPU_VERIFY
        ' Each FlashRom page is compared with the ReadFlashRom entry of the same index.
        ' ReadFlashRom therefore needs at least as many pages, and every page is taken to be as
        ' long as FlashRom(0).data.
        For pageNo = 0 To UBound(FlashRom)
            For cnt = 0 To UBound(FlashRom(0).data)
                If ReadFlashRom(pageNo).data(cnt) <> FlashRom(pageNo).data(cnt) Then
                    GoTo Exit_Function
                End If
            Next
        Next

        SetProgressBarValue(0)
        PutProgressBarMsg("Now starting  ...")

        ' Run mode is requested only after a clean verify; a failed verify returns earlier and
        ' leaves the device in boot-loader mode.
        pErrCode = MSG_ERR_CPU_BOOT2
        bootLoaderMode = ENTER_APPLY
        If Not subSendEnterBootLoaderForMainCpu(bootLoaderMode) Then GoTo Exit_Function

        PortClose()

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not waitComPort() Then GoTo Exit_Function

        ' waitComPort leaves the port open on success, so it is closed again here; the reopen only
        ' confirms that the port came back.
        PortClose()

        SubWriteMainCPU = True
        Exit Function

Exit_Function:

        SubWriteMainCPU = False
        Exit Function
    End Function

    ''' <summary>
    ''' Restarts the main CPU without touching flash. It requests boot-loader mode, closes the port
    ''' and reopens it through waitComPort, then requests run mode and closes the port.
    ''' </summary>
    Public Function SubResetMainCPU(ByRef pErrCode As Short) As Boolean
        Dim bootLoaderMode As Short
        On Error GoTo Exit_Function

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not PortOpen(ParityNONE, 1) Then GoTo Exit_Function

        SetProgressBarValue(0)
        PutProgressBarMsg("Now starting  ...")

        pErrCode = MSG_ERR_CPU_BOOT1
        bootLoaderMode = ENTER_BOOT_LOADER
        If Not subSendEnterBootLoaderForMainCpu(bootLoaderMode) Then GoTo Exit_Function

        PortClose()

        pErrCode = MSG_ERR_COMPORT_OPEN
        If Not waitComPort() Then GoTo Exit_Function

        pErrCode = MSG_ERR_CPU_BOOT2
        bootLoaderMode = ENTER_APPLY
        If Not subSendEnterBootLoaderForMainCpu(bootLoaderMode) Then GoTo Exit_Function

        PortClose()

        SubResetMainCPU = True
        Exit Function

Exit_Function:
        SubResetMainCPU = False
        Exit Function
    End Function

    ''' <summary>
    ''' Outcome of a single erase exchange: ACK = 0, NAK = 1, TIMEOUT = 2, NG = 3.
    ''' subErasePageDataForMainCpu retries NG and TIMEOUT and stops on ACK or NAK.
    ''' </summary>
    Private Enum E_RCV As Short
        ACK = 0
        NAK
        TIMEOUT
        NG
    End Enum

    ''' <param name="bin">送る内容が入っているbyte配列</param>
    Private Function fncSendBinary(ByRef bin() As Byte) As Short
        ' Sends bin and waits for a complete reply, resending up to MAX_SEND_RETRY times. Returns
        ' 0 once a reply's status byte RxBuffer(3) is 65. Returns 1 when the tries run out or an
        ' exception occurs. A reply with status 78, or ComStatus 5, costs one try.
        Dim ret As Short
        Dim retryCount As Short
        ret = 1

        On Error GoTo Exit_Function

        ' retryCount advances only for ComStatus 4 and 5, and each try starts from a fresh send of
        ' the same frame.
        While retryCount < MAX_SEND_RETRY

            Application.DoEvents()

            'コマンドを送る
            'DiscardInBuffer と DiscardOutBuffer
            'が必要？→送るコマンドは待ち状態で送らないと駄目そう。
            FrmMain.SerialPort1.DiscardOutBuffer()
            ' Discarding both buffers drops leftover bytes so that the next reply starts at
            ' RxBuffer(0).
            FrmMain.SerialPort1.DiscardInBuffer()
            FrmMain.SerialPort1.Write(bin, 0, UBound(bin) + 1)
            ' This value stays only until three reply bytes have arrived; then the length from the
            ' reply header replaces it.
            ReadRequestByteCount = 1000

            ' ComStatus 1 keeps the wait loop running. The loop itself sets 3 or 4, and any other
            ' value set while messages are pumped, such as 5, also ends it.
            ComStatus = 1 '受信待ち中
            'TimTimeoutでタイムアウトを監視
            FrmMain.TimTimeout.Start()

            '受信してtimeoutを待つ(timerにて常時他のevent動作)
            Do

                ' DoEvents is what lets incoming bytes and TimTimeout be processed while this loop
                ' spins.
                Application.DoEvents()

                'sp.ReadExistingのかわり、1文字ずつ読み込み処理がある、それに任せる
                If RxReceivedIndex >= 3 Then
                    ' Bytes 1 and 2 are the reply length, high byte first, and count what follows
                    ' byte 2.
                    ReadRequestByteCount = RxBuffer(1) * 256 + RxBuffer(2)

                    ' A reply is complete once length+3 bytes are in; e.g. length bytes 0,2 need 5
                    ' bytes, indices 0..4.
                    If RxReceivedIndex >= ReadRequestByteCount + 3 Then
                        '読み込まれたパケットのString部をみる

                        Select Case RxBuffer(3)

                            ' Status byte 65 counts as success.
                            Case 65
                                ComStatus = 3
                                RxReceivedIndex = 0

                            ' Status byte 78 counts as a refusal, and the same frame is resent.
                            Case 78
                                ComStatus = 4
                                RxReceivedIndex = 0

                        End Select
                    End If
                End If

            Loop While ComStatus = 1
            '何らかの返事を得てループを抜ける

            '通信が成功したか返り値でretに代入

            Select Case ComStatus ' fin_status
                ' Success stops the timer and resets the indices; the reply stays in RxBuffer for
                ' the caller to read.
                Case 3 '成功！
                    ret = 0
                    'TimTimeoutは停止しておく
                    FrmMain.TimTimeout.Stop()
                    RxReceivedIndex = 0
                    ReadRequestByteCount = -1

                    GoTo Exit_Function

                ' A refusal uses up one try and loops back to resend the same frame.
                Case 4 'ACK帰ってこず
                    retryCount = retryCount + 1
                    FrmMain.TimTimeout.Stop()
                    RxReceivedIndex = 0
                    ReadRequestByteCount = -1
                    '最初に戻りもう一度送信する

                Case 5 'timeoutまたは2回通信に失敗
                    ' Status 5 also uses up a try, but unlike status 4 it leaves TimTimeout and
                    ' ReadRequestByteCount as they are before resending.
                    retryCount = retryCount + 1
                    RxReceivedIndex = 0
                    Continue While
            End Select
        End While '01に戻ってもう一度

Exit_Function:
        fncSendBinary = ret
        ' 0:OK  1:NAK,NG,STOP
    End Function
    ''' <summary>
    ''' Single-try version of fncSendBinary for page erase. It maps ComStatus 3, 4 and 5 to ACK, NAK
    ''' and TIMEOUT, so the caller can tell a refusal from a lost reply. Any other status, or an
    ''' exception, gives NG. It never closes the port.
    ''' </summary>
    Private Function fncSendBinary_erasePage(ByRef bin() As Byte) As E_RCV

        On Error GoTo Exit_Function

        fncSendBinary_erasePage = E_RCV.NG

        Application.DoEvents()

        'コマンドを送る
        'DiscardInBuffer と DiscardOutBuffer
        'が必要？→送るコマンドは待ち状態で送らないと駄目そう。 
        FrmMain.SerialPort1.DiscardOutBuffer()
        FrmMain.SerialPort1.DiscardInBuffer()
        FrmMain.SerialPort1.Write(bin, 0, UBound(bin) + 1)
        ReadRequestByteCount = 1000

        ComStatus = 1 '受信待ち中
        'TimTimeoutでタイムアウトを監視
        FrmMain.TimTimeout.Start()
        '受信してtimeoutを待つ(timerにて常時他のevent動作)
        Do

            Application.DoEvents()


            'sp.ReadExistingのかわり、1文字ずつ読み込み処理がある、それに任せる
            If RxReceivedIndex >= 3 Then
                ReadRequestByteCount = RxBuffer(1) * 256 + RxBuffer(2)

                If RxReceivedIndex >= ReadRequestByteCount + 3 Then
                    '読み込まれたパケットのString部をみる 

                    Select Case RxBuffer(3)

                        Case 65
                            ComStatus = 3
                            RxReceivedIndex = 0

                        Case 78
                            ComStatus = 4
                            RxReceivedIndex = 0
                    End Select
                End If
            End If

        Loop While ComStatus = 1
        '何らかの返事を得てループを抜ける 
        Select Case ComStatus ' fin_status
            Case 3 '成功！
                fncSendBinary_erasePage = E_RCV.ACK
                'TimTimeoutは停止しておく
                FrmMain.TimTimeout.Stop()
                RxReceivedIndex = 0
                ReadRequestByteCount = -1

            Case 4 'NAK返ってきた
                fncSendBinary_erasePage = E_RCV.NAK
                'TimTimeoutは停止しておく
                FrmMain.TimTimeout.Stop()
                RxReceivedIndex = 0
                ReadRequestByteCount = -1
            Case 5
                fncSendBinary_erasePage = E_RCV.TIMEOUT
                RxReceivedIndex = 0
            Case Else
                fncSendBinary_erasePage = E_RCV.NG
                RxReceivedIndex = 0
        End Select
        Exit Function

Exit_Function:
        fncSendBinary_erasePage = E_RCV.NG

    End Function

    ''' <summary>
    ''' Erases one FPGA flash sector. SectorNumber becomes byte 5 through an implicit narrowing
    ''' conversion, so a value above 255 raises an overflow that the handler turns into False.
    ''' </summary>
    Private Function subSendSectorErase(ByRef SectorNumber As Short) As Boolean

        Dim txAry(7) As Byte

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H5S
        txAry(3) = &H1S
        txAry(4) = &H1S
        txAry(5) = SectorNumber
        txAry(6) = &H0S
        txAry(7) = &H0S

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendSectorErase = False
        Else
            subSendSectorErase = True
        End If
        Exit Function

Exit_Function:
        subSendSectorErase = False
        Exit Function
    End Function

    ''' <summary>
    ''' Writes one FlashRom page to the FPGA flash in a 264-byte frame: five command bytes, a
    ''' three-byte address at 5..7, and the data at 8..263. For tgt 9 to 13 each data byte is
    ''' bit-reversed first; every other tgt sends the bytes as stored.
    ''' </summary>
    Private Function subSendPageData(ByVal tgt As Short, ByRef SendIndex As Integer) As Boolean

        Dim txAry(263) As Byte
        Dim tempaddr As String
        Dim cnt As Short

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H1S
        txAry(2) = &H5S
        txAry(3) = &H1S
        txAry(4) = &H3S

        tempaddr = "000000"
        ' PageStartAddress becomes six hex digits, left-padded with zeros, which are then split
        ' into three bytes high first; e.g. &H1A300 becomes "01A300" and bytes 1, &HA3, 0. An
        ' address needing more than six digits gives Left$ a negative length, which raises an
        ' error and returns False.
        tempaddr = Left$(tempaddr, Len("000000") - Len(Hex$(FlashRom(SendIndex).PageStartAddress))) & Hex$(FlashRom(SendIndex).PageStartAddress)

        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        txAry(7) = CByte(Val("&H" + Mid$(tempaddr, 5, 2) + "&"))

        Select Case tgt

            Case 1, 2, 3
                ' The loop follows the page's own data length; more than 256 bytes would run past
                ' txAry and raise an error, returning False.
                For cnt = 0 To UBound(FlashRom(SendIndex).data)
                    txAry(cnt + 8) = FlashRom(SendIndex).data(cnt)
                Next cnt


            Case 9, 10, 11, 12, 13
                For cnt = 0 To UBound(FlashRom(SendIndex).data)
                    txAry(cnt + 8) = fncChangeMsbLsb(FlashRom(SendIndex).data(cnt))
                Next cnt

            Case Else
                For cnt = 0 To UBound(FlashRom(SendIndex).data)
                    txAry(cnt + 8) = FlashRom(SendIndex).data(cnt)
                Next cnt
        End Select


        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendPageData = False
        Else
            subSendPageData = True
        End If
        Exit Function

Exit_Function:
        subSendPageData = False
        Exit Function

    End Function

    ''' <summary>
    ''' Returns in_data with its bit order reversed, so bit i moves to bit 7-i. E.g. &amp;H01 gives
    ''' &amp;H80, and &amp;H06 (bits 1 and 2) gives &amp;H60 (bits 6 and 5).
    ''' </summary>
    Private Function fncChangeMsbLsb(ByVal in_data As Byte) As Byte

        Dim bitAry(7) As Byte
        Dim ret As Byte
        Dim i As Integer

        bitAry(0) = 1S
        bitAry(1) = 2S
        bitAry(2) = 4S
        bitAry(3) = 8S
        bitAry(4) = 16S
        bitAry(5) = 32S
        bitAry(6) = 64S
        bitAry(7) = 128S

        ret = 0S

        For i = 0 To UBound(bitAry)
            ' With Option Strict Off the And result is used as a Boolean, so any nonzero value
            ' means bit i is set.
            If bitAry(i) And in_data Then
                ret = ret Or bitAry(UBound(bitAry) - i)
            End If
        Next

        fncChangeMsbLsb = ret
    End Function

    ''' <summary>
    ''' Asks for the flash chip ID and stores the matching kind in the global FlashType. Reply byte
    ''' 4 is matched against the manufacturer constants and byte 5 against the memory-type
    ''' constants. An unmatched pair leaves FLASH_TYPE_UNKNOWN but still returns True, so only a
    ''' failed send stops the caller.
    ''' </summary>
    Private Function subSendReadFlashType() As Boolean

        Dim txAry(4) As Byte
        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H2S
        txAry(3) = &H1S
        txAry(4) = &H0S

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendReadFlashType = False
            Exit Function
        End If

        '送信したパラメータを返すこと
        '　'read flash type is read data @3 flash type @4
        FlashType = FLASH_TYPE_UNKNOWN
        If RxBuffer(4) = FLASH_M_ID_ALTERA Then
            If RxBuffer(5) = FLASH_MEM_TYPE_EPCQ Then '☆   2006-02-17
                FlashType = FLASH_ALTERA_EPCQ
            ElseIf RxBuffer(5) = FLASH_MEM_TYPE_EPCS Then '☆
                FlashType = &H20S
            Else
                FlashType = FLASH_TYPE_UNKNOWN
            End If
        ElseIf RxBuffer(4) = FLASH_M_ID_WINBOND Then
            If RxBuffer(5) = FLASH_MEM_TYPE_WINBOND Then
                FlashType = FLASH_ALTERA_WINBOND
            Else
                FlashType = FLASH_TYPE_UNKNOWN
            End If
        End If

        subSendReadFlashType = True
        Exit Function

Exit_Function:
        subSendReadFlashType = False
        Exit Function

    End Function

    ''' <summary>
    ''' Only an EPCQ flash needs work here: its register value is read into NVR_Value and rewritten
    ''' by subSendWriteEpcqNVR unless it already equals NVR_EPCQ_X1. Every other FlashType, unknown
    ''' included, returns True at once. The written value is not read back.
    ''' </summary>
    Public Function subFlashTypeProcess() As Boolean

        '                               3:ATMEL  4:INTEL        '
        Dim ret As Boolean
        ret = False

        Select Case FlashType
            Case FLASH_ALTERA_EPCQ
                If Not subSendReadEpcqNVR() Then
                    ret = False
                Else
                    If NVR_Value = NVR_EPCQ_X1 Then
                        ret = True
                    Else
                        If subSendWriteEpcqNVR() Then
                            ret = True
                        Else
                            ret = False
                        End If
                    End If
                End If

            Case Else 'ATMEL_FLASH_16M
                ret = True

        End Select

        subFlashTypeProcess = ret
    End Function

    ''' <summary>
    ''' Reads the EPCQ register into the global NVR_Value. There is no error handler, so an
    ''' exception reaches the handler in SubWriteFPGA.
    ''' </summary>
    Public Function subSendReadEpcqNVR() As Boolean
        Dim txAry(4) As Byte
        Dim i As Integer

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H2S
        txAry(3) = &H1S
        txAry(4) = &H5S


        ' Zeroes RxBuffer inline, the same way clearRxBuffer does.
        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next i

        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendReadEpcqNVR = False
            Exit Function
        Else
            ' Byte 4 is the high byte and byte 5 the low one; e.g. &H12 and &H34 give &H1234.
            ' CUShort widens the byte first, because a Byte shift count is taken modulo 8, so
            ' shifting a Byte by 8 would not move its bits.
            NVR_Value = CUShort(RxBuffer(4)) << 8 Or RxBuffer(5)
        End If
        subSendReadEpcqNVR = True
        Exit Function

    End Function

    ''' <summary>
    ''' Writes the fixed two-byte value in bytes 5 and 6 into the EPCQ register. Success means only
    ''' that the device answered with status 65.
    ''' </summary>
    Public Function subSendWriteEpcqNVR() As Boolean
        Dim txAry(6) As Byte
        Dim i As Integer

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H4S
        txAry(3) = &H1S
        txAry(4) = &H6S
        txAry(5) = &HEFS
        txAry(6) = &H8FS

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next i

        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendWriteEpcqNVR = False
        Else
            subSendWriteEpcqNVR = True
        End If

        Exit Function

    End Function

    ''' <summary>
    ''' Sends the RF remote flash-type request. The reply content is not used, so this only checks
    ''' that the device answers.
    ''' </summary>
    Private Function subSendReadFlashTypeForRM() As Boolean
        Dim txAry(4) As Byte
        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H2S
        txAry(3) = &H2S
        txAry(4) = &H0S

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendReadFlashTypeForRM = False
        Else
            subSendReadFlashTypeForRM = True
        End If

        Exit Function

Exit_Function:
        subSendReadFlashTypeForRM = False
        Exit Function

    End Function

    ''' <summary>
    ''' Works like subSendPageData without bit reversal. Exactly data(0..255) of the page is copied,
    ''' so each FlashRom page must hold at least 256 bytes.
    ''' </summary>
    Private Function subSendPageDataForRM(ByRef SendIndex As Integer) As Boolean

        Dim txAry(263) As Byte
        Dim order As Short
        Dim tempaddr As String

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H1S
        txAry(2) = &H5S
        txAry(3) = &H2S
        txAry(4) = &H3S

        tempaddr = "000000"
        tempaddr = Left$(tempaddr, Len("000000") - Len(Hex$(FlashRom(SendIndex).PageStartAddress))) & Hex$(FlashRom(SendIndex).PageStartAddress)

        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        txAry(7) = CByte(Val("&H" + Mid$(tempaddr, 5, 2) + "&"))

        For order = 0 To 255
            txAry(order + 8) = FlashRom(SendIndex).data(order)
        Next order

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendPageDataForRM = False
        Else
            subSendPageDataForRM = True
        End If

        Exit Function

Exit_Function:
        subSendPageDataForRM = False
        Exit Function
    End Function

    ''' <summary>
    ''' Erases the whole RF remote flash in one command; fncSendBinary's retries cover a refused or
    ''' lost reply.
    ''' </summary>
    Private Function subSendBulkEraseForRM() As Boolean
        Dim txAry(4) As Byte
        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H2S
        txAry(3) = &H2S
        txAry(4) = &H2S

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendBulkEraseForRM = False
        Else
            subSendBulkEraseForRM = True
        End If

        Exit Function

Exit_Function:
        subSendBulkEraseForRM = False
        Exit Function
    End Function

    ''' <summary>
    ''' Writes every Eeprom page, last page first, to the device's channel-plan area. Target is a
    ''' global read by subSendWritePageDataForChannelPlan, so it must be set before each call. For
    ''' tgt 2, 7 and 11 each page goes first to CHANNEL_PLAN_RX1 and then to CHANNEL_PLAN_RX2. tgt
    ''' 9, 10 and unlisted values fail without sending.
    ''' </summary>
    Private Function writeChannelPlan(ByVal tgt As Short, _
                                      ByRef pErrCode As Short) As Boolean

        Dim cnt As Integer
        On Error GoTo Exit_Function

        Select Case tgt
            Case 1, 3, 4, 5, 6, 8, 12
                Target = CHANNEL_PLAN
                For cnt = UBound(Eeprom) To 0 Step -1
                    pErrCode = MSG_ERR_CH_WRITE
                    If Not subSendWritePageDataForChannelPlan(cnt) Then GoTo Exit_Function
                    ' Progress (UBound - cnt)/UBound*100 runs from 0 on the last page to 100 on
                    ' page 0.
                    SetProgressBarValue((UBound(Eeprom) - cnt) / (UBound(Eeprom)) * 100)
                Next
            Case 2, 7, 11
                For cnt = UBound(Eeprom) To 0 Step -1
                    Target = CHANNEL_PLAN_RX1
                    pErrCode = MSG_ERR_CH_WRITE
                    If Not subSendWritePageDataForChannelPlan(cnt) Then GoTo Exit_Function

                    Target = CHANNEL_PLAN_RX2
                    pErrCode = MSG_ERR_CH_WRITE
                    If Not subSendWritePageDataForChannelPlan(cnt) Then GoTo Exit_Function

                    SetProgressBarValue((UBound(Eeprom) - cnt) / (UBound(Eeprom)) * 100)
                Next
            Case 9, 10
                '　FPGAは先で
                GoTo Exit_Function
            Case Else
                GoTo Exit_Function
        End Select

        writeChannelPlan = True
        Exit Function

Exit_Function:
        writeChannelPlan = False
        Exit Function
    End Function

    ''' <summary>
    ''' Builds a 40-byte write frame: bytes 0..4 for the command, a two-byte page address at 5..6,
    ''' and the page's 32 data bytes at 7..38. Byte 4 depends on the global Target, and any other
    ''' Target leaves it zero. There is no error handler, so exceptions reach writeChannelPlan's
    ''' handler.
    ''' </summary>
    Private Function subSendWritePageDataForChannelPlan(ByRef SendIndex As Integer) As Boolean

        Dim txAry(39) As Byte
        Dim order As Short
        Dim tempaddr As String

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H24S
        txAry(3) = &H3S
        Select Case Target
            Case CHANNEL_PLAN '&HAS  'DP-P01DNxxAL
                txAry(4) = &HAS
            Case CHANNEL_PLAN_RX1 '&H1ES  'DP-DNxxx LNA INF
                txAry(4) = &H1ES
            Case CHANNEL_PLAN_RX2 '&H20S  'DP-DNxxx LNA INF
                txAry(4) = &H20S
        End Select

        tempaddr = "0000"
        ' The address is padded to four hex digits and split high byte first; e.g. &H1A0 becomes
        ' "01A0", bytes 1 and &HA0. More than four digits makes Left$ raise an error.
        tempaddr = Left$(tempaddr, Len("0000") - Len(Hex$(Eeprom(SendIndex).PageStartAddress))) & Hex$(Eeprom(SendIndex).PageStartAddress)
        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        For order = 0 To 31
            txAry(order + 7) = Eeprom(SendIndex).data(order)
        Next order

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendWritePageDataForChannelPlan = False
        Else
            subSendWritePageDataForChannelPlan = True
        End If

    End Function

    ''' <summary>
    ''' Reads the device's channel plan, first page to last, into pReadEep1. For tgt 2, 7 and 11 it
    ''' also reads a second copy into pReadEep2 with Target CHANNEL_PLAN_RX2. Both buffers must
    ''' already hold one initialized entry per Eeprom page. tgt 9, 10 and unlisted values return
    ''' False without reading.
    ''' </summary>
    Private Function readChannelPlan(ByVal tgt As Short, _
                                     ByRef pErrCode As Short, _
                                     ByRef pReadEep1() As stEepromData, _
                                     ByRef pReadEep2() As stEepromData) As Boolean
        Dim cnt As Integer
        On Error GoTo Exit_Function
        Select Case tgt
            Case 1, 3, 4, 5, 6, 8, 12
                Target = CHANNEL_PLAN
                For cnt = 0 To UBound(Eeprom)
                    pErrCode = MSG_ERR_CH_READ
                    If Not subSendReadPageDataForChannelPlan(cnt, pReadEep1) Then GoTo Exit_Function
                    SetProgressBarValue(cnt / (UBound(Eeprom)) * 100)
                Next

            Case 2, 7, 11
                For cnt = 0 To UBound(Eeprom)
                    Target = CHANNEL_PLAN_RX1
                    pErrCode = MSG_ERR_CH_READ
                    If Not subSendReadPageDataForChannelPlan(cnt, pReadEep1) Then GoTo Exit_Function

                    Target = CHANNEL_PLAN_RX2
                    pErrCode = MSG_ERR_CH_READ
                    If Not subSendReadPageDataForChannelPlan(cnt, pReadEep2) Then GoTo Exit_Function

                    SetProgressBarValue(cnt / (UBound(Eeprom)) * 100)
                Next cnt
            Case 9, 10
                GoTo Exit_Function

            Case Else
                GoTo Exit_Function

        End Select

        readChannelPlan = True
        Exit Function

Exit_Function:
        readChannelPlan = False
        Exit Function

    End Function

    ''' <summary>
    ''' Reads one 32-byte page at EEP_CH_PLAN_ADR + index*32 (e.g. index 2 reads from base + 64) and
    ''' copies reply bytes 4..35 into pReadEep(index).data(0..31). The read command in byte 4 comes
    ''' from the global Target. The address must fit in 16 bits, or CByte raises an error.
    ''' </summary>
    Private Function subSendReadPageDataForChannelPlan(ByVal index As Integer, _
                                                       ByRef pReadEep() As stEepromData) As Boolean

        Dim txAry(6) As Byte
        Dim cnt As Integer
        Dim adrs As Integer

        adrs = EEP_CH_PLAN_ADR + index * 32

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H4S
        txAry(3) = &H3S

        Select Case Target  'Now target
            Case CHANNEL_PLAN 'DP-P01DNxxAL
                txAry(4) = CMD_TX_READ_EEPROM_PAGE
            Case CHANNEL_PLAN_RX1 'DP-DNxxx LNA INF
                txAry(4) = CMD_RX1_READ_EEPROM_PAGE
            Case CHANNEL_PLAN_RX2 'DP-DNxxx LNA INF
                txAry(4) = &H1FS
        End Select

        txAry(5) = CByte(adrs \ 256)
        txAry(6) = CByte(adrs Mod 256)

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        '通信処理 
        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendReadPageDataForChannelPlan = False
        Else
            For cnt = 0 To 31
                pReadEep(index).data(cnt) = RxBuffer(4 + cnt)
            Next
            subSendReadPageDataForChannelPlan = True
        End If

    End Function

    ''' <summary>
    ''' Returns True only when all 32 bytes of every Eeprom page equal the device copy in readEep1,
    ''' and for types 2, 7 and 11 also the copy in readEep2. Any difference, an exception, or a type
    ''' outside 1 to 8, 11 and 12 gives False. The loops run to UBound(Eeprom), so all three arrays
    ''' need at least that many pages.
    ''' </summary>
    Private Function compareBuffer(ByVal targetType As Short, _
                                   ByVal readResource() As stEepromData, _
                                    ByVal readEep1() As stEepromData, _
                                   ByVal readEep2() As stEepromData) As Boolean

        Dim index As Integer
        Dim dataPoint As Integer

        ' True is the default that a full pass without a mismatch returns; every early exit
        ' overwrites it with False.
        compareBuffer = True

        On Error GoTo Exit_Function

        Select Case targetType
            Case 1, 5 ' LRINF ALLRRU
                For index = 0 To UBound(Eeprom)
                    For dataPoint = 0 To 31
                        If readResource(index).data(dataPoint) <> readEep1(index).data(dataPoint) Then
                            GoTo Exit_Function
                        End If
                    Next
                Next
            Case 2, 7, 11 ' L.N.A
                For index = 0 To UBound(Eeprom)
                    For dataPoint = 0 To 31
                        If readResource(index).data(dataPoint) <> readEep1(index).data(dataPoint) Then
                            GoTo Exit_Function
                        End If
                    Next
                    For dataPoint = 0 To 31
                        If readResource(index).data(dataPoint) <> readEep2(index).data(dataPoint) Then
                            GoTo Exit_Function
                        End If
                    Next
                Next
            Case 3, 6 ' Line.out
                For index = 0 To UBound(Eeprom)
                    For dataPoint = 0 To 31
                        If readResource(index).data(dataPoint) <> readEep1(index).data(dataPoint) Then
                            GoTo Exit_Function
                        End If
                    Next
                Next
            Case 4, 8 ' Line.in
                For index = 0 To UBound(Eeprom)
                    For dataPoint = 0 To 31
                        If readResource(index).data(dataPoint) <> readEep1(index).data(dataPoint) Then
                            GoTo Exit_Function
                        End If
                    Next

                Next
            Case 12 ' OPE
                For index = 0 To UBound(Eeprom)
                    For dataPoint = 0 To 31
                        If readResource(index).data(dataPoint) <> readEep1(index).data(dataPoint) Then
                            GoTo Exit_Function
                        End If
                    Next
                Next
            Case Else
                compareBuffer = False
        End Select

        Exit Function

Exit_Function:
        compareBuffer = False
        Exit Function

    End Function

    ''' <summary>
    ''' Writes one FlashRom page to the main CPU's boot loader in the same 264-byte layout as
    ''' subSendPageData, copying data(0..255) unchanged.
    ''' </summary>
    Private Function subSendPageDataForMainCpu(ByRef SendIndex As Integer) As Boolean

        Dim txAry(263) As Byte
        Dim order As Short
        Dim tempaddr As String

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H1S
        txAry(2) = &H5S
        txAry(3) = &H5S
        txAry(4) = &H3S

        tempaddr = "000000"
        tempaddr = Left$(tempaddr, Len("000000") - Len(Hex$(FlashRom(SendIndex).PageStartAddress))) & Hex$(FlashRom(SendIndex).PageStartAddress)

        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        txAry(7) = CByte(Val("&H" + Mid$(tempaddr, 5, 2) + "&"))

        For order = 0 To 255
            txAry(order + 8) = FlashRom(SendIndex).data(order)
        Next order

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendPageDataForMainCpu = False
        Else
            subSendPageDataForMainCpu = True
        End If

        Exit Function

Exit_Function:
        subSendPageDataForMainCpu = False
        Exit Function
    End Function

    ''' <summary>
    ''' Reads back the page at ReadFlashRom(SendIndex).PageStartAddress and stores reply bytes
    ''' 4..259 as its data(0..255). It sends the same command bytes as
    ''' subReadPageDataForMainCpu_ErasePage.
    ''' </summary>
    Private Function subReadPageDataForMainCpu(ByRef SendIndex As Integer) As Boolean

        Dim txAry(7) As Byte
        Dim order As Integer
        Dim tempaddr As String

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H5S
        txAry(3) = &H5S
        txAry(4) = &H4S

        tempaddr = "000000"
        tempaddr = Left$(tempaddr, Len("000000") - Len(Hex$(ReadFlashRom(SendIndex).PageStartAddress))) & Hex$(ReadFlashRom(SendIndex).PageStartAddress)

        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        txAry(7) = CByte(Val("&H" + Mid$(tempaddr, 5, 2) + "&"))

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subReadPageDataForMainCpu = False
            Exit Function
        End If

        For order = 0 To 255
            ReadFlashRom(SendIndex).data(order) = RxBuffer(order + 4)
        Next

        subReadPageDataForMainCpu = True
        Exit Function

Exit_Function:
        subReadPageDataForMainCpu = False
        Exit Function
    End Function

    ''' <summary>
    ''' Erases page pageNo, sent as byte address pageNo*256; e.g. page 3 gives "000300".
    ''' Up to 10 tries on NG or TIMEOUT; ACK or NAK stops at once. The port is closed only when
    ''' every try failed.
    ''' </summary>
    Private Function subErasePageDataForMainCpu(ByVal pageNo As Integer) As E_RCV
        Dim txAry(7) As Byte
        Dim i As Integer
        Dim tempaddr As String

        ' NG is the preset result, so an exception before the first send, or a MAX_SEND_RETRY of
        ' zero, returns NG.
        subErasePageDataForMainCpu = E_RCV.NG

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H5S
        txAry(3) = &H5S
        txAry(4) = &H1S

        tempaddr = "000000"
        tempaddr = Left$(tempaddr, Len("000000") - Len(Hex$(pageNo * 256))) & Hex$(pageNo * 256)

        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        txAry(7) = CByte(Val("&H" + Mid$(tempaddr, 5, 2) + "&"))

        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next

        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        ' loopCounter starts at 0, and only NG and TIMEOUT advance it, so the loop runs until an
        ' ACK, a NAK, or MAX_SEND_RETRY failed tries.
        Dim loopCounter As Integer

        Do Until loopCounter = MAX_SEND_RETRY
            subErasePageDataForMainCpu = fncSendBinary_erasePage(txAry)
            Select Case subErasePageDataForMainCpu
                Case E_RCV.ACK
                    Exit Do
                Case E_RCV.NAK
                    Exit Do
                Case E_RCV.NG
                    loopCounter = loopCounter + 1
                Case E_RCV.TIMEOUT
                    loopCounter = loopCounter + 1
            End Select
        Loop

        If subErasePageDataForMainCpu = E_RCV.NG Or subErasePageDataForMainCpu = E_RCV.TIMEOUT Then
            PortClose()
        End If

        Exit Function

Exit_Function:
        subErasePageDataForMainCpu = E_RCV.NG
        Exit Function

    End Function

    ''' <summary>
    ''' Reads the page at pageNo*256 into pErasePage(0 to 255), which must hold at least 256
    ''' bytes.
    ''' </summary>
    Private Function subReadPageDataForMainCpu_ErasePage(ByVal pageNo As Integer, ByRef pErasePage() As Byte) As Boolean
        Dim txAry(7) As Byte
        Dim i As Integer
        Dim tempaddr As String

        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H5S
        txAry(3) = &H5S
        txAry(4) = &H4S

        tempaddr = "000000"
        tempaddr = Left$(tempaddr, Len("000000") - Len(Hex$(pageNo * 256))) & Hex$(pageNo * 256)

        txAry(5) = CByte(Val("&H" + Mid$(tempaddr, 1, 2) + "&"))
        txAry(6) = CByte(Val("&H" + Mid$(tempaddr, 3, 2) + "&"))
        txAry(7) = CByte(Val("&H" + Mid$(tempaddr, 5, 2) + "&"))

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subReadPageDataForMainCpu_ErasePage = False
            Exit Function
        End If

        ' Reply data begins at byte 4, after the three header bytes and the status byte.
        For i = 0 To 255
            pErasePage(i) = RxBuffer(i + 4)
        Next

        subReadPageDataForMainCpu_ErasePage = True
        Exit Function

Exit_Function:
        subReadPageDataForMainCpu_ErasePage = False
        Exit Function
    End Function

    ''' <summary>
    ''' Sends the mode switch: ENTER_BOOT_LOADER and ENTER_APPLY pick different values for byte 4.
    ''' Any other Mode leaves byte 4 zero and still sends the frame.
    ''' </summary>
    Private Function subSendEnterBootLoaderForMainCpu(ByRef Mode As Short) As Boolean
        Dim txAry(4) As Byte
        On Error GoTo Exit_Function

        txAry(0) = &H2S
        txAry(1) = &H0S
        txAry(2) = &H2S
        txAry(3) = &H5S
        Select Case Mode
            Case ENTER_BOOT_LOADER
                txAry(4) = 12 ' TM_BOOTLOADER_MODE
            Case ENTER_APPLY
                txAry(4) = &HBS ' TM_RUN_MODE
        End Select

        clearRxBuffer()
        RxReceivedIndex = 0
        ReadRequestByteCount = -1

        If fncSendBinary(txAry) = 1 Then
            PortClose()
            subSendEnterBootLoaderForMainCpu = False
        Else
            subSendEnterBootLoaderForMainCpu = True
        End If
        Exit Function

Exit_Function:
        subSendEnterBootLoaderForMainCpu = False
        Exit Function

    End Function

    ''' <summary>
    ''' Hides the progress bar and resets it to 0, for an error path.
    ''' </summary>
    Private Sub subWriteErrorJob()

        'エラーした時の処理
        ControlVisibleProgressBar(False)
        SetProgressBarValue(0)

    End Sub

    ''' <summary>
    ''' Zeroes every RxBuffer entry so that a short or missing reply cannot expose bytes left from
    ''' the previous command.
    ''' </summary>
    Private Sub clearRxBuffer()
        Dim i As Integer
        For i = 0 To UBound(RxBuffer)
            RxBuffer(i) = 0
        Next i
    End Sub

    ''' <summary>
    ''' Waits for the port to come back after a mode switch. It first runs ten 500 ms timer waits
    ''' (about 5 s) while the progress bar climbs 10% per wait, then up to ten more 500 ms waits,
    ''' each followed by a PortOpen attempt. It returns True at the first successful open, leaving
    ''' the port open, and False after the tenth failure; e.g. success on the third try takes about
    ''' 6.5 s.
    ''' </summary>
    Private Function waitComPort() As Boolean
        Dim cnt As Short

        On Error GoTo Exit_Function

        cnt = 0
        Do While cnt < 10
            FrmMain.TimComportWait.Interval = 500
            FrmMain.TimComportWait.Start()
            ' Each wait spins until TimComportWait's Enabled flag turns False, pumping messages so
            ' that the timer can fire.
            Do While FrmMain.TimComportWait.Enabled
                System.Windows.Forms.Application.DoEvents()
            Loop
            cnt = cnt + 1
            SetProgressBarValue(cnt / 10 * 100)
        Loop

        cnt = 0
        Do While cnt < 10
            FrmMain.TimComportWait.Interval = 500
            FrmMain.TimComportWait.Start()
            Do While FrmMain.TimComportWait.Enabled
                System.Windows.Forms.Application.DoEvents()
            Loop

            'COMポートの初期化、オープン
            If PortOpen(ParityNONE, 1) Then
                Exit Do
            End If

            ' cnt 9 is the tenth attempt, so this exit comes after ten failed opens.
            If cnt = 9 Then
                GoTo Exit_Function
            End If

            cnt = cnt + 1

        Loop

        waitComPort = True
        Exit Function

Exit_Function:
        waitComPort = False
        Exit Function

    End Function

End Module
