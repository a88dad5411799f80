Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' The firmware images in Resource1.resx, each the text of an Intel HEX file in Resources/.
    ''' </summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class Resource1

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("JalmeRia.Resource1", GetType(Resource1).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Shared ReadOnly Property Channel_Plan_WL__V2_130918A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_WL__V2_130918A")
            End Get
        End Property

        Friend Shared ReadOnly Property Channel_Plan_WM__V2_130820A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_WM__V2_130820A")
            End Get
        End Property

        Friend Shared ReadOnly Property Channel_Plan_WH__V2_130820A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_WH__V2_130820A")
            End Get
        End Property

        Friend Shared ReadOnly Property Channel_Plan_1_2G__V2_130918A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_1_2G__V2_130918A")
            End Get
        End Property

        Friend Shared ReadOnly Property Channel_Plan_JB__V2_130321A() As String
            Get
                Return ResourceManager.GetString("Channel_Plan_JB__V2_130321A")
            End Get
        End Property

        Friend Shared ReadOnly Property ZALMENEX_P01DN_CPU_V1_18_170323A() As String
            Get
                Return ResourceManager.GetString("ZALMENEX_P01DN_CPU_V1_18_170323A")
            End Get
        End Property

        Friend Shared ReadOnly Property ZALMENEX_S01D_RM_141008A() As String
            Get
                Return ResourceManager.GetString("ZALMENEX_S01D_RM_141008A")
            End Get
        End Property

        Friend Shared ReadOnly Property ZALMENEX_P01DN_FPGA_170116A() As String
            Get
                Return ResourceManager.GetString("ZALMENEX_P01DN_FPGA_170116A")
            End Get
        End Property
    End Class
End Namespace
