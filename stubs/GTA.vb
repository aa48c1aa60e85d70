' A plain stand-in for the game's .NET scripting API, which needs the game itself and which no
' registry serves. It holds only what src/EMPShockwave.vb calls, on a small in-memory world, and
' the host's side: World.Reset and World.Add to build a scene, Script.PressKey, RaiseTick,
' RaiseCommand and RaiseFrame to raise the events as the game does. Nothing is rendered: forces
' and effects are kept on the things they hit, for the host to show.

' A gesture plays for GestureLength ms of game time, then stops.
Public Class PedAnimation
    Public Const GestureLength As Integer = 2000
    Private playing As String
    Private startTime As Integer

    Public Sub Play(animSet As AnimationSet, name As String, speed As Single)
        playing = animSet.Name & "/" & name
        startTime = Game.Time
    End Sub

    Public Function isPlaying(animSet As AnimationSet, name As String) As Boolean
        Return playing = animSet.Name & "/" & name AndAlso Game.Time < startTime + GestureLength
    End Function
End Class

Public Class AnimationSet
    Public ReadOnly Name As String

    Public Sub New(name As String)
        Me.Name = name
    End Sub
End Class

Public Class KeyEventArgs
    Inherits EventArgs
    Public Key As Keys
End Class

Public Class ConsoleEventArgs
    Inherits EventArgs
    Public Command As String
End Class

Public Class GraphicsEventArgs
    Inherits EventArgs
    Public ReadOnly Graphics As New Graphics
End Class

' Keeps what a frame draws, one line a text: "text at (x, y)".
Public Class Graphics
    Public ReadOnly Drawn As New List(Of String)

    Public Sub DrawText(text As String, x As Single, y As Single, color As Color)
        Drawn.Add($"{text} at ({x}, {y})")
    End Sub
End Class

Public Class Script
    Public Property Interval As Integer
    Public Event KeyDown(sender As Object, e As KeyEventArgs)
    Public Event KeyUp(sender As Object, e As KeyEventArgs)
    Public Event Tick(sender As Object, e As EventArgs)
    Public Event ConsoleCommand(sender As Object, e As ConsoleEventArgs)
    Public Event PerFrameDrawing(sender As Object, e As GraphicsEventArgs)

    Public ReadOnly Property Player As Player
        Get
            Return World.Player
        End Get
    End Property

    ' The script's thread waits while ms pass; the game clock runs at Game.TimeScale meanwhile.
    Public Sub Wait(ms As Integer)
        Game.Time += CInt(ms * Game.TimeScale)
    End Sub

    Public Function Exists(thing As Thing) As Boolean
        Return thing IsNot Nothing AndAlso World.Things.Contains(thing)
    End Function

    Public Sub PressKey(key As Keys)
        RaiseEvent KeyDown(Me, New KeyEventArgs With {.Key = key})
        RaiseEvent KeyUp(Me, New KeyEventArgs With {.Key = key})
    End Sub

    Public Sub RaiseTick()
        RaiseEvent Tick(Me, EventArgs.Empty)
    End Sub

    Public Sub RaiseCommand(command As String)
        RaiseEvent ConsoleCommand(Me, New ConsoleEventArgs With {.Command = command})
    End Sub

    Public Function RaiseFrame() As Graphics
        Dim e As New GraphicsEventArgs
        RaiseEvent PerFrameDrawing(Me, e)
        Return e.Graphics
    End Function
End Class

Public Class Game
    Public Shared ReadOnly Console As New GameConsole
    Public Shared TimeScale As Single = 1
    ' The game clock, in ms.
    Public Shared Time As Integer
End Class

Public Class GameConsole
    Public Sub Print(text As String)
        ' This writes to standard output, not to the game's own console, so tests can capture it
        ' with Console.SetOut.
        System.Console.WriteLine(text)
    End Sub
End Class

Public Class Player
    Public Character As Ped
    Public WantedLevel As Integer
    ' The level set by ALTER_WANTED_LEVEL, applied by APPLY_WANTED_LEVEL_CHANGE_NOW.
    Friend NewWantedLevel As Integer
End Class

' What the world holds: peds, vehicles and objects.
Public MustInherit Class Thing
    Public Position As Vector3
    Public Force As Vector3
    Public ReadOnly Effects As New List(Of String)

    Public Sub ApplyForce(direction As Vector3, rotation As Vector3)
        ' Only the direction is added up. The rotation argument is ignored here, though in the
        ' game it changes how the force acts on the entity.
        Force += direction
    End Sub

    Public Shared Operator =(a As Thing, b As Thing) As Boolean
        Return a Is b
    End Operator

    Public Shared Operator <>(a As Thing, b As Thing) As Boolean
        Return a IsNot b
    End Operator
