' Runs a Windows Forms panel that connects to Prepar3D through SimConnect and spawns or removes
' simulated objects around airports as the user's eyepoint moves. OpenConnection registers data
' definitions, events and handlers, and SimConnect then posts its messages to this window, where
' DefWndProc passes them to the handlers. When the connection opens, periodic data requests start
' along with a 20 ms UI-thread timer. Data callbacks update the eyepoint, local time, visibility,
' time of day and radio frequencies, and they raise flags. Every 48 ticks SpawnSimObjects looks at
' one airport and fills three queues (creations, ground-elevation requests, removals). Every tick
' and several SimConnect replies then each take one item from those queues.
Option Explicit On

Imports LockheedMartin.Prepar3D.SimConnect
Imports System.Timers

Public Class MainPanel
    Public Sub New()
        InitializeComponent()
        ' sc starts as Nothing, and the rest of the panel uses Nothing to mean there is no
        ' connection. It only becomes a live object when OpenConnection succeeds.
        sc = Nothing
    End Sub

    ''' <summary>
    ''' Created once in sc_OnRecvOpen and kept after that, so a later reopen does not add a second
    ''' Elapsed handler.
    ''' </summary>
    Dim tmr20ms As System.Timers.Timer = Nothing

#Region "Variables: Status Dialog"
    ''' <summary>
    ''' Set while the user has asked to disconnect. It stops spawning and light control, and lets
    ''' the timer re-enable Reconnect once the removal queue is empty.
    ''' </summary>
    Dim bDisconnect As Boolean = False

    Dim sProjects As String = "Projects Deployed:"
    Dim sDisplayed As String = "No. Simobjects Being Processed: "
    Dim sSpawning As String = "Spawning: "
    Dim sRemoving As String = "Being Removed: "
    Dim sGroundInfo As String = "Awaiting Ground Info: "

    ''' <summary>
    ''' Names of airports whose objects are currently deployed, listed under lblProjects on each
    ''' spawn pass.
    ''' </summary>
    Dim listAirports_Active As New List(Of String)
#End Region

#Region "Variables: General"
    ''' <summary>
    ''' Custom window message ID given to the SimConnect constructor and matched in DefWndProc to
    ''' pump SimConnect messages.
    ''' </summary>
    Friend Const WM_USER_SIMCONNECT As Integer = &H402
    Friend Shared bSimRunning As Boolean

    ''' <summary>
    ''' Set by the PositionChanged system event. The next spawn pass then sweeps all of listActive
    ''' instead of a slice, and clears the flag.
    ''' </summary>
    Dim bPosnChanged As Boolean = False
    Dim bLaunching As Boolean = False
    Dim bRemoving As Boolean = False
    Dim stOtherData As OtherData
    Private Shared nARPElev As Double
    ''' <summary>
    ''' Index into listActive where the chunked sweep for orphaned objects resumes. A negative or
    ''' out-of-range value restarts the sweep from the end.
    ''' </summary>
    Dim iListActive As Integer = -1

    ''' <summary>
    ''' Indices into listSimObjects waiting for AICreateSimulatedObject, taken from the front one at
    ''' a time.
    ''' </summary>
    Private Shared listLaunched As New List(Of Integer)
    ''' <summary>
    ''' Indices into listSimObjects whose terrain elevation still has to be requested, also handled
    ''' one at a time from the front.
    ''' </summary>
    Private Shared listGroundInfo As New List(Of Integer)
    ''' <summary>
    ''' SimConnect object IDs waiting for AIRemoveObject. Only one removal is sent per timer tick or
    ''' per ObjectRemoved event.
    ''' </summary>
    Private Shared listRemove_ID As New List(Of UInteger)

    ''' <summary>
    ''' Airport examined on the current spawn pass. It cycles round-robin unless an airport has just
    ''' entered range or conditions changed.
    ''' </summary>
    Shared iAP_Next As Integer = 0

    Private Shared bARPElevStable As Boolean = False
