' Stand-in for the game's .NET script host (namespaces GTA and GTA.Native), not the game.
' It keeps what it is told (positions, velocities, keys held, the active camera), records
' what scripts ask of the game (Native.Function.Calls, Game.Console.Lines, Graphics.Texts)
' and answers each native with the value set for its name in Native.Function.Answers (a
' Func(Of Object(), Object) there is called with the arguments), else the type's default,
' also into out arguments. No physics, rendering or animation of its own.
Namespace GTA

    Public Enum GameKey
        Attack
        MoveForward
        MoveBackward
        MoveLeft
        MoveRight
    End Enum

    Public Enum Bone
        Root
    End Enum

    Public Class Room
    End Class

    Public Structure Vector3
        Public X, Y, Z As Single
        Private Shared ReadOnly rand As New Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As New Vector3(0, 0, -1)
        Public Shared ReadOnly Property RelativeRight As New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As New Vector3(-1, 0, 0)

        Public Function Length() As Single
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function

        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim len = v.Length()
            Return If(len = 0, v, v * (1 / len))
        End Function

        ''' <summary>A point at this distance in a random direction on the ground plane.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a = rand.NextDouble() * 2 * Math.PI
            Return Me + New Vector3(Math.Cos(a), Math.Sin(a), 0) * distance
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator

        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    ''' <summary>Rotations are in degrees: X pitch, Y roll, Z heading (0 looks along +Y).</summary>
    Public NotInheritable Class Helper
        Public Shared Function DegreeToRadian(degrees As Double) As Double
            Return degrees * Math.PI / 180
        End Function

        Public Shared Function RotationToDirection(rotation As Vector3) As Vector3
            Dim pitch = DegreeToRadian(rotation.X), heading = DegreeToRadian(rotation.Z)
            Return New Vector3(-Math.Sin(heading) * Math.Cos(pitch), Math.Cos(heading) * Math.Cos(pitch), Math.Sin(pitch))
        End Function

        Public Shared Function DirectionToRotation(direction As Vector3, roll As Single) As Vector3
            direction = Vector3.Normalize(direction)
            Return New Vector3(Math.Asin(direction.Z) * 180 / Math.PI, roll, Math.Atan2(-direction.X, direction.Y) * 180 / Math.PI)
        End Function
    End Class

    Public Class [Object]
        Public Model As String
        Public Position, Rotation, Velocity As Vector3
        Public CurrentRoom As Room

        Public ReadOnly Property Heading As Single
            Get
                Return (Rotation.Z Mod 360 + 360) Mod 360
            End Get
        End Property

        Public Sub ApplyForce(force As Vector3)
            Native.Function.Record("Object.ApplyForce", Me, force)
        End Sub

        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Dim h = Helper.DegreeToRadian(Heading)
            Return Position + New Vector3(offset.X * Math.Cos(h) - offset.Y * Math.Sin(h), offset.X * Math.Sin(h) + offset.Y * Math.Cos(h), offset.Z)
        End Function

        Public Sub NoLongerNeeded()
            Native.Function.Record("Object.NoLongerNeeded", Me)
        End Sub

        Public Sub Delete()
            World.Objects.Remove(Me)
            Native.Function.Record("Object.Delete", Me)
        End Sub

        Public Overrides Function ToString() As String
            Return "Object " + Model
        End Function
    End Class

    Public Class Ped
        Public Position, Velocity As Vector3
        Public Visible As Boolean = True
        Public PreventRagdoll As Boolean = True
        Public CurrentRoom As Room
        Public ReadOnly Euphoria As New EuphoriaMessages

        Public Sub Detach()
            Native.Function.Record("Ped.Detach", Me)
        End Sub

        Public Overrides Function ToString() As String
            Return "Ped"
        End Function
    End Class

    Public Class EuphoriaMessages
        Public ReadOnly BeingShot As New EuphoriaMessage
    End Class

    Public Class EuphoriaMessage
        Public Sub Start(duration As Integer)
            Native.Function.Record("Euphoria.BeingShot.Start", duration)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As New Ped
    End Class

    Public Class Camera
        Public FOV As Single
        Public Rotation As Vector3

        Public ReadOnly Property isActive As Boolean
            Get
                Return Game.ActiveCamera Is Me
            End Get
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return Helper.RotationToDirection(Rotation)
            End Get
        End Property

        Public ReadOnly Property Heading As Single
            Get
                Return (Rotation.Z Mod 360 + 360) Mod 360
            End Get
        End Property

        Public Sub Activate()
            Game.ActiveCamera = Me
        End Sub

        Public Sub Deactivate()
            If isActive Then Game.ActiveCamera = Nothing
        End Sub

        Public Overrides Function ToString() As String
            Return "Camera"
        End Function
    End Class

    Public Class AnimationSet
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class ObjectCollection
        Inherits List(Of Object)

        Public Sub New(items As IEnumerable(Of Object))
            MyBase.New(items)
        End Sub
    End Class

    Public Class GameConsole
        Public ReadOnly Lines As New List(Of String)

        Public Sub Print(text As String)
            Lines.Add(text)
        End Sub
    End Class

    Public Class Graphics
        Public ReadOnly Texts As New List(Of String)

        ''' <summary>
        ''' The x and y arguments are ignored and only the text is kept, whereas the host draws the
        ''' text at that screen position.
        ''' </summary>
        Public Sub DrawText(text As String, x As Single, y As Single)
            Texts.Add(text)
        End Sub
    End Class

    Public NotInheritable Class World
        Public Shared ReadOnly Objects As New List(Of [Object])

        Public Shared Function CreateObject(model As String, position As Vector3) As [Object]
            Dim created As New [Object] With {.Model = model, .Position = position}
            Objects.Add(created)
            Native.Function.Record("World.CreateObject", model, position)
            Return created
        End Function

        Public Shared Function GetAllObjects(model As String) As [Object]()
            Return Objects.FindAll(Function(o) o.Model = model).ToArray()
        End Function
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Console As New GameConsole
        Public Shared ReadOnly KeysHeld As New HashSet(Of GameKey)
        Public Shared LocalPlayer As New Player
        ''' <summary>The game's own camera, current while no script camera is active.</summary>
        Public Shared GameCamera As New Camera
        Public Shared ActiveCamera As Camera
        Public Shared TimeScale As Single = 1

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(ActiveCamera, GameCamera)
            End Get
        End Property

        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return KeysHeld.Contains(key)
        End Function

        Public Shared Sub WaitInCurrentScript(ms As Integer)
            ' This sleep blocks the calling thread. Nothing here advances while it waits, unlike
            ' the game, where frames keep running during a script's wait.
            Threading.Thread.Sleep(ms)
        End Sub

        ''' <summary>A new game: forgets every record, answer, key, object, script and camera.</summary>
        Public Shared Sub Reset()
            Native.Function.Calls.Clear()
            Native.Function.Answers.Clear()
            Console.Lines.Clear()
            KeysHeld.Clear()
            World.Objects.Clear()
            Script.Scripts.Clear()
            LocalPlayer = New Player
            GameCamera = New Camera
            ActiveCamera = Nothing
            TimeScale = 1
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys

        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String

        Public Sub New(command As String)
            Me.Command = command
        End Sub
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics

        Public Sub New(graphics As Graphics)
            Me.Graphics = graphics
        End Sub
    End Class

    Public MustInherit Class Script
        Public Delegate Sub ScriptCommandDelegate(sender As Script, Parameter As ObjectCollection)

        Friend Shared ReadOnly Scripts As New Dictionary(Of Guid, Script)
        Private ReadOnly commands As New Dictionary(Of String, ScriptCommandDelegate)
        Private scriptGuid As Guid

        Public Interval As Integer = 100

        Public Event Tick As EventHandler
        Public Event KeyDown As EventHandler(Of KeyEventArgs)
        Public Event KeyUp As EventHandler(Of KeyEventArgs)
        Public Event ConsoleCommand As EventHandler(Of ConsoleEventArgs)
        Public Event PerFrameDrawing As EventHandler(Of GraphicsEventArgs)

        ''' <summary>Script commands sent to this GUID reach this script.</summary>
        Public Property GUID As Guid
            Get
                Return scriptGuid
            End Get
            Set(value As Guid)
                scriptGuid = value
                Scripts(value) = Me
            End Set
        End Property

        Public ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        Public Function Exists(thing As Object) As Boolean
            If TypeOf thing Is [Object] Then Return World.Objects.Contains(DirectCast(thing, [Object]))
            Return thing IsNot Nothing
        End Function

        Public Sub Wait(ms As Integer)
            Threading.Thread.Sleep(ms)
        End Sub

        Public Sub BindScriptCommand(command As String, handler As ScriptCommandDelegate)
            commands(command) = handler
        End Sub

        Public Sub SendScriptCommand(toGuid As String, command As String, ParamArray args() As Object)
            Native.Function.Record("SendScriptCommand", New Object() {toGuid, command}.Concat(args).ToArray())
            Dim target As Script = Nothing
            Dim handler As ScriptCommandDelegate = Nothing
            If Scripts.TryGetValue(New Guid(toGuid), target) AndAlso target.commands.TryGetValue(command, handler) Then
                handler(Me, New ObjectCollection(args))
            End If
        End Sub

        ' What the host does: tick the script, hand on keys, console lines and frames.
        Public Sub DoTick()
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Public Sub DoKeyDown(key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(key))
        End Sub

        Public Sub DoKeyUp(key As Keys)
            RaiseEvent KeyUp(Me, New KeyEventArgs(key))
        End Sub

        Public Sub DoConsoleCommand(command As String)
            RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs(command))
        End Sub

        Public Sub DoPerFrameDrawing(graphics As Graphics)
            RaiseEvent PerFrameDrawing(Me, New GraphicsEventArgs(graphics))
        End Sub
    End Class

End Namespace

Namespace GTA.Native

    ''' <summary>An out argument: the native writes its answer into Value.</summary>
    Public Class Pointer
        Public ReadOnly Type As Type
        Public Value As Object

        Public Sub New(type As Type)
            Me.Type = type
        End Sub
    End Class

    Public NotInheritable Class [Function]
        Public Shared ReadOnly Calls As New List(Of KeyValuePair(Of String, Object()))
        Public Shared ReadOnly Answers As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Shared Sub Record(name As String, ParamArray args() As Object)
            Calls.Add(New KeyValuePair(Of String, Object())(name, args))
        End Sub

        Public Shared Sub [Call](name As String, ParamArray args() As Object)
            [Call](Of Object)(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args() As Object) As T
            Record(name, args)
            Dim answer As Object = Nothing
            Answers.TryGetValue(name, answer)
            Dim computed = TryCast(answer, Func(Of Object(), Object))
            If computed IsNot Nothing Then answer = computed(args)
            For Each out In args.OfType(Of Pointer)()
                out.Value = ConvertTo(answer, out.Type)
            Next
            Return ConvertTo(answer, GetType(T))
        End Function

        Private Shared Function ConvertTo(value As Object, type As Type) As Object
            If value Is Nothing Then Return If(type.IsValueType, Activator.CreateInstance(type), Nothing)
            If type.IsInstanceOfType(value) Then Return value
            Return Convert.ChangeType(value, type, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
