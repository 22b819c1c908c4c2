' Fills the text elements of an ArcGIS page layout from three text boxes and the map scale, and
' can first restyle that layout from a template document. SetLayout must be called before the OK
' button is used, because it stores the layout and, through GetMap, the map that the click handler
' and LoadTemplate both read from m_pMap. On OK, the template is applied if its checkbox is
' ticked, then the text elements are filled. When no template was applied, the parcel layer is
' filtered to one parcel, and finally the layout is redrawn.
Option Explicit On 

Imports System.Drawing
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB

Public Class PlotForm
    ''' <summary>
    ''' Both fields are set together by SetLayout; m_pMap comes from the first map frame found on
    ''' this layout.
    ''' </summary>
    Dim m_pLayout As IPageLayout
    Dim m_pMap As IMap

    ''' <summary>
    ''' Must run before the form's OK button is clicked, or m_pLayout and m_pMap are still Nothing.
    ''' </summary>
    Public Sub SetLayout(ByVal pLayout As IPageLayout)
        m_pLayout = pLayout
        GetMap()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Dim pActiveView As IActiveView
        Dim pElement As IElement
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pLayer As ILayer
        Dim pFeatureLayerDefinition As IFeatureLayerDefinition
        Dim pEnumLayer As IEnumLayer
        Dim pElementProperties As IElementProperties
        Dim pTextElement As ITextElement
        Dim sName As String
        Dim bTemplate As Boolean = cbLoadTemplate.Checked

        If bTemplate Then
            Call LoadTemplate("c:\apps\ardemo\as-built maps 11x17 Template.mxt")
        End If

        pGraphicsContainer = m_pLayout
        pGraphicsContainer.Reset()
        Do
            pElement = pGraphicsContainer.Next
            If pElement Is Nothing Then
                Exit Do
            End If
            If Not TypeOf pElement Is ITextElement Then
                Continue Do
            End If
            pTextElement = pElement
            pElementProperties = pTextElement
            ' Lowercasing makes the match case-insensitive, so an element named "Task_Name" still
            ' matches "task_name".
            sName = pElementProperties.Name.ToLower

            Select Case sName
                Case "text1", "task_name"
                    pTextElement.Text = tbText1.Text
                Case "text2", "task_number"
                    pTextElement.Text = tbText2.Text
                Case "text3", "sequential_file_number"
                    pTextElement.Text = tbText3.Text
                Case "current_scale"
                    ' CInt rounds the scale, so a scale of 2400.6 is shown as "1:2401"; halves
                    ' round to even, so 2400.5 becomes "1:2400".
                    pTextElement.Text = "1:" & CInt(m_pMap.MapScale)
            End Select
        Loop

        ' The parcel filter is applied only when the template was not loaded.
        If bTemplate = False Then
            ' Passing True walks nested layers too, so a Parcel layer inside a group layer is also
            ' found.
            pEnumLayer = m_pMap.Layers(Nothing, True)
            pEnumLayer.Reset()
            Do
                pLayer = pEnumLayer.Next
                If pLayer Is Nothing Then
                    Exit Do
                End If

                ' The name match is case-sensitive, and the rename below means a second click no
                ' longer finds this layer.
                If pLayer.Name = "Parcel" Then
                    pFeatureLayerDefinition = pLayer
                    pFeatureLayerDefinition.DefinitionExpression = "PARCEL_ID = '203-22-002'"
                    pLayer.Name = "Lot 002"
                End If
            Loop

            pActiveView = m_pMap
            ' Tells views of the map that its layers changed, so the new layer name is picked up.
            pActiveView.ContentsChanged()
        End If

        pActiveView = m_pLayout
        pActiveView.Refresh()
    End Sub

    ''' <summary>
    ''' Keeps only the first map frame found; if the layout has none, m_pMap keeps its previous
    ''' value.
    ''' </summary>
    Private Sub GetMap()
        Dim pMapFrame As IMapFrame = Nothing
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pElement As IElement

        pGraphicsContainer = m_pLayout
        pGraphicsContainer.Reset()
        Do
            pElement = pGraphicsContainer.Next
            If pElement Is Nothing Then
                Exit Do
            End If
            If TypeOf pElement Is IMapFrame Then
                pMapFrame = pElement
                m_pMap = pMapFrame.Map
                Exit Do
            End If
        Loop

    End Sub

    Private Sub LoadTemplate(ByVal sName As String)
        Dim pMapDocument As IMapDocument = New MapDocument
        Dim pSourcePageLayout As IPageLayout
        Dim pDestPage As IPage
        Dim pSourcePage As IPage
        Dim pDestGraphicsContainer As IGraphicsContainer
        Dim pSourceGraphicsContainer As IGraphicsContainer
        Dim pSourceElement As IElement
        Dim pDestElement As IElement
        Dim pSourceMapFrame As IMapFrame
        Dim pSourceMapSurround As IMapSurround
        Dim dHeight As Double
        Dim dWidth As Double

        ' Load a template that has a Map Frame and Map Surround
        pMapDocument.Open(sName, "")
        pSourcePageLayout = pMapDocument.PageLayout

        ' Delete everything except map frame
        pDestGraphicsContainer = m_pLayout
        ' Elements are deleted during this walk, so after each deletion the walk restarts from the
        ' top. Map frames are passed over on every pass, and if there are several, pDestMapFrame
        ' ends as the last one.
        pDestGraphicsContainer.Reset()
        Dim pDestMapFrame As IMapFrame = Nothing
        Do
            pDestElement = pDestGraphicsContainer.Next
            If pDestElement Is Nothing Then
                Exit Do
            End If
            If TypeOf pDestElement Is IMapFrame Then
                pDestMapFrame = pDestElement
            Else
                pDestGraphicsContainer.DeleteElement(pDestElement)
                pDestGraphicsContainer.Reset()
            End If
        Loop

        ' Match the page units, orientation and size of the template
        pSourcePage = pSourcePageLayout.Page
        pDestPage = m_pLayout.Page
        pDestPage.Units = pSourcePage.Units
        pDestPage.Orientation = pSourcePage.Orientation
        ' QuerySize fills dWidth and dHeight through its ByRef arguments.
        pSourcePage.QuerySize(dWidth, dHeight)
        pDestPage.PutCustomSize(dWidth, dHeight)

        ' Can't just copy map frame because the map will be locked until
        ' the layout is opened again by ArcMap
        ' So, change background and border to match and then resize the frame
        ' Add the other elements, hooking map surrounds to the map
        pSourceGraphicsContainer = pSourcePageLayout
        pSourceGraphicsContainer.Reset()
        Do
            pSourceElement = pSourceGraphicsContainer.Next
            If pSourceElement Is Nothing Then
                Exit Do
            End If
            If TypeOf pSourceElement Is IMapFrame Then
                pSourceMapFrame = pSourceElement
                ' This needs the layout to hold a map frame; if it has none, pDestMapFrame stays
                ' Nothing here.
                pDestMapFrame.Background = pSourceMapFrame.Background
                pDestMapFrame.Border = pSourceMapFrame.Border
                pDestElement = pDestMapFrame
                ' Giving the kept frame the template frame's geometry moves and resizes it to the
                ' template's position.
                pDestElement.Geometry = pSourceElement.Geometry
            Else
                If TypeOf pSourceElement Is IMapSurroundFrame Then
                    pSourceMapSurround = CType(pSourceElement, IMapSurroundFrame).MapSurround
                    ' Points the template's surround (a legend or scale bar, for example) at this
                    ' form's map instead of the template's map.
                    pSourceMapSurround.Map = m_pMap
                End If
                ' Source elements are added directly, at z-order position 0, rather than copied
                ' first.
                pDestGraphicsContainer.AddElement(pSourceElement, 0)
            End If
        Loop
        ' Closed only after all elements have been moved across to the destination layout.
        pMapDocument.Close()

    End Sub
End Class
