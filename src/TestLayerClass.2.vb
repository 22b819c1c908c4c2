Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesGDB


<ComClass("c0f56006-fec6-4083-a73e-de31064402eb", "d3ea6f8c-acf4-41f6-bbc3-8b19da557e07", "020baaff-9ff5-4f72-85ef-62ebef11dac1"), ProgId("TestLayer.TestLayerClass")> _
Public Class TestLayerClass
  Implements ITestLayer
  Implements ILayer
  Implements IPersistVariant


  Private m_pPageLayout As IPageLayout
  Private m_sName As String
  Private m_pDisplay As IScreenDisplay
  Private m_bVisible As Boolean
  Private m_pSR As ISpatialReference
  Private m_TestForm As TestForm
  Private m_pGeomNet As IGeometricNetwork
  Private m_pEdges As ILongArray
  Private m_pJunctions As ILongArray
  Private m_pJunctionSymbol As ISymbol
  Private m_pEdgeSymbol As ISymbol

  Public Sub New()
    MyBase.New()
    m_sName = "Test"
    m_bVisible = False
  End Sub

  Public Sub SetPageLayout(ByVal pPageLayout As ESRI.ArcGIS.Carto.IPageLayout) Implements ITestLayer.SetPageLayout
    m_pPageLayout = pPageLayout
  End Sub

  Public Sub SetResults(ByVal pGeomNet As ESRI.ArcGIS.Geodatabase.IGeometricNetwork, ByVal pEdges As ESRI.ArcGIS.esriSystem.ILongArray, ByVal pJunctions As ESRI.ArcGIS.esriSystem.ILongArray) Implements ITestLayer.SetResults
    m_pGeomNet = pGeomNet
    m_pEdges = pEdges
    m_pJunctions = pJunctions
    ' m_pDisplay is only assigned in Draw, so results can be set only after the layer has been
    ' drawn at least once.
    m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
  End Sub


  Public Function HasResults() As Boolean Implements ITestLayer.HasResults
    ' Only the network is tested, but SetResults and ClearResults always set or clear all three
    ' fields together, so DrawResults can rely on both arrays when this is True.
    If Not m_pGeomNet Is Nothing Then
      HasResults = True
    End If
  End Function

  Public Sub ClearResults() Implements ITestLayer.ClearResults
    m_pGeomNet = Nothing
    m_pEdges = Nothing
    m_pJunctions = Nothing
    GC.Collect()
    ' As in SetResults, this expects Draw to have already supplied the display.
    m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
  End Sub

