' Stand-in for ScriptHookDotNet, the game's .NET script host (namespace GTA). The game behind it is
' not rebuilt: natives are recorded with their arguments, TIMERA answers the game clock in ms, and
' the natives that start an effect answer a new handle. A host program and the tests play the
' game through Script.PressKey, Script.RunConsoleCommand and Game.AdvanceClock.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA
    Public Delegate Sub KeyEventHandler(ByVal sender As Object, ByVal e As KeyEventArgs)
    Public Delegate Sub ConsoleCommandDelegate(ByVal Parameter As ParameterCollection)

    ''' <summary>
    ''' The host creates every subclass it finds, ticks it every Interval ms of the game clock
    ''' (every frame when 0), raises KeyDown on a key press and runs its bound console commands.
    ''' </summary>
    Public MustInherit Class Script
        ''' <summary>
        ''' Every script created so far, in the order they were created.
        ''' </summary>
        Public Shared ReadOnly Running As New List(Of Script)
        Private ReadOnly Commands As New Dictionary(Of String, ConsoleCommandDelegate)(StringComparer.OrdinalIgnoreCase)
        Private NextTick As Integer

        Public Event Tick As EventHandler
        Public Event KeyDown As KeyEventHandler

        Public Sub New()
            Running.Add(Me)
        End Sub

        Protected Property Interval As Integer

        Protected ReadOnly Property Player As Player
            Get
                Return Game.LocalPlayer
            End Get
        End Property

        Protected Sub BindConsoleCommand(ByVal Command As String, ByVal MethodToBindTo As ConsoleCommandDelegate)
            Commands(Command) = MethodToBindTo
        End Sub

        Friend Sub RaiseTick()
            If Game.Clock < NextTick Then Return
            NextTick = Game.Clock + Interval
            RaiseEvent Tick(Me, EventArgs.Empty)
        End Sub

        Private Sub RaiseKeyDown(ByVal Key As Keys)
            RaiseEvent KeyDown(Me, New KeyEventArgs(Key))
        End Sub

        ''' <summary>
        ''' A key press: KeyDown in every running script.
        ''' </summary>
        Public Shared Sub PressKey(ByVal Key As Keys)
            For Each s As Script In Running.ToArray()
                s.RaiseKeyDown(Key)
            Next
        End Sub

        ''' <summary>
        ''' A command typed in the console. False when no running script has bound it.
        ''' </summary>
        Public Shared Function RunConsoleCommand(ByVal Command As String, ByVal ParamArray Parameters() As String) As Boolean
            Dim found As Boolean = False
            For Each s As Script In Running.ToArray()
                If s.Commands.ContainsKey(Command) Then
                    s.Commands(Command)(New ParameterCollection(Parameters))
                    found = True
                End If
            Next
            Return found
        End Function
    End Class

    Public Class KeyEventArgs : Inherits EventArgs
        Public ReadOnly Property Key As Keys

        Public Sub New(ByVal Key As Keys)
            Me.Key = Key
        End Sub
    End Class

    Public Class ParameterCollection
        Private ReadOnly Parameters() As String

        Public Sub New(ByVal Parameters() As String)
            Me.Parameters = Parameters
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return Parameters.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return Parameters(index)
            End Get
        End Property
    End Class

    Public NotInheritable Class Game
        ''' <summary>
        ''' Milliseconds of game clock between two frames.
        ''' </summary>
        Public Const FrameTime As Integer = 20

        Public Shared Property LocalPlayer As New Player
        Public Shared Property InstallFolder As String = "."
        Public Shared Property isMinigameInProgress As Boolean
        Public Shared ReadOnly Property Console As New GameConsole
        Public Shared ReadOnly Property Resolution As New Size(1280, 720)

        ''' <summary>
        ''' The game clock in ms, which TIMERA answers.
        ''' </summary>
        Public Shared Property Clock As Integer

        ''' <summary>
        ''' The line last given to DisplayText.
        ''' </summary>
        Public Shared Property LastDisplayText As String = ""

        Public Shared Function Exists(ByVal o As base.Object) As Boolean
            Return o IsNot Nothing AndAlso Not o.Deleted
        End Function

        Public Shared Sub DisplayText(ByVal Text As String)
            LastDisplayText = Text
        End Sub

        ''' <summary>
        ''' Advances the game clock by ms, one frame at a time, ticking the running scripts each frame.
        ''' </summary>
        Public Shared Sub AdvanceClock(ByVal ms As Integer)
            Dim target As Integer = Clock + ms
            While Clock < target
                Clock = Math.Min(Clock + FrameTime, target)
                Native.Function.Frame.Clear()
                For Each s As Script In Script.Running.ToArray()
                    s.RaiseTick()
                Next
            End While
        End Sub
    End Class

    ''' <summary>
    ''' The host's console: each printed line goes to Output as it is printed.
    ''' </summary>
    Public Class GameConsole
        Public Property Output As IO.TextWriter = IO.TextWriter.Null

        Public Sub Print(ByVal Text As String)
            Output.WriteLine(Text)
        End Sub
    End Class

    Public Class Player
        Public Property Character As New Ped
        Public Property Money As Integer
    End Class

    Public Class Ped : Inherits base.HandleObject
        ''' <summary>
        ''' Nothing while the ped is on foot.
        ''' </summary>
        Public Property CurrentVehicle As Vehicle
        Public Property Position As Vector3

        Public Function isSittingInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function
    End Class

    ''' <summary>
    ''' Each new vehicle gets memory of its own at MemoryAddress.
    ''' </summary>
    Public Class Vehicle : Inherits base.HandleObject : Implements base.iAddressableObject
        Private Shared LastAddress As Integer = &H20000000

        Public Sub New(Optional ByVal Kind As String = "car")
            Model = New Model(Kind)
            LastAddress += &H10000
            MemoryAddress = LastAddress
        End Sub

        Public ReadOnly Property Model As Model
        Public ReadOnly Property MemoryAddress As Integer Implements base.iAddressableObject.MemoryAddress
        ''' <summary>
        ''' In m/s.
        ''' </summary>
        Public Property Speed As Single
        Public Property Dirtyness As Single
    End Class

    Public Class [Object] : Inherits base.HandleObject
    End Class

    ''' <summary>
    ''' The kind of a vehicle model: car, bike or boat.
    ''' </summary>
    Public Structure Model
        Private ReadOnly Kind As String

        Public Sub New(ByVal Kind As String)
            Me.Kind = Kind
        End Sub

        Public ReadOnly Property isCar As Boolean
            Get
                Return Kind = "car"
            End Get
        End Property

        Public ReadOnly Property isBike As Boolean
            Get
                Return Kind = "bike"
            End Get
        End Property

        Public ReadOnly Property isBoat As Boolean
            Get
                Return Kind = "boat"
            End Get
        End Property
    End Structure

    Public Structure Vector2
        Public X, Y As Single

        Public Sub New(ByVal x As Single, ByVal y As Single)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Vector3
        Public X, Y, Z As Single

        Public Sub New(ByVal x As Single, ByVal y As Single, ByVal z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator =(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(ByVal a As Vector3, ByVal b As Vector3) As Boolean
            Return Not a = b
        End Operator
    End Structure

    ''' <summary>
    ''' An ini file: [Category] lines, then OptionName=Value lines. A missing or unreadable value
    ''' gives the default.
    ''' </summary>
    Public Class SettingsFile
        Private ReadOnly Filename As String
        Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(ByVal Filename As String)
            Me.Filename = Filename
        End Sub

        Public Shared Function Open(ByVal Filename As String) As SettingsFile
            Return New SettingsFile(Filename)
        End Function

        Public Sub Load()
            Dim category As String = ""
            For Each line As String In IO.File.ReadAllLines(Filename)
                line = line.Trim()
                If line.StartsWith("[") AndAlso line.EndsWith("]") Then
                    category = line.Substring(1, line.Length - 2)
                ElseIf line.Contains("=") Then
                    Dim i As Integer = line.IndexOf("="c)
                    Values(category & "|" & line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
                End If
            Next
        End Sub

        Public Function GetValueInteger(ByVal OptionName As String, ByVal Category As String, ByVal DefaultValue As Integer) As Integer
            Dim value As Integer
            Return If(Integer.TryParse(GetValue(OptionName, Category), value), value, DefaultValue)
        End Function

        Public Function GetValueBool(ByVal OptionName As String, ByVal Category As String, ByVal DefaultValue As Boolean) As Boolean
            Dim value As Boolean
            Return If(Boolean.TryParse(GetValue(OptionName, Category), value), value, DefaultValue)
        End Function

        Public Sub Dispose()
        End Sub

        Private Function GetValue(ByVal OptionName As String, ByVal Category As String) As String
            Dim value As String = Nothing
            Values.TryGetValue(Category & "|" & OptionName, value)
            Return value
        End Function
    End Class

    Public Enum Weather
        ExtraSunny
    End Enum

    Public Enum Weapon
        Unarmed
    End Enum

    Public Enum PedFlag
        None
    End Enum

    Public Enum Bone
        Head
    End Enum
End Namespace

Namespace GTA.base
    Public Interface iHandleObject
        ReadOnly Property Handle As Integer
    End Interface

    Public Interface iAddressableObject
        ReadOnly Property MemoryAddress As Integer
    End Interface

    Public MustInherit Class [Object]
        Friend Deleted As Boolean

        ''' <summary>
        ''' Takes the object out of the game: Game.Exists answers False from then on.
        ''' </summary>
        Public Sub Delete()
            Deleted = True
        End Sub
    End Class

    Public MustInherit Class HandleObject : Inherits [Object] : Implements iHandleObject
        Private Shared LastHandle As Integer

        Public Sub New()
            LastHandle += 256
            Handle = LastHandle
        End Sub

        Public ReadOnly Property Handle As Integer Implements iHandleObject.Handle
    End Class
End Namespace

Namespace GTA.Native
    Public Class NativeCall
        Public ReadOnly Name As String
        Public ReadOnly Arguments() As Object

        Public Sub New(ByVal Name As String, ByVal Arguments() As Object)
            Me.Name = Name
            Me.Arguments = Arguments
        End Sub
    End Class

    Public NotInheritable Class [Function]
        ''' <summary>
        ''' Every call since the list was last cleared, and every call of the current frame.
        ''' </summary>
        Public Shared ReadOnly Calls As New List(Of NativeCall)
        Public Shared ReadOnly Frame As New List(Of NativeCall)
        Private Shared ReadOnly EffectStarts() As String = {"TRIGGER_PTFX", "TRIGGER_PTFX_ON_VEH", "START_PTFX", "START_PTFX_ON_VEH", "START_PTFX_ON_OBJ", "START_PTFX_ON_PED_BONE"}
        Private Shared LastEffect As Integer

        Public Shared Sub [Call](ByVal Name As String, ByVal ParamArray Arguments() As Object)
            Answer(Name, Arguments)
        End Sub

        Public Shared Function [Call](Of T)(ByVal Name As String, ByVal ParamArray Arguments() As Object) As T
            Dim result As Object = Answer(Name, Arguments)
            If result Is Nothing Then Return Nothing
            Return CType(result, T)
        End Function

        ''' <summary>
        ''' Each text drawn in the current frame, as "text | x, y | red, green, blue, alpha", its
        ''' place in fractions of the screen.
        ''' </summary>
        Public Shared Function TextsDrawn() As List(Of String)
            Dim texts As New List(Of String), colour As String = ""
            For Each c As NativeCall In Frame
                If c.Name = "SET_TEXT_COLOUR" Then colour = String.Join(", ", c.Arguments)
                If c.Name = "DISPLAY_TEXT_WITH_LITERAL_STRING" Then texts.Add(c.Arguments(3) & " | " & c.Arguments(0) & ", " & c.Arguments(1) & " | " & colour)
            Next
            Return texts
        End Function

        Private Shared Function Answer(ByVal Name As String, ByVal Arguments() As Object) As Object
            Dim c As New NativeCall(Name, Arguments)
            Calls.Add(c)
            Frame.Add(c)
            If Name = "TIMERA" Then Return Game.Clock
            If Array.IndexOf(EffectStarts, Name) < 0 Then Return Nothing
            LastEffect += 1
            Return LastEffect
        End Function
    End Class

    ''' <summary>
    ''' A native writes its result into a pointer argument.
    ''' </summary>
    Public Class Pointer
        Public ReadOnly Property Value As Object

        Public Sub New(ByVal type As Type)
            If type.IsValueType Then _Value = Activator.CreateInstance(type)
        End Sub

        Public Sub SetValue(ByVal NewValue As Object)
            _Value = NewValue
        End Sub
    End Class
End Namespace
