' Turns the player into the rider of a spawned snowman object that is steered by the camera and
' movement keys. Loading is deferred to the tick handler, which calls loadMod until bModLoaded is
' set; every other handler returns early unless both bModOK and bModLoaded are true. The toggle
' hotkey spawns the snowman, then hides the player and attaches them to it. After that,
' general_tick drives it through forces, heading and tilt, jet effects, air tricks, animations and
' a chase camera. Fields such as animToWait, timerCloseToGround, groundPos and tmpHeadingDiff
' carry state between general_tick, animsTick and fakeKeyDown, and turnOff undoes all of it.
Imports GTA
Imports GTA.Native

''' <summary>
''' Derives from Script, so Interval, Wait, GUID, the Tick and key events and the script command
''' binding all come from the base class.
''' </summary>
Public Class RadicalSnowman
    Inherits Script

    ''' <summary>
    ''' Used as the menu title and as the name sent when registering with the mod list.
    ''' scriptCommandLine appears only in the console help text.
    ''' </summary>
    Dim scriptDisplayName As String = "Radical Snowman"
    Dim scriptCommandLine As String = "RadicalSnowman"
    ''' <summary>
    ''' Parsed into Me.GUID inside waitForModMenuResponse. A malformed value would throw there and
    ''' be caught by that method's handler.
    ''' </summary>
    Dim sGUID As String = "e0880193-0ee1-4eac-99c2-cb6d7ac07ee0"

    ''' <summary>
    ''' Left empty, so the directory creation step in loadMod is skipped.
    ''' </summary>
    Dim modFilesFolder As String = ""
    ''' <summary>
    ''' False both before loading and after a refusal in a network session, which is why handlers
    ''' test bModOK and bModLoaded together.
    ''' </summary>
    Dim bModOK As Boolean = False
    Dim bModLoaded As Boolean = False

    Public Sub New()
        ' Ticks are requested 10 ms apart. The per-tick forces and the 0.9 decay of lastMoveDir
        ' depend on this rate.
        Interval = 10
        bModLoaded = False
        ' Start point for the 300 ms delay that loadMod checks before doing anything.
        timerLoadMod = Now
    End Sub

    Dim timerLoadMod As DateTime

    Private Sub loadMod()
        ' Loading waits for the first tick at least 300 ms after construction. bModLoaded is set
        ' at the end, or on refusal with bModOK False, so the tick calls loadMod only until then.
        If Not bModLoaded AndAlso Now.Subtract(timerLoadMod).TotalMilliseconds > 300 Then

            ' The seed comes from the millisecond part of the clock, so only 1000 different seeds
            ' are possible.
            TRandom = New Random(Now.Millisecond) 'make sure it will be a good randon starting number
            ' Next(10, 100) yields 10 to 99, so the script pauses for between 110 and 199 ms
            ' before touching any natives.
            Wait(100 + TRandom.Next(10, 100))

            SomeNativeCalls.getMyHash()
            DisplayMessage = New SomeNativeCalls.TDisplayMsg

            ' True outside network sessions, or inside one when in party or LAN mode. For example,
            ' a network session in party mode gives True, and a plain network session gives False.
            bModOK = Not Native.Function.Call(Of Boolean)("IS_NETWORK_SESSION") OrElse Native.Function.Call(Of Boolean)("IS_PARTY_MODE") OrElse Native.Function.Call(Of Boolean)("IS_IN_LAN_MODE")

            ' Created before the refusal check because the refusal messages call getScriptName on
            ' myNative.
            myNative = New SomeNativeCalls()
            myControl = New XControls()

            If Not bModOK Then
                msg(myNative.getScriptName() + ": You can't use this script in this kind of MP mode, only in party mode.", 3000)
                GTA.Game.Console.Print(myNative.getScriptName() + ": You can't use this script in multiplayer because this is considered cheating.")
                bModLoaded = True
                Exit Sub
            End If

            ' The menu holds a single "close" item and is scaled by the screen coefficients from
            ' myNative.
            mMenu = New Menuz(scriptDisplayName)
            mMenu.addItem("close", "Close", "", "", "", Nothing)
            mMenu.startUp(myNative.getWidthCoef(), myNative.getHeightCoef())

            'A command use by other mod to add this mod to their menu mod list
            BindScriptCommand("menu", AddressOf mainMenuShow)
            ' Other scripts show or hide this menu through these commands. The "added" command
            ' sets the flag that ends the wait loop in waitForModMenuResponse.
            BindScriptCommand("closemenu", AddressOf mainMenuClose)
            BindScriptCommand("added", AddressOf modMenuAdded)

            myNative.mainSettings.settingsGetString("Help", "hotkeys", "http://telmevo.blogspot.com/2014/04/how-to-customize-keyboard-controls.html", True)
            myNative.mainSettings.settingsGetString("Help", "xbox_buttons", "http://telmevo.blogspot.com/2014/04/how-to-customize-xbox-controlls.html", True)

            Try 'you can cause exaception here, whater direcotory do not create for some reason    
                ' An empty folder path skips creation. Any IO error is swallowed, and loading
                ' continues.
                If modFilesFolder <> "" AndAlso Not IO.Directory.Exists(modFilesFolder) Then
                    IO.Directory.CreateDirectory(modFilesFolder)
                End If
            Catch
            End Try

            ' Blocks loading for up to about one second while this script registers with the mod
            ' list.
            waitForModMenuResponse()
            SomeNativeCalls.clearObject("snowman_base", False)
            SomeNativeCalls.clearObject("snowman_body", False)
            SomeNativeCalls.clearObject("snowman_head", False)
            SomeNativeCalls.clearObject("snowboard", False)
            SomeNativeCalls.clearObject("snowman", False)

            ' The set name must match the one passed to loadAnimSet. The jump, grab_1 to grab_8,
            ' midair, turn and idle animations are all played from animSet.
            animSet = New AnimationSet("radical_snowman")
            myNative.loadAnimSet("radical_snowman", 1000)

            ' The toggle key is read from the hotkeys section, with O as the default.
            hkToggleOnOff = myNative.mainSettings.settingsGetKey("hkToggleOnOff", "hotkeys", Keys.O, True)

            ' Set only after every step above, so the tick handler stops calling loadMod and the
            ' snowman logic starts on the next tick.
            bModLoaded = True
            GTA.Game.Console.Print("Radical Snowman mod v1.0 by PelriRia")
        End If
    End Sub

#Region "Var and hooks"

#Region "Mod standards functions"

    Dim bAddedToModsList As Boolean = False

    ''' <summary>
    ''' Bound to the "added" command, which the mod list script sends back once it has registered
    ''' this script.
    ''' </summary>
    Private Sub modMenuAdded(ByVal sender As Script, ByVal Parameter As GTA.ObjectCollection)
        bAddedToModsList = True
    End Sub

    ''' <summary>
    ''' Sends "add" every 100 ms until bAddedToModsList is set or 1000 ms pass, so at most about ten
    ''' requests go out.
    ''' </summary>
    Private Sub waitForModMenuResponse()
        Try
            Me.GUID = New Guid(sGUID)

            Dim tbefore = Now

            While Not bAddedToModsList AndAlso Now.Subtract(tbefore).TotalMilliseconds < 1000
                Me.SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", Me.GUID.ToString(), scriptDisplayName, "") ' mod name in text file
                Wait(100)
            End While
        Catch ex As Exception
            ' Any failure, including a bad sGUID, is reported as a debug message instead of
            ' stopping the load. myNative already exists at this point.
            SomeNativeCalls.debugMsg(myNative.getScriptName() + " error adding menu item: " + ex.Message, 5000, True, True, "")
        End Try
    End Sub

    Private Sub showMenu()
        mMenu.Show()
    End Sub

    Dim mMenu As Menuz

    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As GTA.ObjectCollection)
        showMenu()
    End Sub

    Private Sub mainMenuClose(ByVal sender As Script, ByVal Parameter As GTA.ObjectCollection)
        mMenu.Hide()
    End Sub

    ''' <summary>
    ''' These fields are Shared, so they are common to every instance of this class, and the Shared
    ''' msg method can reach DisplayMessage.
    ''' </summary>
    Shared TRandom As Random

    Shared myNative As SomeNativeCalls
    Shared OH As ObjectsHandler
    Shared myControl As XControls
    Shared DisplayMessage As SomeNativeCalls.TDisplayMsg

    ''' <summary>
    ''' Queues the text on DisplayMessage, which draws it from GraphicsEventHandler. It needs
    ''' DisplayMessage to have been created in loadMod.
    ''' </summary>
    Public Shared Sub msg(ByVal smsg As String, Optional ByVal time As Integer = 3000)
        DisplayMessage.Display(smsg, time)
    End Sub

    Private Sub msgEx(ByVal smsg As String, Optional ByVal time As Integer = 3000)
        ' Prints the text immediately through a native call, bypassing DisplayMessage.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, time, 1)
    End Sub

#End Region

#Region "Key handlers"

    ''' <summary>
    ''' Real key presses are forwarded to fakeKeyDown, which the tick also calls with synthetic keys
    ''' (Enter from the menu, Space from the A button).
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown

        If Not bModOK OrElse Not bModLoaded Then Exit Sub

        fakeKeyDown(e.Key)
    End Sub

    Dim hkToggleOnOff As Keys
    Dim bJumpPush As Boolean = False

    Private Sub fakeKeyDown(ByVal key As Keys)
        If Not bModOK OrElse Not bModLoaded Then Exit Sub

        ' An open menu gets the key first. Selecting "close" or pressing Back hides it, but the
        ' key still falls through to the hotkey and jump checks below.
        If mMenu.bMenuON Then
            If mMenu.keydown(key) Then
                If mMenu.actualItem().name = "close" Then
                    mMenu.Hide()
                End If
            ElseIf key = Keys.Back Then
                mMenu.Hide()
            End If
        End If

        ' The toggle flips bSnowMan first. Turning it on spawns or reuses the snowman, and turning
        ' it off calls turnOff.
        If key = hkToggleOnOff Then
            bSnowMan = Not bSnowMan
            If bSnowMan Then
                If Not Exists(snowman_main) Then
                    ' The spawn point from getCreationPos(15) is temporary, because the object is
                    ' moved next to the player right after.
                    snowman_main = World.CreateObject("snowman", SomeNativeCalls.getCreationPos(15))
                End If

                If Exists(snowman_main) Then
                    ' The camera direction is a unit vector, so the snowman lands about one metre
                    ' ahead of the player along the view and one metre above.
                    snowman_main.Position = Player.Character.Position + Game.CurrentCamera.Direction + Vector3.WorldUp
                    Dim v3 = Game.CurrentCamera.Rotation
                    v3.X = 0
                    ' Pitch is zeroed and yaw shifted by -90. general_tick compares headings using
                    ' snowman_main.Heading + 90, which matches this offset.
                    v3.Z = v3.Z - 90
                    snowman_main.Rotation = v3
                    snowman_main.CurrentRoom = Player.Character.CurrentRoom
                    snowman_main.ApplyForce(Vector3.WorldUp)

                    ' Waits 100 ms before attaching the player at 0.55 height. The tick repeats
                    ' this attach once per second.
                    SomeNativeCalls.waitEx(100)
                    Native.Function.Call("ATTACH_PED_TO_OBJECT", Player.Character, snowman_main, False, 0, 0, 0.55, 0, 0, False, False)
                Else
                    ' If spawning failed, the toggle is undone so the tick never runs with a
                    ' missing object.
                    bSnowMan = False
                End If
            Else
                turnOff()
            End If
        End If

        ' A jump is allowed only if the snowman was within 0.2 m of the ground in the last 200 ms.
        ' bJumpPush then stops the downward push, and animsTick lifts the snowman during the jump
        ' animation.
        If bSnowMan AndAlso key = Keys.Space Then
            If Now.Subtract(timerCloseToGround).TotalMilliseconds < 200 Then
                myNative.securePlayObjAnim(snowman_main, animSet, "jump", 8.0, 1, False, 100)
                bJumpPush = True
                animToWait = "jump"
                ' animToWait holds the jump until 0.9 of its time has played, so animsTick does
                ' not replace it with a base animation.
                animToWait_endTime = 0.9
            End If
        End If
    End Sub

    Private Sub deactivateCam()
        If Exists(camAux) AndAlso camAux.isActive Then
            camAux.Deactivate()
        End If
    End Sub

    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp
        If Not bModOK OrElse Not bModLoaded Then Exit Sub


    End Sub

    Private Function attackDown() As Boolean
        ' Attack counts as pressed from either the game key or the B button on controller 0.
        Return (Game.isGameKeyPressed(GameKey.Attack) OrElse myControl.isButtonDown(myControl.BUTTON_B, 0))
    End Function

