''' <summary>One test for each job of the program, through MainPanel and the simulator stand-in.</summary>
Public Class JobTests

    <Fact>
    Public Sub Start_TitlesConnectsAndLoadsTheXmlFolder()
        UseXml(SampleXml)
        Dim form = Open()
        ' Opening the panel both connects and reads the folder, since no separate load call comes
        ' before the list asserts below.
        Assert.Equal("AFLTSimObjects - Version 1.0.0.0", form.Text)
        Assert.NotNull(sc)
        Assert.False(form.btnReconnect.Enabled)
        Assert.True(form.btnDisconnect.Enabled)
        Assert.Equal("XSMP", listAirports.Single.Name)
        Assert.Equal(8, listSimObjects.Count)
    End Sub

    <Fact>
    Public Sub LoadingAirportFiles_ReadsTheAirportAndItsObjects()
        ' No panel is opened here, so GetSimObjects is the only step that fills the airport and
        ' object lists.
        Reset()
        UseXml(SampleXml)
        GetSimObjects()
        Dim ap = listAirports.Single
        ' Latitude and longitude are stored in radians; 328.083 ft equals 100 m at the 3.28083
        ' ft-per-metre factor used throughout these tests.
        Assert.Equal(51.5 * D2R, ap.Lat, 9)
        Assert.Equal(-1.0 * D2R, ap.Lon, 9)
        Assert.Equal(328.083, ap.Alt, 6)
        Assert.Equal({360, 1320, 15}, {ap.Opens, ap.Closes, ap.PCL_AutoOff})
        ' The PCL tune string carries four decimals, the same form the PCL rule tests build by
        ' appending "000" to a frequency.
        Assert.Equal("122.8000", ap.PCL_Tune)
        ' Types follow the order of the objects in the file, so index 4 below is the fifth object,
        ' which is of type 5.
        Assert.Equal({1, 1, 2, 4, 5, 6, 10, 9}, listSimObjects.Select(Function(so) so.Type))
        Dim papi = listSimObjects(4)
        Assert.Equal({"Light PAPI", "5"}, {papi.Title, papi.GSType})
        Assert.Equal(328, papi.Alt_F, 9)
        ' The high glide slope limit is stored as a tangent, not as an angle.
        Assert.Equal(Math.Tan(3.5 * D2R), papi.Tan_GS_Hi, 9)
    End Sub

    <Fact>
    Public Sub Deploying_LaunchesTheAirportsLightsAtNightAndRaisesThemToGroundHeight()
        UseXml(SampleXml)
        Dim form = Open()
        Deploy(form, 8)
        Assert.Contains("XSMP", form.lblProjects.Text)
        ' Under the default state all eight objects launch; the beacon's altitude is 328.083 + 15
        ' × 3.28083 = 328.083 + 49.212 = 377.295, which the prefix 377.29 matches.
        Assert.Equal(8, Logged("create").Length)
        ' AGL lights launch at the airport's elevation plus their height, before ground info.
        Assert.Contains(Logged("create"), Function(l) l.Contains("(Light Beacon) ") AndAlso l.Contains(" Alt=377.29"))
        ' The ground request goes out after the creations, and the beacon's altitude is then set
        ' again to the same 377.29 figure.
        Assert.Contains(Logged("ground"), Function(l) l.StartsWith("ground request 1000 "))
        ' The beacon stands 15 m above the ground at 328.083 ft.
        Assert.Contains(Logged("set"), Function(l) l.StartsWith($"set {Lit("Light Beacon").ID} (Light Beacon) Plane Altitude=377.29"))
    End Sub

    <Fact>
    Public Sub Removing_ByDayTakesAllButAlwaysOnLightsOneAtATime()
        UseXml(SampleXml)
        Dim form = Open()
        Deploy(form, 8)
        ' Switching to day should remove every light but the always-on red obstruction; Pump waits
        ' until the new time of day has been read before the pass runs.
        WriteState("Time of Day=1")
        Assert.True(Pump(Function() fTOD = 1))
        Pass(form)
        Assert.Equal("Light Red Obstruction", listSimObjects(listActive.Single.Index_SimObject).Title)
        ' One pass removes some of the seven lights but not all of them; pumping further lets the
        ' rest go one at a time.
        Assert.InRange(Logged("remove").Length, 1, 6)
        Assert.True(Pump(Function() Logged("remove").Length = 7))
    End Sub

    <Fact>
    Public Sub ControllingLights_SwitchesEachTypeOnTheApproach()
        UseXml(SampleXml)
        Dim form = Open()
        Deploy(form, 8)
        For i As Integer = 1 To 48
            Tick(form)
        Next
        Assert.Equal(1, Lit("Light Green Red").LastValue)
        Assert.Equal(255, Lit("Light Strobe White").LastValue)
        Assert.Equal(2, Lit("Light PAPI").LastValue)
        Assert.Equal(1, Lit("Light Red Obstruction").LastValue)
        Assert.All(listActive.Where(Function(a) listSimObjects(a.Index_SimObject).Type = 1), Sub(a) Assert.Equal(1, a.LastValue))
        ' Both values are sent to the blue omni light during the ticks, so it is set moving and
        ' later stopped.
        Assert.Contains(Logged("set"), Function(l) l.StartsWith($"set {Lit("Light Blue Omni").ID} (Light Blue Omni) Velocity Body Z=1"))
        Assert.Contains(Logged("set"), Function(l) l.StartsWith($"set {Lit("Light Blue Omni").ID} (Light Blue Omni) Velocity Body Z=0"))
    End Sub

    <Fact>
    Public Sub PilotControlledLighting_LaunchesPclLightsByDayWhenTheRadioTransmitsOnTheFrequency()
        UseXml(SampleXml)
        ' By day only the always-on light deploys; transmitting on COM1 while it is tuned to the
        ' airport's 122.8 frequency then triggers PCL.
        Dim form = Open("Time of Day=1")
        Deploy(form, 1)
        WriteState("Time of Day=1", "COM Transmit:1=1")
        ' PCL_On takes the airport's auto-off of 15 once it is triggered; after the next pass the
        ' two PCL lights join the always-on one, making three active.
        Assert.True(Pump(Function() listAirports.Single.PCL_On = 15))
        Pass(form)
        Assert.True(Pump(Function() listActive.Count = 3, form))
        Assert.Equal(2, listActive.Where(Function(a) listSimObjects(a.Index_SimObject).PCL).Count)
    End Sub

    <Fact>
    Public Sub Disconnect_RemovesEveryLightAndReconnectDeploysAgain()
        ' Replacing at="51. changes both the airport's lat and every placement's Lat, so the whole
        ' copy moves a degree north and only XSMP's eight lights are created.
        UseXml(SampleXml, SampleXml.Replace("XSMP", "XFAR").Replace("at=""51.", "at=""52."))
        Dim form = Open()
        Deploy(form, 8)
        form.btnDisconnect.PerformClick()
        ' Reconnect stays disabled while removal is pending, and it is enabled only after all
        ' eight removes and a tick.
        Assert.False(form.btnReconnect.Enabled)
        Assert.True(Pump(Function() Logged("remove").Length = 8))
        Tick(form)
        Assert.True(form.btnReconnect.Enabled)
        form.btnReconnect.PerformClick()
        ' Each relaunched light must get a positive ID; the four passes then check that the count
        ' stays at eight, so reconnecting neither doubles the lights nor loses them.
        Assert.True(Pump(Function() listActive.Count = 8 AndAlso listActive.All(Function(a) a.ID > 0), form))
        For i As Integer = 1 To 4
            Pass(form)
            Assert.True(Pump(Function() Standing(8), form))
        Next
        ' 16 creates and 8 removes means one full deploy, one full removal on disconnect and one
        ' redeploy, with nothing removed after reconnecting.
        Assert.Equal(16, Logged("create").Length)
        Assert.Equal(8, Logged("remove").Length)
        Assert.Equal("Projects Deployed:" & vbCrLf & "     XSMP", form.lblProjects.Text)
    End Sub

    <Fact>
    Public Sub SimEvents_SetTheRunningFlagAndQuitClosesTheConnection()
        UseXml(SampleXml)
        Dim form = Open()
        ' Sim=0 and Sim=1 toggle the shared running flag, and Quit disposes the form.
        WriteState("Sim=0")
        Assert.True(Pump(Function() Not MainPanel.bSimRunning))
        WriteState("Sim=1")
        Assert.True(Pump(Function() MainPanel.bSimRunning))
        WriteState("Quit=1")
        Assert.True(Pump(Function() form.IsDisposed))
        Assert.Null(sc)
    End Sub
End Class
