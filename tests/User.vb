''' <summary>
''' Plays the user's part while a modal window runs: each step gets the topmost open form on a timer
''' tick, as the user's next click would reach it. Each step has its own timer, because a step that
''' opens a message box blocks its own timer's ticks until the box is closed.
''' </summary>
Class User
    Implements IDisposable

    Private ReadOnly _steps As Queue(Of Action(Of Form))
    Private _timer As Timer

    Public Sub New(ParamArray steps As Action(Of Form)())
        _steps = New Queue(Of Action(Of Form))(steps)
        ScheduleNextStep()
    End Sub

    Private Sub ScheduleNextStep()
        If _steps.Count = 0 Then Return
        Dim timer As New Timer With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   timer.Dispose()
                                   Dim stepToTake = _steps.Dequeue()
                                   ScheduleNextStep()
                                   stepToTake(Application.OpenForms(Application.OpenForms.Count - 1))
                               End Sub
        _timer = timer
        timer.Start()
    End Sub

    ''' <summary>Steps not taken by now are dropped, so that they reach no later window.</summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        _steps.Clear()
        _timer.Dispose()
    End Sub

    Public Shared Sub Press(form As Form, text As String)
        form.Controls.OfType(Of Button)().First(Function(b) b.Text.Replace("&", "") = text).PerformClick()
    End Sub

    ''' <summary>Types a text into the text column of a row of the translation manager's grid.</summary>
    Public Shared Sub Edit(form As Form, row As Integer, text As String)
        Dim grid = form.Controls.OfType(Of DataGridView)().Single()
        grid.CurrentCell = grid.Rows(row).Cells(1)
        grid.BeginEdit(True)
        grid.EditingControl.Text = text
        grid.EndEdit()
    End Sub

    ''' <summary>The texts of a column of the translation manager's grid.</summary>
    Public Shared Function Column(form As Form, index As Integer) As String()
        Dim grid = form.Controls.OfType(Of DataGridView)().Single()
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(index).Value)).ToArray()
    End Function

End Class
