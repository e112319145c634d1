' The script is built and driven as the host does it, beside the mod-menu stand-in: one test for
' each job, then the rules the jobs rest on. The game is shared, so tests run one by one.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Each test builds a fresh game and script through build, drives ticks, keys and camera by hand,
''' and checks the natives recorded, what is drawn and what is printed.
''' </summary>
Public Class SnowmanTests

    ''' <summary>
    ''' Setting a key here fixes what the native of that name answers; a value may also be a
    ''' function of the call's arguments, as in lastPlayedPlays.
    ''' </summary>
    ReadOnly answers As Dictionary(Of String, Object) = Native.Function.Answers
    ''' <summary>
    ''' The settings file sits beside the assembly holding RadicalSnowman; Loads reads it back after
    ''' the script writes its defaults.
    ''' </summary>
    ReadOnly iniFile As String = IO.Path.Combine(IO.Path.GetDirectoryName(GetType(RadicalSnowman).Assembly.Location), "RadicalSnowman.ini")
    Dim snowman As RadicalSnowman
    Dim modMenu As ModMenu

    ' A new game and the script built, with the settings file holding ini (none when Nothing).
    Private Sub build(Optional ini As String = Nothing)
        Game.Reset()
        ' Deleting first stops a settings file written by an earlier test from leaking into this
        ' one.
        IO.File.Delete(iniFile)
        If ini IsNot Nothing Then IO.File.WriteAllText(iniFile, ini)
        ' Answered True before the script is built, so the script's loading finds its animations
        ' loaded.
        answers("HAVE_ANIMS_LOADED") = True
        ' The menu is built before the script, so its "add" command is already bound when the
        ' script joins it.
        modMenu = New ModMenu()
        snowman = New RadicalSnowman()
    End Sub

    ' The first tick after the 300 ms that loading waits for.
    Private Sub loadTick()
        ' 350 ms is the 300 ms loading wait plus a 50 ms margin, so the tick that follows runs the
        ' loading step.
        Threading.Thread.Sleep(350)
        snowman.DoTick()
    End Sub

    Private Function boardOn() As GTA.Object
        build()
        loadTick()
        key(Keys.O)
        ' Single also asserts that the O press made exactly one board object.
        Return World.GetAllObjects("snowman").Single()
    End Function

    Private Sub key(k As Keys)
        ' Down then up is one whole press.
        snowman.DoKeyDown(k)
        snowman.DoKeyUp(k)
    End Sub

    Private Function calls(name As String) As List(Of Object())
        ' Returns the argument arrays of every recorded call to that native, in call order, across
        ' the whole test.
        Return Native.Function.Calls.Where(Function(c) c.Key = name).Select(Function(c) c.Value).ToList()
    End Function

    ' The forces that one tick applies to the board.
    Private Function tickForces() As List(Of Vector3)
        ' Counting the calls first lets the query skip everything recorded before this tick.
        Dim before = Native.Function.Calls.Count
        snowman.DoTick()
        ' Argument 1 of Object.ApplyForce is the force vector.
        Return Native.Function.Calls.Skip(before).Where(Function(c) c.Key = "Object.ApplyForce").Select(Function(c) CType(c.Value(1), Vector3)).ToList()
    End Function

    Private Function lastPlayed() As String
        Dim played = calls("PLAY_OBJECT_ANIM")
        ' An empty string when nothing has played, so comparisons fail instead of throwing.
        Return If(played.Count = 0, "", CStr(played.Last()(1)))
    End Function

    ' The game reports the animation the script started last as the one playing.
    Private Sub lastPlayedPlays()
        ' Only an animation whose name (argument 1) matches the latest PLAY_OBJECT_ANIM reports as
        ' playing.
        answers("IS_OBJECT_PLAYING_ANIM") = New Func(Of Object(), Object)(Function(a) CStr(a(1)) = lastPlayed())
    End Sub

    Private Function drawn() As List(Of String)
        ' A fresh Graphics per call, so Texts holds only what one frame draws.
        Dim g As New GTA.Graphics()
        snowman.DoPerFrameDrawing(g)
        Return g.Texts
    End Function

    Private Sub near(expected As Vector3, actual As Vector3)
        ' Vector comparison within a 0.001 length, because results such as -0.9 come out of float
        ' arithmetic.
        Assert.True((expected - actual).Length() < 0.001, $"{expected} <> {actual}")
    End Sub

    <Fact>
    Sub Loads()
        build()
        World.CreateObject("snowman_head", Vector3.Zero)
        snowman.DoTick()
        ' Before the 300 ms wait has passed, a tick prints nothing.
        Assert.Empty(Game.Console.Lines)
        loadTick()
        Assert.Contains("Radical Snowman mod v1.0 by PelriRia", Game.Console.Lines)
        ' The snowman_head object made before loading has been removed by the load.
        Assert.Empty(World.Objects)
        ' The script has joined the menu once, under its own GUID.
        Assert.Equal({"e0880193-0ee1-4eac-99c2-cb6d7ac07ee0"}, modMenu.Added)
        Dim ini = IO.File.ReadAllText(iniFile)
        Assert.Contains("Help=http://telmevo.blogspot.com/2014/04/how-to-customize-keyboard-controls.html", ini)
        Assert.Contains("Help=http://telmevo.blogspot.com/2014/04/how-to-customize-xbox-controlls.html", ini)
        ' With no settings file, loading writes one holding the help lines and the default O
        ' toggle key.
        Assert.Contains("hkToggleOnOff=O", ini)
    End Sub

    <Fact>
    Sub RefusesNetworkSessionsButPartyMode()
        build()
        answers("IS_NETWORK_SESSION") = True
        loadTick()
        ' In a network session without party mode, the script prints a refusal, draws a second
        ' one, writes no settings file and ignores O.
        Assert.Equal({"RadicalSnowman: You can't use this script in multiplayer because this is considered cheating."}, Game.Console.Lines)
        Assert.Equal({"RadicalSnowman: You can't use this script in this kind of MP mode, only in party mode."}, drawn())
        Assert.False(IO.File.Exists(iniFile))
        key(Keys.O)
        Assert.Empty(World.Objects)
        build()
        answers("IS_NETWORK_SESSION") = True
        ' The same session in party mode loads normally.
        answers("IS_PARTY_MODE") = True
        loadTick()
        Assert.Contains("Radical Snowman mod v1.0 by PelriRia", Game.Console.Lines)
    End Sub

    <Fact>
    Sub TogglesTheBoard()
        Dim board = boardOn()
        ' The first two arguments of the attach call are the player's character and the new board.
        Assert.Equal({Game.LocalPlayer.Character, board}, calls("ATTACH_PED_TO_OBJECT").Single().Take(2))
        Game.LocalPlayer.Character.Visible = False
        key(Keys.O)
        ' Turning off makes the character visible again, detaches it once and releases the board.
        Assert.True(Game.LocalPlayer.Character.Visible)
        Assert.Single(calls("Ped.Detach"))
        Assert.Equal(board, calls("Object.NoLongerNeeded").Single()(0))
    End Sub

    <Fact>
    Sub TogglesWithTheHotkeyOfTheSettingsFile()
        build("[hotkeys]" + vbCrLf + "hkToggleOnOff=P")
        loadTick()
        ' The file's P replaces the default O, so O now does nothing.
        key(Keys.O)
        Assert.Empty(World.Objects)
        key(Keys.P)
        Assert.Single(World.GetAllObjects("snowman"))
    End Sub

    <Fact>
    Sub RidesAlongTheCameraWithJets()
        boardOn()
        ' With the camera turned 90 degrees, holding forward pushes along -X.
        Game.GameCamera.Rotation = New Vector3(0, 0, 90)
        Game.KeysHeld.Add(GameKey.MoveForward)
        snowman.DoTick()
        near(New Vector3(-1, 0, 0), tickForces().First())
        ' Starting the jets plays one sound and two particle effects.
        Assert.Single(calls("PLAY_SOUND_FROM_OBJECT"))
        Assert.Equal(2, calls("START_PTFX_ON_OBJ_BONE").Count)
        Game.KeysHeld.Clear()
        Dim forces = tickForces()
        ' In the first tick after release, the push along -X is 0.9 instead of 1, followed by a
        ' downward force of 0.2.
        near(New Vector3(-0.9, 0, 0), forces(0))
        Assert.Equal(Vector3.WorldDown * 0.2, forces(1))
        Assert.Single(calls("STOP_SOUND"))
        Assert.Equal(2, calls("STOP_PTFX").Count)
    End Sub

    <Fact>
    Sub JumpsOnlyNearTheGround()
        boardOn()
        ' A ground answer of 0.9 counts as near the ground, and 0 as in the air, as the
        ' base-animation test shows.
        answers("GET_GROUND_Z_FOR_3D_COORD") = 0.9
        snowman.DoTick()
        key(Keys.Space)
        Assert.Equal("jump", lastPlayed())
        lastPlayedPlays()
        answers("GET_OBJECT_ANIM_CURRENT_TIME") = 0.5
        ' Halfway through the jump animation, the tick pushes straight up.
        Assert.Equal({Vector3.WorldUp}, tickForces())
        answers("GET_OBJECT_ANIM_CURRENT_TIME") = 0.8
        answers("GET_GROUND_Z_FOR_3D_COORD") = 0
        snowman.DoTick()
        Assert.Equal({Vector3.WorldDown * 0.2}, tickForces())
        Threading.Thread.Sleep(250)
        Dim jumps = calls("PLAY_OBJECT_ANIM").Count
        key(Keys.Space)
        ' In the air, Space starts no new animation, even after a 250 ms pause.
        Assert.Equal(jumps, calls("PLAY_OBJECT_ANIM").Count)
    End Sub

    <Fact>
    Sub GrabsInTheAirAndFreezesTime()
        boardOn()
        lastPlayedPlays()
        answers("GET_GROUND_Z_FOR_3D_COORD") = 0.9
        ' Attack with forward and left selects grab_5; attack with right selects grab_3.
        Game.KeysHeld.UnionWith({GameKey.Attack, GameKey.MoveForward, GameKey.MoveLeft})
        snowman.DoTick()
        ' No grab starts while near the ground.
        Assert.DoesNotContain(calls("PLAY_OBJECT_ANIM"), Function(a) CStr(a(1)).StartsWith("grab_"))
        answers("GET_GROUND_Z_FOR_3D_COORD") = 0
        Threading.Thread.Sleep(150)
        snowman.DoTick()
        Assert.Equal("grab_5", lastPlayed())
        Threading.Thread.Sleep(300)
        snowman.DoTick()
        ' Holding the grab 300 ms longer freezes time; releasing attack restores a time scale of
        ' 1.
        Assert.Equal(0, Game.TimeScale)
        Game.KeysHeld.Remove(GameKey.Attack)
        snowman.DoTick()
        Assert.Equal(1, Game.TimeScale)
    End Sub

    <Fact>
    Sub CrashesLandingEarlyInGrab3OrInWater()
        boardOn()
        lastPlayedPlays()
        ' Landing at animation time 0.85 leaves the board in place, so the second pass still finds
        ' it; landing at 0.5 crashes.
        For Each time In {0.85, 0.5}
            Assert.Single(World.GetAllObjects("snowman"))
            answers("GET_OBJECT_ANIM_CURRENT_TIME") = time
            answers("GET_GROUND_Z_FOR_3D_COORD") = 0
            Threading.Thread.Sleep(150)
            Game.KeysHeld.UnionWith({GameKey.Attack, GameKey.MoveRight})
            snowman.DoTick()
            Assert.Equal("grab_3", lastPlayed())
            Game.KeysHeld.Clear()
            answers("GET_GROUND_Z_FOR_3D_COORD") = 0.9
            snowman.DoTick()
        Next
        Assert.Single(calls("Euphoria.BeingShot.Start"))
        ' The crash starts one shot reaction and lets the character ragdoll.
        Assert.False(Game.LocalPlayer.Character.PreventRagdoll)

        key(Keys.O)
        Dim board = World.GetAllObjects("snowman").Last()
        board.Velocity = New Vector3(1, 2, 3)
        answers("IS_OBJECT_IN_WATER") = True
        snowman.DoTick()
        ' In water the character takes over the board's velocity, and two water splash effects are
        ' triggered.
        Assert.Equal(board.Velocity, Game.LocalPlayer.Character.Velocity)
        Assert.Equal(2, calls("TRIGGER_PTFX").Where(Function(a) CStr(a(0)) = "water_splash_ped").Count())
    End Sub

    <Fact>
    Sub PlaysTheBaseAnimationOfTheState()
        Dim board = boardOn()
        ' Each case gives the expected animation, the board's yaw offset from the camera, its X
        ' speed and the ground answer; for example, an offset of 30 gives turn_left and a ground
        ' of -5 gives midair.
        For Each c In {("idle", 0, 0, 0.9), ("midair", 0, 0, -5), ("turn_left", 30, 0, 0.9), ("turn_right", -30, 0, 0.9), ("idle_moving", 0, 3, 0.9)}
            board.Rotation = New Vector3(0, 0, Game.CurrentCamera.Heading - 90 - c.Item2)
            board.Velocity = New Vector3(c.Item3, 0, 0)
            answers("GET_GROUND_Z_FOR_3D_COORD") = c.Item4
            snowman.DoTick()
            Assert.Equal(c.Item1, lastPlayed())
        Next
    End Sub

    <Fact>
    Sub ChaseCameraTurnsWithinItsPitchAndStops()
        boardOn()
        snowman.DoTick()
        ' The first tick after mounting still uses the game camera; the second switches to a chase
        ' camera with a field of view of 50, attached once to the board.
        Assert.Same(Game.GameCamera, Game.CurrentCamera)
        snowman.DoTick()
        Dim cam = Game.CurrentCamera
        Assert.NotSame(Game.GameCamera, cam)
        Assert.Equal(50, cam.FOV)
        Assert.Single(calls("ATTACH_CAM_TO_object"))
        For Each c In {(-2000, 50), (2000, -45)}
            answers("GET_MOUSE_INPUT") = c.Item1
            snowman.DoTick()
            ' Large mouse moves clamp the pitch to 50 one way and -45 the other.
            Assert.Equal(c.Item2, cam.Rotation.X)
        Next
        key(Keys.O)
        ' Turning the board off deactivates the chase camera.
        Assert.False(cam.isActive)
    End Sub

    <Fact>
    Sub MenuOpensAndCloses()
        build()
        loadTick()
        ' The four ways to close are Enter, Backspace, the menu's "closemenu" command and any pad
        ' button held.
        For Each close In {Sub() key(Keys.Enter), Sub() key(Keys.Back), Sub() modMenu.Send("closemenu"), Sub() answers("IS_BUTTON_PRESSED") = True}
            modMenu.Send("menu")
            Assert.Equal({"Radical Snowman", "> Close"}, drawn())
            close()
            snowman.DoTick()
            Assert.Empty(drawn())
        Next
    End Sub

    <Fact>
    Sub ConsoleHelp()
        build()
        loadTick()
        snowman.DoConsoleCommand("?")
        Assert.Contains("RadicalSnowman - Show Radical Snowman menu", Game.Console.Lines)
    End Sub

    <Fact>
    Sub MessageIsDrawnUntilItsTimeIsUp()
        build()
        loadTick()
        ' The shared message stays drawn for its 500 ms and is gone by 600.
        RadicalSnowman.msg("Hello", 500)
        Assert.Equal({"Hello"}, drawn())
        Threading.Thread.Sleep(600)
        Assert.Empty(drawn())
    End Sub

    ' The rules the jobs rest on.

    <Fact>
    Sub HeadingDiffIsSignedAcross180()
        ' The sign follows the short way round: 10 is 20 past 350, so the result is +20, and -90
        ' is the same heading as 270, which is 90 short of 360.
        Assert.Equal(20, SomeNativeCalls.headingDiff(10, 350))
        Assert.Equal(-20, SomeNativeCalls.headingDiff(350, 10))
        Assert.Equal(-90, SomeNativeCalls.headingDiff(-90, 360))
    End Sub

    <Fact>
    Sub SettingsFileReadsWritesAndFallsBack()
        Dim file = IO.Path.GetTempFileName()
        IO.File.WriteAllText(file, "[hotkeys]" + vbCrLf + "hkJump = Space" + vbCrLf + "hkBad=NoKey" + vbCrLf + "[other]" + vbCrLf + "name=x")
        Dim settings As New SomeNativeCalls.TSettings(file)
        ' Spaces around "=" are trimmed, and an unknown key name falls back to the default.
        Assert.Equal(Keys.Space, settings.settingsGetKey("hkJump", "hotkeys", Keys.J, True))
        Assert.Equal(Keys.B, settings.settingsGetKey("hkBad", "hotkeys", Keys.B, True))
        Assert.Equal("d", settings.settingsGetString("name", "hotkeys", "d", False))
        ' With write False, a missing value returns the default and adds nothing to the file.
        Assert.DoesNotContain("name=d", IO.File.ReadAllText(file))
        Assert.Equal("d", settings.settingsGetString("name", "hotkeys", "d", True))
        Assert.Equal("x", settings.settingsGetString("name", "other", "y", True))
        ' The earlier write True stored "d" under hotkeys, so the new default "e" is ignored; the
        ' other section keeps its own "x".
        Assert.Equal("d", settings.settingsGetString("name", "hotkeys", "e", True))
        IO.File.Delete(file)
    End Sub

    <Fact>
    Sub MenuKeysMoveWrapAndChoose()
        Dim menu As New Menuz("t")
        For Each name In {"a", "b", "c"}
            menu.addItem(name, name, "", "", "", Nothing)
        Next
        ' Down moves from a to b and returns False; from b, Up twice wraps to c, and Down from c
        ' wraps back to a.
        Assert.False(menu.keydown(Keys.Down))
        Assert.Equal("b", menu.actualItem().name)
        menu.keydown(Keys.Up)
        menu.keydown(Keys.Up)
        Assert.Equal("c", menu.actualItem().name)
        menu.keydown(Keys.Down)
        Assert.Equal("a", menu.actualItem().name)
        ' Only Enter returns True.
        Assert.True(menu.keydown(Keys.Enter))
        Assert.False(menu.keydown(Keys.A))
    End Sub

    <Fact>
    Sub AnimationPlaysUntilItsEndTime()
        Game.Reset()
        Dim natives As New SomeNativeCalls()
        Dim obj = World.CreateObject("snowman", Vector3.Zero)
        Dim anims As New AnimationSet("radical_snowman")
        answers("GET_OBJECT_ANIM_CURRENT_TIME") = 0.5
        ' The result is False while the game reports the animation as not playing, whatever the
        ' end time.
        Assert.False(natives.isObjPlayingAnim(obj, anims, "jump", 2.0))
        answers("IS_OBJECT_PLAYING_ANIM") = True
        Assert.True(natives.isObjPlayingAnim(obj, anims, "jump", 0.9))
        ' While playing at 0.5, an end time of 0.9 counts as playing, but an end time of 0.5 does
        ' not.
        Assert.False(natives.isObjPlayingAnim(obj, anims, "jump", 0.5))
    End Sub

    <Fact>
    Sub PadButtonIsJustPressedOnceADown()
        Game.Reset()
        Dim pad As New XControls()
        answers("IS_BUTTON_PRESSED") = True
        ' Each button reports True once per press, and each button is tracked separately.
        Assert.True(pad.isButtonJustPressed(pad.BUTTON_A, 0))
        Assert.False(pad.isButtonJustPressed(pad.BUTTON_A, 0))
        Assert.True(pad.isButtonJustPressed(pad.BUTTON_B, 0))
        answers("IS_BUTTON_PRESSED") = False
        Assert.False(pad.isButtonJustPressed(pad.BUTTON_A, 0))
        answers("IS_BUTTON_PRESSED") = True
        ' After a release, the next press reports True again.
        Assert.True(pad.isButtonJustPressed(pad.BUTTON_A, 0))
    End Sub

End Class
