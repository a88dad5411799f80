' Runs the main form's two buttons and the firmware write sequence behind the write button.
' Btn_Write_Job hides the buttons and shows a progress bar, then gets a port string for the
' selected target. It reads and checks the target's destination, rewriting the main CPU first if
' the first read fails. It then writes the channel plan, the main CPU, the FPGA for some targets
' and the remote CPU, and resets the main CPU. It stores the port, target type and destination in
' shared variables that later steps read.
Option Strict Off
Option Explicit On

Module modButton
    Public Sub InitButton()
        FrmMain.BtnWrite.Visible = True
        FrmMain.BtnExit.Visible = True
    End Sub

    ''' <summary>
    ''' The first argument always applies to BtnWrite and the second to BtnExit;
    ''' ControlVisibleButton uses the same order.
    ''' </summary>
    Public Sub ControlEnabledButton(ByVal bWrite As Boolean, ByVal bExit As Boolean)
        FrmMain.BtnWrite.Enabled = bWrite
        FrmMain.BtnExit.Enabled = bExit
    End Sub

    Public Sub ControlVisibleButton(ByVal bWrite As Boolean, ByVal bExit As Boolean)
        FrmMain.BtnWrite.Visible = bWrite
        FrmMain.BtnExit.Visible = bExit
    End Sub

    Public Sub Btn_Write_Job()

        Dim nErr As Short = 0
        Dim strCom As String = ""
        Dim strRet As String = ""
        Dim anRet(0) As Integer
        Dim bComm As Boolean
        Dim tgtType As Short

        bComm = False

        ' Runtime errors also land at Btn_Write_Job_Err, which reports nErr as it stands, so an
        ' early exception reports 0.
        On Error GoTo Btn_Write_Job_Err
        'Initialize
        Call InitDefaultTarget()
        Call ControlVisibleButton(False, False)
        Call ControlVisibleProgressBar(True)
        Call ControlBarStyleProgressBar(STYLE_MARQUEE)
        Call PutProgressBarMsg("Now connecting...")
        ''''''''''''''''''   Connect to the target   '''''''''''''''''''''''''''''''''
        tgtType = TmpTarget
        ' TargetType and strSelectComPort change only when GetUseComNo returns True; otherwise the
        ' job stops with a connect error before any port is used.
        If GetUseComNo(tgtType, strCom) = True Then
            strSelectComPort = strCom
            bComm = True
        End If
        If bComm = True Then
            TargetType = tgtType
        Else
            nErr = MSG_ERR_CONNECT
            GoTo Btn_Write_Job_Err
        End If
        ''''''''''''''''''  check boot mode   ''''''''''''''''''''''''''''''''''''
        Call ControlBarStyleProgressBar(STYLE_BLOCKS)
        ' If the first destination read succeeds, the main CPU rewrite is skipped entirely.
        If GetDestination(strCom, anRet) = True Then
            If CheckDestination(strCom, anRet, strRet) = True Then
                strSelectDestination = strRet
            Else
                strSelectDestination = "Nothing"
                nErr = MSG_ERR_DESTINATION
                GoTo Btn_Write_Job_Err
            End If
        Else
            ' The port is closed before ReWrite_MainCPU runs, and the destination read is retried
            ' once; a second failed read is reported as an update error.
            Call PortClose()
            If ReWrite_MainCPU(TargetType) = False Then
                nErr = MSG_ERR_UPDATE
                GoTo Btn_Write_Job_Err
            End If
            If GetDestination(strCom, anRet) = True Then
                If CheckDestination(strCom, anRet, strRet) = True Then
                    strSelectDestination = strRet
                Else
                    strSelectDestination = "Nothing"
                    nErr = MSG_ERR_DESTINATION
                    GoTo Btn_Write_Job_Err
                End If
            Else
                nErr = MSG_ERR_UPDATE
                GoTo Btn_Write_Job_Err
            End If

        End If

        Call PortClose()

        ' Each write runs only after the previous one returns True. A False return sets nErr to
        ' MSG_ERR_UPDATE and falls out of the If to the error label, replacing whatever code the
        ' step wrote into nErr.
        If SubWriteChannelPlan(TargetType, nErr, strSelectDestination) = False Then
            nErr = MSG_ERR_UPDATE
        ElseIf SubWriteMainCPU(TargetType, nErr) = False Then
            nErr = MSG_ERR_UPDATE
        Else
            Select Case TargetType
                ' Only these six targets get an FPGA write; every other target goes straight to
                ' the remote CPU write.
                Case TARGET_DWT_B01, TARGET_ZALMENEX_S01D, TARGET_DWT_P01, TARGET_ZALMENEX_S02D, TARGET_ZALMENEX_S02DN, TARGET_ZALMENEX_P01DN
                    If SubWriteFPGA(nErr, TargetType) = False Then
                        nErr = MSG_ERR_UPDATE
                        GoTo Btn_Write_Job_Err
                    End If
            End Select
            If SubWriteRmCPU(TargetType, nErr) = False Then
                nErr = MSG_ERR_UPDATE
            ElseIf SubResetMainCPU(nErr) = False Then
                nErr = MSG_ERR_UPDATE
            Else
                Call ControlVisibleProgressBar(False)
                ' Only the success path resets the bar value to 0.
                Call SetProgressBarValue(0)
                Call ControlVisibleButton(True, True)
                Call PutProgressBarMsg("")
                ' A TargetType not listed here finishes without any completion message.
                Select Case TargetType
                    Case TARGET_DWT_B01
                        Call SubMsg(MSG_COMPLETE_DWT_B01, "")
                    Case TARGET_ZALMENEX_S01D
                        Call SubMsg(MSG_COMPLETE_ZALMENEX_S01D, "")
                    Case TARGET_DWT_P01
                        Call SubMsg(MSG_COMPLETE_DWT_P01, "")
                    Case TARGET_DWM_01
                        Call SubMsg(MSG_COMPLETE_DWM_01, "")
                    Case TARGET_DWT_B01_E
                        Call SubMsg(MSG_COMPLETE_DWT_B01_E, "")
                    Case TARGET_DWT_P01_E
                        Call SubMsg(MSG_COMPLETE_DWT_P01_E, "")
                    Case TARGET_ZALMENEX_S02D
                        Call SubMsg(MSG_COMPLETE_ZALMENEX_S02D, "")
                    Case TARGET_DWM_02
                        Call SubMsg(MSG_COMPLETE_DWM_02, "")
                    Case TARGET_ZALMENEX_S02DN
                        Call SubMsg(MSG_COMPLETE_ZALMENEX_S02DN, "")
                    Case TARGET_ZALMENEX_P01DN
                        Call SubMsg(MSG_COMPLETE_ZALMENEX_P01DN, "")
                    Case TARGET_DWM_03N
                        Call SubMsg(MSG_COMPLETE_DWM_03N, "")
                End Select
                ' Exit Sub keeps a successful run from falling into the error cleanup.
                Exit Sub
            End If
        End If

' All failures share this cleanup, which closes the port and restores both buttons before showing
' nErr.
Btn_Write_Job_Err:
        Call PortClose()
        Call ControlVisibleProgressBar(False)
        Call ControlVisibleButton(True, True)
        Call PutProgressBarMsg("")
        Call SubMsg(nErr, "")
        Exit Sub
    End Sub

    Public Sub Btn_Exit_Job()
        ' End terminates the whole process after the form closes.
        FrmMain.Close()
        End
    End Sub
End Module
