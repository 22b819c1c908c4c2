Imports ESRI.ArcGIS.Carto

' The start, and showing and hiding the layer.
Public Class HostTests
    ''' <summary>
    ''' Returns the items as the list displays them, in list order, so the assertions compare
    ''' against what a user sees rather than against the layer objects.
    ''' </summary>
    Private Shared Function Names(list As CheckedListBox) As String()
        Return list.Items.Cast(Of Object).Select(Function(o) list.GetItemText(o)).ToArray()
    End Function

    ''' <summary>
    ''' After start, the toolbar form is shown with six buttons, all enabled, and the custom layer
    ''' comes eighth (index 7) in the layer list and is ticked.
    ''' </summary>
    <Fact> Sub StartShowsMapLayersAndEnabledToolbar()
        Harness.Run(Sub(h)
                        Dim tf = Harness.OpenForm(Of TestLayer.TestForm)()
                        Assert.True(tf.Visible)
                        Assert.Equal("Test", tf.Text)
                        Dim buttons = tf.ToolStrip1.Items.OfType(Of ToolStripButton)().ToList()
                        Assert.Equal(6, buttons.Count)
                        Assert.True(buttons.All(Function(b) b.Enabled))
                        ' The client area must be at least as tall as the toolbar, so that the
                        ' toolbar is not clipped.
                        Assert.True(tf.ClientSize.Height >= tf.ToolStrip1.Height)
                        Assert.Equal({"Parcel", "street_centerline_segment", "distribution_line", "station", "service_point", "gps_point", "gps_line", "Test"}, Names(h.Host.LayerList))
                        Assert.True(h.Host.LayerList.GetItemChecked(7))
                    End Sub)
    End Sub

    <Fact> Sub UntickHidesToolbarAndChildren_TickShowsOrRecreates()
        Harness.Run(Sub(h)
                        Dim list = h.Host.LayerList
                        Dim tf = Harness.OpenForm(Of TestLayer.TestForm)()
                        tf.btnLocateIntersection.PerformClick()
                        Dim sf = Harness.OpenForm(Of TestLayer.StreetForm)()
                        Assert.True(sf.Visible)
                        ' Unticking item 7, the Test layer, must hide the toolbar and also the
                        ' StreetForm that the toolbar opened; Pump gives the host time to handle
                        ' the check change.
                        list.SetItemChecked(7, False)
                        Harness.Pump(200)
                        Assert.False(tf.Visible)
                        Assert.False(sf.Visible)
                        list.SetItemChecked(7, True)
                        Harness.Pump(200)
                        Assert.True(tf.Visible)
                        ' Once the toolbar is closed, an untick and tick pair must build a new
                        ' TestForm; NotSame proves it was recreated and not just shown again.
                        tf.Close()
                        Harness.Pump(200)
                        list.SetItemChecked(7, False)
                        list.SetItemChecked(7, True)
                        Harness.Pump(200)
                        Dim tf2 = Harness.OpenForm(Of TestLayer.TestForm)()
                        Assert.NotSame(tf, tf2)
                        Assert.True(tf2.Visible)
                    End Sub)
    End Sub
End Class