#End Region

#End Region

    Dim timer1000ms As DateTime = Now
    Dim groundPos As Vector3

    Dim animSet As AnimationSet '------------

    ''' <summary>
    ''' Refreshed on every tick where the snowman is within 0.2 m of the ground. Jumps, grab tricks
    ''' and landing checks measure time since this moment.
    ''' </summary>
    Dim timerCloseToGround As DateTime = Now

    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick
        If Not bModLoaded Then
            loadMod()
            Exit Sub
        End If

        If Not bModOK OrElse Not bModLoaded Then Exit Sub

        ' A True result from the menu's tick is turned into a synthetic Enter press.
        If mMenu.main_tick Then fakeKeyDown(Keys.Enter)

        If bSnowMan Then
            If myControl.isButtonJustPressed(myControl.BUTTON_A, 0) Then fakeKeyDown(Keys.Space)

            ' Once per second the player is hidden and reattached again, in case the game reset
            ' either state.
            If Now.Subtract(timer1000ms).TotalMilliseconds > 1000 Then
                timer1000ms = Now
                Player.Character.Visible = False
                Native.Function.Call("ATTACH_PED_TO_OBJECT", Player.Character, snowman_main, False, 0, 0, 0.55, 0, 0, False, False)
            End If

            ' The ground is probed from 0.2 m above the snowman. groundPos is also read later by
            ' animsTick.
            groundPos = SomeNativeCalls.getGroundPos(snowman_main.Position + Vector3.WorldUp * 0.2, False)

            ' Touching water ends the ride through crash, and the rest of the tick is skipped.
            If Native.Function.Call(Of Boolean)("IS_OBJECT_IN_WATER", snowman_main) Then
                crash()
                Exit Sub
            End If

            Dim bMovingForward As Boolean = myNative.isGameKeyDown(GameKey.MoveForward)

            ' Holding forward sets the push direction to the camera direction flattened to the
            ' horizontal, except while time is frozen. Without forward, the push shrinks by 10
            ' percent per tick, so after 10 ticks it is about 0.35 of its value.
            If bMovingForward Then
                If Not bRestoreTimescale Then
                    Dim newDirection = Game.CurrentCamera.Direction
                    newDirection.Z = 0
                    lastMoveDir = newDirection
                End If
            Else
                lastMoveDir = lastMoveDir * 0.9
            End If

            ' startPropellerSound True means the jets are off. When idle with no awaited animation,
            ' they are stopped once. Otherwise the first tick gets a sound id and the next tick
            ' starts the sound and both jets.
            If Not bMovingForward AndAlso animToWait = "" Then
                If Not startPropellerSound Then
                    startPropellerSound = True
                    If soundID > -1 Then SomeNativeCalls.stopSound(soundID)
                    If propellerFXID1 > -1 Then
                        SomeNativeCalls.stopPTFX(propellerFXID1)
                        propellerFXID1 = -1
                    End If

                    If propellerFXID2 > -1 Then
                        SomeNativeCalls.stopPTFX(propellerFXID2)
                        propellerFXID2 = -1
                    End If
                End If
            Else
                If soundID = -1 Then
                    soundID = SomeNativeCalls.getSoundID()
                    startPropellerSound = True
                Else
                    If startPropellerSound Then
                        startPropellerSound = False
                        SomeNativeCalls.playSoundFromObject("water_hydrant_spawned", snowman_main, soundID)
                        propellerFXID1 = SomeNativeCalls.startPTFXOnObjectBone("water_carwash_jets", snowman_main, CType(7, Bone), New Vector3(0.03, 0, 0), New Vector3(0, 0, 270), 1.5)
                        propellerFXID2 = SomeNativeCalls.startPTFXOnObjectBone("water_carwash_jets", snowman_main, CType(8, Bone), New Vector3(0.03, 0, 0), New Vector3(0, 0, 270), 1.5)
                    End If
                End If
            End If

            If lastMoveDir <> Vector3.Zero Then
                snowman_main.ApplyForce(lastMoveDir)
            End If

            ' Within 0.2 m of the ground counts as grounded for the jump and trick timers.
            If snowman_main.Position.Z - groundPos.Z <= 0.2 Then
                timerCloseToGround = Now
            End If

            ' A small downward force is applied each tick, except during a jump push.
            If Not bJumpPush Then
                snowman_main.ApplyForce(Vector3.WorldDown * 0.2)
            End If

            ' Holding attack for more than 250 ms during a grab trick sets TimeScale to 0 and
            ' lifts the snowman if it is falling. Releasing attack restores TimeScale and restarts
            ' the 250 ms timer.
            If animToWait.Contains("grab_") AndAlso attackDown() Then
                If Now.Subtract(timerAttackDown).TotalMilliseconds > 250 Then
                    If Not bRestoreTimescale Then
                        bRestoreTimescale = True
                        Game.TimeScale = 0
                    End If

                    If snowman_main.Velocity.Z < 0 Then
                        snowman_main.ApplyForce(Vector3.WorldUp * 0.3)
                    End If
                End If
            Else
                If bRestoreTimescale Then
                    bRestoreTimescale = False
                    Game.TimeScale = 1
                End If

                timerAttackDown = Now
            End If

            ' Steering yaw is ten times the heading difference, clamped to ±200. For example, a
            ' difference of 15 gives 150, and a difference of 30 gives 300, which clamps to 200.
            tmpHeadingDiff = SomeNativeCalls.headingDiff(Game.CurrentCamera.Heading, snowman_main.Heading + 90)
            Dim rotVel As Double
            Dim maxRotVel As Double = 200

            rotVel = tmpHeadingDiff * 10

            rotVel = Math.Min(maxRotVel, rotVel)
            rotVel = Math.Max(maxRotVel * -1, rotVel)

            Dim ratioMult As Double = 0.01

            ' Pitch and roll velocities are each the negative half of the current angle, so the
            ' snowman rights itself. Pitch is also scaled by the frame rate factor and 0.01, then
            ' clamped to ±100.
            Dim rotVelYTmp = snowman_main.Rotation.X * -0.5 * myNative.fpsCoef() * ratioMult
            rotVelYTmp = Math.Min(100, rotVelYTmp)
            rotVelYTmp = Math.Max(-100, rotVelYTmp)

            ' Yaw steering stops while time is frozen.
            If bRestoreTimescale Then
                rotVel = 0
            End If

            ' The angles are worked out in degrees and converted to radians for the native call.
            Native.Function.Call("SET_OBJECT_INITIAL_ROTATION_VELOCITY", snowman_main,
                                 GTA.Helper.DegreeToRadian(rotVelYTmp),
                                 GTA.Helper.DegreeToRadian(snowman_main.Rotation.Y * -0.5),
                                 GTA.Helper.DegreeToRadian(rotVel))

            ' Recomputed here because animsTick reads this value to choose the turn animations.
            tmpHeadingDiff = SomeNativeCalls.headingDiff(Game.CurrentCamera.Heading, snowman_main.Heading + 90)

            ' Above speed 5, the orientation is eased toward a target: yaw from the camera unless
            ' time is frozen, and pitch zero. Roll is halved when more than 1 m above the ground,
            ' or moved 80 percent toward the ground slope when lower.
            If snowman_main.Velocity.Length() > 5 Then
                Dim objDirection As Vector3 = snowman_main.Rotation
                If Not bRestoreTimescale Then
                    objDirection.Z = Game.CurrentCamera.Rotation.Z - 90
                End If
                objDirection.X = 0
                If snowman_main.Position.Z - groundPos.Z > 1 Then
                    objDirection.Y = objDirection.Y * 0.5
                Else
                    ' posizq samples the ground 0.7 m to the right and posder 0.7 m to the left.
                    ' The direction between them gives the slope used for the roll.
                    Dim posizq = SomeNativeCalls.getGroundPos(snowman_main.GetOffsetPosition(Vector3.RelativeRight * 0.7 + Vector3.WorldUp * 0.2), False)
                    Dim posder = SomeNativeCalls.getGroundPos(snowman_main.GetOffsetPosition(Vector3.RelativeLeft * 0.7 + Vector3.WorldUp * 0.2), False)
                    Dim newFwrd = Vector3.Normalize(posder - posizq)

                    Dim tRot = Helper.DirectionToRotation(newFwrd, 0)

                    objDirection.Y = objDirection.Y + (tRot.X - objDirection.Y) * 0.8
                End If

                Dim fwrdObjDIrection As Vector3 = Helper.RotationToDirection(snowman_main.Rotation)
                ' The forward vector moves 25 percent of the way toward the target direction each
                ' tick, which smooths the turn.
                fwrdObjDIrection = fwrdObjDIrection + (Helper.RotationToDirection(objDirection) - fwrdObjDIrection) * 0.25
                snowman_main.Rotation = Helper.DirectionToRotation(fwrdObjDIrection, 0)
            End If

            ' Tricks start only after 100 ms off the ground, with attack held and no grab
            ' animation already playing.
            If Now.Subtract(timerCloseToGround).TotalMilliseconds > 100 Then
                If attackDown() Then
                    If Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_1", 2.0) AndAlso Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_2", 2.0) AndAlso
                       Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_3", 2.0) AndAlso Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_4", 2.0) AndAlso
                       Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_5", 2.0) AndAlso Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_6", 2.0) AndAlso
                       Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_7", 2.0) AndAlso Not myNative.isObjPlayingAnim(snowman_main, animSet, "grab_8", 2.0) Then

                        Dim bU As Boolean = myNative.isGameKeyDown(GameKey.MoveForward)
                        Dim bD As Boolean = myNative.isGameKeyDown(GameKey.MoveBackward)
                        Dim bL As Boolean = myNative.isGameKeyDown(GameKey.MoveLeft)
                        Dim bR As Boolean = myNative.isGameKeyDown(GameKey.MoveRight)

                        ' Diagonals are checked before single directions. For example, forward
                        ' with left gives grab_5 even if right is also held. With no direction
                        ' held, no trick starts.
                        If bU AndAlso bL Then
                            animToWait = "grab_5"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        ElseIf bU AndAlso bR Then
                            animToWait = "grab_6"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        ElseIf bD AndAlso bL Then
                            animToWait = "grab_7"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        ElseIf bD AndAlso bR Then
                            animToWait = "grab_8"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)

                        ElseIf bU Then
                            animToWait = "grab_1"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        ElseIf bD Then
                            animToWait = "grab_2"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        ElseIf bR Then
                            animToWait = "grab_3"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        ElseIf bL Then
                            animToWait = "grab_4"
                            animToWait_endTime = 0.9
                            myNative.securePlayObjAnim(snowman_main, animSet, animToWait, 8.0, 1, False, 100)
                        End If
                    End If
                End If
            End If

            ' animsTick runs after groundPos and tmpHeadingDiff are updated this tick, and camTick
            ' runs last.
            animsTick()
            camTick()
        End If
    End Sub

    Dim lastMoveDir As Vector3 = Vector3.Zero
    Dim bRestoreTimescale As Boolean = False
    Dim timerAttackDown As DateTime = Now

    Private Sub crash()
        ' The velocity is read before turnOff, because turnOff moves and releases the snowman. The
        ' player then inherits that velocity.
        Dim Vel = snowman_main.Velocity
        turnOff()
        Player.Character.PreventRagdoll = False
        ' Ragdoll is enabled before starting the euphoria reaction, so the player tumbles when
        ' thrown off.
        Player.Character.Euphoria.BeingShot.Start(3000)
        Player.Character.Velocity = Vel
        SomeNativeCalls.triggerPTFX("water_splash_ped", Player.Character.Position, Vector3.Zero, 3)
    End Sub

    ''' <summary>
    ''' Clears every ride state. Crash, the toggle key and water contact all end the ride here.
    ''' </summary>
    Private Sub turnOff()
        bSnowMan = False
        bJumpPush = False
        If bRestoreTimescale Then
            bRestoreTimescale = False
            Game.TimeScale = 1
        End If

        lastMoveDir = Vector3.Zero
        deactivateCam()
        Player.Character.Detach()
        Player.Character.Visible = True
        ' startPropellerSound False means the jets are running. They are stopped and marked off
        ' here.
        If Not startPropellerSound Then
            startPropellerSound = True
            If soundID > -1 Then SomeNativeCalls.stopSound(soundID)
            If propellerFXID1 > -1 Then
                SomeNativeCalls.stopPTFX(propellerFXID1)
                propellerFXID1 = -1
            End If

            If propellerFXID2 > -1 Then
                SomeNativeCalls.stopPTFX(propellerFXID2)
                propellerFXID2 = -1
            End If
        End If
        Try
            ' The object is moved to a random point within 100 of the origin before it is
            ' released. Any error from this move is ignored.
            snowman_main.Position = Vector3.Zero.Around(100)
        Catch
        End Try

        myNative.NoLongerNeededSafely(snowman_main)
        ' Cleared so the next toggle spawns a fresh snowman.
        snowman_main = Nothing
    End Sub

#Region "Common ped settings"
    Dim snowman_main As GTA.Object = Nothing

    Dim bSnowMan As Boolean = False

    ''' <summary>
    ''' A value of -1 means no sound id or particle effect is held.
    ''' </summary>
    Dim soundID As Integer = -1
    Dim startPropellerSound As Boolean = True
    Dim propellerFXID1 As Integer = -1
    Dim propellerFXID2 As Integer = -1

