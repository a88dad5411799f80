Option Strict Off
Option Explicit On

Imports Microsoft.Win32
Imports System.IO.Ports

Module modPort

    Public Sub InitDefaultTarget()
        TmpTarget = DEF_TARGET
        shtSelectDestination = DEF_TARGET
    End Sub

    ''' <summary>
    ''' Opens FrmMain.SerialPort1 on strSelectComPort. strSettings is "baud,parity,data,stop" as in
    ''' ParityNONE; nThreshold is the received-bytes threshold, 1 at every call. FrmMain's receive
    ''' timer takes each byte as it comes, which is that threshold: Mono has no DataReceived event
    ''' and throws on setting ReceivedBytesThreshold. False when the port can't be opened.
    ''' </summary>
    Public Function PortOpen(ByVal strSettings As String, ByVal nThreshold As Integer) As Boolean
        Dim astrSet() As String

        On Error GoTo Exit_Function

        PortOpen = False
        astrSet = Split(strSettings, ",")
        With FrmMain.SerialPort1
            .PortName = strSelectComPort
            .BaudRate = CInt(astrSet(0))
            Select Case astrSet(1)
                Case "O" : .Parity = Parity.Odd
                Case "E" : .Parity = Parity.Even
                Case Else : .Parity = Parity.None
            End Select
            .DataBits = CInt(astrSet(2))
            .StopBits = CInt(astrSet(3))
            .Open()
        End With
        PortOpen = True

Exit_Function:
    End Function

    Public Sub PortClose()
        On Error Resume Next
        If FrmMain.SerialPort1.IsOpen Then
            FrmMain.SerialPort1.Close()
        End If
    End Sub

    ''' <summary>
    ''' Looks under HKEY_LOCAL_MACHINE\PATH_REG for the model of tgt; the first device instance whose
    ''' PATH_DEVICE_PARAM subkey holds STR_PORTNAME gives strCom.
    ''' </summary>
    Public Function GetUseComNo(ByVal tgt As Short, ByRef strCom As String) As Boolean
        Dim strPath As String
        Dim keyModel As RegistryKey
        Dim keyParam As RegistryKey

        On Error GoTo Exit_Function

        GetUseComNo = False
        Select Case tgt
            Case TARGET_DWT_B01 : strPath = PATH_DWT_B01
            Case TARGET_ZALMENEX_S01D : strPath = PATH_ZALMENEX_S01D
            Case TARGET_DWT_P01 : strPath = PATH_DWT_P01
            Case TARGET_DWM_01 : strPath = PATH_DWM_01
            Case TARGET_DWT_B01_E : strPath = PATH_DWT_B01_E
            Case TARGET_DWT_P01_E : strPath = PATH_DWT_P01_E
            Case TARGET_ZALMENEX_S02D : strPath = PATH_ZALMENEX_S02D
            Case TARGET_DWM_02 : strPath = PATH_DWM_02
            Case TARGET_DWT_B01N : strPath = PATH_DWT_B01N
            Case TARGET_DWM_02N : strPath = PATH_DWM_02N
            Case TARGET_ZALMENEX_S02DN : strPath = PATH_ZALMENEX_S02DN
            Case TARGET_ZALMENEX_P01DN : strPath = PATH_ZALMENEX_P01DN
            Case TARGET_DWM_03N : strPath = PATH_DWM_03N
            Case Else : Exit Function
        End Select

        keyModel = Registry.LocalMachine.OpenSubKey(PATH_REG & strPath)
        If keyModel Is Nothing Then Exit Function

        For Each strInstance As String In keyModel.GetSubKeyNames()
            keyParam = Registry.LocalMachine.OpenSubKey(PATH_REG & strPath & strInstance & PATH_DEVICE_PARAM)
            If Not keyParam Is Nothing Then
                If Not keyParam.GetValue(STR_PORTNAME) Is Nothing Then
                    strCom = keyParam.GetValue(STR_PORTNAME)
                    GetUseComNo = True
                    Exit Function
                End If
            End If
        Next

Exit_Function:
    End Function

    ''' <summary>
    ''' Opens strCom and reads the channel-plan table at EEP_CH_PLAN_ADR into anRet. The port is left
    ''' open for the caller to close.
    ''' </summary>
    Public Function GetDestination(ByVal strCom As String, ByRef anRet() As Integer) As Boolean
        GetDestination = False
        strSelectComPort = strCom
        If Not PortOpen(ParityNONE, 1) Then Exit Function
        GetDestination = SubSendReadEepromPage_Address(TargetType, EEP_CH_PLAN_ADR, anRet)
    End Function

    ''' <summary>
    ''' True when every plan number in anRet belongs to one destination's set; strRet then names it
    ''' as SubWriteChannelPlan takes it.
    ''' </summary>
    Public Function CheckDestination(ByVal strCom As String, ByVal anRet() As Integer, ByRef strRet As String) As Boolean
        Dim astrName() As String = {STR_WL, STR_WM, STR_WH, STR_1_2G, STR_JB}
        Dim anPlan()() As Integer = {New Integer() {CH_PLAN_WL, CH_PLAN_J1316, CH_PLAN_J1720, CH_PLAN_J2124}, _
                                     New Integer() {CH_PLAN_WM, CH_PLAN_J2932, CH_PLAN_J3336, CH_PLAN_J3740}, _
                                     New Integer() {CH_PLAN_WH, CH_PLAN_J4144, CH_PLAN_J4548, CH_PLAN_J4952, CH_PLAN_J53}, _
                                     New Integer() {CH_PLAN_1_2G, CH_PLAN_1_2L, CH_PLAN_1_2M, CH_PLAN_1_2H}, _
                                     New Integer() {CH_PLAN_JB}}
        Dim i As Integer

        For i = 0 To UBound(anPlan)
            If Array.TrueForAll(anRet, Function(n) Array.IndexOf(anPlan(i), n) >= 0) Then
                strRet = astrName(i)
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Recovery when the destination can't be read: the main CPU is written again.
    ''' </summary>
    Public Function ReWrite_MainCPU(ByVal tgt As Short) As Boolean
        Dim nErr As Short
        ReWrite_MainCPU = SubWriteMainCPU(tgt, nErr)
    End Function

End Module
