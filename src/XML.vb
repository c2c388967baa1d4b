Module XML

    ''' <summary>
    ''' Loads every XML file in the XML folder into listAirports and listSimObjects. Only
    ''' listSimObjects is cleared, so airports from an earlier call stay and are matched by ident.
    ''' </summary>
    Friend Sub GetSimObjects()

        Dim m_Random As New Random
        Dim xmlNode3s As System.Xml.XmlNodeList
        Dim xmlDocument As New System.Xml.XmlDocument

        Dim objAirport As New Airport
        Dim objSimObject As SimObject
        Dim blnFeet As Boolean
        Dim blnLat, blnLon As Boolean
        Dim i, j As Integer
        Dim xmlNode As System.Xml.XmlNode

        'Empty the lists first
        listSimObjects.Clear()

        'Go through each XML file
        For Each StartUpFile As String In My.Computer.FileSystem.GetFiles(Application.StartupPath & "\XML", FileIO.SearchOption.SearchTopLevelOnly, "*.xml")

            ' These are reset per file, so the placement fallback for position works separately in
            ' each file.
            blnLat = False
            blnLon = False
            Try
                'Load the XML
                xmlDocument.Load(StartUpFile)

                'Make sure the xml file contains some elements
                If xmlDocument.ChildNodes.Count > 0 Then
                    'The topmost node should be AFLT
                    If xmlDocument.DocumentElement.Name.Equals("AFLT", StringComparison.OrdinalIgnoreCase) Then

                        '******************************************************
                        'Process the first node of the XML file - the Airport
                        '   node and all its child nodes and attributes

                        xmlNode = xmlDocument.DocumentElement.FirstChild
                        ' j stays -1 when the first element under AFLT is not Airport or has no
                        ' ident. The airport and SimObject steps are then skipped, and the message
                        ' at the end of this file's steps is shown.
                        j = -1

                        ' Airport, OperatingHours and PCL are matched case-sensitively, unlike the
                        ' attribute names.
                        If xmlNode.Name.Equals("Airport") Then
                            'get the airport name
                            For Each xmla As System.Xml.XmlAttribute In xmlNode.Attributes
                                If xmla.Name.Equals("ident", StringComparison.OrdinalIgnoreCase) Then
                                    ' If no name matches, or the list is empty, the loop leaves j
                                    ' at -1.
                                    For j = listAirports.Count - 1 To 0 Step -1
                                        'Search to see if airport is already in the list
                                        If listAirports.Item(j).Name.Equals(xmla.Value) Then Exit For
                                    Next
                                    'If not in the list, set index to the end of the list
                                    If j < 0 Then
                                        ' Count before Add is the index the new airport will
                                        ' occupy.
                                        j = listAirports.Count
                                        objAirport = New Airport
                                        'Add airport into list
                                        objAirport.Name = xmla.Value
                                        'Set the default DistAway to a very large number, to be calculated by dist from user's aircraft
                                        objAirport.DistAway = Double.MaxValue
                                        listAirports.Add(objAirport)

                                    End If
                                    ' This marks where this file's objects for the airport begin
                                    ' in listSimObjects, also for an ident already listed.
                                    listAirports.Item(j).SimObjects_Start = listSimObjects.Count
                                End If
                            Next

                            ' If the airport is already within listAirports then do any of the 
                            '   subsequent specific XML AIRPORT file attributes override the previous values?
                            '   (Normally only one airport per XML SimObject file but............)
                            If j >= 0 Then

                                'Now look for the attributes within the XML file for the airport object
                                '  And add them to the correct user object, in the listAirports
                                For Each xmla As System.Xml.XmlAttribute In xmlNode.Attributes

                                    If xmla.Name.Equals("lat", StringComparison.OrdinalIgnoreCase) Then
                                        ' Multiplying by pi/180 converts degrees to radians, so
                                        ' 51.5 degrees becomes 0.8988 rad.
                                        listAirports.Item(j).Lat = GetNumericPos(xmla.Value, False) * D2R
                                        blnLat = True
                                    ElseIf xmla.Name.Equals("lon", StringComparison.OrdinalIgnoreCase) Then
                                        listAirports.Item(j).Lon = GetNumericPos(xmla.Value, False) * D2R
                                        blnLon = True
                                    ElseIf xmla.Name.Equals("alt", StringComparison.OrdinalIgnoreCase) Then
                                        ' The airport altitude is taken as metres and stored in
                                        ' feet, so 100 m becomes 328.083 ft.
                                        listAirports.Item(j).Alt = (GetNumericPos(xmla.Value, False) * 3.28083)
                                    End If
                                Next
                            End If
                        End If

                        '**********************************************************************
                        'Process the child nodes of the Airport node

                        If j >= 0 Then
                            With listAirports.Item(j)

                                'The position is known when both lat and lon were given
                                .PosnKnown = .PosnKnown Or blnLat And blnLon

                                'Nodes can be one of the following:
                                '   OperatingHours, PCL
                                For Each xmlElement As System.Xml.XmlNode In xmlNode

                                    If xmlElement.Name.Equals("OperatingHours") Then
                                        'Add airport's operating hours to listAirports
                                        For Each xmla As System.Xml.XmlAttribute In xmlElement.Attributes
                                            If xmla.Name.Equals("Opens", StringComparison.OrdinalIgnoreCase) Then
                                                ' Integer.Parse throws on non-numeric text, and that
                                                ' ends the whole load.
                                                .Opens = Integer.Parse(xmla.Value)
                                            ElseIf xmla.Name.Equals("Closes", StringComparison.OrdinalIgnoreCase) Then
                                                .Closes = Integer.Parse(xmla.Value)
                                            End If
                                        Next
                                    ElseIf xmlElement.Name.Equals("PCL") Then
                                        'Add airport's PCL info to listAirports
                                        For Each xmla As System.Xml.XmlAttribute In xmlElement.Attributes
                                            If xmla.Name.Equals("Trigger", StringComparison.OrdinalIgnoreCase) Then
                                                .PCL_Trigger = xmla.Value
                                            ElseIf xmla.Name.Equals("Tune", StringComparison.OrdinalIgnoreCase) Then
                                                ' This is plain string concatenation with no numeric
                                                ' check. "123" becomes "123000".
                                                .PCL_Tune = xmla.Value & "000" 'Range in thousands is expected
                                            ElseIf xmla.Name.Equals("AutoOff", StringComparison.OrdinalIgnoreCase) Then
                                                .PCL_AutoOff = Integer.Parse(xmla.Value)
                                            End If
                                        Next
                                    End If
                                Next
                            End With

                            '*************************************************************************
                            'Now process the SimObject nodes of the XML file
                            'Load each occurrence of SimObject into listSimObjects for this airport

                            '   Make a nodelist of SimObjects, each containing position, type and state
                            xmlNode3s = xmlDocument.GetElementsByTagName("SimObject")
                            ' GetElementsByTagName searches the whole document, case-sensitively.
                            ' Every SimObject element in the file is taken, not just those under
                            ' the Airport node, and all go to airport j.
                            For Each xn3 As System.Xml.XmlNode In xmlNode3s

                                'Initialise the new simobject
                                objSimObject = New SimObject
                                ' This links the object back to its airport by index in
                                ' listAirports.
                                objSimObject.Index_AP = j
                                ' Random stays 0 unless a Flash node supplies Duration_Seq.
                                objSimObject.Random = 0

                                'Look for the Name attribute of SimObject
                                For Each xmla As System.Xml.XmlAttribute In xn3.Attributes
                                    If xmla.Name.Equals("Name", StringComparison.OrdinalIgnoreCase) Then objSimObject.Name = xmla.Value
                                Next

                                'Look for the placement and model first level child nodes within SimObject node
                                For Each xn4 As System.Xml.XmlNode In xn3.ChildNodes
                                    'Next first level child node is Placement, Model
                                    If xn4.Name.Equals("Placement", StringComparison.OrdinalIgnoreCase) Then
                                        'Placement first level child node has just the attributes Lat, Lon, Alt, AGL, Hdg
                                        For Each xmla As System.Xml.XmlAttribute In xn4.Attributes

                                            'Look for the Lat & Lon attributes within the Placement 1st level child nodes
                                            If xmla.Name.Equals("Lat", StringComparison.OrdinalIgnoreCase) Then
                                                'Placement Lat attribute value stored against SimObject
                                                objSimObject.Lat = GetNumericPos(xmla.Value, False) * D2R
                                                'If airport Lat and Lon are unknown, adopt the first occurring value in the XML file, from placement in 1st SimObject.
                                                If Not blnLat AndAlso Not listAirports.Item(j).PosnKnown Then
                                                    ' This falls back to the first SimObject placement
                                                    ' in this file. It applies only when the airport had
                                                    ' no lat/lon here and none from an earlier file.
                                                    ' blnLat then stops later objects from overriding
                                                    ' it.
                                                    listAirports.Item(j).Lat = objSimObject.Lat
                                                    blnLat = True
                                                End If
                                            ElseIf xmla.Name.Equals("Lon", StringComparison.OrdinalIgnoreCase) Then
                                                'Placement Lon attribute value stored against SimObject
                                                objSimObject.Lon = GetNumericPos(xmla.Value, False) * D2R
                                                'If airport Lat and Lon are unknown, adopt the first occurring value in the XML file, from placement in 1st SimObject.
                                                If Not blnLon AndAlso Not listAirports.Item(j).PosnKnown Then
                                                    listAirports.Item(j).Lon = objSimObject.Lon
                                                    blnLon = True
                                                End If
                                            ElseIf xmla.Name.Equals("Alt", StringComparison.OrdinalIgnoreCase) Then
                                                blnFeet = xmla.Value.EndsWith("F", StringComparison.OrdinalIgnoreCase)
                                                ' A trailing F means feet. A trailing M or no suffix
                                                ' means metres, which are converted. "30M" gives 30
                                                ' * 3.28083 = 98.42 ft, and "100F" stays 100. An
                                                ' unparsable value gives 0.
                                                If blnFeet = True Or xmla.Value.EndsWith("M", StringComparison.OrdinalIgnoreCase) Then xmla.Value = xmla.Value.Substring(0, xmla.Value.Length - 1)
                                                Double.TryParse(xmla.Value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, objSimObject.Alt_F)
                                                If blnFeet = False Then objSimObject.Alt_F *= 3.28083
                                            ElseIf xmla.Name.Equals("AGL", StringComparison.OrdinalIgnoreCase) Then
                                                ' Only "True", in any case, counts. Anything else,
                                                ' including "1", gives False.
                                                objSimObject.AGL = xmla.Value.Equals("True", StringComparison.OrdinalIgnoreCase)
                                            ElseIf xmla.Name.Equals("Hdg", StringComparison.OrdinalIgnoreCase) Then
                                                Double.TryParse(xmla.Value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, objSimObject.Hdg)
                                                ' A heading that fails to parse stays 0. Otherwise
                                                ' it is converted from degrees to radians.
                                                objSimObject.Hdg *= D2R
                                            End If
                                        Next


                                    ElseIf xn4.Name.Equals("Model", StringComparison.OrdinalIgnoreCase) Then

                                        'Model first Level Child nodes have just the attributes SimTitle and Type
                                        For Each xmla As System.Xml.XmlAttribute In xn4.Attributes

                                            If xmla.Name.Equals("SimTitle", StringComparison.OrdinalIgnoreCase) Then

                                                'Set the SimTitle for the SimObject
                                                objSimObject.Title = xmla.Value

                                            ElseIf xmla.Name.Equals("Type", StringComparison.OrdinalIgnoreCase) Then

                                                ' An unmatched Type leaves i at -1 once the loop
                                                ' ends. A matching entry gives its index in
                                                ' aModelType.
                                                For i = aModelType.Count - 1 To 0 Step -1
                                                    If xmla.Value.Equals(aModelType(i), StringComparison.OrdinalIgnoreCase) Then Exit For
                                                Next

                                                'Set the Type for the SimObject
                                                objSimObject.Type = i

                                            End If
                                        Next

                                        'Now look for the 1st level child nodes of the Model node:  ConditionalVisibility, Flash, and PAPI_VASI
                                        For Each xn5 As System.Xml.XmlNode In xn4.ChildNodes
                                            If xn5.Name.Equals("ConditionalVisibility", StringComparison.OrdinalIgnoreCase) Then
                                                'Look for ConditionalVisibility first level child nodes of the Model node
                                                For Each xmla As System.Xml.XmlAttribute In xn5.Attributes

                                                    If xmla.Name.Equals("Heading", StringComparison.OrdinalIgnoreCase) Then
                                                        Double.TryParse(xmla.Value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, objSimObject.Facing)
                                                        objSimObject.Facing *= D2R
                                                        ' This maps headings above 180 degrees into the
                                                        ' negative half. 270 degrees becomes 4.712 rad, then
                                                        ' -1.571 rad.
                                                        If objSimObject.Facing > Math.PI Then objSimObject.Facing -= 2 * Math.PI

                                                    ElseIf xmla.Name.Equals("Spread_H", StringComparison.OrdinalIgnoreCase) Then
                                                        Double.TryParse(xmla.Value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, objSimObject.Spread_H)
                                                        ' Spread_H is stored in radians, like Facing.
                                                        objSimObject.Spread_H *= D2R

                                                    ElseIf xmla.Name.Equals("Spread_V", StringComparison.OrdinalIgnoreCase) Then
                                                        Double.TryParse(xmla.Value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, objSimObject.Spread_V)
                                                        ' Spread_V goes in unconverted, like GlideSlope.
                                                        ' Angles of 90 or more skip Geography.Mytan and
                                                        ' become Double.MaxValue.
                                                        If objSimObject.Spread_V < 90.0# Then
                                                            objSimObject.Spread_V = Geography.Mytan(objSimObject.Spread_V)
                                                        Else
                                                            objSimObject.Spread_V = Double.MaxValue
                                                        End If

                                                    ElseIf xmla.Name.Equals("AlwaysOn", StringComparison.OrdinalIgnoreCase) Then
                                                        ' CBool accepts "True", "False" or numeric text such
                                                        ' as "1". Any other text throws and ends the whole
                                                        ' load.
                                                        objSimObject.AlwaysOn = CBool(xmla.Value)
                                                    ElseIf xmla.Name.Equals("PCL", StringComparison.OrdinalIgnoreCase) Then
                                                        objSimObject.PCL = CBool(xmla.Value)
                                                    End If
                                                Next


                                            ElseIf xn5.Name.Equals("Flash", StringComparison.OrdinalIgnoreCase) Then
                                                'Look for these attributes within the Flash node
                                                For Each xmla As System.Xml.XmlAttribute In xn5.Attributes
                                                    If xmla.Name.Equals("Duration_Seq", StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmla.Value, objSimObject.Duration_Seq)
                                                        'Flash random value only allocated once per simobject
                                                        objSimObject.Random = m_Random.Next(objSimObject.Duration_Seq)
                                                    ElseIf xmla.Name.Equals("Duration_Flash", StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmla.Value, objSimObject.Duration_Flash)
                                                    ElseIf xmla.Name.Equals("Flashes", StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmla.Value, objSimObject.Flashes)
                                                    ElseIf xmla.Name.Equals("SeqNum", StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmla.Value, objSimObject.SeqNum)
                                                    ElseIf xmla.Name.Equals("Seed", StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmla.Value, objSimObject.Seed)
                                                    ElseIf xmla.Name.Equals("Beacon_Strobes", StringComparison.OrdinalIgnoreCase) Then
                                                        Integer.TryParse(xmla.Value, objSimObject.Beacon_Strobe_Freq)
                                                    End If
                                                Next

                                            ElseIf xn5.Name.Equals("PAPI_VASI", StringComparison.OrdinalIgnoreCase) Then
                                                For Each xmla As System.Xml.XmlAttribute In xn5.Attributes

                                                    If xmla.Name.Equals("Slope", StringComparison.OrdinalIgnoreCase) Then
                                                        Double.TryParse(xmla.Value, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.InvariantCulture, objSimObject.GlideSlope)
                                                    ElseIf xmla.Name.Equals("Type", StringComparison.OrdinalIgnoreCase) Then
                                                        objSimObject.GSType = xmla.Value
                                                    End If

                                                    ' This is recomputed for every attribute, so the
                                                    ' final values reflect both Slope and Type whatever
                                                    ' their order in the node.
                                                    objSimObject.Tan_GS = Geography.Mytan(objSimObject.GlideSlope)
                                                    ' AndAlso keeps CInt away from an empty GSType. A
                                                    ' non-numeric Type makes CInt throw, which ends the
                                                    ' whole load. For a slope of 3, Hi and Lo are
                                                    ' computed from 3.5 and 2.5.
                                                    If objSimObject.GSType <> "" AndAlso (CInt(objSimObject.GSType) = Common.enumGSType.T4HIGH_T2LOW Or CInt(objSimObject.GSType) = Common.enumGSType.T4LOW_T2HIGH) Then
                                                        objSimObject.Tan_GS_Hi = Geography.Mytan(objSimObject.GlideSlope + 0.5)
                                                        objSimObject.Tan_GS_Lo = Geography.Mytan(objSimObject.GlideSlope - 0.5)
                                                    End If

                                                Next
                                            End If
                                        Next
                                    End If

                                Next

                                ' Objects with no Title or with Type 0 are dropped. SimObjects_End
                                ' is set to Count before Add, so it is the index of this object,
                                ' and Start..End is an inclusive range. If nothing is added, End
                                ' keeps its earlier value.
                                If objSimObject.Title <> "" And objSimObject.Type <> 0 Then
                                    listAirports.Item(j).SimObjects_End = listSimObjects.Count
                                    listSimObjects.Add(objSimObject)
                                End If

                            Next

                        Else
                            ' This is reached when j < 0.
                            MsgBox(Chr(34) & StartUpFile & Chr(34) & " does not appear to be an AFLT SimObjects XML file.")

                        End If

                    End If
                End If
            Catch ex As Exception
                MsgBox("Unable to load " & StartUpFile & vbCrLf & vbCrLf & ex.Message)
                ' Any exception ends the whole load, not just this file. Later files are never
                ' read. Objects and airports already added, including those from this file before
                ' the failure, stay in the lists.
                Exit For
            End Try
        Next

    End Sub


End Module
