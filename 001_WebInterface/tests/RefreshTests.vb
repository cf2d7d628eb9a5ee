''' <summary>Refresh requests that the web pages drop in Temp/lock.xml; the readings come from the stand-in's sample state.</summary>
<Collection("Sample panel")>
Public Class RefreshTests
    ''' <summary>
    ''' One SamplePanel is shared by the whole collection, so these readings come from the same run
    ''' that StartupTests checks.
    ''' </summary>
    Private ReadOnly Run As SamplePanel

    Public Sub New(run As SamplePanel)
        Me.Run = run
    End Sub

    <Fact>
    Public Sub ARefreshRequestRereadsEachNamedTable()
        Run.Refresh("carheating,light,sequence,temperature,tempreg,hum,luxsens,rollerblind,allarms,windspeed,timers,datetime")
        Assert.Equal("ON", Run.Row("light", "1", "Status"))
        Assert.Equal("21.0", Run.Row("temperature", "6", "value"))
        Assert.Equal("21.0", Run.Row("temperaturereg", "7", "value"))
        Assert.Equal("49.5", Run.Row("humidity", "8", "value"))
        Assert.Equal("49", Run.Row("LightPir", "9", "value"))
        Assert.Equal("10.0", Run.Row("Windspeed", "10", "value"))
        Assert.Equal("YES", Run.Row("allarm", "12", "status"))
        Assert.Equal("ON", Run.Row("carheating", "14", "Status"))
        Assert.Equal("10,20", Run.Row("timers", "5", "ondelay", "offdelay"))
        ' Rows of time.xml are matched without an fxid. The year is the current UTC year, not a
        ' value from the sample.
        Assert.Equal(Date.UtcNow.Year.ToString(), Run.Field("data/time.xml", Nothing, "year"))
    End Sub

    <Fact>
    Public Sub TemperatureReadingsAreOffsetAndRangeMax60IsReadThroughTheTable()
        Run.Refresh("temperature")
        ' Refreshed limits replace the published ones, so the on value of 22 from start-up now
        ' reads 21.
        Assert.Equal("21.0,21,18", Run.Row("temperature", "6", "value", "onvalue", "offvalue"))
        ' Sensor 15 has a range max of 60 and is read through the table. Sensor 23 has no reading
        ' and shows a dash.
        Assert.Equal("22.2", Run.Row("temperature", "15", "value"))
        Assert.Equal("-", Run.Row("temperature", "23", "value"))
    End Sub

    <Fact>
    Public Sub RegulatorReadingsAndSetPointsFollowTheSensorType()
        Run.Refresh("tempreg")
        ' Regulators 7, 19 and 21 show readings. Regulators 18 and 20 have none and show a dash,
        ' yet their set points are still read.
        Assert.Equal("21.0,21.5,25", Run.Row("temperaturereg", "7", "value", "SetPointHeat", "SetPointCool"))
        Assert.Equal("-,20", Run.Row("temperaturereg", "18", "value", "SetPointHeat"))
        Assert.Equal("20.0,20,10", Run.Row("temperaturereg", "19", "value", "SetPointHeat", "SetPointCool"))
        Assert.Equal("-,50", Run.Row("temperaturereg", "20", "value", "SetPointHeat"))
        Assert.Equal("22.2,0", Run.Row("temperaturereg", "21", "value", "SetPointHeat"))
    End Sub

    <Fact>
    Public Sub HumidityIsShownOver5To95WithLimitsCutToOneDecimal()
        Run.Refresh("hum")
        ' The off limit comes out as 49.4, because limits are cut to one decimal, not rounded.
        Assert.Equal("49.5,41.0,49.4", Run.Row("humidity", "8", "value", "onvalue", "offvalue"))
    End Sub

    <Fact>
    Public Sub LuxValuesFollowTheSensorRange()
        Run.Refresh("luxsens")
        ' Light sensor values are whole numbers. Sensor 17 shows 100 for both its value and its on
        ' limit.
        Assert.Equal("49,50,500", Run.Row("LightPir", "9", "value", "onvalue", "offvalue"))
        Assert.Equal("297", Run.Row("LightPir", "16", "value"))
        Assert.Equal("100,100", Run.Row("LightPir", "17", "value", "onvalue"))
    End Sub

    <Fact>
    Public Sub WindSpeedIsShownOver0To25()
        Run.Refresh("windspeed")
        ' Wind speed is shown with one decimal and its limits as whole numbers.
        Assert.Equal("10.0,15,10", Run.Row("Windspeed", "10", "value", "onvalue", "offvalue"))
    End Sub

    <Fact>
    Public Sub AlarmZoneStatesAreReadOnlyForAlarms()
        Run.Refresh("allarms")
        ' Alarm 11 shows a YES/NO zone state, while smoke alarm 12 shows its kind, smoke, in that
        ' column.
        Assert.Equal("NO,YES,NO", Run.Row("allarm", "11", "status", "armour", "zonearmour"))
        Assert.Equal("YES,NO,smoke", Run.Row("allarm", "12", "status", "armour", "zonearmour"))
    End Sub

    <Fact>
    Public Sub CarHeatingFieldsAreRead()
        Run.Refresh("carheating")
        ' The last column, cal2, is empty, which leaves the trailing comma.
        Assert.Equal("ON,OFF,30,60,21.5,-5,-20,60,1,", Run.Row("carheating", "14", "Status", "manual", "setTime1", "setTime2", "setTemp1", "setTemp2", "cal1", "cal2"))
    End Sub

    <Fact>
    Public Sub AFileIsLeftAsItIsWhenItsTextDidNotChange()
        Run.Refresh("light")
        ' Waiting more than a second lets a rewrite show up even with a coarse file time, so an
        ' unchanged time means the file was not rewritten.
        Dim written As Date = File.GetLastWriteTimeUtc(Run.PathOf("NandFlash/WebServer/data/light.xml"))
        Thread.Sleep(1100)
        Run.Refresh("light")
        Assert.Equal(written, File.GetLastWriteTimeUtc(Run.PathOf("NandFlash/WebServer/data/light.xml")))
    End Sub
End Class

''' <summary>
''' Each test starts and disposes its own PanelRun, because it changes the configuration or stops
''' the controller.
''' </summary>
Public Class ReloadAndReconnectionTests
    <Fact>
    Public Sub AChangedTimeStampPublishesTheNewConfiguration()
        Using run As New PanelRun()
            run.WaitForPublishing()
            ' The program never writes this file, so its removal shows that the published data
            ' folder was cleared before republishing.
            Dim stale As String = run.PathOf("NandFlash/WebServer/data/stale.xml")
            File.WriteAllText(stale, "<content />")
            Dim configuration As String = run.PathOf("NandFlash/SmartHouse/ToolConfig.scc")
            ' A new TimeStamp makes the program reload. The renamed light shows that the new text
            ' was parsed and the old one was not kept.
            File.WriteAllText(configuration, File.ReadAllText(configuration).Replace("TimeStamp=2026-12-01", "TimeStamp=2026-12-02").Replace("Name=Hall light", "Name=Porch light"))
            run.WaitFor(Function() Not File.Exists(stale), "the published files to be deleted", 60)
            Dim light As String = run.PathOf("NandFlash/WebServer/data/light.xml")
            run.WaitFor(Function() File.Exists(light) AndAlso File.ReadAllText(light).Contains("Porch light"), "the new configuration")
            run.WaitForPublishing()
            Assert.Equal("Kitchen ceiling,Living room dimmer,Porch light", run.Field("data/light.xml", Nothing, "Name"))
            ' The reload closes the controller connection and opens a second one.
            Assert.Contains("CloseConnection", run.ControllerLog)
            Assert.Equal(2, run.Occurrences("Connection opened"))
        End Using
    End Sub

    <Fact>
    Public Sub AfterTheControllerComesBackRefreshesAndCommandsWorkAgain()
        Using run As New PanelRun()
            run.WaitForPublishing()
            ' With the controller killed, a refresh request must still be taken from Temp, or Drop
            ' would wait out its timeout.
            run.StopController()
            run.Refresh("light")
            run.StartController()
            run.WaitFor(Function() run.Occurrences("Connection opened") = 2, "the program to connect again")
            run.Refresh("light")
            Assert.Equal("ON", run.Field("data/light.xml", "1", "Status"))
            ' Commands reach the restarted controller over the new connection.
            Assert.Contains("SetFunctionInput 22.0 = True", run.Command("light.asp", "22", "ON"))
        End Using
    End Sub
End Class
