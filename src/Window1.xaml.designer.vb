Partial Public Class Window1
    Inherits System.Windows.Window

    Friend WithEvents TBDesigner As System.Windows.Controls.Button

    Friend WithEvents TBGMap As System.Windows.Controls.Button

    Friend WithEvents TBTextetool As System.Windows.Controls.Button

    Friend WithEvents TBDBtool As System.Windows.Controls.Button

    Friend WithEvents MainGrid As System.Windows.Controls.Grid

    Friend WithEvents HeaderGrid As System.Windows.Controls.Grid

    Friend WithEvents LeftBlockGrid As System.Windows.Controls.Grid

    Friend WithEvents MiddleGrid As System.Windows.Controls.Grid

    Friend WithEvents GridSplitter1 As System.Windows.Controls.GridSplitter

    Friend WithEvents GridSplitter2 As System.Windows.Controls.GridSplitter

    Friend WithEvents RightGrid As System.Windows.Controls.Grid

    Friend WithEvents TabCtrlRight As System.Windows.Controls.TabControl

    Friend WithEvents TabCtrlRightAspektarium As System.Windows.Controls.TabItem

    Friend WithEvents TabCtrlAspektarium As System.Windows.Controls.Grid

    Friend WithEvents TBAspektExt As System.Windows.Controls.Button

    Friend WithEvents ChkAspAspekte As System.Windows.Controls.CheckBox

    Friend WithEvents ChkAspMirrorpoints As System.Windows.Controls.CheckBox

    Friend WithEvents TabCtrlRightDaten As System.Windows.Controls.TabItem

    Friend WithEvents TabCtrlDaten As System.Windows.Controls.Grid

    Friend WithEvents ScrollViewerDaten As System.Windows.Controls.ScrollViewer

    Friend WithEvents StackPanelDaten As System.Windows.Controls.StackPanel

    Friend WithEvents TabCtrlRightElemente As System.Windows.Controls.TabItem

    Friend WithEvents CheckBoxElShowHaus As System.Windows.Controls.CheckBox

    Friend WithEvents TabCtrlElemente As System.Windows.Controls.Grid

    Friend WithEvents LabelElTitel1 As System.Windows.Controls.Label

    Friend WithEvents LabelElTitel2 As System.Windows.Controls.Label

    Friend WithEvents LabelElTitel3 As System.Windows.Controls.Label

    Friend WithEvents LabelElFeuer As System.Windows.Controls.Label

    Friend WithEvents LabelElErde As System.Windows.Controls.Label

    Friend WithEvents LabelElLuft As System.Windows.Controls.Label

    Friend WithEvents LabelElWasser As System.Windows.Controls.Label

    Friend WithEvents LabelElKardinal As System.Windows.Controls.Label

    Friend WithEvents LabelElFix As System.Windows.Controls.Label

    Friend WithEvents LabelElVeraenderlich As System.Windows.Controls.Label

    Friend WithEvents LabelElYang As System.Windows.Controls.Label

    Friend WithEvents LabelElYin As System.Windows.Controls.Label

    Friend WithEvents LabelElQ1 As System.Windows.Controls.Label

    Friend WithEvents LabelElQ2 As System.Windows.Controls.Label

    Friend WithEvents LabelElQ3 As System.Windows.Controls.Label

    Friend WithEvents LabelElQ4 As System.Windows.Controls.Label

    Friend WithEvents TabCtrlRightEngergieBez As System.Windows.Controls.TabItem

    Friend WithEvents TabCtrlEnergieBez As System.Windows.Controls.Grid

    Friend WithEvents ComboBoxBeziehungSystem As System.Windows.Controls.ComboBox

    Friend WithEvents Label1 As System.Windows.Controls.Label

    Friend WithEvents ScrollViewerBeziehungen As System.Windows.Controls.ScrollViewer

    Friend WithEvents StackPanelBeziehungen As System.Windows.Controls.StackPanel

    Friend WithEvents comPrintEnergiebeziehung As System.Windows.Controls.Button

    Friend WithEvents TabCtrlRightHalbsummen As System.Windows.Controls.TabItem

    Friend WithEvents TabCtrlHalbsummen As System.Windows.Controls.Grid

    Friend WithEvents GroupBoxOrbis As System.Windows.Controls.GroupBox

    Friend WithEvents labOrbis As System.Windows.Controls.Label

    Friend WithEvents SliderHSOrbis As System.Windows.Controls.Slider

    Friend WithEvents LabelOrbis0 As System.Windows.Controls.Label

    Friend WithEvents LabelOrbis200 As System.Windows.Controls.Label

End Class
