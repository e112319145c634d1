''' <summary>
''' The script's bridge to the game: its natives, settings file, messages and animations.
''' </summary>
Public Class SomeNativeCalls

    ' The host names a script after its dll: RadicalSnowman.net.dll is RadicalSnowman.
    Shared ReadOnly sScriptFile As String = GetType(SomeNativeCalls).Assembly.Location
    Shared ReadOnly sScriptName As String = IO.Path.GetFileName(sScriptFile).Split("."c)(0)
    Shared myHash As Integer = 0

    ' Beside the dll, named after the script.
    Public mainSettings As New TSettings(IO.Path.Combine(IO.Path.GetDirectoryName(sScriptFile), sScriptName + ".ini"))

#Region "Shared"

    Public Shared Function getMyHash() As Integer
        myHash = Native.Function.Call(Of Integer)("GET_HASH_KEY", sScriptName)
        Return myHash
    End Function

    ''' <summary>
    ''' A text on screen, drawn by Tick every frame until its time is up.
    ''' </summary>
    Public Class TDisplayMsg
        Dim sText As String = ""
        Dim timerEnd As DateTime = Now

        Public Sub Display(ByVal text As String, ByVal time As Integer)
            sText = text
            timerEnd = Now.AddMilliseconds(time)
        End Sub

        Public Sub Tick(ByVal e As GraphicsEventArgs)
            If Now < timerEnd Then e.Graphics.DrawText(sText, 20, 20)
        End Sub
    End Class

    Public Shared Sub debugMsg(ByVal text As String, ByVal time As Integer, ByVal bConsole As Boolean, ByVal bScreen As Boolean, ByVal sLogFile As String)
        If bConsole Then Game.Console.Print(text)
        If bScreen Then Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", text, time, 1)
        If sLogFile <> "" Then IO.File.AppendAllText(sLogFile, Now.ToString() + " " + text + vbCrLf)
    End Sub

    ''' <summary>
    ''' Deletes the objects of this model left in the world, or with bOnlyRelease hands them back
    ''' to the game.
    ''' </summary>
    Public Shared Sub clearObject(ByVal model As String, ByVal bOnlyRelease As Boolean)
        For Each obj In World.GetAllObjects(model)
            If bOnlyRelease Then obj.NoLongerNeeded() Else obj.Delete()
        Next
    End Sub

    ''' <summary>
    ''' The ground this far ahead of the player, along the camera.
    ''' </summary>
    Public Shared Function getCreationPos(ByVal distance As Single) As Vector3
        Return getGroundPos(Game.LocalPlayer.Character.Position + Game.CurrentCamera.Direction * distance, True)
    End Function

    Public Shared Sub waitEx(ByVal ms As Integer)
        Game.WaitInCurrentScript(ms)
    End Sub

    ''' <summary>
    ''' The position with Z set to the ground's below it; with bFromAbove, the highest ground there.
    ''' </summary>
    Public Shared Function getGroundPos(ByVal position As Vector3, ByVal bFromAbove As Boolean) As Vector3
        Dim z As New Pointer(GetType(Single))
        Native.Function.Call("GET_GROUND_Z_FOR_3D_COORD", position.X, position.Y, If(bFromAbove, 1000, position.Z), z)
        position.Z = z.Value
        Return position
    End Function

    Public Shared Function getSoundID() As Integer
        Return Native.Function.Call(Of Integer)("GET_SOUND_ID")
    End Function

    Public Shared Sub playSoundFromObject(ByVal name As String, ByVal obj As GTA.Object, ByVal soundID As Integer)
        Native.Function.Call("PLAY_SOUND_FROM_OBJECT", soundID, name, obj)
    End Sub

    Public Shared Sub stopSound(ByVal soundID As Integer)
        Native.Function.Call("STOP_SOUND", soundID)
    End Sub

    Public Shared Function startPTFXOnObjectBone(ByVal name As String, ByVal obj As GTA.Object, ByVal bone As Bone, ByVal offset As Vector3, ByVal rotation As Vector3, ByVal scale As Single) As Integer
        Return Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ_BONE", name, obj, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, CInt(bone), scale)
    End Function

    Public Shared Sub stopPTFX(ByVal ptfxID As Integer)
        Native.Function.Call("STOP_PTFX", ptfxID)
    End Sub

    Public Shared Sub triggerPTFX(ByVal name As String, ByVal position As Vector3, ByVal rotation As Vector3, ByVal scale As Single)
        Native.Function.Call("TRIGGER_PTFX", name, position.X, position.Y, position.Z, rotation.X, rotation.Y, rotation.Z, scale)
    End Sub

    ''' <summary>
    ''' The signed gap from heading b to heading a, in degrees, from -180 to 180.
    ''' </summary>
    Public Shared Function headingDiff(ByVal a As Double, ByVal b As Double) As Double
        Return ((a - b) Mod 360 + 540) Mod 360 - 180
    End Function

    ''' <summary>
    ''' How far the mouse moved since the last frame, in pixels.
    ''' </summary>
    Public Shared Function getMouseMovementPixel(ByVal bInvertY As Boolean) As Drawing.Point
        Dim x As New Pointer(GetType(Integer)), y As New Pointer(GetType(Integer))
        Native.Function.Call("GET_MOUSE_INPUT", x, y)
        Return New Drawing.Point(x.Value, If(bInvertY, -y.Value, y.Value))
    End Function

