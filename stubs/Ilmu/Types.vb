' Stand-in for the ILMU controller library: the types that the window uses, with the members that
' it names and those that this library and the controller stand-in produce.

Public Enum ObjectServiceMode
    Client
End Enum

<Flags>
Public Enum LoggingMode
    Window = 1
    File = 2
    Immediately = 4
End Enum

Public Enum ComObjectType
    ActualPosition
    OutputPosition
    Speed
    ActualSpeed
    OutputTorque
    FollowingError
    AnalogInput
    ControllerTemp
    MotorTemp
    OperatingHours
    Statusword
    DigitalInputs
    AbsSoftwareMinus
    AbsSoftwarePlus
    Controlword2
    PositionControlword2
End Enum

Public Enum LogErrorCodes
    NoError
    NotConnected
    ConnectionFailed
    NotEnabled
    EnableMissingDIn4Din5
End Enum

<Flags>
Public Enum PositionControlword2
    CMDC_CLEAR_ERROR = 1
    SET_PROFILE_PARAMETERS_IMMEDIATE = 2
End Enum

<Flags>
Public Enum PositionControlword
    CWO_NEW_SETPOINT = 1
    CWO_RESYNCHRONIZE = 2
    CWO_CHANGE_IMMEDIATE = 4
End Enum

Public Enum MovementMode
    ManualPositioning
    PositionControlFromPositionData
End Enum

Public Enum MovementStatus
    Idle
    Moving
    TargetReached
    Stopped
End Enum

Public Enum PositioningMode
    Normal
End Enum

Public Enum ComDeviceType
    TCP
End Enum

Public Enum ComStatus
    Disconnected
    Connecting
    Connected
End Enum

Public Enum ReglerFreigabeSelector
    Din23
End Enum

Public Enum IlmuCmd
    Enable
    Disable
End Enum

Public Enum ReferenceDirection
    Positive
End Enum

Public Class SubscriptionRequest
    Public Property ComObject As ComObjectType
    Public Property IntervalInMS As Integer
    ' Kept as given; this stand-in sends no history.
    Public Property SendHistory As Boolean
End Class

Public Class PositionInfo
    Public Property Endpos As Double
    Public Property Accel As Double
    Public Property Decel As Double
    Public Property Speed As Double
    Public Property Controlword2 As PositionControlword2
    Public Property TorqueThreshold As Double
    Public Property Successor As Integer
    Public Property Controlword As PositionControlword
End Class

Public Class ComObjectValue
    Private ReadOnly Value As Double

    Public Sub New(id As ComObjectType, value As Double)
        Me.ID = id
        Me.Value = value
    End Sub

    Public ReadOnly Property ID As ComObjectType

    Public Function GetValue(Of T)() As T
        Return CType(Convert.ChangeType(Value, GetType(T), CultureInfo.InvariantCulture), T)
    End Function
End Class

Public Class Logger
    Public Class LogMessageEventArgs
        Inherits EventArgs

        Public Sub New(message As String, errorCode As Integer)
            Me.Message = message
            Me.ErrorCode = errorCode
        End Sub

        Public ReadOnly Property Message As String
        Public ReadOnly Property ErrorCode As Integer
    End Class
End Class
