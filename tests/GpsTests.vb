Imports ESRI.ArcGIS.Geometry

' GPS display through the toolbar's GPSForm.
Public Class GpsTests
    ''' <summary>
    ''' Opens the GPS form through the toolbar's GPS button, as a user does, and returns that form.
    ''' </summary>
    Private Shared Function Gps() As TestLayer.GPSForm
        Harness.OpenForm(Of TestLayer.TestForm)().btnGPS.PerformClick()
        Return Harness.OpenForm(Of TestLayer.GPSForm)()
    End Function

    ''' <summary>The colour on the screen at a map point (the dot is drawn straight to the window).</summary>
    Private Shared Function ScreenAt(h As Harness, x As Double, y As Double) As Integer
        Using b As New Drawing.Bitmap(1, 1)
            Using g = Drawing.Graphics.FromImage(b)
                ' CopyFromScreen reads the real screen, so any window lying over the map point
                ' changes the colour returned.
                g.CopyFromScreen(h.MapControl.PointToScreen(h.Pixel(x, y)), Drawing.Point.Empty, New Drawing.Size(1, 1))
            End Using
            Return b.GetPixel(0, 0).ToArgb()
        End Using
    End Function

    <Fact> Sub StartReplaysPositionsAndDot_StopResets()
        Harness.Run(Sub(h)
                        Dim g = Gps()
                        ' Moving the GPS form down and the host to the corner keeps the form off
                        ' the map pixel that ScreenAt samples.
                        g.Location = New Drawing.Point(0, 700)
                        h.Host.Location = New Drawing.Point(0, 0)
                        Harness.Pump(200)
                        Dim red = Drawing.Color.Red.ToArgb()
                        ' Before Start there must be no red at the first replayed position.
                        Assert.NotEqual(red, ScreenAt(h, -86.786, 36.1555))
                        g.btnStart.PerformClick()
                        ' The wait ends once the label leaves -000.000000; the first position must
                        ' then show with six decimals.
                        Assert.True(Harness.WaitFor(Function() g.lblLon.Text <> "-000.000000", 5000))
                        Assert.Equal("-86.786000", g.lblLon.Text)
                        Assert.Equal("36.155500", g.lblLat.Text)
                        Assert.Matches("^\d\d:\d\d:\d\d; Valid$", g.lblStatus.Text)
                        Assert.Equal({"1.4", "8"}, {g.lblPDOP.Text, g.lblSatCount.Text})
                        Assert.Equal(red, ScreenAt(h, -86.786, 36.1555))
                        ' The second position is a receiver warning.
                        Assert.True(Harness.WaitFor(Function() g.lblLon.Text = "-86.781000", 5000))
                        Assert.Matches("^\d\d:\d\d:\d\d; Warning$", g.lblStatus.Text)
                        g.btnStop.PerformClick()
                        Harness.Pump(200)
                        ' Stop must reset every label and erase the dot.
                        Assert.Equal({"0", "0", "N/A", "N/A", "N/A"}, {g.lblLon.Text, g.lblLat.Text, g.lblStatus.Text, g.lblPDOP.Text, g.lblSatCount.Text})
                        Assert.NotEqual(red, ScreenAt(h, -86.786, 36.1555))
                    End Sub)
    End Sub

    <Fact> Sub PanToPointFollowsThePositionOutOfView()
        Harness.Run(Sub(h)
                        Dim g = Gps()
                        g.chkPan.Checked = True
                        g.btnStart.PerformClick()
                        ' centreX reads the middle of the visible bounds on each call, so the wait
                        ' below sees every pan.
                        Dim centreX = Function()
                                          Dim e As IEnvelope = h.Host.ScreenDisplay.DisplayTransformation.VisibleBounds
                                          Return (e.XMin + e.XMax) / 2
                                      End Function
                        ' Point 5 (-86.766) is the first east of the first view.
                        Assert.True(Harness.WaitFor(Function() centreX() > -86.775, 15000))
                        ' Precision 6 compares after rounding, so the view must be centred on
                        ' point 5 itself, not merely past the threshold.
                        Assert.Equal(-86.766, centreX(), 6)
                        Assert.Equal("-86.766000", g.lblLon.Text)
                    End Sub)
    End Sub

    ''' <summary>
    ''' The second delegate removes the gps_sim table through EditGdb; with it gone, Start must
    ''' report exactly this one message.
    ''' </summary>
    <Fact> Sub StartWithoutGpsSimSaysError()
        Harness.Run(Sub(h)
                        Gps().btnStart.PerformClick()
                        Assert.Equal({"Error initializing GPS feed."}, h.Messages)
                    End Sub,
                    Sub(h) h.EditGdb(Sub(ds) ds.Tables.Remove("gps_sim")))
    End Sub
End Class
