' Adds a private two-value page format enumeration to this window's partial class.
#Region "Imports"
Imports System.Windows
Imports System.Windows.Controls
Imports System.Printing
#End Region

Partial Public Class DiaPrintTexte
    Inherits System.Windows.Window

    ''' <summary>
    ''' Members default to Integer values 0 and 1, in declared order.
    ''' </summary>
    Private Enum ePageFormat
        A4Portrait
        A4Landscape
    End Enum


End Class
