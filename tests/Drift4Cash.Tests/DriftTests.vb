Imports System.IO
Imports System.Windows.Forms
Imports GTA
Imports MemBiter
Imports Xunit

''' <summary>
''' Drives the drift script through the stub host and checks what it draws and charges. Each test
''' calls Start for the player's vehicle, presses Enter to insert a coin, then moves time with Drift
''' and Game.AdvanceClock. Drawn finds a text drawn in the latest frame: it gives Nothing when the
''' text is absent, and otherwise a line ending in that text's colour. Collisions and wheel surfaces
''' are set up by writing bytes into the vehicle's simulated memory through Functions. The Game and
''' Functions state shared across tests is static.
''' </summary>
Public Class DriftTests
    <Fact>
    Public Sub EnterInACarInsertsACoinForAMinute()
        Dim car As Vehicle = Start("COIN_PRICE=15")
        Game.LocalPlayer.Character.CurrentVehicle = Nothing
        Script.PressKey(Keys.Enter)
        Game.AdvanceClock(1000)
        Assert.Equal(100, Game.LocalPlayer.Money)
        ' On foot, Enter neither charged the coin nor started the timer.
        Assert.Null(Drawn("59 seconds to go"))

        Game.LocalPlayer.Character.CurrentVehicle = car
        Script.PressKey(Keys.Enter)
        Game.AdvanceClock(1000)
        ' 100 minus the 15 of COIN_PRICE gives 85, and the timer shows one second gone.
        Assert.Equal(85, Game.LocalPlayer.Money)
        Assert.NotNull(Drawn("59 seconds to go"))
        Assert.NotNull(Drawn("SCORE: 0"))
    End Sub

    <Fact>
    Public Sub TheCoinIsChargedOnlyOverTenAndEachCoinAddsAMinute()
        Dim car As Vehicle = Start("COIN_PRICE=15")
        Game.LocalPlayer.Money = 10
        Script.PressKey(Keys.Enter)
        Drift(car)
        Game.AdvanceClock(3100)
        Script.PressKey(Keys.Enter)
        Game.AdvanceClock(1000)
        ' With 10 in hand and a price of 15, nothing is charged, yet the second coin still lifts
        ' the timer to 119 seconds.
        Assert.Equal(10, Game.LocalPlayer.Money)
        Assert.NotNull(Drawn("119 seconds to go"))
        Assert.NotNull(Drawn("SCORE: 6000"))
    End Sub

    <Fact>
    Public Sub ADriftScoresAndIsBankedThreeSecondsLater()
        Dim car As Vehicle = Start()
        Script.PressKey(Keys.Enter)
        Drift(car)
        Assert.NotNull(Drawn("3000 x 1"))
        Drift(car)
        Assert.NotNull(Drawn("6000 x 2"))
        Game.AdvanceClock(2900)
        Assert.NotNull(Drawn("SCORE: 0"))
        ' The combo is not banked 2900 ms after the last drift but is by 3100 ms.
        Game.AdvanceClock(200)
        Assert.NotNull(Drawn("SCORE: 18000"))
    End Sub

    <Fact>
    Public Sub ShortOrSlowDriftsScoreNothingAndSlowingBanksAtOnce()
        Dim car As Vehicle = Start()
        Script.PressKey(Keys.Enter)
        ' Lasting 300, this drift is shorter than the default, and the next one is driven at 7
        ' m/s. Neither may add to the combo by itself.
        Drift(car, 300)
        car.Speed = 7
        Drift(car)
        car.Speed = 20
        Drift(car)
        Assert.NotNull(Drawn("3000 x 2"))
        car.Speed = 5
        ' Dropping to 5 m/s banks within 100 ms, without the three-second wait.
        Game.AdvanceClock(100)
        Assert.NotNull(Drawn("SCORE: 9000"))
    End Sub

    <Fact>
    Public Sub ACountedCollisionDropsTheComboAndShowsRed()
        Dim car As Vehicle = Start()
        Script.PressKey(Keys.Enter)
        Drift(car)
        ' Writes the value at 484 of the car as an address and sets byte 40 there, then byte 336
        ' of the car. The script reads this chain when the tick runs.
        Functions.SetInt(484, car.MemoryAddress, &H30000000)
        Functions.SetByte(40, &H30000000, 77)
        Functions.SetByte(336, car.MemoryAddress, 1)
        Native.Function.Calls.Clear()
        Game.AdvanceClock(100)
        ' The combo is drawn in 255, 255, 0, 0, and an effect was triggered.
        Assert.EndsWith("| 255, 255, 0, 0", Drawn("3000 x 1"))
        Assert.Contains(Native.Function.Calls, Function(c) c.Name = "TRIGGER_PTFX")

        Functions.SetByte(40, &H30000000, 157)
        ' Writes the address at 340 of the car. With byte 40 of that second address set to 221,
        ' the text becomes OUT OF BOUNDS, and 1000 is written at 496 of that address.
        Functions.SetInt(340, car.MemoryAddress, &H30001000)
        Functions.SetByte(40, &H30001000, 221)
        Game.AdvanceClock(100)
        Assert.EndsWith("| 255, 0, 0, 255", Drawn("OUT OF BOUNDS"))
        Assert.Equal(1000, Functions.GetFloat(496, &H30001000))
        Functions.SetByte(336, car.MemoryAddress, 0)
        ' Once the combo is lost, the wait banks nothing.
        Game.AdvanceClock(3100)
        Assert.NotNull(Drawn("SCORE: 0"))
    End Sub

    <Fact>
    Public Sub AWheelOffTheRoadLosesTheCombo()
        Dim car As Vehicle = Start()
        Script.PressKey(Keys.Enter)
        Drift(car)
        ' Grass is written at 3036, the third of the four wheel-surface bytes.
        Functions.SetByte(3036, car.MemoryAddress, CVehicle.WheelSurface.Grass)
        Game.AdvanceClock(100)
        Assert.EndsWith("| 255, 0, 0, 255", Drawn("OUT OF BOUNDS"))
        Functions.SetByte(3036, car.MemoryAddress, 0)
        Game.AdvanceClock(100)
        ' Clearing the surface switches the text back to a yellow Go!, but the lost combo stays
        ' unbanked.
        Assert.EndsWith("| 255, 255, 0, 255", Drawn("Go!"))
        Game.AdvanceClock(3100)
        Assert.NotNull(Drawn("SCORE: 0"))
    End Sub

    <Fact>
    Public Sub GameOverPaysTheScoreThenAsksForACoin()
        Dim car As Vehicle = Start()
        Script.PressKey(Keys.Enter)
        Dim gameEnd As Integer = Game.Clock + 60000
        Drift(car)
        Drift(car)
        ' Puts the clock 1000 ms before the end of the minute started by Enter. One frame of 20 ms
        ' later, Game over is drawn.
        Game.AdvanceClock(gameEnd - 1000 - Game.Clock)
        Assert.NotNull(Drawn("1 seconds to go"))
        Game.AdvanceClock(Game.FrameTime)
        Assert.NotNull(Drawn("Game over"))
        Assert.Equal(96, Game.LocalPlayer.Money)
        Game.AdvanceClock(100)
        Assert.NotNull(Drawn("Insert coin to start"))
        Assert.Null(Drawn("SCORE: 18000"))
        ' After the game ends, Insert coin to start and Game over are drawn in turn, and the score
        ' is gone.
        Game.AdvanceClock(1000)
        Assert.NotNull(Drawn("Game over"))
    End Sub

    <Fact>
    Public Sub OnlyCarsScore()
        Dim bike As Vehicle = Start(kind:="bike")
        Script.PressKey(Keys.Enter)
        Drift(bike)
        Game.AdvanceClock(3100)
        Assert.NotNull(Drawn("Sorry, only cars are allowed"))
        Assert.NotNull(Drawn("SCORE: 0"))
    End Sub

    <Fact>
    Public Sub TheIniSetsDifficultyPriceAndHudAndAMissingIniKeepsThem()
        Dim car As Vehicle = Start("DIFFICULTY=2" & vbLf & "COIN_PRICE=15" & vbLf & "HIDE_HUD=True" & vbLf & "HIDE_RADAR=True")
        Native.Function.Calls.Clear()
        Script.PressKey(Keys.Enter)
        Assert.Equal(85, Game.LocalPlayer.Money)
        Assert.Contains(Native.Function.Calls, Function(c) c.Name = "DISPLAY_HUD" AndAlso c.Arguments(0) = False)
        Assert.Contains(Native.Function.Calls, Function(c) c.Name = "DISPLAY_RADAR" AndAlso c.Arguments(0) = False)
        ' At level 0.15 the HUD and radar are hidden for the frame. At 0.25 the drift scores, so
        ' DIFFICULTY=2 puts the threshold between the two.
        Drift(car, level:=0.15F)
        Assert.Contains(Native.Function.Frame, Function(c) c.Name = "HIDE_HUD_AND_RADAR_THIS_FRAME")
        Drift(car, level:=0.25F)
        Assert.NotNull(Drawn("3000 x 1"))

        File.Delete(Path.Combine(Game.InstallFolder, "scripts", "drift4ca$h.ini"))
        Script.PressKey(Keys.Enter)
        ' Even with the ini deleted, Enter still charges 15, so the last loaded price stays.
        Assert.Equal(70, Game.LocalPlayer.Money)
        WriteIni("COIN_PRICE=-5")
        Script.PressKey(Keys.Enter)
        ' A price of -5 charges nothing.
        Assert.Equal(70, Game.LocalPlayer.Money)
    End Sub

    <Fact>
    Public Sub DriftupdSetsTheThresholdAndStartsAFreeGame()
        Dim car As Vehicle = Start()
        Script.RunConsoleCommand("driftupd", "fast")
        Script.RunConsoleCommand("driftupd")
        Game.AdvanceClock(1000)
        ' Neither fast nor an empty argument starts a game.
        Assert.Null(Drawn("SCORE: 0"))

        Assert.True(Script.RunConsoleCommand("driftupd", "0.5"))
        Drift(car, level:=0.4F)
        ' A numeric argument starts a game with no charge. Level 0.4 keeps the game going but
        ' stays under the new 0.5 threshold.
        Assert.NotNull(Drawn("59 seconds to go"))
        Drift(car, level:=0.6F)
        Assert.Contains(Native.Function.TextsDrawn(), Function(t) t.StartsWith("3000 x "))
        Assert.Equal(100, Game.LocalPlayer.Money)
    End Sub

    <Fact>
    Public Sub ConsoleCommandsWriteAtTheSearchOffset()
        Dim car As Vehicle = Start()
        Script.RunConsoleCommand("tri", "7")
        Assert.Equal(7, Functions.GetInt(0, car.MemoryAddress))
        Script.RunConsoleCommand("trB", "9")
        Assert.Equal(9, Functions.GetByte(0, car.MemoryAddress))
        ' 805314560 is &H30002000, an explicit address. Without that address, tr writes at the
        ' car's own address.
        Script.RunConsoleCommand("tr", "1.5", "805314560")
        Assert.Equal(1.5F, Functions.GetFloat(0, &H30002000))
        Script.RunConsoleCommand("tr", "2.5")
        Assert.Equal(2.5F, Functions.GetFloat(0, car.MemoryAddress))
    End Sub
End Class
