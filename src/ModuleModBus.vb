' Declares the native bindings a Modbus client needs: structures laid out to match the native
' library's arguments, stdcall entry points for connecting, polling, writing, reading responses,
' dialing modems, sending passwords and closing links, and Win32 helpers for window subclassing,
' address parsing and sleeping. Most entry points take an integer IdConnect identifying the link.
' Responses can be taken through a hooked window message or through a registered callback.
' GetSystemTimeString formats a SYSTEMTIME and reports failures through the private errortrt
' event, using a context prefix that InitializeErrorContext builds.
Imports Microsoft.VisualBasic

Public Module ModuleModBus
	''' <summary>
	''' Mirrors the Win32 SYSTEMTIME layout of eight 16-bit fields, which GetSystemTime fills in
	''' place, so the fields must keep this order and size.
	''' </summary>
	Structure SYSTEMTIME
		Dim wYear As Short
		Dim wMonth As Short
		Dim wDayOfWeek As Short
		Dim Wday As Short
		Dim wHour As Short
		Dim wMinute As Short
		Dim wSecond As Short
		Dim wMilliseconds As Short
	End Structure

#Region "Error functions CSV"

	Private Event errortrt(ByVal ErrorNumber As String, ByVal ErrDescription As String, ByVal location As String)
	'custom error to differentiate MARCO/libraries used
	Private ddsErrContext As String 'field from error returned on the event errortrt
	Private messageDDSErrContext As String
