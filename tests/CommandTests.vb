Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

' Layer persistence, and WM_USER commands reaching the toolbar's window procedure.
Public Class CommandTests
    <Fact> Sub ReloadedLayerHoldsSavedLayout_EmptyStreamKeepsIt()
        Harness.Run(Sub(h)
                        Dim first = h.Host.CustomLayer
                        h.Host.SaveDocument()
                        h.Host.ReopenDocument()
                        ' The pump gives the reopened document time to build its layer, so NotSame
                        ' then proves that a new layer object replaced the first one.
                        Harness.Pump(200)
                        Assert.NotSame(first, h.Host.CustomLayer)
                        LayoutTests.Plot(False, "a", "b", "c")
                        Assert.Equal("Text1=a", LayoutTests.Texts(h)(0))
                        ' A stream that cannot be read keeps the layout: shown again, the toolbar still works on it.
                        CType(h.Host.CustomLayer, IPersistVariant).Load(New VariantStream)
                        ' A new VariantStream holds no values, so any Read made by the Load above
                        ' throws EndOfStreamException.
                        h.Host.LayerList.SetItemChecked(7, False)
                        h.Host.LayerList.SetItemChecked(7, True)
                        Harness.Pump(200)
                        LayoutTests.Plot(False, "d", "e", "f")
                        Assert.Equal("Text1=d", LayoutTests.Texts(h)(0))
                    End Sub)
    End Sub

    Private Class CommandForm
        Inherits TestLayer.TestForm
        Sub Send(code As Integer)
            ' &H400 is WM_USER and the command code goes in wParam; calling WndProc directly runs
            ' the command before Send returns, so the asserts after each Send need no pumping.
            Dim m = Message.Create(Handle, &H400, New IntPtr(code), IntPtr.Zero)
            WndProc(m)
        End Sub
    End Class

    <Fact> Sub WmUserCommandsRunTheJobs()
        Harness.Run(Sub(h)
                        Dim f As New CommandForm
                        f.SetScreenDisplay(h.Host.ScreenDisplay)
                        ' The stub factory only accepts the WGS84 code, so this is the one call
                        ' that can succeed here.
                        f.SetSpatialReference(New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_WGS1984))
                        f.SetPageLayout(h.Host.PageLayout)
                        f.SetLayer(h.Host.CustomLayer)
                        f.Show()
                        ' Each Send is checked by its effect: code 10 must show the GPS form, 50
                        ' must give exactly one message starting with PREMISES:, and 99 must hide
                        ' the GPS form.
                        f.Send(10)
                        Dim g = Harness.OpenForm(Of TestLayer.GPSForm)()
                        Assert.True(g.Visible)
                        f.Send(50)
                        Assert.StartsWith("PREMISES:", h.Messages.Single())
                        f.Send(99)
                        Assert.False(g.Visible)
                    End Sub)
    End Sub
End Class
