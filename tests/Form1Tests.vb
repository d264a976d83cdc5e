' One test a job, through each program's own Form1: its Load opens the real Form2, where the
' card type is chosen, then the form's buttons are pressed and the plot in PicScreen is read
' against the sine that the WD_DASK stand-in is set to.
Public Class Form1Tests

    Private Shared Sub Sine(ByVal amplitude As Double, ByVal period As Integer)
        Environment.SetEnvironmentVariable("WD_DASK_AMPLITUDE", amplitude.ToString(Globalization.CultureInfo.InvariantCulture))
        Environment.SetEnvironmentVariable("WD_DASK_PERIOD", period.ToString())
    End Sub

    ' Shows the form; while its Load waits on Form2, chooses the card type there and presses OK.
    Private Shared Sub Open(ByVal form As Form, ByVal cardType As Integer)
        Dim choose As EventHandler = Sub()
                                         For Each dialog As Form In Application.OpenForms
                                             If dialog.Name = "Form2" Then
                                                 CType(dialog.Controls("ComboBox1"), ComboBox).SelectedIndex = cardType
                                                 CType(dialog.Controls("Button1"), Button).PerformClick()
                                                 Return
                                             End If
                                         Next
                                     End Sub
        AddHandler Application.Idle, choose
        form.Show()
        RemoveHandler Application.Idle, choose
    End Sub

    ' Pumps the form's messages until the condition holds or the time is up.
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal milliseconds As Integer)
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do Until condition() OrElse watch.ElapsedMilliseconds > milliseconds
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        Loop
    End Sub

    ' The topmost and bottommost rows of the yellow trace between two columns of the plot.
    Private Shared Function TraceRows(ByVal form As Form, ByVal firstColumn As Integer, ByVal lastColumn As Integer) As Integer()
        Dim plot As Bitmap = CType(form.Controls("PicScreen"), PictureBox).Image
        Dim rows() As Integer = {-1, -1}
        For y = 0 To plot.Height - 1
            For x = firstColumn To lastColumn
                If plot.GetPixel(x, y).ToArgb() = Color.Yellow.ToArgb() Then
                    If rows(0) = -1 Then rows(0) = y
                    rows(1) = y
                End If
            Next
        Next
        Return rows
    End Function

    ' The row that a sample of the given volts takes on a plot div volts high.
    Private Shared Function Row(ByVal form As Form, ByVal volts As Double, ByVal div As Integer) As Double
        Dim height As Integer = form.Controls("PicScreen").Height
        Return height / 2 - volts * height / div
    End Function

    ' The whole trace swings amplitude volts either side of 0 V.
    Private Shared Sub AssertSwing(ByVal form As Form, ByVal amplitude As Double, ByVal div As Integer)
        Dim rows = TraceRows(form, 0, form.Controls("PicScreen").Width - 1)
        Assert.Equal(Row(form, amplitude, div), rows(0), 2.0)
        Assert.Equal(Row(form, -amplitude, div), rows(1), 2.0)
    End Sub

    ' Pumps messages and gives the top trace row of the plot's middle column each time it
    ' changes, until count changes are seen or count seconds pass.
    Private Shared Function Plots(ByVal form As Form, ByVal count As Integer) As List(Of Integer)
        Dim middle As Integer = form.Controls("PicScreen").Width \ 2
        Dim seen As New List(Of Integer)
        Dim last As Integer = TraceRows(form, middle, middle)(0)
        WaitFor(Function()
                    Dim top As Integer = TraceRows(form, middle, middle)(0)
                    If top <> last Then seen.Add(top)
                    last = top
                    Return seen.Count = count
                End Function, count * 1000)
        Return seen
    End Function

    <Fact>
    Public Sub CallbackProgramPlotsTheBufferAndEnablesStart()
        Sine(2.5, 256)
        Dim form As New D9820_AI_Single_Buffer_Callback.Form1
        Try
            Open(form, 0)
            Dim start As Button = form.Controls("button1")
            start.PerformClick()
            WaitFor(Function() start.Enabled, 5000)
            Assert.True(start.Enabled)
            AssertSwing(form, 2.5, 10)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub PolledProgramPlotsTheBuffer()
        Sine(2.5, 256)
        Dim form As New D9820_AI_Single_Buffer_Check.Form1
        Try
            Open(form, 0)
            CType(form.Controls("button1"), Button).PerformClick()
            AssertSwing(form, 2.5, 10)
        Finally
            form.Close()
        End Try
    End Sub

    ' Each buffer of 4000 samples holds half a period of 8000: buffer 0 the upper half-wave,
    ' buffer 1 the lower, so the middle of the plot alternates between the peak and the trough.
    <Fact>
    Public Sub DoubleBufferProgramPlotsBothBuffersInTurnUntilStopped()
        Sine(2.5, 8000)
        Dim form As New WD_AI_Double_Buffer_Callback.Form1
        Try
            Open(form, 0)
            Dim start As Button = form.Controls("button1")
            Dim plot As PictureBox = form.Controls("PicScreen")
            For run = 1 To 2
                Using g As Graphics = Graphics.FromImage(plot.Image)
                    g.Clear(Color.Black)
                End Using
                start.PerformClick()
                Dim seen = Plots(form, 3)
                Assert.Equal(3, seen.Count)
                Assert.Equal(Row(form, 2.5, 10), seen(0), 2.0)
                Assert.Equal(Row(form, -2.5, 10), seen(1), 2.0)
                Assert.Equal(Row(form, 2.5, 10), seen(2), 2.0)

                CType(form.Controls("Button2"), Button).PerformClick()
                Assert.True(start.Enabled)
                WaitFor(Function() False, 300)
                Assert.Empty(Plots(form, 1))
            Next
        Finally
            form.Close()
        End Try
    End Sub

    ' Card types 0, 7, 11 and 1 have the ranges 2, 1, 23 and 10: spans of 10, 20, 4 and 2 volts.
    <Fact>
    Public Sub PlotSpanFollowsTheCardTypeRange()
        Sine(0.8, 256)
        For Each card In {({0, 10}), ({7, 20}), ({11, 4}), ({1, 2})}
            Dim form As New D9820_AI_Single_Buffer_Check.Form1
            Try
                Open(form, card(0))
                CType(form.Controls("button1"), Button).PerformClick()
                AssertSwing(form, 0.8, card(1))
            Finally
                form.Close()
            End Try
        Next
    End Sub

End Class
