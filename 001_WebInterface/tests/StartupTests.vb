''' <summary>The program started on the shipped sample, its publishing ended.</summary>
Public Class SamplePanel
    Inherits PanelRun

    ''' <summary>
    ''' The base constructor copies the panel tree and starts both processes. Waiting for publishing
    ''' here means every test sees the finished output.
    ''' </summary>
    Public Sub New()
        WaitForPublishing()
    End Sub
End Class

''' <summary>
''' Binds the name "Sample panel" to one shared SamplePanel, so RefreshTests and StartupTests use a
''' single run, separate from the one CommandTests gets.
''' </summary>
<CollectionDefinition("Sample panel")>
Public Class SamplePanelCollection
    Implements ICollectionFixture(Of SamplePanel)
End Class

<Collection("Sample panel")>
Public Class StartupTests
    Private ReadOnly Run As SamplePanel

    Public Sub New(run As SamplePanel)
        Me.Run = run
    End Sub

    <Fact>
    Public Sub StartUpPublishesTheSampleConfiguration()
        ' time.xml is left out because it appears only after a datetime refresh. Order By compares
        ' by culture, so LightPir sorts next to light.
        Dim published = From file In Directory.GetFiles(Run.PathOf("NandFlash/WebServer/data"), "*.xml") Select name = Path.GetFileNameWithoutExtension(file) Where name <> "time" Order By name
        Assert.Equal("allarm,carheating,humidity,light,LightPir,rollerblind,roomList,sequence,temperature,temperaturereg,timers,Windspeed", String.Join(",", published))
        Assert.Equal("Hall light,Kitchen ceiling,Living room dimmer", Run.Field("data/light.xml", Nothing, "Name"))
        Assert.Equal("yes", Run.Field("data/light.xml", "2", "IsDimmer"))
        Assert.Equal("Bathroom,Bedroom,Cellar,Garage,Garden,Hall,Kitchen,Living room", Run.Field("data/roomList.xml", Nothing, "Name"))
        ' Rooms are sorted by name (Bathroom, Bedroom, Cellar, Garage, Garden, Hall, Kitchen), so
        ' index 6 is Kitchen.
        Dim kitchen As String = Run.Fields("data/roomList.xml", Nothing, "fxid")(6)
        ' The kitchen sensor's permid equals the room's fxid, which links the two files.
        Assert.Equal(kitchen, Run.Field("data/temperature.xml", "6", "permid"))
        Assert.Equal("22,18,indoor", Run.Row("temperature", "6", "onvalue", "offvalue", "type"))
        Assert.Equal("outdoor", Run.Field("data/temperature.xml", "15", "type"))
        Assert.Equal("21.5,25", Run.Row("temperaturereg", "7", "SetPointHeat", "SetPointCool"))
        Assert.Equal("House alarm,Kitchen smoke,Bathroom water", Run.Field("data/allarm.xml", Nothing, "name"))
        Assert.Equal("admin/panel", Run.Field("config/mainuser.xml", Nothing, "username") + "/" + Run.Field("config/mainuser.xml", Nothing, "password"))
        ' With the sample's language, lang.xml is a copy of the English file.
        Assert.Equal(File.ReadAllText(Run.PathOf("NandFlash/WebServer/config/lang_eng.xml")), File.ReadAllText(Run.PathOf("NandFlash/WebServer/config/lang.xml")))
        Assert.Contains("style1", File.ReadAllText(Run.PathOf("NandFlash/WebServer/script/globalstyle.css")))
    End Sub
End Class

''' <summary>Rules of the parsing, shown by one configuration of odd cases.</summary>
Public Class RulesPanel
    Inherits PanelRun

    ''' <summary>
    ''' Each line exercises one rule: function 7 is missing from ActiveFunctions, and the language
    ''' and style are unknown. The user and password hold XML special characters, and the FxId
    ''' blocks give regulator ranges, one of them reversed. The trailing empty entry ends the text
    ''' with a newline.
    ''' </summary>
    Public Sub New()
        MyBase.New(String.Join(vbLf,
            "TimeStamp=1",
            "User=a<b&""c'",
            "Password=p>q",
            "ActiveFunctions=1,2,3,4,5,6,61",
            "Language=xx",
            "WebStyle=style42",
            "FUid=1\Type=Fx_Light\Name=(Fx) Zeta\Building=B\Floor=F\Room=R",
            "FUid=2\Type=Fx_Light\Name=(fx)Alpha\Building=B\Floor=F",
            "FUid=3\Type=Fx_Light\Name=Mid\Building=B\Room=R2",
            "FUid=4\Type=Fx_Light\Name=Beta\Building=B",
            "FUid=5\Type=Fx_Light\Name=Gamma\Building=B\Floor=F\Room=R",
            "FUid=7\Type=Fx_Light\Name=Inactive\Building=B",
            "FUid=6\Type=Fx_TempReg\Name=Regulator\Building=B",
            "FUid=61\Type=Fx_TempReg\Name=Frost guard\Building=B",
            "FxId=61", "WebType=4", "Heat_TR=-30,60", "Heat_SP=50", "Cool_TR=60,-30", "Cool_SP=300",
            "FxId=6", "WebType=1", "Heat_TR=12,28", "Heat_SP=200", "Cool_TR=32,22", "Cool_SP=260", ""))
        ' Publishing must finish before any test reads the files.
        WaitForPublishing()
    End Sub