End Class

Public Class Ped
    Inherits Thing
    Public CurrentVehicle As Vehicle
    Public isGettingUp, isDead, isInAir, PreventRagdoll, Ragdolled As Boolean
    Public ReadOnly Animation As New PedAnimation

    Public Sub ForceRagdoll(ms As Integer, flag As Boolean)
        ' The duration and flag are ignored, so a ragdoll never ends here, unlike in the game. A
        ' ped with PreventRagdoll set is left unchanged.
        If Not PreventRagdoll Then Ragdolled = True
    End Sub

    Public Sub Die()
        isDead = True
    End Sub
End Class

Public Class Vehicle
    Inherits Thing
    Public EngineHealth As Single = 1000
    Public HazardLightsOn, isOnFire As Boolean
End Class

Public Class [Object]
    Inherits Thing
    Public Attached As Boolean

    Public Sub Detach()
        Attached = False
    End Sub
End Class

Public Class World
    Public Shared ReadOnly Things As New List(Of Thing)
    ' Effects triggered at a position: "name at (x, y, z)".
    Public Shared ReadOnly Effects As New List(Of String)
    Public Shared Player As Player

    Shared Sub New()
        Reset()
    End Sub

    ' Empties the world but for the player's character, on foot at the origin, and starts the clock anew.
    Public Shared Sub Reset()
        Things.Clear()
        Effects.Clear()
        Player = New Player With {.Character = Add(New Ped)}
        Game.Time = 0
        Game.TimeScale = 1
    End Sub

    Public Shared Function Add(Of T As Thing)(thing As T) As T
        Things.Add(thing)
        Return thing
    End Function

    Private Shared Function Near(Of T As Thing)(position As Vector3, radius As Single) As T()
        Return Things.OfType(Of T).Where(Function(thing) thing.Position.DistanceTo(position) <= radius).ToArray
    End Function

    Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
        Return Near(Of Ped)(position, radius)
    End Function

    Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
        Return Near(Of Vehicle)(position, radius)
    End Function

    Public Shared Function GetAllObjects() As [Object]()
        Return Things.OfType(Of [Object]).ToArray
    End Function
End Class

Public Structure Vector3
    Public X, Y, Z As Single
    Public Shared ReadOnly WorldUp As New Vector3(0, 0, 1)
    Public Shared ReadOnly WorldNorth As New Vector3(0, 1, 0)

    Public Sub New(x As Single, y As Single, z As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
    End Sub

    Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
    End Operator

    Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
        Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
    End Operator

    Public Shared Operator *(a As Vector3, f As Single) As Vector3
        Return New Vector3(a.X * f, a.Y * f, a.Z * f)
    End Operator

    Public Function DistanceTo(other As Vector3) As Single
        Dim d = other - Me
        Return CSng(Math.Sqrt(d.X * d.X + d.Y * d.Y + d.Z * d.Z))
    End Function

    Public Shared Function Normalize(v As Vector3) As Vector3
        Return v * (1 / v.DistanceTo(New Vector3))
    End Function

    Public Overrides Function ToString() As String
        Return $"({X}, {Y}, {Z})"
    End Function
End Structure

Namespace Native
    Public Class Parameter
        Public ReadOnly Value As Object

        Private Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As String) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(value As Double) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(value As Thing) As Parameter
            Return New Parameter(value)
        End Operator

        Public Shared Widening Operator CType(value As Player) As Parameter
            Return New Parameter(value)
        End Operator
    End Class

    Public Class [Function]
        Public Shared Sub [Call](name As String, ParamArray args As Parameter())
            Dim a = args.Select(Function(p) p.Value).ToArray
            Select Case name
                Case "ALTER_WANTED_LEVEL"
                    CType(a(0), Player).NewWantedLevel = CInt(a(1))
                Case "APPLY_WANTED_LEVEL_CHANGE_NOW"
                    CType(a(0), Player).WantedLevel = CType(a(0), Player).NewWantedLevel
                Case "TRIGGER_PTFX"
                    ' The name and position are recorded, and no particles are drawn. Any
                    ' arguments past the position are ignored.
                    World.Effects.Add($"{a(0)} at {New Vector3(a(1), a(2), a(3))}")
                Case "TRIGGER_PTFX_ON_PED_BONE", "TRIGGER_PTFX_ON_VEH", "TRIGGER_PTFX_ON_OBJ"
                    CType(a(1), Thing).Effects.Add(CStr(a(0)))
                Case Else
                    ' Natives not listed here throw in this stub, while the game runs whatever
                    ' native it is asked for.
                    Throw New NotSupportedException("The stand-in has no native " & name)
            End Select
        End Sub
    End Class
End Namespace
