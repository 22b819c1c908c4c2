Imports System.IO
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs a test on its own WinForms thread against the host stand-in started on a scratch copy of
''' the sample data, and answers the modal dialogs that the program opens.
''' </summary>
Public Class Harness
    Implements IDisposable
    Public ReadOnly DriveC As String
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>Answers an EditForm: fills it and closes it; the default leaves it for the test.</summary>
    Public EditAnswer As Action(Of Form)
    Public Host As ArcMap.MainForm
    Private WithEvents m_timer As Windows.Forms.Timer

    Public Sub New()
        DriveC = Path.Combine(Path.GetTempPath(), "drive_c_" & Guid.NewGuid().ToString("N"))
        CopyFolder(Path.Combine(RepoRoot(), "stubs", "drive_c"), DriveC)
        Environment.SetEnvironmentVariable("DRIVE_C", DriveC)
    End Sub

    Public Shared Function RepoRoot() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        Do Until Directory.Exists(Path.Combine(dir, "stubs", "drive_c"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return dir
    End Function

    Private Shared Sub CopyFolder(source As String, target As String)
        Directory.CreateDirectory(target)
        For Each f In Directory.GetFiles(source)
            File.Copy(f, Path.Combine(target, Path.GetFileName(f)))
        Next
        For Each d In Directory.GetDirectories(source)
            CopyFolder(d, Path.Combine(target, Path.GetFileName(d)))
        Next
    End Sub

    Public ReadOnly Property GdbFile As String
        Get
            Return Path.Combine(DriveC, "apps", "ARDemo", "Parks.gdb", "gdb.xml")
        End Get
    End Property

    ''' <summary>Reads the geodatabase file afresh, as another program would.</summary>
    Public Function ReadGdb() As DataSet
        Dim ds As New DataSet
        ds.ReadXml(GdbFile)
        Return ds
    End Function

    ''' <summary>Changes the geodatabase file (in a prepare step, before the host reads it).</summary>
    Public Sub EditGdb(change As Action(Of DataSet))
        Dim ds As New DataSet
        ds.ReadXml(GdbFile, XmlReadMode.ReadSchema)
        change(ds)
        ds.WriteXml(GdbFile, XmlWriteMode.WriteSchema)
    End Sub

    Public ReadOnly Property MapControl As Control
        Get
            Return Host.Controls.OfType(Of Panel)().First()
        End Get
    End Property

    ''' <summary>The map control's pixel for a map point; upp gets the map units of one pixel.</summary>
    Public Function Pixel(x As Double, y As Double, Optional ByRef upp As Double = 0) As Drawing.Point
        Dim f As ESRI.ArcGIS.Geometry.IEnvelope = Host.ScreenDisplay.DisplayTransformation.FittedBounds
        upp = (f.XMax - f.XMin) / MapControl.ClientSize.Width
        Return New Drawing.Point(CInt((x - f.XMin) / upp), CInt((f.YMax - y) / upp))
    End Function

    ''' <summary>The colour that a repaint of the map gives at a map point.</summary>
    Public Function PaintedAt(x As Double, y As Double) As Drawing.Color
        Using b As New Drawing.Bitmap(MapControl.Width, MapControl.Height)
            MapControl.DrawToBitmap(b, New Drawing.Rectangle(0, 0, b.Width, b.Height))
            Dim p = Pixel(x, y)
            Return b.GetPixel(p.X, p.Y)
        End Using
    End Function

    ''' <summary>Runs body on a new STA thread with the host started and the dialog answerer running.</summary>
    Public Shared Sub Run(body As Action(Of Harness), Optional prepare As Action(Of Harness) = Nothing)
        Dim failure As Exception = Nothing
        Dim t As New Thread(Sub()
                                Using h As New Harness
                                    Try
                                        If prepare IsNot Nothing Then prepare(h)
                                        h.m_timer = New Windows.Forms.Timer With {.Interval = 100}
                                        h.m_timer.Start()
                                        h.Host = New ArcMap.MainForm
                                        h.Host.Show()
                                        Pump(300)
                                        body(h)
                                    Catch ex As Exception
                                        failure = ex
                                    End Try
                                End Using
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        t.Join()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>Lets the program handle its messages for a while.</summary>
    Public Shared Sub Pump(ms As Integer)
        Dim until = DateTime.Now.AddMilliseconds(ms)
        Do While DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Pumps until the condition holds; False after the timeout.</summary>
    Public Shared Function WaitFor(condition As Func(Of Boolean), Optional ms As Integer = 10000) As Boolean
        Dim until = DateTime.Now.AddMilliseconds(ms)
        Do Until condition()
            If DateTime.Now > until Then Return False
            Pump(50)
        Loop
        Return True
    End Function

    Public Shared Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().LastOrDefault()
    End Function

    ''' <summary>Message boxes are read and closed; an EditForm goes to EditAnswer.</summary>
    Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            If f.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                f.Close()
            ElseIf TypeOf f Is TestLayer.EditForm AndAlso f.Visible AndAlso EditAnswer IsNot Nothing Then
                Dim answer = EditAnswer
                EditAnswer = Nothing
                answer(f)
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_timer IsNot Nothing Then m_timer.Stop()
        For Each f In Application.OpenForms.Cast(Of Form)().ToList()
            f.Dispose()
        Next
        Try
            Directory.Delete(DriveC, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
