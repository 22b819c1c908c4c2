' Stand-in for the GIS host's object model (namespace Carto): only what TestLayer and the host
' stand-in call.
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        ReadOnly Property AreaOfInterest As IEnvelope
        Property Cached As Boolean
        Sub Draw(DrawPhase As esriDrawPhase, Display As IDisplay, TrackCancel As ITrackCancel)
        Property MaximumScale As Double
        Property MinimumScale As Double
        Property Name As String
        Property ShowTips As Boolean
        WriteOnly Property SpatialReference As ISpatialReference
        ReadOnly Property SupportedDrawPhases As Integer
        ReadOnly Property TipText(x As Double, y As Double, Tolerance As Double) As String
        ReadOnly Property Valid As Boolean
        Property Visible As Boolean
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureLayerDefinition
        Property DefinitionExpression As String
    End Interface

    Public Interface IEnumLayer
        Sub Reset()
        Function [Next]() As ILayer
    End Interface

    Public Interface IMap
        ''' <summary>
        ''' This stub ignores both arguments and always returns every layer in the order added. In
        ''' ArcObjects a UID restricts the enumeration to layers that implement that interface, and
        ''' recursive reaches into group layers.
        ''' </summary>
        ReadOnly Property Layers(uid As UID, recursive As Boolean) As IEnumLayer
        ReadOnly Property MapScale As Double
        Sub AddLayer(layer As ILayer)
        Sub DeleteLayer(layer As ILayer)
    End Interface

    Public Interface IActiveView
        Sub ContentsChanged()
        Sub Refresh()
    End Interface

    Public Interface IPage
        Property Units As esriUnits
        Property Orientation As Short
        Sub QuerySize(ByRef width As Double, ByRef height As Double)
        Sub PutCustomSize(width As Double, height As Double)
    End Interface

    Public Interface IPageLayout
        ReadOnly Property Page As IPage
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface IElementProperties
        Property Name As String
    End Interface

    Public Interface ITextElement
        Property Text As String
    End Interface

    Public Interface IMapFrame
        ReadOnly Property Map As IMap
        Property Background As Object
        Property Border As Object
    End Interface

    Public Interface IMapSurround
        Property Map As IMap
    End Interface

    Public Interface IMapSurroundFrame
        ReadOnly Property MapSurround As IMapSurround
    End Interface

    Public Interface IGraphicsContainer
        Sub Reset()
        Function [Next]() As IElement
        Sub AddElement(element As IElement, zorder As Integer)
        Sub DeleteElement(element As IElement)
    End Interface

    Public Interface IMapDocument
        Sub Open(sDocument As String, sPassword As String)
        ReadOnly Property PageLayout As IPageLayout
        Sub Close()
    End Interface

    ''' <summary>status: 0 a valid fix, 1 a navigation receiver warning.</summary>
    Public Structure esriGpsPositionInfo
        Public status As Short
        Public latitude As Double
        Public longitude As Double
        Public hours As Short
        Public minutes As Short
        Public seconds As Double
        Public satellitesInUse As Short
    End Structure

    Public Structure esriGpsDOPInfo
        Public PDOP As Double
    End Structure

    Public Interface IRealTimeFeed
        Sub Start()
        Sub [Stop]()
        ReadOnly Property CurrentPosition As esriGpsPositionInfo
        ReadOnly Property CurrentDopInfo As esriGpsDOPInfo
        ReadOnly Property CurrentSatelliteCount As Integer
    End Interface

    Public Interface IRealTimeFeedSimulator
        Inherits IRealTimeFeed
        Property FeatureLayer As IFeatureLayer
        Property FixedTime As Boolean
        Property TimeIncrement As Double
    End Interface

    Public Interface IRealTimeFeedManager
        ReadOnly Property RealTimeFeedSimulator As IRealTimeFeedSimulator
        Property RealTimeFeed As IRealTimeFeed
    End Interface

    Public Class EnumLayer
        Implements IEnumLayer
        Private ReadOnly m_layers As List(Of ILayer)
        Private m_iNext As Integer

        Friend Sub New(layers As IEnumerable(Of ILayer))
            m_layers = layers.ToList()
        End Sub

        Public Sub Reset() Implements IEnumLayer.Reset
            m_iNext = 0
        End Sub

        Public Function [Next]() As ILayer Implements IEnumLayer.Next
            If m_iNext >= m_layers.Count Then Return Nothing
            m_iNext += 1
            Return m_layers(m_iNext - 1)
        End Function
    End Class

    ''' <summary>The host's map: its layers, its scale from the host's display, and a ViewChanged event for the host's window.</summary>
    Public Class Map
        Implements IMap, IActiveView
        Public Event ViewChanged As EventHandler
        Private ReadOnly m_layers As New List(Of ILayer)
        Public Property ScreenDisplay As IScreenDisplay

        Public ReadOnly Property Layers(uid As UID, recursive As Boolean) As IEnumLayer Implements IMap.Layers
            Get
                Return New EnumLayer(m_layers)
            End Get
        End Property

        Public ReadOnly Property MapScale As Double Implements IMap.MapScale
            Get
                Return ScreenDisplay.DisplayTransformation.ScaleRatio
            End Get
        End Property

        Public Sub AddLayer(layer As ILayer) Implements IMap.AddLayer
            m_layers.Add(layer)
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub DeleteLayer(layer As ILayer) Implements IMap.DeleteLayer
            m_layers.Remove(layer)
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Here ContentsChanged raises ViewChanged just as Refresh does, so the host refreshes its
        ''' list and redraws. In ArcObjects ContentsChanged only notifies listeners that the
        ''' contents changed and does not redraw the view.
        ''' </summary>
        Public Sub ContentsChanged() Implements IActiveView.ContentsChanged
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>Draws the features of its class that its definition expression lets through, with its symbol.</summary>
    Public Class FeatureLayer
        Implements IFeatureLayer, IFeatureLayerDefinition
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
        Public Property DefinitionExpression As String = "" Implements IFeatureLayerDefinition.DefinitionExpression
        Public Property Name As String = "" Implements ILayer.Name
        Public Property Visible As Boolean = True Implements ILayer.Visible
        Public Property Cached As Boolean Implements ILayer.Cached
        Public Property MaximumScale As Double Implements ILayer.MaximumScale
        Public Property MinimumScale As Double Implements ILayer.MinimumScale
        Public Property ShowTips As Boolean Implements ILayer.ShowTips
        ''' <summary>
        ''' Draw uses this single symbol for every feature. The library's FeatureLayer has no such
        ''' property and draws through the renderer it exposes as an IGeoFeatureLayer.
        ''' </summary>
        Public Property Symbol As ISymbol

        ''' <summary>
        ''' This stub throws the value away. The library's layer keeps it and draws its features
        ''' projected into that spatial reference.
        ''' </summary>
        Public WriteOnly Property SpatialReference As ISpatialReference Implements ILayer.SpatialReference
            Set(value As ISpatialReference)
            End Set
        End Property

        Public ReadOnly Property AreaOfInterest As IEnvelope Implements ILayer.AreaOfInterest
            Get
                ' Asking for this throws in the stub, whereas the library's layer returns its
                ' extent.
                Throw New NotSupportedException()
            End Get
        End Property

        Public ReadOnly Property SupportedDrawPhases As Integer Implements ILayer.SupportedDrawPhases
            Get
                ' Only the geography phase is reported here; the library's feature layer also
                ' reports the annotation and selection phases.
                Return esriDrawPhase.esriDPGeography
            End Get
        End Property

        Public ReadOnly Property TipText(x As Double, y As Double, Tolerance As Double) As String Implements ILayer.TipText
            Get
                ' This is always Nothing, whatever ShowTips holds. The library's layer gives the
                ' text of a feature near the point when tips are on.
                Return Nothing
            End Get
        End Property

        Public ReadOnly Property Valid As Boolean Implements ILayer.Valid
            Get
                Return FeatureClass IsNot Nothing
            End Get
        End Property

        ''' <summary>
        ''' DrawPhase and TrackCancel are ignored. Every shape that is not a point, a polygon
        ''' included, goes to DrawPolyline, so a polygon is not filled as the library's layer fills
        ''' it with its renderer's symbol.
        ''' </summary>
        Public Sub Draw(DrawPhase As esriDrawPhase, Display As IDisplay, TrackCancel As ITrackCancel) Implements ILayer.Draw
            Dim pFilter As IQueryFilter = Nothing
            If DefinitionExpression <> "" Then
                pFilter = New QueryFilterClass
                pFilter.WhereClause = DefinitionExpression
            End If
            Display.SetSymbol(Symbol)
            Dim pCursor = FeatureClass.Search(pFilter, True)
            Dim pFeature = pCursor.NextFeature
            Do Until pFeature Is Nothing
                If TypeOf pFeature.Shape Is IPoint Then
                    Display.DrawPoint(pFeature.Shape)
                ElseIf pFeature.Shape IsNot Nothing Then
                    Display.DrawPolyline(pFeature.Shape)
                End If
                pFeature = pCursor.NextFeature
            Loop
        End Sub
    End Class

    Public Class Page
        Implements IPage
        Private m_dWidth As Double = 8.5, m_dHeight As Double = 11
        Public Property Units As esriUnits = esriUnits.esriInches Implements IPage.Units
        ''' <summary>
        ''' Orientation is stored, but QuerySize returns the same width and height whatever it
        ''' holds. In ArcObjects a landscape orientation swaps the page's width and height.
        ''' </summary>
        Public Property Orientation As Short = 1 Implements IPage.Orientation

        Public Sub QuerySize(ByRef width As Double, ByRef height As Double) Implements IPage.QuerySize
            width = m_dWidth
            height = m_dHeight
        End Sub

        Public Sub PutCustomSize(width As Double, height As Double) Implements IPage.PutCustomSize
            m_dWidth = width
            m_dHeight = height
        End Sub
    End Class

    ''' <summary>What the layout's elements share: a place on the page (page units) and a name.</summary>
    Public MustInherit Class Element
        Implements IElement, IElementProperties
        Public Property Geometry As IGeometry Implements IElement.Geometry
        Public Property Name As String = "" Implements IElementProperties.Name
    End Class

    Public Class TextElement
        Inherits Element
        Implements ITextElement
        Public Property Text As String = "" Implements ITextElement.Text
    End Class

    Public Class MapFrame
        Inherits Element
        Implements IMapFrame
        Public Sub New(map As IMap)
            Me.Map = map
        End Sub

        Public ReadOnly Property Map As IMap Implements IMapFrame.Map
        Public Property Background As Object Implements IMapFrame.Background
        Public Property Border As Object Implements IMapFrame.Border
    End Class

    ''' <summary>A map surround, such as a scale bar, bound to a map.</summary>
    Public Class MapSurround
        Implements IMapSurround
        Public Property Map As IMap Implements IMapSurround.Map
    End Class

    ''' <summary>The element on the page that holds a map surround.</summary>
    Public Class MapSurroundFrame
        Inherits Element
        Implements IMapSurroundFrame
        Public Property MapSurround As IMapSurround Implements IMapSurroundFrame.MapSurround
    End Class

    ''' <summary>The page, its elements in drawing order, and a ViewChanged event for the host's layout window.</summary>
    Public Class PageLayout
        Implements IPageLayout, IGraphicsContainer, IActiveView
        Public Event ViewChanged As EventHandler
        Private ReadOnly m_elements As New List(Of IElement)
        Private m_iNext As Integer
        Public ReadOnly Property Page As IPage = New Page Implements IPageLayout.Page

        Public Sub Reset() Implements IGraphicsContainer.Reset
            m_iNext = 0
        End Sub

        Public Function [Next]() As IElement Implements IGraphicsContainer.Next
            If m_iNext >= m_elements.Count Then Return Nothing
            m_iNext += 1
            Return m_elements(m_iNext - 1)
        End Function

        Public Sub AddElement(element As IElement, zorder As Integer) Implements IGraphicsContainer.AddElement
            m_elements.Add(element)
        End Sub

        Public Sub DeleteElement(element As IElement) Implements IGraphicsContainer.DeleteElement
            m_elements.Remove(element)
        End Sub

        Public Sub ContentsChanged() Implements IActiveView.ContentsChanged
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        End Sub

        Public Sub Refresh() Implements IActiveView.Refresh
            RaiseEvent ViewChanged(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Reads a map document in this stand-in's own plain XML form: a PageLayout element (units,
    ''' orientation, width, height in page units) holding MapFrame, MapSurround and Text elements
    ''' (name, xmin/ymin/xmax/ymax or x/y, text, background, border).
    ''' </summary>
    Public Class MapDocument
        Implements IMapDocument
        Public ReadOnly Property PageLayout As IPageLayout Implements IMapDocument.PageLayout

        ''' <summary>
        ''' sPassword is ignored, and the map behind every frame is a new, empty Map with no
        ''' ScreenDisplay. A real map document's maps come with their layers.
        ''' </summary>
        Public Sub Open(sDocument As String, sPassword As String) Implements IMapDocument.Open
            Dim doc = XElement.Load(DrivePath.Map(sDocument))
            Dim layout As New PageLayout, map As New Map
            layout.Page.Units = [Enum].Parse(GetType(esriUnits), doc.@units)
            layout.Page.Orientation = CShort(doc.@orientation)
            layout.Page.PutCustomSize(Val(doc.@width), Val(doc.@height))
            For Each x In doc.Elements()
                Dim el As Element
                Select Case x.Name.LocalName
                    Case "MapFrame"
                        el = New MapFrame(map) With {.Background = x.@background, .Border = x.@border}
                    Case "MapSurround"
                        el = New MapSurroundFrame With {.MapSurround = New MapSurround With {.Map = map}}
                    Case Else
                        el = New TextElement With {.Text = x.@text}
                End Select
                el.Name = x.@name
                If x.@x Is Nothing Then
                    el.Geometry = New Envelope
                    CType(el.Geometry, IEnvelope).PutCoords(Val(x.@xmin), Val(x.@ymin), Val(x.@xmax), Val(x.@ymax))
                Else
                    el.Geometry = New Point(Val(x.@x), Val(x.@y))
                End If
                layout.AddElement(el, 0)
            Next
            _PageLayout = layout
        End Sub

        Public Sub Close() Implements IMapDocument.Close
            _PageLayout = Nothing
        End Sub
    End Class

    Public Class RealTimeFeedManager
        Implements IRealTimeFeedManager
        Public ReadOnly Property RealTimeFeedSimulator As IRealTimeFeedSimulator = New RealTimeFeedSimulator Implements IRealTimeFeedManager.RealTimeFeedSimulator
        Public Property RealTimeFeed As IRealTimeFeed Implements IRealTimeFeedManager.RealTimeFeed
    End Class

    ''' <summary>
    ''' Replays the points of its feature layer in OID order on a WinForms timer, TimeIncrement
    ''' seconds apart, over and over, with their satellites, status and pdop fields where the class
    ''' has them; the clock starts at the time of Start and, with FixedTime, advances by
    ''' TimeIncrement at each position.
    ''' </summary>
    Public Class RealTimeFeedSimulator
        Implements IRealTimeFeedSimulator
        Public Event PositionUpdated(ByRef position As esriGpsPositionInfo, estimate As Boolean)
        Public Property FeatureLayer As IFeatureLayer Implements IRealTimeFeedSimulator.FeatureLayer
        Public Property FixedTime As Boolean Implements IRealTimeFeedSimulator.FixedTime
        Public Property TimeIncrement As Double = 1 Implements IRealTimeFeedSimulator.TimeIncrement
        Public ReadOnly Property CurrentPosition As esriGpsPositionInfo Implements IRealTimeFeed.CurrentPosition
        Public ReadOnly Property CurrentDopInfo As esriGpsDOPInfo Implements IRealTimeFeed.CurrentDopInfo
        Private WithEvents m_timer As New Timer
        Private ReadOnly m_track As New List(Of esriGpsPositionInfo)
        Private ReadOnly m_dops As New List(Of esriGpsDOPInfo)
        Private m_iNext As Integer
        Private m_clock As TimeSpan

        Public ReadOnly Property CurrentSatelliteCount As Integer Implements IRealTimeFeed.CurrentSatelliteCount
            Get
                Return _CurrentPosition.satellitesInUse
            End Get
        End Property

        Public Sub Start() Implements IRealTimeFeed.Start
            m_track.Clear()
            m_dops.Clear()
            Dim pClass = FeatureLayer.FeatureClass
            Dim iSat = pClass.FindField("satellites"), iStatus = pClass.FindField("status"), iPdop = pClass.FindField("pdop")
            Dim pCursor = pClass.Search(Nothing, False)
            Dim pFeature = pCursor.NextFeature
            Do Until pFeature Is Nothing
                Dim p As IPoint = pFeature.Shape
                m_track.Add(New esriGpsPositionInfo With {.longitude = p.X, .latitude = p.Y,
                    .satellitesInUse = CShort(FieldValue(pFeature, iSat)), .status = CShort(FieldValue(pFeature, iStatus))})
                m_dops.Add(New esriGpsDOPInfo With {.PDOP = FieldValue(pFeature, iPdop)})
                pFeature = pCursor.NextFeature
            Loop
            If m_track.Count = 0 Then Throw New InvalidOperationException("The feed's layer holds no positions.")
            m_iNext = 0
            m_clock = TimeSpan.FromSeconds(Math.Floor(Now.TimeOfDay.TotalSeconds))
            m_timer.Interval = CInt(Math.Max(1, TimeIncrement * 1000))
            m_timer.Start()
        End Sub

        ''' <summary>A field's value, 0 where the class lacks the field or the value is null.</summary>
        Private Shared Function FieldValue(pFeature As IFeature, i As Integer) As Double
            Return If(i < 0 OrElse IsDBNull(pFeature.Value(i)), 0, CDbl(pFeature.Value(i)))
        End Function

        Public Sub [Stop]() Implements IRealTimeFeed.Stop
            m_timer.Stop()
        End Sub

        Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
            m_clock = If(FixedTime, m_clock.Add(TimeSpan.FromSeconds(TimeIncrement)), Now.TimeOfDay)
            Dim pos = m_track(m_iNext)
            _CurrentDopInfo = m_dops(m_iNext)
            m_iNext = (m_iNext + 1) Mod m_track.Count
            pos.hours = CShort(m_clock.Hours)
            pos.minutes = CShort(m_clock.Minutes)
            pos.seconds = m_clock.Seconds
            _CurrentPosition = pos
            RaiseEvent PositionUpdated(pos, False)
        End Sub
    End Class

End Namespace
