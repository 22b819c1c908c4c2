' This is an example of a very simple graphics layer.
' The layer's job is to draw the results held by the 
' layer.

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Map layer exposed to COM that holds one set of geometric network results (edge and junction
''' element IDs) and paints them over the map. It also opens, feeds and hides a companion TestForm
''' as its visibility changes.
''' </summary>
<ComClass("c0f56006-fec6-4083-a73e-de31064402eb", "d3ea6f8c-acf4-41f6-bbc3-8b19da557e07", "020baaff-9ff5-4f72-85ef-62ebef11dac1"), _
 ProgId("TestLayer.TestLayerClass")> _
Public Class TestLayerClass
    Implements ITestLayer, ESRI.ArcGIS.Carto.ILayer, IPersistVariant

    ''' <summary>
    ''' Default layer name, returned by Name until a caller assigns another.
    ''' </summary>
    Private m_sName As String = "Test"
    ''' <summary>
    ''' Starts hidden, so no form exists until Visible is first set to True.
    ''' </summary>
    Private m_bVisible As Boolean = False
    Private m_TestForm As TestForm ' Object to display results and prompt user
    Private m_pSR As ISpatialReference    ' Use to define the spatial reference for the user
    ''' <summary>
    ''' Handed to the form when it opens, and round-tripped through Save and Load.
    ''' </summary>
    Private m_pPageLayout As IPageLayout  ' Used to set page layout in form
    ''' <summary>
    ''' Taken from the last screen display seen in Draw. DrawResults, AreaOfInterest and the
    ''' invalidation in SetResults and ClearResults all work against it.
    ''' </summary>
    Private m_pDisplay As IScreenDisplay  ' Handle to the application's display
    ''' <summary>
    ''' A non-Nothing value marks that results are held. HasResults and Draw test this field alone,
    ''' not the two arrays.
    ''' </summary>
    Private m_pGeomNet As IGeometricNetwork
    Private m_pEdges As ILongArray
    Private m_pJunctions As ILongArray
    ''' <summary>
    ''' Both symbols are built on the first DrawResults call and reused on every later draw.
    ''' </summary>
    Private m_pEdgeSymbol As ISymbol
    Private m_pJunctionSymbol As ISymbol

    Public Sub SetPageLayout(ByVal pPageLayout As IPageLayout) Implements ITestLayer.SetPageLayout
        m_pPageLayout = pPageLayout
    End Sub

    ''' <summary>
    ''' The three references are stored as given, not copied. Both arrays must be set whenever the
    ''' network is, because DrawResults reads their Count as soon as the network is non-Nothing.
    ''' </summary>
    Public Sub SetResults(ByVal pGeomNet As IGeometricNetwork, ByVal pEdges As ILongArray, ByVal pJunctions As ILongArray) Implements ITestLayer.SetResults
        m_pGeomNet = pGeomNet
        m_pEdges = pEdges
        m_pJunctions = pJunctions
        ' Force the layer to do a redraw.
        m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
    End Sub

    Public Function HasResults() As Boolean Implements ITestLayer.HasResults
        If (m_pGeomNet Is Nothing) Then Return False Else Return True
    End Function

    Public Sub ClearResults() Implements ITestLayer.ClearResults
        ' With the network set to Nothing, the redraw that follows makes Draw skip DrawResults, so
        ' the old results vanish from the screen.
        m_pGeomNet = Nothing
        m_pEdges = Nothing
        m_pJunctions = Nothing
        GC.Collect()
        ' Force the layer to do a redraw.
        m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
    End Sub

#Region "ILayer Implementation"
    Public ReadOnly Property AreaOfInterest() As ESRI.ArcGIS.Geometry.IEnvelope Implements ESRI.ArcGIS.Carto.ILayer.AreaOfInterest
        Get
            ' Before Draw has seen a screen display, a new empty envelope is returned instead of
            ' the visible bounds.
            If Not m_pDisplay Is Nothing Then
                Return m_pDisplay.DisplayTransformation.VisibleBounds
            Else
                Return New EnvelopeClass
            End If
        End Get
    End Property

    ''' <summary>
    ''' Always reports that the layer is not cached, and the setter discards the value it is given.
    ''' </summary>
    Public Property Cached() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.Cached
        Get
            Return False
        End Get
        Set(ByVal RHS As Boolean)
        End Set
    End Property

    Public Sub Draw(ByVal DrawPhase As ESRI.ArcGIS.esriSystem.esriDrawPhase, ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel) Implements ESRI.ArcGIS.Carto.ILayer.Draw
        ' Compared by reference, so the form is handed the display only when a different screen
        ' display object arrives; a printer or export display is not kept.
        If TypeOf Display Is IScreenDisplay AndAlso Display Is m_pDisplay = False Then
            m_pDisplay = Display
            If Not m_TestForm Is Nothing Then
                m_TestForm.SetScreenDisplay(Display)
            End If
        End If
        If Not m_pGeomNet Is Nothing Then DrawResults()
    End Sub

    ''' <summary>
    ''' Both scale limits read as zero and their setters discard values, so no scale range is
    ''' applied to the layer.
    ''' </summary>
    Public Property MaximumScale() As Double Implements ESRI.ArcGIS.Carto.ILayer.MaximumScale
        Get
            Return 0
        End Get
        Set(ByVal RHS As Double)
        End Set
    End Property

    Public Property MinimumScale() As Double Implements ESRI.ArcGIS.Carto.ILayer.MinimumScale
        Get
            Return 0
        End Get
        Set(ByVal RHS As Double)
        End Set
    End Property

    Public Property Name() As String Implements ESRI.ArcGIS.Carto.ILayer.Name
        Get
            Name = m_sName
        End Get
        Set(ByVal RHS As String)
            m_sName = RHS
        End Set
    End Property

    Public Property ShowTips() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.ShowTips
        Get
            Return False
        End Get
        Set(ByVal RHS As Boolean)
        End Set
    End Property

    ''' <summary>
    ''' The reference is kept so that a form created later in Visible still receives it. If a form
    ''' already exists, the reference is pushed to it at once.
    ''' </summary>
    Public WriteOnly Property SpatialReference() As ESRI.ArcGIS.Geometry.ISpatialReference Implements ESRI.ArcGIS.Carto.ILayer.SpatialReference
        Set(ByVal RHS As ESRI.ArcGIS.Geometry.ISpatialReference)
            m_pSR = RHS
            If Not m_TestForm Is Nothing Then
                m_TestForm.SetSpatialReference(m_pSR)
            End If
        End Set
    End Property

    Public ReadOnly Property SupportedDrawPhases() As Integer Implements ESRI.ArcGIS.Carto.ILayer.SupportedDrawPhases
        Get
            ' Only the geography phase is advertised, and Draw does not check which phase it was
            ' called for.
            Return esriDrawPhase.esriDPGeography
        End Get
    End Property

    Public ReadOnly Property TipText(ByVal x As Double, ByVal y As Double, ByVal Tolerance As Double) As String Implements ESRI.ArcGIS.Carto.ILayer.TipText
        Get
            ' No tips are offered: every point and tolerance gives Nothing.
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property Valid() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.Valid
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Setting True reuses the open form or builds a new one, then starts it and passes on the
    ''' display, spatial reference and page layout that are already known, along with this layer.
    ''' Setting False shuts the form down and hides it, but keeps the object for reuse.
    ''' </summary>
    Public Property Visible() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.Visible
        Get
            Return m_bVisible
        End Get
        Set(ByVal RHS As Boolean)
            m_bVisible = RHS
            Dim bCreateNewForm As Boolean = False
            If m_bVisible Then
                If m_TestForm Is Nothing Then
                    bCreateNewForm = True
                Else
                    ' Once the form has been closed, Created reads False, so the old object cannot
                    ' be shown again.
                    If m_TestForm.Created = False Then
                        'Form has been closed, need to recreate form
                        m_TestForm = Nothing
                        GC.Collect()
                        bCreateNewForm = True
                    End If
                End If
                If bCreateNewForm Then
                    m_TestForm = New TestForm
                End If
                ' StartUp runs on every True assignment, including repeated ones on a form that is
                ' already open.
                m_TestForm.StartUp()
                If Not m_pDisplay Is Nothing Then
                    m_TestForm.SetScreenDisplay(m_pDisplay)
                End If
                If Not m_pSR Is Nothing Then
                    m_TestForm.SetSpatialReference(m_pSR)
                End If
                If Not m_pPageLayout Is Nothing Then
                    m_TestForm.SetPageLayout(m_pPageLayout)
                End If
                m_TestForm.SetLayer(Me)
            Else
                If Not m_TestForm Is Nothing Then
                    'Shutdown (disabling form events and deactivating the command if necessary)
                    m_TestForm.ShutDown()
                    'Hide the form
                    If m_TestForm.Visible Then
                        m_TestForm.Hide()
                    End If
                End If
            End If
        End Set
    End Property
#End Region

#Region "IPersistVariant Implementation"
    ''' <summary>
    ''' A new UID is built on each call, holding the same string as the ProgId attribute on the
    ''' class.
    ''' </summary>
    Public ReadOnly Property ID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.esriSystem.IPersistVariant.ID
        Get
            Dim pUID As UID = New UIDClass
            pUID.Value = "TestLayer.TestLayerClass"
            ID = pUID
        End Get
    End Property

    ''' <summary>
    ''' Reads back the single object that Save wrote. If the read throws, the current page layout is
    ''' kept rather than overwritten with Nothing.
    ''' </summary>
    Overloads Sub Load(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Load
        Dim bLoad As Boolean = True
        Dim pPageLayout As IPageLayout = Nothing
        Try
            pPageLayout = Stream.Read
        Catch ex As System.Exception
            bLoad = False
        End Try
        If bLoad = True Then
            m_pPageLayout = pPageLayout
        End If
        ' Must release the stream object
        If System.Runtime.InteropServices.Marshal.IsComObject(Stream) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Stream)
    End Sub

    ''' <summary>
    ''' Only the page layout is written. Results, name, visibility and spatial reference are not
    ''' persisted, so a reloaded layer starts with no results and the default name.
    ''' </summary>
    Overloads Sub Save(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Save
        Stream.Write(m_pPageLayout) ' Write the handle to the active page layout
        ' THIS IS VERY IMPORTANT. Excluding this step will cause the data frame's name
        ' to become corrupt
        If System.Runtime.InteropServices.Marshal.IsComObject(Stream) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(Stream)
    End Sub
#End Region

    ''' <summary>
    ''' Draws every edge as a polyline and every junction as a point, turning each element ID into
    ''' geometry through the network. Draw calls it only when the network is set.
    ''' </summary>
    Private Sub DrawResults()
        ' Draw Edges
        If m_pEdgeSymbol Is Nothing Then
            Dim pRGB As IRgbColor
            pRGB = New RgbColor
            ' Only Red is assigned, while Green and Blue keep whatever value a new RgbColor starts
            ' with. The junction color below is built the same way.
            pRGB.Red = 255
            Dim pLS As ISimpleLineSymbol
            pLS = New SimpleLineSymbol
            pLS.Color = pRGB
            pLS.Style = esriSimpleLineStyle.esriSLSSolid
            pLS.Width = 4
            m_pEdgeSymbol = pLS
        End If

        ' Draw Junctions
        If m_pJunctionSymbol Is Nothing Then
            Dim pRGB As IRgbColor
            pRGB = New RgbColor
            pRGB.Red = 255
            Dim pMS As ISimpleMarkerSymbol
            pMS = New SimpleMarkerSymbol
            pMS.Style = esriSimpleMarkerStyle.esriSMSCircle
            pMS.Color = pRGB
            pMS.Size = 8
            m_pJunctionSymbol = pMS
        End If

        ' Draw edges and junctions
        Dim cnt As Long, idx As Long, eid As Long, pGeom As IGeometry
        ' The drawing goes straight to the window's device context with no screen cache. SetSymbol
        ' and the draw calls below are only valid between this call and FinishDrawing.
        m_pDisplay.StartDrawing(m_pDisplay.hDC, esriScreenCache.esriNoScreenCache)

        m_pDisplay.SetSymbol(m_pEdgeSymbol)
        cnt = m_pEdges.Count
        ' The loop is zero-based. For an empty array, cnt is 0 and the range runs from 0 to -1, so
        ' nothing is drawn; for cnt 3, indexes 0, 1 and 2 are drawn.
        For idx = 0 To cnt - 1 Step 1
            eid = m_pEdges.Element(idx)
            ' The network maps each edge element ID to its polyline geometry.
            pGeom = m_pGeomNet.GeometryForEdgeEID(eid)
            m_pDisplay.DrawPolyline(pGeom)
        Next

        ' The symbol is switched once before the junction loop, so every junction is drawn with
        ' the marker rather than the line symbol.
        m_pDisplay.SetSymbol(m_pJunctionSymbol)
        cnt = m_pJunctions.Count
        For idx = 0 To cnt - 1 Step 1
            eid = m_pJunctions.Element(idx)
            ' Junction element IDs resolve to point geometry, which is why DrawPoint is used here
            ' rather than DrawPolyline.
            pGeom = m_pGeomNet.GeometryForJunctionEID(eid)
            m_pDisplay.DrawPoint(pGeom)
        Next

        ' Closes the drawing session opened by StartDrawing above. Leaving it out would leave the
        ' display in drawing state after the last junction.
        m_pDisplay.FinishDrawing()

    End Sub

    End Class
