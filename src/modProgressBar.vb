''' <summary>
''' Thin wrappers that drive the main form's progress bar and status label. Resetting sets the bar
''' to zero and hides it. Callers set the style (blocks, continuous or marquee from the STYLE
''' constants; other values leave it unchanged), visibility, value and message. The value goes
''' straight to the control, so it must lie within the bar's minimum and maximum.
''' </summary>
Module modProgressBar
    Public Sub InitProgressBar()
        FrmMain.PrgBarUpdate.Value = 0
        FrmMain.PrgBarUpdate.Visible = False
    End Sub
    Public Sub ControlBarStyleProgressBar(ByVal style As Int32)
        Select Case style
            Case STYLE_BLOCKS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Blocks
            Case STYLE_CONTINUOUS
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Continuous
            Case STYLE_MARQUEE
                FrmMain.PrgBarUpdate.Style = ProgressBarStyle.Marquee
        End Select
    End Sub
    Public Sub ControlVisibleProgressBar(ByVal bVisible As Boolean)
        FrmMain.PrgBarUpdate.Visible = bVisible
    End Sub
    Public Sub SetProgressBarValue(ByVal val As Int32)
        FrmMain.PrgBarUpdate.Value = val
    End Sub

    Public Sub InitProgressBarMsg()
        FrmMain.LblProgress.Text = ""
    End Sub
    Public Sub PutProgressBarMsg(ByVal strMsg As String)
        FrmMain.LblProgress.Text = strMsg
    End Sub
 
End Module
