Imports System.IO
Imports GTA
Imports MemBiter

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Plays IVMBDrift as the host creates and drives it: a new install folder with its ini, the
''' player in a vehicle at 20 m/s with 100 in money, and the script created.
''' </summary>
Module Play
    Function Start(Optional ByVal ini As String = "DIFFICULTY=3", Optional ByVal kind As String = "car") As Vehicle
        Script.Running.Clear()
        Game.InstallFolder = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(Game.InstallFolder, "scripts"))
        WriteIni(ini)
        Game.LocalPlayer = New Player With {.Money = 100}
        Game.LocalPlayer.Character.CurrentVehicle = New Vehicle(kind) With {.Speed = 20}
        Activator.CreateInstance(GetType(IVMBDrift))
        Return Game.LocalPlayer.Character.CurrentVehicle
    End Function

    Sub WriteIni(ByVal ini As String)
        File.WriteAllText(Path.Combine(Game.InstallFolder, "scripts", "drift4ca$h.ini"), "[DRIFT]" & vbLf & ini)
    End Sub

    ''' <summary>
    ''' The text drawn in the last frame that starts with text, as "text | x, y | colour", or Nothing.
    ''' </summary>
    Function Drawn(ByVal text As String) As String
        Return Native.Function.TextsDrawn().Find(Function(t) t.StartsWith(text & " |"))
    End Function

    ''' <summary>
    ''' The handbrake level held at level for ms while the distance at 4376 grows by 0.03, then
    ''' released. The HUD is drawn before each tick's changes, so they show from the next frame.
    ''' </summary>
    Sub Drift(ByVal car As Vehicle, Optional ByVal ms As Integer = 600, Optional ByVal level As Single = 1)
        Functions.SetFloat(1896, car.MemoryAddress, level)
        Game.AdvanceClock(Game.FrameTime)
        Functions.SetFloat(4376, car.MemoryAddress, Functions.GetFloat(4376, car.MemoryAddress) + 0.03F)
        Game.AdvanceClock(ms)
        Functions.SetFloat(1896, car.MemoryAddress, 0)
        Game.AdvanceClock(100)
    End Sub
End Module
