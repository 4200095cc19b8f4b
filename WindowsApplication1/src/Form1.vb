' Plots the live position of two chosen axes of an RMC70 or RMC150 motion controller as an X-Y
' trace. Connecting creates an Ethernet link, reads both axes' travel limits, sizes the plot to
' their aspect ratio and starts Timer1. Each tick reads one position per axis into a ring buffer
' shared with drawXYPath, which redraws a fading trail and the current point. Disconnecting, or
' any failed read, stops the timer, clears the plot and re-enables the setup controls.
Imports RMCLinkNET
Imports System.Drawing.Drawing2D

Public Class Form1
    ''' <summary>
    ''' The four limits are untyped and stay Nothing until ReadTravLimits succeeds; Form1_Resize
    ''' tests xPosLim against Nothing to decide whether to keep the limits' aspect ratio.
    ''' </summary>
    Dim xPosLim
    Dim xNegLim
    Dim yPosLim
    Dim yNegLim
    ''' <summary>
    ''' Upper bound 100 gives 101 slots; all ring arithmetic uses lastPosX.Length, so both arrays
    ''' must keep the same size.
    ''' </summary>
    Dim lastPosX(100) As Single
    Dim lastPosY(100) As Single
    ''' <summary>
    ''' Slot of the newest sample; it advances before each write.
    ''' </summary>
    Dim posIndex As Integer
    Dim trailLen As Integer
    ''' <summary>
    ''' Counts samples since connecting, capped just past the buffer length, so the trail never
    ''' reaches back into slots that were not filled this session.
    ''' </summary>
    Dim startupTrailCntr As Integer = 0
    Dim dotWidth As Single = 6

    Dim rmc As RMCLink
    '
    ' Setup form defaults
    '
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        connectButton.Enabled = True
        disconnectButton.Enabled = False
        ' Hide all limit values until connected
        posLimXValue.Visible = False
        negLimXValue.Visible = False
        posLimYValue.Visible = False
        negLimYValue.Visible = False

    End Sub
    Private Sub Form1_Closing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        '
        ' The close window (X) presses cause a terminate on the app unless we catch
        ' them like this.  Make sure the form is disconnected before terminating
        '
        If Not rmc Is Nothing Then
            ' Only disconnects a link that is still connected.
            If rmc.IsConnected(PingType.DoNotPing) Then rmc.Disconnect()
        End If

    End Sub

    '
    ' Connect to the RMC specified and get the travel limits
    '
    Private Sub connectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles connectButton.Click
        Try
            '
            ' Create the link
            '
            If (rmcType.Text = "RMC70") Then
                rmc = RMCLink.CreateEthernetLink(DeviceType.RMC70, IPAddrValue.Text)
            Else
                rmc = RMCLink.CreateEthernetLink(DeviceType.RMC150, IPAddrValue.Text)
            End If
            ' A ConnectionNotMadeException here skips all setup below and only shows a message.
            rmc.Connect()
            '
            ' Set the button and box visibility
            '
            disconnectButton.Enabled = True
            connectButton.Enabled = False
            ' Device type, address and axes are locked while connected because the limits and file
            ' numbers were read for them.
            rmcType.Enabled = False
            IPAddrValue.Enabled = False
            axisSelX.Enabled = False
            axisSelY.Enabled = False
            '
            ' Read travel limits
            '
            ReadTravLimits()
            ' A failed read has already disconnected and said so; the plot is not started.
            If Not rmc.IsConnected(PingType.DoNotPing) Then Exit Sub
            '
            ' Fit the controls onto the form
            '
            Form1_Resize(Nothing, Nothing)
            '
            ' Show the limit values and set the trail length
            '
            posLimXValue.Visible = True
            negLimXValue.Visible = True
            posLimYValue.Visible = True
            negLimYValue.Visible = True
            trailLen = TrailLenBar.Value
            '
            ' Start polling the buffer and readng the values
            '
            Timer1.Start()
        Catch ex As ConnectionNotMadeException
            MessageBox.Show("Unable to connect. " & ex.Message)

        End Try

    End Sub

    Private Sub disconnectButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles disconnectButton.Click
        rmc.Disconnect()
        connectButton.Enabled = True
        disconnectButton.Enabled = False
        ' Resetting the counter makes the next session's trail start empty instead of drawing
        ' stale samples.
        startupTrailCntr = 0
        rmcType.Enabled = True
        IPAddrValue.Enabled = True
        axisSelX.Enabled = True
        axisSelY.Enabled = True

        Dim plotGraph As Graphics = xyPlotBox.CreateGraphics()
        plotGraph.Clear(Color.White)
        plotGraph.Dispose()

        Timer1.Stop()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' Skips reading and drawing while the form is minimized.
        If Not WindowState = FormWindowState.Minimized Then
            Try
                ' Only element 0 is filled; each call reads a single value.
                Dim actualPosX(1) As Single
                Dim actualPosY(1) As Single
                rmc.ReadFFile(8 + axisSelX.Value, 8, actualPosX, 0, 1)
                rmc.ReadFFile(8 + axisSelY.Value, 8, actualPosY, 0, 1)

                ' Example: with 101 slots, index 100 wraps to 0.
                posIndex = (posIndex + 1) Mod lastPosX.Length
                If startupTrailCntr < lastPosX.Length + 1 Then startupTrailCntr += 1

                lastPosX(posIndex) = actualPosX(0)
                lastPosY(posIndex) = actualPosY(0)

                drawXYPath()

            Catch ex As ReadWriteFailedException
                ' Disconnecting also stops the timer and clears the plot, so no further ticks read
                ' from the lost link.
                disconnectButton_Click(Nothing, Nothing)
                MessageBox.Show("Unable to read data. " & ex.Message)
                Timer1.Stop()
                Exit Sub
            End Try

        End If

    End Sub

    Private Sub ReadTravLimits()
        Try
            ' Need to offset to the proper axis
            Dim paramFile
            Dim TrvLimX(1) As Single
            Dim TrvLimY(1) As Single

            If (rmcType.Text = "RMC70") Then
                ' Each axis's parameter file is the axis-0 file number plus the axis selector
                ' value.
                paramFile = FileNumber70.fn70ParameterAxis0
            Else
                paramFile = FileNumber150.fn150ParameterAxis0
            End If

            ' Reads two consecutive values from element 92: index 0 is shown and used as the
            ' positive limit, index 1 as the negative limit.
            rmc.ReadFFile(paramFile + axisSelX.Value, 92, TrvLimX, 0, 2)
            rmc.ReadFFile(paramFile + axisSelY.Value, 92, TrvLimY, 0, 2)

            posLimXValue.Text = String.Format("{0:F1}", TrvLimX(0))
            negLimXValue.Text = String.Format("{0:F1}", TrvLimX(1))
            posLimYValue.Text = String.Format("{0:F1}", TrvLimY(0))
            negLimYValue.Text = String.Format("{0:F1}", TrvLimY(1))

            xPosLim = TrvLimX(0)
            xNegLim = TrvLimX(1)
            yPosLim = TrvLimY(0)
            yNegLim = TrvLimY(1)

        Catch ex As ReadWriteFailedException
            disconnectButton_Click(Nothing, Nothing)
            MessageBox.Show("Unable to read data. " & ex.Message)
            Timer1.Stop()
            Exit Sub
        End Try

    End Sub

    Private Sub drawXYPath()
        ' Set up the double-buffering format
        Dim buffBitmap As New System.Drawing.Bitmap(xyPlotBox.Size.Width, xyPlotBox.Size.Height)
        Dim graph As Graphics = System.Drawing.Graphics.FromImage(buffBitmap)
        graph.Clear(Color.White)
        '
        ' Calculate the screen coords of the travel limits
        '
        Dim xScale = xyPlotBox.Size.Width / Math.Abs(xPosLim - xNegLim)
        Dim yScale = xyPlotBox.Size.Height / Math.Abs(yPosLim - yNegLim)
        '
        ' Draw the trail line.  Each trail point has a lower opacity based on
        ' its place in the buffer.  The "last" point will be +trailLen away from
        ' the start.
        '
        Dim startIndex

        ' n = Min(startupTrailCntr, trailLen) points are drawn, ending at posIndex. VB Mod keeps
        ' the sign, so a negative result is wrapped: posIndex 3, n 5 gives -1, then 100.
        startIndex = (posIndex - Math.Min(startupTrailCntr, trailLen) + 1) Mod lastPosX.Length
        If startIndex < 0 Then startIndex = lastPosX.Length + startIndex
        ' Draws n-1 segments; i may run past the buffer end and is wrapped by Mod when indexing.
        ' Continuing the example, i runs 100 to 103: segments 100-0, 0-1, 1-2, 2-3. With n of 1
        ' the loop is empty and only the dot is drawn.
        Dim lastIndex = startIndex + Math.Min(startupTrailCntr, trailLen) - 2
        For i = startIndex To lastIndex Step 1
            ' The oldest segment is fully transparent and each newer one is more opaque; with
            ' trailLen 5 the alphas are 0, 42.5, 85, 127.5 before conversion.
            Dim opacity = ((i - startIndex) / (trailLen + 1)) * 255
            Dim linePen As New Pen(Color.FromArgb(opacity, 0, 0, 0))
            Dim p1X As Single = lastPosX(i Mod lastPosX.Length)
            Dim p1Y As Single = lastPosY(i Mod lastPosX.Length)
            Dim p2X As Single = lastPosX((i + 1) Mod lastPosX.Length)
            Dim p2Y As Single = lastPosY((i + 1) Mod lastPosX.Length)
            ' Negating the Y scale and adding the box height flips the axis so yNegLim sits at the
            ' bottom edge and larger positions plot higher.
            graph.DrawLine(linePen, (p1X - xNegLim) * xScale, (p1Y - yNegLim) * (-yScale) + xyPlotBox.Height, _
                           (p2X - xNegLim) * xScale, (p2Y - yNegLim) * (-yScale) + xyPlotBox.Height)
            linePen.Dispose()
        Next
        '
        ' Draw the current point
        '
        graph.FillEllipse(Brushes.Crimson, CSng((lastPosX(posIndex) - xNegLim) * xScale - dotWidth / 2), _
                          CSng((lastPosY(posIndex) - yNegLim) * (-yScale) + xyPlotBox.Height - dotWidth / 2), dotWidth, dotWidth)
        '
        ' Dispose of graphics object
        '
        graph.Dispose()
        '
        ' Draw the buffered bitmap
        '
        Dim runningGraph As Graphics
        runningGraph = xyPlotBox.CreateGraphics()
        runningGraph.SmoothingMode = SmoothingMode.None
        runningGraph.DrawImageUnscaled(buffBitmap, 0, 0, xyPlotBox.Size.Width, xyPlotBox.Size.Height)
        runningGraph.Dispose()
        buffBitmap.Dispose()
    End Sub

    Private Sub TrailLenBar_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrailLenBar.Scroll
        ' Takes effect on the next redraw; samples already in the buffer stay, so a longer trail
        ' shows at once.
        trailLen = TrailLenBar.Value
    End Sub
    ''' <summary>
    ''' Automatically fit the picture box size and control locations
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' 185 and 40 pixels of client area are kept free for the other controls around the plot.
        Dim freeWidth As Double = ClientSize.Width - 185
        Dim freeHeight As Double = ClientSize.Height - 40
        If (xPosLim <> Nothing) Then
            Dim formRatio As Double = freeHeight / freeWidth
            Dim xLimRange As Double = xPosLim - xNegLim
            Dim yLimRange As Double = yPosLim - yNegLim
            Dim xyLimRatio As Double = yLimRange / xLimRange
            ' Example: free area 600 by 400 gives formRatio 0.667; limit ranges of 10 in X and 5
            ' in Y give 0.5, so the width is 600 and the height 300.
            If xyLimRatio <= formRatio Then
                xyPlotBox.Width = freeWidth
                xyPlotBox.Height = xyLimRatio * xyPlotBox.Width
            Else
                xyPlotBox.Height = freeHeight
                xyPlotBox.Width = xyPlotBox.Height / xyLimRatio
            End If
        Else
            xyPlotBox.Width = freeWidth
            xyPlotBox.Height = freeHeight
        End If

        ' The limit labels follow the box corners: X limits under its bottom edge, Y limits left
        ' of its top and bottom.
        negLimXValue.Location = New System.Drawing.Point(xyPlotBox.Location.X - 10, xyPlotBox.Location.Y + xyPlotBox.Height + 3)
        posLimXValue.Location = New System.Drawing.Point(xyPlotBox.Location.X + xyPlotBox.Width - 10, xyPlotBox.Location.Y + xyPlotBox.Height + 3)
        posLimYValue.Location = New System.Drawing.Point(xyPlotBox.Location.X - 30, xyPlotBox.Location.Y)
        negLimYValue.Location = New System.Drawing.Point(xyPlotBox.Location.X - 30, xyPlotBox.Location.Y + xyPlotBox.Height - 10)
    End Sub
End Class
