' Shows a fixed explanatory text chosen by an info ID, with German or English wording picked by
' the current language code. Only the ID equal to InfoIDSternzeichenOffset has text here. That
' text explains the offset parameter of the beta constellation circle, and the window height is
' set to 200. For any other ID the text block keeps its designer content and the window keeps its
' size.
Option Strict On

Imports System


Public Class diaInfoBox
    ''' <summary>
    ''' Info ID for the constellation circle offset text; callers pass it to the constructor.
    ''' </summary>
    Friend Const InfoIDSternzeichenOffset As Integer = 1
    Public Sub New(pInfoID As Integer)

        ' This call is required by the designer.
        Me.InitializeComponent()

        If pInfoID = InfoIDSternzeichenOffset Then
            Height = 200
            ' Only an exact match on "DE" selects German; every other language code gets the
            ' English text.
            If mTexts.getActualLanguageCode = "DE" Then
                textblockInfotext.Text = "Bei dem Sternzeichenkreis handelt es sich um eine Beta-Funktionalität im " + vbCrLf _
                                       + "Versuchsstadium" + vbCrLf _
                                       + vbCrLf _
                                       + "Mit diesem Parameter kann angegeben werden, mit wieviel Grad Unterschied" + vbCrLf _
                                       + "das Sternzeichen Widder vom Nullpunkt des Siderischen Tierkreises starten soll." + vbCrLf _
                                       + "für diesen Wert gibt es unterschiedliche Theorien, deshalb ist er explizit einstellbar." + vbCrLf _
                                       + vbCrLf _
                                       + "Der Nullpunkt des Siderischen Tierkreises wird mit dem Fagan-Bradly Ayanamsha" + vbCrLf _
                                       + "berechnet."
            Else
                textblockInfotext.Text = "The constellation circle is a beta functionality for test purposes" + vbCrLf _
                                       + vbCrLf _
                                       + "The parameter is used to define the number of degree from sideric zero point" + vbCrLf _
                                       + "to the begin of the Aries sign. There are different theories how big this number" + vbCrLf _
                                       + "is. This is the reason why it is configurable." + vbCrLf _
                                       + vbCrLf _
                                       + "The sideric zero point is calculated for the Fagan-Bradly Ayanamsha."
            End If
        End If


    End Sub
End Class