#End Region

    Dim tmpHeadingDiff As Double = 0
    ''' <summary>
    ''' An empty string means no animation is being awaited. Trick checks look for "grab_" in this
    ''' name.
    ''' </summary>
    Dim animToWait As String = ""
    Dim animToWait_endTime As Double = 0.9

    ''' <summary>
    ''' The base animation is chosen in priority order: midair above 1 m, turn_left when the heading
    ''' difference is above 2, turn_right when below -2, idle_moving above speed 2, otherwise idle.
    ''' </summary>
    Private Sub animsTick()
        Dim animToplay As String = ""

        If snowman_main.Position.Z - groundPos.Z > 1 Then
            animToplay = "midair"
        ElseIf tmpHeadingDiff > 2 Then
            animToplay = "turn_left"
        ElseIf tmpHeadingDiff < -2 Then
            animToplay = "turn_right"
        ElseIf snowman_main.Velocity.Length() > 2 Then
            animToplay = "idle_moving"
        Else
            animToplay = "idle"
        End If

        ' Landing in the 50 ms after a ground contact during a grab ends the trick. For grab_3,
        ' grab_4 and grab_7, landing before 0.8 of the animation's time causes a crash.
        If animToWait.Contains("grab_") AndAlso Now.Subtract(timerCloseToGround).TotalMilliseconds < 50 Then
            If animToWait = "grab_3" OrElse animToWait = "grab_4" OrElse animToWait = "grab_7" Then
                If myNative.getObjAnimCurrentTime(snowman_main, animSet, animToWait) < 0.8 Then
                    crash()
                    Exit Sub
                End If
            End If
            animToWait = ""
        End If

        ' The base animation is started only when no turn animation is running (or the heading is
        ' within 1 degree) and the awaited animation has passed its end time. It is played looped
        ' with a blend of 4.
        If (Math.Abs(tmpHeadingDiff) < 1 OrElse (Not myNative.isObjPlayingAnim(snowman_main, animSet, "turn_left", 0.07) AndAlso Not myNative.isObjPlayingAnim(snowman_main, animSet, "turn_right", 0.07))) AndAlso
           Not myNative.isObjPlayingAnim(snowman_main, animSet, animToWait, animToWait_endTime) Then
            animToWait = ""
            If Not myNative.isObjPlayingAnim(snowman_main, animSet, animToplay, 2.0) Then
                myNative.securePlayObjAnim(snowman_main, animSet, animToplay, 4.0, 1.0, True, 0)
            End If
        ElseIf bJumpPush Then
            Dim curTime = myNative.getObjAnimCurrentTime(snowman_main, animSet, "jump")

            If curTime > 0.74 Then
                bJumpPush = False
            ElseIf curTime > 0.1 Then
                snowman_main.ApplyForce(Vector3.WorldUp)
            End If
        End If
    End Sub

    Dim camAux As Camera
    Dim camRotation As Vector3

    ''' <summary>
    ''' On the first tick the camera is created with a 50 degree FOV. On the next tick it is
    ''' attached at a unit offset using the snowman's yaw and activated, and after that mouse and
    ''' stick input rotate it.
    ''' </summary>
    Private Sub camTick()
        If bSnowMan Then
            If Not Exists(camAux) Then
                camAux = New Camera()
                If Exists(camAux) Then camAux.FOV = 50
            Else
                If Not camAux.isActive Then
                    camRotation = snowman_main.Rotation
                    camRotation.Y = 0
                    camRotation.X = 0

                    Dim offs = Helper.RotationToDirection(camRotation)

                    Native.Function.Call("UNATTACH_CAM", camAux)
                    Native.Function.Call("ATTACH_CAM_TO_object", camAux, snowman_main)
                    Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, offs.X, offs.Y, offs.Z)
                    Native.Function.Call("SET_CAM_ATTACH_OFFSET_IS_RELATIVE", camAux, False)
                    camAux.Activate()
                Else
                    camRotation.X += SomeNativeCalls.getMouseMovementPixel(False).Y * -0.05
                    camRotation.Z += SomeNativeCalls.getMouseMovementPixel(False).X * -0.05

                    myControl.UpdateAnalogueSticksData(0)

                    camRotation.X += myControl.rightStick.Y * -0.01
                    camRotation.Z += myControl.leftStick.X * -0.01

                    ' Pitch is kept between -45 and 50 degrees so the camera cannot go under the
                    ' ground or straight overhead.
                    camRotation.X = Math.Min(camRotation.X, 50)
                    camRotation.X = Math.Max(camRotation.X, -45)

                    ' The camera sits 7 m opposite its view direction and 1 m higher. With zero
                    ' rotation it ends up 7 m behind the snowman along the view axis and raised by
                    ' 1 m.
                    Dim offs = Helper.RotationToDirection(camRotation) * -7
                    offs.Z = offs.Z + 1
                    Native.Function.Call("SET_CAM_ATTACH_OFFSET", camAux, offs.X, offs.Y, offs.Z)
                    camAux.Rotation = camRotation
                End If
            End If
        End If
    End Sub

    Private Sub console_CMD(ByVal sender As Object, ByVal e As GTA.ConsoleEventArgs) Handles Me.ConsoleCommand
        If Not bModOK OrElse Not bModLoaded Then Exit Sub

        ' "?" prints a help line naming the command and the menu.
        If e.Command = "?" Then
            Game.Console.Print(scriptCommandLine + " - Show " + scriptDisplayName + " menu")
        End If
    End Sub

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles Me.PerFrameDrawing
        ' DisplayMessage exists from the first loading attempt, so the multiplayer refusal is shown
        ' too. mMenu exists only after loading completes.
        'show debug message
        If DisplayMessage IsNot Nothing Then DisplayMessage.Tick(e)
        ' The menu is drawn only after a successful load, because mMenu is created only then.
        If bModOK AndAlso bModLoaded Then
            'show menu
            mMenu.Tick(e.Graphics)
        End If
    End Sub
End Class
