' The start: does the host's part for RadicalSnowman, beside the mod-menu stand-in, and plays
' it from lines typed on standard input (see README.md). After each line it prints what the
' script asked of the game since the line before.
Module Program

    ''' <summary>
    ''' Invariant culture makes camera angles parse with a dot, and makes floats in the report print
    ''' with a dot, on any machine locale.
    ''' </summary>
    ReadOnly culture As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
    ''' <summary>
    ''' How many entries of Native.Function.Calls have already been reported; report skips these so
    ''' each line shows only the calls it caused.
    ''' </summary>
    Dim callsSeen As Integer = 0
    ''' <summary>
    ''' The same count for Game.Console.Lines.
    ''' </summary>
    Dim linesSeen As Integer = 0

    Sub Main()
        Dim modMenu As New ModMenu()
        Dim snowman As New RadicalSnowman()
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Console.WriteLine("> " + line)
            Dim words = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            ' Everything after the first word, with its inner spaces kept, so "console a b" hands
            ' "a b" to the script; with one word only, rest is empty.
            Dim rest = If(words.Length > 1, line.Trim().Substring(words(0).Length).Trim(), "")
            Select Case If(words.Length > 0, words(0), "")
                Case "tick"
                    ' Each tick first sleeps the script's Interval, so timing between ticks
                    ' resembles the host's.
                    For i = 1 To Integer.Parse(rest)
                        Threading.Thread.Sleep(snowman.Interval)
                        snowman.DoTick()
                    Next
                Case "key"
                    ' Parsed case-insensitively, so "key up" gives Keys.Up; down and up are sent
                    ' together as one press.
                    Dim key As Keys = [Enum].Parse(GetType(Keys), rest, True)
                    snowman.DoKeyDown(key)
                    snowman.DoKeyUp(key)
                Case "hold"
                    ' The key stays in KeysHeld, and so reads as pressed on every tick, until a
                    ' matching release line.
                    Game.KeysHeld.Add([Enum].Parse(GetType(GameKey), rest, True))
                Case "release"
                    Game.KeysHeld.Remove([Enum].Parse(GetType(GameKey), rest, True))
                Case "console"
                    snowman.DoConsoleCommand(rest)
                Case "menu", "closemenu"
                    modMenu.Send(words(0))
                Case "native"
                    ' Only the second and third words are used, and the answer is stored as a
                    ' string; the stub converts it to whatever type the native's caller asks for.
                    GTA.Native.Function.Answers(words(1)) = words(2)
                Case "camera"
                    ' Pitch, roll and heading in degrees, in that order.
                    Game.GameCamera.Rotation = New Vector3(Single.Parse(words(1), culture), Single.Parse(words(2), culture), Single.Parse(words(3), culture))
                Case "draw"
                    ' A new Graphics for each draw line, so only the texts of this one frame are
                    ' printed.
                    Dim frame As New GTA.Graphics()
                    snowman.DoPerFrameDrawing(frame)
                    frame.Texts.ForEach(Sub(t) Console.WriteLine("  drawn: " + t))
                Case Else
                    Console.WriteLine("  unknown line: " + line)
            End Select
            report()
            line = Console.ReadLine()
        End While
    End Sub

    ' Native calls and the stand-in's records in order, a repeat counted; console lines; the board.
    Private Sub report()
        Dim calls = GTA.Native.Function.Calls
        ' GroupBy merges equal calls anywhere in the new batch, printed at the place of the first
        ' one. For example, two STOP_SOUND(3) calls among others print once as "STOP_SOUND(3) x2".
        For Each repeats In calls.Skip(callsSeen).GroupBy(Function(c) c.Key + "(" + String.Join(", ", c.Value.Select(AddressOf show)) + ")")
            Console.WriteLine("  " + repeats.Key + If(repeats.Count() > 1, " x" & repeats.Count(), ""))
        Next
        callsSeen = calls.Count
        For Each entry In Game.Console.Lines.Skip(linesSeen)
            Console.WriteLine("  console: " + entry)
        Next
        linesSeen = Game.Console.Lines.Count
        ' Every object of model "snowman" still in the world, after this line's changes.
        For Each board In World.GetAllObjects("snowman")
            Console.WriteLine("  board: position {0} velocity {1} rotation {2}", board.Position, board.Velocity, board.Rotation)
        Next
    End Sub

    Private Function show(ByVal arg As Object) As String
        Dim out = TryCast(arg, GTA.Native.Pointer)
        ' An out argument prints as & followed by the value the native wrote into it.
        If out IsNot Nothing Then Return "&" + show(out.Value)
        ' Up to three decimals, trailing zeros dropped: 1.5 gives "1.5", 0.12345 gives "0.123".
        If TypeOf arg Is Single OrElse TypeOf arg Is Double Then Return CDbl(arg).ToString("0.###", culture)
        Return If(arg Is Nothing, "Nothing", arg.ToString())
    End Function

End Module
