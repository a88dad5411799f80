Imports System.Reflection

''' <summary>
''' Runs a call that shows message boxes; a form timer, ticking inside each box's modal loop,
''' records the box's text and closes it.
''' </summary>
Friend Module MsgBoxes
    Public Function Shown(ByVal action As Action) As List(Of String)
        Dim texts As New List(Of String)
        Dim closed As New List(Of Form)
        Dim tim As New Timer() With {.Interval = 50}
        AddHandler tim.Tick,
            Sub()
                For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If box.GetType().Name = "MessageBoxForm" AndAlso Not closed.Contains(box) Then
                        texts.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                        closed.Add(box)
                        box.Close()
                    End If
                Next
            End Sub
        tim.Start()
        Try
            action()
        Finally
            tim.Dispose()
        End Try
        Return texts
    End Function
End Module
