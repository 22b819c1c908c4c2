' A toolbar form that either serves a host window found by its title or runs on its own, and
' drives map-editing and network-tracing tools against one file geodatabase. StartUp looks for the
' host window; when one is found, commands arrive later as WM_USER messages, and WndProc passes
' their wParam codes to ProcessCommand. Otherwise the form shows itself, and its buttons call the
' same helpers. The Set methods supply the screen display, spatial reference, page layout and
' layer, and most tools do nothing useful until the screen display is set. The point and line
' tools track a shape, collect attributes in EditForm and store a feature, while the trace walks
' the geometric network and lists the premises it reaches.
Option Explicit On 

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports System.Runtime.InteropServices

''' <summary>
'''   The UI for the TestLayer menu items.
''' </summary>
''' <remarks>
''' </remarks>
Public Class TestForm

#Region "Class Instance Declarations"
    ''' <summary>
    ''' The class name is passed as null, so FindWindow matches on the window title alone, and it
    ''' returns zero when no such window exists.
    ''' </summary>
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Overloads Shared Function FindWindow( _
        ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

    ''' <summary>
    ''' PostMessage queues the message and returns at once, so its result only reports whether the
    ''' message was queued, not whether the receiver handled it.
    ''' </summary>
    Private Declare Auto Function PostMessage Lib "user32.dll" ( _
        ByVal hWnd As IntPtr, ByVal Msg As UInt32, _
        ByVal wParam As IntPtr, ByVal lParam As IntPtr) As Boolean

    ' The WM_USER constant value declaration (reported as 0x400)
    Private Const WM_USER As Int32 = &H400

    Private m_sProjPath As String = "c:\apps\ARDemo"
    ''' <summary>
    ''' This value is built from m_sProjPath when the field is initialized, so changing m_sProjPath
    ''' later does not move it. Every workspace opened in this class uses this path.
    ''' </summary>
    Private m_sFileGDB As String = m_sProjPath & "\Parks.gdb"

    ' Store references to the extension objects which are passed in.
    Private m_pScreenDisp As IScreenDisplay
    Private m_pPageLayout As IPageLayout
    ''' <summary>
    ''' Zero means the form runs on its own. StartUp sets this only when the host window is found,
    ''' and SetScreenDisplay checks it to choose between notifying the host and enabling the
    ''' buttons.
    ''' </summary>
    Private m_hArWnd As IntPtr = IntPtr.Zero
    Private m_pSpatialRef As ISpatialReference
    ''' <summary>
    ''' Set by SetLayer. It receives trace results in GetPremises and clears them in DoNetworkTrace.
    ''' </summary>
    Private m_pTestLayer As ITestLayer

    ' Handles to open forms
    Private m_GPSForm As GPSForm
    Private m_StreetForm As StreetForm

    ' Current digitized feature types...
    Private Enum FeatureType
        None
        Point
        Line
    End Enum

    Private Structure Rect
        Public Left As Integer
        Public Top As Integer
        Public Right As Integer
        Public Bottom As Integer
    End Structure

    ''' <summary>
    ''' The add buttons set this, and the next left mouse-down resets it to None, so each button
    ''' press captures at most one shape.
    ''' </summary>
    Private m_FeatureType As FeatureType = FeatureType.None

    ''' <summary>
    ''' GetAttributes fills m_sType and m_sComment, and AddFeature reads them straight after.
    ''' m_sType holds the coded domain value, not the description shown to the user.
    ''' </summary>
    Private m_sType As String
    Private m_sComment As String
    ''' <summary>
    ''' When True, the next trace request clears the shown results instead of tracing again.
    ''' SetLayer seeds it from the layer's HasResults.
    ''' </summary>
    Private m_bClearTrace As Boolean = False
    Private m_PlotForm As PlotForm


#End Region

    Public Sub New()
        MyBase.New()

        '
        ' Required for Windows Form Designer support
        '
        InitializeComponent()


    End Sub

    ''' <summary>
    ''' Call this once after construction. If the titled window exists, the form stays hidden and
    ''' only receives messages. Any exception from the lookup is treated as no host window.
    ''' </summary>
    Public Sub StartUp()
        Dim strText As String = "Test Application"
        Dim AppHWnd As IntPtr = IntPtr.Zero
        Try
            AppHWnd = FindWindow(vbNullString, strText)
        Catch f As System.Exception
            AppHWnd = IntPtr.Zero
        End Try

        If Not AppHWnd.Equals(IntPtr.Zero) Then
            m_hArWnd = AppHWnd
        Else
            Me.Show()
        End If

    End Sub

    ''' <summary>
    ''' With a host, this posts WM_USER with wParam 10 and this form's handle in lParam, which gives
    ''' the host a window to send commands to. Reading Me.Handle creates the handle if it does not
    ''' exist yet.
    ''' </summary>
    Public Sub SetScreenDisplay(ByVal pSD As IScreenDisplay)
        m_pScreenDisp = pSD

        If m_hArWnd <> IntPtr.Zero Then
            Dim wParam As New IntPtr(10)
            Dim lParam As IntPtr = Me.Handle
            Dim bResult As Boolean = PostMessage(m_hArWnd, WM_USER, wParam, lParam)
            If Not bResult Then
                MsgBox("Error posting message", MsgBoxStyle.Exclamation)
            End If
        Else
            'If this object does not currently have an associated ArcMap instance...
            If Me.Created Then
                btnGPS.Enabled = True
                btnLocateIntersection.Enabled = True
                btnAddPoint.Enabled = True
                btnAddLine.Enabled = True
                btnNetworkTrace.Enabled = True
                btnLayout.Enabled = True
            End If
        End If
    End Sub
    Public Sub SetSpatialReference(ByVal pSR As ISpatialReference)
        m_pSpatialRef = pSR
    End Sub
    ''' <summary>
    ''' pLayer must not be Nothing, because HasResults is read immediately.
    ''' </summary>
    Public Sub SetLayer(ByVal pLayer As ITestLayer)
        m_pTestLayer = pLayer
        m_bClearTrace = m_pTestLayer.HasResults
    End Sub
    Public Sub SetPageLayout(ByVal pPageLayout As IPageLayout)
        m_pPageLayout = pPageLayout
    End Sub

    ''' <summary>
    ''' Only the GPS form gets its own ShutDown call; the street and plot forms are just hidden. The
    ''' layer reference is kept. Command 99 also reaches here.
    ''' </summary>
    Public Sub ShutDown()
        If Not (m_GPSForm Is Nothing) Then
            m_GPSForm.ShutDown()
            If m_GPSForm.Visible Then
                m_GPSForm.Hide()
            End If
            m_GPSForm = Nothing
        End If
        If Not (m_StreetForm Is Nothing) Then
            If m_StreetForm.Visible Then
                m_StreetForm.Hide()
            End If
            m_StreetForm = Nothing
        End If
        If Not (m_PlotForm Is Nothing) Then
            If m_PlotForm.Visible Then
                m_PlotForm.Hide()
            End If
            m_PlotForm = Nothing
        End If
        m_pScreenDisp = Nothing
        m_pSpatialRef = Nothing
        m_pPageLayout = Nothing
        System.GC.Collect()
    End Sub

    ''' <summary>
    ''' Every WM_USER message is treated as a command, with wParam as the code and lParam as the
    ''' option. The Byte that ProcessCommand returns is discarded here.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef m As System.Windows.Forms.Message)
        If m.Msg = WM_USER Then
            Dim iCmd As Int32 = m.WParam.ToInt32()
            Dim iOpt As Int32 = m.LParam.ToInt32()

            Call ProcessCommand(iCmd, iOpt)
        Else
            Call MyBase.WndProc(m)

        End If
    End Sub

