Imports System.Windows

'''<summary>
''' Interaction logic for diaToolsInternColor.xaml
'''</summary>
Partial Public Class diaToolsInternColor

    '''<summary>
    ''' Set up member defaults.
    '''</summary>
    Public Sub New()

        ' This call is required to support WPF Designer.
        Me.InitializeComponent()

    End Sub

End Class
