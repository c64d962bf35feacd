' Runs Module1 as the program does, on the simulated instrument, with the console redirected.
Public Class Module1Tests
  ''' <summary>
  ''' Main runs once, with 0.25 V on the simulated input, and every theory case checks that one
  ''' shared output.
  ''' </summary>
  Private Shared ReadOnly Printed As New Lazy(Of String)(Function() RunMain("0.25"))

  ''' <summary>
  ''' Empty input makes ReadLine return at once, so the exit prompt never blocks; LF endings let the
  ''' expected strings use vbLf.
  ''' </summary>
  Private Shared Function Run(action As Action) As String
    Dim writer As New StringWriter()
    Console.SetOut(writer)
    Console.SetIn(New StringReader(""))
    action()
    Return writer.ToString().ReplaceLineEndings(vbLf)
  End Function

  ''' <summary>
  ''' Measurement.Read parses this variable on each call.
  ''' </summary>
  Private Shared Function RunMain(input As String) As String
    Environment.SetEnvironmentVariable("U3606X_INPUT", input)
    Return Run(AddressOf Module1.Main)
  End Function

  <Theory>
  <InlineData("Identifier:  SimulatedDriver  Revision: 1.0")>
  <InlineData("InstrumentModel: SIM-DMM  FirmwareRevision: 1.0  Serial#: SIM0001")>
  <InlineData("AC Voltage Measurement reading: 0.25V")>
  <InlineData("Statisitic Measurement(Average): 0.25")>
  <InlineData("Turn-On DC Voltage supply 5V")>
  <InlineData("Turn-on Square Wave Supply.")>
  <InlineData("End Demo 4------------------" & vbLf & vbLf & vbLf & vbLf & "ErrorQuery: 0, No error")>
  <InlineData("Closing initialized agDrvr...")>
  Sub EachJobPrintsItsLine(line As String)
    ' The trailing vbLf makes the text match up to a line end, not a prefix of a longer line.
    Assert.Contains(line & vbLf, Printed.Value)
  End Sub

  <Fact>
  Sub QueuedErrorsArePrintedUntilZero()
    Dim driver As New AgU3606xClass()
    driver.Initialize("", False, False, "Simulate=true")
    driver.Output.VoltageRange = AgU3606xOutputVoltageRangeEnum.AgU3606xOutputVoltageRange15V
    ' 20 V is above the 15 V top, so the amplitude is not taken and error -222 is queued.
    driver.Output.VoltageAmplitude = 20
    driver.Output.SquareRange = AgU3606xOutputVoltageRangeEnum.AgU3606xOutputVoltageRange3_3V
    ' 4 V exceeds 3.3 V, so a second -222 is queued; both must print before the zero code.
    driver.Output.SquareWave.Amplitude = 4
    Dim errorLine = "ErrorQuery: -222, Data out of range" & vbLf
    Assert.Equal(vbLf & errorLine & errorLine & "ErrorQuery: 0, No error" & vbLf, Run(Sub() ReadInstrumentError(driver)))
  End Sub

  <Fact>
  Sub FailedDemoPrintsExceptionAndStillClosesSession()
    ' Double.Parse fails on this input at the first reading, so the demo stops before printing it.
    Dim printedOnFailure = RunMain("not a number")
    Assert.Contains("Exception Error:" & vbLf & "  The input string 'not a number'", printedOnFailure)
    Assert.DoesNotContain("AC Voltage Measurement reading", printedOnFailure)
    Assert.Contains("Closing initialized agDrvr..." & vbLf & vbLf & "Done - Press Enter to Exit ", printedOnFailure)
  End Sub
End Class
