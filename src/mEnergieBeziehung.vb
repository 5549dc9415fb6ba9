' Scores relations between every pair of the numbers 1 to 12 for one horoscope and keeps the pairs
' that score above zero in a module-level list, sorted by score. EnergieBezCalculate checks each
' of the 66 pairs for two kinds of hit. The first kind is placements, found through
' GradToTKZeichenNumber and InHouse. The second is an aspect between the planets HerrscherID gives
' for the two numbers. Each hit adds points: a fixed small value in system 0, or a cell of the
' lookup tables in system 1, which Init fills once on the first calculation.
' GetEnergieBeziehungItem and GetEnergieBeziehungItemText read that list by position, so they only
' return data after a calculation has run, and each new calculation replaces the previous results.
' EnergieBezFillCombo lists the two system names in the same order as the system numbers the
' calculation accepts.
Option Explicit On
Imports System.Windows

Module mEnergieBeziehung

    ''' <summary>
    ''' Size of every table dimension and also the highest aspect id EnergieAspekt accepts. The pair
    ''' loops run the numbers 1 to MaxAspekt and the tables are indexed with value - 1, so number 12
    ''' maps to index 11.
    ''' </summary>
    Private Const MaxAspekt = 12

    ''' <summary>
    ''' Raised by Init itself; EnergieBezCalculate tests it so the tables are filled once, on the
    ''' first valid calculation, and never by the other public methods.
    ''' </summary>
    Private _Init As Boolean = False

    ''' <summary>
    ''' PlanetHaus(p - 1, h - 1) holds the system-1 points when the planet for number p lies in
    ''' house h; read only by EnergiePlanetHaus. Cells Init leaves unset, including the whole
    ''' diagonal, stay 0, and the diagonal is never read because the pair loop keeps the two numbers
    ''' distinct.
    ''' </summary>
    Private PlanetHaus(MaxAspekt - 1, MaxAspekt - 1) As Integer
    ''' <summary>
    ''' PlanetZeichen(p - 1, z - 1) holds the system-1 points when the planet for number p has sign
    ''' number z; read only by EnergiePlanetZeichen with the same zero-based shift.
    ''' </summary>
    Private PlanetZeichen(MaxAspekt - 1, MaxAspekt - 1) As Integer
    ''' <summary>
    ''' Haus(h - 1, z - 1) holds the system-1 points when the cusp of house h has sign number z;
    ''' read only by EnergieHaus.
    ''' </summary>
    Private Haus(MaxAspekt - 1, MaxAspekt - 1) As Integer
    ''' <summary>
    ''' Herrscher(h1 - 1, h2 - 1) holds the system-1 points when the planet found from the sign of
    ''' house h1's cusp lies in house h2; read only by EnergieHerrscher. Cells Init leaves unset,
    ''' such as (2, 4), score 0.
    ''' </summary>
    Private Herrscher(MaxAspekt - 1, MaxAspekt - 1) As Integer
    ''' <summary>
    ''' Aspekt(a - 1, b - 1, id - 1) holds system-1 points for aspect id between numbers a and b.
    ''' Init fills explicit blocks only for a &lt; b, matching the calculation, which passes the
    ''' smaller number first. Index pairs with no block, such as (1, 6) for numbers 2 and 7, score 0
    ''' unless the id is 9, 10 or 11, which the closing loop sets for every pair.
    ''' </summary>
    Private Aspekt(MaxAspekt - 1, MaxAspekt - 1, MaxAspekt - 1) As Integer

    ''' <summary>
    ''' One scored pair: En1 &lt; En2 are the two numbers, each flag field holds 1 when that hit was
    ''' found and 0 otherwise, asp_art holds the aspect id with 0 for none, and Summe the total
    ''' points.
    ''' </summary>
    Public Structure EnergieBeziehungItem
        Dim En1 As Integer
        Dim En2 As Integer
        ''' <summary>
        ''' Long, though the largest system-1 total, 85 * 4 + 60 * 2 + 50 * 2 + 100 = 660, fits
        ''' easily in an Integer; GetEnergieBeziehungItem narrows it into an Integer output.
        ''' </summary>
        Dim Summe As Long
        ''' <summary>
        ''' plan_z1 is set when the planet for En1 has sign number En2; plan_z2 is the same with the
        ''' numbers swapped.
        ''' </summary>
        Dim plan_z1 As Integer
        Dim plan_z2 As Integer
        ''' <summary>
        ''' plan_h1 and plan_h2 are set when InHouse places the planet for one number in the house
        ''' equal to the other number.
        ''' </summary>
        Dim plan_h1 As Integer
        Dim plan_h2 As Integer
        ''' <summary>
        ''' plan_her1 and plan_her2 are set when the planet HerrscherID gives for the sign of one
        ''' number's house cusp lies in the house equal to the other number.
        ''' </summary>
        Dim plan_her1 As Integer
        Dim plan_her2 As Integer
        ''' <summary>
        ''' House1 and House2 are set when the cusp of house En1, or En2, has sign number En2, or
        ''' En1.
        ''' </summary>
        Dim House1 As Integer
        Dim House2 As Integer
        ''' <summary>
        ''' Aspect id left after the orb, activity and remapping rules in EnergieBezCalculate; 0
        ''' means no aspect counts.
        ''' </summary>
        Dim asp_art As Integer
    End Structure

    ''' <summary>
    ''' Results of the most recent EnergieBezCalculate, shared by both getters. Emptied at the start
    ''' of every valid calculation, so an index handed out earlier refers to the new list
    ''' afterwards.
    ''' </summary>
    Dim EnergieBeziehungList As New List(Of EnergieBeziehungItem)

    ''' <summary>
    ''' Fills the five tables with the system-1 point values and raises the flag first. It runs
    ''' lazily from EnergieBezCalculate, and nothing resets the tables, so they keep these values
    ''' for the life of the module.
    ''' </summary>
    Private Sub Init()
        _Init = True

        ' Rows are the planet number minus 1 and columns the sign number minus 1; each row skips
        ' its own column.
        PlanetZeichen(0, 1) = 40
        PlanetZeichen(0, 2) = 60
        PlanetZeichen(0, 3) = 60
        PlanetZeichen(0, 4) = 75
        PlanetZeichen(0, 5) = 50
        PlanetZeichen(0, 6) = 60
        PlanetZeichen(0, 7) = 75
        PlanetZeichen(0, 8) = 75
        PlanetZeichen(0, 9) = 75
        PlanetZeichen(0, 10) = 75
        PlanetZeichen(0, 11) = 75
        PlanetZeichen(1, 0) = 75
        PlanetZeichen(1, 2) = 60
        PlanetZeichen(1, 3) = 75
        PlanetZeichen(1, 4) = 85
        PlanetZeichen(1, 5) = 60
        PlanetZeichen(1, 6) = 75
        PlanetZeichen(1, 7) = 75
        PlanetZeichen(1, 8) = 75
        PlanetZeichen(1, 9) = 75
        PlanetZeichen(1, 10) = 75
        PlanetZeichen(1, 11) = 85
        PlanetZeichen(2, 0) = 75
        PlanetZeichen(2, 1) = 50
        PlanetZeichen(2, 3) = 60
        PlanetZeichen(2, 4) = 60
        PlanetZeichen(2, 5) = 60
        PlanetZeichen(2, 6) = 50
        PlanetZeichen(2, 7) = 75
        PlanetZeichen(2, 8) = 75
        PlanetZeichen(2, 9) = 75
        PlanetZeichen(2, 10) = 75
        PlanetZeichen(2, 11) = 75
        PlanetZeichen(3, 0) = 75
        PlanetZeichen(3, 1) = 75
        PlanetZeichen(3, 2) = 60
        PlanetZeichen(3, 4) = 75
        PlanetZeichen(3, 5) = 50
        PlanetZeichen(3, 6) = 75
        PlanetZeichen(3, 7) = 75
        PlanetZeichen(3, 8) = 75
        PlanetZeichen(3, 9) = 75
        PlanetZeichen(3, 10) = 75
        PlanetZeichen(3, 11) = 85
        PlanetZeichen(4, 0) = 75
        PlanetZeichen(4, 1) = 50
        PlanetZeichen(4, 2) = 60
        PlanetZeichen(4, 3) = 60
        PlanetZeichen(4, 5) = 60
        PlanetZeichen(4, 6) = 75
        PlanetZeichen(4, 7) = 75
        PlanetZeichen(4, 8) = 75
        PlanetZeichen(4, 9) = 75
        PlanetZeichen(4, 10) = 75
        PlanetZeichen(4, 11) = 75
        PlanetZeichen(5, 0) = 75
        PlanetZeichen(5, 1) = 50
        PlanetZeichen(5, 2) = 60
        PlanetZeichen(5, 3) = 60
        PlanetZeichen(5, 4) = 60
        PlanetZeichen(5, 6) = 50
        PlanetZeichen(5, 7) = 75
        PlanetZeichen(5, 8) = 75
        PlanetZeichen(5, 9) = 75
        PlanetZeichen(5, 10) = 75
        PlanetZeichen(5, 11) = 75
        PlanetZeichen(6, 0) = 75
        PlanetZeichen(6, 1) = 75
        PlanetZeichen(6, 2) = 60
        PlanetZeichen(6, 3) = 75
        PlanetZeichen(6, 4) = 85
        PlanetZeichen(6, 5) = 60
        PlanetZeichen(6, 7) = 75
        PlanetZeichen(6, 8) = 75
        PlanetZeichen(6, 9) = 75
        PlanetZeichen(6, 10) = 75
        PlanetZeichen(6, 11) = 85
        PlanetZeichen(7, 0) = 25
        PlanetZeichen(7, 1) = 25
        PlanetZeichen(7, 2) = 25
        PlanetZeichen(7, 3) = 25
        PlanetZeichen(7, 4) = 25
        PlanetZeichen(7, 5) = 25
        PlanetZeichen(7, 6) = 25
        PlanetZeichen(7, 8) = 25
        PlanetZeichen(7, 9) = 25
        PlanetZeichen(7, 10) = 25
        PlanetZeichen(7, 11) = 25
        PlanetZeichen(8, 0) = 50
        PlanetZeichen(8, 1) = 60
        PlanetZeichen(8, 2) = 50
        PlanetZeichen(8, 3) = 50
        PlanetZeichen(8, 4) = 50
        PlanetZeichen(8, 5) = 40
        PlanetZeichen(8, 6) = 50
        PlanetZeichen(8, 7) = 50
        PlanetZeichen(8, 9) = 50
        PlanetZeichen(8, 10) = 50
        PlanetZeichen(8, 11) = 50
        PlanetZeichen(9, 0) = 40
        PlanetZeichen(9, 1) = 25
        PlanetZeichen(9, 2) = 40
        PlanetZeichen(9, 3) = 40
        PlanetZeichen(9, 4) = 40
        PlanetZeichen(9, 5) = 25
        PlanetZeichen(9, 6) = 40
        PlanetZeichen(9, 7) = 40
        PlanetZeichen(9, 8) = 40
        PlanetZeichen(9, 10) = 40
        PlanetZeichen(9, 11) = 40
        PlanetZeichen(10, 0) = 25
        PlanetZeichen(10, 1) = 25
        PlanetZeichen(10, 2) = 40
        PlanetZeichen(10, 3) = 25
        PlanetZeichen(10, 4) = 25
        PlanetZeichen(10, 5) = 25
        PlanetZeichen(10, 6) = 25
        PlanetZeichen(10, 7) = 60
        PlanetZeichen(10, 8) = 25
        PlanetZeichen(10, 9) = 25
        PlanetZeichen(10, 11) = 40
        PlanetZeichen(11, 0) = 25
        PlanetZeichen(11, 1) = 25
        PlanetZeichen(11, 2) = 25
        PlanetZeichen(11, 3) = 25
        PlanetZeichen(11, 4) = 25
        PlanetZeichen(11, 5) = 25
        PlanetZeichen(11, 6) = 25
        PlanetZeichen(11, 7) = 50
        PlanetZeichen(11, 8) = 25
        PlanetZeichen(11, 9) = 25
        PlanetZeichen(11, 10) = 25

        ' Same layout, with the house number minus 1 as column; the diagonal is again left at 0.
        PlanetHaus(0, 1) = 40
        PlanetHaus(0, 2) = 60
        PlanetHaus(0, 3) = 75
        PlanetHaus(0, 4) = 60
        PlanetHaus(0, 5) = 50
        PlanetHaus(0, 6) = 75
        PlanetHaus(0, 7) = 85
        PlanetHaus(0, 8) = 75
        PlanetHaus(0, 9) = 60
        PlanetHaus(0, 10) = 60
        PlanetHaus(0, 11) = 85
        PlanetHaus(1, 0) = 85
        PlanetHaus(1, 2) = 60
        PlanetHaus(1, 3) = 75
        PlanetHaus(1, 4) = 60
        PlanetHaus(1, 5) = 60
        PlanetHaus(1, 6) = 60
        PlanetHaus(1, 7) = 85
        PlanetHaus(1, 8) = 60
        PlanetHaus(1, 9) = 60
        PlanetHaus(1, 10) = 60
        PlanetHaus(1, 11) = 85
        PlanetHaus(2, 0) = 75
        PlanetHaus(2, 1) = 50
        PlanetHaus(2, 3) = 75
        PlanetHaus(2, 4) = 60
        PlanetHaus(2, 5) = 60
        PlanetHaus(2, 6) = 50
        PlanetHaus(2, 7) = 75
        PlanetHaus(2, 8) = 85
        PlanetHaus(2, 9) = 60
        PlanetHaus(2, 10) = 60
        PlanetHaus(2, 11) = 75
        PlanetHaus(3, 0) = 85
        PlanetHaus(3, 1) = 75
        PlanetHaus(3, 2) = 60
        PlanetHaus(3, 4) = 60
        PlanetHaus(3, 5) = 50
        PlanetHaus(3, 6) = 75
        PlanetHaus(3, 7) = 85
        PlanetHaus(3, 8) = 85
        PlanetHaus(3, 9) = 60
        PlanetHaus(3, 10) = 60
        PlanetHaus(3, 11) = 85
        PlanetHaus(4, 0) = 85
        PlanetHaus(4, 1) = 50
        PlanetHaus(4, 2) = 60
        PlanetHaus(4, 3) = 75
        PlanetHaus(4, 5) = 60
        PlanetHaus(4, 6) = 75
        PlanetHaus(4, 7) = 75
        PlanetHaus(4, 8) = 75
        PlanetHaus(4, 9) = 60
        PlanetHaus(4, 10) = 60
        PlanetHaus(4, 11) = 75
        PlanetHaus(5, 0) = 75
        PlanetHaus(5, 1) = 50
        PlanetHaus(5, 2) = 60
        PlanetHaus(5, 3) = 75
        PlanetHaus(5, 4) = 60
        PlanetHaus(5, 6) = 50
        PlanetHaus(5, 7) = 75
        PlanetHaus(5, 8) = 85
        PlanetHaus(5, 9) = 60
        PlanetHaus(5, 10) = 60
        PlanetHaus(5, 11) = 75
        PlanetHaus(6, 0) = 85
        PlanetHaus(6, 1) = 60
        PlanetHaus(6, 2) = 60
        PlanetHaus(6, 3) = 75
        PlanetHaus(6, 4) = 60
        PlanetHaus(6, 5) = 60
        PlanetHaus(6, 7) = 85
        PlanetHaus(6, 8) = 60
        PlanetHaus(6, 9) = 60
        PlanetHaus(6, 10) = 60
        PlanetHaus(6, 11) = 85
        PlanetHaus(7, 0) = 75
        PlanetHaus(7, 1) = 50
        PlanetHaus(7, 2) = 60
        PlanetHaus(7, 3) = 75
        PlanetHaus(7, 4) = 60
        PlanetHaus(7, 5) = 50
        PlanetHaus(7, 6) = 75
        PlanetHaus(7, 8) = 75
        PlanetHaus(7, 9) = 60
        PlanetHaus(7, 10) = 85
        PlanetHaus(7, 11) = 85
        PlanetHaus(8, 0) = 85
        PlanetHaus(8, 1) = 85
        PlanetHaus(8, 2) = 60
        PlanetHaus(8, 3) = 75
        PlanetHaus(8, 4) = 60
        PlanetHaus(8, 5) = 50
        PlanetHaus(8, 6) = 75
        PlanetHaus(8, 7) = 75
        PlanetHaus(8, 9) = 60
        PlanetHaus(8, 10) = 60
        PlanetHaus(8, 11) = 85
        PlanetHaus(9, 0) = 75
        PlanetHaus(9, 1) = 50
        PlanetHaus(9, 2) = 60
        PlanetHaus(9, 3) = 75
        PlanetHaus(9, 4) = 60
        PlanetHaus(9, 5) = 50
        PlanetHaus(9, 6) = 75
        PlanetHaus(9, 7) = 75
        PlanetHaus(9, 8) = 75
        PlanetHaus(9, 10) = 60
        PlanetHaus(9, 11) = 75
        PlanetHaus(10, 0) = 75
        PlanetHaus(10, 1) = 50
        PlanetHaus(10, 2) = 60
        PlanetHaus(10, 3) = 75
        PlanetHaus(10, 4) = 60
        PlanetHaus(10, 5) = 50
        PlanetHaus(10, 6) = 75
        PlanetHaus(10, 7) = 85
        PlanetHaus(10, 8) = 75
        PlanetHaus(10, 9) = 60
        PlanetHaus(10, 11) = 85
        PlanetHaus(11, 0) = 75
        PlanetHaus(11, 1) = 50
        PlanetHaus(11, 2) = 60
        PlanetHaus(11, 3) = 75
        PlanetHaus(11, 4) = 60
        PlanetHaus(11, 5) = 50
        PlanetHaus(11, 6) = 75
        PlanetHaus(11, 7) = 85
        PlanetHaus(11, 8) = 75
        PlanetHaus(11, 9) = 60
        PlanetHaus(11, 10) = 85

        ' Rows are the house number minus 1 and columns the sign number of that house's cusp minus
        ' 1.
        Haus(0, 1) = 25
        Haus(0, 2) = 50
        Haus(0, 3) = 50
        Haus(0, 4) = 50
        Haus(0, 5) = 40
        Haus(0, 6) = 50
        Haus(0, 7) = 50
        Haus(0, 8) = 50
        Haus(0, 9) = 50
        Haus(0, 10) = 50
        Haus(0, 11) = 50
        Haus(1, 0) = 25
        Haus(1, 2) = 25
        Haus(1, 3) = 40
        Haus(1, 4) = 25
        Haus(1, 5) = 50
        Haus(1, 6) = 40
        Haus(1, 7) = 25
        Haus(1, 8) = 40
        Haus(1, 9) = 50
        Haus(1, 10) = 25
        Haus(1, 11) = 25
        Haus(2, 0) = 40
        Haus(2, 1) = 25
        Haus(2, 3) = 40
        Haus(2, 4) = 40
        Haus(2, 5) = 40
        Haus(2, 6) = 25
        Haus(2, 7) = 40
        Haus(2, 8) = 40
        Haus(2, 9) = 40
        Haus(2, 10) = 25
        Haus(2, 11) = 25
        Haus(3, 0) = 40
        Haus(3, 1) = 40
        Haus(3, 2) = 50
        Haus(3, 4) = 50
        Haus(3, 5) = 40
        Haus(3, 6) = 50
        Haus(3, 7) = 50
        Haus(3, 8) = 50
        Haus(3, 9) = 50
        Haus(3, 10) = 50
        Haus(3, 11) = 50
        Haus(4, 0) = 40
        Haus(4, 1) = 25
        Haus(4, 2) = 40
        Haus(4, 3) = 40
        Haus(4, 5) = 40
        Haus(4, 6) = 40
        Haus(4, 7) = 40
        Haus(4, 8) = 40
        Haus(4, 9) = 40
        Haus(4, 10) = 40
        Haus(4, 11) = 40
        Haus(5, 0) = 25
        Haus(5, 1) = 40
        Haus(5, 2) = 40
        Haus(5, 3) = 40
        Haus(5, 4) = 40
        Haus(5, 6) = 25
        Haus(5, 7) = 25
        Haus(5, 8) = 25
        Haus(5, 9) = 25
        Haus(5, 10) = 40
        Haus(5, 11) = 40
        Haus(6, 0) = 50
        Haus(6, 1) = 40
        Haus(6, 2) = 25
        Haus(6, 3) = 50
        Haus(6, 4) = 50
        Haus(6, 5) = 40
        Haus(6, 7) = 50
        Haus(6, 8) = 40
        Haus(6, 9) = 25
        Haus(6, 10) = 50
        Haus(6, 11) = 50
        Haus(7, 0) = 40
        Haus(7, 1) = 25
        Haus(7, 2) = 40
        Haus(7, 3) = 40
        Haus(7, 4) = 40
        Haus(7, 5) = 25
        Haus(7, 6) = 40
        Haus(7, 8) = 40
        Haus(7, 9) = 40
        Haus(7, 10) = 60
        Haus(7, 11) = 60
        Haus(8, 0) = 40
        Haus(8, 1) = 40
        Haus(8, 2) = 40
        Haus(8, 3) = 40
        Haus(8, 4) = 40
        Haus(8, 5) = 25
        Haus(8, 6) = 40
        Haus(8, 7) = 40
        Haus(8, 9) = 40
        Haus(8, 10) = 40
        Haus(8, 11) = 40
        Haus(9, 0) = 50
        Haus(9, 1) = 50
        Haus(9, 2) = 50
        Haus(9, 3) = 50
        Haus(9, 4) = 50
        Haus(9, 5) = 40
        Haus(9, 6) = 40
        Haus(9, 7) = 50
        Haus(9, 8) = 50
        Haus(9, 10) = 50
        Haus(9, 11) = 50
        Haus(10, 0) = 40
        Haus(10, 1) = 25
        Haus(10, 2) = 25
        Haus(10, 3) = 40
        Haus(10, 4) = 40
        Haus(10, 5) = 40
        Haus(10, 6) = 40
        Haus(10, 7) = 60
        Haus(10, 8) = 40
        Haus(10, 9) = 40
        Haus(10, 11) = 60
        Haus(11, 0) = 40
        Haus(11, 1) = 25
        Haus(11, 2) = 25
        Haus(11, 3) = 40
        Haus(11, 4) = 40
        Haus(11, 5) = 40
        Haus(11, 6) = 40
        Haus(11, 7) = 60
        Haus(11, 8) = 40
        Haus(11, 9) = 40
        Haus(11, 10) = 60


        ' Rows and columns are both house numbers minus 1. Row 2 skips column 4 as well as its
        ' own, so Herrscher(2, 4) keeps 0.
        Herrscher(0, 1) = 25
        Herrscher(0, 2) = 40
        Herrscher(0, 3) = 40
        Herrscher(0, 4) = 40
        Herrscher(0, 5) = 40
        Herrscher(0, 6) = 40
        Herrscher(0, 7) = 40
        Herrscher(0, 8) = 40
        Herrscher(0, 9) = 40
        Herrscher(0, 10) = 40
        Herrscher(0, 11) = 40
        Herrscher(1, 0) = 25
        Herrscher(1, 2) = 25
        Herrscher(1, 3) = 25
        Herrscher(1, 4) = 25
        Herrscher(1, 5) = 25
        Herrscher(1, 6) = 25
        Herrscher(1, 7) = 25
        Herrscher(1, 8) = 25
        Herrscher(1, 9) = 25
        Herrscher(1, 10) = 25
        Herrscher(1, 11) = 25
        Herrscher(2, 0) = 25
        Herrscher(2, 1) = 25
        Herrscher(2, 3) = 25
        Herrscher(2, 5) = 25
        Herrscher(2, 6) = 25
        Herrscher(2, 7) = 25
        Herrscher(2, 8) = 25
        Herrscher(2, 9) = 25
        Herrscher(2, 10) = 25
        Herrscher(2, 11) = 25
        Herrscher(3, 0) = 25
        Herrscher(3, 1) = 25
        Herrscher(3, 2) = 25
        Herrscher(3, 4) = 25
        Herrscher(3, 5) = 25
        Herrscher(3, 6) = 25
        Herrscher(3, 7) = 25
        Herrscher(3, 8) = 25
        Herrscher(3, 9) = 25
        Herrscher(3, 10) = 25
        Herrscher(3, 11) = 25
        Herrscher(4, 0) = 25
        Herrscher(4, 1) = 25
        Herrscher(4, 2) = 25
        Herrscher(4, 3) = 25
        Herrscher(4, 5) = 25
        Herrscher(4, 6) = 25
        Herrscher(4, 7) = 25
        Herrscher(4, 8) = 25
        Herrscher(4, 9) = 25
        Herrscher(4, 10) = 25
        Herrscher(4, 11) = 25
        Herrscher(5, 0) = 25
        Herrscher(5, 1) = 25
        Herrscher(5, 2) = 25
        Herrscher(5, 3) = 25
        Herrscher(5, 4) = 25
        Herrscher(5, 6) = 25
        Herrscher(5, 7) = 25
        Herrscher(5, 8) = 25
        Herrscher(5, 9) = 25
        Herrscher(5, 10) = 25
        Herrscher(5, 11) = 25
        Herrscher(6, 0) = 25
        Herrscher(6, 1) = 25
        Herrscher(6, 2) = 25
        Herrscher(6, 3) = 25
        Herrscher(6, 4) = 25
        Herrscher(6, 5) = 25
        Herrscher(6, 7) = 25
        Herrscher(6, 8) = 25
        Herrscher(6, 9) = 25
        Herrscher(6, 10) = 25
        Herrscher(6, 11) = 25
        Herrscher(7, 0) = 25
        Herrscher(7, 1) = 25
        Herrscher(7, 2) = 25
        Herrscher(7, 3) = 25
        Herrscher(7, 4) = 25
        Herrscher(7, 5) = 25
        Herrscher(7, 6) = 25
        Herrscher(7, 8) = 25
        Herrscher(7, 9) = 25
        Herrscher(7, 10) = 50
        Herrscher(7, 11) = 50
        Herrscher(8, 0) = 25
        Herrscher(8, 1) = 25
        Herrscher(8, 2) = 25
        Herrscher(8, 3) = 25
        Herrscher(8, 4) = 25
        Herrscher(8, 5) = 25
        Herrscher(8, 6) = 25
        Herrscher(8, 7) = 25
        Herrscher(8, 9) = 25
        Herrscher(8, 10) = 25
        Herrscher(8, 11) = 25
        Herrscher(9, 0) = 25
        Herrscher(9, 1) = 25
        Herrscher(9, 2) = 25
        Herrscher(9, 3) = 25
        Herrscher(9, 4) = 25
        Herrscher(9, 5) = 25
        Herrscher(9, 6) = 25
        Herrscher(9, 7) = 25
        Herrscher(9, 8) = 25
        Herrscher(9, 10) = 25
        Herrscher(9, 11) = 25
        Herrscher(10, 0) = 25
        Herrscher(10, 1) = 25
        Herrscher(10, 2) = 25
        Herrscher(10, 3) = 25
        Herrscher(10, 4) = 25
        Herrscher(10, 5) = 25
        Herrscher(10, 6) = 25
        Herrscher(10, 7) = 50
        Herrscher(10, 8) = 25
        Herrscher(10, 9) = 25
        Herrscher(10, 11) = 50
        Herrscher(11, 0) = 25
        Herrscher(11, 1) = 25
        Herrscher(11, 2) = 25
        Herrscher(11, 3) = 25
        Herrscher(11, 4) = 25
        Herrscher(11, 5) = 25
        Herrscher(11, 6) = 25
        Herrscher(11, 7) = 50
        Herrscher(11, 8) = 25
        Herrscher(11, 9) = 25
        Herrscher(11, 10) = 50

        ' Aspect blocks follow, one per zero-based pair (a, b) with a < b. Inside a block the
        ' third index is the aspect id minus 1; the blocks set ids 1 to 8 and 12, while ids 9 to
        ' 11 come from the loop at the end.
        Aspekt(0, 1, 0) = 100 'angefragt 2013-07-29
        Aspekt(0, 1, 1) = 100
        Aspekt(0, 1, 2) = 100
        Aspekt(0, 1, 3) = 100
        Aspekt(0, 1, 4) = 85
        Aspekt(0, 1, 5) = 60
        Aspekt(0, 1, 6) = 75
        Aspekt(0, 1, 7) = 75
        Aspekt(0, 1, 11) = 50

        Aspekt(0, 2, 0) = 100
        Aspekt(0, 2, 1) = 100
        Aspekt(0, 2, 2) = 100
        Aspekt(0, 2, 3) = 100
        Aspekt(0, 2, 4) = 85
        Aspekt(0, 2, 5) = 60
        Aspekt(0, 2, 6) = 75
        Aspekt(0, 2, 7) = 75
        Aspekt(0, 2, 11) = 50

        Aspekt(0, 3, 0) = 100
        Aspekt(0, 3, 1) = 100
        Aspekt(0, 3, 2) = 100
        Aspekt(0, 3, 3) = 100
        Aspekt(0, 3, 4) = 85
        Aspekt(0, 3, 5) = 60
        Aspekt(0, 3, 6) = 75
        Aspekt(0, 3, 7) = 75
        Aspekt(0, 3, 11) = 50

        Aspekt(0, 4, 0) = 100
        Aspekt(0, 4, 1) = 100
        Aspekt(0, 4, 2) = 100
        Aspekt(0, 4, 3) = 100
        Aspekt(0, 4, 4) = 85
        Aspekt(0, 4, 5) = 60
        Aspekt(0, 4, 6) = 75
        Aspekt(0, 4, 7) = 75
        Aspekt(0, 4, 11) = 50

        Aspekt(0, 5, 0) = 100
        Aspekt(0, 5, 1) = 100
        Aspekt(0, 5, 2) = 100
        Aspekt(0, 5, 3) = 100
        Aspekt(0, 5, 4) = 85
        Aspekt(0, 5, 5) = 60
        Aspekt(0, 5, 6) = 75
        Aspekt(0, 5, 7) = 75
        Aspekt(0, 5, 11) = 50

        Aspekt(0, 6, 0) = 100
        Aspekt(0, 6, 1) = 100
        Aspekt(0, 6, 2) = 100
        Aspekt(0, 6, 3) = 100
        Aspekt(0, 6, 4) = 85
        Aspekt(0, 6, 5) = 60
        Aspekt(0, 6, 6) = 75
        Aspekt(0, 6, 7) = 75
        Aspekt(0, 6, 11) = 50

        Aspekt(0, 7, 0) = 100
        Aspekt(0, 7, 1) = 100
        Aspekt(0, 7, 2) = 60
        Aspekt(0, 7, 3) = 100
        Aspekt(0, 7, 4) = 50
        Aspekt(0, 7, 5) = 75
        Aspekt(0, 7, 6) = 85
        Aspekt(0, 7, 7) = 85
        Aspekt(0, 7, 11) = 40

        Aspekt(0, 8, 0) = 100
        Aspekt(0, 8, 1) = 100
        Aspekt(0, 8, 2) = 100
        Aspekt(0, 8, 3) = 100
        Aspekt(0, 8, 4) = 85
        Aspekt(0, 8, 5) = 60
        Aspekt(0, 8, 6) = 75
        Aspekt(0, 8, 7) = 75
        Aspekt(0, 8, 11) = 50

        Aspekt(0, 9, 0) = 100
        Aspekt(0, 9, 1) = 100
        Aspekt(0, 9, 2) = 60
        Aspekt(0, 9, 3) = 100
        Aspekt(0, 9, 4) = 50
        Aspekt(0, 9, 5) = 75
        Aspekt(0, 9, 6) = 85
        Aspekt(0, 9, 7) = 85
        Aspekt(0, 9, 11) = 40

        Aspekt(0, 10, 0) = 100
        Aspekt(0, 10, 1) = 100
        Aspekt(0, 10, 2) = 60
        Aspekt(0, 10, 3) = 100
        Aspekt(0, 10, 4) = 50
        Aspekt(0, 10, 5) = 75
        Aspekt(0, 10, 6) = 85
        Aspekt(0, 10, 7) = 85
        Aspekt(0, 10, 11) = 40

        Aspekt(0, 11, 0) = 100
        Aspekt(0, 11, 1) = 100
        Aspekt(0, 11, 2) = 60
        Aspekt(0, 11, 3) = 100
        Aspekt(0, 11, 4) = 50
        Aspekt(0, 11, 5) = 75
        Aspekt(0, 11, 6) = 85
        Aspekt(0, 11, 7) = 85
        Aspekt(0, 11, 11) = 40

        ' Several blocks, such as (1, 2), (1, 4), (1, 5) and (2, 4), use 85 instead of 60 for id 6
        ' and 75 instead of 50 for id 12.
        Aspekt(1, 2, 0) = 100
        Aspekt(1, 2, 1) = 100
        Aspekt(1, 2, 2) = 60
        Aspekt(1, 2, 3) = 100
        Aspekt(1, 2, 4) = 85
        Aspekt(1, 2, 5) = 85
        Aspekt(1, 2, 6) = 75
        Aspekt(1, 2, 7) = 75
        Aspekt(1, 2, 11) = 75

        Aspekt(1, 3, 0) = 100
        Aspekt(1, 3, 1) = 100
        Aspekt(1, 3, 2) = 100
        Aspekt(1, 3, 3) = 100
        Aspekt(1, 3, 4) = 85
        Aspekt(1, 3, 5) = 60
        Aspekt(1, 3, 6) = 60
        Aspekt(1, 3, 7) = 60
        Aspekt(1, 3, 11) = 85

        Aspekt(1, 4, 0) = 100
        Aspekt(1, 4, 1) = 100
        Aspekt(1, 4, 2) = 100
        Aspekt(1, 4, 3) = 100
        Aspekt(1, 4, 4) = 85
        Aspekt(1, 4, 5) = 85
        Aspekt(1, 4, 6) = 75
        Aspekt(1, 4, 7) = 75
        Aspekt(1, 4, 11) = 75

        Aspekt(1, 5, 0) = 100
        Aspekt(1, 5, 1) = 100
        Aspekt(1, 5, 2) = 60
        Aspekt(1, 5, 3) = 100
        Aspekt(1, 5, 4) = 85
        Aspekt(1, 5, 5) = 85
        Aspekt(1, 5, 6) = 75
        Aspekt(1, 5, 7) = 75
        Aspekt(1, 5, 11) = 75

        Aspekt(1, 7, 0) = 100
        Aspekt(1, 7, 1) = 100
        Aspekt(1, 7, 2) = 60
        Aspekt(1, 7, 3) = 100
        Aspekt(1, 7, 4) = 50
        Aspekt(1, 7, 5) = 75
        Aspekt(1, 7, 6) = 85
        Aspekt(1, 7, 7) = 85
        Aspekt(1, 7, 11) = 40

        Aspekt(1, 8, 0) = 100
        Aspekt(1, 8, 1) = 100
        Aspekt(1, 8, 2) = 100
        Aspekt(1, 8, 3) = 100
        Aspekt(1, 8, 4) = 85
        Aspekt(1, 8, 5) = 60
        Aspekt(1, 8, 6) = 75
        Aspekt(1, 8, 7) = 75
        Aspekt(1, 8, 11) = 50

        Aspekt(1, 9, 0) = 100
        Aspekt(1, 9, 1) = 100
        Aspekt(1, 9, 2) = 60
        Aspekt(1, 9, 3) = 100
        Aspekt(1, 9, 4) = 50
        Aspekt(1, 9, 5) = 75
        Aspekt(1, 9, 6) = 85
        Aspekt(1, 9, 7) = 85
        Aspekt(1, 9, 11) = 40

        Aspekt(1, 10, 0) = 100
        Aspekt(1, 10, 1) = 100
        Aspekt(1, 10, 2) = 60
        Aspekt(1, 10, 3) = 100
        Aspekt(1, 10, 4) = 50
        Aspekt(1, 10, 5) = 75
        Aspekt(1, 10, 6) = 85
        Aspekt(1, 10, 7) = 85
        Aspekt(1, 10, 11) = 40

        Aspekt(1, 11, 0) = 100
        Aspekt(1, 11, 1) = 100
        Aspekt(1, 11, 2) = 100
        Aspekt(1, 11, 3) = 100
        Aspekt(1, 11, 4) = 85
        Aspekt(1, 11, 5) = 60
        Aspekt(1, 11, 6) = 75
        Aspekt(1, 11, 7) = 75
        Aspekt(1, 11, 11) = 50


        Aspekt(2, 3, 0) = 100
        Aspekt(2, 3, 1) = 100
        Aspekt(2, 3, 2) = 100
        Aspekt(2, 3, 3) = 100
        Aspekt(2, 3, 4) = 85
        Aspekt(2, 3, 5) = 60
        Aspekt(2, 3, 6) = 75
        Aspekt(2, 3, 7) = 75
        Aspekt(2, 3, 11) = 50

        Aspekt(2, 4, 0) = 100
        Aspekt(2, 4, 1) = 100
        Aspekt(2, 4, 2) = 100
        Aspekt(2, 4, 3) = 100
        Aspekt(2, 4, 4) = 85
        Aspekt(2, 4, 5) = 85
        Aspekt(2, 4, 6) = 75
        Aspekt(2, 4, 7) = 75
        Aspekt(2, 4, 11) = 75

        Aspekt(2, 7, 0) = 100
        Aspekt(2, 7, 1) = 100
        Aspekt(2, 7, 2) = 60
        Aspekt(2, 7, 3) = 100
        Aspekt(2, 7, 4) = 50
        Aspekt(2, 7, 5) = 75
        Aspekt(2, 7, 6) = 85
        Aspekt(2, 7, 7) = 85
        Aspekt(2, 7, 11) = 40

        Aspekt(2, 8, 0) = 100
        Aspekt(2, 8, 1) = 100
        Aspekt(2, 8, 2) = 100
        Aspekt(2, 8, 3) = 100
        Aspekt(2, 8, 4) = 85
        Aspekt(2, 8, 5) = 60
        Aspekt(2, 8, 6) = 75
        Aspekt(2, 8, 7) = 75
        Aspekt(2, 8, 11) = 50

        Aspekt(2, 9, 0) = 100
        Aspekt(2, 9, 1) = 100
        Aspekt(2, 9, 2) = 60
        Aspekt(2, 9, 3) = 100
        Aspekt(2, 9, 4) = 50
        Aspekt(2, 9, 5) = 75
        Aspekt(2, 9, 6) = 85
        Aspekt(2, 9, 7) = 85
        Aspekt(2, 9, 11) = 40

        Aspekt(2, 10, 0) = 100
        Aspekt(2, 10, 1) = 100
        Aspekt(2, 10, 2) = 60
        Aspekt(2, 10, 3) = 100
        Aspekt(2, 10, 4) = 50
        Aspekt(2, 10, 5) = 75
        Aspekt(2, 10, 6) = 85
        Aspekt(2, 10, 7) = 85
        Aspekt(2, 10, 11) = 40

        Aspekt(2, 11, 0) = 100
        Aspekt(2, 11, 1) = 100
        Aspekt(2, 11, 2) = 60
        Aspekt(2, 11, 3) = 100
        Aspekt(2, 11, 4) = 50
        Aspekt(2, 11, 5) = 75
        Aspekt(2, 11, 6) = 85
        Aspekt(2, 11, 7) = 85
        Aspekt(2, 11, 11) = 40


        Aspekt(3, 4, 0) = 100
        Aspekt(3, 4, 1) = 100
        Aspekt(3, 4, 2) = 100
        Aspekt(3, 4, 3) = 100
        Aspekt(3, 4, 4) = 85
        Aspekt(3, 4, 5) = 60
        Aspekt(3, 4, 6) = 75
        Aspekt(3, 4, 7) = 75
        Aspekt(3, 4, 11) = 50

        Aspekt(3, 7, 0) = 100
        Aspekt(3, 7, 1) = 100
        Aspekt(3, 7, 2) = 60
        Aspekt(3, 7, 3) = 100
        Aspekt(3, 7, 4) = 50
        Aspekt(3, 7, 5) = 75
        Aspekt(3, 7, 6) = 85
        Aspekt(3, 7, 7) = 85
        Aspekt(3, 7, 11) = 40

        Aspekt(3, 8, 0) = 100
        Aspekt(3, 8, 1) = 100
        Aspekt(3, 8, 2) = 100
        Aspekt(3, 8, 3) = 100
        Aspekt(3, 8, 4) = 85
        Aspekt(3, 8, 5) = 60
        Aspekt(3, 8, 6) = 75
        Aspekt(3, 8, 7) = 75
        Aspekt(3, 8, 11) = 50

        Aspekt(3, 9, 0) = 100
        Aspekt(3, 9, 1) = 100
        Aspekt(3, 9, 2) = 60
        Aspekt(3, 9, 3) = 100
        Aspekt(3, 9, 4) = 50
        Aspekt(3, 9, 5) = 75
        Aspekt(3, 9, 6) = 85
        Aspekt(3, 9, 7) = 85
        Aspekt(3, 9, 11) = 40

        Aspekt(3, 10, 0) = 100
        Aspekt(3, 10, 1) = 100
        Aspekt(3, 10, 2) = 60
        Aspekt(3, 10, 3) = 100
        Aspekt(3, 10, 4) = 50
        Aspekt(3, 10, 5) = 75
        Aspekt(3, 10, 6) = 85
        Aspekt(3, 10, 7) = 85
        Aspekt(3, 10, 11) = 40

        Aspekt(3, 11, 0) = 100
        Aspekt(3, 11, 1) = 100
        Aspekt(3, 11, 2) = 100
        Aspekt(3, 11, 3) = 100
        Aspekt(3, 11, 4) = 85
        Aspekt(3, 11, 5) = 60
        Aspekt(3, 11, 6) = 75
        Aspekt(3, 11, 7) = 75
        Aspekt(3, 11, 11) = 50


        Aspekt(4, 7, 0) = 100
        Aspekt(4, 7, 1) = 100
        Aspekt(4, 7, 2) = 60
        Aspekt(4, 7, 3) = 100
        Aspekt(4, 7, 4) = 50
        Aspekt(4, 7, 5) = 75
        Aspekt(4, 7, 6) = 85
        Aspekt(4, 7, 7) = 85
        Aspekt(4, 7, 11) = 40

        Aspekt(4, 8, 0) = 100
        Aspekt(4, 8, 1) = 100
        Aspekt(4, 8, 2) = 100
        Aspekt(4, 8, 3) = 100
        Aspekt(4, 8, 4) = 85
        Aspekt(4, 8, 5) = 60
        Aspekt(4, 8, 6) = 75
        Aspekt(4, 8, 7) = 75
        Aspekt(4, 8, 11) = 50

        Aspekt(4, 9, 0) = 100
        Aspekt(4, 9, 1) = 100
        Aspekt(4, 9, 2) = 60
        Aspekt(4, 9, 3) = 100
        Aspekt(4, 9, 4) = 50
        Aspekt(4, 9, 5) = 75
        Aspekt(4, 9, 6) = 85
        Aspekt(4, 9, 7) = 85
        Aspekt(4, 9, 11) = 40

        Aspekt(4, 10, 0) = 100
        Aspekt(4, 10, 1) = 100
        Aspekt(4, 10, 2) = 60
        Aspekt(4, 10, 3) = 100
        Aspekt(4, 10, 4) = 50
        Aspekt(4, 10, 5) = 75
        Aspekt(4, 10, 6) = 85
        Aspekt(4, 10, 7) = 85
        Aspekt(4, 10, 11) = 40

        Aspekt(4, 11, 0) = 100
        Aspekt(4, 11, 1) = 100
        Aspekt(4, 11, 2) = 60
        Aspekt(4, 11, 3) = 100
        Aspekt(4, 11, 4) = 50
        Aspekt(4, 11, 5) = 75
        Aspekt(4, 11, 6) = 85
        Aspekt(4, 11, 7) = 85
        Aspekt(4, 11, 11) = 40


        Aspekt(5, 7, 0) = 100
        Aspekt(5, 7, 1) = 100
        Aspekt(5, 7, 2) = 60
        Aspekt(5, 7, 3) = 100
        Aspekt(5, 7, 4) = 50
        Aspekt(5, 7, 5) = 75
        Aspekt(5, 7, 6) = 85
        Aspekt(5, 7, 7) = 85
        Aspekt(5, 7, 11) = 40

        Aspekt(5, 8, 0) = 100
        Aspekt(5, 8, 1) = 100
        Aspekt(5, 8, 2) = 100
        Aspekt(5, 8, 3) = 100
        Aspekt(5, 8, 4) = 85
        Aspekt(5, 8, 5) = 60
        Aspekt(5, 8, 6) = 75
        Aspekt(5, 8, 7) = 75
        Aspekt(5, 8, 11) = 50

        Aspekt(5, 9, 0) = 100
        Aspekt(5, 9, 1) = 100
        Aspekt(5, 9, 2) = 60
        Aspekt(5, 9, 3) = 100
        Aspekt(5, 9, 4) = 50
        Aspekt(5, 9, 5) = 75
        Aspekt(5, 9, 6) = 85
        Aspekt(5, 9, 7) = 85
        Aspekt(5, 9, 11) = 40

        Aspekt(5, 10, 0) = 100
        Aspekt(5, 10, 1) = 100
        Aspekt(5, 10, 2) = 60
        Aspekt(5, 10, 3) = 100
        Aspekt(5, 10, 4) = 50
        Aspekt(5, 10, 5) = 75
        Aspekt(5, 10, 6) = 85
        Aspekt(5, 10, 7) = 85
        Aspekt(5, 10, 11) = 40

        Aspekt(5, 11, 0) = 100
        Aspekt(5, 11, 1) = 100
        Aspekt(5, 11, 2) = 60
        Aspekt(5, 11, 3) = 100
        Aspekt(5, 11, 4) = 50
        Aspekt(5, 11, 5) = 75
        Aspekt(5, 11, 6) = 85
        Aspekt(5, 11, 7) = 85
        Aspekt(5, 11, 11) = 40

        Aspekt(6, 7, 0) = 100
        Aspekt(6, 7, 1) = 100
        Aspekt(6, 7, 2) = 60
        Aspekt(6, 7, 3) = 100
        Aspekt(6, 7, 4) = 50
        Aspekt(6, 7, 5) = 75
        Aspekt(6, 7, 6) = 85
        Aspekt(6, 7, 7) = 85
        Aspekt(6, 7, 11) = 40

        Aspekt(6, 8, 0) = 100
        Aspekt(6, 8, 1) = 100
        Aspekt(6, 8, 2) = 100
        Aspekt(6, 8, 3) = 100
        Aspekt(6, 8, 4) = 85
        Aspekt(6, 8, 5) = 60
        Aspekt(6, 8, 6) = 75
        Aspekt(6, 8, 7) = 75
        Aspekt(6, 8, 11) = 50

        Aspekt(6, 9, 0) = 100
        Aspekt(6, 9, 1) = 100
        Aspekt(6, 9, 2) = 60
        Aspekt(6, 9, 3) = 100
        Aspekt(6, 9, 4) = 50
        Aspekt(6, 9, 5) = 75
        Aspekt(6, 9, 6) = 85
        Aspekt(6, 9, 7) = 85
        Aspekt(6, 9, 11) = 40

        Aspekt(6, 10, 0) = 100
        Aspekt(6, 10, 1) = 100
        Aspekt(6, 10, 2) = 60
        Aspekt(6, 10, 3) = 100
        Aspekt(6, 10, 4) = 50
        Aspekt(6, 10, 5) = 75
        Aspekt(6, 10, 6) = 85
        Aspekt(6, 10, 7) = 85
        Aspekt(6, 10, 11) = 40

        Aspekt(6, 11, 0) = 100
        Aspekt(6, 11, 1) = 100
        Aspekt(6, 11, 2) = 100
        Aspekt(6, 11, 3) = 100
        Aspekt(6, 11, 4) = 85
        Aspekt(6, 11, 5) = 60
        Aspekt(6, 11, 6) = 75
        Aspekt(6, 11, 7) = 75
        Aspekt(6, 11, 11) = 50

        Aspekt(7, 8, 0) = 100
        Aspekt(7, 8, 1) = 100
        Aspekt(7, 8, 2) = 60
        Aspekt(7, 8, 3) = 100
        Aspekt(7, 8, 4) = 50
        Aspekt(7, 8, 5) = 75
        Aspekt(7, 8, 6) = 85
        Aspekt(7, 8, 7) = 85
        Aspekt(7, 8, 11) = 40

        Aspekt(7, 9, 0) = 100
        Aspekt(7, 9, 1) = 100
        Aspekt(7, 9, 2) = 60
        Aspekt(7, 9, 3) = 100
        Aspekt(7, 9, 4) = 50
        Aspekt(7, 9, 5) = 75
        Aspekt(7, 9, 6) = 85
        Aspekt(7, 9, 7) = 85
        Aspekt(7, 9, 11) = 40

        ' Blocks (7, 10), (7, 11) and (10, 11) differ from the common patterns, giving 75 or 100
        ' for id 5 and 75 for ids 6 to 8 and 12.
        Aspekt(7, 10, 0) = 100
        Aspekt(7, 10, 1) = 100
        Aspekt(7, 10, 2) = 100
        Aspekt(7, 10, 3) = 100
        Aspekt(7, 10, 4) = 75
        Aspekt(7, 10, 5) = 75
        Aspekt(7, 10, 6) = 75
        Aspekt(7, 10, 7) = 75
        Aspekt(7, 10, 11) = 75

        Aspekt(7, 11, 0) = 100
        Aspekt(7, 11, 1) = 100
        Aspekt(7, 11, 2) = 100
        Aspekt(7, 11, 3) = 100
        Aspekt(7, 11, 4) = 100
        Aspekt(7, 11, 5) = 75
        Aspekt(7, 11, 6) = 75
        Aspekt(7, 11, 7) = 75
        Aspekt(7, 11, 11) = 75

        Aspekt(8, 9, 0) = 100
        Aspekt(8, 9, 1) = 100
        Aspekt(8, 9, 2) = 60
        Aspekt(8, 9, 3) = 100
        Aspekt(8, 9, 4) = 50
        Aspekt(8, 9, 5) = 75
        Aspekt(8, 9, 6) = 85
        Aspekt(8, 9, 7) = 85
        Aspekt(8, 9, 11) = 40

        Aspekt(8, 10, 0) = 100
        Aspekt(8, 10, 1) = 100
        Aspekt(8, 10, 2) = 60
        Aspekt(8, 10, 3) = 100
        Aspekt(8, 10, 4) = 50
        Aspekt(8, 10, 5) = 75
        Aspekt(8, 10, 6) = 85
        Aspekt(8, 10, 7) = 85
        Aspekt(8, 10, 11) = 40

        Aspekt(8, 11, 0) = 100
        Aspekt(8, 11, 1) = 100
        Aspekt(8, 11, 2) = 100
        Aspekt(8, 11, 3) = 100
        Aspekt(8, 11, 4) = 85
        Aspekt(8, 11, 5) = 60
        Aspekt(8, 11, 6) = 75
        Aspekt(8, 11, 7) = 75
        Aspekt(8, 11, 11) = 50

        Aspekt(9, 10, 0) = 100
        Aspekt(9, 10, 1) = 100
        Aspekt(9, 10, 2) = 60
        Aspekt(9, 10, 3) = 100
        Aspekt(9, 10, 4) = 50
        Aspekt(9, 10, 5) = 75
        Aspekt(9, 10, 6) = 85
        Aspekt(9, 10, 7) = 85
        Aspekt(9, 10, 11) = 40

        Aspekt(9, 11, 0) = 100
        Aspekt(9, 11, 1) = 100
        Aspekt(9, 11, 2) = 60
        Aspekt(9, 11, 3) = 100
        Aspekt(9, 11, 4) = 50
        Aspekt(9, 11, 5) = 75
        Aspekt(9, 11, 6) = 85
        Aspekt(9, 11, 7) = 85
        Aspekt(9, 11, 11) = 40

        ' Last explicit block; its values match those of (7, 11).
        Aspekt(10, 11, 0) = 100
        Aspekt(10, 11, 1) = 100
        Aspekt(10, 11, 2) = 100
        Aspekt(10, 11, 3) = 100
        Aspekt(10, 11, 4) = 100
        Aspekt(10, 11, 5) = 75
        Aspekt(10, 11, 6) = 75
        Aspekt(10, 11, 7) = 75
        Aspekt(10, 11, 11) = 75

        ' Sets ids 9 to 11 to 50 for all 144 index pairs, including the unused ones with a >= b.
        ' No earlier line writes those ids, so this loop overrides nothing, and running it before
        ' the blocks would give the same table.
        For i As Integer = 0 To 11
            For j As Integer = 0 To 11
                For k As Integer = 8 To 10
                    Aspekt(i, j, k) = 50
                Next k
            Next j
        Next i

    End Sub

    ''' <summary>
    ''' Replaces whatever the box held with the two system names. Their order matters: index 0 and
    ''' index 1 line up with the pSystem values 0 and 1 that EnergieBezCalculate accepts.
    ''' </summary>
    Public Sub EnergieBezFillCombo(ByRef pComboBox As Controls.ComboBox)

        ' Removes from the front until the box is empty; on an already empty box the loop body
        ' never runs.
        Do Until pComboBox.Items.Count = 0
            pComboBox.Items.RemoveAt(0)
        Loop

        pComboBox.Items.Add(Txt(eTxt.System123))
        pComboBox.Items.Add(Txt(eTxt.SystemAkron))

    End Sub

    ''' <summary>
    ''' Copies the numbers and total of the entry at pIndex in the last calculated list. The list is
    ''' sorted by score, so index 0 has the highest total. Returns False and leaves the ByRef
    ''' arguments unchanged when pIndex is past the end, as any non-negative index is before a
    ''' calculation or when no pair scored.
    ''' </summary>
    Public Function GetEnergieBeziehungItem(pIndex As Integer, ByRef pEn1 As Integer, ByRef pEn2 As Integer, ByRef pWert As Integer) As Boolean

        Dim retval As Boolean = False

        If pIndex <= EnergieBeziehungList.Count - 1 Then
            pEn1 = EnergieBeziehungList(pIndex).En1
            pEn2 = EnergieBeziehungList(pIndex).En2
            ' Summe is a Long and pWert an Integer; the implicit narrowing holds because totals
            ' stay at or below 660.
            pWert = EnergieBeziehungList(pIndex).Summe
            retval = True
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Builds one text line per flag set on the entry at pIndex and joins the lines with CR LF.
    ''' Returns an empty string when pIndex is past the end or no flag is set. En1 and En2 serve
    ''' both as sign numbers for TkzName and as house numbers printed with CStr, matching how the
    ''' calculation compared them.
    ''' </summary>
    Public Function GetEnergieBeziehungItemText(pIndex As Integer) As String

        Dim retval As String

        Dim text As String = ""
        ' Separator placed between the two parts of each line, padded with one space on each side.
        Dim in_text As String = " " & Txt(eTxt.DiaIn) & " "
        retval = ""

        If pIndex <= EnergieBeziehungList.Count - 1 Then

            ' it is a copy of the structure, so reading its fields leaves the list unchanged.
            Dim it = EnergieBeziehungList(pIndex)

            ' Lines come out in a fixed order: planet in sign, planet in house, the planet of one
            ' house in the other house, house cusp in sign, then aspect. Each of the first four
            ' kinds is written first for En1 and then for En2.
            If it.plan_z1 > 0 Then
                text = text & getName(HerrscherID(it.En1)) & in_text & TkzName(it.En2) & vbCrLf
            End If
            If it.plan_z2 > 0 Then
                text = text & getName(HerrscherID(it.En2)) & in_text & TkzName(it.En1) & vbCrLf
            End If
            If it.plan_h1 > 0 Then
                text = text & getName(HerrscherID(it.En1)) & in_text & Txt(eTxt.DiaHouse) & " " & CStr(it.En2) & vbCrLf
            End If
            If it.plan_h2 > 0 Then
                text = text & getName(HerrscherID(it.En2)) & in_text & Txt(eTxt.DiaHouse) & " " & CStr(it.En1) & vbCrLf
            End If
            If it.plan_her1 > 0 Then
                text = text & Txt(eTxt.DiaRulerOf) & " " & Txt(eTxt.DiaHouse) & " " & CStr(it.En1) & in_text & Txt(eTxt.DiaHouse) & " " & CStr(it.En2) & vbCrLf
            End If
            If it.plan_her2 > 0 Then
                text = text & Txt(eTxt.DiaRulerOf) & " " & Txt(eTxt.DiaHouse) & " " & CStr(it.En2) & in_text & Txt(eTxt.DiaHouse) & " " & CStr(it.En1) & vbCrLf
            End If
            If it.House1 > 0 Then
                text = text & Txt(eTxt.DiaHouse) & " " & CStr(it.En1) & in_text & TkzName(it.En2) & vbCrLf
            End If
            If it.House2 > 0 Then
                text = text & Txt(eTxt.DiaHouse) & " " & CStr(it.En2) & in_text & TkzName(it.En1) & vbCrLf
            End If
            ' Reports only that an aspect exists between the two planets; the aspect id itself is
            ' not put into the text.
            If it.asp_art > 0 Then
                text = text & Txt(eTxt.DiaAspect) & " " & getName(HerrscherID(it.En1)) & " - " & getName(HerrscherID(it.En2)) & vbCrLf
            End If

            ' Every appended line ends in vbCrLf, so cutting the last two characters removes only
            ' the final line break. Example: "A x B" & vbCrLf has length 7 and becomes the
            ' 5-character "A x B"; an empty text skips the cut.
            If text.Length > 1 Then
                text = text.Substring(0, text.Length - 2)
            End If
            retval = text

        End If

        Return retval

    End Function

    'system
    '    0 = 1,2,3
    '    1 = akron
    Public Function EnergieBezCalculate(pHoroskop As clHoroskop, pSystem As Integer) As Integer

        ' Scores every pair of numbers 1 to 12 for pHoroskop under pSystem, stores the pairs with
        ' a positive total in EnergieBeziehungList by descending total, and returns how many were
        ' stored. An invalid pSystem shows a message box and returns 0 without touching the
        ' previous list. Example: with system 1, if only plan_z1 and aspect id 5 are found for
        ' numbers 1 and 2, the total is PlanetZeichen(0, 1) = 40 plus Aspekt(0, 1, 4) = 85, giving
        ' 125. With system 0 the same hits give 2 + 3 = 5.
        Dim retval As Integer = 0

        ' The orb check below reads hnull.Aspects(h1, h2, 0) right after IsAspekt received hnull,
        ' so the same object must be used in both places.
        Dim hnull As New clHoroskop(clHoroskop.eHoroskopType.Radix)

        If pSystem < 0 Or pSystem > 1 Then
            MessageBox.Show("Invalid energy relation system: " & pSystem, "MEnergieBeziehung.EnergieBezCalculate")
            Exit Function
        End If

        ' The tables are needed only by system 1, but they are filled on the first valid call of
        ' either system.
        If Not _Init Then
            Init()
        End If

        ' Results from the previous call are discarded before scoring, so the getters never mix
        ' two horoscopes.
        EnergieBeziehungList.Clear()

        ' en2 starts at en1 + 1, so each unordered pair is visited once, 66 pairs in all, with the
        ' smaller number in En1. The Aspekt table relies on this order because its blocks exist
        ' only for a < b.
        For en1 As Integer = 1 To MaxAspekt
            For en2 As Integer = en1 + 1 To MaxAspekt
                Dim it As New EnergieBeziehungItem
                it.En1 = en1
                it.En2 = en2
                'planet in zeichen
                Dim hnr As Integer = HerrscherID(en1)
                ' A placement counts only when the planet HerrscherID returns for the number is
                ' active in this horoscope; an inactive planet leaves the flag at 0.
                If pHoroskop.HoroskopPlanetActive(hnr) Then
                    ' The sign number from the planet's Length must equal the other number of the
                    ' pair exactly, so here the pair's numbers act as sign numbers 1 to 12.
                    If GradToTKZeichenNumber(pHoroskop.Planets(hnr).Length) = en2 Then
                        it.plan_z1 = 1
                    End If
                End If
                hnr = HerrscherID(en2)
                ' Mirror of the check above with the roles swapped, setting plan_z2.
                If pHoroskop.HoroskopPlanetActive(hnr) Then
                    If GradToTKZeichenNumber(pHoroskop.Planets(hnr).Length) = en1 Then
                        it.plan_z2 = 1
                    End If
                End If
                'planet in haus
                If pHoroskop.HouseSystem >= 0 Then
                    ' This house block runs only when HouseSystem is non-negative. Otherwise
                    ' plan_h1, plan_h2, House1, House2, plan_her1 and plan_her2 all stay 0 and no
                    ' house points are added.
                    Dim pl As Integer
                    hnr = HerrscherID(en1)
                    If pHoroskop.HoroskopPlanetActive(hnr) Then
                        ' The InHouse result is compared with the other number as a house number;
                        ' all four calls pass True as the last argument.
                        pl = InHouse(pHoroskop, hnr, pHoroskop.Planets(hnr).Length, True)
                        If pl = en2 Then
                            it.plan_h1 = 1
                        End If
                    End If
                    hnr = HerrscherID(en2)
                    If pHoroskop.HoroskopPlanetActive(hnr) Then
                        pl = InHouse(pHoroskop, hnr, pHoroskop.Planets(hnr).Length, True)
                        If pl = en1 Then
                            it.plan_h2 = 1
                        End If
                    End If
                    ' Houses is indexed directly with en1 and en2, so cusps 1 to 12 are read at
                    ' indexes 1 to 12.
                    If GradToTKZeichenNumber(pHoroskop.Houses(en1)) = en2 Then
                        it.House1 = 1
                    End If
                    If GradToTKZeichenNumber(pHoroskop.Houses(en2)) = en1 Then
                        it.House2 = 1
                    End If

                    'herrscher von haus in haus
                    Dim hr As Integer = HerrscherID(GradToTKZeichenNumber(pHoroskop.Houses(en1)))
                    ' hr is the planet HerrscherID gives for the sign of house en1's cusp, which
                    ' can differ from HerrscherID(en1) used for plan_h1.
                    If pHoroskop.HoroskopPlanetActive(hr) Then
                        pl = InHouse(pHoroskop, hr, pHoroskop.Planets(hr).Length, True)
                        If pl = en2 Then
                            it.plan_her1 = 1
                        End If
                    End If
                    ' Same lookup for the cusp of house en2, checked against house en1.
                    hr = HerrscherID(GradToTKZeichenNumber(pHoroskop.Houses(en2)))
                    If pHoroskop.HoroskopPlanetActive(hr) Then
                        pl = InHouse(pHoroskop, hr, pHoroskop.Planets(hr).Length, True)
                        If pl = en1 Then
                            it.plan_her2 = 1
                        End If
                    End If
                End If

                'aspekte
                Dim h1 As Integer = HerrscherID(en1)
                Dim h2 As Integer = HerrscherID(en2)
                ' When both numbers give the same planet, no aspect is looked up and the pair gets
                ' no aspect points.
                If h1 = h2 Then
                    it.asp_art = 0
                Else
                    ' IsAspekt yields an aspect id or 0; hnull is passed first and pHoroskop
                    ' twice.
                    it.asp_art = IsAspekt(hnull, pHoroskop, pHoroskop, h1, h2)
                    ' The allowed orb is the mean of the two planets' orbs. Example: orbs 8 and 6
                    ' give 7.
                    Dim chkorb As Single = (GetPlanetOrbis(h1) + GetPlanetOrbis(h2)) / 2
                    If it.asp_art <> 0 Then
                        ' The aspect is dropped when its id is not active, or when the orb stored
                        ' in hnull.Aspects(h1, h2, 0) exceeds the mean orb scaled by the id's
                        ' percent. Example: a mean of 7 at 50 percent allows 3.5, so a stored orb
                        ' of 4 sets asp_art to 0 while 3 keeps it. Or evaluates both sides, so the
                        ' stored orb is read even for inactive ids.
                        If CSng(chkorb * (AspekteHoroskoptypOrbisPercent(it.asp_art) / 100)) < hnull.Aspects(h1, h2, 0).Orbis Or Not AspekteHoroskoptypActive(it.asp_art) Then
                            it.asp_art = 0
                        End If
                    End If
                End If
                ' The ids FindWinkel returns for 400 and 445 are replaced by the id for 0, so such
                ' aspects score in that id's column of Aspekt. This runs after the orb check, so
                ' the replacement id is not checked again.
                If it.asp_art = FindWinkel(400) Or it.asp_art = FindWinkel(400 + 45) Then
                    it.asp_art = FindWinkel(0)
                End If

                ' Each hit adds one value, read with the pair's numbers in the order the flag
                ' names. For the mirrored flags the numbers are swapped, so plan_z2 reads
                ' PlanetZeichen(en2 - 1, en1 - 1).
                it.Summe = 0
                If it.plan_z1 = 1 Then
                    it.Summe = it.Summe + EnergiePlanetZeichen(en1, en2, pSystem)
                End If
                If it.plan_z2 = 1 Then
                    it.Summe = it.Summe + EnergiePlanetZeichen(en2, en1, pSystem)
                End If
                If it.plan_h1 = 1 Then
                    it.Summe = it.Summe + EnergiePlanetHaus(en1, en2, pSystem)
                End If
                If it.plan_h2 = 1 Then
                    it.Summe = it.Summe + EnergiePlanetHaus(en2, en1, pSystem)
                End If
                If it.House1 = 1 Then
                    it.Summe = it.Summe + EnergieHaus(en1, en2, pSystem)
                End If
                If it.House2 = 1 Then
                    it.Summe = it.Summe + EnergieHaus(en2, en1, pSystem)
                End If
                If it.plan_her1 = 1 Then
                    it.Summe = it.Summe + EnergieHerrscher(en1, en2, pSystem)
                End If
                If it.plan_her2 = 1 Then
                    it.Summe = it.Summe + EnergieHerrscher(en2, en1, pSystem)
                End If
                If it.asp_art <> 0 Then
                    ' Only non-zero ids reach EnergieAspekt, which then checks the upper bound of
                    ' the id.
                    it.Summe = it.Summe + EnergieAspekt(en1, en2, it.asp_art, pSystem)
                End If

                ' All table cells and fixed values are zero or more, so a total of 0 means no hit
                ' or only zero-valued cells; such pairs are left out of the list.
                If it.Summe > 0 Then
                    EnergieBeziehungList.Add(it)
                End If
            Next en2
        Next en1

        ' List.Sort with this comparer orders by descending Summe. The sort is not stable, so
        ' pairs with equal totals may not keep their en1/en2 order.
        If EnergieBeziehungList.Count > 0 Then
            EnergieBeziehungList.Sort(AddressOf SortCallback)
        End If

        ' The count gives the valid indexes 0 to count - 1 for the two getters.
        retval = EnergieBeziehungList.Count

        Return retval

    End Function

    ''' <summary>
    ''' Points for a planet-in-sign hit: a fixed 2 in system 0, otherwise the PlanetZeichen cell for
    ''' the two numbers shifted to zero-based indexes. Any pSystem other than 0 reads the table, but
    ''' EnergieBezCalculate only passes 0 or 1.
    ''' </summary>
    Private Function EnergiePlanetZeichen(pPlanet As Integer, pZeichen As Integer, pSystem As Integer) As Integer
        Dim retval As Integer = 0
        If pSystem = 0 Then
            retval = 2
        Else
            retval = PlanetZeichen(pPlanet - 1, pZeichen - 1)
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Planet-in-house points: 2 in system 0, otherwise PlanetHaus(pPlanet - 1, pHaus - 1).
    ''' Example: numbers 1 and 8 in system 1 give PlanetHaus(0, 7) = 85.
    ''' </summary>
    Private Function EnergiePlanetHaus(pPlanet As Integer, pHaus As Integer, pSystem As Integer) As Integer
        Dim retval As Integer = 0
        If pSystem = 0 Then
            retval = 2
        Else
            retval = PlanetHaus(pPlanet - 1, pHaus - 1)
        End If
        Return retval
    End Function

    ''' <summary>
    ''' House-cusp-in-sign points: 1 in system 0, otherwise Haus(pHaus - 1, pZeichen - 1). Example:
    ''' house 8 with sign number 11 gives Haus(7, 10) = 60.
    ''' </summary>
    Private Function EnergieHaus(pHaus As Integer, pZeichen As Integer, pSystem As Integer) As Integer
        Dim retval As Integer = 0
        If pSystem = 0 Then
            retval = 1
        Else
            retval = Haus(pHaus - 1, pZeichen - 1)
        End If
        Return retval
    End Function

    ''' <summary>
    ''' Points when the planet found from the sign of house pHaus1's cusp lies in house pHaus2. The
    ''' value is 1 in system 0, otherwise Herrscher(pHaus1 - 1, pHaus2 - 1), which is 25 for most
    ''' cells and 40 or 50 for a few.
    ''' </summary>
    Private Function EnergieHerrscher(pHaus1 As Integer, pHaus2 As Integer, pSystem As Integer) As Integer
        Dim retval As Integer = 0
        If pSystem = 0 Then
            retval = 1
        Else
            retval = Herrscher(pHaus1 - 1, pHaus2 - 1)
        End If

        Return retval

    End Function

    ''' <summary>
    ''' Aspect points for an id from 1 to MaxAspekt: 3 in system 0, otherwise the Aspekt cell. An id
    ''' above MaxAspekt shows a message box and scores 0, so the pair keeps only its other points.
    ''' </summary>
    Private Function EnergieAspekt(pPlanet1 As Integer, pPlanet2 As Integer, pAspekt As Integer, pSystem As Integer) As Integer

        Dim retval As Integer = 0

        ' Checked before pSystem, so an id above 12 scores 0 even in system 0.
        If pAspekt > MaxAspekt Then
            MessageBox.Show("Invalid value for Aspekt-ID: " & pAspekt, "mEnergieBeziehung.EnergieAspekt")
            Return retval
        End If

        If pSystem = 0 Then
            retval = 3
        Else
            ' pPlanet1 must be the smaller number, because only cells with the first index below
            ' the second hold block values.
            retval = Aspekt(pPlanet1 - 1, pPlanet2 - 1, pAspekt - 1)
        End If

        Return retval

    End Function


    ''' <summary>
    ''' Comparer for List.Sort that returns -1 when x has the larger Summe, so larger totals come
    ''' first. Example: totals 125 and 40 give -1 for (125, 40) and 1 for (40, 125); equal totals
    ''' give 0.
    ''' </summary>
    Private Function SortCallback(x As EnergieBeziehungItem, y As EnergieBeziehungItem) As Integer
        Dim retval As Integer = 0

        If x.Summe = y.Summe Then
            retval = 0
        Else
            If x.Summe > y.Summe Then
                retval = -1
            Else
                retval = 1
            End If
        End If

        Return retval

    End Function

End Module
