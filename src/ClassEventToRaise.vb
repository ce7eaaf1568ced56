' Holds the data of one raised event: a controller address, message length and id, a raise key and
' event type, a result code, a copy of a Short data array, and location, error and answer text.
' Most accessors wrap their field access in Try/Catch; on an exception they write a message
' through OutputDebugString and return a default of 0, vbNullString or Nothing instead of
' throwing. The constructor only prepares an error-context prefix, so every field keeps its type's
' default until it is set.
Option Explicit On 

Class ClassEventToRaise
	'local variable(s) to hold property value(s)
	Private mvarCtrAddress As Byte 'local copy
	''' <summary>
	''' Byte fields limit the controller address and message length to 0 through 255.
	''' </summary>
	Private mvarMsgLength As Byte 'local copy
	Private mvarResult As Integer
	''' <summary>
	''' Holds a copy made by the data setter, so it is not the same array object the caller passed
	''' in.
	''' </summary>
	Private pData() As Short
	Private mvarRaiseKey As String 'local copy
    Private mvarMsgID As String 'local copy
    Private mvarEventType As RaiseTypes 'local copy
	Private mvarLocation As String 'local copy
	Private mvarErrorNumber As String 'local copy
	Private mvarErrorDesc As String 'local copy
	Private mvarAnswer As String 'local copy
	Private ddsErrContext As String

	Private messageDDSErrContext As String

	Public Sub New()

		Try
			' The prefix joins the assembly name, "_Version_", the assembly version and
			' Me.ToString, which gives this class's full type name, with a trailing underscore,
			' for example Name_Version_x_Type_. If building it fails, the field stays Nothing and
			' only a debug message is written.
			messageDDSErrContext = My.Application.Info.AssemblyName & "_Version_" & My.Application.Info.Version.ToString & "_" & Me.ToString & "_"
		Catch ex As Exception
			OutputDebugString("Error:: ClassEventToRaise:: Constructuor")
		End Try

	End Sub
	''' <summary>
	''' Values are set explicitly from 1 to 17. No member has the value 0, which EventType returns
	''' on a failed read.
	''' </summary>
	Public Enum RaiseTypes
		'MsgID Reason
		'--------------------
		TPLWriteDone = 1
		TPLLoopOK = 2
		TPLChanged = 3
		TPLErrorLoop = 4
		NeedPolling = 5
		GotEvent = 6
		AlarmOnBus2 = 7
		ErrorEvent = 8
		DC = 9
		DebugSent = 10
		UCDebugInfo = 11
		TPLLoopPosition = 12
		IOChangedFromUC = 13
		IOChangedModbusFromUC = 14
		DDSErrorFromUC = 15
		NetworkReflexFromUC = 16
		errortrt = 17
	End Enum
	Public Property EventType() As RaiseTypes
		Get
			Try
				EventType = mvarEventType
			Catch ex As Exception
				EventType = 0
				OutputDebugString("Error:: ClassEventToRaise::::EventType::Get")
			End Try
		End Get
		Set(ByVal Value As RaiseTypes)
			Try
				mvarEventType = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::EventType::Set")
			End Try
		End Set
	End Property

    ''' <summary>
    ''' String properties return Nothing until they are set, and a failed read also returns
    ''' vbNullString.
    ''' </summary>
    Public Property MsgID() As String
        Get
            Try
                MsgID = mvarMsgID
            Catch ex As Exception
                MsgID = vbNullString
                OutputDebugString("Error:: ClassEventToRaise::MsgID::Get")
            End Try
        End Get
        Set(ByVal Value As String)
            Try
                mvarMsgID = Value
            Catch ex As Exception
                OutputDebugString("Error:: ClassEventToRaise::MsgID::Set")
            End Try
        End Set
    End Property

	Public Property RaiseKey() As String
		Get
			Try
				RaiseKey = mvarRaiseKey
			Catch ex As Exception
				RaiseKey = vbNullString
				OutputDebugString("Error:: ClassEventToRaise::RaiseKey::Get")
			End Try
		End Get
		Set(ByVal Value As String)
			Try
				mvarRaiseKey = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::RaiseKey::Set")
			End Try
		End Set
	End Property

	''' <summary>
	''' The getter hands out the stored array itself, so a caller who changes its elements changes
	''' this object's data.
	''' </summary>
	Public Property data() As Short()
        Get
            Try
                data = pData
            Catch ex As Exception
                data = Nothing
                OutputDebugString("Error:: ClassEventToRaise::::data::set")
            End Try
		End Get
        Set(ByVal Value As Short())
            Dim i As Integer
            Try
                ' ReDim sizes the copy from the incoming upper bound. A 4-item array has UBound 3,
                ' which gives pData(0 To 3), and each element is then copied across. An empty
                ' array has UBound -1, so pData becomes empty and the loop does not run. Passing
                ' Nothing makes UBound throw; the exception is caught and logged, and the previous
                ' pData is kept.
                ReDim pData(UBound(Value))
                For i = LBound(pData) To UBound(pData)
                    pData(i) = Value(i)
                Next
            Catch ex As Exception
                OutputDebugString("Error:: ClassEventToRaise::data::set")
            End Try

        End Set
    End Property

	''' <summary>
	''' Result is an Integer and, like the other numeric properties, reads as 0 only if its getter
	''' fails.
	''' </summary>
	Public Property Result() As Integer
		Get
			Try
				Result = mvarResult
			Catch ex As Exception
				Result = 0
				OutputDebugString("Error:: ClassEventToRaise::::Result::Get")
			End Try
		End Get
		Set(ByVal Value As Integer)
			Try
				mvarResult = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::Result::Set")
			End Try
		End Set
	End Property
	Public Property CtrAddress() As Byte
		Get
			Try
				CtrAddress = mvarCtrAddress
			Catch ex As Exception
				CtrAddress = 0
				OutputDebugString("Error:: ClassEventToRaise::CtrAddress:Get")
			End Try

		End Get
		Set(ByVal Value As Byte)

			'used when assigning a value to the property, on the left side of an assignment.
			'Syntax: X.CtrAddress = 5
			Try
				mvarCtrAddress = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::CtrAddress::Set")
			End Try


		End Set
	End Property
	Public Property MsgLength() As Byte
		Get
			Try
				MsgLength = mvarMsgLength
			Catch ex As Exception
				MsgLength = 0
				OutputDebugString("Error:: ClassEventToRaise::MsgLength::Get")
			End Try


		End Get
		Set(ByVal Value As Byte)


			''used when assigning a value to the property, on the left side of an assignment.
			''Syntax: X.MsgLength = 5
			Try
				mvarMsgLength = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::MsgLength::Set")
			End Try

		End Set
	End Property

	Public Property Location() As String
		Get
			Try
				Location = mvarLocation
			Catch ex As Exception
				Location = vbNullString
				OutputDebugString("Error:: ClassEventToRaise::Location::Get")
			End Try
		End Get
		Set(ByVal Value As String)
			Try
				mvarLocation = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::Location::Set")
			End Try
		End Set
	End Property

	Public Property ErrorNumber() As String
		Get
			Try
				ErrorNumber = mvarErrorNumber
			Catch ex As Exception
				ErrorNumber = vbNullString
				OutputDebugString("Error:: ClassEventToRaise::::ErrorNumber:Get")
			End Try
		End Get
		Set(ByVal Value As String)
			Try
				mvarErrorNumber = Value
			Catch ex As Exception
				OutputDebugString("Error:: ClassEventToRaise::ErrorNumber:Set")
			End Try
		End Set
	End Property

	''' <summary>
	''' Answer and ErrorDesc have no Try/Catch, so any exception in them reaches the caller.
	''' </summary>
	Public Property Answer() As String
		Get
			Answer = mvarAnswer
		End Get
		Set(ByVal Value As String)
			mvarAnswer = Value
		End Set
	End Property

	Public Property ErrorDesc() As String
		Get
			ErrorDesc = mvarErrorDesc
		End Get
		Set(ByVal Value As String)
			mvarErrorDesc = Value
		End Set
	End Property

End Class
