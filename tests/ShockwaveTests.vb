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

    Public Sub New()
        World.Reset()
        Console.SetOut(Output)
        Script = New EMPShockwave
    End Sub

    ' The game console's lines since the last call.
    Private Function Printed() As String()
        Dim lines = Output.ToString.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
        Output.GetStringBuilder.Clear()
        Return lines
    End Function

    <Fact>
    Public Sub CreatingTheScriptPrintsTheBanner()
        Assert.Equal(Banner, Printed())
    End Sub
End Class
