Imports ESRI.ArcGIS.Carto

' Custom layout through the toolbar's PlotForm, without and with the as-built template.
Public Class LayoutTests
    ''' <summary>
    ''' Walks the page layout's graphics container from Reset, calling Next until it returns
    ''' Nothing, and keeps the elements in container order; without Reset the walk would start
    ''' wherever the container's cursor was left.
    ''' </summary>
    Friend Shared Function Elements(h As Harness) As List(Of IElement)
        Dim gc As IGraphicsContainer = h.Host.PageLayout, l As New List(Of IElement)
        gc.Reset()
        Dim e = gc.Next
        Do Until e Is Nothing
            l.Add(e)
            e = gc.Next
        Loop
        Return l
    End Function

    ''' <summary>The text elements' names and texts, in layout order.</summary>
    Friend Shared Function Texts(h As Harness) As String()
        ' Each entry reads Name=Text, for example "Text2=T-17", so one array checks both which
        ' element got a text and what it got.
        Return Elements(h).OfType(Of ITextElement).Select(Function(t) CType(t, IElementProperties).Name & "=" & t.Text).ToArray()
    End Function

    ''' <summary>Opens the PlotForm from the newest toolbar, types the three texts and presses OK.</summary>
    Friend Shared Sub Plot(template As Boolean, ParamArray s As String())
        ' OpenForm takes the last open TestForm, so a recreated toolbar is the one used; s must
        ' hold at least three strings.
        Harness.OpenForm(Of TestLayer.TestForm)().btnLayout.PerformClick()
        Dim pf = Harness.OpenForm(Of TestLayer.PlotForm)()
        pf.tbText1.Text = s(0) : pf.tbText2.Text = s(1) : pf.tbText3.Text = s(2)
        pf.cbLoadTemplate.Checked = template
        pf.btnOK.PerformClick()
    End Sub

    ''' <summary>
    ''' Without the template, the three texts go to Text1 to Text3, and current_scale reads "1:"
    ''' followed by the map scale rounded by CInt; the Parcel layer at index 0 gets a definition
    ''' query for one parcel and is renamed "Lot 002", both in its Name and in the list's text.
    ''' </summary>
    <Fact> Sub LayoutFillsTextsScaleAndFiltersParcel()
        Harness.Run(Sub(h)
                        Plot(False, "Park survey", "T-17", "0042")
                        Assert.Equal({"Text1=Park survey", "Text2=T-17", "Text3=0042", "current_scale=1:" & CInt(h.Host.Map.MapScale)}, Texts(h))
                        Dim parcel = CType(h.Host.LayerList.Items(0), FeatureLayer)
                        Assert.Equal("Lot 002", parcel.Name)
                        Assert.Equal("PARCEL_ID = '203-22-002'", parcel.DefinitionExpression)
                        Assert.Equal("Lot 002", h.Host.LayerList.GetItemText(h.Host.LayerList.Items(0)))
                    End Sub)
    End Sub

    ''' <summary>
    ''' With the template, the page becomes 17 by 11, the texts go to the template's named elements,
    ''' and the single map frame and scale bar both point at the host's own map; the Parcel layer
    ''' keeps its list text, unlike the run without the template.
    ''' </summary>
    <Fact> Sub TemplateBringsPageAndElementsBoundToTheMap()
        Harness.Run(Sub(h)
                        Plot(True, "Park survey", "T-17", "0042")
                        Dim w, ht As Double
                        h.Host.PageLayout.Page.QuerySize(w, ht)
                        Assert.Equal({17.0, 11.0}, {w, ht})
                        Assert.Equal({"task_name=Park survey", "task_number=T-17", "sequential_file_number=0042", "current_scale=1:" & CInt(h.Host.Map.MapScale)}, Texts(h))
                        Assert.Same(h.Host.Map, Elements(h).OfType(Of IMapFrame).Single().Map)
                        Dim bar = Elements(h).OfType(Of IMapSurroundFrame).Single()
                        Assert.Equal("Scale Bar", CType(bar, IElementProperties).Name)
                        Assert.Same(h.Host.Map, bar.MapSurround.Map)
                        Assert.Equal("Parcel", h.Host.LayerList.GetItemText(h.Host.LayerList.Items(0)))
                    End Sub)
    End Sub
End Class