#End Region

    ''' <summary>
    ''' The form starts minimized, so ConfigureDialog returns without laying out until the window is
    ''' restored.
    ''' </summary>
    Private Sub AFLT_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Text = APP_NAME & " - Version " & APP_VERSION
        ConfigureDialog()
        Me.WindowState = FormWindowState.Minimized
        Label1.Text = ""
        Label2.Text = ""

        bStarted = False
        OpenConnection()
        GetSimObjects()
        btnTest.Enabled = False
    End Sub

    ''' <summary>
    ''' Enables or disables the two connection buttons. The parameter bDisconnect shadows the field
    ''' of the same name.
    ''' </summary>
    Private Sub SetButtons(bConnect As Boolean, bDisconnect As Boolean)
        btnReconnect.Enabled = bConnect
        btnDisconnect.Enabled = bDisconnect
    End Sub
    ''' <summary>
    ''' Reconnect does not reopen SimConnect. It clears the disconnect flag, reloads the object list
    ''' and forces an immediate spawn pass that picks the nearest airport.
    ''' </summary>
    Private Sub ButtonConnect_Click(sender As Object, e As EventArgs) Handles btnReconnect.Click
        Try
            bDisconnect = False

            GetSimObjects()
            SpawnSimObjects(True)

        Catch exc As Exception
            MsgBox("Failed to connect" & vbCrLf & vbCrLf & exc.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Removes every spawned object. Reconnect stays disabled while removals are pending, and the
    ''' timer enables it after listRemove_ID empties.
    ''' </summary>
    Private Sub ButtonDisconnect_Click(sender As Object, e As EventArgs) Handles btnDisconnect.Click
        Try
            bDisconnect = True
            ClearSimObjects()
            SetButtons(listRemove_ID.Count = 0, False)

        Catch exc As Exception
            ExMessage("Exception processing disconnect", exc.Message, "", True)
        End Try
    End Sub

    Private Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
    End Sub

#Region "Routines: Connection"
    ''' <summary>
    ''' Passing the form handle and WM_USER_SIMCONNECT makes SimConnect deliver its traffic through
    ''' DefWndProc on the UI thread. If construction throws, sc stays Nothing and the panel runs
    ''' without a connection.
    ''' </summary>
    Private Sub OpenConnection()
        Try
            sc = New SimConnect(" VB Managed Data Request", Me.Handle, WM_USER_SIMCONNECT, Nothing, 0)
            initDataRequest()
            SetButtons(False, True)

        Catch ex As Exception
            MsgBox("Unable to establish a connection to Prepar 3D via SimConnect")
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the SimConnect object and sets it to Nothing so later checks see no connection. An
    ''' optional message is shown first, and only when a connection exists.
    ''' </summary>
    Private Sub CloseConnection(sMsg As String)
        Try
            If sc IsNot Nothing Then
                If Not sMsg = "" Then MsgBox(sMsg)
                If sc IsNot Nothing Then
                    sc.Dispose()
                    sc = Nothing
                End If
            End If

        Catch exc As Exception
            ExMessage("Exception processing Close", exc.Message, "", True)
        End Try
    End Sub
#End Region

#Region "Routines: Form Configuration"
    Private Sub FormResized(sender As Object, e As EventArgs) Handles Me.Resize
        ConfigureDialog()
    End Sub
    ''' <summary>
    ''' Lays out the status labels: lblProjects is centred in the left half and the four counters
    ''' are right-aligned to a common edge in the right half. Example with a client width of 600 and
    ''' a widest label of 150: w2 = 300 and the right edge = 150 + 300 + (300 − 150 − 25) \ 2 = 512.
    ''' </summary>
    Private Sub ConfigureDialog()
        If Not Me.WindowState = FormWindowState.Minimized Then
            Dim w2 As Integer = Me.ClientSize.Width \ 2
            Dim X As Integer = Me.FontHeight

            lblProjects.Text = sProjects
            lblProjects.Location = New Drawing.Point((w2 - lblProjects.Width) \ 2, X)

            lblDisplayed.Text = sDisplayed
            lblSpawning.Text = sSpawning
            lblRemoving.Text = sRemoving
            lblGroundInfo.Text = sGroundInfo

            Dim nMaxWidth As Integer = Math.Max(Math.Max(Math.Max(lblDisplayed.Width, lblSpawning.Width), lblRemoving.Width), lblGroundInfo.Width)
            ' Puts the shared right edge at the widest label's width, plus the half-width offset,
            ' plus half the spare room left after a 25-pixel margin.
            nMaxWidth += w2 + (w2 - nMaxWidth - 25) \ 2

            lblDisplayed.Location = New Drawing.Point(nMaxWidth - lblDisplayed.Width, X)
            X += Me.FontHeight * 2
            lblSpawning.Location = New Drawing.Point(nMaxWidth - lblSpawning.Width, X)
            X += Me.FontHeight * 2
            lblRemoving.Location = New Drawing.Point(nMaxWidth - lblRemoving.Width, X)
            X += Me.FontHeight * 2
            lblGroundInfo.Location = New Drawing.Point(nMaxWidth - lblGroundInfo.Width, X)

            w2 *= 2
            ' Vertical position for the buttons: below whichever is lower, the project list or the
            ' last counter, plus one and a half font heights of spacing.
            X = Math.Max(lblProjects.Height, X + Me.FontHeight) + (Me.FontHeight * 3 \ 2)

            ' Splits the width left over from the two buttons into three equal gaps. Example:
            ' width 600 and two 100-pixel buttons give (600 − 200) \ 3 = 133, so the buttons sit
            ' at 133 and 366.
            nMaxWidth = (w2 - (btnReconnect.Width + btnDisconnect.Width)) \ 3
            ' The test button is moved off the visible area rather than hidden.
            btnTest.Location = New Drawing.Point(-100, -100)
            btnReconnect.Location = New Drawing.Point(nMaxWidth, X)
            btnDisconnect.Location = New Drawing.Point(nMaxWidth + btnReconnect.Width + nMaxWidth, X)

            ' Keeps the width and sets the height just tall enough to fit the buttons plus a
            ' margin of one font height.
            Me.ClientSize = New Drawing.Size(w2, X + btnDisconnect.Height + Me.FontHeight)
        End If
    End Sub
#End Region

#Region "Routines: Data Request"
    ''' <summary>
    ''' The last argument of each AddToDataDefinition call is the datum ID, and the calls go in the
    ''' field order of the struct that is registered next. That lets data.dwData(0) in the callbacks
    ''' be cast straight to UserAC, OtherData or LocalTime.
    ''' </summary>
    Private Sub initDataRequest()
        AddHandler sc.OnRecvOpen, AddressOf sc_OnRecvOpen
        AddHandler sc.OnRecvQuit, AddressOf sc_OnRecvQuit
        AddHandler sc.OnRecvException, AddressOf sc_OnRecvException

        sc.AddToDataDefinition(Struct_ID.UserAC, "Active Eyepoint LLA", "", SIMCONNECT_DATATYPE.LATLONALT, 0.0F, 0)
        sc.AddToDataDefinition(Struct_ID.UserAC, "COM Transmit:1", "Bool", SIMCONNECT_DATATYPE.INT32, 0.0F, 1)
        sc.AddToDataDefinition(Struct_ID.UserAC, "COM Transmit:2", "Bool", SIMCONNECT_DATATYPE.INT32, 0.0F, 2)
        sc.RegisterDataDefineStruct(Of UserAC)(Struct_ID.UserAC)

        sc.AddToDataDefinition(Struct_ID.Other, "Ambient Visibility", "meters", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 0)
        sc.AddToDataDefinition(Struct_ID.Other, "Time of Day", "enum", SIMCONNECT_DATATYPE.INT32, 0.0F, 1)
        sc.AddToDataDefinition(Struct_ID.Other, "COM Active Frequency:1", "Frequency BCD16", SIMCONNECT_DATATYPE.INT32, 0.0F, 2)
        sc.AddToDataDefinition(Struct_ID.Other, "COM Active Frequency:2", "Frequency BCD16", SIMCONNECT_DATATYPE.INT32, 0.0F, 3)
        sc.AddToDataDefinition(Struct_ID.Other, "NAV Active Frequency:1", "Mhz", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 4)
        sc.AddToDataDefinition(Struct_ID.Other, "NAV Active Frequency:2", "Mhz", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 5)
        sc.AddToDataDefinition(Struct_ID.Other, "ADF Active Frequency:1", "Frequency ADF BCD32", SIMCONNECT_DATATYPE.INT64, 0.0F, 6)
        sc.AddToDataDefinition(Struct_ID.Other, "ADF Active Frequency:2", "Frequency ADF BCD32", SIMCONNECT_DATATYPE.INT64, 0.0F, 7)
        sc.AddToDataDefinition(Struct_ID.Other, "Transponder Code:1", "BCO16", SIMCONNECT_DATATYPE.INT32, 0.0F, 8)
        sc.RegisterDataDefineStruct(Of OtherData)(Struct_ID.Other)

        sc.AddToDataDefinition(Struct_ID.LocalTime, "Local Time", "seconds", SIMCONNECT_DATATYPE.INT32, 0.0F, 0)
        sc.RegisterDataDefineStruct(Of LocalTime)(Struct_ID.LocalTime)

        ' The Flags definition maps a single INT64 to Velocity Body Z. RemoveSimObject writes 0
        ' through it just before removing an object.
        sc.AddToDataDefinition(Struct_ID.Flags, "Velocity Body Z", "number", SIMCONNECT_DATATYPE.INT64, 0.0F, 0)
        sc.RegisterDataDefineStruct(Of Flags)(Struct_ID.Flags)

        ' SO_Alt lets sc_OnRecvGroundInfo write a corrected altitude, in feet, onto a spawned
        ' object.
        sc.AddToDataDefinition(Struct_ID.SO_Alt, "Plane Altitude", "feet", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 0)
        sc.RegisterDataDefineStruct(Of SO_Alt)(Struct_ID.SO_Alt)

        sc.SubscribeToSystemEvent(Event_ID.Pause, "Pause")
        sc.SubscribeToSystemEvent(Event_ID.Sim, "Sim")
        sc.SubscribeToSystemEvent(Event_ID.SimStart, "SimStart")
        sc.SubscribeToSystemEvent(Event_ID.PositionChanged, "PositionChanged")
        sc.SubscribeToSystemEvent(Event_ID.SimobjectRemoved, "ObjectRemoved")

        AddHandler sc.OnRecvSimobjectData, AddressOf sc_OnRecvSimobjectData
        AddHandler sc.OnRecvAssignedObjectId, AddressOf sc_OnRecvAssignedObjectId
        AddHandler sc.OnRecvEvent, AddressOf sc_OnRecvEvent
        AddHandler sc.OnRecvGroundInfo, AddressOf sc_OnRecvGroundInfo
        AddHandler sc.OnRecvEventObjectAddremove, AddressOf sc_OnRecvEventObjectAddRemove

        ' Client event IDs for freezing spawned objects in place. They are sent from
        ' sc_OnRecvAssignedObjectId.
        sc.MapClientEventToSimEvent(Event_ID.Freeze_LatLon, "FREEZE_LATITUDE_LONGITUDE_SET")
        sc.MapClientEventToSimEvent(Event_ID.Freeze_Alt, "FREEZE_ALTITUDE_SET")
        sc.MapClientEventToSimEvent(Event_ID.Refresh_Scenery, "REFRESH_SCENERY")
        sc.MapClientEventToSimEvent(Event_ID.Reset, "SITUATION_RESET")

    End Sub

    ''' <summary>
    ''' Runs when the connection is acknowledged. It starts the UI-synchronised timer and the
    ''' periodic data requests, and spawns at once if the sim is already running.
    ''' </summary>
    Private Sub sc_OnRecvOpen(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
        If tmr20ms Is Nothing Then
            tmr20ms = New System.Timers.Timer
            ' With SynchronizingObject set to the form, Elapsed runs on the UI thread, the same
            ' thread that DefWndProc uses for SimConnect callbacks. So the shared queues are not
            ' touched by two threads at once.
            tmr20ms.SynchronizingObject = Me
            AddHandler tmr20ms.Elapsed, New ElapsedEventHandler(AddressOf tmr20ms_Tick)
            tmr20ms.Interval = 20
            tmr20ms.AutoReset = True
            tmr20ms.Enabled = True
        End If

        ' The eyepoint is sent every visual frame but only when it changed. The Other data comes
        ' each second on change, and local time comes every second regardless.
        sc.RequestDataOnSimObject(Request_ID.UserAC, Struct_ID.UserAC, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.VISUAL_FRAME, SIMCONNECT_DATA_REQUEST_FLAG.CHANGED, 0, 0, 0)
        sc.RequestDataOnSimObject(Request_ID.Other, Struct_ID.Other, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.CHANGED, 0, 0, 0)
        sc.RequestDataOnSimObject(Request_ID.LocalTime, Struct_ID.LocalTime, SimConnect.SIMCONNECT_OBJECT_ID_USER, SIMCONNECT_PERIOD.SECOND, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
        If bSimRunning Then
            SpawnSimObjects(True)
            SetButtons(False, True)
        End If
        btnTest.Enabled = True
    End Sub
    ''' <summary>
    ''' Exception code 22 is never reported. Every other code is shown with its send ID, and with
    ''' its parameter index when that index is above zero.
    ''' </summary>
    Private Sub sc_OnRecvException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
        Dim on_exception As String = ""
        Try
            If Not data.dwException = 22 Then
                on_exception = "SimConnect exception """ & data.dwException.ToString & """ received  - Sender ID: " & data.dwSendID.ToString
                If data.dwIndex > 0 Then on_exception &= " (Index: " & data.dwIndex.ToString & ") "
            End If
            If Not on_exception = "" Then MsgBox(on_exception)

        Catch exc2 As Exception
            ExMessage("Exception processing exception", exc2.Message, "", True)
            MsgBox("")
        End Try
    End Sub
    Private Sub sc_OnRecvQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
        Try
            CloseConnection("")
            Me.Close()

        Catch exc As Exception
            ExMessage("Exception processing Quit", exc.Message, "", True)
        End Try
    End Sub

    ''' <summary>
    ''' A Sim event with dwData = 1 marks the sim as running. That gates the ground-elevation
    ''' queueing in SpawnSimObjects.
    ''' </summary>
    Private Sub sc_OnRecvEvent(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EVENT)
        Select Case data.uEventID
            Case Event_ID.Sim
                bSimRunning = data.dwData = 1
            Case Event_ID.PositionChanged
                bPosnChanged = True
        End Select
    End Sub

    Private Sub sc_OnRecvSimobjectData(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA)
        Try
            Select Case data.dwRequestID
                Case Request_ID.UserAC
                    ' Latitude and longitude are stored in radians. A position of exactly 0,0 is
                    ' taken to mean no valid eyepoint yet, so nothing else is updated.
                    Dim stUser As UserAC = data.dwData(0)
                    nEyepoint_Lat = stUser.EyePoint.Latitude * D2R
                    nEyepoint_Lon = stUser.EyePoint.Longitude * D2R

                    If Not (nEyepoint_Lat = 0 And nEyepoint_Lon = 0) Then
                        nCos_Eyepoint_Lat = Math.Cos(nEyepoint_Lat)
                        nEyepoint_Alt_F = stUser.EyePoint.Altitude
                        ' Pilot-controlled lighting is re-evaluated only when either COM transmit
                        ' state changes.
                        If Not (stUser.Xmit_COM1 = bXmit_COM1 And stUser.Xmit_COM2 = bXmit_COM2) Then
                            bXmit_COM1 = stUser.Xmit_COM1
                            bXmit_COM2 = stUser.Xmit_COM2
                            Trigger_PCL()
                        End If
                    End If

                Case Request_ID.LocalTime
                    Dim stLT As LocalTime = data.dwData(0)
                    ' Local Time arrives in seconds and is reduced to whole minutes, so
                    ' Process_LocalTime runs once per minute change. Example: 43,259 s → minute
                    ' 720.
                    Dim tmp As Integer = stLT.Time \ 60
                    If Not tmp = nLocalTime Then Process_LocalTime(tmp)
                    nLocalTime = tmp

                Case Request_ID.Other
                    Dim st As OtherData = data.dwData(0)
                    Process_Visibility(st.Visibility_M)
                    Process_TOD(st.ToD)

                    Process_Freq(st)
                    stOtherData = st

                Case Else
                    ' Any other request ID is treated as a per-object request, which is
                    ' Request_ID.SO plus an index into listSimObjects.
                    If Not (data.dwRequestID - Request_ID.SO > listSimObjects.Count) Then
                        Dim stFlags As Flags = data.dwData(0)

                    Else
                        MsgBox("Unknown request ID: " & data.dwRequestID.ToString)
                    End If
            End Select
        Catch exc As Exception
            MsgBox("Exception processing request ID: " & data.dwRequestID.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Drives the pipeline every 20 ms. Every 48th tick, about once a second, it runs a spawn pass.
    ''' Each tick it advances light control and then serves at most one queue, in the priority order
    ''' creation, ground info, removal.
    ''' </summary>
    Private Sub tmr20ms_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim iStep As Integer
        Dim sElement As String = ""
        Try
            ' The counter wraps to 0 instead of overflowing Integer.
            If nTicks_20ms = Integer.MaxValue Then
                nTicks_20ms = 0
            Else
                nTicks_20ms += 1
            End If

            iStep = nTicks_20ms Mod 48
            If iStep = 0 Then
                SpawnSimObjects(False)
            End If

            If Not bDisconnect Then
                Control.ControlLights(iStep)
            End If

            ' Once a disconnect has finished sending every removal, the Reconnect button is
            ' enabled again.
            If Not sc Is Nothing And bDisconnect And listRemove_ID.Count = 0 Then
                SetButtons(True, False)
            End If

            If listLaunched.Count > 0 Then
                sElement = "1"
                CreateSimObject()
            ElseIf listGroundInfo.Count > 0 Then
                sElement = "2"
                GetGroundInfo()
            ElseIf listRemove_ID.Count > 0 Then
                sElement = "3"
                ProcessRemoveList()
            End If

        Catch exc As Exception
            ExMessage("Exception processing ""tmr20ms_Tick"" - " & sElement, exc.Message, "", True)
        End Try
    End Sub
#End Region

#Region "Routines: Process Data"
    ''' <summary>
    ''' Any change in the time-of-day value flags conditions as changed, so the next spawn pass
    ''' re-picks the nearest airport.
    ''' </summary>
    Friend Sub Process_TOD(tod As Integer)
        Dim bChange = Not fTOD = tod
        fTOD = tod
        If bChange Then bConditionsChanged_AP = True
    End Sub
    Friend Sub Process_Visibility(vis As Double)
        ' The change flag is raised only when visibility differs from the stored value and is
        ' below 300 m. The stored value is capped at 10,000 m.
        Dim bChanged As Boolean = Not vis = nVisibility_M And vis < 300
        nVisibility_M = CInt(Math.Min(vis, 10000))
        If bChanged Then bConditionsChanged_AP = True
    End Sub
    ''' <summary>
    ''' time is minutes since midnight. An airport is open when Opens ≤ time ≤ Closes, with both
    ''' ends inclusive. A positive PCL_On counts the lights down by one each minute, and on reaching
    ''' 0 it becomes -1 (off) and conditions are flagged as changed.
    ''' </summary>
    Friend Sub Process_LocalTime(time As Integer)
        nTimeNow = time
        For Each AP As Airport In listAirports
            AP.Open = (AP.Opens <= time And AP.Closes >= time)
            If AP.PCL_On > 0 Then
                AP.PCL_On -= 1
                If AP.PCL_On = 0 Then
                    AP.PCL_On = -1
                    bConditionsChanged_AP = True
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Converts the BCD-encoded radio values into strings that Trigger_PCL compares against each
    ''' airport's PCL_Tune prefix.
    ''' </summary>
    Friend Sub Process_Freq(St As OtherData)
        Dim temp As String = Convert.ToString(St.Freq_COM1, 16)
        ' Each hex digit of a BCD16 value is a decimal digit, with the leading 1 implied. Example:
        ' &H2345 → "2345" → "123.45".
        sFreq_COM1 = "1" & temp.Substring(0, 2) & "." & temp.Substring(2, 2)
        temp = Convert.ToString(St.Freq_COM2, 16)
        sFreq_COM2 = "1" & temp.Substring(0, 2) & "." & temp.Substring(2, 2)

        sFreq_NAV1 = St.Freq_NAV1.ToString("0.00", Globalization.CultureInfo.InvariantCulture)
        sFreq_NAV2 = St.Freq_NAV2.ToString("0.00", Globalization.CultureInfo.InvariantCulture)

        temp = Convert.ToString(St.Freq_ADF1, 16)
        ' The ADF value's hex digits are split 3 + 3. Example: hex "3500000" → "350.000".
        sFreq_ADF1 = temp.Substring(0, 3) & "." & temp.Substring(3, 3)
        temp = Convert.ToString(St.Freq_ADF2, 16)
        sFreq_ADF2 = temp.Substring(0, 3) & "." & temp.Substring(3, 3)

        ' The transponder's BCD digits come from hex and are padded to four. Example: &H700 →
        ' "700" → "0700".
        sCode_TRANS = Convert.ToString(St.Code_Trans, 16).PadLeft(4, "0"c)

        Trigger_PCL()

    End Sub
    ''' <summary>
    ''' For each airport, decides whether its configured trigger (a COM frequency while transmitting
    ''' on that radio, NAV1, NAV2, either ADF, or the transponder code) matches the current tuning.
    ''' </summary>
    Private Sub Trigger_PCL()
        Dim bOn As Boolean
        Try
            For Each AP As Airport In listAirports
                If Not AP.PCL_Trigger = "" Then
                    ' AndAlso binds tighter than OrElse, so each trigger name pairs only with its
                    ' own frequency test.
                    bOn = AP.PCL_Trigger.Equals("COMM Frequency") AndAlso ((AP.PCL_Tune.StartsWith(sFreq_COM1) AndAlso bXmit_COM1) OrElse (AP.PCL_Tune.StartsWith(sFreq_COM2) AndAlso bXmit_COM2)) OrElse
                           AP.PCL_Trigger.Equals("NAV1 Frequency") AndAlso (AP.PCL_Tune.StartsWith(sFreq_NAV1)) OrElse
                           AP.PCL_Trigger.Equals("NAV2 Frequency") AndAlso (AP.PCL_Tune.StartsWith(sFreq_NAV2)) OrElse
                           AP.PCL_Trigger.Equals("ADF Frequency") AndAlso (AP.PCL_Tune.StartsWith(sFreq_ADF1) OrElse AP.PCL_Tune.StartsWith(sFreq_ADF2)) OrElse
                           AP.PCL_Trigger.Equals("Transponder Code") AndAlso Not sCode_TRANS = "" AndAlso AP.PCL_Tune.StartsWith(sCode_TRANS)
                Else
                    bOn = False
                End If
                ' Conditions are flagged as changed for every airport on every call, whether the
                ' lights changed or not.
                bConditionsChanged_AP = True

                If bOn Then
                    ' Turning on sets PCL_On to the auto-off minute count. Example: PCL_AutoOff =
                    ' 15 keeps the lights on for 15 minute-changes. An AutoOff of 0 gives PCL_On =
                    ' 0, which Process_LocalTime never counts down.
                    If AP.PCL_On < 0 Then AP.PCL_On = AP.PCL_AutoOff
                Else
                    ' Without auto-off, the lights go off as soon as the trigger no longer
                    ' matches.
                    If AP.PCL_AutoOff = 0 Then AP.PCL_On = -1
                End If
            Next

        Catch ex As Exception
            MsgBox("Exception when processing: Trigger_PCL")
        End Try
    End Sub
#End Region

#Region "Routines: Spawning"
    ''' <summary>
    ''' Empties the creation and ground-info queues first, so nothing pending gets spawned or
    ''' re-elevated during teardown.
    ''' </summary>
    Private Sub ClearSimObjects()
        listLaunched.Clear()
        listGroundInfo.Clear()
        For iSO As Integer = 0 To listSimObjects.Count - 1
            listSimObjects(iSO).Active = False
        Next
        ' Walks backwards because RemoveSimObject deletes entries from listActive. Entries with no
        ' assigned ID yet are not removed in the sim, and the Clear that follows drops them.
        For iActive As Integer = listActive.Count - 1 To 0 Step -1
            If listActive(iActive).ID > 0 Then RemoveSimObject(iActive)
        Next
        listActive.Clear()

        For iAP As Integer = 0 To listAirports.Count - 1
            listAirports(iAP).Active = False
            listAirports(iAP).PosnKnown = False
            ' DistAway is reset to MaxValue so that, on the next pass, an airport already in range
            ' crosses the threshold again and is re-spawned.
            listAirports(iAP).DistAway = Double.MaxValue
        Next
        listAirports_Active.Clear()

        ' Sends only the first queued removal. The rest follow from ObjectRemoved events and timer
        ' ticks.
        ProcessRemoveList()

    End Sub
    ''' <summary>
    ''' Picks one airport per call and reconciles its objects. bSpawnOnly makes the pass choose the
    ''' nearest airport instead of the next one in turn.
    ''' </summary>
    Friend Sub SpawnSimObjects(bSpawnOnly As Boolean)
        Dim lat_diff As Double
        Dim lon_diff As Double
        Dim jj As Integer
        Dim ii As Integer
        Dim iAP As Integer
        Dim ii_Active As Integer
        Dim AP As Airport
        Dim SO As SimObject
        Dim bSpawned As Boolean = False
        Try
            Dim bPosnKnown As Boolean
            Dim bGetPosn As Boolean = Not bDisconnect And Not sc Is Nothing _
                                      And listAirports.Count > 0 And listSimObjects.Count > 0

            If bGetPosn Then
                'Get nearest airport and check if spawning needed
                For jj = 0 To listAirports.Count - 1
                    ' Uses a flat-earth approximation: the longitude difference is scaled by the
                    ' cosine of latitude, and the squared angular distance in radians squared is
                    ' compared to a fixed threshold.
                    lat_diff = nEyepoint_Lat - listAirports(jj).Lat
                    lon_diff = (nEyepoint_Lon - listAirports(jj).Lon) * Math.Cos(nEyepoint_Lat)

                    listAirports(jj).DistAway_Prev = listAirports(jj).DistAway
                    listAirports(jj).DistAway = lat_diff * lat_diff + lon_diff * lon_diff

                    ' An airport counts as just spawned when it crosses from outside to inside the
                    ' threshold on this pass. The loop stops at the first one, so airports after
                    ' it keep their previous distances until the next pass.
                    bSpawned = listAirports(jj).DistAway_Prev >= 1.6584726188387468E-05 And listAirports(jj).DistAway < 1.6584726188387468E-05
                    If bSpawned Then Exit For
                Next

                If bSpawned Then                                                    'Skip on spawn
                    iAP_Next = jj
                ElseIf bSpawnOnly Or (bConditionsChanged_AP And listAirports.Count > 1) Then    'testing new AP properties
                    iAP_Next = 0
                    For ii = 1 To listAirports.Count - 1
                        If listAirports(ii).DistAway < listAirports(iAP_Next).DistAway Then iAP_Next = ii
                    Next
                    bConditionsChanged_AP = False
                Else
                    iAP_Next += 1
                    ' Round-robin. Example: with 5 airports, index 4 advances to 5 Mod 5 = 0.
                    iAP_Next = iAP_Next Mod listAirports.Count
                End If

                If listAirports(iAP_Next).DistAway < 1.6584726188387468E-05 Then
                    iAP = iAP_Next
                    AP = listAirports(iAP)

                    ' On entering range, the airport's terrain elevation is requested first.
                    ' Objects are only launched on a later pass, once ARPElev is no longer -1000.
                    If bSpawned Then
                        AP.DistAway_Prev = 1.0000165847261884
                        GetARPElev(iAP)
                        AP.Active = True
                        listAirports_Active.Add(AP.Name)
                    Else
                        For jj = listActive.Count - 1 To 0 Step -1
                            SO = listSimObjects(listActive(jj).Index_SimObject)
                            ' An object is removed when it is not AlwaysOn, the time-of-day value
                            ' is 1, visibility is at least 300 m and the airport's lights are off.
                            ' Objects still waiting for an ID (ID = 0) are left alone.
                            bPosnKnown = Not SO.AlwaysOn AndAlso (fTOD = 1 AndAlso nVisibility_M >= 300) AndAlso AP.PCL_On < 0
                            If (SO.Index_AP = iAP AndAlso SO.Active) AndAlso (bSpawned OrElse (Not listActive(jj).ID = 0 AndAlso bPosnKnown)) Then
                                RemoveSimObject(jj)
                            End If
                        Next

                        ProcessRemoveList()
                    End If

                    'Create user airport and nearby simobjects
                    If Not listAirports(iAP).ARPElev = -1000 Then
                        ' Finds the airport's first object. The Do loop then depends on each
                        ' airport's objects being contiguous in listSimObjects. If none match, ii
                        ' equals Count and nothing is launched.
                        For ii = 0 To listSimObjects.Count - 1
                            If listSimObjects(ii).Index_AP = iAP Then Exit For
                        Next

                        Do While ii < listSimObjects.Count AndAlso listSimObjects(ii).Index_AP = iAP
                            SO = listSimObjects(ii)
                            ' Shown when the object is AlwaysOn, the time-of-day value is not 1,
                            ' or visibility is under 300 m, or when the airport's lights are on
                            ' and the object is lit by them. This is the complement of the removal
                            ' test above, apart from the lighting clause.
                            bPosnKnown = Not (Not SO.AlwaysOn AndAlso (fTOD = 1 AndAlso nVisibility_M >= 300)) OrElse (AP.PCL_On >= 0 AndAlso SO.PCL)

                            If Not SO.Active AndAlso bPosnKnown Then
                                'Aircraft in range, spawn if not already
                                LaunchSimObject(ii)

                            ElseIf bSimRunning AndAlso SO.GroundElev = -1000 AndAlso Not AP.Alt = -1000 Then
                                'get elev when sim is running to properly draw vehicles on the surface
                                If listGroundInfo.IndexOf(ii) < 0 Then listGroundInfo.Add(ii)
                            End If

                            ii += 1
                        Loop

                        'check for early start of simulator
                        If Math.Abs(AP.ARPElev - AP.Alt) > 0.1 And AP.DistAway < 2.1153987485188096E-06 Then GetARPElev(iAP)
                    Else
                        GetARPElev(iAP)
                    End If

                Else
                    ' Leaving range only deactivates the airport and forgets its elevation. Its
                    ' objects are cleared later by the sweep branch below.
                    If listAirports(iAP_Next).Active Then 'Remove if it is active outside of range
                        AP = listAirports(iAP_Next)
                        AP.Active = False
                        AP.ARPElev = -1000

                        For jj = listAirports_Active.Count - 1 To 0 Step -1
                            If listAirports_Active(jj).Equals(AP.Name) Then
                                listAirports_Active.RemoveAt(jj)
                                Exit For
                            End If
                        Next

                    ElseIf (listActive.Count > 0 And listLaunched.Count = 0 And listRemove_ID.Count = 0 And listGroundInfo.Count = 0) Then
                        'remove sim objects still linked to inactive airports
                        If bPosnChanged Then
                            ' After a position change the whole list is swept. Otherwise up to 101
                            ' entries are swept per pass, resuming where the last pass stopped, or
                            ' at the end when the list has since shrunk below that place.
                            ' Example: 250 entries are swept as 249–149, then 148–48, then 47–0.
                            iListActive = listActive.Count - 1
                            ii_Active = 0
                        Else
                            If iListActive < 0 OrElse iListActive >= listActive.Count Then iListActive = listActive.Count - 1
                            ii_Active = Math.Max(iListActive - 100, 0)
                        End If

                        ' Works from the end toward ii_Active. RemoveSimObject only shifts entries
                        ' above the current index, so the indices still to be visited stay valid.
                        Do While iListActive >= ii_Active
                            SO = listSimObjects(listActive(iListActive).Index_SimObject)

                            If Not listAirports(SO.Index_AP).Active AndAlso SO.Active AndAlso listActive(iListActive).ID > 0 Then
                                RemoveSimObject(iListActive)
                            End If

                            iListActive -= 1
                        Loop
                    End If
                End If

            End If

            ' These flags and the status labels update on every call, even when no position check
            ' was possible.
            bPosnChanged = False
            bStarted = True
            lblDisplayed.Text = sDisplayed & listActive.Count.ToString
            lblSpawning.Text = sSpawning & listLaunched.Count.ToString
            lblRemoving.Text = sRemoving & listRemove_ID.Count.ToString
            lblGroundInfo.Text = sGroundInfo & listGroundInfo.Count.ToString

            lblProjects.Text = sProjects
            If listAirports_Active.Count > 0 Then
                For Each s In listAirports_Active
                    lblProjects.Text &= vbCrLf & "     " & s
                Next
            Else
                lblProjects.Text &= vbCrLf & "   No airports in range"
            End If

        Catch exc As Exception
            ExMessage("", "Exception in ""Spawn""", exc.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Registers the object in listActive before it exists in the sim, so a later assigned-ID reply
    ''' can find it by Index_SimObject. Target elevation is Alt_F, plus the airport elevation for
    ''' AGL objects. Example: Alt_F 10 with ARPElev 500 gives 510.
    ''' </summary>
    Private Sub LaunchSimObject(iSO As Integer)
        Dim oSO As New Active
        oSO.Index_SimObject = iSO
        listActive.Add(oSO)

        Dim st As SimObject = listSimObjects(iSO)
        st.Elev = st.Alt_F
        If st.AGL Then st.Elev += listAirports(st.Index_AP).ARPElev

        listLaunched.Add(iSO)
    End Sub
    ''' <summary>
    ''' Takes the oldest queued index and creates that object. It is called from the timer and again
    ''' after each ID assignment, which chains creations.
    ''' </summary>
    Private Sub CreateSimObject()
        Try
            If listLaunched.Count > 0 Then
                Dim iSO As Integer = listLaunched(0)

                listLaunched.RemoveAt(0)
                CreateSimObject(iSO)
            End If
        Catch exc As Exception
            ExMessage("", "Exception in ""CreateSimObject""", exc.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Converts the stored radians to degrees. The request ID of SO plus the index lets the
    ''' assigned-ID reply map back to the object. AGL objects with zero altitude are placed on the
    ''' ground.
    ''' </summary>
    Private Sub CreateSimObject(iSO As Integer)
        Dim initPos As New SIMCONNECT_DATA_INITPOSITION
        Try
            Dim st As SimObject = listSimObjects(iSO)
            initPos.Latitude = st.Lat * R2D
            initPos.Longitude = st.Lon * R2D
            initPos.Heading = st.Hdg * R2D
            initPos.Altitude = st.Elev
            If st.Alt_F = 0 AndAlso st.AGL Then initPos.OnGround = 1

            sc.AICreateSimulatedObject(st.Title, initPos, CType(Request_ID.SO + iSO, Request_ID))
        Catch exc As Exception
            ExMessage("", "Exception in ""Create SimObject""", exc.Message, True)
        End Try
    End Sub
    ''' <summary>
    ''' Searches listActive from the end for the entry awaiting this object. If it is gone, for
    ''' example cleared by a disconnect, the new ID is not recorded anywhere.
    ''' </summary>
    Private Sub sc_OnRecvAssignedObjectId(sender As SimConnect, data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)
        Try
            Dim iSO As Integer = data.dwRequestID - Request_ID.SO
            If iSO >= 0 And iSO < listSimObjects.Count Then
                Dim ii_Active As Integer = -1
                For ii_Active = listActive.Count - 1 To 0 Step -1
                    If listActive(ii_Active).Index_SimObject = iSO Then Exit For
                Next

                If ii_Active >= 0 Then
                    listActive(ii_Active).ID = data.dwObjectID
                    listSimObjects(iSO).Active = True
                    listSimObjects(iSO).ID = data.dwObjectID

                    ' The object is ground-clamped and frozen in position and altitude, and it is
                    ' queued for a terrain query at its own location.
                    sc.AISetGroundClamp(data.dwObjectID, True)
                    'get ARP elev at sim object location - cannot use AP ARP elev due to potential height difference
                    sc.TransmitClientEvent(data.dwObjectID, Event_ID.Freeze_LatLon, 0, Group_ID.GROUP_1, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    sc.TransmitClientEvent(data.dwObjectID, Event_ID.Freeze_Alt, 0, Group_ID.GROUP_1, SIMCONNECT_EVENT_FLAG.GROUPID_IS_PRIORITY)
                    If listGroundInfo.IndexOf(iSO) < 0 Then listGroundInfo.Add(iSO)

                    ' Chains the next ground-info request and the next creation, so the queues
                    ' drain faster than one step per tick.
                    GetGroundInfo()
                    CreateSimObject()
                End If

            Else
                MsgBox("Unknown request ID: " & data.dwRequestID.ToString)
            End If
        Catch exc As Exception
            ExMessage("", "Exception in ""Recv Assigned ID""", exc.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Queries terrain at a single point (the same min and max lat/lon, a 1×1 grid) between -1000
    ''' and 100000 ft. Request ID AP plus the index identifies the airport in the reply.
    ''' </summary>
    Private Sub GetARPElev(iAP As Integer)
        sc.RequestGroundInfo(CType(Request_ID.AP + iAP, Request_ID), listAirports(iAP).Lat, listAirports(iAP).Lon, -1000, listAirports(iAP).Lat, listAirports(iAP).Lon, 100000, 1, 1, SIMCONNECT_GROUND_INFO_LATLON_FORMAT.RADIANS, SIMCONNECT_GROUND_INFO_ALT_FORMAT.FEET, SIMCONNECT_GROUND_INFO_SOURCE_FLAG.TERRAIN)
    End Sub
    ''' <summary>
    ''' Sends at most one request. The reply handler calls this again to continue the chain, and
    ''' objects that became inactive are skipped.
    ''' </summary>
    Private Sub GetGroundInfo()
        If listGroundInfo.Count > 0 Then
            Dim iSO As Integer = listGroundInfo(0)
            listGroundInfo.RemoveAt(0)

            If listSimObjects(iSO).Active Then
                sc.RequestGroundInfo(CType(Request_ID.SO + iSO, Request_ID), listSimObjects(iSO).Lat, listSimObjects(iSO).Lon, -1000, listSimObjects(iSO).Lat, listSimObjects(iSO).Lon, 100000, 1, 1, SIMCONNECT_GROUND_INFO_LATLON_FORMAT.RADIANS, SIMCONNECT_GROUND_INFO_ALT_FORMAT.FEET, SIMCONNECT_GROUND_INFO_SOURCE_FLAG.TERRAIN)
            End If
        End If
    End Sub
    Private Sub sc_OnRecvGroundInfo(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_GROUND_INFO)
        Dim pos As New SIMCONNECT_DATA_INITPOSITION

        Try
            Dim nElev As Double = CType(data.rgData(0), SIMCONNECT_DATA_GROUND_INFO).fAlt
            Dim iSO As Integer
            Dim iAP As Integer
            Dim st_AP As Airport
            Dim st_SO As SimObject

            ' Airport replies are told apart from object replies because their request IDs lie
            ' below Request_ID.SO.
            If data.dwRequestID < Request_ID.SO Then
                If CType(data.rgData(0), SIMCONNECT_DATA_GROUND_INFO).bIsValid <> 0 Then
                    iAP = data.dwRequestID - Request_ID.AP

                    If iAP >= 0 And iAP < listAirports.Count Then
                        st_AP = listAirports(iAP)
                        ' A new airport elevation replaces the ground-info queue with every active
                        ' AGL object of that airport, so they are all re-levelled. Example:
                        ' ARPElev moving from -1000 to 512 requeues them all.
                        If Not nElev = st_AP.ARPElev Then
                            'user has started the sim or user aircraft created
                            listGroundInfo.Clear()
                            For iActive As Integer = 0 To listActive.Count - 1
                                st_SO = listSimObjects(listActive(iActive).Index_SimObject)
                                If st_SO.Active AndAlso st_SO.Index_AP = iAP AndAlso st_SO.AGL Then
                                    listGroundInfo.Add(listActive(iActive).Index_SimObject)
                                End If
                            Next

                            st_AP.ARPElev = nElev
                            GetGroundInfo()
                        End If
                    End If
                End If

            Else
                ' Object replies record the terrain height. AGL objects with an ID are moved to
                ' Alt_F plus that height, and the next queued request is then sent.
                iSO = data.dwRequestID - Request_ID.SO
                'ground elev has been determined, calculate elev and update if required
                If iSO >= 0 AndAlso iSO < listSimObjects.Count AndAlso listSimObjects(iSO).Active Then
                    st_SO = listSimObjects(iSO)
                    st_SO.GroundElev = nElev

                    If st_SO.AGL And st_SO.ID > 0 Then
                        st_SO.Elev = st_SO.Alt_F + st_SO.GroundElev
                        sc.SetDataOnSimObject(Struct_ID.SO_Alt, st_SO.ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, st_SO.Elev)
                    End If
                    GetGroundInfo()
                Else
                    MsgBox("Unknown request ID: " & data.dwRequestID.ToString)
                End If
            End If

        Catch exc As Exception
            ExMessage("", "Exception in ""Ground Info""", exc.Message, True)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the object's state and writes 0 to its Velocity Body Z before queueing its ID. Only
    ''' ProcessRemoveList actually asks the sim to remove it.
    ''' </summary>
    Private Sub RemoveSimObject(iActive As Integer)
        Dim SA As Active = listActive(iActive)
        Dim st As SimObject = listSimObjects(SA.Index_SimObject)
        st.Active = False
        st.ID = 0

        sc.SetDataOnSimObject(Struct_ID.Flags, SA.ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, 0L)

        listActive.RemoveAt(iActive)
        listRemove_ID.Add(SA.ID)
    End Sub
    ''' <summary>
    ''' Sends the oldest queued removal, one at a time. The ObjectRemoved event calls it again,
    ''' which chains the rest.
    ''' </summary>
    Private Sub ProcessRemoveList()
        Try
            Dim id As UInteger
            If listRemove_ID.Count > 0 Then
                id = listRemove_ID(0)
                listRemove_ID.RemoveAt(0)
                sc.AIRemoveObject(id, Request_ID.RemoveSO)
            End If

        Catch exc As Exception
            ExMessage("Exception processing remove simobject", exc.Message, "", True)
        End Try
    End Sub
    Private Sub sc_OnRecvEventObjectAddRemove(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE)
        If data.uEventID = Event_ID.SimobjectRemoved Then ProcessRemoveList()
    End Sub
#End Region

    ''' <summary>
    ''' SimConnect messages arrive as WM_USER_SIMCONNECT. ReceiveMessage dispatches them to the
    ''' registered handlers on the UI thread, and every other message goes to the base window
    ''' procedure.
    ''' </summary>
    Protected Overrides Sub DefWndProc(ByRef m As Message)
        'Listen for operating system messages.
        Try
            Select Case m.Msg
                Case WM_USER_SIMCONNECT
                    If sc IsNot Nothing Then sc.ReceiveMessage()
                Case Else
                    MyBase.DefWndProc(m)
            End Select

        Catch exc As Exception
            ExMessage("Exception in DefWndProc", exc.Message, m.ToString, True)
        End Try
    End Sub

End Class
