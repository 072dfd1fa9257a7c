' Stand-in for the ILMU controller library's ObjectService: it talks to the controller stand-in
' (stubs/IlmuController) over TCP, one request line and one reply line at a time, with enum values
' sent as their names. The two control words of a position record travel as numbers, as the
' controller answers Controlword2.

Public Class ObjectService
    Private Const LogFile As String = "Ilmu.log"

    Private ReadOnly Logging As LoggingMode
    Private ReadOnly Subscriptions As New List(Of SubscriptionRequest)
    Private ReadOnly RequestLock As New SemaphoreSlim(1)
    Private ReadOnly LogLock As New Object()
    Private Client As TcpClient
    Private Reader As StreamReader
    Private Writer As StreamWriter
    Private Polling As CancellationTokenSource

    Public Event Connected(sender As ObjectService)
    Public Event Disconnected(sender As ObjectService)
    Public Event ConnectStatusChanged(sender As ObjectService)
    Public Event LogMessage(sender As ObjectService, e As Logger.LogMessageEventArgs)
    Public Event RegisterChanged(sender As ObjectService, register As ComObjectValue)
    Public Event MovementStatusChanged(sender As ObjectService)
    Public Event ErrorsReported(sender As ObjectService, e As List(Of String))

    ' The mode and the third argument are taken and not used by this stand-in.
    Public Sub New(mode As ObjectServiceMode, logging As LoggingMode, unused As Boolean)
        Me.Logging = logging
    End Sub

    Public Property ComStatus As ComStatus
    Public Property MovementStatus As MovementStatus
    Public Property MovementMode As MovementMode

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return ComStatus = ComStatus.Connected
        End Get
    End Property

    Public Sub Subscribe(requests As List(Of SubscriptionRequest))
        Subscriptions.AddRange(requests)
    End Sub

    ' Only TCP is served; the serial port and baud rate are not used.
    Public Async Function ConnectAsync(deviceType As ComDeviceType, address As String, port As Integer, serialPort As String, baudRate As Integer) As Task
        SetComStatus(ComStatus.Connecting)
        Dim tcp As New TcpClient()
        Try
            Await tcp.ConnectAsync(address, port).ConfigureAwait(False)
        Catch ex As SocketException
            tcp.Dispose()
            Log($"Connection to {address}:{port} failed: {ex.Message}", LogErrorCodes.ConnectionFailed)
            SetComStatus(ComStatus.Disconnected)
            Return
        End Try
        Client = tcp
        Reader = New StreamReader(tcp.GetStream())
        Writer = New StreamWriter(tcp.GetStream()) With {.AutoFlush = True}
        Polling = New CancellationTokenSource()
        SetComStatus(ComStatus.Connected)
        Log($"Connected to {address}:{port}", LogErrorCodes.NoError)
        RaiseEvent Connected(Me)
        Dim token = Polling.Token
        Dim reading = Task.Run(Function() PollAsync(token))
    End Function

    Public Function DisconnectAsync() As Task
        Disconnect()
        Return Task.CompletedTask
    End Function

    Public Sub Disconnect()
        If Client Is Nothing Then Return
        Polling.Cancel()
        Client.Dispose()
        Client = Nothing
        SetComStatus(ComStatus.Disconnected)
        Log("Disconnected", LogErrorCodes.NoError)
        RaiseEvent Disconnected(Me)
    End Sub

    ' The controller stand-in holds one value of each object, so index and dataType are not sent.
    Public Async Function GetComObjectValueAsync(Of T)(id As ComObjectType, Optional index As Integer = 0, Optional dataType As ComObjectType = Nothing) As Task(Of T)
        If Not IsConnected Then
            Log($"GET {id}: not connected", LogErrorCodes.NotConnected)
            Return Nothing
        End If
        Return (Await ReadAsync(id)).GetValue(Of T)()
    End Function

    Private Async Function ReadAsync(id As ComObjectType) As Task(Of ComObjectValue)
        Return New ComObjectValue(id, Double.Parse(Await RequestAsync($"GET {id}"), CultureInfo.InvariantCulture))
    End Function

    ' The Boolean arguments below are taken and not used by this stand-in.
    Public Function WritePositionDataAsync(record As Integer, info As PositionInfo, unused As Boolean) As Task(Of LogErrorCodes)
        Return CommandAsync(FormattableString.Invariant(
            $"POS {record} {info.Endpos} {info.Accel} {info.Decel} {info.Speed} {CInt(info.Controlword2)} {info.TorqueThreshold} {info.Successor} {CInt(info.Controlword)}"))
    End Function

    Public Function SendMovementCommandToControllerAsync(mode As MovementMode, position As Double, speed As Double, acceleration As Double, positioning As PositioningMode, unused As Boolean) As Task(Of LogErrorCodes)
        Return CommandAsync(FormattableString.Invariant($"MOVE {mode} {position} {speed} {acceleration}"))
    End Function

    Public Function SendMovementStopToControllerAsync() As Task(Of LogErrorCodes)
        Return CommandAsync("STOP")
    End Function

    Public Function SendDeviceCommandToControllerAsync(command As IlmuCmd) As Task(Of LogErrorCodes)
        Return CommandAsync($"CMD {command}")
    End Function

    Public Function SetClearanceSelectorAsync(selector As ReglerFreigabeSelector) As Task(Of LogErrorCodes)
        Return CommandAsync($"SELECTOR {selector}")
    End Function

    Public Function ClearWarningsAndErrorsAsync() As Task(Of LogErrorCodes)
        Return CommandAsync("CLEAR")
    End Function

    Public Function StartReferencingAsync(direction As ReferenceDirection, unused As Boolean) As Task(Of LogErrorCodes)
        Return CommandAsync($"REF {direction}")
    End Function

    Private Async Function CommandAsync(request As String) As Task(Of LogErrorCodes)
        Dim result = LogErrorCodes.NotConnected
        If IsConnected Then result = [Enum].Parse(Of LogErrorCodes)(Await RequestAsync(request))
        Log($"{request}: {result}", result)
        Return result
    End Function

    Private Async Function RequestAsync(request As String) As Task(Of String)
        Await RequestLock.WaitAsync().ConfigureAwait(False)
        Try
            Await Writer.WriteLineAsync(request).ConfigureAwait(False)
            Dim reply = Await Reader.ReadLineAsync().ConfigureAwait(False)
            If reply Is Nothing Then Throw New IOException("The controller closed the connection.")
            Return reply
        Finally
            RequestLock.Release()
        End Try
    End Function

    ' Reads each subscribed object at its interval, and the status at the shortest one, until
    ' the connection is closed.
    Private Async Function PollAsync(token As CancellationToken) As Task
        Dim due As New Dictionary(Of SubscriptionRequest, Date)
        Dim lastStatusword As String = Nothing, lastMovement As String = Nothing, lastErrors As String = ""
        Try
            Do While Subscriptions.Count > 0
                For Each request In Subscriptions.ToArray()
                    If due.ContainsKey(request) AndAlso due(request) > Date.Now Then Continue For
                    due(request) = Date.Now.AddMilliseconds(request.IntervalInMS)
                    RaiseEvent RegisterChanged(Me, Await ReadAsync(request.ComObject))
                Next

                Dim status = (Await RequestAsync("STATUS")).Split("|"c)
                If status(0) <> lastStatusword Then
                    lastStatusword = status(0)
                    RaiseEvent RegisterChanged(Me, New ComObjectValue(ComObjectType.Statusword, Double.Parse(status(0), CultureInfo.InvariantCulture)))
                End If
                If status(1) & status(2) <> lastMovement Then
                    lastMovement = status(1) & status(2)
                    MovementStatus = [Enum].Parse(Of MovementStatus)(status(1))
                    MovementMode = [Enum].Parse(Of MovementMode)(status(2))
                    RaiseEvent MovementStatusChanged(Me)
                End If
                Dim errors = status.Skip(3).ToList()
                If String.Join("|", errors) <> lastErrors Then
                    lastErrors = String.Join("|", errors)
                    If errors.Count > 0 Then RaiseEvent ErrorsReported(Me, errors)
                End If

                Await Task.Delay(Subscriptions.Min(Function(s) s.IntervalInMS), token).ConfigureAwait(False)
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException OrElse TypeOf ex Is OperationCanceledException
        End Try
    End Function

    Private Sub SetComStatus(status As ComStatus)
        ComStatus = status
        RaiseEvent ConnectStatusChanged(Me)
    End Sub

    Private Sub Log(message As String, code As LogErrorCodes)
        If Logging.HasFlag(LoggingMode.File) Then
            SyncLock LogLock
                File.AppendAllText(LogFile, $"{Date.Now:yyyy-MM-dd HH:mm:ss.fff} {message} [{code}]{Environment.NewLine}")
            End SyncLock
        End If
        If Logging.HasFlag(LoggingMode.Window) Then RaiseEvent LogMessage(Me, New Logger.LogMessageEventArgs(message, code))
    End Sub
End Class
