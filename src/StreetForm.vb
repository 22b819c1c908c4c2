' Finds where two named streets cross in a file geodatabase's street centerline segments, then
' pans the map to that crossing and flashes it. The host must call SetDataSource and
' SetScreenDisplay before Submit is clicked. Submit builds one where clause per street, opens a
' cursor over the first street's segments and keeps a spatial filter for the second street.
' FindNext walks that cursor and, for each segment, searches for a second-street segment that
' touches it, then passes both shapes to PanAndFlash. The cursor and filter stay in fields between
' clicks, so each Next click resumes after the last segment checked.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Public Class StreetForm

    ''' <summary>
    ''' Geodatabase path handed to OpenFromFile on every Submit.
    ''' </summary>
    Dim m_sDataSource As String
    Dim m_pScreenDisp As IScreenDisplay
    ''' <summary>
    ''' Reopened on each Submit and reused by FindNext for the second-street search.
    ''' </summary>
    Dim m_pFC As IFeatureClass
    Dim m_pSpatialRef As ISpatialReference
    ''' <summary>
    ''' Cursor over first-street segments, kept open across Next clicks. It is released and set to
    ''' Nothing when exhausted or when a new search starts.
    ''' </summary>
    Dim m_pFeatCursor As IFeatureCursor
    ''' <summary>
    ''' Its where clause selects the second street. FindNext replaces its geometry with each
    ''' first-street segment in turn.
    ''' </summary>
    Dim m_pSF As ISpatialFilter

    Public Sub SetDataSource(ByVal sPath As String)
        m_sDataSource = sPath
    End Sub

    Public Sub SetScreenDisplay(ByVal pScreenDisplay As IScreenDisplay)
        m_pScreenDisp = pScreenDisplay
    End Sub

    Private Sub StreetForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' The blank first entry lets a part be left out, because empty values add no condition to
        ' the where clause. The same list serves both prefixes and suffixes.
        Dim sPrefix() As Object = {"", "E", "N", "NE", "NW", "S", "SE", "SW", "W"}
        cbPrefix1.Items.AddRange(sPrefix)
        cbPrefix1.SelectedIndex = 0
        cbSuffix1.Items.AddRange(sPrefix)
        cbSuffix1.SelectedIndex = 0
        cbPrefix2.Items.AddRange(sPrefix)
        cbPrefix2.SelectedIndex = 0
        cbSuffix2.Items.AddRange(sPrefix)
        cbSuffix2.SelectedIndex = 0

        Dim sType() As Object = {"", "ALY", "AVE", "BLVD", "CIR", "COR", "CT", "CV", "DR", "FRK", "FWY", "HOLW", "HWY", _
            "JCT", "LN", "LOOP", "OVI", "PASS", "PIKE", "PKY", "PL", "PLZ", "PT", "RD", "RNCH", "ROW", "SPUR", "SQ", _
            "ST", "TRCE", "TRL", "VIA", "WAY", "WLK", "XING"}
        cbType1.Items.AddRange(sType)
        cbType1.SelectedIndex = 0
        cbType2.Items.AddRange(sType)
        cbType2.SelectedIndex = 0

        btnSubmit.Enabled = True
        btnNext.Enabled = False
    End Sub

    Private Sub btnSubmit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSubmit.Click

        ' The previous search's cursor is released, and Next stays disabled until a new match is
        ' found.
        If Not m_pFeatCursor Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(m_pFeatCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatCursor)
        m_pFeatCursor = Nothing
        btnNext.Enabled = False

        Dim sPrefix1 As String = cbPrefix1.Text
        Dim sName1 As String = tbName1.Text
        Dim sType1 As String = cbType1.Text
        Dim sSuffix1 As String = cbSuffix1.Text
        Dim bWildcardStreet1 As Boolean

        Dim sPrefix2 As String = cbPrefix2.Text
        Dim sName2 As String = tbName2.Text
        Dim sType2 As String = cbType2.Text
        Dim sSuffix2 As String = cbSuffix2.Text
        Dim bWildcardStreet2 As Boolean

        Dim sValue() As String
        Dim bWildcard() As Boolean

        Dim sFields() As String
        Dim sValues()() As String

        ' Only the two names are required; prefix, type and suffix may stay blank.
        If sName1 = "" Or sName2 = "" Then
            MsgBox("Mandatory field not populated.", MsgBoxStyle.Exclamation, "Error")
            Exit Sub

        Else
            ' A trailing asterisk asks for a prefix match, so it is stripped and the name is later
            ' compared with LIKE. A name of just "*" becomes empty and then adds no STREET_NAME
            ' condition at all.
            If sName1.EndsWith("*") Then
                sName1 = sName1.Substring(0, sName1.Length - 1)
                bWildcardStreet1 = True
            Else
                bWildcardStreet1 = False
            End If

            If sName2.EndsWith("*") Then
                sName2 = sName2.Substring(0, sName2.Length - 1)
                bWildcardStreet2 = True
            Else
                bWildcardStreet2 = False
            End If

            ' Each sFields index lines up with the same index in each inner sValues array.
            sFields = New String(3) {"PREFIX_DIRECTIONAL", "STREET_NAME", "STREET_TYPE", "STREET_DIRECTION_SUFFIX"}
            ReDim sValues(1)
            sValues(0) = New String(3) {sPrefix1, sName1, sType1, sSuffix1}
            sValues(1) = New String(3) {sPrefix2, sName2, sType2, sSuffix2}
            bWildcard = New Boolean(1) {bWildcardStreet1, bWildcardStreet2}
            sValue = New String(1) {"", ""}

            Windows.Forms.Cursor.Current = Cursors.WaitCursor

            Dim iStreet As Integer
            For iStreet = 0 To 1
                Dim iField As Integer
                For iField = 0 To 3
                    ' Example: prefix "N", name "MAIN*", type "ST" and a blank suffix give
                    ' PREFIX_DIRECTIONAL = 'N' AND STREET_NAME LIKE 'MAIN%' AND STREET_TYPE =
                    ' 'ST'. Doubling quotes turns O'NEIL into 'O''NEIL'.
                    If Not (sValues(iStreet)(iField) = "") Then
                        Dim sTemp As String
                        Dim sEscaped As String = sValues(iStreet)(iField).Replace("'", "''")
                        If sFields(iField) = "STREET_NAME" And bWildcard(iStreet) Then
                            sTemp = sFields(iField) & " LIKE '" & sEscaped & "%'"
                        Else
                            sTemp = sFields(iField) & " = '" & sEscaped & "'"
                        End If
                        If sValue(iStreet) = "" Then
                            sValue(iStreet) = sTemp
                        Else
                            sValue(iStreet) &= " AND " & sTemp
                        End If
                    End If
                Next
            Next

            Dim pWorkspaceFact As IWorkspaceFactory
            Dim pWorkspace As IWorkspace
            Dim pFeatWorkspace As IFeatureWorkspace
            pWorkspaceFact = New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass
            pWorkspace = pWorkspaceFact.OpenFromFile(m_sDataSource, 0)
            pFeatWorkspace = pWorkspace
            m_pFC = pFeatWorkspace.OpenFeatureClass("street_centerline_segment")

            Dim pQueryFilter As IQueryFilter = New QueryFilterClass
            pQueryFilter.WhereClause = sValue(0)

            ' No geometry is set here; FindNext sets it for each candidate segment.
            m_pSF = New SpatialFilterClass
            With m_pSF
                .GeometryField = "SHAPE"
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .WhereClause = sValue(1)
            End With

            ' A recycling cursor reuses one feature object for every row, which is why FindNext
            ' takes ShapeCopy rather than keeping Shape.
            m_pFeatCursor = m_pFC.Search(pQueryFilter, True)

            ' FindNext moves to the first crossing. If there is none, the cursor is freed at once,
            ' so Next can never run without a cursor.
            If FindNext() Then
                btnNext.Enabled = True
            Else
                MsgBox("Match not found.", MsgBoxStyle.Information, "Street Intersection")
                If System.Runtime.InteropServices.Marshal.IsComObject(m_pFeatCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatCursor)
                m_pFeatCursor = Nothing
            End If

        End If

        ' The empty-name branch exits before the wait cursor is set, so it never reaches this
        ' reset.
        Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    Private Sub btnNext_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNext.Click

        Windows.Forms.Cursor.Current = Cursors.WaitCursor

        ' Once the cursor is exhausted, Next is disabled, so FindNext is not called again on the
        ' released cursor.
        If Not FindNext() Then
            btnNext.Enabled = False
            MsgBox("No more features.", MsgBoxStyle.Information, "Street Intersection")
            If System.Runtime.InteropServices.Marshal.IsComObject(m_pFeatCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(m_pFeatCursor)
            m_pFeatCursor = Nothing
        End If

        Windows.Forms.Cursor.Current = Cursors.Default

    End Sub

    ''' <summary>
    ''' Returns True for the next first-street segment that intersects at least one second-street
    ''' segment, advancing m_pFeatCursor so repeated calls continue the scan. Segments with a null
    ''' or empty shape are skipped. Only the first intersecting second-street feature found for each
    ''' segment is used.
    ''' </summary>
    Private Function FindNext() As Boolean

        FindNext = False

        Dim bFeatFound As Boolean = False
        Dim pFeature As IFeature
        Dim pFeat2 As IFeature
        Dim pFeatCursor2 As IFeatureCursor
        Dim pShape1 As IGeometry
        Dim pShape2 As IGeometry

        Do
            pFeature = m_pFeatCursor.NextFeature

            If pFeature Is Nothing Then
                Exit Do
            ElseIf pFeature.Shape Is Nothing Then
                Continue Do
            Else
                ' The copy stays valid after the recycling cursor moves on.
                pShape1 = pFeature.ShapeCopy
                If pShape1.IsEmpty Then Continue Do

                m_pSF.Geometry = pShape1
                pFeatCursor2 = m_pFC.Search(m_pSF, True)
                pFeat2 = pFeatCursor2.NextFeature
                ' Only the first hit matters, so the inner cursor is released straight away,
                ' before moving to the next segment.
                If System.Runtime.InteropServices.Marshal.IsComObject(pFeatCursor2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor2)
                pFeatCursor2 = Nothing
                If Not pFeat2 Is Nothing Then
                    pShape2 = pFeat2.ShapeCopy
                    PanAndFlash(pShape1, pShape2)
                    bFeatFound = True
                    Exit Do
                End If

            End If

        Loop

        FindNext = bFeatFound

    End Function

    ''' <summary>
    ''' Centres the view on the crossing point only if it lies outside the displayed extent, then
    ''' flashes that point.
    ''' </summary>
    Private Sub PanAndFlash(ByVal pShape1 As IGeometry, ByVal pShape2 As IGeometry)

        Dim pTopOp As ITopologicalOperator

        pTopOp = pShape1
        ' A zero-dimension intersect gives a single point or several points. Several points occur
        ' when two segments cross more than once.
        Dim pGeom As IGeometry = pTopOp.Intersect(pShape2, esriGeometryDimension.esriGeometry0Dimension)   'point intersect

        Dim pPoint As IPoint

        If pGeom.GeometryType = esriGeometryType.esriGeometryPoint Then
            pPoint = pGeom
        Else
            ' With several points, the centre of their envelope is used. Example: points (0,0) and
            ' (10,4) give (5,2).
            Dim pEnv As IEnvelope = pGeom.Envelope
            pPoint = New Point
            pPoint.X = (pEnv.XMin + pEnv.XMax) / 2
            pPoint.Y = (pEnv.YMin + pEnv.YMax) / 2
        End If

        Dim pFlash As New FlashGeometryClass
        Dim pDispTrans As IDisplayTransformation = m_pScreenDisp.DisplayTransformation
        Dim pEnvp As IEnvelope = pDispTrans.FittedBounds

        ' FittedBounds is the extent currently shown, so a point already on screen is flashed
        ' without panning.
        If pPoint.X < pEnvp.XMin Or pPoint.X > pEnvp.XMax Or pPoint.Y < pEnvp.YMin Or pPoint.Y > pEnvp.YMax Then
            pEnvp = pDispTrans.VisibleBounds
            ' CenterAt moves the extent without resizing it, so the map scale stays the same.
            pEnvp.CenterAt(pPoint)
            pDispTrans.VisibleBounds = pEnvp
            ' The full redraw and DoEvents let the panned map paint before the flash, so the flash
            ' is not drawn over the old view.
            Call m_pScreenDisp.Invalidate(Nothing, True, esriScreenCache.esriNoScreenCache)
            System.Windows.Forms.Application.DoEvents()
        End If

        pFlash.FlashShape(m_pScreenDisp, pPoint)

    End Sub

End Class
