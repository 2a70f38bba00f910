' Holds the settings for one piece of on-screen text in public fields and renders it through game
' natives each time DrawText runs. DrawText turns the pixel position into a screen fraction,
' issues the text style calls, measures the string with that style, may draw a background
' rectangle, and then displays the text. Clear resets the fields so one instance can be reused.
Imports System.Drawing
Imports GTA
Imports GTA.Native

Public Class DrawString
    Public Enum HintShadowType
        None = -1
        Down = 0
        Up = 1
        Left = 2
        Right = 3
    End Enum
    Public Rectangle As RectangleF
    Public BackColor As Color
    Public Duration As Integer
    Public Text As String

    Public ForeColor As Color
    Public Font As Integer

    Public EdgeColor As Color

    Public CentreText As Boolean
    Public TextWrapWidth As Single
    Public TextWrapHeight As Single
    Public TextScaleWidth As Single
    Public TextScaleHeight As Single

    Public Shadow As HintShadowType
    Public PositionX As Integer
    Public PositionY As Integer
    ' Options
    Public Background As Boolean
    Public WrapText As Boolean
    Public SetEdge As Boolean


    Public LineCount As Integer


    ''' <summary>
    ''' Takes fractions of the screen and returns pixels: X times (width/100) times 100 is X times
    ''' width, so 0.5 on a 1280-wide screen gives 640.
    ''' </summary>
    Public Shared Function ScreenPercentToScreen(X As Single, Y As Single) As Size
        Dim width As Single = CSng(Game.Resolution.Width / 100.0)
        Dim height As Single = CSng(Game.Resolution.Height / 100.0)
        Return New Size With { _
            .Width = CInt((X * width) * 100.0F), _
            .Height = CInt((Y * height) * 100.0F) _
        }
    End Function


    ''' <summary>
    ''' The inverse of ScreenPercentToScreen, so 640 pixels on a 1280-wide screen gives 0.5.
    ''' </summary>
    Public Shared Function ScreenPositionToScreenPercent(X As Integer, Y As Integer) As Vector2

        Dim width As Single = CSng(Game.Resolution.Width / 100.0)
        Dim height As Single = CSng(Game.Resolution.Height / 100.0)
        Return New Vector2 With { _
            .X = CSng(X / width / 100.0F), _
            .Y = CSng(Y / height / 100.0F) _
        }
    End Function

    Public Sub Clear()

        Rectangle = Nothing
        BackColor = Nothing
        Duration = 0
        Text = Nothing
        ForeColor = Nothing
        Font = 0
        CentreText = False
        TextWrapHeight = 0.0F
        TextWrapWidth = 0.0F
        TextScaleHeight = 0.0F
        TextScaleWidth = 0.0F

        ' Shadow resets to Down rather than None, so a cleared instance still draws the drop
        ' shadow.
        Shadow = HintShadowType.Down
        PositionX = 0
        PositionY = 0
        Background = False
        WrapText = False
        SetEdge = False
        LineCount = 0
    End Sub

    Public Sub DrawText()
        Dim width As New Pointer(GetType(Integer))
        Dim screenPosition As Vector2 = ScreenPositionToScreenPercent(PositionX, PositionY)
        [Function].Call("SET_TEXT_FONT", Font)

        [Function].Call("SET_TEXT_CENTRE", CentreText)
        ' Every value except None gives the same shadow, and the direction values are not told
        ' apart here.
        If Shadow = HintShadowType.None Then
            [Function].Call("SET_TEXT_DROPSHADOW", 0, 0, 0, 0, 255)
        Else
            [Function].Call("SET_TEXT_DROPSHADOW", 1, 1, 1, 1, 50)
        End If
        [Function].Call("SET_TEXT_SCALE", TextScaleWidth, TextScaleHeight)
        If WrapText Then
            [Function].Call("SET_TEXT_WRAP", TextWrapWidth, TextWrapHeight)
        End If
        [Function].Call("SET_TEXT_COLOUR", CInt(ForeColor.R), CInt(ForeColor.G), CInt(ForeColor.B), CInt(ForeColor.A), 100)
        [Function].Call("SET_TEXT_JUSTIFY", 2)
        If SetEdge Then
            [Function].Call("SET_TEXT_EDGE", 1, CInt(EdgeColor.R), CInt(EdgeColor.G), CInt(EdgeColor.B), CInt(EdgeColor.A))
        Else
            [Function].Call("SET_TEXT_EDGE", 0, 0, 0, 0, CInt(EdgeColor.A))
        End If
        ' Measured after the font and scale calls, so the width matches the drawn style; it sizes
        ' the background and offsets uncentred text.
        Dim textWidth As Single = [Function].Call(Of Single)("GET_STRING_WIDTH_WITH_STRING", New Parameter() {"STRING", Text})
        If Background Then
            ' Counts the pieces between tilde markers and adds one, so "~r~Hi" splits into three
            ' pieces and gives 4, which pushes the rectangle further down.
            Dim segments As Integer = Text.Split(New Char() {"~"c}).Count() + 1
            ' A set Rectangle size is read in thousandths of the screen, so a Width of 200 becomes
            ' 0.2.
            If Rectangle.Width > 0.0F Then
                [Function].Call("DRAW_RECT", screenPosition.X, screenPosition.Y + (TextScaleHeight / 75.0F) * segments, Rectangle.Width / 1000.0F, Rectangle.Height / 1000.0F, CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B), CInt(BackColor.A))
            Else
                ' Width is the text width plus a 2 percent margin plus 0.05, and height is scale/6
                ' per line, so a LineCount of 0 gives a box with no height.
                [Function].Call("DRAW_RECT", screenPosition.X, screenPosition.Y + (TextScaleHeight / 100.0F) * segments, textWidth + textWidth / 100.0F * 2.0F + 0.05, TextScaleHeight / 6.0F * LineCount, CInt(BackColor.R), CInt(BackColor.G), CInt(BackColor.B), CInt(BackColor.A))
            End If
        End If

        ' Both branches put the middle of the text at PositionX: the native centres it when
        ' CentreText is on, and otherwise x moves left by half the measured width.
        If CentreText Then
            [Function].Call("DISPLAY_TEXT_WITH_LITERAL_STRING", screenPosition.X, screenPosition.Y, "STRING", Text)
        Else
            [Function].Call("DISPLAY_TEXT_WITH_LITERAL_STRING", screenPosition.X - (textWidth / 2.0F), screenPosition.Y, "STRING", Text)
        End If
    End Sub
End Class
