Partial Public Class Window1
    Inherits System.Windows.Window

End Class
