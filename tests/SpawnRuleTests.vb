''' <summary>The rules of MainPanel's spawn pass and ground information.</summary>
Public Class SpawnRuleTests

    <Fact>
    Public Sub LowVisibilityByDay_LaunchesEveryLight()
        ' By day only the always-on light would launch, but a visibility of 200 makes all eight
        ' deploy.
        UseXml(SampleXml)
        Dim form = Open("Time of Day=1", "Ambient Visibility=200")
        Deploy(form, 8)
    End Sub

    <Fact>
    Public Sub InvalidGroundInfo_LeavesTheAirportElevationUnknownAndLaunchesNothing()
        UseXml(SampleXml)
        ' An empty ground altitude leaves ARPElev at -1000, and no light launches while the
        ' elevation is unknown.
        Dim form = Open("Ground Altitude=")
        Pass(form)
        Assert.True(Pump(Function() Logged("ground").Length > 0))
        Pass(form)
        Assert.Equal(-1000, listAirports.Single.ARPElev)
        Assert.Empty(listActive)
    End Sub

    ''' <summary>Deploys 220 lights at the sample airport, then moves the eye a degree north, out of range.</summary>
    Private Shared Function Deploy220AndLeave() As MainPanel
        ' The 220 identical obstruction lights, all at the airport's own position, are more than
        ' two passes' worth of 101 removals.
        Dim sLight = "<SimObject><Placement Lat=""51.5"" Lon=""-1.0"" Alt=""0"" AGL=""True"" /><Model Type=""Obstruction"" SimTitle=""Light"" /></SimObject>"
        UseXml($"<AFLT><Airport ident=""XSMP"" lat=""51.5"" lon=""-1.0"" alt=""100"">{String.Concat(Enumerable.Repeat(sLight, 220))}</Airport></AFLT>")
        Dim form = Open()
        Deploy(form, 220)
        MoveEye("52.5,-1.0")
        Return form
    End Function

    Private Shared Sub MoveEye(sLatLon As String)
        WriteState($"Active Eyepoint LLA={sLatLon},1200")
        ' Val reads only up to the comma, so "52.5,-1.0" gives 52.5; the wait ends once the
        ' eyepoint latitude, in radians, matches within 1e-6.
        Assert.True(Pump(Function() Math.Abs(nEyepoint_Lat - Val(sLatLon) * D2R) < 0.000001))
    End Sub

    <Fact>
    Public Sub LeavingRange_DropsTheAirportThenSweeps101LightsAPassOrAllAfterAPositionChange()
        Dim form = Deploy220AndLeave()
        ' The first pass out of range deactivates the airport but keeps all 220 lights; the second
        ' removes 101, which leaves 119.
        Pass(form)
        Assert.False(listAirports.Single.Active)
        Assert.Contains("No airports in range", form.lblProjects.Text)
        Assert.Equal(220, listActive.Count)
        Pass(form)
        Assert.Equal(119, listActive.Count)

        ' A change of position makes the next pass remove the remaining 119 at once, for 220
        ' removes in all.
        WriteState("Active Eyepoint LLA=52.6,-1.0,1200")
        Assert.True(Pump(Function() Math.Abs(nEyepoint_Lat - 52.6 * D2R) < 0.000001 AndAlso Logged("remove").Length = 101))
        Pass(form)
        Assert.Empty(listActive)
        Assert.True(Pump(Function() Logged("remove").Length = 220))
    End Sub

    <Fact>
    Public Sub PartialSweep_StartsAgainAtTheEndOfAListThatShrankSince()
        Dim form = Deploy220AndLeave()
        Pass(form)
        Pass(form)
        Assert.Equal(119, listActive.Count)
        form.btnDisconnect.PerformClick()
        Assert.True(Pump(Function() Logged("remove").Length = 220, form))
        Tick(form)

        ' Eight lights are redeployed, far fewer than the 119 that were left when the earlier
        ' sweep was cut short; two passes after leaving must still remove all of them.
        UseXml(SampleXml)
        MoveEye("51.5,-1.03")
        form.btnReconnect.PerformClick()
        Deploy(form, 8)
        MoveEye("52.5,-1.0")
        Pass(form)
        Pass(form)
        Assert.Empty(listActive)
    End Sub
End Class
