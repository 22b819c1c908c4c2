Imports ESRI.ArcGIS.Geometry

' Locate street intersection through the StreetForm that the toolbar opens.
Public Class StreetTests
    ''' <summary>
    ''' Rounding to six decimals lets the result equal literal coordinates despite floating-point
    ''' noise, for example XMin -86.75 and XMax -86.73 give -86.74.
    ''' </summary>
    Private Shared Function Centre(h As Harness) As Double()
        Dim e As IEnvelope = h.Host.ScreenDisplay.DisplayTransformation.VisibleBounds
        Return {Math.Round((e.XMin + e.XMax) / 2, 6), Math.Round((e.YMin + e.YMax) / 2, 6)}
    End Function

    ''' <summary>
    ''' Opens the StreetForm through the toolbar's button, then returns the newest open StreetForm.
    ''' </summary>
    Private Shared Function Street() As TestLayer.StreetForm
        Harness.OpenForm(Of TestLayer.TestForm)().btnLocateIntersection.PerformClick()
        Return Harness.OpenForm(Of TestLayer.StreetForm)()
    End Function

    ''' <summary>
    ''' Submit finds the first crossing of MAIN ST and RIVER RD, and each Next moves to the
    ''' following one; a crossing already in view leaves the centre unchanged, and a Next past the
    ''' last crossing shows "No more features." and disables Next.
    ''' </summary>
    <Fact> Sub SubmitAndNextFindEachCrossing_PanWhenOutside()
        Harness.Run(Sub(h)
                        Dim sf = Street()
                        Dim first = Centre(h)
                        sf.tbName1.Text = "MAIN" : sf.cbType1.SelectedItem = "ST"
                        sf.tbName2.Text = "RIVER" : sf.cbType2.SelectedItem = "RD"
                        sf.btnSubmit.PerformClick() ' (-86.775, 36.1575) lies in the view: no pan
                        sf.btnNext.PerformClick() ' the same crossing on the next segment of MAIN
                        Assert.Equal(first, Centre(h))
                        Assert.Empty(h.Messages)
                        sf.btnNext.PerformClick() ' (-86.740, 36.1575) lies outside: the view centres on it
                        Assert.Equal({-86.74, 36.1575}, Centre(h))
                        sf.btnNext.PerformClick()
                        Assert.Equal({"No more features."}, h.Messages)
                        Assert.False(sf.btnNext.Enabled)
                    End Sub)
    End Sub

    <Fact> Sub MandatoryNoMatchWildcardAndQuotedName()
        Harness.Run(Sub(h)
                        Dim sf = Street()
                        ' The view is moved away first, so a crossing found is panned to and the centre tells where.
                        Dim submit = Function(n1 As String, n2 As String)
                                         ' Each call first sets the view to (0,0)-(0.02,0.02), far
                                         ' from the data, so any crossing found moves the centre
                                         ' onto it.
                                         Dim e As IEnvelope = New Envelope
                                         e.PutCoords(0, 0, 0.02, 0.02)
                                         h.Host.ScreenDisplay.DisplayTransformation.VisibleBounds = e
                                         sf.tbName1.Text = n1 : sf.tbName2.Text = n2
                                         sf.btnSubmit.PerformClick()
                                         Return Centre(h)
                                     End Function
                        ' An empty first name gives "Mandatory field not populated.", and MAIN
                        ' with PINE gives "Match not found."
                        submit("", "MAIN")
                        submit("MAIN", "PINE")
                        Assert.Equal({"Mandatory field not populated.", "Match not found."}, h.Messages)
                        ' The wildcard finds a crossing with PINE at (-86.77, 36.152), where the
                        ' literal MAIN found none.
                        Assert.Equal({-86.77, 36.152}, submit("MA*", "PINE"))
                        ' A name holding an apostrophe still finds its crossing; the message count
                        ' staying at 2 shows that neither of the last two submits raised a
                        ' message.
                        Assert.Equal({-86.78, 36.1575}, submit("O'NEIL", "MAIN"))
                        Assert.Equal(2, h.Messages.Count)
                    End Sub)
    End Sub
End Class
