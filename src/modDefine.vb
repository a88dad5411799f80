' Holds the constants and shared variables that the rest of this serial rewrite program reads:
' serial settings, codes for user messages, model numbers with their names, firmware versions and
' USB registry paths, channel plan codes, flash identification bytes and communication states. The
' model number ties most of it together. Each KIND_ value equals the TARGET_ value of the same
' model, and completion messages sit at 109 plus that number. Each model also has its own VERSION_
' string and PATH_ key. The public fields after the constants hold state that other modules fill
' in and read, such as the chosen port and destination, the detected flash type, page buffers for
' flash and EEPROM contents, and the receive buffer.
Option Strict Off
Option Explicit On
''' <summary>
''' Every member of a Module is shared and visible unqualified across the project, so each public
''' field here is one global copy that all forms and modules read and write. Because Option Strict
''' is Off, an Integer assigned to one of the Short fields converts implicitly. It compiles, but
''' throws an OverflowException at run time if the value is outside the Short range.
''' </summary>
Module modDefine
    '///////////////////////////////////////////////////////////////////////////
    'バージョン(仮)
    Public Const STR_GUI_VERSION As String = "1.01"
    '///////////////////////////////////////////////////////////////////////////
    '//////////////////////// 170329A： updater_V1.01用⇓/////////////////////////
    'ファイル書き込みファイル日付(ZALMENEX-P01DN表記) ---追加
    Public Const STR_VER_DATE As String = "170329A"
    '///////////////////////////////////////////////////////////////////////////
    '//////////////////////// 170329A：ここまで/////////////////////////////////
    '///////////////////////////////////////////////////////////////////////////
    'ターゲット
    Public Const DEF_TARGET As Short = 12              '///////////   Target
    '==============================================================================
    '   通信速度等
    '==============================================================================
    Public Const ParityODD As String = "38400,O,8,1" '通信Party-ODD
    Public Const ParityNONE As String = "38400,N,8,1" '通信Party-NONE
    '------------------- 読み込み行数設定用 ---------------------
    'End Subまでの行数を、ReadRequestByteCountに設定する。
    '   例）
    '        End Sub            1・・・１行
    Public ReadRequestByteCount As Integer
    '==============================================================================
    '   メッセージ
    '==============================================================================
    '接続結果メッセージ
    Public Const MSG_UNABLECONNECT As Short = 1           '接続不可
    Public Const MSG_COMPLETE As Short = 3                '通信可
    Public Const MSG_DESTINATION_ERROR As Short = 9       'デスティネーション接続不可
    Public Const MSG_VERSION As Short = 11                'バージョン取得
    Public Const MSG_ABLECONNECT As Short = 12            '接続成功(DESTINATION EntryUp用)
    Public Const MSG_REWRITE_START As Short = 13          'Rewrite開始
    Public Const MSG_REWRITE_COMPLETE As Short = 14       'Rewrite終了
    '-- エラーコード(Read,Write,Erase) --
    Public Const MSG_ERR_COMPORT_OPEN As Short = 20       'ComPort Open Error
    Public Const MSG_ERR_CH_DEST As Short = 21            'Channel Destination Error
    Public Const MSG_ERR_CH_READ As Short = 22            'Channel Read Error
    Public Const MSG_ERR_CH_WRITE As Short = 23           'Channel Write Error
    Public Const MSG_ERR_FPGA_READ As Short = 24          'FPGA Read Error
    Public Const MSG_ERR_FPGA_ERASE As Short = 25         'FPGA Erase Error
    Public Const MSG_ERR_FPGA_WRITE As Short = 26         'FPGA Write Error
    Public Const MSG_ERR_FPGA_READ_FLASHTYPE As Short = 27 'FPGA Read FlashType Error
    ''' <summary>
    ''' The RM codes mirror the FPGA codes four places higher and in the same order: read, erase,
    ''' write, read flash type (24 to 27 become 28 to 31).
    ''' </summary>
    Public Const MSG_ERR_RM_READ As Short = 28
    Public Const MSG_ERR_RM_ERASE As Short = 29
    Public Const MSG_ERR_RM_WRITE As Short = 30
    Public Const MSG_ERR_RM_READ_FLASHTYPE As Short = 31
    Public Const MSG_ERR_CPU_READ As Short = 32           'CPU Read Error
    Public Const MSG_ERR_CPU_VERIFY As Short = 33         'CPU Verify Error
    Public Const MSG_ERR_CPU_WRITE As Short = 34          'CPU Write Error
    Public Const MSG_ERR_CPU_BOOT1 As Short = 35          'CPU Boot1 Error
    Public Const MSG_ERR_CPU_BOOT2 As Short = 36          'Cpu Boot2 Error
    Public Const MSG_ERR_CPU_READ_FLASH As Short = 37     'Cpu Read Flash Error
    Public Const MSG_ERR_RESOURCE_READ As Short = 38      'Resource Read Error

    Public Const MSG_ERR_CPU_ERASE As Short = 39          'Flash Erase Error

    '-- 失敗の元となる項目(Connect,Version) --
    Public Const MSG_ERR_CONNECT As Short = 100            'Connect Error
    Public Const MSG_ERR_DESTINATION As Short = 101        'Destination Different Error
    Public Const MSG_ERR_UPDATE As Short = 102             'Update Error
    'バージョン詳細
    Public Const MSG_VERSION_DETAIL As Short = 103         'Version detail
    '終了メッセージ
    Public Const MSG_COMPLETE_DWT_B01 As Short = 110
    ''' <summary>
    ''' Each completion code is 109 plus the TARGET_ value of the same model, e.g. ZALMENEX-S01D (2)
    ''' gives 111 and ZALMENEX-P01DN (12) gives 121. Keep that offset when adding a model.
    ''' </summary>
    Public Const MSG_COMPLETE_ZALMENEX_S01D As Short = 111
    Public Const MSG_COMPLETE_DWT_P01 As Short = 112
    Public Const MSG_COMPLETE_DWM_01 As Short = 113
    Public Const MSG_COMPLETE_DWT_B01_E As Short = 114
    Public Const MSG_COMPLETE_DWT_P01_E As Short = 115
    Public Const MSG_COMPLETE_ZALMENEX_S02D As Short = 116
    Public Const MSG_COMPLETE_DWM_02 As Short = 117
    Public Const MSG_COMPLETE_DWT_B01N As Short = 118
    Public Const MSG_COMPLETE_DWM_02N As Short = 119
    Public Const MSG_COMPLETE_ZALMENEX_S02DN As Short = 120
    Public Const MSG_COMPLETE_ZALMENEX_P01DN As Short = 121
    ''' <summary>
    ''' Last completion code: 122 = 109 + 13. The run 110 to 122 has no gaps because the TARGET_
    ''' values 1 to 13 have none.
    ''' </summary>
    Public Const MSG_COMPLETE_DWM_03N As Short = 122


    '==============================================================================
    '   ボタンコントロール
    '==============================================================================
    '***** Control ID *****
    Public Const CHANNEL_PLAN As Short = 4
    Public Const CHANNEL_PLAN_RX1 As Short = 5
    Public Const CHANNEL_PLAN_RX2 As Short = 6

    '***** Normal Rewrite Control ID *****
    Public Const ENTER_BOOT_LOADER As Short = 8
    Public Const ENTER_APPLY As Short = 9

    '==============================================================================
    '   動作チェック対象機種　定義
    '==============================================================================
    '///////////   Target
    Public Const TARGET_DWT_B01 As Short = 1        'シングルSW付きデジタルTx
    Public Const TARGET_ZALMENEX_S01D As Short = 2       'デスクトップRx
    Public Const TARGET_DWT_P01 As Short = 3        'デジタルTx
    Public Const TARGET_DWM_01 As Short = 4         'ワイヤレスマイク
    Public Const TARGET_DWT_B01_E As Short = 5      'シングルSW付きデジタルTx (e-AMS付き)
    Public Const TARGET_DWT_P01_E As Short = 6      'デジタルTx (e-AMS付き)
    Public Const TARGET_ZALMENEX_S02D As Short = 7       'デスクトップRx V2
    Public Const TARGET_DWM_02 As Short = 8         'ワイヤレスマイク V2
    Public Const TARGET_DWT_B01N As Short = 9       'シングルSW付きデジタルTx (6ma版)
    Public Const TARGET_DWM_02N As Short = 10       'VoP対応デジタルワイヤレスマイクシステム
    Public Const TARGET_ZALMENEX_S02DN As Short = 11     'デスクトップ型デジタルワイヤレスレシーバー
    Public Const TARGET_ZALMENEX_P01DN As Short = 12     'ポータブル型デジタルワイヤレスレシーバー
    Public Const TARGET_DWM_03N As Short = 13       'VoP対応ハンドヘルドワイヤレスマイクシステム

    '///////////  複数接続数
    Public Const MAX_PORT_OPEN As Short = 10        'Max Port Open

    '///////////  Data 再送回数
    Public Const MAX_SEND_RETRY As Short = 10               'Send Retry Count


    '///////////////////////////////////////////////////////////////////////////
    'for Version Check
    '///////////////////////////////////////////////////////////////////////////
    Public Const KIND_DWT_B01 As Short = 1             'シングルSW付きデジタルTx
    Public Const KIND_ZALMENEX_S01D As Short = 2            'デスクトップRx
    Public Const KIND_DWT_P01 As Short = 3             'デジタルTx
    Public Const KIND_DWM_01 As Short = 4              'ワイヤレスマイク
    Public Const KIND_ZALMENEX_S02D As Short = 7            'デスクトップRx V2
    Public Const KIND_DWM_02 As Short = 8               'ワイヤレスマイク V2
    Public Const KIND_DWT_B01N As Short = 9
    Public Const KIND_DWM_02N As Short = 10             'VoP対応デジタルワイヤレスマイクシステム
    Public Const KIND_ZALMENEX_S02DN As Short = 11           'デスクトップ型デジタルワイヤレスレシーバー
    Public Const KIND_ZALMENEX_P01DN As Short = 12           'ポータブル型デジタルワイヤレスレシーバー
    Public Const KIND_DWM_03N As Short = 13             'VoP対応ハンドヘルドワイヤレスマイクシステム

    ''' <summary>
    ''' Eleven display names, one for each of the eleven KIND_ values; like KIND_, they have no
    ''' entries for the _E models.
    ''' </summary>
    Public Const STR_DWT_B01 As String = "DWT-B01"
    Public Const STR_ZALMENEX_S01D As String = "ZALMENEX-S01D"
    Public Const STR_DWT_P01 As String = "DWT-P01"
    Public Const STR_DWM_01 As String = "DWM-01"
    Public Const STR_ZALMENEX_S02D As String = "ZALMENEX-S02D"
    Public Const STR_DWM_02 As String = "DWM-02"
    Public Const STR_DWT_B01D As String = "DWT-B01N"
    Public Const STR_DWM_02N As String = "DWM-02N"
    Public Const STR_ZALMENEX_S02DN As String = "ZALMENEX-S02DN"
    Public Const STR_ZALMENEX_P01DN As String = "ZALMENEX-P01DN"
    Public Const STR_DWM_03N As String = "DWM-03N"

    ''' <summary>
    ''' Every value is one digit, a dot and two digits, so comparing two of them as text orders them
    ''' the same way as comparing them as numbers, as long as new values keep that form.
    ''' </summary>
    Public Const VERSION_DWT_B01 As String = "1.20"
    Public Const VERSION_ZALMENEX_S01D As String = "1.12"
    Public Const VERSION_DWT_P01 As String = "1.20"
    Public Const VERSION_DWM_01 As String = "1.10"
    Public Const VERSION_DWT_B01_E As String = "2.10"
    Public Const VERSION_DWT_P01_E As String = "2.10"
    Public Const VERSION_ZALMENEX_S02D As String = "1.02"
    Public Const VERSION_DWM_02 As String = "1.01"
    Public Const VERSION_DWT_B01N As String = "1.03"
    Public Const VERSION_DWM_02N As String = "1.04"
    Public Const VERSION_ZALMENEX_S02DN As String = "1.01"
    Public Const VERSION_ZALMENEX_P01DN As String = "1.18"
    Public Const VERSION_DWM_03N As String = "1.00"

    ''' <summary>
    ''' A model path is appended directly, e.g. PATH_REG &amp; PATH_ZALMENEX_P01DN gives
    ''' SYSTEM\CurrentControlSet\Enum\USB\Vid_054c&amp;Pid_0a99\. The model paths carry their own
    ''' leading and trailing backslashes. Windows registry key names ignore case, so the lower case
    ''' "Vid_" and "Pid_" still match.
    ''' </summary>
    Public Const PATH_REG As String = "SYSTEM\CurrentControlSet\Enum\USB"
    ''' <summary>
    ''' All thirteen model paths share the same vendor part and differ only in the product part,
    ''' which is what separates one model's key from another under PATH_REG.
    ''' </summary>
    Public Const PATH_DWT_B01 As String = "\Vid_054c&Pid_0363\"
    Public Const PATH_ZALMENEX_S01D As String = "\Vid_054c&Pid_0364\"
    Public Const PATH_DWT_P01 As String = "\Vid_054c&Pid_03d2\"
    Public Const PATH_DWM_01 As String = "\Vid_054c&Pid_03f5\"
    Public Const PATH_DWT_B01_E As String = "\Vid_054c&Pid_04c5\"
    Public Const PATH_DWT_P01_E As String = "\Vid_054c&Pid_04ec\"
    Public Const PATH_ZALMENEX_S02D As String = "\Vid_054c&Pid_06a6\"
    Public Const PATH_DWM_02 As String = "\Vid_054c&Pid_06af\"
    Public Const PATH_DWT_B01N As String = "\Vid_054c&Pid_097f\"
    Public Const PATH_DWM_02N As String = "\Vid_054c&Pid_0980\"
    Public Const PATH_ZALMENEX_S02DN As String = "\Vid_054c&Pid_0a98\"
    Public Const PATH_ZALMENEX_P01DN As String = "\Vid_054c&Pid_0a99\"
    Public Const PATH_DWM_03N As String = "\Vid_054c&Pid_0a9a\"

    ''' <summary>
    ''' Has a leading backslash but no trailing one, so it fits after an instance key name. In the
    ''' Windows USB enumeration tree, the instance key holds the DeviceDesc value and its Device
    ''' Parameters subkey holds PortName, the COM port name such as COM3.
    ''' </summary>
    Public Const PATH_DEVICE_PARAM As String = "\Device Parameters"
    Public Const STR_DEVICE_DESC As String = "DeviceDesc"
    Public Const STR_PORTNAME As String = "PortName"
    '--- デバイスタイプ ---
    Public Const STR_DEVICE_DESCRIPTOR_TX As String = "Sony Digital Wireless Transmitter"
    Public Const STR_DEVICE_DESCRIPTOR_RX As String = "Sony Digital Wireless Receiver"
    Public Const STR_DEVICE_DESCRIPTOR_MIC As String = "Sony Digital Wireless Microphone"

    Public strSelectComPort As String = ""
    ''' <summary>
    ''' Defaults to the text "Nothing", not to the Nothing reference, so a test with IsNothing or
    ''' against an empty string treats it as already set.
    ''' </summary>
    Public strSelectDestination As String = "Nothing"
    ''' <summary>
    ''' The unit whose name messages 11, 100, 102 and 103 show.
    ''' </summary>
    Public shtSelectDestination As Short
    '///////////////////////////////////////////////////////////////////////////
    'for Show Channel Plan 
    '///////////////////////////////////////////////////////////////////////////
    '///////////////////////////////////////////////////////////////////////////
    'Channel Plan Type
    '///////////////////////////////////////////////////////////////////////////
    Public Const TYPE_CH_PLAN_CE3338 As Short = 10
    Public Const TYPE_CH_PLAN_CE4248 As Short = 11
    Public Const TYPE_CH_PLAN_CE5157 As Short = 12
    Public Const TYPE_CH_PLAN_CE6267 As Short = 13
    Public Const TYPE_CH_PLAN_U1424 As Short = 14
    Public Const TYPE_CH_PLAN_U3040 As Short = 15
    Public Const TYPE_CH_PLAN_U4250 As Short = 16
    Public Const TYPE_CH_PLAN_JB As Short = 17
    Public Const TYPE_CH_PLAN_J1234B As Short = 18
    Public Const TYPE_CH_PLAN_J34B As Short = 19
    Public Const TYPE_CH_PLAN_CN2935 As Short = 20
    Public Const TYPE_CH_PLAN_JWL As Short = 21
    Public Const TYPE_CH_PLAN_JWM As Short = 22
    Public Const TYPE_CH_PLAN_JWH As Short = 23
    Public Const TYPE_CH_PLAN_J1_2G As Short = 24

    '///////////////////////////////////////////////////////////////////////////
    'RM CPU
    '///////////////////////////////////////////////////////////////////////////
    Public Const TYPE_MAIN_CPU As Integer = 0
    Public Const TYPE_RM_CPU As Integer = 1

    '製品情報
    Public Const STR_CE3338 As String = "CE3338"
    Public Const STR_CE4248 As String = "CE4248"
    Public Const STR_CE5157 As String = "CE5157"
    Public Const STR_CE6267 As String = "CE6267"
    Public Const STR_U3040 As String = "U3040"
    Public Const STR_U4250 As String = "U4250"
    Public Const STR_U1424 As String = "U1424"
    Public Const STR_JB As String = "JB"
    Public Const STR_J1234B As String = "J1234B"
    Public Const STR_J34B As String = "J34B"
    Public Const STR_WL As String = "WL"
    Public Const STR_WM As String = "WM"
    Public Const STR_WH As String = "WH"
    Public Const STR_1_2G As String = "1.2G"
    Public Const STR_CN2935 As String = "CN2935"

    '///////////////////////////////////////////////////////////////////////////
    'Channel Plan
    '///////////////////////////////////////////////////////////////////////////
    '/* 国際　CE3338 */                                  ' '100k step
    Public Const CH_PLAN_CE33 As Short = 41                    ' 33
    Public Const CH_PLAN_CE36 As Short = 42                    ' 36
    Public Const CH_PLAN_CE38 As Short = 43                    ' 38

    '/* 国際　CE4248 */                                 ' '100k step
    Public Const CH_PLAN_CE42 As Short = 37                    ' 42
    Public Const CH_PLAN_CE45 As Short = 38                    ' 45
    Public Const CH_PLAN_CE48 As Short = 39                    ' 48

    '/* 国際　CE5157 */                                ' '100k step
    Public Const CH_PLAN_CE51 As Short = 45                    ' 51
    Public Const CH_PLAN_CE54 As Short = 46                    ' 54
    Public Const CH_PLAN_CE57 As Short = 47                    ' 57

    '/* 国際　CE6267 */                                 ' '100k step
    Public Const CH_PLAN_CE62 As Short = 33                    ' 62
    Public Const CH_PLAN_CE67 As Short = 35                    ' 67

    '/* 米国　U1416 */
    Public Const CH_PLAN_U1416 As Short = 25

    '/* 米国　U1820 */
    Public Const CH_PLAN_U1820 As Short = 26

    '/* 米国　U2224 */
    Public Const CH_PLAN_U2224 As Short = 27

    '/* 米国　U3032 */
    Public Const CH_PLAN_U3032 As Short = 17

    '/* 米国　U3436 */
    Public Const CH_PLAN_U3436 As Short = 18

    '/* 米国　U3840 */
    Public Const CH_PLAN_U3840 As Short = 19

    '/* 米国　U4244 */
    Public Const CH_PLAN_U4244 As Short = 20

    '/* 米国　U4648 */
    Public Const CH_PLAN_U4648 As Short = 21

    '/* 米国　U5052 */
    Public Const CH_PLAN_U5052 As Short = 22

    '/* 日本　J1～J4 */
    Public Const CH_PLAN_J1 As Short = 65
    Public Const CH_PLAN_J2 As Short = 66
    Public Const CH_PLAN_J3 As Short = 68
    Public Const CH_PLAN_J4 As Short = 72

    '/* 日本 JB */
    Public Const CH_PLAN_JB As Short = 3

    '/* カナダ CN2935 */
    Public Const CH_PLAN_CN29 As Short = 129
    Public Const CH_PLAN_CN32 As Short = 130
    Public Const CH_PLAN_CN35 As Short = 131

    'JWL
    Public Const CH_PLAN_WL As Short = 101          'WL
    Public Const CH_PLAN_J1316 As Short = 97        'J1316
    Public Const CH_PLAN_J1720 As Short = 98        'J1720
    Public Const CH_PLAN_J2124 As Short = 99        'J2124
    'JWM
    Public Const CH_PLAN_WM As Short = 105          'WM
    Public Const CH_PLAN_J2932 As Short = 102       'J2932
    Public Const CH_PLAN_J3336 As Short = 103       'J3336
    Public Const CH_PLAN_J3740 As Short = 104       'J3740
    'JWH
    Public Const CH_PLAN_WH As Short = 110          'WH
    Public Const CH_PLAN_J4144 As Short = 106       'J4144
    Public Const CH_PLAN_J4548 As Short = 107       'J4548
    Public Const CH_PLAN_J4952 As Short = 108       'J4952
    Public Const CH_PLAN_J53 As Short = 109         'J53
    '1-2G
    Public Const CH_PLAN_1_2G As Short = 114        '1_2G
    Public Const CH_PLAN_1_2L As Short = 111        '1_2L
    Public Const CH_PLAN_1_2M As Short = 112        '1_2M
    Public Const CH_PLAN_1_2H As Short = 113        '1_2H

    '********************************* Style Flag *********************************
    Public Const STYLE_BLOCKS As Integer = 1
    Public Const STYLE_CONTINUOUS As Integer = 2
    Public Const STYLE_MARQUEE As Integer = 3

    ''' <summary>
    ''' &amp;H200 is 512 in decimal.
    ''' </summary>
    Public Const EEP_CH_PLAN_ADR As Integer = &H200

    '***** Main CPU *****
    Public Const CMD_TX_READ_EEPROM_PAGE As Byte = &H9
    Public Const CMD_RX1_READ_EEPROM_PAGE As Byte = &H1D

    Public Const MAIN_CPU_APL_SIZE_MAX As Integer = 480
    ''' <summary>
    ''' Also fixes the length of stData.data, so changing it resizes every page buffer in FlashRom
    ''' and ReadFlashRom.
    ''' </summary>
    Public Const MAIN_CPU_PAGE_SIZE As Integer = 256
    ''' <summary>
    ''' One 32-element page plus its start address. VBFixedArray only sets the length used by VB
    ''' file I/O and allocates nothing, so data stays Nothing until Initialize runs on each
    ''' instance.
    ''' </summary>
    Public Structure stEepromData
        Public PageStartAddress As Integer
        <VBFixedArray(31)> Dim data() As Short

        Public Sub Initialize()
            ' Upper bound 31 gives 32 elements, matching VBFixedArray(31). Calling it again
            ' discards any contents already held.
            ReDim data(32 - 1)
        End Sub
    End Structure

    ''' <summary>
    ''' Same pattern with 256 elements, indices 0 to 255. Each element of FlashRom() or
    ''' ReadFlashRom() starts with data set to Nothing and needs Initialize before indexing.
    ''' </summary>
    Public Structure stData
        Public PageStartAddress As Integer
        <VBFixedArray(MAIN_CPU_PAGE_SIZE - 1)> Dim data() As Short

        Public Sub Initialize()
            ReDim data(MAIN_CPU_PAGE_SIZE - 1)
        End Sub
    End Structure

    '================================= ReWrite用 =================================
    '***** Flash Type *****
    Public Const FLASH_TYPE_UNKNOWN As Short = 0
    Public Const FLASH_XILINX_ As Short = 1
    Public Const FLASH_ALTERA_EPCS As Short = 2
    Public Const FLASH_ALTERA_EPCQ As Short = 3
    Public Const FLASH_ALTERA_WINBOND As Short = 4

    Public Const NVR_EPCQ_X1 As UShort = &HEF8F

    ''' <summary>
    ''' Two values repeat: &amp;H20 is both the first manufacturer ID and the EPCS memory type, and
    ''' &amp;HBA is used by both of the last two memory types. A memory-type byte of &amp;HBA on its
    ''' own therefore cannot tell those two flash types apart.
    ''' </summary>
    Public Const FLASH_M_ID_ALTERA As Byte = &H20
    Public Const FLASH_MEM_TYPE_EPCS As Byte = &H20
    Public Const FLASH_MEM_TYPE_EPCQ As Byte = &HBA
    Public Const FLASH_M_ID_WINBOND As Byte = &HEF
    Public Const FLASH_MEM_TYPE_WINBOND As Byte = &HBA

    '***** Flash Rom Structure *****
    Public FlashType As Short
    Public NVR_Value As UShort

    '***** Variable *****
    Public ByteCount As Integer
    ''' <summary>
    ''' Declared without bounds, so these arrays are Nothing until ReDim sizes them, and every
    ''' element then still needs Initialize.
    ''' </summary>
    Public FlashRom() As stData
    Public ReadFlashRom() As stData
    Public Eeprom() As stEepromData
    Public TargetType As Short

    '***** Result value *****
    Public Target As Short
    Public TmpTarget As Short

    '***** Communication *****
    Public RxBuffer(301 - 1) As Byte
    Public RxReceivedIndex As Integer

    ''' <summary>
    ''' The two results of fncSendBinary: 0 when the unit acknowledged, 1 when every try failed.
    ''' </summary>
    Public Const RCV_ACK As Short = 0
    Public Const RCV_FAIL As Short = 1
    Public ComStatus As Short

    '***** Communication Status *****
    Public Const Sts_Send As Short = 0
    Public Const Sts_Wait As Short = 1
    Public Const Sts_RcvCR As Short = 2
    Public Const Sts_ACK As Short = 3
    Public Const Sts_NAK As Short = 4
    Public Const Sts_TimeOut As Short = 5

    ''' <summary>
    ''' 4095 is &amp;HFFF and 8191 is &amp;H1FFF, each one less than a power of two (4096 and 8192).
    ''' </summary>
    Public Const MAX_V1_TX_EEPROM_SIZE As Integer = 4095
    Public Const MAX_V2_TX_EEPROM_SIZE As Integer = 8191

End Module
