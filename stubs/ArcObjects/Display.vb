' Stand-in for the GIS host's object model (namespace Display): only what TestLayer and the
' host stand-in call.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Enum esriScreenCache As Short
        esriAllScreenCaches = -2
        esriNoScreenCache = -1
    End Enum

    Public Enum esriSimpleLineStyle
        esriSLSSolid = 0
    End Enum

    Public Enum esriSimpleMarkerStyle
        esriSMSCircle = 0
    End Enum

    Public Interface IColor
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
    End Interface

    Public Interface ISymbol
    End Interface

    Public Interface ISimpleLineSymbol
        Property Color As IColor
        Property Style As esriSimpleLineStyle
        Property Width As Double
    End Interface

    Public Interface ISimpleMarkerSymbol
        Property Color As IColor
        Property Style As esriSimpleMarkerStyle
        Property Size As Double
    End Interface

    Public Interface ICharacterMarkerSymbol
        Property Angle As Double
        Property CharacterIndex As Integer
        Property Color As IColor
        Property Font As stdole.IFontDisp
        Property Size As Double
        Property XOffset As Double
        Property YOffset As Double
    End Interface

    Public Interface IDisplayTransformation
        Property VisibleBounds As IEnvelope
        ReadOnly Property FittedBounds As IEnvelope
        Property ReferenceScale As Double
        ReadOnly Property ScaleRatio As Double
        Function FromPoints(pointSize As Double) As Double
    End Interface

    Public Interface IDisplay
        ReadOnly Property DisplayTransformation As IDisplayTransformation
        ReadOnly Property hDC As Integer
        Sub StartDrawing(hDC As Integer, cacheID As Short)
        Sub SetSymbol(sym As ISymbol)
        Sub DrawPoint(geometry As IGeometry)
        Sub DrawPolyline(geometry As IGeometry)
        Sub FinishDrawing()
    End Interface

    Public Interface IScreenDisplay
        Inherits IDisplay
        Sub Invalidate(rect As IEnvelope, [erase] As Boolean, cacheID As Short)
    End Interface

    Public Interface IRubberBand
        Function TrackNew(ScreenDisplay As IScreenDisplay, symbol As ISymbol) As IGeometry
    End Interface

    Public Class RgbColor
        Implements IRgbColor
        Public Property Red As Integer Implements IRgbColor.Red
        Public Property Green As Integer Implements IRgbColor.Green
        Public Property Blue As Integer Implements IRgbColor.Blue
    End Class

    Public Class SimpleLineSymbol
        Implements ISimpleLineSymbol, ISymbol
        Public Property Color As IColor Implements ISimpleLineSymbol.Color
        Public Property Style As esriSimpleLineStyle Implements ISimpleLineSymbol.Style
        Public Property Width As Double = 1 Implements ISimpleLineSymbol.Width
    End Class

    Public Class SimpleMarkerSymbol
        Implements ISimpleMarkerSymbol, ISymbol
        Public Property Color As IColor Implements ISimpleMarkerSymbol.Color
        Public Property Style As esriSimpleMarkerStyle Implements ISimpleMarkerSymbol.Style
        Public Property Size As Double = 8 Implements ISimpleMarkerSymbol.Size
    End Class

    ''' <summary>Drawn as a filled circle of its size and colour, whatever the character.</summary>
    Public Class CharacterMarkerSymbol
        Implements ICharacterMarkerSymbol, ISymbol
        Public Property Angle As Double Implements ICharacterMarkerSymbol.Angle
        Public Property CharacterIndex As Integer Implements ICharacterMarkerSymbol.CharacterIndex
        Public Property Color As IColor Implements ICharacterMarkerSymbol.Color
        Public Property Font As stdole.IFontDisp Implements ICharacterMarkerSymbol.Font
        Public Property Size As Double = 8 Implements ICharacterMarkerSymbol.Size
        Public Property XOffset As Double Implements ICharacterMarkerSymbol.XOffset
        Public Property YOffset As Double Implements ICharacterMarkerSymbol.YOffset
    End Class

    ''' <summary>Maps map units to the control's pixels: the visible bounds are fitted into the control, centred.</summary>
    Public Class DisplayTransformation
        Implements IDisplayTransformation
        Private Const Dpi As Double = 96
        Private Const MetresPerDegree As Double = 111319.49
        Private ReadOnly m_ctl As Control
        Private m_pBounds As IEnvelope = New Envelope

        Friend Sub New(ctl As Control)
            m_ctl = ctl
            m_pBounds.PutCoords(0, 0, 1, 1)
        End Sub

        Public Property VisibleBounds As IEnvelope Implements IDisplayTransformation.VisibleBounds
            Get
                Return m_pBounds.Envelope
            End Get
            Set(value As IEnvelope)
                m_pBounds = value.Envelope
            End Set
        End Property

        Public ReadOnly Property FittedBounds As IEnvelope Implements IDisplayTransformation.FittedBounds
            Get
                Dim e As IEnvelope = New Envelope, upp As Double = UnitsPerPixel
                Dim cx As Double = (m_pBounds.XMin + m_pBounds.XMax) / 2, cy As Double = (m_pBounds.YMin + m_pBounds.YMax) / 2
                e.PutCoords(cx - upp * Width / 2, cy - upp * Height / 2, cx + upp * Width / 2, cy + upp * Height / 2)
                Return e
            End Get
        End Property

        ''' <summary>
        ''' This value is only stored: FromPoints and the drawing code never read it. In ArcObjects
        ''' a nonzero reference scale makes symbol sizes grow and shrink with the map scale.
        ''' </summary>
        Public Property ReferenceScale As Double Implements IDisplayTransformation.ReferenceScale

        Public ReadOnly Property ScaleRatio As Double Implements IDisplayTransformation.ScaleRatio
            Get
                ' The stub assumes 96 pixels per inch and a fixed 111319.49 metres per map unit at
                ' every latitude, as if the map were always in degrees; the library's
                ' transformation uses the device's resolution and the map's real units. Example:
                ' 0.001 degree per pixel gives 0.001 × 111319.49 × 96 / 0.0254 ≈ 420,700.
                Return UnitsPerPixel * MetresPerDegree * Dpi / 0.0254
            End Get
        End Property

        Public Function FromPoints(pointSize As Double) As Double Implements IDisplayTransformation.FromPoints
            Return pointSize * Dpi / 72 * UnitsPerPixel
        End Function

        Private ReadOnly Property Width As Integer
            Get
                Return Math.Max(1, m_ctl.ClientSize.Width)
            End Get
        End Property

        Private ReadOnly Property Height As Integer
            Get
                Return Math.Max(1, m_ctl.ClientSize.Height)
            End Get
        End Property

        Friend ReadOnly Property UnitsPerPixel As Double
            Get
                Return Math.Max((m_pBounds.XMax - m_pBounds.XMin) / Width, (m_pBounds.YMax - m_pBounds.YMin) / Height)
            End Get
        End Property

        Friend Function ToPixel(p As IPoint) As Drawing.PointF
            Dim f = FittedBounds
            Return New Drawing.PointF(CSng((p.X - f.XMin) / UnitsPerPixel), CSng((f.YMax - p.Y) / UnitsPerPixel))
        End Function

        Friend Function ToMap(px As Drawing.Point) As IPoint
            Dim f = FittedBounds
            Return New Point(f.XMin + px.X * UnitsPerPixel, f.YMax - px.Y * UnitsPerPixel)
        End Function
    End Class

    ''' <summary>
    ''' The map window's display: each repaint of its control raises DisplayStarted, has the host draw
    ''' its layers, then raises DisplayFinished; drawing outside a repaint goes straight to the window.
    ''' </summary>
    Public Class ScreenDisplay
        Implements IScreenDisplay
        Public Event DisplayInvalidated(Display As IDisplay, rect As IEnvelope, [erase] As Boolean, cacheID As Short)
        Public Event DisplayScrolled(Display As IDisplay, deltaX As Integer, deltaY As Integer)
        Public Event DisplayStarted(Display As IDisplay)
        Public Event DisplayFinished(Display As IDisplay)
        Friend ReadOnly Control As Control
        Private ReadOnly m_trans As DisplayTransformation
        Private ReadOnly m_drawLayers As Action(Of IDisplay)
        Private m_gPaint As Drawing.Graphics
        Private m_gDirect As Drawing.Graphics
        Private m_pSymbol As ISymbol
        Friend Tracking As Boolean

        Public Sub New(ctl As Control, drawLayers As Action(Of IDisplay))
            Control = ctl
            m_drawLayers = drawLayers
            m_trans = New DisplayTransformation(ctl)
            AddHandler ctl.Paint, AddressOf OnPaint
            AddHandler ctl.MouseDown, AddressOf OnMouseDown
        End Sub

        ''' <summary>
        ''' Windows sends a click on the map to the window that holds the mouse capture (the toolbar,
        ''' when it digitises); under Mono a toolbar button's own release drops that capture, so the
        ''' map passes the click on to the form that still holds it.
        ''' </summary>
        Private Sub OnMouseDown(sender As Object, e As MouseEventArgs)
            If Tracking Then Return
            Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Capture AndAlso x IsNot Control.FindForm())
            If f Is Nothing Then Return
            Dim p = f.PointToClient(Control.PointToScreen(e.Location))
            GetType(Control).GetMethod("OnMouseDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {New MouseEventArgs(e.Button, e.Clicks, p.X, p.Y, e.Delta)})
        End Sub

        Private Sub OnPaint(sender As Object, e As PaintEventArgs)
            m_gPaint = e.Graphics
            m_gPaint.Clear(Drawing.Color.White)
            m_gPaint.SmoothingMode = Drawing.Drawing2D.SmoothingMode.AntiAlias
            RaiseEvent DisplayStarted(Me)
            m_drawLayers(Me)
            RaiseEvent DisplayFinished(Me)
            m_gPaint = Nothing
        End Sub

        Public ReadOnly Property DisplayTransformation As IDisplayTransformation Implements IDisplay.DisplayTransformation
            Get
                Return m_trans
            End Get
        End Property

        ''' <summary>There is no device context here: drawing goes to the control, so this is 0.</summary>
        Public ReadOnly Property hDC As Integer Implements IDisplay.hDC
            Get
                Return 0
            End Get
        End Property

        ''' <summary>
        ''' hDC and cacheID are ignored because there are no screen caches here. Drawing goes to the
        ''' paint in progress or straight to the window, whereas the library draws into the cache it
        ''' is given.
        ''' </summary>
        Public Sub StartDrawing(hDC As Integer, cacheID As Short) Implements IDisplay.StartDrawing
            If m_gPaint Is Nothing Then m_gDirect = Control.CreateGraphics()
        End Sub

        Public Sub FinishDrawing() Implements IDisplay.FinishDrawing
            If m_gDirect IsNot Nothing Then m_gDirect.Dispose()
            m_gDirect = Nothing
        End Sub

        Public Sub SetSymbol(sym As ISymbol) Implements IDisplay.SetSymbol
            m_pSymbol = sym
        End Sub

        Private ReadOnly Property Graphics As Drawing.Graphics
            Get
                Return If(m_gPaint, m_gDirect)
            End Get
        End Property

        ''' <summary>The symbol's colour and its size (a line's width) in pixels.</summary>
        Private Sub SymbolLook(ByRef colour As Drawing.Color, ByRef pixels As Single)
            Dim c As IRgbColor = Nothing, size As Double = 1
            If TypeOf m_pSymbol Is ISimpleLineSymbol Then
                c = CType(m_pSymbol, ISimpleLineSymbol).Color
                size = CType(m_pSymbol, ISimpleLineSymbol).Width
            ElseIf m_pSymbol IsNot Nothing Then
                Dim o As Object = m_pSymbol
                c = o.Color
                size = o.Size
            End If
            colour = If(c Is Nothing, Drawing.Color.Black, Drawing.Color.FromArgb(c.Red, c.Green, c.Blue))
            pixels = CSng(Math.Max(1, size * 96 / 72))
        End Sub

        ''' <summary>
        ''' The marker's Style is ignored, so every point is a filled circle of the symbol's size;
        ''' the library draws the style that is set.
        ''' </summary>
        Public Sub DrawPoint(geometry As IGeometry) Implements IDisplay.DrawPoint
            Dim colour As Drawing.Color, size As Single
            SymbolLook(colour, size)
            Dim p = m_trans.ToPixel(CType(geometry, IPoint))
            Using b As New Drawing.SolidBrush(colour)
                Graphics.FillEllipse(b, p.X - size / 2, p.Y - size / 2, size, size)
            End Using
        End Sub

        Public Sub DrawPolyline(geometry As IGeometry) Implements IDisplay.DrawPolyline
            Dim colour As Drawing.Color, size As Single
            SymbolLook(colour, size)
            Dim pts = CType(geometry, GeometryBase).Vertices().Select(Function(p) m_trans.ToPixel(p)).ToArray()
            If pts.Length < 2 Then Return
            Using pen As New Drawing.Pen(colour, size)
                Graphics.DrawLines(pen, pts)
            End Using
        End Sub

        ''' <summary>Raises DisplayInvalidated, then repaints the area (all of it for Nothing) at once.</summary>
        Public Sub Invalidate(rect As IEnvelope, [erase] As Boolean, cacheID As Short) Implements IScreenDisplay.Invalidate
            ' The erase flag and cacheID are ignored, and Update repaints the area before this
            ' returns. The library's Invalidate only marks the area, leaving the redraw to the
            ' window's next paint or to UpdateWindow.
            RaiseEvent DisplayInvalidated(Me, rect, [erase], cacheID)
            If rect Is Nothing Then
                Control.Invalidate()
            Else
                Dim a = m_trans.ToPixel(New Point(rect.XMin, rect.YMax)), b = m_trans.ToPixel(New Point(rect.XMax, rect.YMin))
                Control.Invalidate(Drawing.Rectangle.FromLTRB(CInt(Math.Floor(a.X)) - 1, CInt(Math.Floor(a.Y)) - 1, CInt(Math.Ceiling(b.X)) + 1, CInt(Math.Ceiling(b.Y)) + 1))
            End If
            Control.Update()
        End Sub

        Friend Function MapPointAt(screen As Drawing.Point) As IPoint
            Return m_trans.ToMap(Control.PointToClient(screen))
        End Function
    End Class

    ''' <summary>Gives the map point under the mouse.</summary>
    Public Class RubberPointClass
        Implements IRubberBand
        Public Function TrackNew(ScreenDisplay As IScreenDisplay, symbol As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Return CType(ScreenDisplay, ScreenDisplay).MapPointAt(Cursor.Position)
        End Function
    End Class

    ''' <summary>
    ''' A line from the map point under the mouse through each point clicked on the map, ended by a
    ''' double-click; Esc gives Nothing.
    ''' </summary>
    Public Class RubberLineClass
        Implements IRubberBand
        ''' <summary>
        ''' The symbol is used only for the segment drawn after each click. No rubber line follows
        ''' the mouse between clicks, as one does while the library tracks a line.
        ''' </summary>
        Public Function TrackNew(ScreenDisplay As IScreenDisplay, symbol As ISymbol) As IGeometry Implements IRubberBand.TrackNew
            Dim sd = CType(ScreenDisplay, ScreenDisplay), ctl = sd.Control
            Dim line As New Polyline, bDone As Boolean = False, bCancel As Boolean = False
            line.AddPoint(sd.MapPointAt(Cursor.Position))
            Dim down As MouseEventHandler = Sub(s, e)
                                                If e.Clicks > 1 Then
                                                    bDone = True
                                                ElseIf e.Button = MouseButtons.Left Then
                                                    Dim last = line.Pts(line.Pts.Count - 1)
                                                    line.AddPoint(sd.MapPointAt(ctl.PointToScreen(e.Location)))
                                                    sd.StartDrawing(0, esriScreenCache.esriNoScreenCache)
                                                    sd.SetSymbol(symbol)
                                                    Dim seg As New Polyline
                                                    seg.AddPoint(last)
                                                    seg.AddPoint(line.Pts(line.Pts.Count - 1))
                                                    sd.DrawPolyline(seg)
                                                    sd.FinishDrawing()
                                                End If
                                            End Sub
            Dim key As KeyEventHandler = Sub(s, e) bCancel = bCancel OrElse e.KeyCode = Keys.Escape
            Dim dbl As MouseEventHandler = Sub(s, e) bDone = True
            Dim frm = ctl.FindForm(), bPreview = frm.KeyPreview
            AddHandler ctl.MouseDown, down
            AddHandler ctl.MouseDoubleClick, dbl
            AddHandler frm.KeyDown, key
            frm.KeyPreview = True
            sd.Tracking = True
            Do Until bDone OrElse bCancel OrElse ctl.IsDisposed
                Application.DoEvents()
                Threading.Thread.Sleep(10)
            Loop
            sd.Tracking = False
            frm.KeyPreview = bPreview
            RemoveHandler ctl.MouseDown, down
            RemoveHandler ctl.MouseDoubleClick, dbl
            RemoveHandler frm.KeyDown, key
            ctl.Invalidate()
            Return If(bCancel, Nothing, line)
        End Function
    End Class

    ''' <summary>Draws the shape a few times briefly, then repaints the map over it.</summary>
    Public Class FlashGeometryClass
        Public Sub FlashShape(pDisplay As IScreenDisplay, geometry As IGeometry)
            Dim sd = CType(pDisplay, ScreenDisplay)
            Dim sym As ISimpleMarkerSymbol = New SimpleMarkerSymbol
            sym.Color = New RgbColor With {.Green = 255, .Blue = 255}
            sym.Size = 16
            For i As Integer = 1 To 3
                sd.StartDrawing(0, esriScreenCache.esriNoScreenCache)
                sd.SetSymbol(sym)
                If TypeOf geometry Is IPoint Then sd.DrawPoint(geometry) Else sd.DrawPolyline(geometry)
                sd.FinishDrawing()
                Threading.Thread.Sleep(150)
                sd.Control.Refresh()
                Threading.Thread.Sleep(100)
            Next
        End Sub
    End Class

End Namespace
