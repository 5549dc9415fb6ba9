''' <summary>
''' Kinds of notice that mUpdate.NotifyMe sends to the vendor: first start, licence validation
''' expired, text licence key entered, serial number (licence key) entered.
''' </summary>
Public Class clNotificationType

    Public Enum eNotificationType
        FirstStart
        Validation
        SerTexteEntry
        SerNrEntry
    End Enum

End Class
