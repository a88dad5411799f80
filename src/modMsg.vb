Imports System.Windows.Forms

''' <summary>
''' Every message text is built from selection state kept outside this module: shtSelectDestination
''' picks the unit name, and strSelectDestination and strSelectComPort are shown as they are, so
''' callers must set them before asking for a message that uses them.
''' </summary>
Module modMsg
    ''' <summary>
    ''' Shows message number intMsg in a box titled with the main form's caption and returns the
    ''' button pressed. An unlisted number shows an empty box; a runtime error returns 0 without
    ''' showing a box.
    ''' </summary>
    Public Function SubMsg(ByRef intMsg As Int16, ByRef strMsg As String) As Int16

        ' Starting empty lets each branch build its text by appending, and it is what an unmatched
        ' message number ends up showing.
        Dim strMsgText As String = ""
        ' Left unset for an unmatched number, this keeps the enum default of 0, which is
        ' MsgBoxStyle.OkOnly, so that box has an OK button and no icon.
        Dim MsgStyle As MsgBoxStyle
        Dim strAppName As String

        ' The handler is armed before the caption is read, so a failure there also skips the box,
        ' and SubMsg is then never assigned.
        On Error GoTo ErrEnd

        ' The caption is read on every call, so a change to the main form's title shows up in the
        ' next box.
        strAppName = FrmMain.Text

        ' Numbers 110 to 121 report a finished update; 11, 100, 102 and 103 take the unit name
        ' from shtSelectDestination, which must be set first.
        Select Case intMsg
            ' Each completion branch writes two lines, the new version and a prompt to check it,
            ' joined by vbCrLf, under an Information icon.
            Case MSG_COMPLETE_DWT_B01
                strMsgText = "Firmware of DWT-B01 was updated to 1.20." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of DWT-B01."
                MsgStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_ZALMENEX_S01D
                strMsgText = "Firmware of ZALMENEX-S01D was updated to 1.12." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of ZALMENEX-S01D."
                MsgStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWT_P01
                strMsgText = "Firmware of DWT-P01 was updated to 1.20." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of DWT-P01."
                MsgStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWM_01
                strMsgText = "Firmware of DWM-01 was updated to 1.10." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of DWM-01."
                MsgStyle = MsgBoxStyle.Information
            ' DWT-B01 has two completion cases, 1.20 and 2.10, matching the two updaters named in
            ' its MSG_VERSION text and the "1.20/2.10" header in MSG_VERSION_DETAIL.
            Case MSG_COMPLETE_DWT_B01_E
                strMsgText = "Firmware of DWT-B01 was updated to 2.10." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of DWT-B01."
                MsgStyle = MsgBoxStyle.Information
            ' Like DWT-B01, DWT-P01 finishes at 1.20 or 2.10, and both numbers also appear in its
            ' MSG_VERSION and MSG_VERSION_DETAIL texts.
            Case MSG_COMPLETE_DWT_P01_E
                strMsgText = "Firmware of DWT-P01 was updated to 2.10." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of DWT-P01."
                MsgStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_ZALMENEX_S02D
                strMsgText = "Firmware of ZALMENEX-S02D was updated to 1.02." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of ZALMENEX-S02D."
                MsgStyle = MsgBoxStyle.Information
            Case MSG_COMPLETE_DWM_02
                strMsgText = "Firmware of DWM-02 was updated to 1.01." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of DWM-02."
                MsgStyle = MsgBoxStyle.Information
            ' The 1.18 here must match the MSG_VERSION and MSG_VERSION_DETAIL texts for destination 12.
            Case MSG_COMPLETE_ZALMENEX_P01DN
                strMsgText = "Firmware of ZALMENEX-P01DN was updated to 1.18." & vbCrLf
                strMsgText = strMsgText & "Please confirm a version from a VERSION menu of ZALMENEX-P01DN."
                MsgStyle = MsgBoxStyle.Information
            ' The version text is chosen by the unit selected now, not by the message number, so
            ' the same call gives different texts for different destinations.
            Case MSG_VERSION
                ' Destinations 5, 6 and 9 to 11 have no text here, which leaves the box empty.
                Select Case shtSelectDestination
                    Case TARGET_DWT_B01
                        ' The two vbCrLf pairs put a blank line above and below the centred "and"
                        ' that joins the two updater descriptions.
                        strMsgText = "Version 1.20 Updater for DWT-B01 Version 1.XX unit." & vbCrLf & vbCrLf
                        strMsgText = strMsgText & "                               and" & vbCrLf & vbCrLf
                        strMsgText = strMsgText & "Version 2.10 Updater for DWT-B01 Version 2.XX unit."
                    Case TARGET_ZALMENEX_S01D
                        strMsgText = "ZALMENEX-S01D Version 1.12 Updater"
                    Case TARGET_DWT_P01
                        strMsgText = "Version 1.20 Updater for DWT-P01 Version 1.XX unit." & vbCrLf & vbCrLf
                        strMsgText = strMsgText & "                               and" & vbCrLf & vbCrLf
                        strMsgText = strMsgText & "Version 2.10 Updater for DWT-P01 Version 2.XX unit."
                    Case TARGET_DWM_01
                        strMsgText = "DWM-01 Version 1.10 Updater"
                    Case TARGET_ZALMENEX_S02D
                        strMsgText = "ZALMENEX-S02D Version 1.02 Updater"
                    Case TARGET_DWM_02
                        strMsgText = "DWM-02 Version 1.01 Updater"
                    Case TARGET_ZALMENEX_P01DN
                        strMsgText = "ZALMENEX-P01DN Version 1.18 Updater"

                End Select

                ' The style is set after the inner Select, so even an empty version text is shown
                ' with OK only and no icon.
                MsgStyle = MsgBoxStyle.OkOnly

            Case MSG_ERR_CONNECT
                strMsgText = "Please identify connection between "
                ' For an unlisted destination the sentence is shown without a unit name.
                Select Case shtSelectDestination
                    Case TARGET_DWT_B01
                        strMsgText = strMsgText & "DWT-B01"
                    Case TARGET_ZALMENEX_S01D
                        strMsgText = strMsgText & "ZALMENEX-S01D"
                    Case TARGET_DWT_P01
                        strMsgText = strMsgText & "DWT-P01"
                    Case TARGET_DWM_01
                        strMsgText = strMsgText & "DWM-01"
                    Case TARGET_ZALMENEX_S02D
                        strMsgText = strMsgText & "ZALMENEX-S02D"
                    Case TARGET_DWM_02
                        strMsgText = strMsgText & "DWM-02"
                    Case TARGET_ZALMENEX_P01DN
                        strMsgText = strMsgText & "ZALMENEX-P01DN"
                End Select
                ' This ending is added whatever unit name was appended, so every destination gets
                ' the same second line about the USB driver.
                strMsgText = strMsgText & " and PC." & vbCrLf
                strMsgText = strMsgText & "Or please install USB driver."
                MsgStyle = MsgBoxStyle.Critical
            ' This text does not use shtSelectDestination, so it can be shown before a destination
            ' is known.
            Case MSG_ERR_DESTINATION
                strMsgText = "Unknown destination was detected."
                MsgStyle = MsgBoxStyle.Critical
            ' For DWM-02 the whole text reads "An error occurred during update. After rebooting
            ' DWM-02, please update it again."; an unlisted destination leaves "rebooting ,
            ' please".
            Case MSG_ERR_UPDATE
                strMsgText = "An error occurred during update. After rebooting "
                Select Case shtSelectDestination
                    Case TARGET_DWT_B01
                        strMsgText = strMsgText & "DWT-B01"
                    Case TARGET_ZALMENEX_S01D
                        strMsgText = strMsgText & "ZALMENEX-S01D"
                    Case TARGET_DWT_P01
                        strMsgText = strMsgText & "DWT-P01"
                    Case TARGET_DWM_01
                        strMsgText = strMsgText & "DWM-01"
                    Case TARGET_ZALMENEX_S02D
                        strMsgText = strMsgText & "ZALMENEX-S02D"
                    Case TARGET_DWM_02
                        strMsgText = strMsgText & "DWM-02"
                    Case TARGET_ZALMENEX_P01DN
                        strMsgText = strMsgText & "ZALMENEX-P01DN"
                End Select
                strMsgText = strMsgText & ", please update it again."
                MsgStyle = MsgBoxStyle.Critical
            ' A header line for the selected unit comes first, then four label lines; for an
            ' unlisted destination the text starts directly at "GUI Version:".
            Case MSG_VERSION_DETAIL

                Select Case shtSelectDestination
                    Case TARGET_DWT_B01
                        strMsgText = "DWT-B01 Version 1.20/2.10 Updater" & vbCrLf & vbCrLf
                    Case TARGET_ZALMENEX_S01D
                        strMsgText = "ZALMENEX-S01D Version 1.12 Updater" & vbCrLf & vbCrLf
                    Case TARGET_DWT_P01
                        strMsgText = "DWT-P01 Version 1.20/2.10 Updater" & vbCrLf & vbCrLf
                    Case TARGET_DWM_01
                        strMsgText = "DWM-01 Version 1.10 Updater" & vbCrLf & vbCrLf
                    Case TARGET_ZALMENEX_S02D
                        strMsgText = "ZALMENEX-S02D Version 1.02 Updater" & vbCrLf & vbCrLf
                    Case TARGET_DWM_02
                        strMsgText = "DWM-02 Version 1.01 Updater" & vbCrLf & vbCrLf
                    Case TARGET_ZALMENEX_P01DN
                        strMsgText = "ZALMENEX-P01DN Version 1.18 Updater" & vbCrLf & vbCrLf
                End Select
                ' STR_GUI_VERSION and STR_VER_DATE are inserted as they are, so their format is
                ' whatever their definitions give.
                strMsgText = strMsgText & "GUI Version: " & STR_GUI_VERSION & vbCrLf & vbCrLf
                strMsgText = strMsgText & "Date: " & STR_VER_DATE & vbCrLf & vbCrLf
                ' The header above follows shtSelectDestination while this line shows
                ' strSelectDestination, and nothing here checks that the two name the same unit.
                strMsgText = strMsgText & "Destination: " & strSelectDestination & vbCrLf & vbCrLf
                strMsgText = strMsgText & "COM Port: "
                ' A Nothing port string compares equal to an empty one in Visual Basic, so both
                ' cases show "Nothing".
                If "" <> strSelectComPort Then
                    strMsgText = strMsgText & strSelectComPort
                Else
                    strMsgText = strMsgText & "Nothing"
                End If
                ' As with MSG_VERSION, the details box has only an OK button and no icon.
                MsgStyle = MsgBoxStyle.OkOnly

        End Select
        ' MsgBox returns a MsgBoxResult, whose values fit in Int16.
        SubMsg = MsgBox(strMsgText, MsgStyle, strAppName)
' The normal path also runs through this label, which does nothing, so SubMsg keeps the MsgBox
' result; after an error it keeps its default of 0.
ErrEnd:
    End Function

End Module
