' Stand-in for the GIS host's object model (namespaces Geodatabase and DataSourcesGDB): only what
' TestLayer and the host stand-in call.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
    End Enum

    Public Enum esriElementType
        esriETJunction = 1
        esriETEdge = 2
    End Enum

    Public Interface IWorkspace
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(Name As String) As IFeatureClass
        Function OpenTable(Name As String) As ITable
    End Interface

    Public Interface IWorkspaceFactory
        Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
        Property Geometry As IGeometry
    End Interface

    Public Interface IDomain
    End Interface

    Public Interface ICodedValueDomain
        Inherits IDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Name(index As Integer) As String
        ReadOnly Property Value(index As Integer) As Object
    End Interface

    Public Interface IField
        ReadOnly Property Domain As IDomain
    End Interface

    Public Interface IFields
        ReadOnly Property Field(index As Integer) As IField
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface IRow
        ReadOnly Property OID As Integer
        Property Value(index As Integer) As Object
        Sub Store()
    End Interface

    Public Interface IFeature
        Inherits IRow
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function FindField(Name As String) As Integer
        Function Search(filter As IQueryFilter, Recycling As Boolean) As ICursor
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property Fields As IFields
        ReadOnly Property FeatureClassID As Integer
        Function FindField(Name As String) As Integer
        Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
        Function CreateFeature() As IFeature
    End Interface

    Public Interface INetworkClass
        ReadOnly Property GeometricNetwork As IGeometricNetwork
    End Interface

    Public Interface IGeometricNetwork
        ReadOnly Property Network As INetwork
        ReadOnly Property GeometryForEdgeEID(edgeEID As Integer) As IGeometry
        ReadOnly Property GeometryForJunctionEID(junctionEID As Integer) As IGeometry
    End Interface

    Public Interface INetwork
        Function CreateForwardStar(isDirected As Boolean, junctionWeight As Object, fromToEdgeWeight As Object, toFromEdgeWeight As Object, adjustment As Object) As IForwardStar
    End Interface

    Public Interface INetElements
        Function GetEID(userClassID As Integer, userID As Integer, userSubID As Integer, elementType As esriElementType) As Integer
        Sub QueryIDs(eid As Integer, elementType As esriElementType, ByRef userClassID As Integer, ByRef userID As Integer, ByRef userSubID As Integer)
    End Interface

    Public Interface IForwardStar
        Sub FindAdjacent(adjacentEdgeEID As Integer, junctionEID As Integer, ByRef adjacentEdgeCount As Integer)
        Sub QueryAdjacentEdge(index As Integer, ByRef edgeEID As Integer, ByRef reverseOrientation As Boolean, ByRef edgeWeightValue As Object)
        Sub QueryAdjacentJunction(index As Integer, ByRef junctionEID As Integer, ByRef junctionWeightValue As Object)
    End Interface

    ' The classes: a file geodatabase is a folder holding gdb.xml, a DataSet with inline schema. Each
    ' DataTable is a table or feature class (OBJECTID is the OID, SHAPE holds WKT); a column's
    ' ExtendedProperties("domain") = "1=A;2=B" is its coded value domain; a table's
    ' ExtendedProperties("network") = "junction" or "edge" puts it in the geometric network.

    Public Class QueryFilterClass
        Implements IQueryFilter
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
    End Class

    Public Class SpatialFilterClass
        Implements ISpatialFilter
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
    End Class

    ''' <summary>Shapes as WKT: POINT (x y), LINESTRING (x y, ...), POLYGON ((x y, ..., x y)).</summary>
    Friend Module Wkt
        Private s_SR As ISpatialReference
        Private ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture

        ''' <summary>A fresh geometry in WGS84, or Nothing for a null shape.</summary>
        Function Parse(s As Object) As IGeometry
            If s Is Nothing OrElse IsDBNull(s) Then Return Nothing
            ' Every parsed shape is given WGS84, whatever the data holds, whereas ArcObjects
            ' returns a feature's geometry in its feature class's own spatial reference.
            If s_SR Is Nothing Then s_SR = CType(New SpatialReferenceEnvironment, ISpatialReferenceFactory).CreateGeographicCoordinateSystem(esriSRGeoCSType.esriSRGeoCS_WGS1984)
            Dim t As String = s, i As Integer = t.IndexOf("("c)
            Dim pts As New List(Of IPoint)
            For Each xy As String In t.Substring(i).Replace("(", "").Replace(")", "").Split(","c)
                Dim v() As String = xy.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim p As IPoint = New Point
                p.PutCoords(Double.Parse(v(0), Inv), Double.Parse(v(1), Inv))
                p.SpatialReference = s_SR
                pts.Add(p)
            Next
            Dim g As PointList
            Select Case t.Substring(0, i).Trim().ToUpperInvariant()
                Case "POINT" : Return pts(0)
                Case "POLYGON"
                    g = New Polygon
                    If pts.Count > 1 AndAlso XY(pts(0)) = XY(pts(pts.Count - 1)) Then pts.RemoveAt(pts.Count - 1)
                Case Else : g = New Polyline
            End Select
            For Each p As IPoint In pts
                g.AddPoint(p)
            Next
            g.SpatialReference = s_SR
            Return g
        End Function

        ''' <summary>The WKT of a geometry, DBNull for Nothing or no points.</summary>
        Function Format(g As IGeometry) As Object
            If g Is Nothing Then Return DBNull.Value
            If TypeOf g Is IPoint Then Return "POINT (" & XY(g) & ")"
            Dim pts = CType(g, GeometryBase).Vertices().Select(Function(p) XY(p)).ToList()
            If pts.Count = 0 Then Return DBNull.Value
            Select Case g.GeometryType
                Case esriGeometryType.esriGeometryPolygon
                    Return "POLYGON ((" & String.Join(", ", pts) & "))"
            End Select
            Return "LINESTRING (" & String.Join(", ", pts) & ")"
        End Function

        Private Function XY(p As IPoint) As String
            Return p.X.ToString("R", Inv) & " " & p.Y.ToString("R", Inv)
        End Function
    End Module

    Friend Class GdbWorkspace
        Implements IWorkspace, IFeatureWorkspace
        Friend ReadOnly Data As New DataSet
        Private ReadOnly m_File As String
        Private ReadOnly m_Classes As New Dictionary(Of String, GdbTable)(StringComparer.OrdinalIgnoreCase)
        Private m_Net As GdbNetwork

        Sub New(folder As String)
            m_File = IO.Path.Combine(folder, "gdb.xml")
            Data.ReadXml(m_File, XmlReadMode.ReadSchema)
        End Sub

        Public Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim t As GdbTable = Open(Name)
            If Not t.Table.Columns.Contains("SHAPE") Then Throw New ArgumentException(Name & " is not a feature class.")
            Return t
        End Function

        Public Function OpenTable(Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Return Open(Name)
        End Function

        ''' <summary>The same object for the same table name (any case); an unknown name throws.</summary>
        Friend Function Open(Name As String) As GdbTable
            Dim t As GdbTable = Nothing
            If m_Classes.TryGetValue(Name, t) Then Return t
            Dim dt As DataTable = Data.Tables(Name)
            If dt Is Nothing Then Throw New ArgumentException("No table or feature class " & Name & ".")
            t = If(dt.ExtendedProperties.Contains("network"), New GdbNetworkClass(Me, dt), New GdbTable(Me, dt))
            m_Classes(Name) = t
            Return t
        End Function

        Friend ReadOnly Property Network As GdbNetwork
            Get
                ' The network is built once, on first use, from the features present at that
                ' moment, and is never rebuilt, so features created or reshaped afterwards are not
                ' part of it; a real geometric network connects features as they are stored.
                If m_Net Is Nothing Then m_Net = New GdbNetwork(Me)
                Return m_Net
            End Get
        End Property

        Friend Sub Save()
            Data.WriteXml(m_File, XmlWriteMode.WriteSchema)
        End Sub
    End Class

    ''' <summary>A table or feature class; it is also its own field list.</summary>
    Friend Class GdbTable
        Implements ITable, IFeatureClass, IFields
        Friend ReadOnly Workspace As GdbWorkspace, Table As DataTable

        Sub New(ws As GdbWorkspace, dt As DataTable)
            Workspace = ws
            Table = dt
        End Sub

        ''' <summary>
        ''' In this stub the ID is the table's position in the DataSet plus one, so it follows table
        ''' order, unlike ArcObjects, where the geodatabase assigns the ID when the class is
        ''' registered.
        ''' </summary>
        Public ReadOnly Property FeatureClassID As Integer Implements IFeatureClass.FeatureClassID
            Get
                Return Table.DataSet.Tables.IndexOf(Table) + 1
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements ITable.Fields, IFeatureClass.Fields
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property Field(index As Integer) As IField Implements IFields.Field
            Get
                Return New GdbField(Table.Columns(index))
            End Get
        End Property

        Public Function FindField(Name As String) As Integer Implements ITable.FindField, IFeatureClass.FindField, IFields.FindField
            Return Table.Columns.IndexOf(Name)
        End Function

        ''' <summary>The rows matching the filter's WHERE clause (and shape), in OID order.</summary>
        Friend Function Rows(filter As IQueryFilter) As List(Of DataRow)
            ' The WHERE clause is evaluated by DataTable.Select in ADO.NET expression syntax
            ' rather than by the geodatabase's SQL, and the spatial test is always "not disjoint",
            ' so SpatialRel and GeometryField are ignored.
            Dim r As IEnumerable(Of DataRow) = Table.Select(If(filter?.WhereClause, ""), "OBJECTID")
            Dim sf As ISpatialFilter = TryCast(filter, ISpatialFilter)
            If sf IsNot Nothing AndAlso sf.Geometry IsNot Nothing Then
                r = r.Where(Function(d) Not IsDBNull(d("SHAPE")) AndAlso Not CType(Wkt.Parse(d("SHAPE")), GeometryBase).Disjoint(sf.Geometry))
            End If
            Return r.ToList()
        End Function

        ''' <summary>
        ''' Recycling is ignored: each NextFeature call gives a new row object, whereas a recycling
        ''' ArcObjects cursor hands back the same object, overwritten, on every call.
        ''' </summary>
        Public Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New GdbCursor(Me, Rows(filter))
        End Function

        Public Function SearchRows(filter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Search
            Return New GdbCursor(Me, Rows(filter))
        End Function

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim m As Object = Table.Compute("MAX(OBJECTID)", "")
            Dim r As DataRow = Table.NewRow()
            r("OBJECTID") = If(IsDBNull(m), 0, CInt(m)) + 1
            Table.Rows.Add(r)
            Return New GdbRow(Me, r)
        End Function
    End Class

    Friend Class GdbNetworkClass
        Inherits GdbTable
        Implements INetworkClass

        Sub New(ws As GdbWorkspace, dt As DataTable)
            MyBase.New(ws, dt)
        End Sub

        Public ReadOnly Property GeometricNetwork As IGeometricNetwork Implements INetworkClass.GeometricNetwork
            Get
                Return Workspace.Network
            End Get
        End Property
    End Class

    Friend Class GdbField
        Implements IField
        Private ReadOnly m_Col As DataColumn

        Sub New(c As DataColumn)
            m_Col = c
        End Sub

        Public ReadOnly Property Domain As IDomain Implements IField.Domain
            Get
                Dim s As String = m_Col.ExtendedProperties("domain")
                Return If(String.IsNullOrEmpty(s), Nothing, New CodedValueDomain(s, m_Col.DataType))
            End Get
        End Property
    End Class

    Friend Class CodedValueDomain
        Implements ICodedValueDomain
        Private ReadOnly m_Pairs As String()(), m_Type As Type

        Sub New(s As String, t As Type)
            m_Pairs = s.Split(";"c).Select(Function(p) p.Split({"="c}, 2)).ToArray()
            m_Type = t
        End Sub

        Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return m_Pairs.Length
            End Get
        End Property

        Public ReadOnly Property Name(index As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return m_Pairs(index)(1)
            End Get
        End Property

        Public ReadOnly Property Value(index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return Convert.ChangeType(m_Pairs(index)(0), m_Type, Globalization.CultureInfo.InvariantCulture)
            End Get
        End Property
    End Class

    ''' <summary>A snapshot of the matching rows; each call gives a new row object.</summary>
    Friend Class GdbCursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly m_Class As GdbTable, m_Rows As List(Of DataRow)
        Private m_Next As Integer

        Sub New(c As GdbTable, rows As List(Of DataRow))
            m_Class = c
            m_Rows = rows
        End Sub

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            If m_Next >= m_Rows.Count Then Return Nothing
            m_Next += 1
            Return New GdbRow(m_Class, m_Rows(m_Next - 1))
        End Function

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextFeature()
        End Function

        Public Function FindField(Name As String) As Integer Implements ICursor.FindField
            Return m_Class.FindField(Name)
        End Function
    End Class

    Friend Class GdbRow
        Implements IRow, IFeature
        Friend ReadOnly [Class] As GdbTable, Row As DataRow

        Sub New(c As GdbTable, r As DataRow)
            [Class] = c
            Row = r
        End Sub

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return CInt(Row("OBJECTID"))
            End Get
        End Property

        ''' <summary>DBNull for null; a value set is converted to the column's type.</summary>
        Public Property Value(index As Integer) As Object Implements IRow.Value
            Get
                Return Row(index)
            End Get
            Set(v As Object)
                Dim c As DataColumn = Row.Table.Columns(index)
                If c.ColumnName = "SHAPE" Then
                    Row(index) = Wkt.Format(v)
                Else
                    Row(index) = If(v Is Nothing OrElse IsDBNull(v), DBNull.Value, Convert.ChangeType(v, c.DataType, Globalization.CultureInfo.InvariantCulture))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Each read parses the WKT afresh, so Shape already behaves like ShapeCopy, and changing
        ''' the returned geometry does not change the feature until it is assigned back; in
        ''' ArcObjects, Shape returns the feature's own geometry.
        ''' </summary>
        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return Wkt.Parse(Row("SHAPE"))
            End Get
            Set(g As IGeometry)
                Row("SHAPE") = Wkt.Format(g)
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return Shape
            End Get
        End Property

        ''' <summary>Writes the whole geodatabase back to gdb.xml.</summary>
        Public Sub Store() Implements IRow.Store
            ' This rewrites every table, including unsaved changes to other rows, whereas in
            ' ArcObjects Store persists only this row.
            [Class].Workspace.Save()
        End Sub
    End Class

    ''' <summary>
    ''' The geometric network: junctions are the features of the "junction" classes, edges those of
    ''' the "edge" class, numbered from 1 by class then OID. An edge joins the junctions lying on its
    ''' end points.
    ''' </summary>
    Friend Class GdbNetwork
        Implements IGeometricNetwork, INetwork, INetElements
        Private ReadOnly m_J As New List(Of GdbRow), m_E As New List(Of GdbRow)
        Friend ReadOnly Ends As New List(Of Integer())

        Sub New(ws As GdbWorkspace)
            For Each kind As String In {"junction", "edge"}
                Dim l As List(Of GdbRow) = If(kind = "edge", m_E, m_J)
                For Each dt As DataTable In ws.Data.Tables
                    If CStr(dt.ExtendedProperties("network")) <> kind Then Continue For
                    Dim c As GdbTable = ws.Open(dt.TableName)
                    l.AddRange(c.Rows(Nothing).Select(Function(r) New GdbRow(c, r)))
                Next
            Next
            Dim pts As List(Of IPoint) = m_J.Select(Function(j) CType(j.Shape, IPoint)).ToList()
            Dim at = Function(p As IPoint) pts.FindIndex(Function(q) Math.Abs(q.X - p.X) < 0.000001 AndAlso Math.Abs(q.Y - p.Y) < 0.000001) + 1
            For Each e As GdbRow In m_E
                Dim v = CType(e.Shape, GeometryBase).Vertices()
                Ends.Add({at(v(0)), at(v(v.Count - 1))})
            Next
        End Sub

        ''' <summary>The edges touching a junction.</summary>
        Friend Function Adjacent(junctionEID As Integer) As List(Of Integer)
            Return Enumerable.Range(1, m_E.Count).Where(Function(e) Ends(e - 1).Contains(junctionEID)).ToList()
        End Function

        Public ReadOnly Property Network As INetwork Implements IGeometricNetwork.Network
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property GeometryForEdgeEID(edgeEID As Integer) As IGeometry Implements IGeometricNetwork.GeometryForEdgeEID
            Get
                Return m_E(edgeEID - 1).Shape
            End Get
        End Property

        Public ReadOnly Property GeometryForJunctionEID(junctionEID As Integer) As IGeometry Implements IGeometricNetwork.GeometryForJunctionEID
            Get
                Return m_J(junctionEID - 1).Shape
            End Get
        End Property

        ''' <summary>
        ''' isDirected and all weight arguments are ignored, so traversal is always undirected and
        ''' the weight outputs of the forward star are never set; ArcObjects honours flow direction
        ''' and weights when they are given.
        ''' </summary>
        Public Function CreateForwardStar(isDirected As Boolean, junctionWeight As Object, fromToEdgeWeight As Object, toFromEdgeWeight As Object, adjustment As Object) As IForwardStar Implements INetwork.CreateForwardStar
            Return New ForwardStar(Me)
        End Function

        Public Function GetEID(userClassID As Integer, userID As Integer, userSubID As Integer, elementType As esriElementType) As Integer Implements INetElements.GetEID
            Return If(elementType = esriElementType.esriETEdge, m_E, m_J).FindIndex(Function(r) r.Class.FeatureClassID = userClassID AndAlso r.OID = userID) + 1
        End Function

        Public Sub QueryIDs(eid As Integer, elementType As esriElementType, ByRef userClassID As Integer, ByRef userID As Integer, ByRef userSubID As Integer) Implements INetElements.QueryIDs
            Dim r As GdbRow = If(elementType = esriElementType.esriETEdge, m_E, m_J)(eid - 1)
            userClassID = r.Class.FeatureClassID
            userID = r.OID
            userSubID = 0
        End Sub
    End Class

    ''' <summary>Undirected: the edges at a junction and the junctions at their other ends.</summary>
    Friend Class ForwardStar
        Implements IForwardStar
        Private ReadOnly m_Net As GdbNetwork
        Private m_J As Integer, m_Edges As New List(Of Integer)

        Sub New(net As GdbNetwork)
            m_Net = net
        End Sub

        Public Sub FindAdjacent(adjacentEdgeEID As Integer, junctionEID As Integer, ByRef adjacentEdgeCount As Integer) Implements IForwardStar.FindAdjacent
            m_J = junctionEID
            m_Edges = m_Net.Adjacent(junctionEID)
            adjacentEdgeCount = m_Edges.Count
        End Sub

        Public Sub QueryAdjacentEdge(index As Integer, ByRef edgeEID As Integer, ByRef reverseOrientation As Boolean, ByRef edgeWeightValue As Object) Implements IForwardStar.QueryAdjacentEdge
            edgeEID = m_Edges(index)
            reverseOrientation = m_Net.Ends(edgeEID - 1)(0) <> m_J
        End Sub

        Public Sub QueryAdjacentJunction(index As Integer, ByRef junctionEID As Integer, ByRef junctionWeightValue As Object) Implements IForwardStar.QueryAdjacentJunction
            Dim e() As Integer = m_Net.Ends(m_Edges(index) - 1)
            junctionEID = If(e(0) = m_J, e(1), e(0))
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

    ''' <summary>Opens a file geodatabase folder: one shared workspace per folder; a missing one throws.</summary>
    Public Class FileGDBWorkspaceFactoryClass
        Implements IWorkspaceFactory
        Private Shared ReadOnly s_Open As New Dictionary(Of String, IWorkspace)

        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Dim path As String = IO.Path.GetFullPath(DrivePath.Map(fileName)).TrimEnd("/"c, "\"c)
            SyncLock s_Open
                If Not s_Open.ContainsKey(path) Then s_Open(path) = New GdbWorkspace(path)
                Return s_Open(path)
            End SyncLock
        End Function
    End Class

    Public Class FileGDBWorkspaceFactory
        Inherits FileGDBWorkspaceFactoryClass
    End Class

End Namespace
