' Stand-in for the instrument driver's interop assemblies and for the instrument itself, which need
' Windows and the hardware. It runs in simulation only: Initialize opens a session only when the
' option string sets Simulate=true. The simulated input terminals carry the volts given by the
' environment variable U3606X_INPUT (0 when unset); the output settings and the error queue live
' in this process.
Namespace Ivi.Driver.Interop
  Public Interface IIviDriver
    ReadOnly Property Utility As IIviDriverUtility
  End Interface

  Public Interface IIviDriverUtility
    Sub ErrorQuery(ByRef ErrorCode As Long, ByRef ErrorMessage As String)
  End Interface
End Namespace

Namespace Agilent.AgU3606x.Interop
  Public Enum AgU3606xResolutionEnum
    AgU3606x59
    AgU3606x611
  End Enum

  Public Enum AgU3606xFunctionEnum
    AgU3606xFunctionVoltageDC
    AgU3606xFunctionVoltageAC
  End Enum

  Public Enum AgU3606xMathFunctionEnum
    AgU3606xMathStatistic
  End Enum

  Public Enum AgU3606xMathMeasureAverageModeEnum
    AgU3606xMathMeasureAverageModeSingle
  End Enum

  Public Enum AgU3606xOutputVoltageRangeEnum
    AgU3606xOutputVoltageRange15V
    AgU3606xOutputVoltageRange3_3V
  End Enum

  Public Class AgU3606xClass
    Inherits AgU3606x
  End Class

  ' The driver; like a COM driver object, it also serves as its own Utility interface.
  Public Class AgU3606x
    Implements IIviDriver, IIviDriverUtility
    Friend ReadOnly Errors As New Queue(Of (Code As Long, Message As String))
    Friend Range As Double
    Public Property [Function] As AgU3606xFunctionEnum
    Public ReadOnly Property Initialized As Boolean
    Public ReadOnly Property Identity As New AgU3606xIdentity
    Public ReadOnly Property System As New AgU3606xSystem
    Public ReadOnly Property Voltage As New AgU3606xVoltage(Me)
    Public ReadOnly Property Measurement As New AgU3606xMeasurement With {.Driver = Me}
    Public ReadOnly Property Math As New AgU3606xMath With {.Driver = Me}
    Public ReadOnly Property Output As New AgU3606xOutput With {.Driver = Me}

    Public ReadOnly Property Utility As IIviDriverUtility Implements IIviDriver.Utility
      Get
        Return Me
      End Get
    End Property

    ' ResourceName is only named in the error: there is no VISA I/O here. IdQuery and Reset have
    ' nothing to check or undo on a new simulated instrument.
    Public Sub Initialize(ResourceName As String, IdQuery As Boolean, Reset As Boolean, OptionString As String)
      Dim simulate As Boolean = False
      For Each setting In OptionString.Split(","c)
        Dim nameValue = setting.Split("="c)
        If nameValue.Length = 2 AndAlso LCase(Trim(nameValue(0))) = "simulate" Then simulate = LCase(Trim(nameValue(1))) = "true"
      Next
      If Not simulate Then Throw New InvalidOperationException("The instrument at " & ResourceName & " can't be reached here (no VISA I/O); only Simulate=true runs.")
      _Initialized = True
    End Sub

    Public Sub Close()
      _Initialized = False
    End Sub

    Private Sub ErrorQuery(ByRef ErrorCode As Long, ByRef ErrorMessage As String) Implements IIviDriverUtility.ErrorQuery
      If Errors.Count = 0 Then
        ErrorCode = 0
        ErrorMessage = "No error"
      Else
        With Errors.Dequeue()
          ErrorCode = .Code
          ErrorMessage = .Message
        End With
      End If
    End Sub
  End Class

  Public Class AgU3606xIdentity
    Public ReadOnly Property Identifier As String = "SimulatedDriver"
    Public ReadOnly Property Revision As String = "1.0"
    Public ReadOnly Property Description As String = "Stand-in driver for a multimeter with a DC/square-wave source, simulation only"
    Public ReadOnly Property InstrumentModel As String = "SIM-DMM"
    Public ReadOnly Property InstrumentFirmwareRevision As String = "1.0"
  End Class

  Public Class AgU3606xSystem
    Public ReadOnly Property SerialNumber As String = "SIM0001"
  End Class

  Public Class AgU3606xVoltage
    Public ReadOnly Property AC As AgU3606xVoltageFunction
    Public ReadOnly Property DC As AgU3606xVoltageFunction

    Friend Sub New(driver As AgU3606x)
      AC = New AgU3606xVoltageFunction With {.Driver = driver, .Selects = AgU3606xFunctionEnum.AgU3606xFunctionVoltageAC}
      DC = New AgU3606xVoltageFunction With {.Driver = driver, .Selects = AgU3606xFunctionEnum.AgU3606xFunctionVoltageDC}
    End Sub
  End Class

  Public Class AgU3606xVoltageFunction
    Friend Driver As AgU3606x
    Friend Selects As AgU3606xFunctionEnum

    Public Sub Configure(Range As Double, Resolution As AgU3606xResolutionEnum)
      Driver.Function = Selects
      Driver.Range = Range
    End Sub
  End Class

  Public Class AgU3606xMeasurement
    Friend Driver As AgU3606x

    ' A reading beyond the configured range is an overload, which the instrument reports as 9.9E+37.
    Public Function Read() As Double
      Dim volts = Double.Parse(If(Environment.GetEnvironmentVariable("U3606X_INPUT"), "0"), Globalization.CultureInfo.InvariantCulture)
      Return If(Math.Abs(volts) > Driver.Range, 9.9E+37, volts)
    End Function
  End Class

  Public Class AgU3606xMath
    Friend Driver As AgU3606x
    Public Property [Function] As AgU3606xMathFunctionEnum
    Public Property Enabled As Boolean

    ' The simulated input is steady, so the average of any number of readings is one reading.
    Public Function MeasureAverage(Mode As AgU3606xMathMeasureAverageModeEnum) As Double
      Return Driver.Measurement.Read()
    End Function
  End Class

  Public Class AgU3606xOutput
    Friend Driver As AgU3606x
    Private volts As Double
    Public Property Enabled As Boolean
    Public Property VoltageRange As AgU3606xOutputVoltageRangeEnum
    Public Property CurrentLimit As Double
    Public Property SquareRange As AgU3606xOutputVoltageRangeEnum
    Public ReadOnly Property SquareWave As New AgU3606xSquareWave With {.Output = Me}

    Public Property VoltageAmplitude As Double
      Get
        Return volts
      End Get
      Set(value As Double)
        If Fits(value, VoltageRange) Then volts = value
      End Set
    End Property

    ' An amplitude above the top of its range is not taken: error -222 goes into the queue.
    Friend Function Fits(amplitude As Double, range As AgU3606xOutputVoltageRangeEnum) As Boolean
      If amplitude <= If(range = AgU3606xOutputVoltageRangeEnum.AgU3606xOutputVoltageRange15V, 15, 3.3) Then Return True
      Driver.Errors.Enqueue((-222, "Data out of range"))
      Return False
    End Function
  End Class

  Public Class AgU3606xSquareWave
    Friend Output As AgU3606xOutput
    Private volts As Double
    Public Property DutyCycle As Double

    Public Property Amplitude As Double
      Get
        Return volts
      End Get
      Set(value As Double)
        If Output.Fits(value, Output.SquareRange) Then volts = value
      End Set
    End Property
  End Class
End Namespace
