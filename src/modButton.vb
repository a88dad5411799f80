Option Strict Off
Option Explicit On

Module modButton
    Public Sub InitButton()
        FrmMain.BtnWrite.Visible = True
        FrmMain.BtnExit.Visible = True
    End Sub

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
        Dim strTmp As String = ""
        Dim anRet(0) As Integer
        Dim bComm As Boolean
        Dim tgtType As Short

        bComm = False

        ' Any runtime error also lands in the handler and shows the current nErr, which is still 0
        ' if it happens before a step sets a code.
        On Error GoTo Btn_Write_Job_Err
        'Initialize
        Call InitDefaultTarget()
        Call ControlVisibleButton(False, False)
        Call ControlVisibleProgressBar(True)
        Call ControlBarStyleProgressBar(3)
        Call PutProgressBarMsg("Now connecting...")
        ''''''''''''''''''   Connect to the target   '''''''''''''''''''''''''''''''''
        tgtType = TmpTarget
        If GetUseComNo(tgtType, strCom) = True Then
            strSelectComPort = strCom
            bComm = True
        End If
        If bComm = True Then
            TargetType = tgtType
        Else
            nErr = 100
            GoTo Btn_Write_Job_Err
        End If
        ''''''''''''''''''  check boot mode   ''''''''''''''''''''''''''''''''''''
        Call ControlBarStyleProgressBar(1)
        If GetDestination(strCom, anRet) = True Then
            If CheckDestination(strCom, anRet, strRet) = True Then
                strSelectDestination = strRet
            Else
                strSelectDestination = "Nothing"
                nErr = 101
                GoTo Btn_Write_Job_Err
            End If
        Else
            ' The port is released before recovery, and the destination is read again once. A
            ' second read failure ends with 102.
            Call PortClose()
            If ReWrite_MainCPU(TargetType) = False Then
                nErr = 102
                GoTo Btn_Write_Job_Err
            End If
            If GetDestination(strCom, anRet) = True Then
                If CheckDestination(strCom, anRet, strRet) = True Then
                    strSelectDestination = strRet
                Else
                    strSelectDestination = "Nothing"
                    nErr = 101
                    GoTo Btn_Write_Job_Err
                End If
            Else
                nErr = 102
                GoTo Btn_Write_Job_Err
            End If

        End If

        ' The port is closed before the write steps begin.
        Call PortClose()

        ' Steps run in a fixed order: channel plan, main CPU, FPGA for some targets, remote CPU,
        ' then reset. The first failure skips the rest and reports 102, replacing any code the
        ' step set.
        If SubWriteChannelPlan(TargetType, nErr, strSelectDestination) = False Then
            nErr = 102
        ElseIf SubWriteMainCPU(TargetType, nErr) = False Then
            nErr = 102
        Else
            Select Case TargetType
                ' Only these targets get the FPGA write. Other targets go straight to the remote
                ' CPU.
                Case TGT_INTERSTELLA, TGT_FC_L2S_P01C, TGT_INTERSTELLA2, TGT_and_keypansys, TGT_fmww, TGT_fmrlc
                    If SubWriteFPGA(nErr, TargetType) = False Then
                        nErr = 102
                        GoTo Btn_Write_Job_Err
                    End If
            End Select
            If SubWriteRmCPU(TargetType, nErr) = False Then
                nErr = 102
            ElseIf SubResetMainCPU(nErr) = False Then
                nErr = 102
            Else
                Call ControlVisibleProgressBar(False)
                Call SetProgressBarValue(0)
                Call ControlVisibleButton(True, True)
                Call PutProgressBarMsg("")
                ' A target with no Case here finishes without a completion message.
                Select Case TargetType
                    Case TGT_INTERSTELLA
                        Call SubMsg(110, "")
                    Case TGT_FC_L2S_P01C
                        Call SubMsg(111, "")
                    Case TGT_INTERSTELLA2
                        Call SubMsg(112, "")
                    Case TGT_M30A
                        Call SubMsg(113, "")
                    Case TGT_eneloop
                        Call SubMsg(114, "")
                    Case TGT_STC2B
                        Call SubMsg(115, "")
                    Case TGT_and_keypansys
                        Call SubMsg(116, "")
                    Case TGT_kejihan
                        Call SubMsg(117, "")
                    Case TGT_fmww
                        Call SubMsg(120, "")
                    Case TGT_fmrlc
                        Call SubMsg(121, "")
                    Case TGT_650Hz
                        Call SubMsg(122, "")
                End Select
                Exit Sub
            End If
        End If

' Failed branches fall through to here, because only the success path exits early.
Btn_Write_Job_Err:
        Call PortClose()
        Call ControlVisibleProgressBar(False)
        Call ControlVisibleButton(True, True)
        Call PutProgressBarMsg("")
        Call SubMsg(nErr, "")
        Exit Sub
    End Sub

    Public Sub Btn_Exit_Job()
        ' End stops the process right after the form closes.
        FrmMain.Close()
        End
    End Sub
End Module
