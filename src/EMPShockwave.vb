' Adds a key-triggered shockwave to the game world around the player character. On a right Control
' press the key handler plays a gesture and then kills nearby peds on foot. It also wrecks and
' ignites nearby vehicles, flings objects, can slow the game and can raise the wanted level. Five
' flags decide which of these parts run: the console handler toggles four of them, and the tick
' and draw handlers share the fifth to show a credit line for a while after loading.
Imports GTA
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Media

Public Class EMPShockwave
    Inherits Script
    ''' <summary>
    ''' Loaded from a path relative to the game folder and played only when toggleSounds is on.
    ''' </summary>
    Private externalSound As SoundPlayer
    Private toggleSounds As Boolean = True
    ''' <summary>
    ''' Paired with AnimName to both play the gesture and detect that it is still playing, so a
    ''' second press during the gesture does nothing.
    ''' </summary>
    Public AnimSet As AnimationSet
    Public AnimName As String = "damn"
    Private modEnabled As Boolean = True
    Private toggleEffects As Boolean = True
    Private toggleWanted As Boolean = True
    ''' <summary>
    ''' Starts True so the draw handler shows the credit text until the first tick's 15-second wait
    ''' clears it.
    ''' </summary>
    Private showModInfo As Boolean = True

    Public Sub New()
        ' Runs the tick handler every 10 ms; only the first tick does real work.
        Interval = 10
        externalSound = New SoundPlayer
        externalSound.SoundLocation = ".\scripts\Shockwave\shockwave.wav"
        AnimSet = New AnimationSet("gestures@male")
        Game.Console.Print("-------------------------")
        Game.Console.Print("EMP Shockwave v1.0 by CalvoNia")
        Game.Console.Print("Press NumPad5 to launch an emp shockwave.")
        Game.Console.Print("sw_sounds: Toggle shockwave sounds on/off.")
        Game.Console.Print("sw_enabled: Enable/disable the shockwave ability.")
        Game.Console.Print("sw_effects: Toggle shockwave slow motion effects on/off.")
        Game.Console.Print("sw_wanted: Toggle shockwave wanted levels on/off.")
        Game.Console.Print("sw_showCommands: Show all shockwave console commands.")
        Game.Console.Print("-------------------------")
    End Sub

    ''' <summary>
    ''' The empty branches are guards: the blast fires only if the gesture is not already playing
    ''' and the player is not getting up, dead or airborne.
    ''' </summary>
    Public Sub keyDown(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = Keys.RControlKey Then
            If modEnabled = True Then
                If Player.Character.Animation.isPlaying(AnimSet, AnimName) Then
                ElseIf Player.Character.isGettingUp Then
                ElseIf Player.Character.isDead Then
                ElseIf Player.Character.isInAir Then
                Else
                    Player.Character.Animation.Play(AnimSet, AnimName, 64.0F)
                    ' Pauses this script for 800 ms so the blast lands after the gesture has
                    ' started.
                    Wait(800)
                    If toggleSounds = True Then
                        externalSound.Play()
                    End If
                    ' Peds are gathered once within 25 units, before any effect, so both loops
                    ' below walk the same list.
                    Dim allPeds As Ped() = World.GetPeds(Player.Character.Position, 25)
                    ' Particle failures are swallowed so a missing effect never stops the blast.
                    Try
                        Native.Function.Call("TRIGGER_PTFX", "veh_respray_smoke", Player.Character.Position.X, Player.Character.Position.Y, Player.Character.Position.Z, 0, 0, 0, 1.0)
                    Catch
                    End Try
                    ' Every qualifying ped is made ragdoll before any ped is pushed or killed in
                    ' the second loop; Exists is rechecked because a ped can vanish between the
                    ' gather and the loops.
                    For Each targetPed As Ped In allPeds
                        If Exists(targetPed) Then
                            If targetPed <> Player.Character Then
                                ' Peds inside a vehicle are left alone here and are hit only
                                ' through their vehicle below.
                                If Not Exists(targetPed.CurrentVehicle) Then
                                    Try
                                        targetPed.PreventRagdoll = False
                                        targetPed.ForceRagdoll(800, True)
                                    Catch
                                    End Try
                                End If
                            End If
                        End If
                    Next
                    For Each targetPed As Ped In allPeds
                        If Exists(targetPed) Then
                            If targetPed <> Player.Character Then
                                If Not Exists(targetPed.CurrentVehicle) Then
                                    Try

                                        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "bang_blood", targetPed, 0, 0, 0, 0, 0, 0, 1205, 2.0)
                                        Native.Function.Call("TRIGGER_PTFX_ON_PED_BONE", "break_electrical_fire_lg", targetPed, 0, 1, 0, 0, 0, 0, 1205, 2.0)

                                        ' Pushes the ped away from the player and upward, for
                                        ' example a ped 3 units due east gets
                                        ' Normalize((3,0,0))*10 + (0,0,5) = (10,0,5).
                                        targetPed.ApplyForce(Vector3.Normalize(targetPed.Position - Player.Character.Position) * 10 + Vector3.WorldUp * 5, Vector3.WorldNorth)
                                        targetPed.Die()
                                    Catch
                                    End Try
                                End If
                            End If
                        End If

                    Next

                    ' Vehicles use a smaller radius of 20, and the vehicle the player sits in is
                    ' skipped.
                    For Each veh As Vehicle In World.GetVehicles(Player.Character.Position, 20)
                        If Exists(veh) Then
                            If veh <> Player.Character.CurrentVehicle Then
                                Try
                                    Native.Function.Call("TRIGGER_PTFX_ON_VEH", "ambient_flies_sparked", veh, 0, 0, 0, 0, 0, 0, 4.0)
                                    Native.Function.Call("TRIGGER_PTFX_ON_VEH", "break_electrical_fire_lg", veh, 0, 0, 0, 0, 0, 0, 3.5)
                                    ' Same push as for peds but scaled by 15, so a car due east
                                    ' gets (15,0,5).
                                    veh.ApplyForce(Vector3.Normalize(veh.Position - Player.Character.Position) * 15 + Vector3.WorldUp * 5, Vector3.WorldNorth * 2)
                                    ' A negative engine health, set together with fire and hazard
                                    ' lights, makes the vehicle read as knocked out.
                                    veh.EngineHealth = -10
                                    veh.HazardLightsOn = True
                                    veh.isOnFire = True
                                Catch
                                End Try
                            End If
                        End If
                    Next
                    ' No radius query is used for objects; every object in the world is scanned
                    ' and filtered to those closer than 25 units.
                    For Each obj As GTA.Object In World.GetAllObjects()
                        If Exists(obj) Then
                            If Player.Character.Position.DistanceTo(obj.Position) < 25 Then
                                Try
                                    ' Detached first so attached props can be moved by the force
                                    ' (5 outward plus 5 up).
                                    obj.Detach()
                                    Native.Function.Call("TRIGGER_PTFX_ON_OBJ", "ambient_flies_sparked", obj, 0, 0, 0, 0, 0, 0, 2.0)
                                    obj.ApplyForce(Vector3.Normalize(obj.Position - Player.Character.Position) * 5 + Vector3.WorldUp * 5, Vector3.WorldNorth * 2)
                                Catch
                                End Try
                            End If
                        End If
                    Next

                    If toggleEffects = True Then
                        ' Time runs at 5% speed while this script waits 1500 ms, then normal speed
                        ' is restored.
                        Game.TimeScale = 0.05
                        Wait(1500)
                        Game.TimeScale = 1
                    End If

                    ' Caps the increase at 6: a level of 5 becomes 6, while a level of 6 is left
                    ' unchanged.
                    If Player.WantedLevel < 6 Then
                        If toggleWanted = True Then
                            Native.Function.Call("ALTER_WANTED_LEVEL", Player, Player.WantedLevel + 1)
                            Native.Function.Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Player)
                        End If
                    End If

                End If
            End If
        End If
    End Sub

    Public Sub keyUp(sender As Object, e As GTA.KeyEventArgs) Handles MyBase.KeyUp
    End Sub

    ''' <summary>
    ''' Blocks on the first tick for 15 seconds and then clears the flag, so later ticks return at
    ''' once and the credit text stops drawing.
    ''' </summary>
    Private Sub general_tick(sender As Object, e As EventArgs) Handles MyBase.Tick
        If showModInfo = True Then
            Wait(15000)
            showModInfo = False
        End If

    End Sub

    ''' <summary>
    ''' Each command is a separate If that flips one flag and prints its new state, and text that
    ''' matches none of them is ignored.
    ''' </summary>
    Private Sub console_CMD(ByVal sender As Object, ByVal cmd As GTA.ConsoleEventArgs) Handles MyBase.ConsoleCommand

        If cmd.Command = "sw_sounds" Then
            If toggleSounds Then
                toggleSounds = False
                Game.Console.Print("--Shockwave sounds disabled!--")
            Else
                toggleSounds = True
                Game.Console.Print("--Shockwave sounds enabled!--")
            End If
        End If
        If cmd.Command = "sw_enabled" Then
            If modEnabled Then
                modEnabled = False
                Game.Console.Print("--Shockwave ability disabled!--")
            Else
                modEnabled = True
                Game.Console.Print("--Shockwave ability enabled!--")
            End If
        End If
        If cmd.Command = "sw_effects" Then
            If toggleEffects Then
                toggleEffects = False
                Game.Console.Print("--Shockwave effects disabled!--")
            Else
                toggleEffects = True
                Game.Console.Print("--Shockwave effects enabled!--")
            End If
        End If
        If cmd.Command = "sw_wanted" Then
            If toggleWanted Then
                toggleWanted = False
                Game.Console.Print("--Shockwave wanted level disabled!--")
            Else
                toggleWanted = True
                Game.Console.Print("--Shockwave wanted level enabled!--")
            End If
        End If

        ' Reprints the same help block the constructor prints at load.
        If cmd.Command = "sw_showCommands" Then
            Game.Console.Print("-------------------------")
            Game.Console.Print("EMP Shockwave v1.0 by CalvoNia")
            Game.Console.Print("Press NumPad5 to launch an emp shockwave.")
            Game.Console.Print("sw_sounds: Toggle shockwave sounds on/off.")
            Game.Console.Print("sw_enabled: Enable/disable the shockwave ability.")
            Game.Console.Print("sw_effects: Toggle shockwave slow motion effects on/off.")
            Game.Console.Print("sw_wanted: Toggle shockwave wanted levels on/off.")
            Game.Console.Print("sw_showCommands: Show all shockwave console commands.")
            Game.Console.Print("-------------------------")
        End If

    End Sub

    ''' <summary>
    ''' Draws every frame at (20,20) in slightly translucent white for as long as showModInfo is
    ''' True.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs) Handles MyBase.PerFrameDrawing
        If showModInfo = True Then
            e.Graphics.DrawText("Shockwave v1.0 by Ralvinex Zenbelio and Dradato Lanvodex", 20, 20, Color.FromArgb(200, 255, 255, 255))
        End If
    End Sub

    ''' <summary>
    ''' Shows sMsg on screen at once through a native print call, with time passed straight through
    ''' as its duration.
    ''' </summary>
    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub
End Class