#Region "Toolbar Click Handlers"
    ''' <summary>
    ''' The buttons come up enabled only if SetScreenDisplay ran before the form loaded.
    ''' </summary>
    Private Sub TestForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim bEnable As Boolean = (Not (m_pScreenDisp Is Nothing))
        btnGPS.Enabled = bEnable
        btnLocateIntersection.Enabled = bEnable
        btnAddPoint.Enabled = bEnable
        btnAddLine.Enabled = bEnable
        btnNetworkTrace.Enabled = bEnable
        btnLayout.Enabled = bEnable
        ' Under Mono a form without a control box loses a title bar's height from its client area and opens as a sliver; now that the window exists, fit it to the tool strip again, as designed.
        Me.ClientSize = ToolStrip1.Size
    End Sub
    Private Sub btnGPS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnGPS.Click
        Call ActivateGPSForm()
    End Sub
    Private Sub btnLocateIntersection_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLocateIntersection.Click
        Call ActivateStreetForm()
    End Sub
    Private Sub btnAddPoint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddPoint.Click
        If (m_pScreenDisp Is Nothing) Then Return
        m_FeatureType = FeatureType.Point
        ' Capturing the mouse routes the next click anywhere to this form, and TestForm_MouseDown
        ' then starts tracking.
        Me.Capture = True
        Me.Cursor = Cursors.Cross
    End Sub
    Private Sub btnAddLine_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddLine.Click
        If (m_pScreenDisp Is Nothing) Then Return
        m_FeatureType = FeatureType.Line
        Me.Capture = True
        Me.Cursor = Cursors.Cross
    End Sub
    Private Sub btnNetworkTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnNetworkTrace.Click
        Call DoNetworkTrace()
    End Sub
    Private Sub btnLayout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLayout.Click
        Call ActivatePlotForm()
    End Sub

    ''' <summary>
    ''' A click does nothing unless a tool is armed, a display is set and the left button is used.
    ''' CaptureShape blocks until the user finishes or cancels, and the tool is disarmed either way.
    ''' DoEvents lets pending messages run before the form is reactivated.
    ''' </summary>
    Private Sub TestForm_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown
        If m_FeatureType = FeatureType.None Then Return
        If m_pScreenDisp Is Nothing Then Return
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        Dim pShape As IGeometry = CaptureShape(m_FeatureType)
        If Not (pShape Is Nothing) Then
            AddFeature(pShape, m_FeatureType)
        End If
        m_FeatureType = FeatureType.None
        Me.Cursor = Cursors.Default
        Me.Capture = False
        Application.DoEvents()
        Me.Activate()
    End Sub
    Private Sub TestForm_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove
        ' Reactivating on every move keeps this form active while the pointer is over it.
        Me.Activate()
    End Sub