#End Region

    Public Function getScriptName() As String
        Return sScriptName
    End Function

    ' The menu is laid out for a 1280 x 720 screen.
    Public Function getWidthCoef() As Single
        Return screenResolution(0) / 1280
    End Function

    Public Function getHeightCoef() As Single
        Return screenResolution(1) / 720
    End Function

    Private Function screenResolution(ByVal i As Integer) As Integer
        Dim size() As Pointer = {New Pointer(GetType(Integer)), New Pointer(GetType(Integer))}
        Native.Function.Call("GET_SCREEN_RESOLUTION", size(0), size(1))
        Return size(i).Value
    End Function

    ''' <summary>
    ''' Asks for the animation set and waits for it at most timeout ms. True once it is loaded.
    ''' </summary>
    Public Function loadAnimSet(ByVal name As String, ByVal timeout As Integer) As Boolean
        Native.Function.Call("REQUEST_ANIMS", name)
        Dim tStart = Now
        While Not Native.Function.Call(Of Boolean)("HAVE_ANIMS_LOADED", name)
            If Now.Subtract(tStart).TotalMilliseconds > timeout Then Return False
            waitEx(10)
        End While
        Return True
    End Function

    ''' <summary>
    ''' Plays the animation only once its set is loaded.
    ''' </summary>
    Public Function securePlayObjAnim(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String, ByVal speed As Single, ByVal rate As Single, ByVal bLoop As Boolean, ByVal timeout As Integer) As Boolean
        If Not loadAnimSet(animSet.Name, timeout) Then Return False
        Native.Function.Call("PLAY_OBJECT_ANIM", obj, anim, animSet.Name, speed, bLoop, True)
        Native.Function.Call("SET_OBJECT_ANIM_SPEED", obj, anim, animSet.Name, rate)
        Return True
    End Function

    ''' <summary>
    ''' True while the animation plays and its time is below endTime (2.0: playing at all).
    ''' </summary>
    Public Function isObjPlayingAnim(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String, ByVal endTime As Double) As Boolean
        Return Native.Function.Call(Of Boolean)("IS_OBJECT_PLAYING_ANIM", obj, anim, animSet.Name) AndAlso getObjAnimCurrentTime(obj, animSet, anim) < endTime
    End Function

    Public Function getObjAnimCurrentTime(ByVal obj As GTA.Object, ByVal animSet As AnimationSet, ByVal anim As String) As Single
        Dim time As New Pointer(GetType(Single))
        Native.Function.Call("GET_OBJECT_ANIM_CURRENT_TIME", obj, anim, animSet.Name, time)
        Return time.Value
    End Function

    Public Function isGameKeyDown(ByVal key As GameKey) As Boolean
        Return Game.isGameKeyPressed(key)
    End Function

    ''' <summary>
    ''' The frame time against 1/30 s, the frame time the script's numbers were tuned for.
    ''' </summary>
    Public Function fpsCoef() As Double
        Return Native.Function.Call(Of Single)("GET_FRAME_TIME") * 30
    End Function

    Public Sub NoLongerNeededSafely(ByVal obj As GTA.Object)
        Try
            If obj IsNot Nothing Then obj.NoLongerNeeded()
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' A plain ini file: [section] lines, each followed by its name=value lines.
    ''' </summary>
    Public Class TSettings
        Dim sFile As String

        Public Sub New(ByVal file As String)
            sFile = file
        End Sub

        ''' <summary>
        ''' The value of name in section; when it is missing, the default, which bWrite also
        ''' writes into the file.
        ''' </summary>
        Public Function settingsGetString(ByVal name As String, ByVal section As String, ByVal defaultValue As String, ByVal bWrite As Boolean) As String
            Dim lines As New List(Of String)
            If IO.File.Exists(sFile) Then lines.AddRange(IO.File.ReadAllLines(sFile))

            Dim iSection = lines.FindIndex(Function(l) l.Trim().Equals("[" + section + "]", StringComparison.OrdinalIgnoreCase))
            If iSection > -1 Then
                For i = iSection + 1 To lines.Count - 1
                    Dim sLine = lines(i).Trim()
                    If sLine.StartsWith("[") Then Exit For
                    Dim iEqual = sLine.IndexOf("="c)
                    If iEqual > 0 AndAlso sLine.Substring(0, iEqual).Trim().Equals(name, StringComparison.OrdinalIgnoreCase) Then
                        Return sLine.Substring(iEqual + 1).Trim()
                    End If
                Next
            End If

            If bWrite Then
                If iSection = -1 Then
                    lines.Add("[" + section + "]")
                    iSection = lines.Count - 1
                End If
                lines.Insert(iSection + 1, name + "=" + defaultValue)
                IO.File.WriteAllLines(sFile, lines)
            End If
            Return defaultValue
        End Function

        ''' <summary>
        ''' A key by its name, e.g. O; the default when the value is not a key's name.
        ''' </summary>
        Public Function settingsGetKey(ByVal name As String, ByVal section As String, ByVal defaultKey As Keys, ByVal bWrite As Boolean) As Keys
            Try
                Return [Enum].Parse(GetType(Keys), settingsGetString(name, section, defaultKey.ToString(), bWrite), True)
            Catch
                Return defaultKey
            End Try
        End Function
    End Class

End Class
