' Runs a timed drift-scoring minigame for the player's car. Pressing Enter in a vehicle inserts a
' coin: settings are reloaded, money is charged and the end time is set to 60000 timer units per
' held coin. Every Tick draws the HUD. While a game runs, Tick also reads raw vehicle memory to
' detect collisions, wheels on grass, mud or sand, and sliding; it builds DRIFT_SCORE and
' MULTIPLIER and banks their product into TOTAL_SCORE. drawHUD ends the game once the time is up
' and pays out, and the text in CSCORE is both shown to the player and tested by Tick.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Drawing.Color
Imports System.Windows.Forms
Imports MemBiter
Public Class IVMBDrift : Inherits Script

    Dim LASTFIREPOS As Vector3
    ''' <summary>
    ''' Combo multiplier: reset to 1 by any collision, off-road or payout, and raised by one for
    ''' each slide lasting more than 500.
    ''' </summary>
    Dim MULTIPLIER As Integer
    ''' <summary>
    ''' Time of the last slide start or end; it gates the multiplier, the DRIFT LEVEL display and
    ''' the 3000-unit idle payout.
    ''' </summary>
    Dim DRIFT_END As Integer
    Dim DRIFT_SCORE As Integer
    Dim DRIFT_START As Integer
    ''' <summary>
    ''' DRIFTIN is true only during a slide, while DRIFT_ON stays true from the first slide until
    ''' the combo is banked or wiped.
    ''' </summary>
    Dim DRIFTIN As Boolean
    Dim DRIFT_COMBO_START As Integer
    Dim txdID, texID As Integer
    Dim TOTAL_SCORE, BEST_SCORE As Integer
    Dim DRIFT_ON As Boolean
    ''' <summary>
    ''' Snapshot of the float at offset 4376, taken when a slide starts; the change at slide end
    ''' becomes the slide's points.
    ''' </summary>
    Dim START_MILES, FIRST_MILES As Single

    Dim HUD, CSCORE, SCORE_A As DrawString

    ''' <summary>
    ''' Coins still held. Example: Enter at t=0 gives 1 coin and end 60000; Enter again at t=30000
    ''' gives 2 coins and end 150000.
    ''' </summary>
    Dim COINS, COIN_PRICE As Integer
    Dim GAME_START_TIME As Integer
    Dim HIDE_RADAR, HIDE_HUD As Boolean

    ''' <summary>
    ''' Alpha channel used for CSCORE's colours; drawHUD clamps a negative value to 0 while no drift
    ''' is on.
    ''' </summary>
    Dim ALPHA As Integer
    ''' <summary>
    ''' Stays 0 until a game starts, which makes drawHUD's remaining seconds negative and shows the
    ''' idle text.
    ''' </summary>
    Dim GAME_END_TIME As Integer = 0
    Dim DIFFICULTY As Integer

    ''' <summary>
    ''' Next time the idle HUD text flips between its two messages.
    ''' </summary>
    Public INTRO_ANIM_TIME As Integer
    Public GAME_STARTED As Boolean

    ''' <summary>
    ''' Threshold the handBrake float must exceed to count as sliding; loadINI leaves it unchanged
    ''' when DIFFICULTY is 0.
    ''' </summary>
    Dim MIN_DRIFT_VALUE As Single

    ''' <summary>
    ''' The host creates the script: the HUD texts are made, the handlers attached and the console
    ''' commands bound.
    ''' </summary>
    Public Sub New()
        HUD = New DrawString
        CSCORE = New DrawString
        SCORE_A = New DrawString
        ' Tick drives both drawing and game logic; no separate timer is used.
        AddHandler Tick, AddressOf IVMBDrift_Tick
        AddHandler KeyDown, AddressOf IVMBDrift_KeyDown
        BindConsoleCommand("driftupd", AddressOf driftupd)
        BindConsoleCommand("tri", AddressOf tri)
        BindConsoleCommand("tr", AddressOf tr)
        BindConsoleCommand("trB", AddressOf trB)
    End Sub

    Public Sub drawMap()

    End Sub


    ''' <summary>
    ''' Reads the last damage vector's X, Y and Z floats from the entity at the given address.
    ''' </summary>
    Function getDamagePos(ByVal add As Integer) As GTA.Vector3
        Dim v1 As Single = Functions.GetFloat(CEntity.EntityOffset.LastDamageVectorX, add)
        Dim v2 As Single = Functions.GetFloat(CEntity.EntityOffset.LastDamageVectorY, add)
        Dim v3 As Single = Functions.GetFloat(CEntity.EntityOffset.LastDamageVectorZ, add)
        Return New Vector3(v1, v2, v3)
    End Function
    Private Sub IVMBDrift_KeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs)

        Select Case e.Key
            ' Only Enter is handled, and only while the player sits in a vehicle.
            Case Keys.Enter
                If Player.Character.isSittingInVehicle Then
                    CSCORE.Text = "Go!"
                    Player.Character.CurrentVehicle.Dirtyness = 0
                    DRIFT_SCORE = 0
                    MULTIPLIER = 1
                    DRIFT_ON = False
                    DRIFTIN = False
                    CSCORE.ForeColor = Yellow

                    ' The ini is loaded before charging, so the COIN_PRICE deducted below is the
                    ' current setting.
                    loadINI()

                    ' Money is taken only when the player has more than 10, but the coin is
                    ' granted either way.
                    If Player.Money > 10 Then
                        Player.Money -= COIN_PRICE
                    End If
                    COINS = COINS + 1
                    ' TOTAL_SCORE survives a coin inserted mid-game and is cleared only for a
                    ' fresh game.
                    If Not GAME_STARTED Then TOTAL_SCORE = 0
                    GAME_END_TIME = getTimerA() + (60000 * COINS)
                    GAME_START_TIME = getTimerA()
                    GAME_STARTED = True
                End If
        End Select
    End Sub

    Private Sub IVMBDrift_Tick(ByVal sender As Object, ByVal e As EventArgs)

        ' Drawn before the game check so that the countdown, game over and idle texts also appear
        ' outside a game.
        drawHUD()

        If Player.Character.isSittingInVehicle And GAME_STARTED Then


            If Not Player.Character.CurrentVehicle.Model.isCar Then
                debugThis("Sorry, only cars are allowed")
                ' Leaves on every tick spent in a non-car vehicle, so no scoring happens there.
                Exit Sub
            End If

            If HIDE_HUD And HIDE_RADAR Then
                ' The per-frame hide runs only when both flags are set; single flags are applied
                ' once in loadINI.
                Native.Function.Call("HIDE_HUD_AND_RADAR_THIS_FRAME")
            End If

            ' Each full 60000 units since GAME_START_TIME uses up one coin and restarts that
            ' clock.
            If getTimerA() - GAME_START_TIME >= 60000 Then
                GAME_START_TIME = getTimerA()
                COINS = COINS - 1
            End If


            With Player.Character.CurrentVehicle
                Dim wheelLF, wheelRF, wheelLR, wheelRR As CVehicle.WheelSurface
                ' Four bytes at fixed offsets from the vehicle's memory address, read as wheel
                ' surfaces for the off-road check.
                wheelLF = Functions.GetByte(3028, .MemoryAddress)

                wheelRF = Functions.GetByte(3032, .MemoryAddress)
                wheelLR = Functions.GetByte(3036, .MemoryAddress)
                wheelRR = Functions.GetByte(3040, .MemoryAddress)

                Dim handBrake As Single = Functions.GetFloat(1896, .MemoryAddress)
                ' Speed scaled by 3.6; the thresholds 5, 20 and 30 below are in these scaled
                ' units.
                Dim SPEED As Single = Player.Character.CurrentVehicle.Speed * 3.6
                Dim collision As Byte = Functions.GetByte(CEntity.EntityOffset.HasCollidedWithAnything, .MemoryAddress)

                ' A collision whose last damaged entity is the world is not counted. Sparks are
                ' still spawned at the damage position.
                If collision > 0 Then
                    Dim add As Integer = Functions.GetInt(CEntity.EntityOffset.LastDamagedEntity, .MemoryAddress)

                    If Functions.GetByte(CEntity.EntityOffset.EntityType, add) = CEntity.EntityType.World Then
                        collision = 0
                    End If
                    ' Sparks appear for every collision flag, including those with the world that
                    ' are not counted.
                    VisualEffect.Trigger("veh_train_sparks", getDamagePos(.MemoryAddress))
                End If

                ' A counted collision wipes the combo without banking it, so the pending
                ' DRIFT_SCORE is lost.
                If collision > 0 Then
                    CSCORE.ForeColor = Red
                    DRIFT_SCORE = 0
                    DRIFTIN = False
                    MULTIPLIER = 1
                    DRIFT_COMBO_START = getTimerA()
                    DRIFT_ON = False
                    debugThis("" & DRIFT_SCORE & " x " & MULTIPLIER, " x " & MULTIPLIER)


                    Dim add As Integer = Functions.GetInt(CEntity.EntityOffset.LastCollidedEntity, .MemoryAddress)

                    If Functions.GetByte(CEntity.EntityOffset.EntityType, add) = CEntity.EntityType.Pedestrian Then
                        ' When the collided entity is a pedestrian, 1000 is written into its
                        ' health field.
                        Functions.SetFloat(CEntity.EntityOffset.EntityHealth, add, 1000)
                    End If
                ElseIf collision = 0 And SPEED < 20 And DRIFT_ON Then
                    ' Slowing below 20 with a combo pending banks it and returns, skipping the
                    ' surface check this tick. Example: 3000 points at x3 adds 9000.
                    playSound("CASH_REGISTER_OPEN", 1)
                    'give him score.
                    TOTAL_SCORE = TOTAL_SCORE + (DRIFT_SCORE * MULTIPLIER)
                    DRIFT_SCORE = 0
                    DRIFTIN = False
                    MULTIPLIER = 1
                    DRIFT_COMBO_START = getTimerA()
                    DRIFT_ON = False

                    Exit Sub
                End If


                'ANALIZE SURFACE
                If Not wheelLF = CVehicle.WheelSurface.Grass _
                    And Not wheelLF = CVehicle.WheelSurface.Mud _
                    And Not wheelLF = CVehicle.WheelSurface.Sand _
                    And Not wheelRF = CVehicle.WheelSurface.Grass _
                    And Not wheelRF = CVehicle.WheelSurface.Mud _
                    And Not wheelRF = CVehicle.WheelSurface.Sand _
                    And Not wheelLR = CVehicle.WheelSurface.Grass _
                    And Not wheelLR = CVehicle.WheelSurface.Mud _
                    And Not wheelLR = CVehicle.WheelSurface.Sand _
                    And Not wheelRR = CVehicle.WheelSurface.Grass _
                    And Not wheelRR = CVehicle.WheelSurface.Mud _
                    And Not wheelRR = CVehicle.WheelSurface.Sand _
                    And collision = 0 Then

                    ' Restores the prompt once the car is back on a valid surface after an
                    ' off-road reset.
                    If CSCORE.Text = "OUT OF BOUNDS" Then
                        CSCORE.Text = "Go!"
                        CSCORE.ForeColor = Yellow
                    End If

                    ' The live handBrake value is shown only within 3000 of the last slide start
                    ' or end, otherwise 0.
                    If getTimerA() - DRIFT_END < 3000 Then
                        Game.DisplayText("DRIFT LEVEL: " & handBrake)
                    Else
                        Game.DisplayText("DRIFT LEVEL: " & 0)
                    End If


                    ' Sliding means handBrake is above MIN_DRIFT_VALUE. That value is DIFFICULTY
                    ' / 10 from the ini (3 gives 0.3) or is set by driftupd.
                    If handBrake > MIN_DRIFT_VALUE Then
                        'brake is pressed
                        If SPEED > 5 And DRIFTIN = False Then
                            ' The combo clock is restarted only for a fresh combo; a running combo
                            ' keeps its start.
                            If MULTIPLIER <= 1 Then
                                DRIFT_COMBO_START = getTimerA()
                            End If


                            ' DRIFT_END is set to the start time so that the 500 check at slide
                            ' end measures the slide's length.
                            DRIFT_START = getTimerA()
                            DRIFTIN = True
                            DRIFT_END = DRIFT_START
                            DRIFT_ON = True
                            START_MILES = Functions.GetFloat(4376, .MemoryAddress)
                            FIRST_MILES = START_MILES

                        ElseIf SPEED < 5 And DRIFTIN Then
                            'seems like car is aligning to the track...lets disarm the in variable
                            DRIFTIN = False
                            DRIFT_START = getTimerA()
                            DRIFT_END = DRIFT_START
                        End If

                    Else

                        If DRIFTIN Then
                            ' A slide scores only if it lasted more than 500 and ended above 30.
                            If getTimerA() - DRIFT_END > 500 And SPEED > 30 Then
                                playSound(ChrW(&H1D) & ChrW(&H1C) & "MOLOTOV_THROW")
                                ' Distance change rounded to two decimals, times 100000. Example:
                                ' 0.0312 rounds to 0.03, giving 3000 points.
                                DRIFT_SCORE = DRIFT_SCORE + (Math.Round((Functions.GetFloat(4376, .MemoryAddress) - START_MILES), 2) * 100000)
                                debugThis("" & DRIFT_SCORE & " x " & MULTIPLIER, " x " & MULTIPLIER)
                            End If
                            CSCORE.ForeColor = Color.FromArgb(ALPHA, Yellow.R, Yellow.G, Yellow.B)
                            If getTimerA() - DRIFT_END > 500 Then
                                MULTIPLIER = MULTIPLIER + 1
                            End If

                            DRIFT_END = getTimerA()
                            DRIFTIN = False
                            DRIFT_COMBO_START = getTimerA()
                            Game.DisplayText("FICC")
                        ElseIf MULTIPLIER >= 1 And getTimerA() - DRIFT_END > 3000 And DRIFT_ON Then


                            playSound("CASH_REGISTER_OPEN", 2)
                            'give him score.
                            TOTAL_SCORE = TOTAL_SCORE + (DRIFT_SCORE * MULTIPLIER)

                            debugThis("" & DRIFT_SCORE & " x " & MULTIPLIER, " x " & MULTIPLIER)
                            CSCORE.ForeColor = Color.FromArgb(ALPHA, Green.R, Green.G, Green.B)

                            DRIFT_SCORE = 0
                            MULTIPLIER = 1
                            DRIFTIN = False
                            DRIFT_COMBO_START = getTimerA()
                            DRIFT_ON = False

                        End If

                    End If

                Else
                    ' Reached when any wheel is on grass, mud or sand or a collision was counted;
                    ' the combo is wiped, and the OUT OF BOUNDS text stays until the surface
                    ' branch restores Go!.
                    If getTimerA() - DRIFT_END > 14 Then
                        CSCORE.ForeColor = Red
                        DRIFT_SCORE = 0
                        DRIFTIN = False
                        MULTIPLIER = 1
                        DRIFT_COMBO_START = getTimerA()
                        debugThis("OUT OF BOUNDS", " x " & MULTIPLIER)
                        DRIFT_ON = False
                    End If
                End If

            End With
        End If

    End Sub

    ''' <summary>
    ''' CSCORE is restyled and repositioned on every call; Tick later compares its text with OUT OF
    ''' BOUNDS.
    ''' </summary>
    Sub debugThis(ByVal s As String, Optional ByVal s1 As String = "")


        CSCORE.PositionX = Game.Resolution.Width / 2
        CSCORE.PositionY = 200
        CSCORE.TextScaleWidth = 0.3
        CSCORE.TextScaleHeight = 0.4
        CSCORE.Background = True
        CSCORE.BackColor = Black
        CSCORE.CentreText = False
        CSCORE.Text = s


    End Sub

    Private Sub playSound(Optional ByVal sound As String = "", Optional ByVal SoundIndex As Integer = -1)
        ' A -1 index is mapped to 0 before either native is called.
        If SoundIndex = -1 Then
            SoundIndex = 0
        End If

        Dim nPos As GTA.Vector3 = Player.Character.Position
        ' In a vehicle the sound plays from the car; otherwise it plays as a frontend sound.
        If Player.Character.isSittingInVehicle Then
            Native.Function.Call("PLAY_SOUND_FROM_VEHICLE", SoundIndex, sound, Player.Character.CurrentVehicle)
        Else
            GTA.Native.Function.Call("PLAY_SOUND_FRONTEND", SoundIndex, sound)
        End If


    End Sub

    Sub loadINI()
        ' Set even when the ini is absent; without the file, every setting keeps its previous
        ' value.
        Game.isMinigameInProgress = True
        If IO.File.Exists(Game.InstallFolder & "\scripts\drift4ca$h.ini") Then

            Dim f As SettingsFile = SettingsFile.Open(Game.InstallFolder & "\scripts\drift4ca$h.ini")
            f.Load()


            ' Defaults are DIFFICULTY 1 and COIN_PRICE 10, and negative values are clamped to 0.
            DIFFICULTY = f.GetValueInteger("DIFFICULTY", "DRIFT", 1)
            Game.Console.Print("d: " & DIFFICULTY)
            If DIFFICULTY < 0 Then
                DIFFICULTY = 0
            End If

            If DIFFICULTY > 0 Then
                ' Example: DIFFICULTY 3 gives a threshold of 0.3.
                MIN_DRIFT_VALUE = DIFFICULTY / 10
            End If

            Game.Console.Print(MIN_DRIFT_VALUE)


            COIN_PRICE = f.GetValueInteger("COIN_PRICE", "DRIFT", 10)
            If COIN_PRICE < 0 Then
                COIN_PRICE = 0
            End If
            HIDE_HUD = f.GetValueBool("HIDE_HUD", "DRIFT", False)
            HIDE_RADAR = f.GetValueBool("HIDE_RADAR", "DRIFT", False)

            If HIDE_HUD Then
                Native.Function.Call("DISPLAY_HUD", False)
            Else
                Native.Function.Call("DISPLAY_HUD", True)
            End If


            If HIDE_RADAR Then
                Native.Function.Call("DISPLAY_RADAR", False)
            Else
                Native.Function.Call("DISPLAY_RADAR", True)
            End If

            ' The settings file is disposed only after all its values are read.
            f.Dispose()
        End If
    End Sub

    Sub drawHUD()

        If Not DRIFT_ON And ALPHA <= 0 Then
            ALPHA = 0
        End If


        ' The text scale for SCORE_A comes from a fifth of the screen width and a quarter of its
        ' height, converted to screen percent.
        Dim nPos As Vector2 = DrawString.ScreenPositionToScreenPercent(Game.Resolution.Width / 5, Game.Resolution.Height / 4)
        SCORE_A.TextScaleHeight = nPos.Y
        SCORE_A.TextScaleWidth = nPos.X
        SCORE_A.Font = GTAFonts.Font1
        SCORE_A.Text = "SCORE: " & TOTAL_SCORE
        SCORE_A.BackColor = Color.FromArgb(255, 0, 0, 0)
        CSCORE.BackColor = Color.FromArgb(ALPHA, 0, 0, 0)
        SCORE_A.PositionY = 150
        SCORE_A.PositionX = 150
        SCORE_A.Background = True

        SCORE_A.SetEdge = False
        CSCORE.SetEdge = False
        SCORE_A.ForeColor = Color.FromArgb(255, SCORE_A.ForeColor.R, SCORE_A.ForeColor.G, SCORE_A.ForeColor.B)
        SCORE_A.CentreText = False
        CSCORE.Font = GTAFonts.Font1
        SCORE_A.Font = GTAFonts.Font1

        HUD.Font = GTAFonts.Font1
        HUD.PositionX = Game.Resolution.Width / 2
        HUD.PositionY = 50
        HUD.TextScaleHeight = 0.34
        HUD.TextScaleWidth = 0.32

        ' Remaining whole seconds; this is zero or negative before a game starts and after it
        ' ends.
        Dim sec As Integer = Math.Floor((GAME_END_TIME - getTimerA()) / 1000)

        If sec > 0 Then
            HUD.Text = sec & " seconds to go"
        ElseIf GAME_STARTED Then
            HUD.Text = "Game over"
            COINS = 0
            GAME_STARTED = False
            Player.Money += TOTAL_SCORE / (1000 * Math.Max(DIFFICULTY, 1))
        ElseIf getTimerA() > INTRO_ANIM_TIME Then
            INTRO_ANIM_TIME = getTimerA() + 1000
            If HUD.Text = "Game over" Then
                HUD.Text = "Insert coin to start"
            Else
                HUD.Text = "Game over"
            End If
        End If

        HUD.DrawText()

        ' The score texts are drawn only while a game is running.
        If GAME_STARTED Then
            SCORE_A.DrawText()
            CSCORE.DrawText()
        End If

    End Sub

    Sub driftupd(ByVal e As ParameterCollection)
        ' Acts only on exactly one numeric argument, which becomes the slide threshold.
        If e.Count = 1 Then

            If IsNumeric(e.Item(0)) Then
                MIN_DRIFT_VALUE = Single.Parse(e.Item(0))
                ' Starts a 60000 game directly, without coins, a charge or reading the ini.
                TOTAL_SCORE = 0
                GAME_END_TIME = getTimerA() + 60000
                GAME_STARTED = True
            End If

        End If
    End Sub

End Class
