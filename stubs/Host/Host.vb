' Stand-in for the game and its script host, which can't be had here. It takes an install folder,
' creates each GTA.Script subclass in its scripts\*.net.dll as the real host does, puts the player
' in a car with some money, and plays from commands read on standard input, one a line:
'   key NAME | wait MS | speed MPS | vehicle car|bike|boat|none | money N | show
'   poke byte|int|float OFFSET VALUE [ADDRESS] | peek byte|int|float OFFSET [ADDRESS]
'   console NAME ARGS...
' What the console prints and any exception a script throws are printed as they happen.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports GTA
Imports MemBiter

Module Host
    Private HudShown As Boolean = True
    Private RadarShown As Boolean = True

    Sub Main(ByVal args() As String)
        Game.InstallFolder = Path.GetFullPath(If(args.Length > 0, args(0), "."))
        Game.Console.Output = Console.Out
        Game.LocalPlayer.Money = 1000
        Game.LocalPlayer.Character.CurrentVehicle = New Vehicle("car")
        For Each file As String In Directory.GetFiles(Path.Combine(Game.InstallFolder, "scripts"), "*.net.dll")
            For Each type As Type In Assembly.LoadFrom(file).GetTypes()
                If type.IsSubclassOf(GetType(Script)) AndAlso Not type.IsAbstract Then
                    Run(Sub() Activator.CreateInstance(type))
                    Console.WriteLine("started " & type.Name)
                End If
            Next
        Next
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim words() As String = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            If words.Length > 0 Then Run(Sub() Execute(words))
            line = Console.ReadLine()
        End While
    End Sub

    ''' <summary>
    ''' Runs one step and prints what it throws.
    ''' </summary>
    Sub Run(ByVal work As Action)
        Try
            work()
        Catch ex As Exception
            Console.WriteLine("exception: " & If(ex.InnerException, ex).ToString())
        End Try
    End Sub

    Sub Execute(ByVal words() As String)
        Dim car As Vehicle = Game.LocalPlayer.Character.CurrentVehicle
        Select Case words(0)
            Case "key"
                Script.PressKey(CType([Enum].Parse(GetType(Keys), words(1), True), Keys))
            Case "wait"
                Game.AdvanceClock(Integer.Parse(words(1)))
            Case "speed"
                car.Speed = Single.Parse(words(1), CultureInfo.InvariantCulture)
            Case "vehicle"
                Game.LocalPlayer.Character.CurrentVehicle = If(words(1) = "none", Nothing, New Vehicle(words(1)))
            Case "money"
                Game.LocalPlayer.Money = Integer.Parse(words(1))
            Case "console"
                If Not Script.RunConsoleCommand(words(1), words.Skip(2).ToArray()) Then Console.WriteLine("unknown command " & words(1))
            Case "poke", "peek"
                Dim offset As Integer = Integer.Parse(words(2))
                Dim given As Integer = If(words(0) = "poke", 4, 3)
                Dim address As Integer = If(words.Length > given, Integer.Parse(words(given)), car.MemoryAddress)
                If words(0) = "peek" Then
                    Select Case words(1)
                        Case "byte" : Console.WriteLine(Functions.GetByte(offset, address))
                        Case "int" : Console.WriteLine(Functions.GetInt(offset, address))
                        Case Else : Console.WriteLine(Functions.GetFloat(offset, address).ToString(CultureInfo.InvariantCulture))
                    End Select
                Else
                    Select Case words(1)
                        Case "byte" : Functions.SetByte(offset, address, Byte.Parse(words(3)))
                        Case "int" : Functions.SetInt(offset, address, Integer.Parse(words(3)))
                        Case Else : Functions.SetFloat(offset, address, Single.Parse(words(3), CultureInfo.InvariantCulture))
                    End Select
                End If
            Case "show"
                Show()
            Case Else
                Console.WriteLine("unknown: " & words(0))
        End Select
    End Sub

    ''' <summary>
    ''' What the screen shows after the last frame, the natives called since the last show, and the
    ''' player's money.
    ''' </summary>
    Sub Show()
        For Each text As String In Native.Function.TextsDrawn()
            Console.WriteLine("text: " & text)
        Next
        Console.WriteLine("display text: " & Game.LastDisplayText)
        Dim called As New List(Of String)
        For Each c As Native.NativeCall In Native.Function.Calls
            Select Case c.Name
                Case "DISPLAY_HUD" : HudShown = c.Arguments(0)
                Case "DISPLAY_RADAR" : RadarShown = c.Arguments(0)
                Case "TIMERA", "DRAW_RECT", "DISPLAY_TEXT_WITH_LITERAL_STRING", "HIDE_HUD_AND_RADAR_THIS_FRAME"
                Case Else
                    If Not c.Name.StartsWith("SET_TEXT_") Then called.Add(c.Name & "(" & String.Join(", ", c.Arguments) & ")")
            End Select
        Next
        Dim hidden As Boolean = Native.Function.Frame.Any(Function(c) c.Name = "HIDE_HUD_AND_RADAR_THIS_FRAME")
        Console.WriteLine("hud shown: " & (HudShown And Not hidden) & ", radar shown: " & (RadarShown And Not hidden))
        For Each g In called.GroupBy(Function(c) c)
            Console.WriteLine("called: " & g.Key & If(g.Count() > 1, " x" & g.Count(), ""))
        Next
        Native.Function.Calls.Clear()
        Console.WriteLine("money: " & Game.LocalPlayer.Money)
    End Sub
End Module
