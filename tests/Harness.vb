Imports System.IO
Imports System.Reflection
Imports LockheedMartin.Prepar3D.SimConnect

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the stand-in's state file, the XML folder beside the running program, and a
''' MainPanel whose 20 ms timer is stopped so that the tests run its ticks on their own thread.
''' </summary>
Friend Module Harness
    Private ReadOnly sOutput As String = AppDomain.CurrentDomain.BaseDirectory
    Private ReadOnly sStatePath As String = Path.Combine(Path.GetTempPath(), "aflt-tests-state.txt")
    ' The folder the program reads: beside the running executable, under dotnet test the test host's.
    Private ReadOnly sXmlFolder As String = Path.Combine(Application.StartupPath, "XML")
    Friend ReadOnly SampleXml As String = File.ReadAllText(Path.Combine(sOutput, "XML", "Sample.xml"))
    Private ReadOnly swLog As New StringWriter
    Private ReadOnly miTick As MethodInfo = GetType(MainPanel).GetMethod("tmr20ms_Tick", BindingFlags.NonPublic Or BindingFlags.Instance)
    Private ReadOnly fiTimer As FieldInfo = GetType(MainPanel).GetField("tmr20ms", BindingFlags.NonPublic Or BindingFlags.Instance)
    Private formOpen As MainPanel
    Private tmrMessages As Windows.Forms.Timer

    Sub New()
        Console.SetOut(TextWriter.Synchronized(swLog))
    End Sub

    ''' <summary>Writes the sample state file with the given name=value lines changed.</summary>
    Friend Sub WriteState(ParamArray changes As String())
        Dim lines = File.ReadAllLines(Path.Combine(sOutput, "state.txt")).ToList
        For Each sChange In changes
            lines.RemoveAll(Function(l) l.StartsWith(sChange.Split("="c)(0) & "="))
            lines.Add(sChange)
        Next
        File.WriteAllLines(sStatePath, lines)
        Environment.SetEnvironmentVariable("SIMCONNECT_STATE", sStatePath)
    End Sub

    ''' <summary>Leaves exactly these airport files in the program's XML folder.</summary>
    Friend Sub UseXml(ParamArray files As String())
        Directory.CreateDirectory(sXmlFolder)
        For Each sFile In Directory.GetFiles(sXmlFolder)
            File.Delete(sFile)
        Next
        For i As Integer = 0 To files.Length - 1
            File.WriteAllText(Path.Combine(sXmlFolder, "Airport" & i & ".xml"), files(i))
        Next
    End Sub

    ''' <summary>Clears the program's shared state and closes what an earlier test left open.</summary>
    Friend Sub Reset()
        If sc IsNot Nothing Then sc.Dispose()
        sc = Nothing
        If formOpen IsNot Nothing Then formOpen.Dispose()
        formOpen = Nothing
        listAirports.Clear()
        listSimObjects.Clear()
        listActive.Clear()
        For Each fi In GetType(MainPanel).GetFields(BindingFlags.NonPublic Or BindingFlags.Static)
            If TypeOf fi.GetValue(Nothing) Is IList Then CType(fi.GetValue(Nothing), IList).Clear()
        Next
        MainPanel.bSimRunning = False
        bXmit_COM1 = False
        bXmit_COM2 = False
        nTicks_20ms = 0
        swLog.GetStringBuilder.Clear()
        tmrMessages?.Dispose()
        tmrMessages = New Windows.Forms.Timer With {.Interval = 50, .Enabled = True}
        AddHandler tmrMessages.Tick, AddressOf CloseMessages
    End Sub

    ' A message box would wait for a click that no test gives, so the fault it shows would hang
    ' the test: it is closed at once.
    Private Sub CloseMessages(sender As Object, e As EventArgs)
        For Each f In Application.OpenForms.OfType(Of Form).Where(Function(x) Not TypeOf x Is MainPanel).ToArray
            f.Close()
        Next
    End Sub

    ''' <summary>Shows MainPanel connected to the stand-in and waits for the connection to open.</summary>
    Friend Function Open(ParamArray changes As String()) As MainPanel
        Reset()
        WriteState(changes)
        formOpen = New MainPanel
        formOpen.Show()
        Assert.True(Pump(Function() fiTimer.GetValue(formOpen) IsNot Nothing AndAlso MainPanel.bSimRunning))
        CType(fiTimer.GetValue(formOpen), Timers.Timer).Stop()
        Return formOpen
    End Function

    ''' <summary>
    ''' Handles the window's messages, and runs the form's ticks when one is given, until the
    ''' condition holds or 5 s have passed.
    ''' </summary>
    Friend Function Pump(condition As Func(Of Boolean), Optional form As MainPanel = Nothing) As Boolean
        Dim sw = Stopwatch.StartNew
        Do
            If form IsNot Nothing Then Tick(form)
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(5)
        Loop While sw.ElapsedMilliseconds < 5000
        Return False
    End Function

    ''' <summary>Runs the 20 ms timer's handler as one tick.</summary>
    Friend Sub Tick(form As MainPanel)
        miTick.Invoke(form, {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>Runs the tick that makes a spawn pass.</summary>
    Friend Sub Pass(form As MainPanel)
        nTicks_20ms = 47
        Tick(form)
    End Sub

    ''' <summary>Deploys the airport in range and waits until its lights stand at ground height.</summary>
    Friend Sub Deploy(form As MainPanel, nLights As Integer)
        Pass(form)
        Assert.True(Pump(Function() listAirports.Any(Function(ap) ap.ARPElev <> -1000)))
        Pass(form)
        Assert.True(Pump(Function() Standing(nLights), form))
    End Sub

    ''' <summary>Whether exactly that many lights are created and stand at ground height.</summary>
    Friend Function Standing(nLights As Integer) As Boolean
        Return listActive.Count = nLights AndAlso
               listActive.All(Function(a) a.ID > 0 AndAlso listSimObjects(a.Index_SimObject).GroundElev <> -1000)
    End Function

    ''' <summary>The lines of the stand-in's log that start with the word given.</summary>
    Friend Function Logged(sAction As String) As String()
        Return swLog.ToString.Split({vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) l.StartsWith(sAction & " ")).ToArray
    End Function

    ''' <summary>The active light of that title.</summary>
    Friend Function Lit(sTitle As String) As Active
        Return listActive.Single(Function(a) listSimObjects(a.Index_SimObject).Title = sTitle)
    End Function

    ''' <summary>Runs the action on a thread whose culture writes decimals with a comma.</summary>
    Friend Sub InCommaCulture(action As Action)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            action()
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    ''' <summary>A connection to the stand-in with no window, for the light rules.</summary>
    Friend Sub Connect()
        Reset()
        WriteState()
        sc = New SimConnect("", IntPtr.Zero, 0, Nothing, 0)
    End Sub
End Module
