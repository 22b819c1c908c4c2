Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Geometry

' Add point and add line: TestForm's own capture and store code, read back from the geodatabase file.
Public Class EditTests
    ''' <summary>
    ''' Stores the callback that fills the edit dialog in h.EditAnswer; Digitise then waits for the
    ''' harness to set EditAnswer back to Nothing, which marks the dialog as answered.
    ''' </summary>
    Private Shared Sub Answer(h As Harness, type As String, comment As String, ok As Boolean)
        h.EditAnswer = Sub(f)
                           Dim ef = CType(f, TestLayer.EditForm)
                           ' A Nothing type leaves the type box unselected, the case that
                           ' CancelOrNoTypeStoresNothing expects to store no row.
                           If type IsNot Nothing Then ef.cbType.SelectedItem = type
                           ef.tbComment.Text = comment
                           If ok Then ef.btnOK.PerformClick() Else ef.btnCancel.PerformClick()
                       End Sub
    End Sub

    ''' <summary>Presses the toolbar button and clicks the map at each point as a user does (X events; the toolbar holds the capture), a line's last point twice.</summary>
    Private Shared Sub Digitise(h As Harness, button As ToolStripButton, ParamArray pts As Double())
        button.PerformClick()
        Dim cmd = ""
        For i = 0 To pts.Length - 1 Step 2
            Dim p = h.MapControl.PointToScreen(h.Pixel(pts(i), pts(i + 1)))
            ' Each pair in pts is one click, 0.4 s apart; only the last point of a list of two or
            ' more gets --repeat 2, a double-click. For three points (length 6) i runs 0, 2, 4 and
            ' 4 = 6 - 2 doubles, while a single point has i = 0 and clicks once.
            cmd &= String.Format("mousemove {0} {1} click {2}1 sleep 0.4 ", p.X, p.Y, If(i > 0 And i = pts.Length - 2, "--repeat 2 --delay 80 ", ""))
        Next
        ' xdotool runs apart from this thread, so the next line waits up to 8000 ms for the clicks
        ' and the dialog to be handled.
        Process.Start("xdotool", cmd)
        Assert.True(Harness.WaitFor(Function() h.EditAnswer Is Nothing, 8000))
        Harness.Pump(200)
    End Sub

    Private Shared Sub AssertStamped(h As Harness, row As DataRow, shape As Double(), comment As String)
        Dim upp As Double
        ' Pixel is called here only for its third, ByRef argument upp, the allowed error of each
        ' coordinate.
        h.Pixel(0, 0, upp)
        ' Every number in the SHAPE text is taken in order and parsed with the invariant culture,
        ' so a text holding -86.78 and 36.155 gives {-86.78, 36.155} in any locale.
        Dim v = Regex.Matches(CStr(row("SHAPE")), "-?[\d.]+").Cast(Of Match).Select(Function(m) Double.Parse(m.Value, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Assert.Equal(shape.Length, v.Length)
        For i = 0 To v.Length - 1
            ' Clicks land on whole pixels, so a stored coordinate may miss its target by up to
            ' upp.
            Assert.InRange(v(i), shape(i) - upp, shape(i) + upp)
        Next
        Assert.Equal(2, row("type"))
        Assert.Equal(comment, row("address"))
        ' placement_code must be the user name, a colon and the current date as MMddyy, and
        ' source_date must fall within the last minute.
        Assert.Equal(Environ("USERNAME") & ":" & Format(Now, "MMddyy"), row("placement_code"))
        Assert.Equal("ArcReader Field App", row("data_source"))
        Assert.InRange(CDate(row("source_date")), Now.AddMinutes(-1), Now)
    End Sub

    <Fact> Sub AddPointStoresFeatureWithAttributes()
        Harness.Run(Sub(h)
                        Answer(h, "Valve", "12 Main St", True)
                        Digitise(h, Harness.OpenForm(Of TestLayer.TestForm)().btnAddPoint, -86.78, 36.155)
                        Dim t = h.ReadGdb().Tables("gps_point")
                        Assert.Equal(1, t.Rows.Count)
                        AssertStamped(h, t.Rows(0), {-86.78, 36.155}, "12 Main St")
                    End Sub)
    End Sub

    <Fact> Sub AddLineStoresClickedVerticesUpToDoubleClick()
        Harness.Run(Sub(h)
                        Answer(h, "Valve", "main break", True)
                        Digitise(h, Harness.OpenForm(Of TestLayer.TestForm)().btnAddLine, -86.785, 36.152, -86.78, 36.158, -86.775, 36.16)
                        Dim t = h.ReadGdb().Tables("gps_line")
                        Assert.Equal(1, t.Rows.Count)
                        AssertStamped(h, t.Rows(0), {-86.785, 36.152, -86.78, 36.158, -86.775, 36.16}, "main break")
                    End Sub)
    End Sub

    <Fact> Sub CancelOrNoTypeStoresNothing()
        Harness.Run(Sub(h)
                        Dim tf = Harness.OpenForm(Of TestLayer.TestForm)()
                        Answer(h, "Valve", "x", False)
                        Digitise(h, tf.btnAddPoint, -86.78, 36.155)
                        Answer(h, Nothing, "y", True)
                        Digitise(h, tf.btnAddPoint, -86.78, 36.155)
                        Assert.Equal(0, h.ReadGdb().Tables("gps_point").Rows.Count)
                    End Sub)
    End Sub
End Class
