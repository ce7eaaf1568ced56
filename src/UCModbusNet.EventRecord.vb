' Decodes one event frame of 16-bit words from a controller into a PollingMessage, hands it back
' to the caller and records it through writeEventToFile. The top two bits of the first word's hi
' byte choose the family: access request, data collection, or the alarm family, which is then
' split into alarm, system alarm or satellite alarm. Every event shares a timestamp packed into
' the low bits of words 0 to 2; after it, each family reads its own fields from the remaining
' bytes. Satellite frames with lo byte 2 equal to 255 are raised as reflex events instead of
' messages. Undecodable frames go to a "Wrong Event" report, which can pause polling; runtime
' errors are reported with their error number.
Partial Public Class UCModbusNet
    Inherits System.Windows.Forms.UserControl

    ''' <summary>
    ''' Words 0 to 4 of data are read for every event, and more for data collection. oPolMsg is
    ''' assigned only when decoding completes. If key is used, its text from the 4th character on
    ''' must be numeric.
    ''' </summary>
    Private Sub TPLChangedAnalyse_uc(ByRef key As String, ByRef data() As Short, ByRef oPolMsg As PollingMessage, ByRef xmlToWrite As Xml.XmlDocument)

        ' Every runtime error lands in OnError2. The OnError label is reached only by an explicit
        ' GoTo, for frames that parse but make no sense.
        On Error GoTo OnError2

        ' A zero first word counts as no event: nothing is decoded or written, and oPolMsg keeps
        ' the caller's value.
        If data(0) = 0 Then
            If isDBCom4 Then Me.RaiseDebugInfoEvent("UC.TPLChangedAnalyse ExitSub", NetID)
            Exit Sub
        End If
        ' Frames whose first word has hex text beginning "C0" are skipped the same way, e.g.
        ' &HC012 gives "C012" and 192 gives "C0".
        If Mid(Hex(data(0)), 1, 2) = "C0" Then
            If isDBCom4 Then Me.RaiseDebugInfoEvent("UC.TPLChangedAnalyse ExitSub", NetID)
            Exit Sub
        End If

        Dim tempstring As String
        Dim ii, yyyy As Short
        Dim bt, PortNum, FromTransmitterNum As Short
        Dim HexHiByte0 As Object, HexLoByte0 As Object
        Dim HexHiByte1 As Object, HexLoByte1 As Object
        Dim HexHiByte2 As Object, HexLoByte2 As Object
        Dim HexHiByte3 As Object, HexLoByte3 As Object
        Dim HexHiByte4 As Object, HexLoByte4 As Object

        Dim oPol As New PollingMessage
        With Me
            ' Each word's UnSign value is split into a hi byte (integer division by 256) and a lo
            ' byte (the remainder), e.g. 4933 gives hi 19 and lo 69.
            HexHiByte0 = .UnSign(data(0)) \ 256
            HexLoByte0 = .UnSign(data(0)) - HexHiByte0 * 256
            HexHiByte1 = .UnSign(data(1)) \ 256
            HexLoByte1 = .UnSign(data(1)) - HexHiByte1 * 256
            HexHiByte2 = .UnSign(data(2)) \ 256
            HexLoByte2 = .UnSign(data(2)) - HexHiByte2 * 256
            HexHiByte3 = .UnSign(data(3)) \ 256
            HexLoByte3 = .UnSign(data(3)) - HexHiByte3 * 256
            HexHiByte4 = .UnSign(data(4)) \ 256
            HexLoByte4 = .UnSign(data(4)) - HexHiByte4 * 256

            Dim NumAppareil As Object
            Dim NumFonction As Short
            ' The top two bits of hi byte 0 form NumAppareil (0 to 3) and its low six bits form
            ' NumFonction. Inside NumFonction, bit 5 is PortNum and bit 4 is FromTransmitterNum,
            ' e.g. hi byte 19 gives 0, 19, 0, 1.
            NumAppareil = HexHiByte0 \ 64
            NumFonction = HexHiByte0 - NumAppareil * 64
            PortNum = NumFonction \ 32
            FromTransmitterNum = (NumFonction - PortNum * 32) \ 16

            Dim newTransmitter As Boolean
            ' This flag picks between the two byte layouts used below for card numbers, extra
            ' bytes and escort codes.
            newTransmitter = (FromTransmitterNum = 1)

            With oPol
                Select Case NumAppareil
                    Case 0
                        .EventType = PollingMessage.EventTypes.AccessRequest
                        ' Only the transmitter bit (16) is removed; the port bit stays, so
                        ' NumFonction 19 gives reader 3 and NumFonction 35 gives reader 35.
                        .FromReaderNum = (NumFonction - IIf(newTransmitter, 16, 0))
                    Case 3
                        .EventType = PollingMessage.EventTypes.DataCollection
                        .FromReaderNum = (NumFonction - IIf(newTransmitter, 16, 0))
                    Case Else
                        Select Case NumFonction
                            Case 0
                                .EventType = PollingMessage.EventTypes.SystemAlarm
                            Case Is < 32
                                .EventType = PollingMessage.EventTypes.Alarm
                                .FromInputNum = NumFonction
                            Case 32
                                .EventType = PollingMessage.EventTypes.SatelliteAlarm
                            Case Else
                                ' In the alarm family, NumFonction values 33 to 63 have no meaning
                                ' here, so the frame is reported as a wrong event.
                                GoTo OnError
                        End Select
                End Select

                ' In lo byte 0, bit 7 is repeated failed trials, bit 6 keypad alarm code, bit 5
                ' access granted, and bits 0-4 the hour. E.g. 0xA3 = 163 gives true, false,
                ' true, hour 3.
                .SuccesiveUnsuccefullTrials = ((HexLoByte0 \ &H80) = 1)
                .KeypadAlarmCode = (((HexLoByte0 - IIf(.SuccesiveUnsuccefullTrials, 128, 0)) \ 64) = 1)
                .AccessGranted = ((((HexLoByte0 - IIf(.SuccesiveUnsuccefullTrials, 128, 0)) - IIf(.KeypadAlarmCode, 64, 0)) \ 32) = 1)

                Dim HexHour As Object = HexLoByte0 - (IIf(.SuccesiveUnsuccefullTrials, 1, 0) * 128) - (IIf(.KeypadAlarmCode, 1, 0) * 64) - (IIf(.AccessGranted, 1, 0) * 32)

                ' Hi byte 1 is the minute. Lo byte 1 splits into the second's high bits (top three)
                ' and the day (low five). Hi byte 2 splits into the second's low bits (high nibble)
                ' and the month (low nibble).
                Dim HexMinute As Object = HexHiByte1
                Dim HexSecondHigh As Object = HexLoByte1 \ 32
                Dim HexDay As Object = HexLoByte1 - HexSecondHigh * 32
                Dim HexSecondLow As Short = HexHiByte2 \ 16
                Dim HexMonth As Object = HexHiByte2 - (HexSecondLow * 16)
                ' Worked example: lo byte 1 = 69 gives second-high 2 and day 5; hi byte 2 = 147
                ' gives second-low 9 and month 3; the second is then 2*16+9 = 41.
                Dim HexSecond As Object = HexSecondHigh * 16 + HexSecondLow

                ' The frame carries no year, so decoding starts from the current clock year.
                yyyy = Year(Now)

                .EventDate = ReturnDate(HexDay, HexMonth, yyyy, HexHour, HexMinute, HexSecond)

                '// ici on regarde UC a deux bug ::: 1) le mois. Quand l'UC envoi une date, on retrouve aucun déphasage ou deux mois avant
                '// donc on le regarde : comme technologie deux ont est en 2001, alors si le mois > 3 diff avec le moisactuel
                If DateDiff(DateInterval.Month, Now, .EventDate) > 3 Then
                    ' For example, month 12 decoded while the clock is in month 1 would fall about
                    ' eleven months ahead, so the event moves back one year. Dates up to three
                    ' months ahead are kept.
                    yyyy = yyyy - 1
                    .EventDate = ReturnDate(HexDay, HexMonth, yyyy, HexHour, HexMinute, HexSecond)
                End If

                ' A Date.MinValue from ReturnDate, checked after the year retry, means the date
                ' could not be built, and the frame goes to the wrong-event path.
                If .EventDate = Date.MinValue Then GoTo OnError

                Select Case .EventType
                    Case PollingMessage.EventTypes.AccessRequest
                        '//most important for data differentiation (data card take another type
                        .TransactionCode = HexLoByte2
                        ' The new layout adds hi byte 4 as a third byte above the word 3 value and
                        ' takes its extra byte from lo byte 4. The older layout uses word 3 alone
                        ' and takes its extra byte from hi byte 4.
                        If newTransmitter Then
                            .CardNumber = (HexHiByte4 * 65536) + Me.InverseNum(Me.UnSign(data(3)))
                            bt = HexLoByte4
                        Else
                            .CardNumber = Me.InverseNum(Me.UnSign(data(3)))
                            bt = HexHiByte4
                        End If

                        ' For granted access, the extra byte goes into a field chosen by
                        ' transaction code. Codes 28 and 29 store it nowhere. Codes not listed,
                        ' such as 24 and 25, store it as the new APB level.
                        If .AccessGranted Then
                            If ((.TransactionCode = 20) Or (.TransactionCode = 21)) Then
                                .EventWeeklyProgramNumber = bt
                            ElseIf ((.TransactionCode = 22) Or (.TransactionCode = 23)) Then
                                .ReflexNumber = bt
                            ElseIf ((.TransactionCode = 26) Or (.TransactionCode = 27) Or (.TransactionCode = 127)) Then
                                .InputGroupNumber = bt
                            ElseIf (((.TransactionCode = 28) Or (.TransactionCode = 29))) Then

                            Else
                                .CardNewAPBLevel = bt
                            End If
                        End If

                        '//can be set if accessdenied or acces required SpeedDistribution
                        If (((.TransactionCode < 20) Or (.TransactionCode > 29)) And (.TransactionCode < 100)) Then

                            ' Codes below 20, or from 30 to 99, copy bt here even when access was
                            ' granted, so a granted code 5 sets both CardNewAPBLevel and
                            ' AccessDeniedReason to the same byte.
                            .AccessDeniedReason = bt

                        End If


                        If (.AccessGranted = False) Then

                            ' A denied event always carries bt as its reason, whatever its
                            ' transaction code.
                            .AccessDeniedReason = bt

                        End If


                    Case PollingMessage.EventTypes.Alarm
                        ' The bit text of lo byte 3 is read by character position. The 4th
                        ' character gives the delayed flag and the 5th gives analog versus
                        ' digital. The 6th and 8th are joined into a two-character key; the 7th is
                        ' never read.
                        tempstring = COM.Zero(COM.Binaire(Trim(Hex(HexLoByte3))), 8)

                        '// check if the alarm is a delayed alarm.... voici that bit to one when alarm recover from. then keep it start or stop only
                        .AlarmDelayed = (Mid(tempstring, 4, 1) = "1")


                        '// check if Analog or digital alarm
                        .fromInputAnalog = (Mid(tempstring, 5, 1) = "1")


                        '// if the alarm is digital
                        If Not .fromInputAnalog Then
                            ' The four cases cover every pair of "0" and "1"; any other text
                            ' leaves AlarmType unchanged.
                            Select Case Mid(tempstring, 6, 1) & Mid(tempstring, 8, 1)

                                Case "00"
                                    .AlarmType = PollingMessage.AlarmTypes.DigitalEnd

                                Case "01"
                                    .AlarmType = PollingMessage.AlarmTypes.DigitalStart

                                Case "10"
                                    .AlarmType = PollingMessage.AlarmTypes.DigitalLineCut

                                Case "11"
                                    .AlarmType = PollingMessage.AlarmTypes.DigitalLineShort

                            End Select
                        Else
                            Select Case Mid(tempstring, 6, 1) & Mid(tempstring, 8, 1)

                                Case "00"
                                    .AlarmType = PollingMessage.AlarmTypes.AnalogState1

                                Case "01"
                                    .AlarmType = PollingMessage.AlarmTypes.AnalogState2

                                Case "10"
                                    .AlarmType = PollingMessage.AlarmTypes.AnalogState3

                                Case "11"
                                    .AlarmType = PollingMessage.AlarmTypes.AnalogState4

                            End Select

                        End If


                    Case PollingMessage.EventTypes.SystemAlarm
                        Dim tableErr As String = ""
                        If HexLoByte2 <> 0 Then
                            tempstring = COM.Binaire(COM.Zero(COM.Dec2Hex(HexLoByte2), 2))
                            ' Each nonzero byte's bit text is appended in reverse, lo byte 2 first
                            ' and then hi byte 3. A zero byte adds eight "0" characters, so the
                            ' later position lookups index into this combined string.
                            For ii = Len(tempstring) To 1 Step -1
                                tableErr = tableErr & Mid(tempstring, ii, 1)
                            Next
                        Else
                            tableErr = "00000000"
                        End If
                        If HexHiByte3 <> 0 Then
                            tempstring = COM.Binaire(COM.Zero(COM.Dec2Hex(HexHiByte3), 2))
                            For ii = Len(tempstring) To 1 Step -1
                                tableErr = tableErr & Mid(tempstring, ii, 1)
                            Next
                        Else
                            tableErr = tableErr & "00000000"
                        End If

                        .TableErrorNumber = tableErr

                        ' Int(x/4)=1 holds only for 4 to 7, Int(x/8)=1 only for 8 to 15, and so
                        ' on. The ranges never overlap, so the highest set bit from 2 to 7 picks
                        ' the type. For example, 12 gives Sabotage, and values 0 to 3 set no type.
                        If Int(HexLoByte3 / 4) = 1 Then
                            .AlarmType = PollingMessage.AlarmTypes.ReaderDisfunctionning
                        End If
                        If Int(HexLoByte3 / 8) = 1 Then
                            .AlarmType = PollingMessage.AlarmTypes.Sabotage
                            ' The satellite number is taken only when lo byte 2 is at least &HBF
                            ' (191).
                            If HexLoByte2 >= &HBF Then
                                .FromSatelliteNum = HexLoByte2
                            End If
                        End If
                        If Int(HexLoByte3 / 16) = 1 Then
                            .AlarmType = PollingMessage.AlarmTypes.TableError
                        End If
                        If Int(HexLoByte3 / 32) = 1 Then
                            .AlarmType = PollingMessage.AlarmTypes.BatteryEmpty
                        End If
                        If Int(HexLoByte3 / 64) = 1 Then
                            .AlarmType = PollingMessage.AlarmTypes.PowerDown
                        End If
                        If Int(HexLoByte3 / 128) = 1 Then
                            .AlarmType = PollingMessage.AlarmTypes.PowerUp
                        End If
                        If .AlarmType = PollingMessage.AlarmTypes.ReaderDisfunctionning Then
                            ' The reader is the second hex digit of lo byte 2. The table string is
                            ' then replaced by its single character at position 4 plus the reader,
                            ' e.g. reader 2 reads the 6th character.
                            .FromReaderNum = COM.Hex2Dec(Mid(COM.Zero(COM.Dec2Hex(HexLoByte2), 2), 2, 1))
                            .TableErrorNumber = Me.Bin2Dec(Mid(tableErr, 4 + .FromReaderNum, 1))
                        End If
                        If .AlarmType = PollingMessage.AlarmTypes.Sabotage Then
                            ' Positions 9 and 10 fall in the hi byte 3 segment when the lo byte 2
                            ' segment is eight characters long.
                            .TableErrorNumber = Mid(tableErr, 10, 1)
                        End If
                        If .AlarmType = PollingMessage.AlarmTypes.BatteryEmpty Then
                            .TableErrorNumber = Mid(tableErr, 9, 1)
                        End If

                    Case PollingMessage.EventTypes.SatelliteAlarm
                        If HexLoByte2 = 255 Then
                            ' The reflex event carries hi byte 3 and the number in key from its
                            ' 4th character. The sub then exits without assigning oPolMsg or
                            ' writing the file, and non-numeric key text raises into OnError2.
                            AddEventToCollection(ClassEventToRaise.RaiseTypes.NetworkReflexFromUC, CShort(HexHiByte3), CInt(Mid(key, 4)), CType((Mid(key, 4)), Long), "", "", "", "", Nothing)
                            Exit Sub
                        Else
                            .FromSatelliteNum = HexLoByte2
                            .ActionCode = HexHiByte3
                            ' AlarmType receives the raw lo byte 3 value here, not one of the
                            ' named cases.
                            .AlarmType = HexLoByte3
                        End If

                    Case PollingMessage.EventTypes.DataCollection
                        .DataLength = HexLoByte2
                        ' oData5 is the same value as lo byte 4, while oData6 and oData7 are the
                        ' hi and lo bytes of word 5.
                        Dim oData5 As Object = Int(Me.UnSign(data(4)) - HexHiByte4 * 256)
                        Dim oData6 As Object = Me.UnSign(data(5)) \ 256
                        Dim oData7 As Short = Int(Me.UnSign(data(5)) - oData6 * 256)


                        ' Hi byte 3 chooses the data kind: 255 unknown card, 160 escort, 240 I/O
                        ' status. Any other value leaves DataType unset, but the message is still
                        ' returned and written.
                        If HexHiByte3 = 255 Then

                            .DataType = PollingMessage.DataTypes.CardUnknown

                            If .DataLength = 5 Then
                                ' The hex number spans DataLength minus one bytes: length 5 gives
                                ' 8 digits, 6 gives 10 and 7 gives 12. Other lengths leave
                                ' CardUnknownNumber unset.
                                .CardUnknownNumber = COM.Zero(Hex(HexLoByte3), 2) & COM.Zero(Hex(data(4)), 4) &
                                                        Mid(COM.Zero(Hex(data(5)), 4), 1, 2)
                            ElseIf .DataLength = 6 Then
                                .CardUnknownNumber = COM.Zero(Hex(HexLoByte3), 2) & COM.Zero(Hex(data(4)), 4) &
                                                        COM.Zero(Hex(data(5)), 4)
                            ElseIf .DataLength = 7 Then
                                .CardUnknownNumber = COM.Zero(Hex(HexLoByte3), 2) & COM.Zero(Hex(data(4)), 4) &
                                                        COM.Zero(Hex(data(5)), 4) &
                                                        Mid(COM.Zero(Hex(data(6)), 4), 1, 2)
                            End If

                        ElseIf HexHiByte3 = 160 Then

                            .TransactionCode = HexLoByte3

                            If newTransmitter Then

                                ' In the new layout the card gets hi byte 5 as its third byte and
                                ' the reason is lo byte 5. The escort code starts at word 6:
                                ' length 10 gives 8 hex digits, 11 gives 10, and anything else
                                ' gives 12, matching the type names.
                                .CardNumber = (oData6 * 65536) + Me.InverseNum(Me.UnSign(data(4)))
                                .AccessDeniedReason = oData7
                                If .DataLength = 10 Then
                                    .DataType = PollingMessage.DataTypes.Escort8
                                    .EscortCardCode =
                                        COM.Zero(Hex(data(6)), 4) & COM.Zero(Hex(data(7)), 4)
                                ElseIf .DataLength = 11 Then
                                    .DataType = PollingMessage.DataTypes.Escort10
                                    .EscortCardCode =
                                        COM.Zero(Hex(data(6)), 4) & COM.Zero(Hex(data(7)), 4) &
                                        Mid(COM.Zero(Hex(data(8)), 4), 1, 2)
                                Else
                                    .DataType = PollingMessage.DataTypes.Escort12
                                    .EscortCardCode =
                                        COM.Zero(Hex(data(6)), 4) & COM.Zero(Hex(data(7)), 4) &
                                        COM.Zero(Hex(data(8)), 4)
                                End If
                            Else
                                ' The older layout is shifted one byte: the reason is hi byte 5
                                ' and the escort code starts with lo byte 5. Lengths 9 and 10 give
                                ' 8 and 10 digits; any other length takes the Escort12 branch and
                                ' reads word 8.
                                .CardNumber = Me.InverseNum(Me.UnSign(data(4)))
                                .AccessDeniedReason = oData6
                                If .DataLength = 9 Then
                                    .DataType = PollingMessage.DataTypes.Escort8
                                    .EscortCardCode = COM.Zero(Hex(oData7), 2) & COM.Zero(Hex(data(6)), 4) &
                                                        Mid(COM.Zero(Hex(data(7)), 4), 1, 2)
                                ElseIf .DataLength = 10 Then
                                    .DataType = PollingMessage.DataTypes.Escort10
                                    .EscortCardCode =
                                        COM.Zero(Hex(oData7), 2) & COM.Zero(Hex(data(6)), 4) &
                                        COM.Zero(Hex(data(7)), 4)
                                Else
                                    Dim oData8 As Short = Me.UnSign(data(8)) \ 256
                                    .DataType = PollingMessage.DataTypes.Escort12
                                    .EscortCardCode =
                                        COM.Zero(Hex(oData7), 2) & COM.Zero(Hex(data(6)), 4) &
                                        COM.Zero(Hex(data(7)), 4) & COM.Zero(Hex(oData8), 2)
                                End If
                            End If


                        ElseIf HexHiByte3 = 240 Then

                            .DataType = PollingMessage.DataTypes.IOStatus
                            ' Each status string joins two bytes' bit texts, each reversed on its
                            ' own. Inputs come from lo byte 3 and hi byte 4; outputs come from lo
                            ' byte 4 and hi byte 5.
                            .InputStatus = StrReverse(COM.Binaire(COM.Zero(Hex(HexLoByte3), 2))) & StrReverse(COM.Binaire(COM.Zero(Hex(HexHiByte4), 2)))
                            .OutputStatus = StrReverse(COM.Binaire(COM.Zero(Hex(oData5), 2))) & StrReverse(COM.Binaire(COM.Zero(Hex(oData6), 2)))

                        End If
                End Select

                ' Tag and NetID are set for every family that reaches this point.
                .Tag = key
                .NetID = NetID
            End With

            If isDBCom4 Then Me.RaiseDebugInfoEvent(Now & " UC.TPLChangedAnalyse key=" &
                                                    key & " - " & IIfNull(COM.Zero(Hex(data(0)), 4)) & " " & IIfNull(COM.Zero(Hex(data(1)), 4)),
                            NetID)

            ' This is the only place oPolMsg is assigned. The early exits and both error paths
            ' leave the caller's value untouched.
            oPolMsg = oPol
            Me.writeEventToFile(oPol, xmlToWrite, False)
        End With

        Exit Sub


OnError:
        ' Resume Next keeps the report from raising again, e.g. when data has fewer than eight
        ' words for the hex dump.
        On Error Resume Next
        Dim tempstr As String = IIfNull(COM.Zero(Hex(data(0)), 4)) & " " & IIfNull(COM.Zero(Hex(data(1)), 4)) & " " & IIfNull(COM.Zero(Hex(data(2)), 4)) & " " & IIfNull(COM.Zero(Hex(data(3)), 4)) & " " & IIfNull(COM.Zero(Hex(data(4)), 4)) & " " & IIfNull(COM.Zero(Hex(data(5)), 4)) & " " & IIfNull(COM.Zero(Hex(data(6)), 4)) & " " & IIfNull(COM.Zero(Hex(data(7)), 4))
        ' The error code "-1" and the text "Wrong Event" set these reports apart from the runtime
        ' errors sent from OnError2.
        AddEventToCollection(ClassEventToRaise.RaiseTypes.DDSErrorFromUC, 0, "", 0, "-1", "Wrong Event", ("DDSCOM TPLChangedAnalyse   " & key & " - " & tempstr), "", Nothing)
        If isDBCom4 Then Me.RaiseDebugInfoEvent(Now & " UC.TPLChangedAnalyse Error " & Err.Description & " " & key & " - " & tempstr, NetID)
        ' Only this wrong-event path can stop polling; errors handled by OnError2 are reported but
        ' never pause it.
        If Me.m_WrongEventStop = True Then
            Me.ShouldPause = True
            Me.RemoveALLLoop()
        End If

        Exit Sub
OnError2:
        ' The error is kept first, as On Error clears it.
        Dim ErrNumber As Integer = Err.Number, ErrDescription As String = Err.Description
        On Error Resume Next
        tempstr = IIfNull(COM.Zero(Hex(data(0)), 4)) & " " & IIfNull(COM.Zero(Hex(data(1)), 4)) & " " & IIfNull(COM.Zero(Hex(data(2)), 4)) & " " & IIfNull(COM.Zero(Hex(data(3)), 4)) & " " & IIfNull(COM.Zero(Hex(data(4)), 4)) & " " & IIfNull(COM.Zero(Hex(data(5)), 4)) & " " & IIfNull(COM.Zero(Hex(data(6)), 4)) & " " & IIfNull(COM.Zero(Hex(data(7)), 4))
        ' The error number and description kept at OnError2 are reported here, in place of the
        ' fixed wrong-event values.
        AddEventToCollection(ClassEventToRaise.RaiseTypes.DDSErrorFromUC, 0, "", 0, Str(ErrNumber), ErrDescription, ("DDSCOM TPLChangedAnalyse   " & key & " - " & tempstr), "", Nothing)
        If isDBCom4 Then Me.RaiseDebugInfoEvent(Now & " UC.TPLChangedAnalyse Error " & ErrDescription & " " & key & " - " & tempstr, NetID)
    End Sub
End Class