#End Region

#Region "ProcessCommand"
    ''' <summary>
    ''' The return value is 1 only when a point or line capture yields no shape, and 0 otherwise,
    ''' including for unknown codes, which do nothing. iOpt is not used. For example, code 40 tracks
    ''' a line and then stores it in gps_line.
    ''' </summary>
    Private Function ProcessCommand(ByVal iCmd As Integer, ByVal iOpt As Integer) As Byte
        Dim eFeature As FeatureType
        Dim pShape As IGeometry
        Select Case iCmd

            Case 10
                'Show GPS Form
                Call ActivateGPSForm()
            Case 20
                'Show Locate Street Form
                Call ActivateStreetForm()
            Case 30, 40
                'Add Point, Add Line
                If iCmd = 30 Then
                    eFeature = FeatureType.Point
                Else
                    eFeature = FeatureType.Line
                End If
                pShape = CaptureShape(eFeature)
                If pShape Is Nothing Then Return 1
                AddFeature(pShape, eFeature)
            Case 50
                'Trace Network
                DoNetworkTrace()
            Case 60
                'Show Layout Form
                ActivatePlotForm()
            Case 99
                ShutDown()


        End Select

        Return 0
    End Function
#End Region

#Region "ActivateForm"
    ''' <summary>
    ''' An instance is reused while its window exists; once the window has been closed, Created is
    ''' False and a new form replaces it. The display, spatial reference and data source are applied
    ''' again on each call, so the latest host objects are used.
    ''' </summary>
    Private Sub ActivateGPSForm()
        If m_GPSForm Is Nothing Then
            m_GPSForm = New GPSForm
        ElseIf Not (m_GPSForm.Created) Then
            m_GPSForm = Nothing
            System.GC.Collect()
            m_GPSForm = New GPSForm
        End If
        m_GPSForm.SetDisplay(m_pScreenDisp)
        m_GPSForm.SetSpatialRef(m_pSpatialRef)
        m_GPSForm.SetDataSource(m_sFileGDB)
        m_GPSForm.Show()
    End Sub
    Private Sub ActivateStreetForm()
        If m_StreetForm Is Nothing Then
            m_StreetForm = New StreetForm
        ElseIf Not (m_StreetForm.Created) Then
            m_StreetForm = Nothing
            System.GC.Collect()
            m_StreetForm = New StreetForm
        End If
        m_StreetForm.SetDataSource(m_sFileGDB)
        m_StreetForm.SetScreenDisplay(m_pScreenDisp)
        m_StreetForm.Show()
    End Sub

