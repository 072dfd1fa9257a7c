' Drives a motion controller from a WPF window through one ObjectService client that is created in
' the constructor. The constructor also wires the client's events and subscribes ten values for
' cyclic updates every 250 ms, all before any connection is made. Buttons connect, enable,
' reference, move, stop and disable the drive by awaiting the client's async calls. The move
' button chooses between a direct manual positioning command and a two-record position sequence
' with a torque threshold. Connection events log to the debug output and recolor the connect
' button after switching to the UI thread, and every handler shares the single Controller field.
Imports System.Windows
Imports Item.Ilmu.ObjectService

''' <summary>
''' Interaction logic for MainWindow.xaml
''' </summary>
Public Class MainWindow

    ''' <summary>
    ''' The one client used by every handler; it is assigned once in the constructor and never
    ''' replaced, so the handlers registered there stay attached for the window's lifetime.
    ''' </summary>
    Private Controller As ObjectService
    ''' <summary>
    ''' Raw Statusword bits from the most recent RegisterChanged event for that object; the value
    ''' stays 0 until such an event arrives.
    ''' </summary>
    Private LastStatusWord As UInt32 = 0

    ''' <summary>
    ''' The client is built first, then handlers are attached, then values are subscribed, so events
    ''' raised by the subscription or a later connect already find their handlers.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        '---------------------------------------------------------------------------------
        '
        ' Init ILMUlib as ObjectService 
        '
        Controller = New ObjectService( _
                        ObjectServiceMode.Client, LoggingMode.File Or LoggingMode.Window Or LoggingMode.Immediately, False)

        '---------------------------------------------------------------------------------
        '
        ' Register Events
        '
        AddHandler Controller.Connected, AddressOf Controller_Connected
        AddHandler Controller.Disconnected, AddressOf Controller_Disconnected
        AddHandler Controller.LogMessage, AddressOf Controller_LogMessage
        AddHandler Controller.MovementStatusChanged, AddressOf Controller_MovementStatusChanged
        AddHandler Controller.RegisterChanged, AddressOf Controller_RegisterChanged
        AddHandler Controller.ErrorsReported, AddressOf Controller_ErrorsReported
        AddHandler Controller.ConnectStatusChanged, AddressOf Controller_ConnectStatusChanged

        '---------------------------------------------------------------------------------
        '
        ' Subscribe some values which should be updated cyclically
        '
        Controller.Subscribe(New List(Of SubscriptionRequest) From {
                    New SubscriptionRequest With {.ComObject = ComObjectType.ActualPosition, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.OutputPosition, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.Speed, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.OutputTorque, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.FollowingError, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.AnalogInput, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.ActualSpeed, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.ControllerTemp, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.MotorTemp, .IntervalInMS = 250, .SendHistory = False},
                    New SubscriptionRequest With {.ComObject = ComObjectType.OperatingHours, .IntervalInMS = 250, .SendHistory = False}
                })
    End Sub

    ''' <summary>
    ''' Closing the window ends the connection with the synchronous call, while the Disconnect
    ''' button uses the async variant.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs)
        Controller.Disconnect()
    End Sub

    ''' <summary>
    ''' Joins all reported errors into one comma-separated debug line; an empty list prints only the
    ''' prefix.
    ''' </summary>
    Private Sub Controller_ErrorsReported(sender As ObjectService, e As List(Of String))
        Debug.WriteLine("Errors: " & String.Join(", ", e))
    End Sub

    '---------------------------------------------------------------------------------
    '
    ' Events from ILMU
    '
    Private Sub Controller_RegisterChanged(sender As ObjectService, register As ComObjectValue)
        ' Only the Statusword case stores anything; the other listed objects are matched and
        ' ignored, and any other ID passes through without effect.
        Select Case register.ID
            Case ComObjectType.Statusword
                LastStatusWord = register.GetValue(Of UInt32)()

            Case ComObjectType.OutputPosition

            Case ComObjectType.Speed

            Case ComObjectType.ActualPosition

            Case ComObjectType.OutputTorque

            Case ComObjectType.ActualSpeed

            Case ComObjectType.ControllerTemp

            Case ComObjectType.OperatingHours

            Case ComObjectType.DigitalInputs

        End Select
    End Sub

    Private Sub Controller_MovementStatusChanged(sender As ObjectService)
        Debug.WriteLine("MoveStatus: " & sender.MovementStatus.ToString & " | MoveMode: " & sender.MovementMode.ToString)
    End Sub

    Private Sub Controller_LogMessage(sender As ObjectService, e As Logger.LogMessageEventArgs)
        ' ErrorCode is cast to LogErrorCodes so the enum name, not the bare number, appears in the
        ' brackets.
        Debug.WriteLine(e.Message & " [" & CType(e.ErrorCode, LogErrorCodes).ToString & "]")
    End Sub

    Private Sub Controller_ConnectStatusChanged(sender As ObjectService)
        Debug.WriteLine("Connect Status: " & sender.ComStatus.ToString)

        ' All three connection events end in the same refresh, which reads IsConnected itself
        ' instead of relying on which event fired.
        UpdateConnectionStatus()
    End Sub

    Private Sub Controller_Disconnected(sender As ObjectService)
        Debug.WriteLine("ILMU Disconnected")

        UpdateConnectionStatus()
    End Sub

    Private Sub Controller_Connected(sender As ObjectService)
        Debug.WriteLine("ILMU Connected")

        UpdateConnectionStatus()
    End Sub

    Private Sub UpdateConnectionStatus()
        ' CheckAccess is false off the window's dispatcher thread; Invoke then reruns this method
        ' synchronously on that thread, where the Else branch does the update.
        If Not Me.Dispatcher.CheckAccess Then
            Me.Dispatcher.Invoke(Sub()
                                     UpdateConnectionStatus()
                                 End Sub)
        Else
            ' UI Update
            If Controller IsNot Nothing AndAlso Controller.IsConnected Then
                ' Green only when connected; red covers both a disconnected client and a
                ' Controller that is Nothing.
                ButtonConnect.Background = New Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(0, 255, 0))
            Else
                ButtonConnect.Background = New Media.SolidColorBrush(System.Windows.Media.Color.FromRgb(255, 0, 0))
            End If
        End If
    End Sub

    '---------------------------------------------------------------------------------
    '
    ' UI 
    '
    Private Async Sub ButtonConnect_Click(sender As Object, e As RoutedEventArgs)

        ' The address comes from the ILMU_ADDRESS environment variable when it is set and
        ' otherwise from the literal default; the port and the remaining arguments are fixed.
        Await Controller.ConnectAsync(
                        ComDeviceType.TCP, If(Environment.GetEnvironmentVariable("ILMU_ADDRESS"), "192.168.0.82"), 8802, "AUTO", 0)

    End Sub

    Private Async Sub ButtonDisconnect_Click(sender As Object, e As RoutedEventArgs)

        Await Controller.DisconnectAsync()

    End Sub

    Private Async Sub ButtonMove_Click(sender As Object, e As RoutedEventArgs)

        ' Poll current parameters
        Dim Position As Double = 0
        ' These defaults apply when the matching text box cannot be parsed; Position has no usable
        ' fallback.
        Dim Speed As Double = 50
        Dim Acceleration As Double = 3000
        Dim TorqueLimit As Double = 0.8 ' A
        Dim TorqueLimited As Boolean = CheckboxTorqueLimited.IsChecked.Value

        ' Read current parameters
        Try
            ' Position in the field needs to be an int or a double
            Position = Double.Parse(TextboxPosition.Text.Replace(","c, "."c), System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            ' Reached when the text, after commas become dots, is not a number under the invariant
            ' culture. For example, '12,5' parses as 12.5, but '1,200.5' becomes '1.200.5' and
            ' fails, so the move is abandoned before any command is sent.
            Debug.WriteLine("Invalid position: " & TextboxPosition.Text)
            Return
        End Try

        ' Speed, acceleration and torque limit swallow parse errors and keep their defaults, so
        ' bad input there still moves the drive.
        Try
            Speed = Double.Parse(TextboxSpeed.Text.Replace(","c, "."c), System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try

        Try
            Acceleration = Double.Parse(TextboxAcceleration.Text.Replace(","c, "."c), System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try

        Try
            TorqueLimit = Double.Parse(TextboxLimit.Text.Replace(","c, "."c), System.Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
        End Try

        ' Get software limits
        Dim CurrentAbsSoftwareMinus As Double = Await Controller.GetComObjectValueAsync(Of Double)(ComObjectType.AbsSoftwareMinus)
        Dim CurrentAbsSoftwarePlus As Double = Await Controller.GetComObjectValueAsync(Of Double)(ComObjectType.AbsSoftwarePlus)
        ' Clamps the target into the software limit range widened by 0.5 on each side. With limits
        ' 0 and 100, an entry of 120 becomes 100.5, -10 becomes -0.5, and 40 passes unchanged.
        Position = Math.Max(CurrentAbsSoftwareMinus - 0.5, Math.Min(CurrentAbsSoftwarePlus + 0.5, Position))

        ' Toggle between two driving types
        Dim MovementResult As LogErrorCodes
        ' Both paths return only the result of starting the movement, which is logged below;
        ' completion is not awaited here.
        If TorqueLimited Then
            MovementResult = Await MoveFromPositionDataWithTorqueLimit(Position, Speed, Acceleration, TorqueLimit)
        Else
            MovementResult = Await MoveByManualPositioning(Position, Speed, Acceleration)
        End If

        Debug.WriteLine("Movement Result: " & MovementResult.ToString)

    End Sub

    ''' <summary>
    ''' Writes two position data records and then starts record 0. Record 0 drives to the target,
    ''' and record 1 follows and drives back to 0. Both records carry the same torque threshold and
    ''' the same adjusted Controlword2.
    ''' </summary>
    Private Async Function MoveFromPositionDataWithTorqueLimit(Position As Double, Speed As Double, Acceleration As Double, TorqueLimit As Double) As Task(Of LogErrorCodes)
        ' Here we need to write the new position data onto the controller 
        ' and then send a new movement command to the controller so the evaluation may 
        ' be processed (by the controller).

        ' Prepare controlword2
        Dim RecordControlword2 As PositionControlword2 = Await Controller.GetComObjectValueAsync(Of Double)(ComObjectType.Controlword2, 0, ComObjectType.PositionControlword2)
        ' The stored Controlword2 is read as a Double and converted to the flag enum. The
        ' clear-error bit is then set and the immediate-profile bit cleared, while every other bit
        ' keeps the value read from the controller.
        RecordControlword2 = RecordControlword2 Or PositionControlword2.CMDC_CLEAR_ERROR
        RecordControlword2 = RecordControlword2 And Not PositionControlword2.SET_PROFILE_PARAMETERS_IMMEDIATE

        ' Prepare control word for positioning
        Dim TargetControlword As PositionControlword = PositionControlword.CWO_NEW_SETPOINT Or PositionControlword.CWO_RESYNCHRONIZE Or PositionControlword.CWO_CHANGE_IMMEDIATE

        ' Pass parameters to active position record
        Dim TargetRecord As PositionInfo = New PositionInfo With
            {
                .Endpos = Position,
                .Accel = Acceleration,
                .Decel = Acceleration,
                .Speed = Speed,
                .Controlword2 = RecordControlword2,
                .TorqueThreshold = TorqueLimit,
                .Successor = 1,
                .Controlword = TargetControlword
            }
        ' Record 0 chains to record 1 through Successor = 1; both writes are awaited, so the
        ' sequence is complete on the controller before the start command goes out.
        Await Controller.WritePositionDataAsync(0, TargetRecord, False)

        ' Prepare movement
        Dim ReturnRecord As PositionInfo = New PositionInfo With
            {
                .Endpos = 0,
                .Accel = Acceleration,
                .Decel = Acceleration,
                .Speed = Speed * 2,
                .Controlword2 = RecordControlword2,
                .TorqueThreshold = TorqueLimit,
                .Successor = 0, ' End of sequence
                .Controlword = 0
            }
        ' Record 1 returns to position 0 at twice the requested speed with an empty control word;
        ' its Successor of 0 ends the chain.
        Await Controller.WritePositionDataAsync(1, ReturnRecord, False)

        ' Start position data record 0. This is the result of the start command only.
        Return Await Controller.SendMovementCommandToControllerAsync(
                MovementMode.PositionControlFromPositionData, 0, 0, 0, PositioningMode.Normal, True)
    End Function

    ''' <summary>
    ''' Uses no position data records; the target, speed and acceleration travel in the movement
    ''' command itself, and no torque threshold is applied on this path.
    ''' </summary>
    Private Async Function MoveByManualPositioning(Position As Double, Speed As Double, Acceleration As Double) As Task(Of LogErrorCodes)
        ' Here we can directly send a new movement command to the controller 
        ' so the evaluation may be processed (by the controller).

        Return Await Controller.SendMovementCommandToControllerAsync(
                MovementMode.ManualPositioning, Position, Speed, Acceleration, PositioningMode.Normal, True)

    End Function

    Private Async Sub ButtonEnable_Click(sender As Object, e As RoutedEventArgs)


        ' Errors are cleared and the clearance selector is set before Enable, so the enable
        ' command is evaluated with that selector in place.
        Await Controller.ClearWarningsAndErrorsAsync()

        Await Controller.SetClearanceSelectorAsync(ReglerFreigabeSelector.Din23)

        Dim Result = Await Controller.SendDeviceCommandToControllerAsync(IlmuCmd.Enable)
        ' Only this missing-input result is reported; any other failure from Enable passes
        ' silently.
        If Result = LogErrorCodes.EnableMissingDIn4Din5 Then
            Debug.WriteLine("Controller can not be enabled. Check if Din4 + Din5 are set up properly.")
        End If
    End Sub

    Private Async Sub ButtonDisable_Click(sender As Object, e As RoutedEventArgs)

        Await Controller.SendDeviceCommandToControllerAsync(IlmuCmd.Disable)
    End Sub

    Private Async Sub ButtonReference_Click(sender As Object, e As RoutedEventArgs)
        ' Referencing starts in the positive direction; the call returns its own result, which is
        ' not checked here.
        Await Controller.StartReferencingAsync(ReferenceDirection.Positive, True)
    End Sub

    Private Async Sub ButtonStop_Click(sender As Object, e As RoutedEventArgs)

        ' Sends a stop regardless of the current movement mode; the result is not checked.
        Await Controller.SendMovementStopToControllerAsync()
    End Sub


End Class
