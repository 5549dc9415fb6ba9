#Region "Imports"
Imports System
Imports System.Data.SqlClient
Imports System.Windows.Media.Animation
Imports System.Windows
Imports Aquarius3.ClassDatenbank
Imports Aquarius3.Planeten
Imports Aquarius3.Elemente
#End Region 'Imports


Partial Public Class Window1
    Inherits System.Windows.Window

#Region "Menüleiste"

#End Region 'Menüleiste

End Class
