' Displays positions from a real-time feed as a red marker on a map display, with the latest fix,
' PDOP and satellite count shown in labels. The owner passes in the display, the map spatial
' reference and the feed's data source path before Start is pressed. Each PositionUpdated event
' runs FeedEvent, which reads the feed in GetGPSData, shows the values with UpdateItems and places
' the marker with DrawGPSPoint. The shared flag m_bEnabled gates that path: display redraws and an
' update in progress clear it, and events that arrive meanwhile are dropped. A separate button
' scans serial ports for a receiver that sends GPRMC text.
Imports System.IO.Ports
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports stdole

Public Class GPSForm

    ''' <summary>
    ''' Gate for FeedEvent: it is true only between a finished display redraw and the next redraw,
    ''' update or shutdown.
    ''' </summary>
    Private m_bEnabled As Boolean
    Private m_pFeedMan As IRealTimeFeedManager
    ''' <summary>
    ''' Declared WithEvents so that assigning the feed in InitGPSFeed connects PositionUpdated to
    ''' its handler, and setting it to Nothing disconnects it.
    ''' </summary>
    Private WithEvents m_pGPSFeed As RealTimeFeedSimulator
    Private m_sDataSource As String
    Private m_pWGS84 As IGeographicCoordinateSystem
    Private m_pMapPoint As IPoint
    Private m_pPrevPoint As IPoint
    Private m_pSD As IScreenDisplay
    Private m_pSR As ISpatialReference
    ''' <summary>
    ''' Holds the same object as m_pSD, cast to the class so its redraw events can drive m_bEnabled.
    ''' </summary>
    Private WithEvents m_pDisplayEvents As ScreenDisplay
    Private m_bPanToPoint As Boolean
    ''' <summary>
    ''' Used both as the marker size in points and as the basis of the area UndrawPoint clears, so
    ''' the two stay matched.
    ''' </summary>
    Private m_dPtSize As Double
    ''' <summary>
    ''' Built once, on the first visible draw, then reused for every marker.
    ''' </summary>
    Private m_pMapSymbol As ICharacterMarkerSymbol

    Public Sub New()
        InitializeComponent()
        m_bEnabled = False

        m_dPtSize = 22#
    End Sub

    ''' <summary>
    ''' One display object is stored twice: the interface is used for drawing and the class is used
    ''' for event wiring.
    ''' </summary>
    Public Sub SetDisplay(ByVal pDisplay As IDisplay)
        m_pSD = CType(pDisplay, IScreenDisplay)
        m_pDisplayEvents = CType(pDisplay, ScreenDisplay)
    End Sub

    Public Sub SetSpatialRef(ByVal pSR As ISpatialReference)
        m_pSR = pSR
    End Sub

    Public Sub SetDataSource(ByVal sPath As String)
        m_sDataSource = sPath
    End Sub

    ''' <summary>
    ''' Stops the feed, erases both markers and resets the labels. The form can be started again
    ''' afterwards, because Start rebuilds the feed from scratch.
    ''' </summary>
    Public Sub ShutDown()
        Dim pGPS As IRealTimeFeed

        pGPS = m_pGPSFeed
        If Not pGPS Is Nothing Then
            Try
                ' A failure to stop is ignored so that the rest of the reset still runs.
                pGPS.Stop()
            Catch ex As Exception

            End Try
            pGPS = Nothing
            m_pGPSFeed = Nothing
            m_pFeedMan = Nothing
        End If

        m_bEnabled = False
        btnStart.Enabled = True
        btnStop.Enabled = False

        ' The previous marker is erased first, then the current one, and both references are
        ' cleared so a later update starts with no old marker.
        If Not m_pPrevPoint Is Nothing Then
            UndrawPoint(m_pPrevPoint)
            m_pPrevPoint = Nothing
        End If

        If Not m_pMapPoint Is Nothing Then
            UndrawPoint(m_pMapPoint)
            m_pMapPoint = Nothing
        End If

        lblLon.Text = "0"
        lblLat.Text = "0"
        lblStatus.Text = "N/A"
        lblPDOP.Text = "N/A"
        lblSatCount.Text = "N/A"

        GC.Collect()
    End Sub

    Private Sub GPSForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim sPort As String

        cbComPort.Items.Clear()
        ' Fills the list with the serial ports present when the form loads and selects the first,
        ' if there is one.
        For Each sPort In My.Computer.Ports.SerialPortNames
            cbComPort.Items.Add(sPort)
        Next
        If cbComPort.Items.Count > 0 Then
            cbComPort.SelectedIndex = 0
        End If
    End Sub

    Private Sub GPSForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ShutDown()
    End Sub

    Private Sub chkPan_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPan.CheckedChanged
        m_bPanToPoint = chkPan.Checked
    End Sub

    ''' <summary>
    ''' Tests each port in turn and stops at the first that answers. Both buttons are disabled
    ''' during the scan and re-enabled on either outcome.
    ''' </summary>
    Private Sub btnDetect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDetect.Click
        Dim sPort As String
        Dim bFound As Boolean

        btnDetect.Enabled = False
        btnStart.Enabled = False
        For Each sPort In My.Computer.Ports.SerialPortNames
            bFound = TestComPort(sPort)
            If (bFound = True) Then
                MsgBox("GPS found on " & sPort & ".", MsgBoxStyle.Information)
                cbComPort.Text = sPort
                btnDetect.Enabled = True
                btnStart.Enabled = True
                Exit Sub
            End If
        Next

        MsgBox("GPS port not found.", MsgBoxStyle.Exclamation)
        btnDetect.Enabled = True
        btnStart.Enabled = True

    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        ' The flag is cleared before starting so no event is handled until the feed has started.
        m_bEnabled = False

        Try
            InitGPSFeed()
        Catch ex As Exception
            MsgBox("Error initializing GPS feed.", MsgBoxStyle.Exclamation)
            m_pGPSFeed = Nothing
            m_pFeedMan = Nothing
            GC.Collect()
            Exit Sub
        End Try

        btnStart.Enabled = False
        btnStop.Enabled = True
        btnDetect.Enabled = False
        m_bEnabled = True
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        ShutDown()
    End Sub

    ''' <summary>
    ''' The event arguments are not used; FeedEvent reads the feed's current state itself.
    ''' </summary>
    Private Sub m_pGPSFeed_PositionUpdated(ByRef position As _
       ESRI.ArcGIS.Carto.esriGpsPositionInfo, ByVal estimate As Boolean) _
       Handles m_pGPSFeed.PositionUpdated

        FeedEvent()

    End Sub

    ''' <summary>
    ''' Invalidation, scrolling and the start of a redraw all close the gate, so no marker is drawn
    ''' while the screen is being repainted.
    ''' </summary>
    Private Sub m_pDisplayEvents_DisplayInvalidated(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal rect As ESRI.ArcGIS.Geometry.IEnvelope, ByVal [erase] As Boolean, ByVal cacheID As Short) Handles m_pDisplayEvents.DisplayInvalidated
        m_bEnabled = False
    End Sub

    Private Sub m_pDisplayEvents_DisplayScrolled(ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal deltaX As Integer, ByVal deltaY As Integer) Handles m_pDisplayEvents.DisplayScrolled
        m_bEnabled = False
    End Sub

    Private Sub m_pDisplayEvents_DisplayStarted(ByVal Display As ESRI.ArcGIS.Display.IDisplay) Handles m_pDisplayEvents.DisplayStarted
        m_bEnabled = False
    End Sub

    ''' <summary>
    ''' Reopens the gate once a redraw is complete.
    ''' </summary>
    Private Sub m_pDisplayEvents_DisplayFinished(ByVal Display As ESRI.ArcGIS.Display.IDisplay) Handles m_pDisplayEvents.DisplayFinished
        m_bEnabled = True
    End Sub

    Private Sub InitGPSFeed()
        Dim pFeedSimulator As IRealTimeFeedSimulator
        Dim pFeed As IRealTimeFeed

        ' A new manager is created on each Start, and its feed is set to its own simulator.
        m_pFeedMan = New RealTimeFeedManager
        pFeedSimulator = m_pFeedMan.RealTimeFeedSimulator
        m_pFeedMan.RealTimeFeed = pFeedSimulator

        ' Positions come from the simulator playing back the features of this layer, not from a
        ' serial port.
        pFeedSimulator.FeatureLayer = GetFeatureLayer()
        pFeedSimulator.FixedTime = True
        pFeedSimulator.TimeIncrement = 2

        pFeed = pFeedSimulator
        ' Assigning before Start ensures the first PositionUpdated event already reaches the
        ' handler.
        m_pGPSFeed = pFeed

        pFeed.Start()
    End Sub

    Private Sub FeedEvent()
        Dim bSuccess As Boolean
        Dim pGPSValues As IPropertySet
        Dim dLon As Double
        Dim dLat As Double

        ' Clearing the flag at once means that a nested event, such as one raised during DoEvents
        ' in DrawGPSPoint, returns immediately.
        If m_bEnabled = False Then Exit Sub
        m_bEnabled = False
        pGPSValues = GetGPSData()

        'Update interface items...
        UpdateItems(pGPSValues)

        ' When the feed could not be read, the labels still update (with the old values plus the
        ' error status) but nothing is drawn.
        bSuccess = CBool(pGPSValues.GetProperty("Success"))
        If bSuccess = False Then
            m_bEnabled = True
            Exit Sub
        End If

        dLat = CDbl(pGPSValues.GetProperty("Lat"))
        dLon = CDbl(pGPSValues.GetProperty("Lon"))
        DrawGPSPoint(dLon, dLat)

        m_bEnabled = True

    End Sub

    Private Function GetGPSData() As IPropertySet
        Dim pPropSet As IPropertySet
        Dim pDopInfo As esriGpsDOPInfo
        Dim pPositionInfo As esriGpsPositionInfo
        Dim pRealTimeFeed As IRealTimeFeed
        Dim dLon As Double
        Dim dLat As Double
        Dim bValid As Boolean
        Dim sStatus As String
        Dim sPDOP As String
        Dim sSatCount As String
        Dim lCount As Integer

        ' The set is first filled with the values currently shown, with Success false, so a failed
        ' read returns the last good values. After ShutDown these are "0" and "N/A".
        pPropSet = New PropertySet
        dLon = CDbl(lblLon.Text)
        dLat = CDbl(lblLat.Text)
        sStatus = lblStatus.Text
        sPDOP = lblPDOP.Text
        sSatCount = lblSatCount.Text

        pPropSet.SetProperty("Success", False)
        pPropSet.SetProperty("Lon", dLon)
        pPropSet.SetProperty("Lat", dLat)
        pPropSet.SetProperty("Status", sStatus)
        pPropSet.SetProperty("PDOP", sPDOP)
        pPropSet.SetProperty("SatCount", sSatCount)

        ' All three reads sit in one Try block, so any failure leaves the whole result at its
        ' earlier values.
        Try
            pRealTimeFeed = m_pGPSFeed
            pDopInfo = pRealTimeFeed.CurrentDopInfo

            lCount = pRealTimeFeed.CurrentSatelliteCount
            pPositionInfo = pRealTimeFeed.CurrentPosition
        Catch ex As Exception
            sStatus = "Could not read data."
            pPropSet.SetProperty("Status", sStatus)
            Return pPropSet
        End Try

        dLon = pPositionInfo.longitude
        dLat = pPositionInfo.latitude
        ' Status 0 is a valid fix, 1 a navigation receiver warning.
        bValid = (pPositionInfo.status = 0)
        sPDOP = String.Format("{0:F1}", pDopInfo.PDOP)
        sSatCount = CStr(lCount)

        ' For example, 9 h 5 min 3 s with status 0 gives "09:05:03; Valid", and a PDOP of 1.84
        ' gives "1.8".
        sStatus = String.Format("{0:D2}:{1:D2}:{2:D2}", CInt(pPositionInfo.hours), CInt(pPositionInfo.minutes), CInt(pPositionInfo.seconds))
        If bValid = True Then
            sStatus = sStatus & "; Valid"
        Else
            sStatus = sStatus & "; Warning"
        End If

        pPropSet.SetProperty("Success", True)
        pPropSet.SetProperty("Lon", dLon)
        pPropSet.SetProperty("Lat", dLat)
        pPropSet.SetProperty("Status", sStatus)
        pPropSet.SetProperty("PDOP", sPDOP)
        pPropSet.SetProperty("SatCount", sSatCount)

        Return pPropSet
    End Function

    Private Sub DrawGPSPoint(ByVal dLon As Double, ByVal dLat As Double)
        Dim pPoint As IPoint
        Dim pEnv As IEnvelope
        Dim pDT As IDisplayTransformation
        Dim pRelOp As IRelationalOperator
        Dim pspRef As ISpatialReferenceFactory
        Dim pFont As IFontDisp
        Dim pRgbColor As IRgbColor

        ' The WGS 1984 system is created once and reused, because feed coordinates are longitude
        ' and latitude in it.
        If m_pWGS84 Is Nothing Then
            pspRef = New SpatialReferenceEnvironment
            m_pWGS84 = pspRef.CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_WGS1984)
        End If
        ' Without a map spatial reference the point cannot be projected, so the update is skipped
        ' and the markers are left unchanged.
        If m_pSR Is Nothing Then Exit Sub

        'Project acquired point.
        pPoint = New Point
        pPoint.PutCoords(dLon, dLat)
        pPoint.SpatialReference = m_pWGS84
        pPoint.Project(m_pSR)

        ' The marker currently on screen becomes the one to erase before the new one is drawn.
        If Not m_pMapPoint Is Nothing Then
            m_pPrevPoint = m_pMapPoint
        End If
        m_pMapPoint = pPoint

        ' The projected point is kept even when there is no display.
        If m_pSD Is Nothing Then Exit Sub
        pDT = m_pSD.DisplayTransformation
        pEnv = pDT.VisibleBounds

        'Redraw point only if visible...
        pRelOp = pEnv
        ' A point outside the view is never drawn directly. Either the view recenters on it, or
        ' the old marker is erased so no stale position stays on screen.
        If pRelOp.Contains(m_pMapPoint) = False Then
            If m_bPanToPoint = True Then
                ' A full redraw wipes the old marker anyway, and it also closes and later reopens
                ' the gate through the display events.
                m_pPrevPoint = Nothing
                pEnv.CenterAt(m_pMapPoint)
                pDT.VisibleBounds = pEnv
                m_pSD.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
            ElseIf Not m_pPrevPoint Is Nothing Then
                ' Without panning the earlier dot is erased, as it no longer shows the position.
                UndrawPoint(m_pPrevPoint)
                m_pPrevPoint = Nothing
            End If
            Exit Sub
        End If

        ' The marker character is drawn from a font at m_dPtSize points in pure red.
        If m_pMapSymbol Is Nothing Then
            'Set marker symbol.
            pFont = New StdFont
            pFont.Name = "ESRI Default Marker"
            pFont.Size = CType(m_dPtSize, Decimal)

            pRgbColor = New RgbColor
            pRgbColor.Red = 255
            pRgbColor.Green = 0
            pRgbColor.Blue = 0

            m_pMapSymbol = New CharacterMarkerSymbol
            m_pMapSymbol.Angle = 0
            m_pMapSymbol.CharacterIndex = 46
            m_pMapSymbol.Color = pRgbColor
            m_pMapSymbol.Font = pFont
            m_pMapSymbol.Size = m_dPtSize
            m_pMapSymbol.XOffset = 0
            m_pMapSymbol.YOffset = 0
        End If

        ' The old marker is erased only when the new one will be drawn, so a marker stays on
        ' screen until its replacement is placed.
        If Not m_pPrevPoint Is Nothing Then
            UndrawPoint(m_pPrevPoint)
            m_pPrevPoint = Nothing

            GC.Collect()

            ' Lets pending window messages run, including the repaint of the cleared area, before
            ' the new marker is drawn.
            System.Windows.Forms.Application.DoEvents()
        End If

        DrawPoint(m_pMapPoint)

    End Sub

    Private Sub UpdateItems(ByVal pPropSet As IPropertySet)
        Dim dLon As Double
        Dim dLat As Double
        Dim sStatus As String
        Dim sPDOP As String
        Dim sSatCount As String
        Dim sLon As String
        Dim sLat As String

        ' Coordinates are shown with six decimals. GetGPSData later parses these labels back as
        ' the fallback values.
        dLon = CDbl(pPropSet.GetProperty("Lon"))
        dLat = CDbl(pPropSet.GetProperty("Lat"))
        sLon = String.Format("{0:F6}", dLon)
        sLat = String.Format("{0:F6}", dLat)
        sStatus = CStr(pPropSet.GetProperty("Status"))
        sPDOP = CStr(pPropSet.GetProperty("PDOP"))
        sSatCount = CStr(pPropSet.GetProperty("SatCount"))

        ' Refresh repaints each label at once rather than waiting for the next paint message.
        lblLon.Text = sLon
        lblLon.Refresh()
        lblLat.Text = sLat
        lblLat.Refresh()
        lblStatus.Text = sStatus
        lblStatus.Refresh()
        lblPDOP.Text = sPDOP
        lblPDOP.Refresh()
        lblSatCount.Text = sSatCount
        lblSatCount.Refresh()
    End Sub

    Private Sub UndrawPoint(ByVal pPoint As IPoint)
        Dim lDispX As Double
        Dim lRef, lScaleRatio As Double
        Dim lChange As Double
        Dim pDispTrans As IDisplayTransformation
        Dim lX As Double
        Dim lY As Double
        Dim pEnv As IEnvelope
        Dim pGeom As IGeometry

        ' Null and empty points are ignored, so callers need not check them.
        If pPoint Is Nothing Then Exit Sub
        pGeom = pPoint

        If pGeom.IsEmpty = True Then Exit Sub

        pDispTrans = m_pSD.DisplayTransformation

        ' The erase square is the marker size in points, scaled when a reference scale is set,
        ' plus a 4-point margin. For example, 22 points with no reference scale gives 26 points;
        ' with a reference scale of 10000 at a scale of 20000 it gives 22 × 0.5 + 4 = 15 points.
        lChange = m_dPtSize
        lRef = pDispTrans.ReferenceScale
        If lRef <> 0 Then
            lScaleRatio = pDispTrans.ScaleRatio
            lChange = lChange * lRef / lScaleRatio
        End If
        lChange = lChange + 4
        ' Converts that size from points to map units.
        lDispX = pDispTrans.FromPoints(lChange)

        lX = pPoint.X
        lY = pPoint.Y

        pEnv = New Envelope
        ' A square of that width centered on the point, in map units.
        pEnv.PutCoords(lX - (lDispX / 2), lY - (lDispX / 2), lX + (lDispX / 2), lY + (lDispX / 2))

        ' Only this square is invalidated, so the rest of the display is not repainted.
        m_pSD.Invalidate(pEnv, False, esriScreenCache.esriNoScreenCache)

    End Sub

    Private Sub DrawPoint(ByVal pPoint As IPoint)
        ' Draws straight to the screen with no cache. m_pMapSymbol must already exist, which
        ' DrawGPSPoint ensures.
        m_pSD.StartDrawing(0, esriScreenCache.esriNoScreenCache)
        m_pSD.SetSymbol(m_pMapSymbol)
        m_pSD.DrawPoint(pPoint)
        m_pSD.FinishDrawing()

    End Sub

    Private Function TestComPort(ByVal sPortName As String) As Boolean
        Dim sGPRMC As String
        Dim bError As Boolean

        ' 4800 baud, 8 data bits, no parity and one stop bit, with a one-second read timeout.
        SerialPort1.PortName = sPortName
        SerialPort1.BaudRate = 4800
        SerialPort1.DataBits = 8
        SerialPort1.Parity = Ports.Parity.None
        SerialPort1.StopBits = Ports.StopBits.One
        SerialPort1.ReadTimeout = 1000

        bError = False
        Try
            SerialPort1.Open()
        Catch ex As Exception
            bError = True
        End Try
        ' A port that fails to open, or stays closed, counts as no receiver.
        If bError = True Or SerialPort1.IsOpen = False Then
            SerialPort1.Close()
            Return False
        End If

        Try
            SerialPort1.DiscardInBuffer()
            ' Succeeds only if the text GPRMC arrives within the timeout. Otherwise ReadTo throws
            ' and the port is reported as not found.
            sGPRMC = SerialPort1.ReadTo("GPRMC")
        Catch ex As Exception
            bError = True
        End Try
        SerialPort1.Close()
        Return Not bError

    End Function

    Private Function GetFeatureLayer() As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pFeatureLayer As IFeatureLayer
        Dim pWS As IFeatureWorkspace
        Dim pFC As IFeatureClass
        Dim pWSF As IWorkspaceFactory
        Dim pWorkspace As IWorkspace

        ' The layer is created in memory and wraps the feature class opened below.
        pFeatureLayer = New FeatureLayer
        pFeatureLayer.Name = "GPS Data"

        pWSF = New FileGDBWorkspaceFactory
        pWorkspace = pWSF.OpenFromFile(m_sDataSource, 0)
        pWS = CType(pWorkspace, IFeatureWorkspace)
        ' Opening the path in m_sDataSource or this feature class can throw; btnStart_Click
        ' catches that and reports that the feed could not be started.
        pFC = pWS.OpenFeatureClass("gps_sim")
        pFeatureLayer.FeatureClass = pFC

        Return pFeatureLayer
    End Function

End Class
