' Builds blue WPF shapes (straight lines, ellipses and elliptical arcs) from numbers typed into
' text fields and adds them to a canvas, scaling coordinates and sizes by a shared factor. Each
' drawn shape is wired to the same three mouse handlers, which turn it orange while the pointer is
' over it, back to blue on leaving, and remove it from the canvas when clicked. A fixed test
' button draws one black line without those handlers.
Imports System.Windows
Imports System.Windows.Media

Class DiaDesigner

 ''' <summary>
 ''' Factor applied to typed coordinates, radii and arc sizes but not to stroke thickness or
 ''' rotation; an entry of 10 lands at 30 canvas units.
 ''' </summary>
 Dim scale = 3

 Private Sub DrawLine_Click(sender As Object, e As RoutedEventArgs) Handles DrawLine.Click
  Dim myLine = New Shapes.Path
  Dim MyLineGeometry = New System.Windows.Media.LineGeometry

  ' Multiplying the text by the factor forces a numeric conversion, so a non-numeric entry throws
  ' here. Assignments made before the failing one stay in effect and the line is still added, so a
  ' bad end X leaves the end point at (0,0).
  Try
   MyLineGeometry.StartPoint = New Point(LineX1.Text * scale, LineY1.Text * scale)
   MyLineGeometry.EndPoint = New Point(LineX2.Text * scale, LineY2.Text * scale)
  Catch ex As Exception
   MessageBox.Show("Fehler bei Koordinaten")
  End Try

  myLine.Stroke = Brushes.Blue
  ' Thickness is not scaled, and it is converted in its own Try.
  Try
   myLine.StrokeThickness = LineThickness.Text
  Catch ex As Exception
   MessageBox.Show("Fehler bei Liniendicke")
  End Try
  myLine.Data = MyLineGeometry
  MyCanvas.Children.Add(myLine)

  ' These handlers are shared by every shape drawn here, so they act on sender rather than on a
  ' captured variable.
  AddHandler myLine.MouseEnter, AddressOf HighlightOn
  AddHandler myLine.MouseLeave, AddressOf HighlightOff
  AddHandler myLine.MouseDown, AddressOf LineClick
 End Sub

 Private Sub HighlightOn(sender As Object, e As RoutedEventArgs)
  CType(sender, Shapes.Path).Stroke = Brushes.Orange
 End Sub

 Private Sub HighlightOff(sender As Object, e As RoutedEventArgs)
  ' Blue matches the stroke each shape gets when drawn, so leaving restores its starting look.
  CType(sender, Shapes.Path).Stroke = Brushes.Blue
 End Sub

 ''' <summary>
 ''' Any mouse button on a wired shape deletes it; ellipses and arcs use this handler too, not only
 ''' lines.
 ''' </summary>
 Private Sub LineClick(sender As Object, e As RoutedEventArgs)
  MyCanvas.Children.Remove(CType(sender, UIElement))
 End Sub

 Private Sub DrawEllipse_Click(sender As Object, e As RoutedEventArgs) Handles DrawEllipse.Click
  Dim myEllipse = New Shapes.Path
  Dim myEllipseGeo = New System.Windows.Media.EllipseGeometry

  Try
   myEllipseGeo.Center = New Point(ElliCenterX.Text * scale, ElliCenterY.Text * scale)
   ' Radii are scaled like the centre, so a typed radius of 5 gives 15 units.
   myEllipseGeo.RadiusX = ElliRadx.Text * scale
   myEllipseGeo.RadiusY = ElliRady.Text * scale
  Catch ex As Exception
   MessageBox.Show("Fehler bei Koordinaten")
  End Try

  myEllipse.Stroke = Brushes.Blue
  Try
   myEllipse.StrokeThickness = LineThickness.Text
  Catch ex As Exception
   MessageBox.Show("Fehler bei Liniendicke")
  End Try
  myEllipse.Data = myEllipseGeo
  MyCanvas.Children.Add(myEllipse)

  AddHandler myEllipse.MouseEnter, AddressOf HighlightOn
  AddHandler myEllipse.MouseLeave, AddressOf HighlightOff
  AddHandler myEllipse.MouseDown, AddressOf LineClick

 End Sub

 Private Sub DrawArc_Click(sender As Object, e As RoutedEventArgs) Handles DrawArc.Click
  Dim MyArc = New Shapes.Path
  Dim MyPathSegmentCollection = New System.Windows.Media.PathSegmentCollection
  Dim MyPathFigureCollection = New System.Windows.Media.PathFigureCollection
  Dim MyPathGeometry = New System.Windows.Media.PathGeometry
  Dim MyPathFigure = New System.Windows.Media.PathFigure
  Dim MyArcSegment = New System.Windows.Media.ArcSegment

  Try
   MyPathFigure.StartPoint = New Point(ArcStartX.Text * scale, ArcStartY.Text * scale)
   ' The text is compared with the number 1, so "1" sets the flag, other numbers clear it, and
   ' non-numeric text throws into the catch below.
   MyArcSegment.IsLargeArc = (ArcIsLargeArc.Text = 1)
   MyArcSegment.IsStroked = (ArcIsStroked.Text = 1)
   MyArcSegment.Point = New Point(ArcNewX.Text * scale, ArcNewY.Text * scale)
   ' The rotation is in degrees and is not multiplied by the factor.
   MyArcSegment.RotationAngle = ArcRotation.Text
   MyArcSegment.Size = New Size(ArcSizeW.Text * scale, ArcSizeH.Text * scale)
   ' Any numeric value other than 1 gives a counterclockwise sweep.
   If ArcSweep.Text = 1 Then
    MyArcSegment.SweepDirection = System.Windows.Media.SweepDirection.Clockwise
   Else
    MyArcSegment.SweepDirection = System.Windows.Media.SweepDirection.Counterclockwise
   End If
  Catch ex As Exception
   MessageBox.Show("Fehler bei Koordinaten")
  End Try

  ' The arc segment goes into a figure and the figure into the path geometry; the arc runs from
  ' the figure's StartPoint to the segment's Point.
  MyPathSegmentCollection.Add(MyArcSegment)
  MyPathFigure.Segments = MyPathSegmentCollection
  MyPathFigureCollection.Add(MyPathFigure)
  MyPathGeometry.Figures = MyPathFigureCollection

  MyArc.Stroke = Brushes.Blue
  Try
   MyArc.StrokeThickness = LineThickness.Text
  Catch ex As Exception
   MessageBox.Show("Fehler bei Liniendicke")
  End Try
  MyArc.Data = MyPathGeometry
  MyCanvas.Children.Add(MyArc)

  AddHandler MyArc.MouseEnter, AddressOf HighlightOn
  AddHandler MyArc.MouseLeave, AddressOf HighlightOff
  AddHandler MyArc.MouseDown, AddressOf LineClick

 End Sub

 ''' <summary>
 ''' Draws a fixed black line from (10,10) to (70,70) with no scaling and no mouse handlers, so it
 ''' cannot be highlighted or removed by clicking.
 ''' </summary>
 Private Sub Test_Click(sender As Object, e As RoutedEventArgs) Handles Test.Click
  Dim myLine = New Shapes.Path
  Dim MyPathSegmentCollection = New System.Windows.Media.PathSegmentCollection
  Dim MyPathFigureCollection = New System.Windows.Media.PathFigureCollection
  Dim MyPathGeometry = New System.Windows.Media.PathGeometry
  Dim MyPathFigure = New System.Windows.Media.PathFigure
  Dim LineSegment = New System.Windows.Media.LineSegment

  MyPathFigure.StartPoint = New Point(10, 10)
  LineSegment.Point = New Point(70, 70)

  MyPathSegmentCollection.Add(LineSegment)
  MyPathFigure.Segments = MyPathSegmentCollection
  MyPathFigureCollection.Add(MyPathFigure)
  MyPathGeometry.Figures = MyPathFigureCollection

  myLine.Stroke = Brushes.Black
  myLine.StrokeThickness = 4
  myLine.Data = MyPathGeometry
  MyCanvas.Children.Add(myLine)

 End Sub

End Class
