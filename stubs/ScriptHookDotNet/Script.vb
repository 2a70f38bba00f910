' Stand-in for the game's script-hook API: the script base class, its key events and console
' commands. The host runner (stubs/Host) creates the scripts and calls RunTick, RunKeyDown and
' RunCommand.
Imports System.Collections.Generic
Imports System.Windows.Forms

Namespace GTA

    Public Class Script
        Public Event Tick As EventHandler
        Public Event KeyDown As EventHandler(Of KeyEventArgs)

        Friend ReadOnly Commands As New Dictionary(Of String, Action(Of ParameterCollection))(StringComparer.OrdinalIgnoreCase)

        Public Sub New()
            Engine.Scripts.Add(Me)
        End Sub

        Public ReadOnly Property Player As Player
            Get
                Return Engine.LocalPlayer
            End Get
        End Property

        Public Sub BindConsoleCommand(ByVal command As String, ByVal method As Action(Of ParameterCollection))
            Commands(command) = method
        End Sub

        Friend Sub RunTick()
            Guard("Tick", Sub() RaiseEvent Tick(Me, EventArgs.Empty))
        End Sub

        Friend Sub RunKeyDown(ByVal e As KeyEventArgs)
            Guard("KeyDown", Sub() RaiseEvent KeyDown(Me, e))
        End Sub

        Friend Sub RunCommand(ByVal command As String, ByVal parameters As ParameterCollection)
            Guard(command, Sub() Commands(command)(parameters))
        End Sub

        ''' <summary>As the script hook does, an exception in a script is reported and the game goes on.</summary>
        Private Sub Guard(ByVal what As String, ByVal action As Action)
            Try
                action()
            Catch ex As Exception
                Engine.Out("error in " & Me.GetType().Name & "." & what & ": " & ex.ToString())
            End Try
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs

        Friend Sub New(ByVal pressed As Keys, ByVal shiftDown As Boolean, ByVal controlDown As Boolean, ByVal button As MouseButtons)
            Key = pressed
            Shift = shiftDown
            Control = controlDown
            MouseButton = button
        End Sub

        Public ReadOnly Property Key As Keys
        Public ReadOnly Property Shift As Boolean
        Public ReadOnly Property Control As Boolean
        Public ReadOnly Property MouseButton As MouseButtons

        Public ReadOnly Property isMouseButton As Boolean
            Get
                Return MouseButton <> MouseButtons.None
            End Get
        End Property
    End Class

    Public Class ParameterCollection
        Implements IEnumerable(Of String)

        Private ReadOnly items As String()

        Public Sub New(ByVal parameters As String())
            items = parameters
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return items.Length
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As String
            Get
                Return items(index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return DirectCast(items, IEnumerable(Of String)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return items.GetEnumerator()
        End Function
    End Class

End Namespace
