' Each test builds its scene in a new world, creates the real script as the game does and raises
' the game's events on it through the stand-in's host side.
Public Class ShockwaveTests
    Private Shared ReadOnly Banner As String() = {
        "-------------------------",
        "EMP Shockwave v1.0 by CalvoNia",
        "Press NumPad5 to launch an emp shockwave.",
        "sw_sounds: Toggle shockwave sounds on/off.",
        "sw_enabled: Enable/disable the shockwave ability.",
        "sw_effects: Toggle shockwave slow motion effects on/off.",
        "sw_wanted: Toggle shockwave wanted levels on/off.",
        "sw_showCommands: Show all shockwave console commands.",
        "-------------------------"}
    Private ReadOnly Output As New IO.StringWriter
    Private ReadOnly Script As EMPShockwave

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from a reset world and a
    ''' fresh script. Output is redirected before the script is created so that the banner printed
    ''' by its constructor is captured.
    ''' </summary>
    Public Sub New()
        World.Reset()
        Console.SetOut(Output)
        Script = New EMPShockwave
    End Sub

    ' The game console's lines since the last call.
    Private Function Printed() As String()
        ' Clearing the buffer makes each call return only the lines printed since the last call.
        ' Empty lines are dropped.
        Dim lines = Output.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Output.GetStringBuilder.Clear()
        Return lines
    End Function

    ''' <summary>
    ''' Things are placed at height 0, with y defaulting to 0. Since Reset leaves the player at the
    ''' origin, x is the distance from the player.
    ''' </summary>
    Private Shared Function Add(Of T As {Thing, New})(x As Single, Optional y As Single = 0) As T
        Return World.Add(New T With {.Position = New Vector3(x, y, 0)})
    End Function

    Private Shared Sub Untouched(thing As Thing)
        Assert.Equal(New Vector3, thing.Force)
        Assert.Empty(thing.Effects)
    End Sub

    <Fact>
    Public Sub CreatingTheScriptPrintsTheBanner()
        Assert.Equal(Banner, Printed())
    End Sub

    <Fact>
    Public Sub RControlKeyBlastsWhatIsInRange()
        Dim near = Add(Of Ped)(10), far = Add(Of Ped)(30), seated = Add(Of Ped)(0, -5)
        near.PreventRagdoll = True
        seated.CurrentVehicle = Add(Of Vehicle)(0, -5)
        Dim car = Add(Of Vehicle)(10), farCar = Add(Of Vehicle)(22)
        Dim prop = Add(Of GTA.Object)(10), farProp = Add(Of GTA.Object)(30)
        prop.Attached = True

        ' NumPad5 is the key the banner names, yet it neither touches anything nor advances the
        ' clock.
        Script.PressKey(Keys.NumPad5)
        Untouched(near)
        Assert.Equal(0, Game.Time)

        Script.PressKey(Keys.RControlKey)
        ' The stub's ForceRagdoll does nothing while PreventRagdoll is set. This assertion
        ' therefore holds only if the script clears that flag on the ped before ragdolling it.
        Assert.True(near.Ragdolled And near.isDead)
        Assert.Equal(New Vector3(10, 0, 5), near.Force)
        Assert.Equal({"bang_blood", "break_electrical_fire_lg"}, near.Effects)
        ' The ped at 30 lies outside the blast. The seated ped is only 5 away and is still spared,
        ' because it is in a vehicle. The player is spared too.
        For Each ped In {far, seated, World.Player.Character}
            Untouched(ped)
            Assert.False(ped.Ragdolled Or ped.isDead)
        Next
        Assert.Equal(New Vector3(15, 0, 5), car.Force)
        Assert.Equal({"ambient_flies_sparked", "break_electrical_fire_lg"}, car.Effects)
        Assert.True(car.EngineHealth = -10 And car.HazardLightsOn And car.isOnFire)
        ' The car at 22 is spared while the one at 10 is hit, because Near includes only distances
        ' up to the radius.
        Untouched(farCar)
        Assert.False(farCar.HazardLightsOn Or farCar.isOnFire)
        Assert.False(prop.Attached)
        Assert.Equal(New Vector3(5, 0, 5), prop.Force)
        Assert.Equal({"ambient_flies_sparked"}, prop.Effects)
        Untouched(farProp)
        Assert.Equal(1, World.Player.WantedLevel)
        Assert.Equal(1, Game.TimeScale)
        ' Script.Wait advances the clock by ms times the TimeScale in force at that moment. The
        ' 875 total therefore depends on the order of the script's waits and its time-scale
        ' changes.
        Assert.Equal(800 + 75, Game.Time)
    End Sub

    <Fact>
    Public Sub ThePlayersOwnVehicleIsSpared()
        Dim own = Add(Of Vehicle)(0), other = Add(Of Vehicle)(10)
        World.Player.Character.CurrentVehicle = own
        Script.PressKey(Keys.RControlKey)
        ' The player's own car sits at the origin, inside the blast, and still gets no force or
        ' effects.
        Untouched(own)
        Assert.Equal(-10, other.EngineHealth)
    End Sub

    <Fact>
    Public Sub NoBlastWhileTheGesturePlaysOrThePlayerCannotAct()
        Dim player = World.Player.Character
        Script.PressKey(Keys.RControlKey)
        ' The first blast moves the clock only 875 ms, which is still within the 2000 ms gesture.
        ' The second press is therefore refused, and the wanted level stays at 1.
        Script.PressKey(Keys.RControlKey)
        Assert.Equal(1, World.Player.WantedLevel)

        ' Moving past the whole gesture ends it. Each of the three states is then set alone, and
        ' each one by itself refuses a blast.
        Game.Time += PedAnimation.GestureLength
        For Each cannotAct As Action(Of Boolean) In {
                Sub(v) player.isGettingUp = v, Sub(v) player.isDead = v, Sub(v) player.isInAir = v}
            cannotAct(True)
            Script.PressKey(Keys.RControlKey)
            cannotAct(False)
        Next
        Assert.Equal(1, World.Player.WantedLevel)
        Script.PressKey(Keys.RControlKey)
        Assert.Equal(2, World.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub EachBlastRaisesTheWantedLevelUpToSix()
        World.Player.WantedLevel = 5
        Script.PressKey(Keys.RControlKey)
        Assert.Equal(6, World.Player.WantedLevel)
        Game.Time += PedAnimation.GestureLength
        Script.PressKey(Keys.RControlKey)
        Assert.Equal(6, World.Player.WantedLevel)
    End Sub

    <Theory>
    <InlineData("sw_sounds", "sounds")>
    <InlineData("sw_enabled", "ability")>
    <InlineData("sw_effects", "effects")>
    <InlineData("sw_wanted", "wanted level")>
    Public Sub ToggleCommandsPrintTheNewState(command As String, what As String)
        ' This discards the banner printed when the script was created, so only the two toggle
        ' lines remain.
        Printed()
        Script.RaiseCommand(command)
        Script.RaiseCommand(command)
        Assert.Equal({$"--Shockwave {what} disabled!--", $"--Shockwave {what} enabled!--"}, Printed())
    End Sub

    <Fact>
    Public Sub CommandsTurnPartsOfTheBlastOff()
        Dim ped = Add(Of Ped)(10)
        Script.RaiseCommand("sw_enabled")
        Script.PressKey(Keys.RControlKey)
        ' While the ability is disabled, the clock stays at 0, so none of the blast's waits run.
        Assert.Equal(0, Game.Time)

        Script.RaiseCommand("sw_enabled")
        Script.RaiseCommand("sw_effects")
        Script.RaiseCommand("sw_wanted")
        Script.PressKey(Keys.RControlKey)
        Assert.True(ped.isDead)
        ' With effects and wanted levels off, the blast waits 800 ms instead of 875 ms, and the
        ' wanted level is left at 0.
        Assert.Equal(800, Game.Time)
        Assert.Equal(0, World.Player.WantedLevel)
    End Sub

    <Fact>
    Public Sub ShowCommandsPrintsTheBannerAndOtherCommandsNothing()
        Printed()
        Script.RaiseCommand("sw_showCommands")
        Assert.Equal(Banner, Printed())
        Script.RaiseCommand("sw_unknown")
        ' An unknown command prints nothing.
        Assert.Empty(Printed())
    End Sub

    <Fact>
    Public Sub CreditShowsUntilTheFirstTickHasWaited15Seconds()
        Assert.Equal({"Shockwave v1.0 by Ralvinex Zenbelio and Dradato Lanvodex at (20, 20)"}, Script.RaiseFrame().Drawn)
        Script.RaiseTick()
        ' The first tick waits 15000 ms. At TimeScale 1, the stub's Wait adds exactly that to the
        ' clock, and frames drawn afterwards are empty.
        Assert.Equal(15000, Game.Time)
        Assert.Empty(Script.RaiseFrame().Drawn)
    End Sub
End Class
