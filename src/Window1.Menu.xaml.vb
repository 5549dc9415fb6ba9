Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports System.Security.Permissions
Partial Public Class Window1
    Inherits System.Windows.Window



#Region "Menü"

    ' Menu Control

#End Region
    ' Multiview
    ' Horoskop - Daten
    ' Services

    ' Development

End Class