#Region "ILayer Members"

  Public ReadOnly Property AreaOfInterest() As ESRI.ArcGIS.Geometry.IEnvelope Implements ESRI.ArcGIS.Carto.ILayer.AreaOfInterest
    Get
      If Not m_pDisplay Is Nothing Then
        AreaOfInterest = m_pDisplay.DisplayTransformation.VisibleBounds
      Else
        ' Before the first draw there is no display, so an empty envelope is returned.
        AreaOfInterest = New Envelope
      End If

    End Get
  End Property

  Public Property Cached() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.Cached
    Get
      Cached = False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Public Sub Draw(ByVal DrawPhase As ESRI.ArcGIS.esriSystem.esriDrawPhase, ByVal Display As ESRI.ArcGIS.Display.IDisplay, ByVal TrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel) Implements ESRI.ArcGIS.Carto.ILayer.Draw
    ' The display is cached here because Draw is the only place the layer receives it; the tool
    ' window is updated only when it actually changes.
    If Not Display Is m_pDisplay Then
      m_pDisplay = Display
      If Not m_TestForm Is Nothing Then
        m_TestForm.SetScreenDisplay(Display)
      End If
    End If
    If Not m_pGeomNet Is Nothing Then
      DrawResults()
    End If
  End Sub

  Private Sub DrawResults()
    Dim pEdgeColor As IRgbColor
    Dim pLineSym As ISimpleLineSymbol
    Dim pMarkerSym As ISimpleMarkerSymbol
    Dim lLoop As Long
    Dim lEID As Long
    Dim lCount As Long
    Dim pEdgeGeom As IGeometry

    If m_pEdgeSymbol Is Nothing Then
      pEdgeColor = New RgbColor
      pEdgeColor.Red = 255
      pLineSym = New SimpleLineSymbol
      pLineSym.Color = pEdgeColor
      pLineSym.Style = ESRI.ArcGIS.Display.esriSimpleLineStyle.esriSLSSolid
      pLineSym.Width = 4
      m_pEdgeSymbol = pLineSym
    End If

    If m_pJunctionSymbol Is Nothing Then
      pEdgeColor = New RgbColor
      pEdgeColor.Red = 255
      pMarkerSym = New SimpleMarkerSymbol
      pMarkerSym.Style = ESRI.ArcGIS.Display.esriSimpleMarkerStyle.esriSMSCircle
      pMarkerSym.Color = pEdgeColor
      pMarkerSym.Size = 8
      m_pJunctionSymbol = pMarkerSym
    End If

    m_pDisplay.StartDrawing(m_pDisplay.hDC, -1)
    m_pDisplay.SetSymbol(m_pEdgeSymbol)

    ' An empty array gives a count of 0, so that loop draws nothing.
    lCount = m_pEdges.Count
    For lLoop = 0 To lCount - 1
      lEID = m_pEdges.Element(lLoop)
      pEdgeGeom = m_pGeomNet.GeometryForEdgeEID(lEID)
      m_pDisplay.DrawPolyline(pEdgeGeom)
    Next

    ' Junctions are drawn after edges so their markers sit on top of the lines.
    m_pDisplay.SetSymbol(m_pJunctionSymbol)
    lCount = m_pJunctions.Count
    For lLoop = 0 To lCount - 1
      lEID = m_pJunctions.Element(lLoop)
      pEdgeGeom = m_pGeomNet.GeometryForJunctionEID(lEID)
      m_pDisplay.DrawPoint(pEdgeGeom)
    Next

    m_pDisplay.FinishDrawing()

  End Sub

  Public Property MaximumScale() As Double Implements ESRI.ArcGIS.Carto.ILayer.MaximumScale
    Get
      MaximumScale = 0
    End Get
    Set(ByVal value As Double)
    End Set
  End Property

  Public Property MinimumScale() As Double Implements ESRI.ArcGIS.Carto.ILayer.MinimumScale
    Get
      MinimumScale = 0
    End Get
    Set(ByVal value As Double)
    End Set
  End Property

  Public Property Name() As String Implements ESRI.ArcGIS.Carto.ILayer.Name
    Get
      Name = m_sName
    End Get
    Set(ByVal value As String)
      m_sName = value
    End Set
  End Property

  Public Property ShowTips() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.ShowTips
    Get
      ShowTips = False
    End Get
    Set(ByVal value As Boolean)
    End Set
  End Property

  Public WriteOnly Property SpatialReference() As ISpatialReference Implements ESRI.ArcGIS.Carto.ILayer.SpatialReference
    Set(ByVal value As ISpatialReference)

      ' Kept so that a tool window created later by Visible can still receive it.
      m_pSR = value
      If Not m_TestForm Is Nothing Then
        m_TestForm.SetSpatialReference(value)
      End If
    End Set
  End Property

  Public ReadOnly Property SupportedDrawPhases() As Integer Implements ESRI.ArcGIS.Carto.ILayer.SupportedDrawPhases
    Get
      ' Only the geography phase is supported, so Draw runs once per refresh in that phase.
      SupportedDrawPhases = esriDrawPhase.esriDPGeography
    End Get
  End Property

  Public ReadOnly Property TipText(ByVal x As Double, ByVal y As Double, ByVal Tolerance As Double) As String Implements ESRI.ArcGIS.Carto.ILayer.TipText
    Get
      TipText = Nothing
    End Get
  End Property

  Public ReadOnly Property Valid() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.Valid
    Get
      Valid = True
    End Get
  End Property

  Public Property Visible() As Boolean Implements ESRI.ArcGIS.Carto.ILayer.Visible
    Get
      Visible = m_bVisible
    End Get
    Set(ByVal value As Boolean)
      m_bVisible = value
      Dim bMakeNew As Boolean = False
      'Handle show/hide here...
      If m_bVisible Then
        If m_TestForm Is Nothing Then
          bMakeNew = True
        ElseIf Not m_TestForm.Created Then
          m_TestForm = Nothing
          GC.Collect()
          bMakeNew = True
        End If
        If bMakeNew Then
          m_TestForm = New TestForm
        End If

        ' StartUp runs before the window receives the display, spatial reference, layout and
        ' layer, and any of those not yet known is skipped.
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
          ' The window is only shut down and hidden, not discarded, so showing the layer again
          ' reuses it.
          m_TestForm.ShutDown()
          If m_TestForm.Visible Then
            m_TestForm.Hide()
          End If
        End If
      End If
    End Set
  End Property

#End Region

#Region "IPersistVariant Members"

  Public ReadOnly Property ID() As ESRI.ArcGIS.esriSystem.UID Implements ESRI.ArcGIS.esriSystem.IPersistVariant.ID
    Get
      Dim pID As New UID
      ' This must match the ProgId on the class, because the saved document uses it to recreate
      ' the layer.
      pID.Value = "TestLayer.TestLayerClass"
      ID = pID
    End Get
  End Property

  Public Sub Load(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Load
    'If you do a good job in the save, you can load everything here, 
    'put in checks on what you are reading, and catch errors.  That isn't done here.
    Dim bFlag As Boolean
    Dim pDoc As IPageLayout = Nothing
    bFlag = True
    Try
      ' Load reads back the single value written by Save, in the same order; if the read fails,
      ' the current layout is kept.
      pDoc = Stream.Read()
    Catch ex As Exception
      bFlag = False
    End Try
    If bFlag Then
      m_pPageLayout = pDoc
    End If
    System.Runtime.InteropServices.Marshal.ReleaseComObject(Stream)
  End Sub

  Public Sub Save(ByVal Stream As ESRI.ArcGIS.esriSystem.IVariantStream) Implements ESRI.ArcGIS.esriSystem.IPersistVariant.Save
    Stream.Write(m_pPageLayout)
    System.Runtime.InteropServices.Marshal.ReleaseComObject(Stream)
  End Sub

#End Region
End Class
