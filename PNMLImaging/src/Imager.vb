''' <summary>Draws nets.</summary>
Public Module Imager

    ''' <summary>Room around the nodes for arrows and names.</summary>
    Private Const Margin As Integer = 40
    Private Const ArrowLength As Single = 10

    ''' <summary>A picture of the nodes and arcs of <c>net</c> (not of its pages' nets): places as
    ''' circles with their number of tokens, other nodes as rectangles, arcs as arrows through
    ''' their support points, names below the nodes; on a white background, or with
    ''' <c>transparent</c> on none.</summary>
    Public Function BitmapWithNet(ByVal net As PNMLNet, ByVal transparent As Boolean) As Bitmap
        Dim left, top, right, bottom As Integer
        Dim first As Boolean = True
        For Each n As PNMLNode In net.Nodes
            Dim box As Rectangle = boxOf(n)
            ' The first flag seeds the bounds with the first box instead of 0.
            If first OrElse box.Left < left Then left = box.Left
            If first OrElse box.Top < top Then top = box.Top
            If first OrElse box.Right > right Then right = box.Right
            If first OrElse box.Bottom > bottom Then bottom = box.Bottom
            first = False
        Next
        ' Support points can lie outside every node box, so they widen the bounds too.
        For Each a As PNMLArc In net.arc
            For Each p As Point In a.SupportPoints
                left = Math.Min(left, p.X)
                top = Math.Min(top, p.Y)
                right = Math.Max(right, p.X)
                bottom = Math.Max(bottom, p.Y)
            Next
        Next

        ' The width is the drawn span plus a margin on both sides; nodes spanning x 100..300 give
        ' 200 + 80 = 280.
        Dim bm As New Bitmap(right - left + 2 * Margin, bottom - top + 2 * Margin)
        Using g As Graphics = Graphics.FromImage(bm), _
                font As New Font(FontFamily.GenericSansSerif, 8), _
                pen As New Pen(Color.Black)
            If Not transparent Then g.Clear(Color.White)
            g.SmoothingMode = SmoothingMode.AntiAlias
            ' After the shift, the leftmost x (e.g. 100) is drawn at Margin (40).
            g.TranslateTransform(Margin - left, Margin - top)
            Dim centered As New StringFormat()
            centered.Alignment = StringAlignment.Center
            centered.LineAlignment = StringAlignment.Center

            ' Only arcs between a process and a place are drawn.
            For Each a As PNMLProcessPlaceArc In net.arc.OfType(Of PNMLProcessPlaceArc)()
                Dim path As New List(Of PointF)
                path.Add(a.placeNode.Center)
                For Each p As Point In a.SupportPoints
                    path.Add(p)
                Next
                path.Add(a.processNode.Center)
                ' The ends are moved from the centers to the node outlines, each aimed at its
                ' neighbouring point on the path.
                path(0) = edgePoint(a.placeNode, path(1))
                path(path.Count - 1) = edgePoint(a.processNode, path(path.Count - 2))
                g.DrawLines(pen, path.ToArray())
                ' Consumed tokens flow toward the process, so the head goes there; produced ones
                ' get a head at the place, and a biflow gets both.
                If a.NrTokensConsumed > 0 Then drawArrowHead(g, path(path.Count - 2), path(path.Count - 1))
                If a.NrTokensProduced > 0 Then drawArrowHead(g, path(1), path(0))
            Next

            For Each n As PNMLNode In net.Nodes
                Dim box As Rectangle = boxOf(n)
                If TypeOf n Is PNMLRefOrPlace Then
                    g.FillEllipse(Brushes.White, box)
                    If TypeOf n Is PNMLReferencePlace Then pen.DashStyle = DashStyle.Dash
                    g.DrawEllipse(pen, box)
                    ' The dash style is reset so the next outline is solid.
                    pen.DashStyle = DashStyle.Solid
                    ' A reference place shows the tokens of the place it leads to.
                    Dim tokens As Integer = CType(n, PNMLRefOrPlace).MyPlace.Marking.Count
                    If tokens > 0 Then g.DrawString(tokens.ToString, font, Brushes.Black, box, centered)
                Else
                    g.FillRectangle(Brushes.White, box)
                    g.DrawRectangle(pen, box)
                End If
                ' The name is centered on the node's x and sits half a font height below its box.
                g.DrawString(n.Name, font, Brushes.Black, n.Center.X, box.Bottom + font.Height \ 2 + 1, centered)
            Next
        End Using
        Return bm
    End Function

    Private Function boxOf(ByVal n As PNMLNode) As Rectangle
        ' Integer division: width 25 puts the left edge 12 left of the center.
        Return New Rectangle(n.Center.X - n.Dimension.Width \ 2, n.Center.Y - n.Dimension.Height \ 2, _
                             n.Dimension.Width, n.Dimension.Height)
    End Function

    ''' <summary>Where the line from the center of <c>n</c> towards <c>toward</c> leaves its
    ''' circle or rectangle.</summary>
    Private Function edgePoint(ByVal n As PNMLNode, ByVal toward As PointF) As PointF
        Dim dx As Double = toward.X - n.Center.X
        Dim dy As Double = toward.Y - n.Center.Y
        ' When both offsets are zero there is no direction, and dividing by them would fail.
        If dx = 0 AndAlso dy = 0 Then Return n.Center
        Dim rx As Double = n.Dimension.Width / 2
        Dim ry As Double = n.Dimension.Height / 2
        Dim t As Double
        If TypeOf n Is PNMLRefOrPlace Then
            ' The factor puts the point on the ellipse: a circle of radius 12 toward (30,40) gives
            ' t = 12/50, a point 12 from the center.
            t = 1 / Math.Sqrt((dx / rx) ^ 2 + (dy / ry) ^ 2)
        Else
            ' This takes the nearer of the vertical and horizontal sides. Dividing by a zero dx
            ' gives +Infinity in Double, so Min picks the other side; rx = ry = 16 with (32,8)
            ' gives t = 0.5, i.e. (16,4).
            t = Math.Min(rx / Math.Abs(dx), ry / Math.Abs(dy))
        End If
        Return New PointF(CSng(n.Center.X + t * dx), CSng(n.Center.Y + t * dy))
    End Function

    ''' <summary>A filled arrow head at <c>tip</c>, pointing away from <c>from</c>.</summary>
    Private Sub drawArrowHead(ByVal g As Graphics, ByVal from As PointF, ByVal tip As PointF)
        Dim angle As Double = Math.Atan2(tip.Y - from.Y, tip.X - from.X)
        Dim head(2) As PointF
        head(0) = tip
        For i As Integer = 1 To 2
            ' The two sides point back along the segment at ±0.4 rad, each ArrowLength long.
            Dim side As Double = angle + Math.PI + If(i = 1, 0.4, -0.4)
            head(i) = New PointF(CSng(tip.X + ArrowLength * Math.Cos(side)), CSng(tip.Y + ArrowLength * Math.Sin(side)))
        Next
        g.FillPolygon(Brushes.Black, head)
    End Sub

End Module
