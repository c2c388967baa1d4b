Imports LockheedMartin.Prepar3D.SimConnect

''' <summary>
''' State shared by MainPanel, Control and XML: the connection, the airport and object lists and
''' the simulator's latest values.
''' </summary>
Friend Module Common
    Friend ReadOnly APP_NAME As String = New ApplicationServices.AssemblyInfo(GetType(Common).Assembly).Title
    Friend ReadOnly APP_VERSION As String = New ApplicationServices.AssemblyInfo(GetType(Common).Assembly).Version.ToString

    Friend Const D2R As Double = Math.PI / 180
    Friend Const R2D As Double = 180 / Math.PI

    ' The XML Model Type names. The index is the object's Type, as Control.ControlLights reads it;
    ' objects of Type 0 are dropped when the files are loaded.
    Friend ReadOnly aModelType As String() = {"None", "Runway", "Threshold", "Approach_Sequence", "Approach_Rabbit", "Ground_Approach",
                                              "Taxiway_Edge", "Taxiway_Centreline", "Plane_Spin", "Obstruction", "Beacon_Strobe"}

    ' PAPI_VASI Type values: 4 is a VASI, 5 a PAPI.
    Friend Enum enumGSType
        T4HIGH_T2LOW = 4
        T4LOW_T2HIGH = 5
    End Enum

    Friend sc As SimConnect = Nothing
    Friend listAirports As New List(Of Airport)
    Friend listSimObjects As New List(Of SimObject)
    Friend listActive As New List(Of Active)

    Friend nTicks_20ms As Integer = 0
    Friend bStarted As Boolean = False
    Friend bConditionsChanged_AP As Boolean = False

    Friend fTOD As Integer
    Friend nVisibility_M As Integer
    Friend nLocalTime As Integer
    Friend nTimeNow As Integer

    ' Eyepoint latitude and longitude are in radians, altitude in feet.
    Friend nEyepoint_Lat As Double
    Friend nEyepoint_Lon As Double
    Friend nEyepoint_Alt_F As Double
    Friend nCos_Eyepoint_Lat As Double

    Friend bXmit_COM1 As Boolean
    Friend bXmit_COM2 As Boolean
    Friend sFreq_COM1 As String = ""
    Friend sFreq_COM2 As String = ""
    Friend sFreq_NAV1 As String = ""
    Friend sFreq_NAV2 As String = ""
    Friend sFreq_ADF1 As String = ""
    Friend sFreq_ADF2 As String = ""
    Friend sCode_TRANS As String = ""

    Friend Enum Struct_ID
        UserAC
        Other
        LocalTime
        Flags
        SO_Alt
    End Enum

    ' Ground-info replies for airports (AP plus the airport index) must stay below SO, where the
    ' objects' requests (SO plus the object index) begin.
    Friend Enum Request_ID
        UserAC
        Other
        LocalTime
        RemoveSO
        AP = 1000
        SO = 1000000
    End Enum

    Friend Enum Event_ID
        Pause
        Sim
        SimStart
        PositionChanged
        SimobjectRemoved
        Freeze_LatLon
        Freeze_Alt
        Refresh_Scenery
        Reset
    End Enum

    Friend Enum Group_ID
        GROUP_1
    End Enum

    ' The structures below take the datums of initDataRequest, field by field in that order.
    Friend Structure UserAC
        Dim EyePoint As SIMCONNECT_DATA_LATLONALT
        Dim Xmit_COM1 As Boolean
        Dim Xmit_COM2 As Boolean
    End Structure

    Friend Structure OtherData
        Dim Visibility_M As Double
        Dim ToD As Integer
        Dim Freq_COM1 As Integer
        Dim Freq_COM2 As Integer
        Dim Freq_NAV1 As Double
        Dim Freq_NAV2 As Double
        Dim Freq_ADF1 As Long
        Dim Freq_ADF2 As Long
        Dim Code_Trans As Integer
    End Structure

    Friend Structure LocalTime
        Dim Time As Integer
    End Structure

    Friend Structure Flags
        Dim State As Long
    End Structure

    Friend Structure SO_Alt
        Dim Altitude As Double
    End Structure

    ''' <summary>Shows an error made of the non-empty parts, when bShow is set.</summary>
    Friend Sub ExMessage(sTitle As String, sMsg As String, sDetail As String, bShow As Boolean)
        If bShow Then MsgBox(String.Join(vbCrLf, {sTitle, sMsg, sDetail}.Where(Function(s) s <> "")))
    End Sub
End Module
