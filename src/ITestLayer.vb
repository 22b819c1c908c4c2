' Contract for handing the layer a page layout and network trace results, checking for results,
' and clearing them.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto

Public Interface ITestLayer
    Sub SetPageLayout(ByVal pPageLayout As IPageLayout)
    Sub SetResults(ByVal pGeomNet As IGeometricNetwork, ByVal pEdges As ILongArray, ByVal pJunctions As ILongArray)
    Function HasResults() As Boolean
    Sub ClearResults()
End Interface