End Class

Public Class ParsingRuleTests
    Implements IClassFixture(Of RulesPanel)
    Private ReadOnly Run As RulesPanel

    Public Sub New(run As RulesPanel)
        Me.Run = run
    End Sub

    <Fact>
    Public Sub OnlyActiveFunctionsArePublishedSortedByNameWithoutTheFxPrefix()
        ' Light 7 is not active and is left out. The "(Fx) " and "(fx)" prefixes are dropped,
        ' whatever their case or spacing, before sorting.
        Assert.Equal("Alpha,Beta,Gamma,Mid,Zeta", Run.Field("data/light.xml", Nothing, "Name"))
    End Sub

    <Fact>
    Public Sub TheRoomIsTheLastOfBuildingFloorAndRoom()
        ' Light 1 has room R; light 2 has only floor F; light 3 has room R2 and no floor; light 4
        ' has only building B.
        Assert.Equal("R,F,R2,B", String.Join(",", From id In {"1", "2", "3", "4"} Select Run.Field("data/light.xml", id, "Room")))
    End Sub

    <Fact>
    Public Sub ARegulatorPublishesItsHeatAndCoolRanges()
        ' Cool_TR=32,22 gives the high value first, yet it still publishes as min 22 and max 32.
        Assert.Equal("12,28,22,32", Run.Row("temperaturereg", "6", "SetPointHeatMinRange", "SetPointHeatMaxRange", "SetPointCoolMinRange", "SetPointCoolMaxRange"))
    End Sub

    <Fact>
    Public Sub ARegulatorWithoutAReadingShowsADashAndTheRestIsStillRead()
        Run.Refresh("tempreg")
        ' Regulator 61 has no reading and shows a dash, yet regulator 6 in the same refresh still
        ' gets its value.
        Assert.Equal("-,21.0", Run.Row("temperaturereg", "61", "value") + "," + Run.Row("temperaturereg", "6", "value"))
    End Sub

    <Fact>
    Public Sub UnknownLanguageAndSkinFallBackToEnglishAndStyle0AndUserTextIsEscaped()
        Assert.Equal(File.ReadAllText(Run.PathOf("NandFlash/WebServer/config/lang_eng.xml")), File.ReadAllText(Run.PathOf("NandFlash/WebServer/config/lang.xml")))
        Assert.Contains("style0", File.ReadAllText(Run.PathOf("NandFlash/WebServer/script/globalstyle.css")))
        ' The special characters are escaped when written, so reading the XML back gives the raw
        ' text.
        Assert.Equal("a<b&""c'/p>q", Run.Field("config/mainuser.xml", Nothing, "username") + "/" + Run.Field("config/mainuser.xml", Nothing, "password"))
    End Sub

End Class

Public Class NoUserTests
    <Fact>
    Public Sub WithoutAUserLineTheUserIsAdminAdmin()
        ' This configuration has no User or Password line and only one light.
        Using bare As New PanelRun("TimeStamp=1" + vbLf + "FUid=1\Type=Fx_Light\Name=Lamp" + vbLf)
            bare.WaitFor(Function() File.Exists(bare.PathOf("NandFlash/WebServer/config/mainuser.xml")), "mainuser.xml")
            ' Only mainuser.xml is awaited, and the pause gives the program time to finish writing
            ' it before it is loaded.
            Thread.Sleep(500)
            Assert.Equal("admin/admin", bare.Field("config/mainuser.xml", Nothing, "username") + "/" + bare.Field("config/mainuser.xml", Nothing, "password"))
        End Using
    End Sub
End Class
