''' <summary>
''' One airport from the files. Lat and Lon are in radians, Alt and ARPElev in feet (-1000: not
''' known yet), DistAway a squared angle. PCL_On is the minutes of pilot-controlled lighting left,
''' 0 on with no timeout, -1 off.
''' </summary>
Friend Class Airport
    Friend Name As String = ""
    Friend Lat As Double
    Friend Lon As Double
    Friend Alt As Double = -1000
    Friend ARPElev As Double = -1000
    Friend PosnKnown As Boolean
    Friend Active As Boolean
    Friend DistAway As Double
    Friend DistAway_Prev As Double
    Friend SimObjects_Start As Integer
    Friend SimObjects_End As Integer

    Friend Opens As Integer
    Friend Closes As Integer
    Friend Open As Boolean

    Friend PCL_Trigger As String = ""
    Friend PCL_Tune As String = ""
    Friend PCL_AutoOff As Integer
    Friend PCL_On As Integer = -1
End Class
