' Stand-in for the Dundas web chart (Dundas.Charting.WebControl), which can't be had here. A plain
' renderer with only the members the program calls: the series' points are drawn as bars (one colour
' per series, side by side for each X position, under the axis' custom labels) with a legend, by
' System.Drawing; Save(path) writes the picture (format by extension), and the control renders an
' <img> holding it.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace Dundas.Charting.WebControl

    Public Enum SeriesChartType
        Bar
        StackedBar
        Column
        StackedColumn
        Line
        Pie
    End Enum

    <Flags()>
    Public Enum LabelsAutoFitStyle
        None = 0
        IncreaseFont = 1
        DecreaseFont = 2
        OffsetLabels = 4
        LabelsAngleStep30 = 8
        LabelsAngleStep45 = 16
        LabelsAngleStep90 = 32
        WordWrap = 64
    End Enum

    Public Class NamedList(Of T As {Class, New})
        Inherits Collections.ObjectModel.Collection(Of T)
        Private ReadOnly GetName As Func(Of T, String)
        Public Sub New(ByVal getName As Func(Of T, String))
            Me.GetName = getName
        End Sub
        Default Public Overloads ReadOnly Property Item(ByVal name As String) As T
            Get
                For Each x In Me
                    If GetName(x) = name Then Return x
                Next
                Throw New ArgumentException("No item named " & name)
            End Get
        End Property
    End Class

    Public Class Legend
        Public Property Name As String = "Default"
        Public Property AutoFitText As Boolean
        Public Property Font As Font = New Font(FontFamily.GenericSansSerif, 8)
    End Class

    Public Class CustomLabel
        Public Property FromPosition As Double
        Public Property ToPosition As Double
        Public Property Text As String
    End Class

    Public Class CustomLabelsCollection
        Inherits List(Of CustomLabel)
        Public Overloads Function Add(ByVal fromPosition As Double, ByVal toPosition As Double, ByVal text As String) As CustomLabel
            Dim l As New CustomLabel With {.FromPosition = fromPosition, .ToPosition = toPosition, .Text = text}
            Add(l)
            Return l
        End Function
    End Class

    Public Class Axis
        ''' <summary>
        ''' Draw ignores LabelsAutoFit and LabelsAutoFitStyle. It writes custom labels in a fixed
        ''' 8-point font, wrapped into each slot. The Dundas chart resizes or angles them by the
        ''' chosen style.
        ''' </summary>
        Public Property LabelsAutoFit As Boolean
        Public Property LabelsAutoFitStyle As LabelsAutoFitStyle
        Public ReadOnly Property CustomLabels As New CustomLabelsCollection
    End Class

    Public Class ChartArea3DStyle
        ''' <summary>
        ''' Draw never reads Enable3D, so a 3D area is still drawn flat. The Dundas chart draws it
        ''' in perspective.
        ''' </summary>
        Public Property Enable3D As Boolean
    End Class

    Public Class ChartArea3D
        Public ReadOnly Property Area3DStyle As New ChartArea3DStyle
    End Class

    Public Class ChartArea
        Inherits ChartArea3D
        Public Property Name As String
        Public ReadOnly Property AxisX As New Axis
    End Class

    Public Class ChartAreaCollection
        Inherits NamedList(Of ChartArea)
        Public Sub New()
            MyBase.New(Function(a) a.Name)
        End Sub
        Public Overloads Function Add(ByVal name As String) As ChartArea
            Dim a As New ChartArea With {.Name = name}
            Add(a)
            Return a
        End Function
    End Class

    Public Class DataPoint
        Public Property YValue As Double
    End Class

    Public Class DataPointCollection
        Inherits List(Of DataPoint)
        Public Function AddY(ByVal y As Double) As Integer
            Add(New DataPoint With {.YValue = y})
            Return Count - 1
        End Function
    End Class

    Public Class DataPointAttributes
        Public Property BorderWidth As Integer = 1
    End Class

    Public Class Series
        Inherits DataPointAttributes
        Public Property Name As String
        Public Property ChartArea As String = "Default"
        ''' <summary>
        ''' Draw reads neither Type, ShadowOffset nor the inherited BorderWidth, so every series
        ''' comes out as plain side-by-side columns. The Dundas chart draws lines, pies and stacked
        ''' or horizontal bars as Type asks.
        ''' </summary>
        Public Property Type As SeriesChartType = SeriesChartType.Column
        Public Property ShadowOffset As Integer
        Public ReadOnly Property Points As New DataPointCollection
        Public Sub New()
        End Sub
        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub
    End Class

    Public Class Chart
        Inherits System.Web.UI.WebControls.WebControl
        Public ReadOnly Property Series As New NamedList(Of Series)(Function(s) s.Name)
        Public ReadOnly Property ChartAreas As New ChartAreaCollection
        Public ReadOnly Property Legends As New NamedList(Of Legend)(Function(l) l.Name)

        Private Shared ReadOnly Palette() As Color = {Color.SteelBlue, Color.Orange, Color.SeaGreen, Color.Firebrick, Color.MediumPurple, Color.Goldenrod, Color.CadetBlue, Color.HotPink}

        Public Sub New()
            MyBase.New(HtmlTextWriterTag.Img)
            Legends.Add(New Legend)
            Width = New Unit(300)
            Height = New Unit(300)
        End Sub

        Public Function Draw() As Bitmap
            Dim w = CInt(Width.Value), h = CInt(Height.Value)
            Dim bmp As New Bitmap(w, h)
            Using g = Graphics.FromImage(bmp), f As New Font(FontFamily.GenericSansSerif, 8)
                g.Clear(Color.White)
                Dim n = 0, max = 0.0
                For Each s In Series
                    n = Math.Max(n, s.Points.Count)
                    For Each p In s.Points
                        max = Math.Max(max, p.YValue)
                    Next
                Next
                If max <= 0 Then max = 1
                Dim legendW = 160, left = 50, top = 20, bottom = h - 40, right = w - legendW - 10
                g.DrawLine(Pens.Black, left, top, left, bottom)
                g.DrawLine(Pens.Black, left, bottom, right, bottom)
                g.DrawString(max.ToString("N0"), f, Brushes.Black, 2, top)
                g.DrawString("0", f, Brushes.Black, 2, bottom - 10)
                Dim slot = If(n > 0, (right - left) / n, 0.0), barW = If(Series.Count > 0, slot * 0.8 / Series.Count, 0.0)
                For si = 0 To Series.Count - 1
                    Dim s = Series(si)
                    Using b As New SolidBrush(Palette(si Mod Palette.Length))
                        For i = 0 To s.Points.Count - 1
                            ' Values below zero give empty bars, and the scale always runs from 0
                            ' up to the largest value. The Dundas chart extends its axis below
                            ' zero.
                            Dim bh = CSng(Math.Max(0, s.Points(i).YValue) / max * (bottom - top))
                            g.FillRectangle(b, CSng(left + i * slot + slot * 0.1 + si * barW), bottom - bh, CSng(Math.Max(1, barW)), bh)
                        Next
                        g.FillRectangle(b, right + 15, top + si * 16, 10, 10)
                    End Using
                    g.DrawString(s.Name, Legends(0).Font, Brushes.Black, right + 28, top + si * 16 - 2)
                Next
                If ChartAreas.Count > 0 Then
                    For Each l In ChartAreas(0).AxisX.CustomLabels
                        g.DrawString(l.Text, f, Brushes.Black, New RectangleF(CSng(left + l.FromPosition * slot), bottom + 4, CSng(slot), 30))
                    Next
                End If
            End Using
            Return bmp
        End Function

        Public Sub Save(ByVal path As String)
            path = path.Replace("\"c, IO.Path.DirectorySeparatorChar)
            Dim fmt = If(path.ToLower().EndsWith(".png"), ImageFormat.Png, If(path.ToLower().EndsWith(".gif"), ImageFormat.Gif, ImageFormat.Jpeg))
            Using bmp = Draw(), fs As New IO.FileStream(path, IO.FileMode.Create)
                bmp.Save(fs, fmt)
            End Using
        End Sub

        Protected Overrides Sub AddAttributesToRender(ByVal writer As HtmlTextWriter)
            Using bmp = Draw(), ms As New IO.MemoryStream()
                bmp.Save(ms, ImageFormat.Png)
                writer.AddAttribute(HtmlTextWriterAttribute.Src, "data:image/png;base64," & Convert.ToBase64String(ms.ToArray()))
            End Using
            writer.AddAttribute(HtmlTextWriterAttribute.Alt, "Chart")
            MyBase.AddAttributesToRender(writer)
        End Sub
    End Class

End Namespace
