''' <summary>The rules of pilot-controlled lighting: MainPanel.Process_Freq and Process_LocalTime.</summary>
Public Class PclRuleTests
    Private ReadOnly form As MainPanel
    Private ReadOnly ap As New Airport

    ''' <summary>
    ''' Each test gets a fresh panel and a single airport, which Tune sets up and Process_Freq
    ''' evaluates.
    ''' </summary>
    Public Sub New()
        Reset()
        form = New MainPanel
        listAirports.Add(ap)
    End Sub

    ' The radios of the sample state file: COM 122.80 and 124.10, NAV 110.50 and 113.90, ADF 350.0
    ' and 275.0, transponder 7000.
    Private Sub Tune(sTrigger As String, sTune As String, nAutoOff As Integer)
        ap.PCL_Trigger = sTrigger
        ' PCL_Tune holds four decimals, as it does when read from the airport file, so "122.8"
        ' becomes "122.8000".
        ap.PCL_Tune = sTune & "000"
        ap.PCL_AutoOff = nAutoOff
        form.Process_Freq(New OtherData With {.Freq_COM1 = &H2280, .Freq_COM2 = &H2410, .Freq_NAV1 = 110.5, .Freq_NAV2 = 113.9,
                                              .Freq_ADF1 = &H350000, .Freq_ADF2 = &H275000, .Code_Trans = &H7000})
    End Sub

    ''' <summary>
    ''' PCL_On is -1 when off and takes the auto-off value, here 5, when triggered. COM triggers
    ''' also need the transmit flag of the radio that holds the tune, so 124.1, which is on COM2,
    ''' does not count while only COM1 transmits. NAV, ADF and transponder triggers match on tuning
    ''' alone, and NAV2 at 113.9 misses 110.5 even while both radios transmit.
    ''' </summary>
    <Theory>
    <InlineData("COMM Frequency", "122.8", False, False, -1)>
    <InlineData("COMM Frequency", "124.1", True, False, -1)>
    <InlineData("COMM Frequency", "124.1", False, True, 5)>
    <InlineData("NAV1 Frequency", "110.5", False, False, 5)>
    <InlineData("NAV2 Frequency", "110.5", True, True, -1)>
    <InlineData("ADF Frequency", "275.0", False, False, 5)>
    <InlineData("Transponder Code", "7000", False, False, 5)>
    Public Sub Trigger_NeedsTheTransmitFlagForComOnlyAndTuningForAll(sTrigger As String, sTune As String, bXmit1 As Boolean, bXmit2 As Boolean, nExpected As Integer)
        bXmit_COM1 = bXmit1
        bXmit_COM2 = bXmit2
        Tune(sTrigger, sTune, 5)
        Assert.Equal(nExpected, ap.PCL_On)
    End Sub

    <Fact>
    Public Sub AutoOff_CountsDownInMinutesAfterTheTriggerStopsWithoutRestarting()
        ' Triggering sets the count to 2, and after the 600 tick it reads 1 while the trigger is
        ' still on, so retuning does not restart it. Once the trigger stops, the next tick sends
        ' it to -1 and flags the airport's conditions as changed.
        Tune("NAV1 Frequency", "110.5", 2)
        Assert.Equal(2, ap.PCL_On)
        form.Process_LocalTime(600)
        Tune("NAV1 Frequency", "110.5", 2)
        Assert.Equal(1, ap.PCL_On)
        Tune("NAV1 Frequency", "111.0", 2)
        bConditionsChanged_AP = False
        form.Process_LocalTime(601)
        Assert.Equal(-1, ap.PCL_On)
        Assert.True(bConditionsChanged_AP)
    End Sub

    <Fact>
    Public Sub AutoOffZero_StaysOnUntilTheTriggerStops()
        ' An auto-off of 0 is not counted down: it stays 0 across a tick and goes to -1 as soon as
        ' tuning stops.
        Tune("NAV1 Frequency", "110.5", 0)
        form.Process_LocalTime(600)
        Assert.Equal(0, ap.PCL_On)
        Tune("NAV1 Frequency", "111.0", 0)
        Assert.Equal(-1, ap.PCL_On)
    End Sub

    <Fact>
    Public Sub NavTrigger_MatchesWhereDecimalsAreWrittenWithAComma()
        InCommaCulture(Sub() Tune("NAV1 Frequency", "110.5", 5))
        Assert.Equal(5, ap.PCL_On)
    End Sub
End Class
