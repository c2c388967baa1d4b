''' <summary>The rules of XML.GetSimObjects.</summary>
Public Class XmlRuleTests

    ''' <summary>
    ''' Wraps the objects in an Airport element under an AFLT root, the layout the loader reads.
    ''' </summary>
    Private Shared Function Airport(sAttributes As String, sObjects As String) As String
        Return $"<AFLT><Airport {sAttributes}>{sObjects}</Airport></AFLT>"
    End Function

    Private Shared Function Obj(sPlacement As String, sModel As String, Optional sChildren As String = "") As String
        Return $"<SimObject><Placement {sPlacement} /><Model {sModel}>{sChildren}</Model></SimObject>"
    End Function

    ''' <summary>
    ''' Reset comes first so that each test sees only the files it passes in.
    ''' </summary>
    Private Shared Function Load(ParamArray files As String()) As List(Of SimObject)
        Reset()
        UseXml(files)
        GetSimObjects()
        Return listSimObjects
    End Function

    <Fact>
    Public Sub Placement_ReadsPositionsHeightsInMetresOrFeetAndHeading()
        ' The three placements cover degrees and minutes with hemisphere letters and an M suffix,
        ' a lowercase type with an F suffix, and a bare number.
        Dim objs = Load(Airport("ident=""A"" alt=""10""",
                                Obj("Lat=""N51 30"" Lon=""W1 30"" Alt=""30M"" AGL=""True"" Hdg=""90""", "Type=""Runway"" SimTitle=""L""") &
                                Obj("Lat=""1"" Lon=""2"" Alt=""100F"" AGL=""1""", "Type=""runway"" SimTitle=""L""") &
                                Obj("Lat=""1"" Lon=""2"" Alt=""12""", "Type=""Runway"" SimTitle=""L""")))
        ' N51 30 is 51 + 30/60 = 51.5°, and W turns 1 30 into -1.5°; both are stored in radians.
        Assert.Equal(51.5 * D2R, objs(0).Lat, 9)
        Assert.Equal(-1.5 * D2R, objs(0).Lon, 9)
        ' Metres convert at 3.28083, so 30M becomes 98.4249 ft, while 100F stays 100.
        Assert.Equal(30 * 3.28083, objs(0).Alt_F, 9)
        Assert.True(objs(0).AGL)
        Assert.Equal(Math.PI / 2, objs(0).Hdg, 9)
        Assert.Equal(100, objs(1).Alt_F, 9)
        ' AGL="1" reads as false, unlike "True".
        Assert.False(objs(1).AGL)
        ' An Alt with no suffix is taken as metres, so 12 becomes 39.37 ft.
        Assert.Equal(12 * 3.28083, objs(2).Alt_F, 9)
        ' An airport with no position takes the first placement's.
        Assert.Equal({objs(0).Lat, objs(0).Lon}, {listAirports(0).Lat, listAirports(0).Lon})
        ' The airport's alt of 10 is also read as metres, giving 32.8083 ft.
        Assert.Equal(32.8083, listAirports(0).Alt, 9)
    End Sub

    <Fact>
    Public Sub ConditionalVisibility_TakesHeadingAndSpreadsAsAngles()
        Dim objs = Load(Airport("ident=""A"" lat=""1"" lon=""1""",
                                Obj("Lat=""1"" Lon=""1""", "Type=""Threshold"" SimTitle=""L""", "<ConditionalVisibility Heading=""270"" Spread_H=""180"" Spread_V=""10"" AlwaysOn=""1"" PCL=""True"" />") &
                                Obj("Lat=""1"" Lon=""1""", "Type=""Threshold"" SimTitle=""L""", "<ConditionalVisibility Heading=""90"" Spread_V=""90"" />")))
        ' A heading of 270° comes back as -π/2, not 3π/2, while 90° stays π/2.
        Assert.Equal(-Math.PI / 2, objs(0).Facing, 9)
        Assert.Equal(Math.PI, objs(0).Spread_H, 9)
        ' The vertical spread is stored as a tangent, while the horizontal spread stays an angle.
        Assert.Equal(Math.Tan(10 * D2R), objs(0).Spread_V, 9)
        ' AlwaysOn accepts "1" and PCL accepts "True"; the second object, which lacks both
        ' attributes, has both false.
        Assert.True(objs(0).AlwaysOn AndAlso objs(0).PCL)
        Assert.Equal(Math.PI / 2, objs(1).Facing, 9)
        ' At 90° the tangent has no finite value, so Double.MaxValue is stored instead.
        Assert.Equal(Double.MaxValue, objs(1).Spread_V)
        Assert.False(objs(1).AlwaysOn OrElse objs(1).PCL)
    End Sub

    <Fact>
    Public Sub FlashAndPapiVasi_SetTheSequenceAndTheSlopeLimitsOfTheTwoGlideSlopeTypes()
        Dim objs = Load(Airport("ident=""A"" lat=""1"" lon=""1""",
                                Obj("Lat=""1"" Lon=""1""", "Type=""Beacon_Strobe"" SimTitle=""L""", "<Flash Duration_Seq=""1000"" Duration_Flash=""200"" Flashes=""2"" SeqNum=""3"" Seed=""4"" Beacon_Strobes=""5"" />") &
                                Obj("Lat=""1"" Lon=""1""", "Type=""Ground_Approach"" SimTitle=""L""", "<PAPI_VASI Type=""4"" Slope=""3"" />") &
                                Obj("Lat=""1"" Lon=""1""", "Type=""Ground_Approach"" SimTitle=""L""", "<PAPI_VASI Slope=""3"" Type=""3"" />")))
        Dim b = objs(0)
        ' Beacon_Strobes is read into Beacon_Strobe_Freq; Random is only checked to lie between 0
        ' and 999.
        Assert.Equal({1000, 200, 2, 3, 4, 5}, {b.Duration_Seq, b.Duration_Flash, b.Flashes, b.SeqNum, b.Seed, b.Beacon_Strobe_Freq})
        Assert.InRange(b.Random, 0, 999)
        ' Type 4 sets limits half a degree either side of the 3° slope, at 3.5° and 2.5°; type 3
        ' sets only the slope and leaves both limits at 0, whatever order the attributes come in.
        Assert.Equal(Math.Tan(3 * D2R), objs(1).Tan_GS, 9)
        Assert.Equal(Math.Tan(3.5 * D2R), objs(1).Tan_GS_Hi, 9)
        Assert.Equal(Math.Tan(2.5 * D2R), objs(1).Tan_GS_Lo, 9)
        Assert.Equal(Math.Tan(3 * D2R), objs(2).Tan_GS, 9)
        Assert.Equal({0.0, 0.0}, {objs(2).Tan_GS_Hi, objs(2).Tan_GS_Lo})
    End Sub

    <Fact>
    Public Sub Files_MatchAnAirportByIdentAndDropObjectsWithoutTitleOrOfTypeNone()
        ' Four files: airport A, a file with another root whose object is skipped, airport B, and
        ' a second A whose objects merge into the first A.
        Dim objs = Load(Airport("ident=""A"" lat=""1"" lon=""1""", Obj("Lat=""1"" Lon=""1""", "Type=""Runway"" SimTitle=""First""")),
                        "<Other>" & Obj("Lat=""1"" Lon=""1""", "Type=""Runway"" SimTitle=""Ignored""") & "</Other>",
                        Airport("ident=""B"" lat=""2"" lon=""2""", Obj("Lat=""2"" Lon=""2""", "Type=""Runway"" SimTitle=""Other""")),
                        Airport("ident=""A""", Obj("Lat=""1"" Lon=""1""", "Type=""Obstruction"" SimTitle=""Second""") &
                                                Obj("Lat=""1"" Lon=""1""", "Type=""Obstruction""") &
                                                Obj("Lat=""1"" Lon=""1""", "Type=""None"" SimTitle=""Static""")))
        ' The folder's files come in no set order.
        Assert.Equal({"A", "B"}, listAirports.Select(Function(ap) ap.Name).OrderBy(Function(n) n))
        ' Second is kept, while the object with no SimTitle and the one of Type None are dropped.
        Assert.Equal({"First", "Other", "Second"}, objs.Select(Function(so) so.Title).OrderBy(Function(n) n))
        Dim iA = listAirports.FindIndex(Function(ap) ap.Name = "A")
        ' Index_AP ties the objects from both A files to the one merged A airport.
        Assert.Equal({"First", "Second"}, objs.Where(Function(so) so.Index_AP = iA).Select(Function(so) so.Title).OrderBy(Function(n) n))
        Assert.Equal(1 * D2R, listAirports(iA).Lat, 9)
    End Sub

    <Fact>
    Public Sub Files_MayOpenWithADeclarationHoldCommentsAndTakeDecimalPointsInAnyCulture()
        Dim objs As List(Of SimObject) = Nothing
        ' Under a comma-decimal culture, "1.5F" and "2.5" must still parse with the point as the
        ' decimal separator, and the declaration and both comments are passed over.
        InCommaCulture(Sub() objs = Load("<?xml version=""1.0""?><!-- A -->" &
                                         Airport("ident=""A"" lat=""1"" lon=""1""", "<!-- B --><OperatingHours Opens=""360"" />" &
                                                 Obj("Lat=""1"" Lon=""1"" Alt=""1.5F""", "Type=""Ground_Approach"" SimTitle=""L""", "<PAPI_VASI Slope=""2.5"" />"))))
        Assert.Equal(360, listAirports.Single.Opens)
        Assert.Equal(1.5, objs(0).Alt_F, 9)
        ' A PAPI_VASI with no Type still sets the slope tangent.
        Assert.Equal(Math.Tan(2.5 * D2R), objs(0).Tan_GS, 9)
    End Sub
End Class
