Imports GTA
Imports System.Drawing

''' <summary>
''' A line of text on the screen. DrawText draws it for one frame through the game's text natives,
''' with a box in BackColor behind it when Background is set. PositionX and PositionY are pixels.
''' </summary>
Public Class DrawString
    Public Text As String = ""
    Public PositionX, PositionY As Single
    Public TextScaleWidth, TextScaleHeight As Single
    Public Font As GTAFonts = GTAFonts.Font1
    Public ForeColor As Color = Color.White
    Public BackColor As Color
    Public Background, SetEdge, CentreText As Boolean

    ''' <summary>
    ''' Turns a position in screen pixels into fractions of Game.Resolution.
    ''' </summary>
    Public Shared Function ScreenPositionToScreenPercent(ByVal x As Single, ByVal y As Single) As Vector2
        Return New Vector2(x / Game.Resolution.Width, y / Game.Resolution.Height)
    End Function

    ''' <summary>
    ''' The box is as high as a tenth of TextScaleHeight and as wide as a twentieth of
    ''' TextScaleWidth for each letter.
    ''' </summary>
    Public Sub DrawText()
        Dim pos As Vector2 = ScreenPositionToScreenPercent(PositionX, PositionY)
        If Background Then
            Dim width As Single = Text.Length * TextScaleWidth / 20
            Dim height As Single = TextScaleHeight / 10
            Dim centreX As Single = If(CentreText, pos.X, pos.X + width / 2)
            Native.Function.Call("DRAW_RECT", centreX, pos.Y + height / 2, width, height, CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B), CInt(BackColor.A))
        End If
        Native.Function.Call("SET_TEXT_FONT", CInt(Font))
        Native.Function.Call("SET_TEXT_SCALE", TextScaleWidth, TextScaleHeight)
        Native.Function.Call("SET_TEXT_COLOUR", CInt(ForeColor.R), CInt(ForeColor.G), CInt(ForeColor.B), CInt(ForeColor.A))
        If SetEdge Then Native.Function.Call("SET_TEXT_EDGE", 1, 0, 0, 0, 255)
        Native.Function.Call("SET_TEXT_CENTRE", CentreText)
        Native.Function.Call("DISPLAY_TEXT_WITH_LITERAL_STRING", pos.X, pos.Y, "STRING", Text)
    End Sub
End Class

Public Enum GTAFonts
    Font1 = 1
End Enum
