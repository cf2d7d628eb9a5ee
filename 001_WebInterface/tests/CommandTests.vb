''' <summary>Commands that the web pages drop in Temp/command.xml, read back from the controller stand-in.</summary>
Public Class CommandTests
    Implements IClassFixture(Of SamplePanel)
    ''' <summary>
    ''' The class fixture gives this class one panel run of its own, shared by all its tests.
    ''' Statuses set by one test are still there in the next, and the tests may run in any order.
    ''' </summary>
    Private ReadOnly Run As SamplePanel

    ''' <summary>
    ''' xUnit passes in the shared SamplePanel, whose start-up publishing has already finished.
    ''' </summary>
    Public Sub New(run As SamplePanel)
        Me.Run = run
    End Sub

    ''' <summary>
    ''' Each expected controller line must appear followed by a newline, so it only matches as a
    ''' whole line. For example, "SetParamString 14.1.0 = " then passes only for an empty value, and
    ''' "= 42" never matches "= 420". The order of the lines is not checked.
    ''' </summary>
    Private Shared Sub Sent(received As String, ParamArray lines As String())
        For Each line As String In lines
            Assert.Contains(line + Environment.NewLine, received)
        Next
    End Sub

    <Fact>
    Public Sub LightsArePulsedOnlyWhenTheirStateDiffers()
        Run.Refresh("light")
        ' An ON sent to a light that is already ON sends no pulse at all.
        Assert.DoesNotContain("SetFunctionInput", Run.Command("light.asp", "1", "ON"))
        ' A change of state is sent as a pulse, True then False on input 0, and the published
        ' status follows the command.
        Sent(Run.Command("light.asp", "1", "OFF"), "SetFunctionInput 1.0 = True", "SetFunctionInput 1.0 = False")
        Assert.Equal("OFF", Run.Field("data/light.xml", "1", "Status"))
        ' With light 1 now OFF, switching all lights ON pulses lights 1 and 22. Nothing is sent
        ' for light 2, which the sample marks as a dimmer.
        Dim received As String = Run.Command("light.asp", "!ALL_LIGHT!", "ON")
        Sent(received, "SetFunctionInput 1.0 = True", "SetFunctionInput 22.0 = True", "SetFunctionInput 22.0 = False")
        Assert.DoesNotContain("SetFunctionInput 2.0", received)
        Assert.Equal("ON,ON", Run.Field("data/light.xml", "1", "Status") + "," + Run.Field("data/light.xml", "22", "Status"))
        ' Once the lights are ON, neither !ALL! nor !ALL_DIMMER! with ON produces a pulse.
        Assert.DoesNotContain("SetFunctionInput", Run.Command("light.asp", "!ALL!", "ON"))
        Assert.DoesNotContain("SetFunctionInput", Run.Command("light.asp", "!ALL_DIMMER!", "ON"))
    End Sub

    <Fact>
    Public Sub SequencesStartAndStop()
        ' START pulses input 0 and marks the sequence ON. STOP pulses input 1, both for a single
        ' sequence and for !ALL!.
        Sent(Run.Command("sequence.asp", "4", "START"), "SetFunctionInput 4.0 = True", "SetFunctionInput 4.0 = False")
        Assert.Equal("ON", Run.Field("data/sequence.xml", "4", "Status"))
        Sent(Run.Command("sequence.asp", "4", "STOP"), "SetFunctionInput 4.1 = True", "SetFunctionInput 4.1 = False")
        Sent(Run.Command("sequence.asp", "!ALL!", "STOP"), "SetFunctionInput 4.1 = True", "SetFunctionInput 4.1 = False")
    End Sub

    <Fact>
    Public Sub RollerblindsGoUpAndDown()
        ' Up drives input 0 and down drives input 1. Only the True line is checked, both for blind
        ' 3 with CMDUP/CMDDOWN and for !ALL! with UP/DOWN.
        Sent(Run.Command("rollerblinds.asp", "3", "CMDUP"), "SetFunctionInput 3.0 = True")
        Sent(Run.Command("rollerblinds.asp", "3", "CMDDOWN"), "SetFunctionInput 3.1 = True")
        Sent(Run.Command("rollerblinds.asp", "!ALL!", "UP"), "SetFunctionInput 3.0 = True")
        Sent(Run.Command("rollerblinds.asp", "!ALL!", "DOWN"), "SetFunctionInput 3.1 = True")
    End Sub

    <Fact>
    Public Sub AlarmsAreArmedAndSmokeIsReset()
        ' ZONEON pulses input 1 of alarm 11 and ON pulses input 0. RESET on the smoke alarm pulses
        ' input 0 and leaves RESET in its lowercase status column.
        Sent(Run.Command("allarm.asp", "11", "ZONEON"), "SetFunctionInput 11.1 = True", "SetFunctionInput 11.1 = False")
        Sent(Run.Command("allarm.asp", "11", "ON"), "SetFunctionInput 11.0 = True", "SetFunctionInput 11.0 = False")
        Sent(Run.Command("allarmsmokewater.asp", "12", "RESET"), "SetFunctionInput 12.0 = True", "SetFunctionInput 12.0 = False")
        Assert.Equal("RESET", Run.Field("data/allarm.xml", "12", "status"))
    End Sub

    <Fact>
    Public Sub TemperatureLimitsAreScaledAcrossTheSensorRange()
        ' The value has the form "low!high". The low limit becomes scaled parameter 0 and the high
        ' limit scaled parameter 1.
        Sent(Run.Command("temperature.asp", "15", "0!20"), "SetParamValue 15.0.0 = 85", "SetParamValue 15.1.0 = 141")
    End Sub

    <Fact>
    Public Sub HumidityLimitsAreScaledOver5To95AndReadBackAsSet()
        ' After a refresh the limits read back exactly as set, with one decimal, so for these
        ' values the scaling round trip does not drift.
        Sent(Run.Command("humidity.asp", "8", "41!59"), "SetParamValue 8.0.0 = 102", "SetParamValue 8.1.0 = 153")
        Run.Refresh("hum")
        Assert.Equal("41.0,59.0", Run.Row("humidity", "8", "onvalue", "offvalue"))
    End Sub

    <Fact>
    Public Sub WindLimitsAreScaledOver0To25AndAMinimumAboveTheMaximumRaisesIt()
        ' The minimum 12 is above the maximum 8, so the maximum is raised to it and both
        ' parameters carry the same scaled value.
        Sent(Run.Command("windspeed.asp", "10", "12!8"), "SetParamValue 10.0.0 = 122", "SetParamValue 10.1.0 = 122")
    End Sub

    <Fact>
    Public Sub LuxLimitsFollowTheSensorRange()
        ' Sensors 9, 16 and 17 have different ranges, so the same kind of limit scales differently
        ' for each. For sensor 16 the low value is above the high one and is sent as it is, not
        ' swapped.
        Sent(Run.Command("luxsensorlimit.asp", "9", "5!50"), "SetParamValue 9.0.0 = 0", "SetParamValue 9.1.0 = 85")
        Sent(Run.Command("luxsensorlimit.asp", "16", "400000!3000"), "SetParamValue 16.0.0 = 510", "SetParamValue 16.1.0 = 255")
        Sent(Run.Command("luxsensorlimit.asp", "17", "100!1000"), "SetParamValue 17.0.0 = 128", "SetParamValue 17.1.0 = 171")
    End Sub

    <Fact>
    Public Sub RegulatorSetPointsFollowTheSensorType()
        ' Set points go to parameters 0 and 2. Sensors 18, 7 and 20 take them in tenths (20.5
        ' becomes 205), while 19 and 21 take a scaled value.
        Sent(Run.Command("temperaturereg.asp", "18", "20.5!24"), "SetParamValue 18.0.0 = 205", "SetParamValue 18.2.0 = 240")
        Sent(Run.Command("temperaturereg.asp", "7", "20.7!26"), "SetParamValue 7.0.0 = 207", "SetParamValue 7.2.0 = 260")
        Sent(Run.Command("temperaturereg.asp", "19", "20!30"), "SetParamValue 19.0.0 = 102", "SetParamValue 19.2.0 = 204")
        Sent(Run.Command("temperaturereg.asp", "20", "40!60"), "SetParamValue 20.0.0 = 400", "SetParamValue 20.2.0 = 600")
        Sent(Run.Command("temperaturereg.asp", "21", "0!30"), "SetParamValue 21.0.0 = 85", "SetParamValue 21.2.0 = 170")
        ' After a refresh, sensor 7 shows its heat set point as 20.5 although 207 was sent. Sensor
        ' 18 and both cool set points read back as sent.
        Run.Refresh("tempreg")
        Assert.Equal("20.5,24", Run.Row("temperaturereg", "18", "SetPointHeat", "SetPointCool"))
        Assert.Equal("20.5,26", Run.Row("temperaturereg", "7", "SetPointHeat", "SetPointCool"))
    End Sub

    <Fact>
    Public Sub CarHeatingSwitchesAndTakesItsSetupInTenths()
        ' ON and OFF each set three inputs: input 0 follows the command, input 1 is its opposite,
        ' and input 2 is True in both cases.
        Sent(Run.Command("carheating.asp", "14", "ON"), "SetFunctionInput 14.0 = True", "SetFunctionInput 14.1 = False", "SetFunctionInput 14.2 = True")
        Sent(Run.Command("carheating.asp", "14", "OFF"), "SetFunctionInput 14.0 = False", "SetFunctionInput 14.1 = True", "SetFunctionInput 14.2 = True")
        ' The setup value is split on "!". The two times go to parameters 2 and 3, and the two
        ' temperatures go in tenths to parameters 0 and 1. String parameters 0 and 2 carry the
        ' non-zero triples, while 1 and 4 are sent empty.
        Sent(Run.Command("carheatingsetup.asp", "14", "45!90!22.5!-7.5!-20,60,1!0,0,0!-10,40,1!0,0,0!5,5,0"),
             "SetParamValue 14.0.0 = 225", "SetParamValue 14.1.0 = -75", "SetParamValue 14.2.0 = 45", "SetParamValue 14.3.0 = 90",
             "SetParamString 14.0.0 = -20,60,1", "SetParamString 14.1.0 = ", "SetParamString 14.2.0 = -10,40,1", "SetParamString 14.4.0 = ")
    End Sub

    <Fact>
    Public Sub ATimerStartIsHeldUntilItsOutputIsOn()
        ' START sets input 0 True and holds back the False half of the pulse.
        Dim received As String = Run.Command("timer.asp", "5", "START")
        Sent(received, "SetFunctionInput 5.0 = True")
        Assert.DoesNotContain("SetFunctionInput 5.0 = False", received)
        ' The False is sent only on a timers refresh that reads the output as ON, and the status
        ' turns ON at that point.
        Sent(Run.Refresh("timers"), "SetFunctionInput 5.0 = False")
        Assert.Equal("ON", Run.Field("data/timers.xml", "5", "Status"))
        ' A second refresh sends nothing, so the held release goes out only once.
        Assert.DoesNotContain("SetFunctionInput", Run.Refresh("timers"))
        ' STOP clears input 0 and pulses input 1. The setup value is passed to parameters 0 and 1
        ' without scaling.
        Sent(Run.Command("timer.asp", "5", "STOP"), "SetFunctionInput 5.0 = False", "SetFunctionInput 5.1 = True", "SetFunctionInput 5.1 = False")
        Sent(Run.Command("timerssetup.asp", "5", "15!45"), "SetParamValue 5.0.0 = 15", "SetParamValue 5.1.0 = 45")
    End Sub

    <Fact>
    Public Sub TimeSetsTheSystemClockWithMonthsCountedFrom0()
        ' The fields are day!month!year!minute!hour!second, with months counted from 0. So 11 is
        ' set as month 12, and minute 30 with hour 13 becomes 13:30.
        Run.Command("time.asp", "0", "24!11!2026!30!13!5")
        ' The program sets the clock, not the controller, so this waits on the program log rather
        ' than reading what Command returns.
        Run.WaitFor(Function() Run.ProgramLog.Contains("SetSystemTime 2026-12-24 13:30:05.000"), "SetSystemTime")
    End Sub

    <Fact>
    Public Sub ACommandThatFailsOrIsUnknownIsErased()
        ' Temperature 99 is not in the sample, so nothing is sent. An unknown page type sends
        ' nothing either.
        Assert.DoesNotContain("SetParamValue", Run.Command("temperature.asp", "99", "20!25"))
        Assert.Equal("", Run.Command("unknown.asp", "1", "ON"))
        ' A valid command right after the failed ones shows that they did not block the command
        ' file.
        Sent(Run.Command("humidity.asp", "8", "20!80"), "SetParamValue 8.0.0 = 42")
    End Sub
End Class
