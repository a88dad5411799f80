Public Class FrmMain

    Private Sub FrmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call InitDefaultTarget()
        Call InitButton()
        Call InitProgressBar()
        Call InitProgressBarMsg()
        Call SubMsg(MSG_VERSION, "")
    End Sub

    Private Sub FrmMain_DoubleClick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.DoubleClick
        Call SubMsg(MSG_VERSION_DETAIL, "")
    End Sub

    Private Sub BtnWrite_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnWrite.Click
        Call Btn_Write_Job()
    End Sub

    Private Sub BtnExit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BtnExit.Click
        Call Btn_Exit_Job()
    End Sub

    ''' <summary>
    ''' fncSendBinary and fncSendBinary_erasePage wait until ComStatus leaves 1; 5 is a timeout.
    ''' </summary>
    Private Sub TimTimeout_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimTimeout.Tick
        TimTimeout.Stop()
        ComStatus = Sts_TimeOut
    End Sub

    ''' <summary>
    ''' waitComPort waits until this timer is off.
    ''' </summary>
    Private Sub TimComportWait_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimComportWait.Tick
        TimComportWait.Stop()
    End Sub

    ''' <summary>
    ''' Mono never raises DataReceived, so every byte waiting on SerialPort1 is read here, one at a
    ''' time, into RxBuffer(RxReceivedIndex).
    ''' </summary>
    Private Sub TimReceive_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimReceive.Tick
        On Error GoTo Exit_Sub
        Do While SerialPort1.IsOpen AndAlso SerialPort1.BytesToRead > 0
            RxBuffer(RxReceivedIndex) = SerialPort1.ReadByte()
            RxReceivedIndex = RxReceivedIndex + 1
        Loop
Exit_Sub:
    End Sub

End Class
