' Declares the state of this partial WPF window: fields for the objects it works with, Boolean
' flags, saved grid widths and a HighlightPlanet event that other code can subscribe to.
Imports System
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives


Partial Public Class Window1
    Inherits System.Windows.Window


    Private myHoroskop As clHoroskop
    Private _DateTime As clDateTime
    Private _LeftDBpanel As UCDBPanel
    Private _MainTKGrafik As UCHoroskopGrafik
    Private _MainAspektarium As UCAspektarium
    Private _MainToolbox As UCToolbox
    Private _MainToolboxMaximized As Boolean
    Private _mainTimePeriode As UCTimePeriod
    Private _FullScreen As Boolean
    Private _RightWindowAuto As Boolean
    Private _UCGrafik As UCGrafikConf
    Private _GeoGrafik As UCGeo
    Private _7Rhythm As UC7Rhythm

    ''' <summary>
    ''' Friend rather than Private, so other types in the same assembly can read and set it
    ''' directly.
    ''' </summary>
    Friend _SliderHSOrbisValue As Single
    Private _Mappe As UCMappe
    Private _PartnerHoroskopEingabe As UCPartnerHoroskop
    Private _PartnerAssistent As UCPartnerAssistent

    Private _SavLeftgridWidth As Single
    Private _SavRightgridWidth As Single
    Private _DisableSizeChange As Boolean

    ''' <summary>
    ''' Both flags start as False, as all Boolean fields do in Visual Basic, until code sets them.
    ''' </summary>
    Private _GridSplitter1MouseDown As Boolean
    Private _GridSplitter2MouseDown As Boolean

    Private _MainTexte As UCTexte
    Private _SeriendruckEingabe As UCSeriendruck
    Private _AspekteExt As UCAspekteExt

    Private _GeburtstagListeSelectionAktiv As Boolean

    Private _StartForm As AquariusStart

    ''' <summary>
    ''' A RaiseEvent for this event does nothing while no handler is attached.
    ''' </summary>
    Public Event HighlightPlanet As HighlightPlanetEventHandler


End Class
