Imports LockheedMartin.Prepar3D.SimConnect

''' <summary>The rules of Control.ControlLights, for a light at 0,0 and an eye 0.001 rad west of it.</summary>
Public Class ControlRuleTests

    Public Sub New()
        Connect()
        Eye(1000)
        fTOD = 3
    End Sub

    ''' <summary>
    ''' At latitude 0 the cosine is 1. The default 0.001 rad of longitude puts the eye about 20890
    ''' ft from the light, the distance used in the slope cases below.
    ''' </summary>
    Private Shared Sub Eye(nAlt_F As Double, Optional nLon As Double = -0.001)
        nEyepoint_Lat = 0
        nEyepoint_Lon = nLon
        nCos_Eyepoint_Lat = 1
        nEyepoint_Alt_F = nAlt_F
    End Sub

    Private Shared Function Light(nType As Integer, Optional setup As Action(Of SimObject) = Nothing) As Active
        Dim so As New SimObject With {.Type = nType, .Active = True, .Title = "Light"}
        setup?.Invoke(so)
        listSimObjects.Add(so)
        Dim row As New Active With {.Index_SimObject = listSimObjects.Count - 1, .ID = CUInt(listSimObjects.Count)}
        listActive.Add(row)
        Return row
    End Function

    ''' <summary>The state sent at each tick count given.</summary>
    Private Shared Function States(row As Active, nMod As Integer, ParamArray ticks As Integer()) As Long()
        Return ticks.Select(Function(t)
                                nTicks_20ms = t
                                Control.ControlLights(nMod)
                                Return row.LastValue
                            End Function).ToArray
    End Function

    <Fact>
    Public Sub Threshold_ShowsItsFaceOnlyWithinTheHorizontalAndVerticalSpreadAtStep16()
        Dim row = Light(2, Sub(so)
                               so.Facing = -Math.PI / 2
                               so.Spread_H = Math.PI / 2
                               so.Spread_V = Math.Tan(10 * D2R)
                           End Sub)
        Control.ControlLights(15)
        Assert.Equal(0, row.LastValue)
        Control.ControlLights(16)
        Assert.Equal(1, row.LastValue)
        ' 5000 ft over 20890 ft is a tangent of about 0.239 (13.5 degrees), above the tangent of
        ' 10 degrees, about 0.176.
        Eye(5000)
        Control.ControlLights(16)
        Assert.Equal(2, row.LastValue)
        Eye(1000, 0.001)
        ' Zeroed so that the 2 below has to be sent again rather than left over from the call
        ' before.
        row.LastValue = 0
        Control.ControlLights(16)
        Assert.Equal(2, row.LastValue)
    End Sub

    <Fact>
    Public Sub SequenceApproach_LightsWhenSeenAtStep40()
        Dim row = Light(3, Sub(so)
                               so.Facing = -Math.PI / 2
                               so.Spread_H = Math.PI / 2
                           End Sub)
        Control.ControlLights(40)
        Assert.Equal(255, row.LastValue)
        Eye(1000, 0.001)
        Control.ControlLights(39)
        Assert.Equal(255, row.LastValue)
        Control.ControlLights(40)
        Assert.Equal(0, row.LastValue)
    End Sub

    ' 20890 ft from the light, 1095 ft above it is on a 3 degree slope. The light stands on the
    ' ground, which is 500 ft high in the last case.
    <Theory>
    <InlineData(2000, 0, 1)>
    <InlineData(1095, 0, 2)>
    <InlineData(500, 0, 4)>
    <InlineData(5000, 0, 0)>
    <InlineData(1595, 500, 2)>
    Public Sub Papi_ShowsAboveOnAndBelowTheSlopeAndNothingAboveItsSpread(nAlt_F As Double, nGround_F As Double, nExpected As Long)
        Dim row = Light(5, Sub(so)
                               so.GSType = "5"
                               so.AGL = True
                               so.GroundElev = nGround_F
                               so.Tan_GS_Hi = Math.Tan(3.5 * D2R)
                               so.Tan_GS_Lo = Math.Tan(2.5 * D2R)
                               so.Spread_V = Math.Tan(10 * D2R)
                           End Sub)
        ' Starting at 7 means the case expecting 0 proves that a 0 was written.
        row.LastValue = 7
        Eye(nAlt_F)
        Control.ControlLights(2)
        Assert.Equal(nExpected, row.LastValue)
    End Sub

    <Fact>
    Public Sub Vasi_ShowsEitherColourNearTheSlopeAndFlashesBeyondItsLimits()
        Dim row = Light(5, Sub(so)
                               so.GSType = "4"
                               so.Tan_GS = Math.Tan(3 * D2R)
                               so.Tan_GS_Hi = Math.Tan(3.5 * D2R)
                               so.Tan_GS_Lo = Math.Tan(2.5 * D2R)
                           End Sub)
        ' 1186 ft is about 3.25 degrees, between 3 and 3.5. The later heights are 1003 ft (about
        ' 2.75), 2000 ft (about 5.5) and 500 ft (about 1.4).
        Eye(1186)
        Control.ControlLights(2)
        Assert.Equal(0, row.LastValue)
        Assert.Equal({1L}, States(row, 6, 0))
        Eye(1003)
        Assert.Equal({2L}, States(row, 6, 0))
        Eye(2000)
        Assert.Equal({1L, 0L, 1L}, States(row, 6, 0, 0, 0))
        Eye(500)
        Assert.Equal({2L, 0L}, States(row, 6, 0, 0))
    End Sub

    <Fact>
    Public Sub TaxiwayChase_LightsEachSequenceNumberInAThreeTickWindowThatWraps()
        Dim row = Light(6, Sub(so) so.SeqNum = 1)
        ' SeqNum 1 is lit at ticks 23, 0 and 1, but not at 22 or 2.
        Assert.Equal({0L, 1L, 1L, 1L, 0L}, States(row, 1, 22, 23, 0, 1, 2))
    End Sub

    <Fact>
    Public Sub BeaconStrobe_FlashesWithinItsWindowPastTheSequenceEndSteadyWithoutDurationAndByDayInTheChase()
        ' Duration_Seq 1000 ms from 900 for 200 ms: lit from 901 to 999 and from 0 to 99.
        Dim row = Light(10, Sub(so)
                                so.Duration_Seq = 1000
                                so.Duration_Flash = 200
                                so.Random = 900
                            End Sub)
        ' At 20 ms a tick, tick 46 is 920 ms and tick 3 is 60 ms, both lit. Tick 5 is 100 ms and
        ' tick 25 is 500 ms, both dark.
        Assert.Equal({0L, 1L, 1L, 0L, 0L}, States(row, 1, 45, 46, 3, 5, 25))
        Dim steady = Light(10)
        Control.ControlLights(1)
        Assert.Equal(1, steady.LastValue)
        fTOD = 1
        Dim strobe = Light(10, Sub(so) so.Beacon_Strobe_Freq = 1)
        Assert.Equal({2L, 0L, 2L}, States(strobe, 1, 0, 5, 23))
    End Sub

    <Fact>
    Public Sub OnlyChangedStatesAreSent()
        sc.AddToDataDefinition(Struct_ID.Flags, "Velocity Body Z", "number", SIMCONNECT_DATATYPE.INT64, 0.0F, 0)
        sc.AICreateSimulatedObject("Light", New SIMCONNECT_DATA_INITPOSITION, Request_ID.SO)
        Dim row = Light(9)
        Control.ControlLights(0)
        Control.ControlLights(1)
        listSimObjects(row.Index_SimObject).Active = False
        Control.ControlLights(2)
        ' Of the three calls only two are logged: 1, then 0 once the light is made inactive. The
        ' call that left the state unchanged sent nothing.
        Assert.Equal({"set 1 (Light) Velocity Body Z=1", "set 1 (Light) Velocity Body Z=0"}, Logged("set"))
    End Sub
End Class
