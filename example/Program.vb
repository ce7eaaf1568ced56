''' <summary>
''' The shortest host of UCModbusNet: one control on a form, every event printed on a line, and the
''' control's public calls typed one a line on standard input.
''' </summary>
Module Program
    ''' <summary>
    ''' Declared WithEvents so the Handles clauses below bind to the control once Main assigns it.
    ''' </summary>
    Private WithEvents uc As UCModbusNet
    Private form As Form

    Sub Main()
        form = New Form()
        uc = New UCModbusNet()
        form.Controls.Add(uc)
        ' The control is already on the form, and AppFolder is set to the executable's directory
        ' before the three initialization calls, which run in this order on the main thread before
        ' the message loop starts.
        uc.AppFolder = AppDomain.CurrentDomain.BaseDirectory
        uc.UserControl_InitProperties()
        uc.UserControl_Initialize()
        uc.Init()
        ' Background, so the process can still exit when Application.Run returns while this thread
        ' is blocked in Console.ReadLine.
        Dim reader As New Threading.Thread(AddressOf ReadCommands)
        reader.IsBackground = True
        ' The reader starts only once the form is shown, so form.Invoke in ReadCommands has a
        ' created window handle to marshal to.
        AddHandler form.Shown, Sub() reader.Start()
        Application.Run(form)
        ' Application.Run returns when the form closes, so disconnect and terminate run after the
        ' last command.
        uc.Deconnect()
        uc.UserControl_Terminate()
    End Sub

    ''' <summary>
    ''' Runs each line on the form's thread, as a host's own code would; "wait N" waits here, so the
    ''' control's events go on meanwhile. The end of the input closes the form.
    ''' </summary>
    Private Sub ReadCommands()
        Dim line As String = Console.ReadLine()
        ' ReadLine returns Nothing at the end of the input, which ends the loop.
        Do Until line Is Nothing
            ' RemoveEmptyEntries drops repeated spaces, so a blank line gives zero words and is
            ' skipped.
            Dim words() As String = line.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' "wait 500" sleeps 500 ms on this thread, not the form's. A "wait" with a non-numeric
            ' count goes to Execute as a call named wait.
            If words.Length = 2 AndAlso words(0) = "wait" AndAlso IsNumeric(words(1)) Then
                Threading.Thread.Sleep(CInt(words(1)))
            ElseIf words.Length > 0 Then
                ' Invoke blocks until Execute has finished on the form's thread, so lines run one
                ' at a time in input order.
                form.Invoke(Sub() Execute(words))
            End If
            line = Console.ReadLine()
        Loop
        form.Invoke(Sub() form.Close())
    End Sub

    ''' <summary>
    ''' "Name args..." calls the public method Name, a Short() argument written as words separated by
    ''' commas; "Name = value" sets the public property Name.
    ''' </summary>
    Private Sub Execute(ByVal words() As String)
        Try
            ' "Name = value" converts the text to the property's type, sets it, then reads it back
            ' for printing. An unknown name leaves p Nothing, and the failure is printed by the
            ' Catch.
            If words.Length = 3 AndAlso words(1) = "=" Then
                Dim p As Reflection.PropertyInfo = GetType(UCModbusNet).GetProperty(words(0))
                p.SetValue(uc, CTypeDynamic(words(2), p.PropertyType), Nothing)
                Console.WriteLine(words(0) & " = " & Show(p.GetValue(uc, Nothing)))
                Return
            End If
            Dim m As Reflection.MethodInfo = GetType(UCModbusNet).GetMethod(words(0))
            ' A lone word with no method of that name but a matching property just reads and
            ' prints that property.
            If m Is Nothing AndAlso words.Length = 1 AndAlso GetType(UCModbusNet).GetProperty(words(0)) IsNot Nothing Then
                Console.WriteLine(words(0) & " = " & Show(GetType(UCModbusNet).GetProperty(words(0)).GetValue(uc, Nothing)))
                Return
            End If
            If m Is Nothing Then Throw New ArgumentException("no public call " & words(0))
            Dim params() As Reflection.ParameterInfo = m.GetParameters()
            ' A method with no parameters gives params.Length - 1 = -1, which is an empty array.
            Dim args(params.Length - 1) As Object
            For i As Integer = 0 To params.Length - 1
                Dim t As Type = params(i).ParameterType
                ' A ByRef parameter reports a by-reference type. Its element type is what the
                ' conversion needs.
                If t.IsByRef Then t = t.GetElementType()
                ' words(0) is the name, so argument i comes from words(i + 1). For example,
                ' "ReadSync 2 3 100 4 id" fills the first five parameters, leaves AnswerData
                ' Nothing and gives Reconnect and strTaskId their defaults.
                If i + 1 < words.Length Then
                    If t Is GetType(Short()) Then
                        ' "1,2,3" becomes {1, 2, 3}. A word CShort cannot convert throws, and the
                        ' Catch prints it.
                        args(i) = Array.ConvertAll(words(i + 1).Split(","c), Function(w) CShort(w))
                    Else
                        args(i) = CTypeDynamic(words(i + 1), t)
                    End If
                ElseIf params(i).IsOptional Then
                    args(i) = params(i).DefaultValue
                ElseIf Not params(i).ParameterType.IsByRef Then
                    Throw New ArgumentException(words(0) & " needs " & params(i).Name)
                End If
            Next
            ' Invoke copies ByRef results back into args, which is what the loop below prints.
            Dim result As Object = m.Invoke(uc, args)
            Dim text As String = words(0) & " -> " & Show(result)
            For i As Integer = 0 To params.Length - 1
                ' Only ByRef arguments not given on the line are printed, as name=value after the
                ' result.
                If params(i).ParameterType.IsByRef AndAlso i + 1 >= words.Length Then text &= " " & params(i).Name & "=" & Show(args(i))
            Next
            Console.WriteLine(text)
        Catch ex As Exception
            ' Reflection wraps the control's own exception, so the inner one is shown instead.
            If TypeOf ex Is Reflection.TargetInvocationException Then ex = ex.InnerException
            Console.WriteLine("? " & String.Join(" ", words) & ": " & ex.Message)
        End Try
    End Sub

    Private Function Show(ByVal value As Object) As String
        If TypeOf value Is Short() Then
            ' Each Short is shown as four hex digits. For example, 10 gives "000A" and -1 gives
            ' "FFFF".
            Return String.Join(" ", Array.ConvertAll(CType(value, Short()), Function(w) Hex(w).PadLeft(4, "0"c)))
        End If
        If TypeOf value Is ErrorTrt Then
            Dim e As ErrorTrt = CType(value, ErrorTrt)
            Return e.Number & " " & e.Description & " " & e.Context
        End If
        If TypeOf value Is ComponentModel.PropertyChangedEventArgs Then Return CType(value, ComponentModel.PropertyChangedEventArgs).PropertyName
        ' Nothing prints as "-" so an empty argument stays visible between the separators.
        If value Is Nothing Then Return "-"
        Return value.ToString()
    End Function

    Private Sub Print(ByVal name As String, ByVal ParamArray args() As Object)
        ' Prints "event Name a | b | ...", with each argument passed through Show so arrays appear
        ' in hex.
        Console.WriteLine("event " & name & " " & String.Join(" | ", Array.ConvertAll(args, AddressOf Show)))
    End Sub

    ''' <summary>
    ''' Each handler only forwards its arguments to Print. ByRef arrays are read, never changed.
    ''' </summary>
    Private Sub uc_TPLChanged(Key As String, ByRef Data() As Short) Handles uc.TPLChanged
        Print("TPLChanged", Key, Data)
    End Sub
    Private Sub uc_TPLLoopOK(Key As String) Handles uc.TPLLoopOK
        Print("TPLLoopOK", Key)
    End Sub
    Private Sub uc_TPLErrorLoop(result As Integer, Key As String) Handles uc.TPLErrorLoop
        Print("TPLErrorLoop", result, Key)
    End Sub
    Private Sub uc_TPLLoopPosition(Key As String, position As Short) Handles uc.TPLLoopPosition
        Print("TPLLoopPosition", Key, position)
    End Sub
    Private Sub uc_TPLWriteDone(result As Integer, MsgDdscomID As String) Handles uc.TPLWriteDone
        Print("TPLWriteDone", result, MsgDdscomID)
    End Sub
    Private Sub uc_GotEvent(CtrAddress As Byte, ByRef Data() As Short, longueur As Short) Handles uc.GotEvent
        Print("GotEvent", CtrAddress, Data, longueur)
    End Sub
    Private Sub uc_NeedPolling(CtrAddress As Byte, ByRef Data() As Short, longueur As Short) Handles uc.NeedPolling
        Print("NeedPolling", CtrAddress, Data, longueur)
    End Sub
    Private Sub uc_AlarmOnBus2(CtrAddress As Byte, ByRef Data() As Short, longueur As Short) Handles uc.AlarmOnBus2
        Print("AlarmOnBus2", CtrAddress, Data, longueur)
    End Sub
    Private Sub uc_IOChangedFromUC(key As String, State As String) Handles uc.IOChangedFromUC
        Print("IOChangedFromUC", key, State)
    End Sub
    Private Sub uc_IOChangedModbusFromUC(key As String, ByRef data() As Short) Handles uc.IOChangedModbusFromUC
        Print("IOChangedModbusFromUC", key, data)
    End Sub
    Private Sub uc_NetworkReflexFromUC(ControllerID As Integer, NetworkReflexID As Short) Handles uc.NetworkReflexFromUC
        Print("NetworkReflexFromUC", ControllerID, NetworkReflexID)
    End Sub
    Private Sub uc_DDSErrorFromUC(errornum As String, Description As String, location As String) Handles uc.DDSErrorFromUC
        Print("DDSErrorFromUC", errornum, Description, location)
    End Sub
    Private Sub uc_dc(st As String) Handles uc.dc
        Print("dc", st)
    End Sub
    Private Sub uc_DebugSent(st As String) Handles uc.DebugSent
        Print("DebugSent", st)
    End Sub
    Private Sub uc_UCDebugInfo(info As String, ControllerID As Integer) Handles uc.UCDebugInfo
        Print("UCDebugInfo", info, ControllerID)
    End Sub
    Private Sub uc_errortrt(ErrorNumber As String, ErrDescription As String, location As String) Handles uc.errortrt
        Print("errortrt", ErrorNumber, ErrDescription, location)
    End Sub
    Private Sub uc_AnError(Err As ErrorTrt) Handles uc.AnError
        Print("AnError", Err)
    End Sub
    Private Sub uc_PropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs) Handles uc.PropertyChanged
        Print("PropertyChanged", e)
    End Sub
End Module
