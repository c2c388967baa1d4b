''' <summary>
''' One light from an airport file. Angles are in radians, heights in feet; Spread_V and the Tan_GS
''' values are tangents. -1000 means not known yet.
''' </summary>
Friend Class SimObject
    Friend Name As String = ""
    Friend Title As String = ""
    Friend Type As Integer
    Friend Index_AP As Integer
    Friend ID As UInteger
    Friend Active As Boolean

    Friend Lat As Double
    Friend Lon As Double
    Friend Hdg As Double
    Friend Alt_F As Double
    Friend AGL As Boolean
    Friend Elev As Double
    Friend GroundElev As Double = -1000

    Friend Facing As Double
    Friend Spread_H As Double
    Friend Spread_V As Double
    Friend AlwaysOn As Boolean
    Friend PCL As Boolean

    Friend Duration_Seq As Integer
    Friend Duration_Flash As Integer
    Friend Flashes As Integer
    Friend SeqNum As Integer
    Friend Seed As Integer
    Friend Random As Integer
    Friend Beacon_Strobe_Freq As Integer

    Friend GlideSlope As Double
    Friend GSType As String = ""
    Friend Tan_GS As Double
    Friend Tan_GS_Hi As Double
    Friend Tan_GS_Lo As Double
End Class
