' Decides, on each call, an integer state for every active light object and sends it to the
' simulator through SimConnect. Each state is written only when it differs from the value cached
' in the row's LastValue. ControlLights drives the pass using a phase counter nMod and the shared
' tick counter nTicks_20ms. It relies on SeparationPlanes to test whether the eyepoint falls
' inside a light's vertical and horizontal visibility limits, and on Control_PAPI_VASI for
' glide-slope colours. Different light types refresh only on particular nMod values, so the work
' is spread across calls.
Imports LockheedMartin.Prepar3D.SimConnect

Friend Module Control
    Friend Sub ControlLights(nMod As Integer)

        Dim nState As Long, nFlags As Long, nTime As Integer, nEnd As Integer, nLight As Integer, nApp_Runway As Integer
        Dim bVASI As Boolean, bFlash As Boolean, bIsDusk As Boolean
        Dim nAircraft As Integer = 0, nPanel As Integer = 0
        Dim simObj As SimObject

        If sc Is Nothing Then Exit Sub
        Try

            ' VASI units refresh only when nMod is a multiple of 6.
            nApp_Runway = nMod Mod 6
            ' Fixed at True, so each "And CLng(bIsDusk)" becomes And -1 and leaves the flags
            ' unchanged.
            bIsDusk = True

            ' Mod binds tighter than <<, so this is a 3-bit block starting at bit (tick mod 24);
            ' at tick mod 24 = 5 it covers bits 5 to 7.
            nAircraft = 7 << nTicks_20ms Mod 24
            ' Wraps bits 24 and 25 back to bits 0 and 1; at tick mod 24 = 23 the set bits are 23,
            ' 24, 25, 0 and 1, making a circular 24-position chaser.
            nAircraft = nAircraft Or (nAircraft And &H3000000) >> 24

            For Each row In listActive
                nLight = row.Index_SimObject
                simObj = listSimObjects(nLight)

                With simObj
                    ' Rows with ID 0 or below are never written; inactive rows are forced to 0.
                    If row.ID > 0 Then
                        If .Active Then

                            ' -1 means nothing is sent this pass.
                            nState = -1
                            nFlags = 0

                            Select Case (.Type)
                                Case 1   ' runway
                                    nFlags = 1
                                    nState = nFlags And CLng(bIsDusk)
                                Case 2   ' threshold
                                    ' Thresholds show 1 when inside the visibility planes and 2
                                    ' otherwise, refreshed only when nMod is 16.
                                    If nMod = 16 Then
                                        If SeparationPlanes(simObj) Then
                                            nFlags = 1
                                        Else
                                            nFlags = 2
                                        End If
                                        nState = nFlags And CLng(bIsDusk)
                                    End If
                                Case 3, 4    ' sequence approach
                                    If nMod = 40 Then
                                        ' CInt(True) is -1, so visible gives 255 and hidden gives
                                        ' 0.
                                        nFlags = CInt(SeparationPlanes(simObj)) And &HFF
                                        nState = nFlags And CLng(bIsDusk)
                                    End If
                                Case 6, 7   ' taxiway edge & centerline
                                    ' With visible = -1, the result is the light's SeqNum bit of
                                    ' the chaser, so each light is lit for 3 consecutive ticks out
                                    ' of 24.
                                    nFlags = CInt(SeparationPlanes(simObj)) And nAircraft >> .SeqNum And 1
                                    nState = nFlags And CLng(bIsDusk)
                                Case 5   ' ground approach
                                    bVASI = .GSType <> "" AndAlso CInt(.GSType) = enumGSType.T4HIGH_T2LOW
                                    ' Comparisons bind before And, and And before Or: VASI units
                                    ' update on nMod mod 6 = 0, other approach units on nMod mod 4
                                    ' = 2.
                                    If bVASI And nApp_Runway = 0 Or Not bVASI And nMod Mod 4 = 2 Then
                                        nFlags = CInt(SeparationPlanes(simObj)) And Control_PAPI_VASI(simObj, row)
                                        nState = nFlags
                                    End If
                                Case 8   ' Plane Spin (was Omni Flash)
                                    If nMod = 8 Or nMod = 32 Then   ' 2 pairs
                                        ' nMod 8 gives panel 1 and nMod 32 gives panel 2.
                                        nPanel = nMod \ 24 + 1
                                        nFlags = CInt(SeparationPlanes(simObj)) And nPanel
                                        nState = nFlags
                                    End If
                                Case 10 ' Beacon_Strobe
                                    ' Daytime strobes take bit 1 of the chaser shifted by SeqNum.
                                    If .Beacon_Strobe_Freq > 0 And fTOD = 1 Then
                                        ' daytime Strobes
                                        nFlags = nAircraft >> .SeqNum
                                        nState = nFlags And 2
                                    Else
                                        ' beacons at Night or nighttime Strobes
                                        If .Duration_Flash = 0 Then
                                            bFlash = True
                                        Else
                                            ' Time within the sequence in milliseconds, since each
                                            ' tick is 20 ms.
                                            nTime = nTicks_20ms * 20 Mod .Duration_Seq
                                            If nTime > .Random Then
                                                bFlash = nTime < .Random + .Duration_Flash
                                            Else
                                                ' The flash window can wrap past the sequence end;
                                                ' with Duration_Seq 1000, Random 900 and
                                                ' Duration_Flash 200, nEnd is 1100, so nTime below
                                                ' 100 also flashes.
                                                nEnd = .Random + .Duration_Flash
                                                If nEnd > .Duration_Seq Then
                                                    bFlash = nTime < nEnd - .Duration_Seq
                                                Else : bFlash = False
                                                End If
                                            End If
                                        End If
                                        nFlags = CInt(bFlash) And 1
                                        ' AlwaysOn bypasses the dusk gate.
                                        nState = nFlags And CLng(If(.AlwaysOn, True, bIsDusk))
                                    End If
                                Case 9   ' obstruction
                                    nFlags = 1
                                    nState = nFlags And CLng(bIsDusk)
                            End Select
                        Else : nState = 0
                        End If

                        If nState <> -1 Then
                            ' Sending only on change avoids a SimConnect call every pass for
                            ' unchanged lights.
                            If nState <> row.LastValue Then
                                row.LastValue = nState
                                sc.SetDataOnSimObject(Struct_ID.Flags, row.ID, SIMCONNECT_DATA_SET_FLAG.DEFAULT, nState)
                            End If
                        End If
                    End If
                End With
            Next

        Catch ex As Exception
            ' Failures, including CInt on a non-numeric GSType, are reported only while the
            ' simulator runs.
            If MainPanel.bSimRunning Then ExMessage("", "Exception in Control", ex.Message, True)
        End Try

    End Sub

    ''' <summary>
    ''' Returns whether the eyepoint lies within the light's vertical elevation limit and horizontal
    ''' beam width; a zero or negative spread disables that test.
    ''' </summary>
    Private Function SeparationPlanes(ByRef simobject As SimObject) As Boolean

        Dim Ang_Lon As Double, Ang_Facing As Double, Dist As Double
        Dim Dif_Lat As Double = nEyepoint_Lat - simobject.Lat
        Dim Dif_Lon2 As Double = (nEyepoint_Lon - simobject.Lon) * nCos_Eyepoint_Lat
        Dim Dif_Alt As Double = nEyepoint_Alt_F - simobject.Alt_F

        ' For ground-relative lights, ground elevation is also subtracted from the height
        ' difference.
        If simobject.AGL Then Dif_Alt -= simobject.GroundElev

        If simobject.Spread_V > 0 Then
            Dist = Math.Sqrt(Dif_Lat * Dif_Lat + Dif_Lon2 * Dif_Lon2) * 20890067.59995093   ' convert to feet
            ' Spread_V is compared to height over ground distance; directly overhead with positive
            ' height gives +Infinity and hides the light.
            If simobject.Spread_V > 0 AndAlso Dif_Alt / Dist > simobject.Spread_V Then Return False
        End If

        If simobject.Spread_H > 0 Then  ' Spread_H <= 0 means: 360 degrees
            If Dif_Lat <> 0 Then
                ' Bearing from the light to the eye, measured from north toward east; adding pi
                ' handles eyes south of the light.
                Ang_Lon = Math.Atan(Dif_Lon2 / Dif_Lat)
                If Dif_Lat < 0 Then Ang_Lon += Math.PI
            Else
                If Dif_Lon2 >= 0 Then
                    Ang_Lon = Math.PI / 2
                Else : Ang_Lon = -Math.PI / 2
                End If
            End If

            ' Calculate angle between facing direction and angle between eye and light

            Ang_Facing = Ang_Lon - simobject.Facing

            ' One wrap brings the difference back toward the -pi..pi range before the width test.
            If Ang_Facing > Math.PI Then
                Ang_Facing -= 2 * Math.PI
            ElseIf Ang_Facing < -Math.PI Then
                Ang_Facing += 2 * Math.PI
            End If
            ' Spread_H is the full beam width, so half is allowed on each side of Facing.
            Return Math.Abs(Ang_Facing) < simobject.Spread_H / 2
        Else : Return True
        End If

    End Function

    ''' <summary>
    ''' Returns the unit's state bits from the tangent of the eye's elevation angle, or 0 when the
    ''' eye is above Spread_V or exactly over the unit.
    ''' </summary>
    Private Function Control_PAPI_VASI(ByRef simobject As SimObject, ByRef active As Active) As Integer

        Dim Radius As Double, Height As Double, Dif_Alt As Double
        Dim Dif_Lat As Double, Dif_Lon As Double
        Dim nWhites As Integer = 0

        Dif_Lat = nEyepoint_Lat - simobject.Lat
        Dif_Lon = (nEyepoint_Lon - simobject.Lon) * nCos_Eyepoint_Lat   ' accounts for meridian convergence
        Dif_Alt = nEyepoint_Alt_F - simobject.Alt_F
        If simobject.AGL Then Dif_Alt -= simobject.GroundElev

        Radius = Math.Sqrt(Dif_Lat * Dif_Lat + Dif_Lon * Dif_Lon) * 20890067.59995093   ' convert to feet
        If Radius = 0 Then Return 0
        Height = Dif_Alt / Radius

        ' For VASI, above Tan_GS_Hi the result alternates 1 and 0 from LastValue; above Tan_GS it
        ' gives 1; above Tan_GS_Lo it gives 2; below that it alternates 2 and 0.
        If simobject.Spread_V = 0 OrElse Height < simobject.Spread_V Then   ' no max angle OR airplane less than max.

            If simobject.GSType <> "" AndAlso CInt(simobject.GSType) = enumGSType.T4LOW_T2HIGH Then   ' PAPI
                ' PAPI gives 1 above Tan_GS_Hi, 2 between the limits and 4 below Tan_GS_Lo.
                If Height > simobject.Tan_GS_Hi Then nWhites = 1 Else If Height > simobject.Tan_GS_Lo Then nWhites = 2 Else nWhites = 4
            ElseIf simobject.GSType <> "" AndAlso CInt(simobject.GSType) = enumGSType.T4HIGH_T2LOW Then   ' VASI
                ' At the edge of Tan_GS_Hi it toggles red-green heavily, this reduces that effect.  It could also be fixed with a hysteresis...
                If Height > simobject.Tan_GS_Hi Then nWhites = CInt(active.LastValue) And 1 Xor 1 Else If Height > simobject.Tan_GS Then nWhites = 1 Else If Height > simobject.Tan_GS_Lo Then nWhites = 2 Else nWhites = CInt(active.LastValue) And 2 Xor 2
            Else
                ' Units without a glide-slope type show 1 above Tan_GS, else 2.
                If Height > simobject.Tan_GS Then nWhites = 1 Else nWhites = 2
            End If
        Else : nWhites = 0
        End If

        Return nWhites

    End Function

    ''' <summary>
    ''' Returns True while the tick within a durationSeq-second cycle lies from n to n+durationFlash
    ''' inclusive; durationSeq 0 makes Mod divide by zero.
    ''' </summary>
    Private Function Flash(simobject As SimObject, durationSeq As Integer, durationFlash As Integer) As Boolean

        Dim d As Integer = durationSeq * 50   ' scaleFactor is 50 per sec...
        ' Example: durationSeq 1 gives 50 ticks, 50 Mod 8 is 2, so SeqNum 3 starts its flash at
        ' tick 6.
        Dim n As Integer = (d Mod 8) * simobject.SeqNum
        d = nTicks_20ms Mod d
        If d < n Then Return False
        If d > n + durationFlash Then Return False
        Return True

    End Function

End Module