#End Region

#Region "Mouse Manipulation"

    ''' <summary>
    ''' Track a new point or line which the user digitizes on the map.
    ''' </summary>
    ''' <remarks></remarks>
    Private Function CaptureShape(ByVal opt As FeatureType) As IGeometry
        ' A point tool gets a rubber point; any other type gets a rubber line. TrackNew waits on
        ' the screen display until the user finishes digitizing. A null or empty result becomes
        ' Nothing, so callers skip storing.
        Dim pRB As IRubberBand = Nothing
        Dim pShape As IGeometry = Nothing

        If opt = FeatureType.Point Then
            pRB = New RubberPointClass
        Else
            pRB = New RubberLineClass
        End If

        pShape = pRB.TrackNew(m_pScreenDisp, Nothing)
        If pShape Is Nothing Then Return Nothing
        If pShape.IsEmpty Then Return Nothing

        Return pShape
    End Function
#End Region

#Region "Capture Attributes"

    ''' <summary>
    ''' Repeated presses alternate: trace, then clear. Clearing happens only when a layer is set, so
    ''' with no layer every press traces. The flag becomes True after GetPremises even if that
    ''' method returned early.
    ''' </summary>
    Private Sub DoNetworkTrace()
        If m_bClearTrace And Not (m_pTestLayer Is Nothing) Then
            m_pTestLayer.ClearResults()
            m_bClearTrace = False
            Exit Sub
        End If
        Call GetPremises()
        m_bClearTrace = True
    End Sub

    Private Sub ActivatePlotForm()
        If m_PlotForm Is Nothing Then
            m_PlotForm = New PlotForm
        ElseIf Not (m_PlotForm.Created) Then
            m_PlotForm = Nothing
            System.GC.Collect()
            m_PlotForm = New PlotForm
        End If
        m_PlotForm.SetLayout(m_pPageLayout)
        m_PlotForm.Show()
    End Sub


    ''' <summary>
    ''' Create a feature in the proper geodatabase feature class,.
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub AddFeature(ByVal pShape As IGeometry, ByVal opt As FeatureType)
        ' Attributes are requested before CreateFeature, so a cancelled dialog leaves the feature
        ' class untouched. The workspace is opened again on every call, and the point or line
        ' class is chosen by opt.
        Dim bContinue As Boolean
        Dim iIndex As Integer
        Dim dCreateDate As Date
        Dim strCreateDate As String
        Dim strCodeCreateDate As String
        Dim strCodeUserID As String
        Dim pFClassFeat As IFeatureClass
        Dim pFeature As IFeature
        Dim pFeatWS As IFeatureWorkspace
        Dim pWorkspace As IWorkspace
        Dim pWSFact As IWorkspaceFactory
        Dim strFClass As String

        If opt = FeatureType.Point Then
            strFClass = "gps_point"
        Else
            strFClass = "gps_line"
        End If

        pWSFact = New FileGDBWorkspaceFactoryClass
        pWorkspace = pWSFact.OpenFromFile(m_sFileGDB, 0)
        pFeatWS = CType(pWorkspace, IFeatureWorkspace)
        pFClassFeat = pFeatWS.OpenFeatureClass(strFClass)

        bContinue = GetAttributes(pFClassFeat)

        If Not bContinue Then
            Return
        End If

        'add Feature
        pFeature = pFClassFeat.CreateFeature
        pFeature.Shape = pShape


        'stamp type
        iIndex = pFClassFeat.FindField("type")
        pFeature.Value(iIndex) = m_sType

        'stamp comment
        iIndex = pFClassFeat.FindField("address")
        pFeature.Value(iIndex) = m_sComment

        'stamp code in placement_code
        iIndex = pFClassFeat.FindField("placement_code")
        ' One timestamp feeds both placement_code and source_date. The code is the login name, a
        ' colon, then six digits of month, day and two-digit year, with no separators.
        dCreateDate = Now
        strCreateDate = Format(dCreateDate, "MMddyy")
        strCodeUserID = Environ("USERNAME")
        strCodeCreateDate = strCodeUserID & ":" & strCreateDate
        pFeature.Value(iIndex) = strCodeCreateDate

        'stamp data-source
        iIndex = pFClassFeat.FindField("data_source")
        pFeature.Value(iIndex) = "ArcReader Field App"

        'stamp today's date into source_date
        iIndex = pFClassFeat.FindField("source_date")
        pFeature.Value(iIndex) = dCreateDate

        ' Store writes the row. The COM references are dropped and a collection is forced before
        ' the redraw, and invalidating every screen cache makes the new feature draw.
        pFeature.Store()
        pFeature = Nothing
        pFClassFeat = Nothing
        pFeatWS = Nothing
        pWorkspace = Nothing
        pWSFact = Nothing
        System.GC.Collect()

        'refresh the display
        m_pScreenDisp.Invalidate(Nothing, True, esriScreenCache.esriAllScreenCaches)
    End Sub

    ''' <summary>
    ''' Names and codes from the type field's domain are kept in two parallel lists by index. If the
    ''' user picks the name at index 2, m_sType becomes the code at index 2. With duplicate names
    ''' the first match wins. The result is True only for an OK dialog whose choice matches a domain
    ''' name.
    ''' </summary>
    Private Function GetAttributes(ByVal pFC As IFeatureClass) As Boolean
        Dim intIndex, iTypeFieldIndex, intTypeCount As Integer
        Dim pTypeDomain As ICodedValueDomain
        Dim pField As IField
        Dim pFields As IFields
        Dim strValue As String

        Dim pTypeNameList As IStringArray = New StrArrayClass
        Dim pTypeValueList As IStringArray = New StrArrayClass
        'Get List of Types for AttForm tbxType dropdown
        pFields = pFC.Fields

        iTypeFieldIndex = pFields.FindField("type")
        pField = pFields.Field(iTypeFieldIndex)
        ' The type field must carry a coded-value domain, because the cast and CodeCount depend on
        ' it.
        pTypeDomain = CType(pField.Domain, ICodedValueDomain)   'returns whole set of domains for a field
        intTypeCount = pTypeDomain.CodeCount


        'Put the code values into one collection and the descriptions into 
        ' another.  These two lists could easily be combined into an array of structures
        ' to also store the type's character as the scale factor.
        For intIndex = 0 To intTypeCount - 1
            pTypeNameList.Add(pTypeDomain.Name(intIndex))
            pTypeValueList.Add(CStr(pTypeDomain.Value(intIndex)))
        Next

        ' Clearing these first means a cancel or an unmatched choice returns False with empty
        ' values.
        m_sType = ""
        m_sComment = ""

        'fill the form
        Dim pEditForm As EditForm = New EditForm
        pEditForm.SetTypeList(pTypeNameList)

        Dim dlgResult As DialogResult = pEditForm.ShowDialog()

        'show the form
        If dlgResult <> Windows.Forms.DialogResult.OK Then
            pEditForm.Dispose()
            Return False
        End If

        'next line must be executed after the form has been closed 
        strValue = pEditForm.GetTypeValue()
        m_sComment = pEditForm.GetCommentValue()
        pEditForm.Dispose()

        For intIndex = 0 To intTypeCount - 1
            'If the type value is what they've selected,...
            If strValue = pTypeNameList.Element(intIndex) Then
                'save the values into module-level variables
                m_sType = pTypeValueList.Element(intIndex)
                Exit For
            End If
        Next

        Return (m_sType <> "")
    End Function


    ''' <summary>
    ''' Runs a depth-first walk from the junction of the first station feature. It collects every
    ''' reached edge and junction for the layer, and it stops descending at service-point junctions,
    ''' whose object IDs feed a premise-table query.
    ''' </summary>
    Private Sub GetPremises()
        Dim bBackwards As Boolean
        Dim hVisitedEdges As New Hashtable
        Dim iCount, iEdge, iToOID, iEdgeEID As Integer
        Dim iToFCID, iToJunction, iToSubID, iSourceEID As Integer
        Dim iStationFCID, iSPFCID, iPremNumIndex As Integer
        Dim iStationOID As Integer
        Dim strFilter, strPremises As String
        Dim vValue, vNULL As Object
        Dim lEdgeList, lJunctionList As ILongArray
        Dim pPCursor As ICursor
        Dim pFeatCursor As IFeatureCursor
        Dim pFStar As IForwardStar
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pGeoNetwork As IGeometricNetwork
        Dim pFeat As IFeature
        Dim pNetClass As INetworkClass
        Dim pNetElements As INetElements
        Dim pNetwork As INetwork
        Dim pPremiseTable As ITable
        Dim pQFilter As IQueryFilter
        Dim pRow As IRow
        Dim pServicePtNFC As IFeatureClass
        Dim pStationNFC As IFeatureClass
        Dim pWorkspace As IWorkspace
        Dim pWSFact As IWorkspaceFactory
        Dim strPremNum As String


        If m_pScreenDisp Is Nothing Then Return

        'We have to use both direction forward and backward from the starting
        ' point to be certain we trace all directions from this point.

        pWSFact = New FileGDBWorkspaceFactoryClass
        pWorkspace = pWSFact.OpenFromFile(m_sFileGDB, 0)
        pFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)

        pStationNFC = pFeatureWorkspace.OpenFeatureClass("station")
        pServicePtNFC = pFeatureWorkspace.OpenFeatureClass("service_point")
        pPremiseTable = pFeatureWorkspace.OpenTable("premise")

        pNetClass = CType(pStationNFC, INetworkClass)
        pGeoNetwork = pNetClass.GeometricNetwork
        pNetwork = pGeoNetwork.Network

        'Get our starting network feature from the first feature in the 
        ' network class
        pFeatCursor = pStationNFC.Search(Nothing, True)
        pFeat = pFeatCursor.NextFeature

        iStationFCID = pStationNFC.FeatureClassID
        iStationOID = pFeat.OID
        If System.Runtime.InteropServices.Marshal.IsComObject(pFeatCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatCursor)
        iSPFCID = pServicePtNFC.FeatureClassID

        vNULL = Nothing

        'setup forward star object that we will use to change directions
        ' for our trace.
        lJunctionList = New LongArray
        lEdgeList = New LongArray

        ' With no weights passed, adjacency is found over the network without element weights.
        pFStar = pNetwork.CreateForwardStar(False, Nothing, Nothing, Nothing, Nothing)
        pNetElements = CType(pNetwork, INetElements)

        iSourceEID = pNetElements.GetEID(iStationFCID, iStationOID, 0, _
           esriElementType.esriETJunction)

        strPremNum = ""

        ' An explicit stack of junction EIDs drives the walk.
        Dim pStack As New Stack
        pStack.Push(iSourceEID)

        Do While pStack.Count <> 0

            iSourceEID = CType(pStack.Pop(), Integer)

            'Find edges adjacent to the current junction
            pFStar.FindAdjacent(0, iSourceEID, iCount)

            For iEdge = 0 To iCount - 1
                ' QueryAdjacentEdge and QueryAdjacentJunction index into the last FindAdjacent
                ' result, so this inner loop must finish before the next junction is popped.
                pFStar.QueryAdjacentEdge(iEdge, iEdgeEID, bBackwards, vNULL)

                ' An edge is seen again from its far end. Marking it stops the walk from going
                ' back, and it also ends cycles. A junction pushed twice finds all its edges
                ' already marked.
                If hVisitedEdges.ContainsKey(iEdgeEID) Then Continue For

                hVisitedEdges.Add(iEdgeEID, 0)

                lEdgeList.Add(iEdgeEID)

                'Find the junctions adjacent to the current edge
                pFStar.QueryAdjacentJunction(iEdge, iToJunction, vNULL)
                ' The far junction is added for every new edge, so a junction that ends several
                ' edges appears once per edge. The start junction is added only if some edge leads
                ' back to it.
                lJunctionList.Add(iToJunction)
                pNetElements.QueryIDs(iToJunction, esriElementType.esriETJunction, _
                    iToFCID, iToOID, iToSubID)

                ' Service-point junctions are not pushed, so the walk ends there. If OIDs 4 and 9
                ' are reached, strPremNum becomes "4, 9".
                If iToFCID = iSPFCID Then
                    'Build a list of service point IDs for the IN query
                    If strPremNum = "" Then
                        strPremNum = CStr(iToOID)
                    Else
                        strPremNum = strPremNum & ", " & CStr(iToOID)
                    End If
                Else
                    'Push the junctions adjacent to the current edge on to
                    ' the stack to be searched
                    pStack.Push(iToJunction)
                End If

            Next iEdge
        Loop

        'Check whether we found anything.
        iCount = lJunctionList.Count + lEdgeList.Count
        ' The count is zero only when the start junction has no edges.
        If iCount = 0 Then
            MsgBox("No trace results.")
            Exit Sub
        End If

        If Not (m_pTestLayer Is Nothing) Then
            ' Results go to the layer before the service-point check, so the trace is shown even
            ' when no service points are reached.
            m_pTestLayer.SetResults(pGeoNetwork, lEdgeList, lJunctionList)
        End If


        If strPremNum = "" Then
            MsgBox("No service points found.")
            Exit Sub
        End If

        ' OIDs are integers, so the IN list needs no quoting; for example "service_point_id IN (
        ' 4, 9 )".
        strFilter = "service_point_id IN ( " & strPremNum & " )"

        pQFilter = New QueryFilterClass
        pQFilter.WhereClause = strFilter

        ' A recycling cursor is enough because each value is read before the next NextRow call.
        ' Null premise numbers are skipped.
        pPCursor = pPremiseTable.Search(pQFilter, True)
        iPremNumIndex = pPCursor.FindField("premise_number")
        strPremises = ""

        Do While True
            pRow = pPCursor.NextRow
            If pRow Is Nothing Then Exit Do
            vValue = pRow.Value(iPremNumIndex)
            If IsDBNull(vValue) Then Continue Do
            If strPremises = "" Then
                strPremises = CStr(vValue)
            Else
                ' Premise numbers are joined one per line for the message box.
                strPremises = strPremises & vbCrLf & vValue
            End If
        Loop
        If System.Runtime.InteropServices.Marshal.IsComObject(pPCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pPCursor)

        If strPremises = "" Then
            MsgBox("No premises found.")
            Exit Sub
        End If

        strPremises = "PREMISES:" & vbCrLf & strPremises

        MsgBox(strPremises)

    End Sub

#End Region
End Class
