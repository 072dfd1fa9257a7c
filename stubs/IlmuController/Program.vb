' Stand-in for the ILMU motor controller: it answers the library stand-in's request lines on
' 127.0.0.1 and moves one simulated axis at constant speed, stepped by a timer. Enum values arrive
' as names.

Module Program
    Private ReadOnly Gate As New Object()
    Private ReadOnly Started As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly Records As New Dictionary(Of Integer, Double())
    Private ReadOnly Errors As New List(Of String)
    Private Inputs As Integer = 48
    Private MinLimit As Double = -10, MaxLimit As Double = 100
    Private Position, Target, Speed, Acceleration As Double
    Private Enabled, Referenced As Boolean
    Private Status As String = "Idle", Mode As String = "ManualPositioning", Selector As String
    Private Controlword2 As Long
    Private Successor As Integer
    Private LastStep As TimeSpan

    Sub Main(args As String())
        Dim port = 8802
        For i = 0 To args.Length - 1
            Select Case args(i)
                Case "--port" : port = Integer.Parse(args(i + 1))
                Case "--inputs" : Inputs = Integer.Parse(args(i + 1))
                Case "--limits"
                    MinLimit = Double.Parse(args(i + 1), CultureInfo.InvariantCulture)
                    MaxLimit = Double.Parse(args(i + 2), CultureInfo.InvariantCulture)
            End Select
        Next
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine(FormattableString.Invariant($"ILMU controller stand-in on 127.0.0.1:{port}, inputs {Inputs}, limits {MinLimit} {MaxLimit}"))
        Using timer As New Timer(AddressOf StepAxis, Nothing, 0, 20)
            Do
                Dim client = listener.AcceptTcpClient()
                Task.Run(Sub() Serve(client))
            Loop
        End Using
    End Sub

    Private Sub Serve(client As TcpClient)
        Using client
            Dim reader As New StreamReader(client.GetStream())
            Dim writer As New StreamWriter(client.GetStream()) With {.AutoFlush = True}
            Try
                Dim line = reader.ReadLine()
                Do While line IsNot Nothing
                    writer.WriteLine(Answer(line.Split(" "c)))
                    line = reader.ReadLine()
                Loop
            Catch ex As IOException
            End Try
        End Using
    End Sub

    Private Function Answer(f As String()) As String
        SyncLock Gate
            Select Case f(0)
                Case "GET" : Return Value(f(1)).ToString(CultureInfo.InvariantCulture)
                Case "POS"
                    Records(Integer.Parse(f(1))) = f.Skip(2).Select(Function(x) Double.Parse(x, CultureInfo.InvariantCulture)).ToArray()
                Case "MOVE"
                    If Not Enabled Then Errors.Add("not enabled") : Return "NotEnabled"
                    Mode = f(1)
                    If Mode = "ManualPositioning" Then
                        Successor = 0
                        Acceleration = Double.Parse(f(4), CultureInfo.InvariantCulture)
                        StartMove(Double.Parse(f(2), CultureInfo.InvariantCulture), Double.Parse(f(3), CultureInfo.InvariantCulture))
                    Else
                        StartRecord(CInt(Double.Parse(f(2), CultureInfo.InvariantCulture)))
                    End If
                Case "CMD"
                    If f(1) = "Enable" Then
                        If (Inputs And 48) <> 48 Then Return "EnableMissingDIn4Din5"
                        Enabled = True
                    Else
                        Halt()
                        Enabled = False
                    End If
                Case "SELECTOR" : Selector = f(1)
                Case "CLEAR" : Errors.Clear()
                Case "REF"
                    If Not Enabled Then Errors.Add("not enabled") : Return "NotEnabled"
                    Position = 0
                    Referenced = True
                Case "STOP" : Halt()
                Case "STATUS" : Return String.Join("|", {Statusword().ToString(), Status, Mode}.Concat(Errors))
            End Select
            Return "NoError"
        End SyncLock
    End Function

    Private Function Value(name As String) As Double
        Select Case name
            Case "ActualPosition", "OutputPosition" : Return Position
            Case "Speed" : Return Speed
            Case "ActualSpeed" : Return If(Status = "Moving", Speed, 0)
            Case "ControllerTemp" : Return 35
            Case "MotorTemp" : Return 30
            Case "OperatingHours" : Return Started.Elapsed.TotalHours
            Case "Statusword" : Return Statusword()
            Case "DigitalInputs" : Return Inputs
            Case "AbsSoftwareMinus" : Return MinLimit
            Case "AbsSoftwarePlus" : Return MaxLimit
            Case "Controlword2" : Return Controlword2
            Case Else : Return 0 ' OutputTorque, FollowingError, AnalogInput: no load, no signal
        End Select
    End Function

    Private Function Statusword() As Integer
        Return If(Enabled, 1, 0) Or If(Referenced, 2, 0) Or If(Status = "Moving", 4, 0) Or If(Errors.Count > 0, 8, 0)
    End Function

    ' A record holds Endpos, Accel, Decel, Speed, Controlword2, TorqueThreshold, Successor, Controlword.
    Private Sub StartRecord(number As Integer)
        Dim record As Double() = Nothing
        If Not Records.TryGetValue(number, record) Then record = New Double(7) {}
        Controlword2 = CLng(record(4))
        Successor = CInt(record(6))
        Acceleration = record(1)
        StartMove(record(0), record(3))
    End Sub

    Private Sub StartMove(goal As Double, moveSpeed As Double)
        Target = Math.Max(MinLimit, Math.Min(MaxLimit, goal))
        If Target <> goal Then Errors.Add("software limit")
        Speed = moveSpeed
        Status = "Moving"
    End Sub

    Private Sub Halt()
        Status = "Stopped"
        Successor = 0
    End Sub

    Private Sub StepAxis(state As Object)
        SyncLock Gate
            Dim now = Started.Elapsed
            Dim distance = Speed * (now - LastStep).TotalSeconds
            LastStep = now
            If Status <> "Moving" Then Return
            If Math.Abs(Target - Position) > distance Then
                Position += Math.Sign(Target - Position) * distance
            Else
                Position = Target
                If Successor <> 0 Then StartRecord(Successor) Else Status = "TargetReached"
            End If
        End SyncLock
    End Sub
End Module
