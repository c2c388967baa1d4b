' Stand-in for the simulator's managed SimConnect client, with only the members the program uses.
' The simulator is a host program and is not rebuilt here: this plain replacement takes the
' simulated world from a text file of name=value lines (its path in the environment variable
' SIMCONNECT_STATE), answers the program's calls from that file and prints one line for each
' change the program makes to the simulated world.
Imports System.IO
Imports System.Reflection

Public Enum SIMCONNECT_DATATYPE
    INT32
    INT64
    FLOAT64
    LATLONALT
End Enum

Public Enum SIMCONNECT_PERIOD
    VISUAL_FRAME
    SECOND
End Enum

Public Enum SIMCONNECT_DATA_REQUEST_FLAG
    [DEFAULT]
    CHANGED
End Enum

Public Enum SIMCONNECT_DATA_SET_FLAG
    [DEFAULT]
End Enum

Public Enum SIMCONNECT_EVENT_FLAG
    GROUPID_IS_PRIORITY
End Enum

Public Enum SIMCONNECT_GROUND_INFO_LATLON_FORMAT
    RADIANS
End Enum

Public Enum SIMCONNECT_GROUND_INFO_ALT_FORMAT
    FEET
End Enum

Public Enum SIMCONNECT_GROUND_INFO_SOURCE_FLAG
    TERRAIN
End Enum

Public Structure SIMCONNECT_DATA_LATLONALT
    Public Latitude As Double
    Public Longitude As Double
    Public Altitude As Double
End Structure

Public Structure SIMCONNECT_DATA_INITPOSITION
    Public Latitude As Double
    Public Longitude As Double
    Public Altitude As Double
    Public Heading As Double
    Public OnGround As UInteger
End Structure

Public Structure SIMCONNECT_DATA_GROUND_INFO
    Public fAlt As Double
    Public bIsValid As UInteger
End Structure

Public Class SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_OPEN
    Inherits SIMCONNECT_RECV
End Class

Public Class SIMCONNECT_RECV_EXCEPTION
    Inherits SIMCONNECT_RECV
    Public dwException As UInteger
    Public dwSendID As UInteger
    Public dwIndex As UInteger
End Class

Public Class SIMCONNECT_RECV_SIMOBJECT_DATA
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public dwData As Object()
End Class

Public Class SIMCONNECT_RECV_ASSIGNED_OBJECT_ID
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public dwObjectID As UInteger
End Class

Public Class SIMCONNECT_RECV_EVENT_BASE
    Inherits SIMCONNECT_RECV
    Public uEventID As UInteger
End Class

Public Class SIMCONNECT_RECV_EVENT
    Inherits SIMCONNECT_RECV_EVENT_BASE
    Public dwData As UInteger
End Class

Public Class SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE
    Inherits SIMCONNECT_RECV_EVENT
End Class

Public Class SIMCONNECT_RECV_GROUND_INFO
    Inherits SIMCONNECT_RECV
    Public dwRequestID As UInteger
    Public rgData As Object()
End Class

