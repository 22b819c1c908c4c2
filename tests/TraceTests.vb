' Network trace through the toolbar's button.
Public Class TraceTests
    ''' <summary>
    ''' Casts the host's custom layer to ITestLayer so that the tests can read HasResults.
    ''' </summary>
    Private Shared Function Layer(h As Harness) As TestLayer.ITestLayer
        Return CType(h.Host.CustomLayer, TestLayer.ITestLayer)
    End Function

    ''' <summary>
    ''' The first press reports the premise numbers in one message and keeps results to draw; the
    ''' second press clears them and adds no message.
    ''' </summary>
    <Fact> Sub TraceListsPremisesDrawsResults_SecondPressClears()
        Harness.Run(Sub(h)
                        Dim tf = Harness.OpenForm(Of TestLayer.TestForm)()
                        tf.btnNetworkTrace.PerformClick()
                        ' Each edge once, no walk past service point 4 (5001), the null premise number skipped, 6001 unconnected.
                        Assert.Equal({String.Join(vbCrLf, "PREMISES:", "1001", "1002", "1003", "3001", "4001")}, h.Messages)
                        Assert.True(Layer(h).HasResults)
                        ' Colours are compared by ToArgb because Color equality also compares how
                        ' the colour was named, not only its value.
                        Assert.Equal(Drawing.Color.FromArgb(255, 0, 0).ToArgb(), h.PaintedAt(-86.7795, 36.16).ToArgb()) ' edge 5, traced
                        Assert.NotEqual(Drawing.Color.FromArgb(255, 0, 0).ToArgb(), h.PaintedAt(-86.7745, 36.16).ToArgb()) ' edge 6, beyond point 4
                        tf.btnNetworkTrace.PerformClick()
                        Assert.False(Layer(h).HasResults)
                        Assert.NotEqual(Drawing.Color.FromArgb(255, 0, 0).ToArgb(), h.PaintedAt(-86.7795, 36.16).ToArgb())
                        Assert.Single(h.Messages)
                    End Sub)
    End Sub

    <Fact> Sub NoPremisesNoServicePointsNoTrace()
        ' Each case names a table, a filter for the rows to delete, and the only message expected;
        ' prepare runs before the host starts, so the host reads the edited file.
        For Each c In {({"premise", "OBJECTID > 0", "No premises found."}), ({"distribution_line", "OBJECTID <> 3", "No service points found."}), ({"distribution_line", "OBJECTID > 0", "No trace results."})}
            Harness.Run(Sub(h)
                            Harness.OpenForm(Of TestLayer.TestForm)().btnNetworkTrace.PerformClick()
                            Assert.Equal({c(2)}, h.Messages)
                        End Sub,
                        Sub(h) h.EditGdb(Sub(ds)
                                             For Each r In ds.Tables(c(0)).Select(c(1))
                                                 r.Delete()
                                             Next
                                         End Sub))
        Next
    End Sub
End Class
