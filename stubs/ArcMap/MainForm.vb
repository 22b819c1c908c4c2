' Stand-in for the GIS host (the start): a map window with a layer list, a layout window, and the
' host's part towards the custom layer (create it by ProgId, show/hide it, save and reopen it).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Module Program
    <STAThread> Public Sub Main()
        Application.Run(New MainForm)
    End Sub
End Module

Public Class MainForm
    Inherits Form

    Private WithEvents m_pMap As New ESRI.ArcGIS.Carto.Map
    Private WithEvents m_pPageLayout As New ESRI.ArcGIS.Carto.PageLayout
    Private m_pDisplay As ESRI.ArcGIS.Display.ScreenDisplay
    Private m_pLayer As ILayer
    Private m_pSR As ISpatialReference
    Private WithEvents m_List As New CheckedListBox
    Private m_bFilling As Boolean
    Private m_LayoutForm As New LayoutForm(m_pPageLayout)
    Private m_pID As UID
    Private m_pStream As IVariantStream

    Private Class MapPanel
        Inherits Panel
        Sub New()
            DoubleBuffered = True
            ResizeRedraw = True
            BackColor = Color.White
        End Sub
    End Class

    Public Sub New()
        Text = "Map"
        ClientSize = New Size(820, 620)
        Dim pMapPanel As New MapPanel With {.Dock = DockStyle.Fill}
        m_List.Dock = DockStyle.Left
        m_List.Width = 180
        m_List.CheckOnClick = True
        m_List.DisplayMember = "Name"
        Dim pMenu As New MenuStrip
        Dim pFile As New ToolStripMenuItem("File")
        pFile.DropDownItems.Add("Save", Nothing, Sub() SaveDocument())
        pFile.DropDownItems.Add("Reopen", Nothing, Sub() ReopenDocument())
        pMenu.Items.Add(pFile)
        Controls.Add(pMapPanel)
        Controls.Add(m_List)
        Controls.Add(pMenu)
        MainMenuStrip = pMenu

        m_pDisplay = New ESRI.ArcGIS.Display.ScreenDisplay(pMapPanel, AddressOf DrawLayers)
        m_pMap.ScreenDisplay = m_pDisplay
        m_pSR = New SpatialReferenceEnvironment().CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_WGS1984)

        ' One feature layer per class of the sample geodatabase.
        Dim pFWS As IFeatureWorkspace = New FileGDBWorkspaceFactory().OpenFromFile("c:\apps\ARDemo\Parks.gdb", 0)
        AddFeatureLayer(pFWS, "Parcel", MakeSymbol(Color.Gray, False))
        AddFeatureLayer(pFWS, "street_centerline_segment", MakeSymbol(Color.Black, False))
        AddFeatureLayer(pFWS, "distribution_line", MakeSymbol(Color.Blue, False))
        AddFeatureLayer(pFWS, "station", MakeSymbol(Color.Blue, True, 9))
        AddFeatureLayer(pFWS, "service_point", MakeSymbol(Color.SteelBlue, True))
        AddFeatureLayer(pFWS, "gps_point", MakeSymbol(Color.Green, True))
        AddFeatureLayer(pFWS, "gps_line", MakeSymbol(Color.Green, False))

        ' First view: the parcels' extent grown by 10%.
        Dim pCursor As IFeatureCursor = pFWS.OpenFeatureClass("Parcel").Search(Nothing, False)
        Dim pFeature As IFeature = pCursor.NextFeature
        Dim x1 As Double = Double.MaxValue, y1 As Double = Double.MaxValue, x2 As Double = Double.MinValue, y2 As Double = Double.MinValue
        Do Until pFeature Is Nothing
            Dim pEnv As IEnvelope = pFeature.Shape.Envelope
            x1 = Math.Min(x1, pEnv.XMin) : y1 = Math.Min(y1, pEnv.YMin)
            x2 = Math.Max(x2, pEnv.XMax) : y2 = Math.Max(y2, pEnv.YMax)
            pFeature = pCursor.NextFeature
        Loop
        Dim dx As Double = (x2 - x1) * 0.05, dy As Double = (y2 - y1) * 0.05
        Dim pView As IEnvelope = New Envelope
        pView.PutCoords(x1 - dx, y1 - dy, x2 + dx, y2 + dy)
        m_pDisplay.DisplayTransformation.VisibleBounds = pView

        ' Page layout: a letter page with a map frame and four text elements.
        m_pPageLayout.Page.PutCustomSize(8.5, 11)
        Dim pFrame As IElement = New MapFrame(m_pMap)
        Dim pFrameEnv As IEnvelope = New Envelope
        pFrameEnv.PutCoords(0.5, 2.5, 8, 10.5)
        pFrame.Geometry = pFrameEnv
        CType(pFrame, IElementProperties).Name = "Map Frame"
        Dim pGC As IGraphicsContainer = m_pPageLayout
        pGC.AddElement(pFrame, 0)
        AddText(pGC, "Text1", "Title", 4.25, 2)
        AddText(pGC, "Text2", "Number", 4.25, 1.6)
        AddText(pGC, "Text3", "File number", 4.25, 1.2)
        AddText(pGC, "current_scale", "1:?", 7, 0.7)

        ' The custom layer, created as the host does: by its ProgId.
        m_pLayer = CreateObject("TestLayer.TestLayerClass")
        m_pLayer.SpatialReference = m_pSR
        CType(m_pLayer, TestLayer.ITestLayer).SetPageLayout(m_pPageLayout)
        m_pMap.AddLayer(m_pLayer)
        m_pLayer.Visible = True
        RefreshList()
    End Sub

    Public ReadOnly Property Map As ESRI.ArcGIS.Carto.Map
        Get
            Return m_pMap
        End Get
    End Property

    Public ReadOnly Property ScreenDisplay As ESRI.ArcGIS.Display.ScreenDisplay
        Get
            Return m_pDisplay
        End Get
    End Property

    Public ReadOnly Property PageLayout As ESRI.ArcGIS.Carto.PageLayout
        Get
            Return m_pPageLayout
        End Get
    End Property

    Public ReadOnly Property CustomLayer As ILayer
        Get
            Return m_pLayer
        End Get
    End Property

    Public ReadOnly Property LayerList As CheckedListBox
        Get
            Return m_List
        End Get
    End Property

    ''' <summary>What the host does when it saves the document: the layer writes itself to a stream.</summary>
    Public Sub SaveDocument()
        Dim pPersist As IPersistVariant = m_pLayer
        m_pID = pPersist.ID
        m_pStream = New VariantStream
        pPersist.Save(m_pStream)
    End Sub

    ''' <summary>What the host does when it opens the saved document again: a new layer from the saved ID reads the stream.</summary>
    Public Sub ReopenDocument()
        If m_pID Is Nothing Then Return
        m_pLayer.Visible = False
        m_pMap.DeleteLayer(m_pLayer)
        m_pLayer = CreateObject(m_pID.Value)
        CType(m_pLayer, IPersistVariant).Load(m_pStream)
        m_pLayer.SpatialReference = m_pSR
        m_pMap.AddLayer(m_pLayer)
        m_pLayer.Visible = True
        RefreshList()
        ' Drawing hands the new layer the display.
        m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
    End Sub

    Private Sub MainForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        m_LayoutForm.Show()
        m_LayoutForm.SetDesktopLocation(Right, Top)
    End Sub

    ''' <summary>
    ''' Draws each visible layer once, in the map's list order, in the geography phase only and with
    ''' no cancel tracker. It never looks at MinimumScale, MaximumScale or SupportedDrawPhases.
    ''' ArcMap, by contrast, leaves out layers outside their visible scale range and draws each
    ''' layer in every phase it reports.
    ''' </summary>
    Private Sub DrawLayers(pDisplay As IDisplay)
        Dim pEnum As IEnumLayer = m_pMap.Layers(Nothing, False)
        pEnum.Reset()
        Dim pLayer As ILayer = pEnum.Next
        Do Until pLayer Is Nothing
            If pLayer.Visible Then pLayer.Draw(esriDrawPhase.esriDPGeography, pDisplay, Nothing)
            pLayer = pEnum.Next
        Loop
    End Sub

    Private Sub RefreshList()
        m_bFilling = True
        m_List.Items.Clear()
        Dim pEnum As IEnumLayer = m_pMap.Layers(Nothing, False)
        pEnum.Reset()
        Dim pLayer As ILayer = pEnum.Next
        Do Until pLayer Is Nothing
            ' The layer itself is the item (shown by its Name): Mono keeps one tick per equal item.
            m_List.Items.Add(pLayer, pLayer.Visible)
            pLayer = pEnum.Next
        Loop
        m_bFilling = False
        m_List.Invalidate() ' Mono leaves a refilled list's last tick unpainted otherwise.
    End Sub

    Private Sub m_List_ItemCheck(sender As Object, e As ItemCheckEventArgs) Handles m_List.ItemCheck
        If m_bFilling Then Return
        CType(m_List.Items(e.Index), ILayer).Visible = (e.NewValue = CheckState.Checked)
        m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
    End Sub

    Private Sub m_pMap_ViewChanged(sender As Object, e As EventArgs) Handles m_pMap.ViewChanged
        RefreshList()
        m_pDisplay.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
    End Sub

    Private Sub m_pPageLayout_ViewChanged(sender As Object, e As EventArgs) Handles m_pPageLayout.ViewChanged
        m_LayoutForm.Invalidate()
    End Sub

    Private Sub AddFeatureLayer(pFWS As IFeatureWorkspace, sName As String, pSymbol As ISymbol)
        Dim pFL As New FeatureLayer
        pFL.Name = sName
        pFL.FeatureClass = pFWS.OpenFeatureClass(sName)
        pFL.Symbol = pSymbol
        m_pMap.AddLayer(pFL)
    End Sub

    Private Function MakeSymbol(c As Color, bPoint As Boolean, Optional dSize As Double = 6) As ISymbol
        Dim pRGB As IRgbColor = New RgbColor
        pRGB.Red = c.R : pRGB.Green = c.G : pRGB.Blue = c.B
        If bPoint Then
            Dim pMS As ISimpleMarkerSymbol = New SimpleMarkerSymbol
            pMS.Color = pRGB : pMS.Size = dSize
            Return pMS
        End If
        Dim pLS As ISimpleLineSymbol = New SimpleLineSymbol
        pLS.Color = pRGB : pLS.Width = 1
        Return pLS
    End Function

    Private Sub AddText(pGC As IGraphicsContainer, sName As String, sText As String, x As Double, y As Double)
        Dim pText As New TextElement
        CType(pText, IElementProperties).Name = sName
        CType(pText, ITextElement).Text = sText
        Dim pPoint As IPoint = New ESRI.ArcGIS.Geometry.Point
        pPoint.PutCoords(x, y)
        CType(pText, IElement).Geometry = pPoint
        pGC.AddElement(pText, 0)
    End Sub
End Class
