Imports System.Reflection
Imports JalmeRia.My

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests share FrmMain's default instance and module globals, and test parallelization is off for
''' the whole assembly.
''' </summary>
Public Class FrmMainTests
    <Fact>
    Public Sub StartShowsTheVersionBoxThenTheButtons()
        Dim form = MyProject.Forms.FrmMain
        Try
            ' Show raises Load, which shows the version box modally; MsgBoxes closes it and
            ' records its text.
            Dim texts = MsgBoxes.Shown(Sub() form.Show())
            Assert.Equal({"ZALMENEX-P01DN Version 1.18 Updater"}, texts)
            Assert.True(form.BtnWrite.Visible)
            Assert.True(form.BtnExit.Visible)
            Assert.False(form.PrgBarUpdate.Visible)
            Assert.Equal("ZALMENEX-P01DN Updater", form.Text)
        Finally
            ' Closing disposes the default instance, so the next test gets a freshly loaded form.
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub DoubleClickShowsTheVersionDetail()
        Dim form = MyProject.Forms.FrmMain
        Try
            MsgBoxes.Shown(Sub() form.Show())
            ' The detail box reads these globals; with an empty port it shows "COM Port: Nothing".
            strSelectDestination = STR_WL
            strSelectComPort = ""
            ' OnDoubleClick is protected, so it is called through reflection to raise the
            ' DoubleClick event that FrmMain_DoubleClick handles.
            Dim onDoubleClick = GetType(Control).GetMethod("OnDoubleClick", BindingFlags.NonPublic Or BindingFlags.Instance)
            Dim texts = MsgBoxes.Shown(Sub() onDoubleClick.Invoke(form, {EventArgs.Empty}))
            Assert.Equal({"ZALMENEX-P01DN Version 1.18 Updater" & vbCrLf & vbCrLf &
                          "GUI Version: 1.01" & vbCrLf & vbCrLf &
                          "Date: 170329A" & vbCrLf & vbCrLf &
                          "Destination: WL" & vbCrLf & vbCrLf &
                          "COM Port: Nothing"}, texts)
        Finally
            form.Close()
        End Try
    End Sub
End Class
