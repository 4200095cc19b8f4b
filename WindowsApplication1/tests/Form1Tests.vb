Imports System.Reflection
Imports RMCLinkNET

Public Class Form1Tests
    ''' <summary>
    ''' Binding flags that Field and Raise use to reach the form's private instance fields and
    ''' handlers. Public or shared members are not found with these flags.
    ''' </summary>
    Private Const Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Returns the field as Object, so callers rely on late-bound conversion, for example to
    ''' Single() or to compare with an Integer. A misspelled name makes GetField return Nothing, and
    ''' the test then fails with a NullReferenceException rather than an assertion.
    ''' </summary>
    Private Shared Function Field(ByVal form As Form1, ByVal name As String) As Object
        Return GetType(Form1).GetField(name, Hidden).GetValue(form)
    End Function

    Private Shared Sub Raise(ByVal form As Form1, ByVal handler As String)
        ' Calls a handler as if its control had raised the event, with a Nothing sender and empty
        ' arguments. The handler must therefore take (Object, EventArgs).
        GetType(Form1).GetMethod(handler, Hidden).Invoke(form, New Object() {Nothing, EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Shows a form and connects it to the stand-in at 127.0.0.1 on axes 0 and 1.
    ''' </summary>
    Private Shared Function ConnectedForm() As Form1
        Dim form As New Form1()
        ' The form is shown first because a control's Visible property stays False on a form that
        ' has not been shown, and callers check visibility and layout.
        form.Show()
        form.IPAddrValue.Text = "127.0.0.1"
        form.connectButton.PerformClick()
        Return form
    End Function

    <Fact>
    Public Sub StartOpensTheMonitorWindow()
        Dim appType = GetType(Form1).Assembly.GetType("WindowsApplication1.My.MyApplication")
        ' Passing True allows a non-public constructor. OnCreateMainForm then sets MainForm the
        ' way application startup does, without running a message loop.
        Dim app = Activator.CreateInstance(appType, True)
        appType.GetMethod("OnCreateMainForm", Hidden).Invoke(app, Nothing)
        Dim form As Form1 = appType.GetProperty("MainForm", Hidden).GetValue(app)
        form.Show()
        Assert.Equal("2-D RMC Monitor", form.Text)
        Assert.True(form.GroupBoxConn.Visible AndAlso form.TrailLenBar.Visible AndAlso form.xyPlotBox.Visible)
        Assert.False(form.posLimXValue.Visible)
        Assert.False(form.disconnectButton.Enabled)
        form.Close()
    End Sub

    <Fact>
    Public Sub ConnectShowsTheLimitsAndStartsPolling()
        ' StandIn sets RMCLINK_PORT, so it must exist before the form connects. Using it ensures
        ' the process is killed even when an assertion fails.
        Using New StandIn("RMC70")
            Using form = ConnectedForm()
                ' The limits read for axes 0 and 1 are shown with one decimal place.
                Assert.Equal("100.0", form.posLimXValue.Text)
                Assert.Equal("-20.0", form.negLimXValue.Text)
                Assert.Equal("120.0", form.posLimYValue.Text)
                Assert.Equal("-30.0", form.negLimYValue.Text)
                Assert.True(form.negLimYValue.Visible)
                Assert.False(form.connectButton.Enabled OrElse form.rmcType.Enabled OrElse form.IPAddrValue.Enabled _
                             OrElse form.axisSelX.Enabled OrElse form.axisSelY.Enabled)
                Assert.True(form.disconnectButton.Enabled)
                ' The connected plot is as tall as the client area minus 40, with height over
                ' width close to 1.25.
                Assert.Equal(form.ClientSize.Height - 40, form.xyPlotBox.Height)
                Assert.InRange(form.xyPlotBox.Height / form.xyPlotBox.Width, 1.24, 1.26)
                Assert.True(form.Timer1.Enabled)
                Assert.Equal(25, Field(form, "trailLen"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConnectReadsTheLimitsOfTheChosenAxesOnAnRMC150()
        Using New StandIn("RMC150")
            Using form As New Form1()
                form.Show()
                form.rmcType.Text = "RMC150"
                form.IPAddrValue.Text = "127.0.0.1"
                ' These axes differ from the default 0 and 1, so the limits checked here are the
                ' chosen axes' values.
                form.axisSelX.Value = 15
                form.axisSelY.Value = 2
                form.connectButton.PerformClick()
                Assert.Equal("400.0", form.posLimXValue.Text)
                Assert.Equal("-170.0", form.negLimXValue.Text)
                Assert.Equal("140.0", form.posLimYValue.Text)
                Assert.Equal("-40.0", form.negLimYValue.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TimerTicksStoreEachPositionAndDraw()
        Using New StandIn("RMC70")
            Using form = ConnectedForm()
                ' The timer is stopped so only the manual ticks below run, which keeps the
                ' counters exact.
                form.Timer1.Stop()
                For tick = 1 To 3
                    ' The 60 ms pause gives the positions time to change between samples, so the
                    ' first and third stored X values differ.
                    Threading.Thread.Sleep(60)
                    Raise(form, "Timer1_Tick")
                Next
                ' Three ticks fill slots 1 to 3, which is why the arrays are read from index 1.
                Assert.Equal(3, Field(form, "posIndex"))
                Assert.Equal(3, Field(form, "startupTrailCntr"))
                Dim xs As Single() = Field(form, "lastPosX")
                Dim ys As Single() = Field(form, "lastPosY")
                For i = 1 To 3
                    Assert.InRange(xs(i), -20.0F, 100.0F)
                    Assert.InRange(ys(i), -30.0F, 120.0F)
                Next
                Assert.NotEqual(xs(1), xs(3))
                ' Each frame's bitmap is released, so ticks on a large plot do not pile up memory.
                form.xyPlotBox.Size = New Size(2000, 2000)
                Dim proc = Process.GetCurrentProcess()
                Dim before = proc.WorkingSet64
                For tick = 1 To 20
                    Raise(form, "Timer1_Tick")
                Next
                proc.Refresh()
                ' A 2000x2000 bitmap at 4 bytes per pixel is about 15.3 MiB. Twenty unreleased
                ' frames would be about 305 MiB, above this 300 MiB bound. Only growth is bounded,
                ' because the working set may shrink.
                Assert.InRange(proc.WorkingSet64 - before, Long.MinValue, 300L * 1024 * 1024)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub TrailBarSetsTheTrailLength()
        Using form As New Form1()
            form.TrailLenBar.Value = 60
            ' Setting Value does not raise Scroll, so the handler is invoked directly.
            Raise(form, "TrailLenBar_Scroll")
            Assert.Equal(60, Field(form, "trailLen"))
        End Using
    End Sub

    <Fact>
    Public Sub DisconnectUnlocksTheInputsAndStopsPolling()
        Using New StandIn("RMC70")
            Using form = ConnectedForm()
                ' One tick first makes startupTrailCntr nonzero, so the check below shows that
                ' disconnect resets it.
                Raise(form, "Timer1_Tick")
                form.disconnectButton.PerformClick()
                Assert.True(form.connectButton.Enabled AndAlso form.rmcType.Enabled AndAlso form.IPAddrValue.Enabled _
                            AndAlso form.axisSelX.Enabled AndAlso form.axisSelY.Enabled)
                Assert.False(form.disconnectButton.Enabled)
                Assert.False(form.Timer1.Enabled)
                Assert.Equal(0, Field(form, "startupTrailCntr"))
                Dim link As RMCLink = Field(form, "rmc")
                Assert.False(link.IsConnected(PingType.DoNotPing))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ResizeKeepsThePlotInProportionAndTheLabelsAtItsEdges()
        Using form As New Form1()
            form.Show()
            form.ClientSize = New Size(600, 400)
            ' Before connecting, the plot is 600-185 wide and 400-40 high, with no ratio applied.
            Assert.Equal(New Size(415, 360), form.xyPlotBox.Size)
        End Using
        Using New StandIn("RMC70")
            Using form = ConnectedForm()
                form.ClientSize = New Size(800, 300)
                ' Height limits here: 300-40 = 260, and the width is 260/1.25 = 208.
                Assert.Equal(New Size(208, 260), form.xyPlotBox.Size)
                form.ClientSize = New Size(500, 700)
                ' Width limits here: 500-185 = 315, and the height is 315×1.25 ≈ 394, since 660
                ' would break the ratio.
                Assert.Equal(New Size(315, 394), form.xyPlotBox.Size)
                Dim plot = form.xyPlotBox.Bounds
                Assert.Equal(New Point(plot.Left - 10, plot.Bottom + 3), form.negLimXValue.Location)
                Assert.Equal(New Point(plot.Right - 10, plot.Bottom + 3), form.posLimXValue.Location)
                Assert.Equal(New Point(plot.Left - 30, plot.Top), form.posLimYValue.Location)
                Assert.Equal(New Point(plot.Left - 30, plot.Bottom - 10), form.negLimYValue.Location)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ClosingDisconnectsAConnectedLink()
        Using New StandIn("RMC70")
            ' No Using, because Close is the behavior under test. The link is captured first so it
            ' can be checked after closing.
            Dim form = ConnectedForm()
            Dim link As RMCLink = Field(form, "rmc")
            form.Close()
            Assert.False(link.IsConnected(PingType.DoNotPing))
        End Using
    End Sub
End Class