#End Region
	''' <summary>
	''' Fills the structure with the current UTC time, not local time.
	''' </summary>
	Declare Sub GetSystemTime Lib "kernel32" (ByRef lpSystemTime As SYSTEMTIME)
	Public Function GetSystemTimeString(ByVal lpSystemTime As SYSTEMTIME) As String
		Try
			' Builds the error prefix first so that any failure below can be reported with it.
			InitializeErrorContext()
			' Fields are joined without zero padding, so 09:05:03.007 comes out as 9:5:3.7.
			GetSystemTimeString = lpSystemTime.wHour & ":" & lpSystemTime.wMinute & ":" & lpSystemTime.wSecond & "." & lpSystemTime.wMilliseconds
		Catch ex As Exception
			GetSystemTimeString = Nothing
			ddsErrContext = messageDDSErrContext & System.Reflection.MethodBase.GetCurrentMethod.Name
			' On failure the result is Nothing, and errortrt carries the exception's HRESULT, its
			' message, and the prefix followed by this method's name.
			RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
		End Try
	End Function
	' initialize  the messages that will be returned with event from errontrt

	Private Sub InitializeErrorContext()
		Try
			' The prefix has the form AssemblyName_Version_<version>_Com.bas_, and the name of the
			' failing method is appended to it later.
			messageDDSErrContext = My.Application.Info.AssemblyName & "_" & "Version_" & My.Application.Info.Version.ToString & "_" & "Com.bas" & "_"

		Catch ex As Exception
			' If the prefix was never set, an empty string is used instead, so only the method
			' name is reported.
			ddsErrContext = IIf(Not (messageDDSErrContext Is Nothing), messageDDSErrContext, "") & System.Reflection.MethodBase.GetCurrentMethod.Name
			RaiseEvent errortrt(Runtime.InteropServices.Marshal.GetHRForException(ex).ToString, ex.Message, ddsErrContext)
		End Try
	End Sub

#Region "Structure"

	''' <summary>
	''' Passed ByRef to PollMODBUS, WriteMODBUS and MODBUSResponse, so the order and types of the
	''' fields define the memory layout that the native code reads.
	''' </summary>
	Structure ModbusMsg
		Dim SlaveId As Byte
		Dim CmdId As Byte
		Dim Address As Short
		Dim Length As Short
		Dim BaudRate As Integer
	End Structure

	Structure PasswordParams
		Dim Byte1 As Byte      'first byte
		Dim Byte2 As Byte      'second byte
		Dim Byte3 As Byte      'third byte
		Dim Byte4 As Byte      'fourth byte
		Dim Activated As Integer  'set non-zero to activate password
	End Structure

	Structure SerialConfig
		Dim dwBaudRate As Integer
		Dim bParity As Byte     '0=none 1=odd 2=even 3=mark 4=space
		Dim bStopBits As Byte   '1=1 bit 2=2 bits
		Dim bDataBits As Byte
		Dim handshake_RTS As Short     '0 if Not used
		Dim handshake_DTR As Short     '0 if Not used
		Dim RTS_Delay As Integer
	End Structure
	Structure DialParams
		''' <summary>
		''' ByValTStr embeds the number as a fixed inline buffer of 50 characters, and a longer
		''' string is truncated to fit with its terminating null.
		''' </summary>
		<System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=50)> Public PhoneNumber As String '50 bytes
		Dim hWnd As Integer              'window handle
		Dim ConnectMsg As Integer        'connect message
		Dim Protocol As Short            'name of a device
		Dim Timeout As Integer                     ' timeout value
	End Structure

	Structure MbapParams
		Dim hWnd As Integer              'window handle for data received from comm port
		Dim NotifyMessage As Integer     'connect message
		Dim ConnectMsg As Integer        'connect message
		Dim Protocol As Short            'name of a device
		Dim Timeout As Integer                     ' timeout value
	End Structure

#End Region


	Declare Function Get_Modbus_DLL_Revision Lib "modbusm.dll" Alias "_Get_Modbus_DLL_Revision@0" () As Integer
	Declare Function PollMODBUS Lib "modbusm.dll" Alias "_PollMODBUS@8" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg) As Integer
	Declare Function StartEventMode Lib "modbusm.dll" Alias "_StartEventMode@4" (ByVal IdConnect As Integer) As Integer
	Declare Function StopEventMode Lib "modbusm.dll" Alias "_StopEventMode@4" (ByVal IdConnect As Integer) As Integer

	''' <summary>
	''' DataArray is ByRef Short, so passing the first element of a Short array hands the native
	''' code a pointer to the whole buffer, which must be large enough for what it reads or writes.
	''' </summary>
	Declare Function WriteMODBUS Lib "modbusm.dll" Alias "_WriteMODBUS@12" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg, ByRef DataArray As Short) As Integer
	Declare Function MODBUSResponse Lib "modbusm.dll" Alias "_MODBUSResponse@16" (ByVal IdConnect As Integer, ByRef pMsg As ModbusMsg, ByRef DataArray As Short, ByRef MaxArraySize As Short) As Integer

	Declare Function HookRspNotification Lib "modbusm.dll" Alias "_HookRspNotification@16" (ByVal IdConnect As Integer, ByVal hWnd As Integer, ByVal NotifyMsg As Integer, ByVal lEvent As Integer) As Integer

	Declare Function HookCallback Lib "modbusm.dll" Alias "_HookCallback@4" (ByVal IdConnect As Integer) As Integer
	Declare Function CloseConnection Lib "modbusm.dll" Alias "_CloseConnection@4" (ByVal IdConnect As Integer) As Short

	Declare Function new2ConnectDDS Lib "modbusm.dll" Alias "_ConnectDDS@24" (ByVal SvrIPaddr As Integer, ByVal PortNo As Integer, ByVal Timeout As Integer, ByRef pCfg As SerialConfig, ByVal DDSProtocol As Integer, ByRef Password As PasswordParams) As Integer
	''' <summary>
	''' Binds the same _ConnectDDS@24 export as new2ConnectDDS, but takes the serial configuration
	''' as a plain Integer value instead of a SerialConfig reference.
	''' </summary>
	Declare Function new2ConnectDDS2 Lib "modbusm.dll" Alias "_ConnectDDS@24" (ByVal SvrIPaddr As Integer, ByVal PortNo As Integer, ByVal Timeout As Integer, ByVal pCfg As Integer, ByVal DDSProtocol As Short, ByRef Password As PasswordParams) As Integer

	Declare Function SetTimeout Lib "modbusm.dll" Alias "_setTimeout@8" (ByVal IdConnect As Integer, ByVal Timeout As Integer) As Integer
	Declare Function SetSerialCfg Lib "modbusm.dll" Alias "_setSerialCfg@8" (ByVal IdConnect As Integer, ByRef pCfg As SerialConfig) As Short

	' modem call/dial functions
	Declare Function DialCall Lib "modbusm.dll" Alias "_DialCall@8" (ByVal dwDeviceID As Integer, ByRef pDialParams As DialParams) As Integer
	''' <summary>
	''' The string buffer and its length travel together; size buf to at least bufflen characters
	''' before the call.
	''' </summary>
	Declare Sub GetCallState Lib "modbusm.dll" Alias "_GetCallState@8" (ByVal buf As String, ByVal bufflen As Integer)
	Declare Sub AbortTheCall Lib "modbusm.dll" Alias "_AbortTheCall@4" (ByVal IdConnect As Integer)
	'password sending
	Declare Function setPassword Lib "modbusm.dll" Alias "_setPassword@8" (ByVal IdConnect As Integer, ByRef Password As PasswordParams) As Integer

	'modem list
	Declare Function NumberOfLineDevices Lib "modbusm.dll" Alias "_NumberOfLineDevices@0" () As Integer
	''' <summary>
	''' As with GetCallState, buf should already hold at least buflen characters.
	''' </summary>
	Declare Function GetLineDeviceName Lib "modbusm.dll" Alias "_GetLineDeviceName@12" (ByVal dwDeviceID As Short, ByVal buf As String, ByVal buflen As Integer) As Integer
	Public Declare Function CallWindowProc Lib "user32" Alias "CallWindowProcA" (ByVal lpPrevWndFunc As IntPtr, ByVal hWnd As IntPtr, ByVal Msg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr
	''' <summary>
	''' Installs a managed delegate as a window procedure, and the delegate must stay referenced
	''' while it is installed, or the collector may free it while Windows still calls it. The
	''' previous procedure that comes back is what CallWindowProc needs to forward messages.
	''' </summary>
	Public Declare Function SetWindowLong Lib "user32" Alias "SetWindowLongA" (ByVal hWnd As Integer, ByVal nIndex As Integer, ByVal dwNewLong As aWindowProc) As IntPtr

	Public Delegate Function aWindowProc(ByVal hw As Integer, ByVal uMsg As Integer, ByVal wParam As Integer, ByVal lParam As Integer) As IntPtr

	''' <summary>
	''' Returns the IPv4 address in network byte order, or -1 for a string it cannot parse.
	''' </summary>
	Declare Function inet_addr Lib "Ws2_32" (ByVal cp As String) As Integer
	''' <summary>
	''' Blocks the calling thread for the given number of milliseconds.
	''' </summary>
	Declare Sub Sleep Lib "Kernel32" (ByVal dwMilliseconds As Integer)


	Public Const MODBUSDLL_RESPONSE_MSG As Integer = 1025
	Public Declare Sub setDebugLevel Lib "modbusm.dll" Alias "_setDebugLevel@4" (ByVal DebugLvel As Integer)

	''' <summary>
	''' Uses the Cdecl calling convention; a delegate passed to SetCallback must likewise be kept
	''' referenced for as long as it is registered.
	''' </summary>
	<System.Runtime.InteropServices.UnmanagedFunctionPointer(System.Runtime.InteropServices.CallingConvention.Cdecl)>
	Delegate Sub CallbackFunc()
	Declare Sub SetCallback Lib "modbusm.dll" Alias "_SetCallback@8" (ByVal IdConnect As Integer, ByVal p As CallbackFunc)
End Module
