' Stand-in for the GIS host: the layout window. Paints the page, the map frame's outline, each
' text element's text at its place and the outline and name of other elements (map surrounds).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry

Public Class LayoutForm
    Inherits Form

    Private m_pPageLayout As IPageLayout

    Public Sub New(pPageLayout As IPageLayout)
        m_pPageLayout = pPageLayout
        Text = "Layout"
        ClientSize = New Size(360, 460)
        BackColor = Color.LightGray
        DoubleBuffered = True
        ResizeRedraw = True
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim w As Double, h As Double
        m_pPageLayout.Page.QuerySize(w, h)
        ' Pixels per page inch, and the page's top left corner on the window.
        Dim s As Double = Math.Min((ClientSize.Width - 20) / w, (ClientSize.Height - 20) / h)
        Dim x0 As Single = (ClientSize.Width - w * s) / 2, y0 As Single = (ClientSize.Height - h * s) / 2
        Dim g As Graphics = e.Graphics
        g.FillRectangle(Brushes.White, x0, y0, CSng(w * s), CSng(h * s))
        g.DrawRectangle(Pens.Black, x0, y0, CSng(w * s), CSng(h * s))
        Using pFont As New Font("Arial", CSng(Math.Max(6, s / 8)), GraphicsUnit.Pixel)
            Dim pGC As IGraphicsContainer = m_pPageLayout
            pGC.Reset()
            Dim pElement As IElement = pGC.Next
            Do Until pElement Is Nothing
                Dim pEnv As IEnvelope = pElement.Geometry.Envelope
                Dim r As New RectangleF(x0 + pEnv.XMin * s, y0 + (h - pEnv.YMax) * s, (pEnv.XMax - pEnv.XMin) * s, (pEnv.YMax - pEnv.YMin) * s)
                If TypeOf pElement Is ITextElement Then
                    Dim sText As String = CType(pElement, ITextElement).Text
                    Dim sz As SizeF = g.MeasureString(sText, pFont)
                    g.DrawString(sText, pFont, Brushes.Black, r.X + r.Width / 2 - sz.Width / 2, r.Y + r.Height / 2 - sz.Height / 2)
                Else
                    g.DrawRectangle(Pens.DarkBlue, r.X, r.Y, r.Width, r.Height)
                    If TypeOf pElement Is IMapSurroundFrame Then g.DrawString(CType(pElement, IElementProperties).Name, pFont, Brushes.DarkBlue, r.X, r.Y)
                End If
                pElement = pGC.Next
            Loop
        End Using
    End Sub
End Class
