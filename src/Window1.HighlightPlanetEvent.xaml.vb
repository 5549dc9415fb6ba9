' Adds to Window1 a nested delegate type for handlers that take an integer planet ID.
Option Strict Off
Option Explicit On

Partial Public Class Window1
    Inherits System.Windows.Window

    Public Delegate Sub HighlightPlanetEventHandler(ByVal PlanetID As Integer)

End Class
