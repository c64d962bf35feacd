' Drives an instrument through its IVI-COM driver: it creates the driver object, opens a session
' with simulation requested, runs four demos in a fixed order, and then reads out the instrument's
' error queue. The demos are an AC voltage reading, a DC statistic average, a one-second 5 V DC
' output, and a one-second square-wave output. Any exception from these steps is caught and
' printed. After that, the session is closed only if initialization succeeded, and the program
' waits for Enter.
Option Explicit On
Imports System.Threading
Imports Ivi.Driver.Interop
Imports Ivi.Visa.Interop
Imports Ivi.DCPwr.Interop
Imports Ivi.Dmm.Interop
Imports Agilent.AgU3606x.Interop

Module Module1

  Sub Main()
    ' The driver is created outside the Try so that the cleanup code after the Try can still test
    ' and close it when Initialize or a demo throws.
    Dim agDrvr As AgU3606x = New AgU3606xClass()

    Try

      ' For Simulation, substitute locally configured (i.e. Agilent IO Libaries) VISA address for "<ip or hostname>"
      ' for VISA   ex: "USB0::0x2A8D::0x1801::<serial number>::0::INSTR" (See Keysight DAQ Software)
      ' ex: "GPIB0::22::INSTR"
      ' ex: "COM1::9600::N81x"
      ' (Replace this string constant with your instrument's VISA address.)
      ' for LAN: "TCPIP0::192.168.0.253::INSTR"  '(Make sure the IP address is defined correctly in IO library )
      ' for LXI device in simulation: "TCPIP0::<ip or hostname>::INSTR"
      ' For LXI-compliant driver running on machine in simulation mode: "Simulate=true"

      Dim deviceVisaAddress As String = "TCPIP0::<ip or hostname>::INSTR"
      ' The option string is passed to Initialize; here it asks the driver to simulate, so the
      ' demos can run without hardware.
      Dim initOptions As String = "Simulate=true"
      Dim doIDQuery As Boolean = True
      Dim doReset As Boolean = True
      ' Identifier, Revision and Description describe the driver itself, so they can be read
      ' before Initialize; model, firmware and serial number are read only after the session
      ' exists.
      Console.Write("Identifier:  " & agDrvr.Identity.Identifier)
      Console.WriteLine("  Revision: " & agDrvr.Identity.Revision)
      Console.WriteLine("Description: " & agDrvr.Identity.Description)
      agDrvr.Initialize(deviceVisaAddress, doIDQuery, doReset, initOptions)
      Console.Write("InstrumentModel: " & agDrvr.Identity.InstrumentModel)
      Console.Write("  FirmwareRevision: " & agDrvr.Identity.InstrumentFirmwareRevision)
      Console.WriteLine("  Serial#: " & agDrvr.System.SerialNumber)

      ' *********** Start of Example Code ***********
      Console.WriteLine("")
      Console.WriteLine("------------------------------------")
      Console.WriteLine("Demo 1: DMM = AC Voltage Measurement")
      Console.WriteLine("------------------------------------")
      ' Read takes one reading with the function just configured and returns it as a Double.
      agDrvr.Voltage.AC.Configure(1, AgU3606xResolutionEnum.AgU3606x59)
      Dim resultAcVoltMeasurement As Double = agDrvr.Measurement.Read()
      Console.WriteLine("AC Voltage Measurement reading: {0}V", resultAcVoltMeasurement)
      Console.WriteLine("-------------End Demo 1-------------")
      Console.WriteLine("")
      Console.WriteLine("")
      Console.WriteLine("---------------------------------------------------")
      Console.WriteLine("Demo 2: DMM = Math Function for Average Measurement")
      Console.WriteLine("---------------------------------------------------")
      ' The function is set to DC voltage explicitly because Demo 1 left the meter configured for
      ' AC.
      agDrvr.Function = AgU3606xFunctionEnum.AgU3606xFunctionVoltageDC
      agDrvr.Voltage.DC.Configure(1, AgU3606xResolutionEnum.AgU3606x611)
      ' The math function must be set to statistics and enabled before MeasureAverage is called,
      ' which then returns the averaged value in single mode.
      agDrvr.Math.Function = AgU3606xMathFunctionEnum.AgU3606xMathStatistic
      agDrvr.Math.Enabled = True
      Dim resultAverageMeasurement As Double = agDrvr.Math.MeasureAverage(AgU3606xMathMeasureAverageModeEnum.AgU3606xMathMeasureAverageModeSingle)
      Console.WriteLine("Statisitic Measurement(Average): {0}", resultAverageMeasurement)
      Console.WriteLine("----------------End Demo 2-------------------------")
      Console.WriteLine("")
      Console.WriteLine("")
      Console.WriteLine("---------------------------------------------")
      Console.WriteLine("Demo 3: Digital Source = DC Voltage Supply 5V")
      Console.WriteLine("---------------------------------------------")
      ' The output is switched off first so that range, amplitude and current limit all change
      ' while nothing is driven; it is then on for about 1000 ms.
      agDrvr.Output.Enabled = False
      agDrvr.Output.VoltageRange = AgU3606xOutputVoltageRangeEnum.AgU3606xOutputVoltageRange15V
      agDrvr.Output.VoltageAmplitude = 5
      agDrvr.Output.CurrentLimit = 0.5
      Console.WriteLine("Turn-On DC Voltage supply 5V")
      agDrvr.Output.Enabled = True
      Thread.Sleep(1000)
      Console.WriteLine("Turn-Off DC Voltage supply 5V")
      agDrvr.Output.Enabled = False
      Console.WriteLine("-----------------End Demo 3------------------")
      Console.WriteLine("")
      Console.WriteLine("")
      Console.WriteLine("-------------------------------------------")
      Console.WriteLine("Demo 4: Digital Source = Square Wave Supply")
      Console.WriteLine("-------------------------------------------")
      agDrvr.Output.Enabled = False
      ' The square wave has its own range setting; an amplitude of 3 fits within the 3.3 V range,
      ' and the duty cycle is 50 percent.
      agDrvr.Output.SquareRange = AgU3606xOutputVoltageRangeEnum.AgU3606xOutputVoltageRange3_3V
      agDrvr.Output.SquareWave.Amplitude = 3
      agDrvr.Output.SquareWave.DutyCycle = 50
      Console.WriteLine("Turn-on Square Wave Supply.")
      agDrvr.Output.Enabled = True
      Thread.Sleep(1000)
      Console.WriteLine("Turn-Off Square Wave Supply.")
      agDrvr.Output.Enabled = False
      Console.WriteLine("---------------End Demo 4------------------")
      Console.WriteLine("")
      Console.WriteLine("")
      ' *********** End of Example Code ***********

      ReadInstrumentError(agDrvr)

    Catch ex As Exception
      Console.WriteLine()
      Console.WriteLine("Exception Error:")
      Console.WriteLine("  " + ex.Message)
    End Try

    ' Close is called only when a session exists, so a failed Initialize skips it.
    If (agDrvr.Initialized) Then
      Console.WriteLine()
      Console.WriteLine("Closing initialized agDrvr...")
      agDrvr.Close()
    End If

    Console.WriteLine()
    Console.Write("Done - Press Enter to Exit ")
    Console.ReadLine()

  End Sub

  '/* 
  ' * Following call queries, then clears, all pending instrument errors.
  ' */
  Sub ReadInstrumentError(agDrvr As IIviDriver)
    ' The start value of 999 only forces the loop to run once. ErrorQuery fills errNum and
    ' errMessage by reference. With two queued errors there are three queries, and the last one
    ' prints 0 and ends the loop.
    Dim errNum As Long = 999
    Dim errMessage As String = Nothing
    Console.WriteLine()
    While (errNum <> 0) ' Check for instrument errors
      agDrvr.Utility.ErrorQuery(errNum, errMessage)
      Console.WriteLine("ErrorQuery: {0}, {1}", errNum, errMessage)
    End While
  End Sub

End Module
