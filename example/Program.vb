' A short example host, in the game's place: it creates the script as the game would, then plays
' a scene read from standard input, a line a step (the words are in README.md).
Module Program
    Sub Main()
        Dim script As New EMPShockwave
        Dim line = Console.ReadLine
        ' Reading stops when ReadLine gives Nothing at the end of input. A blank line has no
        ' words, so FirstOrDefault gives Nothing, Case Else takes it, and the line is passed on as
        ' a console command.
        Do While line IsNot Nothing
            Dim w = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Select Case w.FirstOrDefault
                Case "player", "ped"
                    ' "player" reuses the world's existing character and "ped" adds a new one.
                    ' Every flag below is set again from this line alone. A flag whose word is
                    ' missing is cleared, so "player 0 0 0 up" also takes the player out of any
                    ' car.
                    Dim ped = If(w(0) = "player", World.Player.Character, World.Add(New Ped))
                    ped.Position = At(w)
                    ' Contains tests whole words of the line, not substrings. A new car is added
                    ' at the ped's position only when "car" is one of the words.
                    ped.CurrentVehicle = If(w.Contains("car"), World.Add(New Vehicle With {.Position = ped.Position}), Nothing)
                    ped.isGettingUp = w.Contains("up")
                    ped.isInAir = w.Contains("air")
                    ped.isDead = w.Contains("dead")
                Case "wanted"
                    World.Player.WantedLevel = CInt(w(1))
                Case "vehicle"
                    World.Add(New Vehicle With {.Position = At(w)})
                Case "object"
                    World.Add(New GTA.Object With {.Position = At(w), .Attached = w.Contains("attached")})
                Case "press"
                    ' The key name must match a Keys member, with the same case as Enum.Parse
                    ' needs, or the parse throws. The scene is printed after each press.
                    script.PressKey(CType([Enum].Parse(GetType(Keys), w(1)), Keys))
                    Report()
                Case "tick"
                    script.RaiseTick()
                Case "frame"
                    For Each drawn In script.RaiseFrame().Drawn
                        Console.WriteLine("frame draws: " & drawn)
                    Next
                Case "wait"
                    ' This advances the clock by the given ms directly, with no Game.TimeScale
                    ' applied, unlike Script.Wait.
                    Game.Time += CInt(w(1))
                Case Else
                    script.RaiseCommand(line)
            End Select
            line = Console.ReadLine
        Loop
    End Sub

    Private Function At(w As String()) As Vector3
        ' The three words after the keyword are x, y and z. A line with fewer words throws, and
        ' CSng reads them in the current culture.
        Return New Vector3(CSng(w(1)), CSng(w(2)), CSng(w(3)))
    End Function

    Private Sub Report()
        For Each thing In World.Things
            Dim text = $"{thing.GetType.Name} at {thing.Position}: force {thing.Force}, effects [{String.Join(", ", thing.Effects)}]"
            If TypeOf thing Is Ped Then
                Dim ped = CType(thing, Ped)
                ' The = here is Thing's reference comparison, so only the player's own character
                ' is tagged.
                text &= $", ragdolled {ped.Ragdolled}, dead {ped.isDead}" & If(ped = World.Player.Character, " (the player)", "")
            ElseIf TypeOf thing Is Vehicle Then
                Dim veh = CType(thing, Vehicle)
                text &= $", engine health {veh.EngineHealth}, hazard lights {veh.HazardLightsOn}, on fire {veh.isOnFire}"
            Else
                ' Anything that is neither a Ped nor a Vehicle is cast to GTA.Object, so a Thing
                ' of any other type would throw here.
                text &= $", attached {CType(thing, GTA.Object).Attached}"
            End If
            Console.WriteLine(text)
        Next
        Console.WriteLine($"effects at a position [{String.Join(", ", World.Effects)}]")
        Console.WriteLine($"wanted level {World.Player.WantedLevel}, time scale {Game.TimeScale}, game clock {Game.Time} ms")
    End Sub
End Module
