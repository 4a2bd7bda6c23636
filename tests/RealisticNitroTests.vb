Imports System.Drawing
Imports System.IO
Imports System.Text.RegularExpressions
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Xunit

' The stand-in's state and the console are shared, so the tests stay in one class.
Public Class RealisticNitroTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so this field starts fresh every time, but the
    ''' stub's Shared asset and effect sets carry over between tests.
    ''' </summary>
    Private m_FX As New LoopedPTFX("core", "fx", Nothing)

    Private Shared Function Calls(action As Action) As String
        Dim output As New StringWriter()
        Console.SetOut(output)
        action()
        Return output.ToString()
    End Function

    <Fact>
    Public Sub NitroBurnsOnlyInAVehicleWithSprintHeld()
        ' The five frames run as follows. Frame 1 has no vehicle, so nothing starts. Frame 2
        ' starts the flame and frame 3 sends nothing because it is still running. Frame 4 releases
        ' Sprint and stops it, and frame 5 starts it again. This gives two starts, and the abort
        ' at the end adds the second STOP.
        Console.SetIn(New StringReader("Sprint" & vbLf & "vehicle Sprint" & vbLf & "vehicle Sprint" & vbLf & "vehicle" & vbLf & "vehicle Sprint"))
        Dim output As String = Calls(Sub() Script.Main({GetType(Nitro).Assembly.Location}))
        ' The 1s in the pattern include the scale and the index that the stub gives the "exhaust"
        ' bone.
        Assert.Equal(2, Regex.Matches(output, "_BONE veh_nitrous, GTA.Vehicle, 0, 0, 0, 0, 0, 0, 1, 1,").Count)
        Assert.Equal(2, Regex.Matches(output, "STOP_").Count)
        ' Aborted removes and then unloads, so the asset release is the final call printed.
        Assert.EndsWith("REMOVE_NAMED_PTFX_ASSET veh_xs_vehicle_mods", output.TrimEnd())
    End Sub

    ''' <summary>
    ''' Calls redirects Console output to a fresh StringWriter, runs the action and returns
    ''' everything the stub natives printed meanwhile. Console stays pointed at that writer
    ''' afterwards.
    ''' </summary>
    <Fact>
    Public Sub LoadAndUnloadOnlyWhenLoaded()
        m_FX.Load()
        Assert.True(m_FX.IsLoaded)
        m_FX.Unload()
        Assert.False(m_FX.IsLoaded)
        ' A second Unload on an asset already unloaded must print no release.
        Assert.DoesNotContain("REMOVE", Calls(AddressOf m_FX.Unload))
    End Sub

    <Fact>
    Public Sub StartOnEntityOnceWhileTracked()
        ' Exists on an effect that never started sends no native call.
        Assert.Equal("", Calls(Sub() Assert.False(m_FX.Exists)))
        Assert.Contains("_ENTITY fx, GTA.Vehicle, 0, 0, 0, 0, 0, 0, 2, 0, 0, 1", Calls(Sub() m_FX.Start(New Vehicle(), 2)))
        Assert.True(m_FX.Exists)
        ' Starting again while the first effect still exists sends nothing.
        Assert.Equal("", Calls(Sub() m_FX.Start(New Vehicle(), 2)))
    End Sub

    <Fact>
    Public Sub StartAtCoordinates()
        Assert.Contains("_AT_COORD fx, 1, 2, 3, 0, 0, 90, 0.5, 0, 0, 0, 0", Calls(Sub() m_FX.Start(New Vector3 With {.X = 1, .Y = 2, .Z = 3}, 0.5F, New Vector3 With {.Z = 90})))
    End Sub

    <Fact>
    Public Sub SetColorSendsColourAndAlpha()
        m_FX.Start(Vector3.Zero, 1)
        ' FromArgb(255, 0, 51) gives red 255, green 0 and blue 51. Each is divided by 255, giving
        ' 1, 0 and 0.2.
        Dim output As String = Calls(Sub() m_FX.SetColor(Color.FromArgb(255, 0, 51), 0.5F))
        Assert.Contains($"_COLOUR {m_FX.Handle}, 1, 0, 0.2, False", output)
        Assert.Contains($"_ALPHA {m_FX.Handle}, 0.5", output)
    End Sub

    <Fact>
    Public Sub RemoveInRangeLeavesTheFarEffect()
        Dim far As New LoopedPTFX("core", "fx", Nothing)
        ' At X = 3 this effect lies inside radius 10 around the origin. At X = 30, 900 exceeds 10²
        ' = 100, so the other stays.
        m_FX.Start(New Vector3 With {.X = 3}, 1)
        far.Start(New Vector3 With {.X = 30}, 1)
        Dim handle As Integer = m_FX.Handle
        m_FX.Remove(Vector3.Zero, 10)
        Assert.False([Function].Call(Of Boolean)(Hash.DOES_PARTICLE_FX_LOOPED_EXIST, handle))
        Assert.True(far.Exists)
    End Sub

    <Fact>
    Public Sub LogAppendsTimeAndMessage()
        ' The file is deleted first so that it holds only these two lines. Each line must start
        ' with a digit and end with ":" and the message.
        File.Delete(".\MoreRealisticNitro.log")
        Logger.Log("first")
        Logger.Log("second")
        Assert.Matches("^\d.+:first\r?\n\d.+:second\r?\n$", File.ReadAllText(".\MoreRealisticNitro.log"))
    End Sub
End Class