Public Class SimConnect
    Implements IDisposable

    Public Const SIMCONNECT_OBJECT_ID_USER As UInteger = 0
    ' The exception number sent for a call that names an object the simulator does not hold.
    Private Const UNRECOGNIZED_ID As UInteger = 3

    Public Event OnRecvOpen(sender As SimConnect, data As SIMCONNECT_RECV_OPEN)
    Public Event OnRecvQuit(sender As SimConnect, data As SIMCONNECT_RECV)
    Public Event OnRecvException(sender As SimConnect, data As SIMCONNECT_RECV_EXCEPTION)
    Public Event OnRecvSimobjectData(sender As SimConnect, data As SIMCONNECT_RECV_SIMOBJECT_DATA)
    Public Event OnRecvAssignedObjectId(sender As SimConnect, data As SIMCONNECT_RECV_ASSIGNED_OBJECT_ID)
    Public Event OnRecvEvent(sender As SimConnect, data As SIMCONNECT_RECV_EVENT)
    Public Event OnRecvGroundInfo(sender As SimConnect, data As SIMCONNECT_RECV_GROUND_INFO)
    Public Event OnRecvEventObjectAddremove(sender As SimConnect, data As SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE)

    Private Class DataRequest
        Public RequestID As UInteger
        Public DefineID As UInteger
        Public bChangedOnly As Boolean
        Public Last As Object
    End Class

    Private Shared ReadOnly miWndProc As MethodInfo = GetType(Control).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)

    ' One lock guards everything below: the state file is read again on a timer thread.
    Private ReadOnly gate As New Object
    Private ReadOnly sStatePath As String
    Private ReadOnly hWnd As IntPtr
    Private ReadOnly nUserMessage As Integer
    Private ReadOnly target As Control
    Private ReadOnly tmrRead As Threading.Timer
    Private ReadOnly listReplies As New List(Of Action)
    Private state As Dictionary(Of String, String)
    Private ReadOnly dictDefinitions As New Dictionary(Of UInteger, List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE)))
    Private ReadOnly dictStructs As New Dictionary(Of UInteger, Type)
    Private ReadOnly listRequests As New List(Of DataRequest)
    Private ReadOnly dictSystemEvents As New Dictionary(Of String, UInteger)
    Private ReadOnly dictClientEvents As New Dictionary(Of UInteger, String)
    Private ReadOnly dictObjects As New Dictionary(Of UInteger, String)
    Private nNextObjectID As UInteger = 1
    Private nSendID As UInteger = 0
    Private bQuit As Boolean = False

    Public Sub New(szName As String, hWnd As IntPtr, UserEventWin32 As UInteger, hEventHandle As Threading.WaitHandle, ConfigIndex As UInteger)
        ' Without a state file there is no simulator, and the connection fails as it would then.
        sStatePath = Environment.GetEnvironmentVariable("SIMCONNECT_STATE")
        ' The real managed client throws a COMException when no simulator answers; this stub
        ' throws FileNotFoundException instead.
        If String.IsNullOrEmpty(sStatePath) OrElse Not File.Exists(sStatePath) Then
            Throw New FileNotFoundException("No simulator: the state file named by SIMCONNECT_STATE is missing.", sStatePath)
        End If
        state = ReadState()
        Me.hWnd = hWnd
        nUserMessage = CInt(UserEventWin32)
        target = Control.FromHandle(hWnd)
        Post(Sub() RaiseEvent OnRecvOpen(Me, New SIMCONNECT_RECV_OPEN))
        tmrRead = New Threading.Timer(AddressOf ReadAgain, Nothing, 1000, 1000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        tmrRead.Dispose()
        SyncLock gate
            bQuit = True
            listReplies.Clear()
        End SyncLock
    End Sub

    ''' <summary>Raises, on the caller's thread, every reply queued since the last call.</summary>
    Public Sub ReceiveMessage()
        Dim replies As Action()
        SyncLock gate
            replies = listReplies.ToArray
            listReplies.Clear()
        End SyncLock
        For Each reply In replies
            reply()
        Next
    End Sub

#Region "Definitions and subscriptions"
    ''' <summary>
    ''' UnitsName, fEpsilon and DatumID are ignored here, so each value reaches the program as
    ''' written in the state file, where the real client converts each datum to the units named.
    ''' </summary>
    Public Sub AddToDataDefinition(DefineID As [Enum], DatumName As String, UnitsName As String, DatumType As SIMCONNECT_DATATYPE, fEpsilon As Single, DatumID As UInteger)
        SyncLock gate
            Dim nDefine As UInteger = Convert.ToUInt32(DefineID)
            If Not dictDefinitions.ContainsKey(nDefine) Then dictDefinitions(nDefine) = New List(Of KeyValuePair(Of String, SIMCONNECT_DATATYPE))
            dictDefinitions(nDefine).Add(New KeyValuePair(Of String, SIMCONNECT_DATATYPE)(DatumName, DatumType))
        End SyncLock
    End Sub

    Public Sub RegisterDataDefineStruct(Of T)(dwID As [Enum])
        SyncLock gate
            dictStructs(Convert.ToUInt32(dwID)) = GetType(T)
        End SyncLock
    End Sub

    Public Sub SubscribeToSystemEvent(EventID As [Enum], SystemEventName As String)
        SyncLock gate
            dictSystemEvents(SystemEventName) = Convert.ToUInt32(EventID)
            If SystemEventName = "Sim" Then SendEvent("Sim", CUInt(Value("Sim")))
        End SyncLock
    End Sub

    Public Sub MapClientEventToSimEvent(EventID As [Enum], EventName As String)
        SyncLock gate
            dictClientEvents(Convert.ToUInt32(EventID)) = EventName
        End SyncLock
    End Sub

    ''' <summary>
    ''' ObjectID, origin, interval and limit are ignored, so every request is answered from the one
    ''' state file, unlike the real client, which answers for the object named.
    ''' </summary>
    Public Sub RequestDataOnSimObject(RequestID As [Enum], DefineID As [Enum], ObjectID As UInteger, Period As SIMCONNECT_PERIOD, Flags As SIMCONNECT_DATA_REQUEST_FLAG, origin As UInteger, interval As UInteger, limit As UInteger)
        SyncLock gate
            ' Both periods are answered now and after each read of the state file.
            Dim request As New DataRequest With {.RequestID = Convert.ToUInt32(RequestID), .DefineID = Convert.ToUInt32(DefineID),
                                                 .bChangedOnly = Flags = SIMCONNECT_DATA_REQUEST_FLAG.CHANGED}
            listRequests.Add(request)
            Answer(request)
        End SyncLock
    End Sub
#End Region

#Region "Simulated objects"
    ''' <summary>
    ''' Any container title is accepted and gets the next number from 1, where the real client fails
    ''' the create for a title it cannot find.
    ''' </summary>
    Public Sub AICreateSimulatedObject(szContainerTitle As String, InitPos As SIMCONNECT_DATA_INITPOSITION, RequestID As [Enum])
        SyncLock gate
            Dim nObject As UInteger = nNextObjectID
            Dim reply As New SIMCONNECT_RECV_ASSIGNED_OBJECT_ID With {.dwRequestID = Convert.ToUInt32(RequestID), .dwObjectID = nObject}
            nNextObjectID += 1UI
            dictObjects(nObject) = szContainerTitle
            Log("create", nObject, $"Lat={InitPos.Latitude} Lon={InitPos.Longitude} Alt={InitPos.Altitude} Hdg={InitPos.Heading} OnGround={InitPos.OnGround}")
            Post(Sub() RaiseEvent OnRecvAssignedObjectId(Me, reply))
        End SyncLock
    End Sub

    Public Sub AIRemoveObject(ObjectID As UInteger, RequestID As [Enum])
        SyncLock gate
            If Known(ObjectID) Then
                Log("remove", ObjectID, "")
                dictObjects.Remove(ObjectID)
                Dim nEvent As UInteger
                If dictSystemEvents.TryGetValue("ObjectRemoved", nEvent) Then
                    Post(Sub() RaiseEvent OnRecvEventObjectAddremove(Me, New SIMCONNECT_RECV_EVENT_OBJECT_ADDREMOVE With {.uEventID = nEvent, .dwData = ObjectID}))
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Nothing is stored and only the definition's first datum is named in the log, while the real
    ''' client sets the data on the object.
    ''' </summary>
    Public Sub SetDataOnSimObject(DefineID As [Enum], ObjectID As UInteger, Flags As SIMCONNECT_DATA_SET_FLAG, pDataSet As Object)
        SyncLock gate
            If Known(ObjectID) Then Log("set", ObjectID, dictDefinitions(Convert.ToUInt32(DefineID))(0).Key & "=" & pDataSet.ToString)
        End SyncLock
    End Sub

    Public Sub AISetGroundClamp(ObjectID As UInteger, bGroundClamp As Boolean)
        SyncLock gate
            If Known(ObjectID) Then Log("clamp", ObjectID, bGroundClamp.ToString)
        End SyncLock
    End Sub

    ''' <summary>
    ''' GroupID and Flags are ignored and the event is only logged, where the real client sends the
    ''' event to the object.
    ''' </summary>
    Public Sub TransmitClientEvent(ObjectID As UInteger, EventID As [Enum], dwData As UInteger, GroupID As [Enum], Flags As SIMCONNECT_EVENT_FLAG)
        SyncLock gate
            If Known(ObjectID) Then Log("event", ObjectID, dictClientEvents(Convert.ToUInt32(EventID)) & "=" & dwData.ToString)
        End SyncLock
    End Sub

    ''' <summary>Every point has the terrain height of the state file's Ground Altitude.</summary>
    Public Sub RequestGroundInfo(RequestID As [Enum], minLat As Double, minLon As Double, minAlt As Double, maxLat As Double, maxLon As Double, maxAlt As Double,
                                 dwGridWidth As UInteger, dwGridHeight As UInteger, eLatLonFormat As SIMCONNECT_GROUND_INFO_LATLON_FORMAT,
                                 eAltFormat As SIMCONNECT_GROUND_INFO_ALT_FORMAT, eSourceFlags As SIMCONNECT_GROUND_INFO_SOURCE_FLAG)
        ' The grid size and bounds are ignored and a single value comes back, where the real
        ' client answers with one value for each point of the grid.
        SyncLock gate
            Dim sAlt As String = Text(state, "Ground Altitude")
            Dim info As New SIMCONNECT_DATA_GROUND_INFO With {.fAlt = Val(sAlt), .bIsValid = If(sAlt = "", 0UI, 1UI)}
            Dim reply As New SIMCONNECT_RECV_GROUND_INFO With {.dwRequestID = Convert.ToUInt32(RequestID), .rgData = {info}}
            Console.WriteLine($"ground request {reply.dwRequestID} Lat={minLat} Lon={minLon} Alt={info.fAlt} Valid={info.bIsValid}")
            Post(Sub() RaiseEvent OnRecvGroundInfo(Me, reply))
        End SyncLock
    End Sub

    ' An object call that names an unknown object is answered with an exception.
    Private Function Known(ObjectID As UInteger) As Boolean
        nSendID += 1UI
        If dictObjects.ContainsKey(ObjectID) Then Return True
        Dim reply As New SIMCONNECT_RECV_EXCEPTION With {.dwException = UNRECOGNIZED_ID, .dwSendID = nSendID, .dwIndex = 1}
        Post(Sub() RaiseEvent OnRecvException(Me, reply))
        Return False
    End Function

    Private Sub Log(sAction As String, ObjectID As UInteger, sValues As String)
        Console.WriteLine($"{sAction} {ObjectID} ({dictObjects(ObjectID)}) {sValues}")
    End Sub
#End Region

#Region "State file"
    Private Function ReadState() As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each sLine As String In File.ReadAllLines(sStatePath)
            Dim i As Integer = sLine.IndexOf("="c)
            If i > 0 Then dict(sLine.Substring(0, i).Trim) = sLine.Substring(i + 1).Trim
        Next
        Return dict
    End Function

    Private Shared Function Text(dict As Dictionary(Of String, String), sName As String) As String
        Dim s As String = ""
        Return If(dict.TryGetValue(sName, s), s, "")
    End Function

    ' Val reads decimals with a point and &H hexadecimal alike; a missing value reads 0.
    Private Function Value(sName As String) As Double
        Return Val(Text(state, sName))
    End Function

    ' Once a second: the file is read again and every change is sent on.
    Private Sub ReadAgain(o As Object)
        Dim old As Dictionary(Of String, String)
        SyncLock gate
            If bQuit Then Return
            old = state
            Try
                state = ReadState()
            Catch ex As IOException
                Return
            End Try

            If Value("Quit") = 1 Then
                bQuit = True
                Post(Sub() RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV))
                Return
            End If
            If Value("Sim") <> Val(Text(old, "Sim")) Then SendEvent("Sim", CUInt(Value("Sim")))
            If Text(state, "Active Eyepoint LLA") <> Text(old, "Active Eyepoint LLA") Then SendEvent("PositionChanged", 0)
            For Each request In listRequests
                Answer(request)
            Next
        End SyncLock
    End Sub

    ' Fills the structure registered for the request's definition, field by field in datum order.
    Private Sub Answer(request As DataRequest)
        ' Held as ValueType: an Object variable would hand SetValue a copy of the structure.
        Dim data As ValueType = CType(Activator.CreateInstance(dictStructs(request.DefineID)), ValueType)
        Dim fields As FieldInfo() = data.GetType.GetFields.OrderBy(Function(f) f.MetadataToken).ToArray
        Dim datums = dictDefinitions(request.DefineID)
        For i As Integer = 0 To Math.Min(fields.Length, datums.Count) - 1
            If datums(i).Value = SIMCONNECT_DATATYPE.LATLONALT Then
                Dim parts As String() = (Text(state, datums(i).Key) & ",,").Split(","c)
                fields(i).SetValue(data, New SIMCONNECT_DATA_LATLONALT With {.Latitude = Val(parts(0)), .Longitude = Val(parts(1)), .Altitude = Val(parts(2))})
            Else
                fields(i).SetValue(data, Convert.ChangeType(Value(datums(i).Key), fields(i).FieldType))
            End If
        Next
        If request.bChangedOnly AndAlso data.Equals(request.Last) Then Return
        request.Last = data
        Post(Sub() RaiseEvent OnRecvSimobjectData(Me, New SIMCONNECT_RECV_SIMOBJECT_DATA With {.dwRequestID = request.RequestID, .dwData = {data}}))
    End Sub

    Private Sub SendEvent(sName As String, dwData As UInteger)
        Dim nEvent As UInteger
        If dictSystemEvents.TryGetValue(sName, nEvent) Then
            Post(Sub() RaiseEvent OnRecvEvent(Me, New SIMCONNECT_RECV_EVENT With {.uEventID = nEvent, .dwData = dwData}))
        End If
    End Sub
#End Region

    ' Queues a reply and posts the user message to the window, whose handler then calls
    ' ReceiveMessage on its own thread.
    Private Sub Post(reply As Action)
        SyncLock gate
            listReplies.Add(reply)
        End SyncLock
        If target IsNot Nothing AndAlso target.IsHandleCreated Then
            ' The real client posts the user message through Windows; here WndProc is called by
            ' reflection on the window's thread, and with a zero handle no message is sent, so
            ' replies wait until ReceiveMessage is called.
            target.BeginInvoke(New MethodInvoker(Sub() miWndProc.Invoke(target, {Message.Create(hWnd, nUserMessage, IntPtr.Zero, IntPtr.Zero)})))
        End If
    End Sub

End Class
