''' <summary>
''' Carries one event record whose public fields cover the kinds listed in EventTypes, with
''' AlarmTypes and DataTypes refining them. Eight fields identify an alarm: EventType, FromInputNum,
''' AlarmType, fromInputAnalog, AlarmDelayed, Tag, TagIndex and NetID. Copy transfers exactly those
''' eight and IsSameAlarm compares exactly those eight, so after a.Copy(b), a.IsSameAlarm(b) is
''' True. Card, reader, date and status fields are ignored by both.
''' </summary>
Class PollingMessage

	''' <summary>
	''' The values start at 1, so a field that is never assigned keeps 0, which matches no member.
	''' </summary>
	Enum AlarmTypes
		'System alarm flags
		DigitalEnd = 1
		DigitalStart = 2
		AnalogState1 = 3
		AnalogState2 = 4
		AnalogState3 = 5
		AnalogState4 = 6
		SattelliteKO = 7 'only sent to the MARCo, not in ModbusX.exe
		TableError = 8
		PowerDown = 9
		PowerUp = 10
		BatteryEmpty = 11
		DigitalLineCut = 12
		DigitalLineShort = 13
		ReaderDisfunctionning = 14
		Sabotage = 15
	End Enum
	Enum EventTypes
		AccessRequest = 1
		Alarm = 2
		SystemAlarm = 3
		DataCollection = 4
		SatelliteAlarm = 5
	End Enum

	Enum DataTypes
		CardUnknown = 1
		IOStatus = 2
		Escort8 = 3
		Escort10 = 4
		Escort12 = 5
	End Enum

	Public EventType As EventTypes
	Public EventDate As DateTime

	Public FromReaderNum As Short
	Public FromInputNum As Short
	Public AccessGranted As Boolean
	Public KeypadAlarmCode As Boolean
	Public SuccesiveUnsuccefullTrials As Boolean
	Public TransactionCode As Short
	Public CardNumber As Integer
	Public EventWeeklyProgramNumber As Short
	Public ReflexNumber As Short 'driver response after access authorisation by DB
	Public CardNewAPBLevel As Short
	Public InputGroupNumber As Short
	Public AccessDeniedReason As Short
	Public TableErrorNumber As String
	Public AlarmType As AlarmTypes
	Public fromInputAnalog As Boolean
	Public AlarmDelayed As Boolean
	Public DataLength As Short
	Public DataType As DataTypes 'card numer,dta collection, escort data
	Public CardUnknownNumber As String
	Public InputStatus As String
	Public OutputStatus As String
	Public Tag As String
	Public TagIndex As Short 'UC driver index compared to DB index.
	Public EscortCardCode As String
	Public FromSatelliteNum As Short
	Public ActionCode As String

	Public NetID As Integer

	Public Sub Copy(ByRef Source As PollingMessage)
		' Errors are skipped statement by statement, so a failing assignment leaves that field
		' unchanged while the rest are still copied.
		On Error Resume Next

		EventType = Source.EventType
		FromInputNum = Source.FromInputNum
		AlarmType = Source.AlarmType
		fromInputAnalog = Source.fromInputAnalog
		AlarmDelayed = Source.AlarmDelayed
		Tag = Source.Tag
		TagIndex = Source.TagIndex
		NetID = Source.NetID

	End Sub


	Public Function IsSameAlarm(ByRef Source As PollingMessage) As Boolean
		On Error Resume Next

		' And does not short-circuit here, so every comparison is evaluated, even after one has
		' already failed.
		If EventType = Source.EventType And FromInputNum = Source.FromInputNum And AlarmType = Source.AlarmType And fromInputAnalog = Source.fromInputAnalog And AlarmDelayed = Source.AlarmDelayed And Tag = Source.Tag And TagIndex = Source.TagIndex And NetID = Source.NetID Then
			Return True
		Else
			Return False
		End If

	End Function

End Class
