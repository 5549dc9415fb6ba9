' Builds a hard-coded change log in the current language and shows it in a window. The constructor
' first lets InitLanguage set the window and button captions through mTexts. It then picks a
' German or English block of literal text by the code from mTexts.getLanguage and writes the
' finished string into TextBlock1 in one assignment. Each block lists releases newest first: a
' heading line, then dash-prefixed items. The close button only shuts the window; nothing is read
' back or stored.
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The window has no fields of its own. Its state is the XAML controls TextBlock1 and comClose,
''' plus the language that mTexts reports.
''' </summary>
Public Class DiaInfoReleaseInfo
    Inherits Window


    ''' <summary>
    ''' Friend, so only code in the same assembly can create this window. InitializeComponent has to
    ''' run first because it creates TextBlock1 and comClose. Before it runs, InitLanguage and the
    ''' final Text assignment would reach controls that are still Nothing.
    ''' </summary>
    Friend Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        InitLanguage()

        ' Collects the whole change log as one string, so the TextBlock is written only once, at
        ' the end of the constructor.
        Dim myText As String

        ' Starting from an empty string gives the concatenations a base. If the language matches
        ' neither branch, TextBlock1 is set to empty text and its XAML content is dropped.
        myText = ""
        ' Only the codes "DE" and "EN" are handled, and there is no Else. Any other code skips
        ' both branches and the window shows no log. The two branches are separate literals, so a
        ' change log entry added to one language must be added to the other by hand.
        If mTexts.getLanguage = "DE" Then
            ' Every release block has the same layout: the heading plus two line breaks, which
            ' leaves a blank line under it, then one item per line, each ending in a break. For
            ' example, a heading with two items produces "Version … CRLF CRLF - a CRLF - b CRLF",
            ' which shows as a heading, a blank line and two item lines.
            myText = myText + "Version 3.009.006 " + vbCrLf + vbCrLf
            ' The leading "- " inside each literal is the only bullet marker. The TextBlock
            ' renders plain text, so the list look comes entirely from these characters.
            myText = myText + "- Neue Häuservariante für Progressionshoroskop (wählbar bei Einstellungen für Progression)" + vbCrLf
            myText = myText + "- Neues Haussystem Vehlow und Porphyrius" + vbCrLf
            myText = myText + "- Die Zeitzonen und Sommerzeitregelungen wurden aktualisiert" + vbCrLf
            myText = myText + "- Korrekturen bei der Darstellung von verschiedenen Equal Haussystemen" + vbCrLf
            myText = myText + "- Korrektur der MC Berechnung bei Equal Haussystem" + vbCrLf

            ' The previous item already ended with its own break. This extra vbCrLf therefore
            ' leaves exactly one blank line between the last item of one release and the next
            ' heading.
            myText = myText + vbCrLf
            ' The first block in each branch has no leading separator, so the text starts directly
            ' with a heading. To add a newer release, insert its block at the top and give the
            ' block that used to be first a leading vbCrLf like this one.
            myText = myText + "Version 3.009.005 " + vbCrLf + vbCrLf
            myText = myText + "- Aktualisieren der geänderten Sommerzeit und Zeitzonenregeln" + vbCrLf
            myText = myText + "- Verbesserungen bei Grafikeinstellungen für kleinere Bildschirme" + vbCrLf
            myText = myText + "- Selektion nach Gradposition von Planeten und Häusern bei Suche" + vbCrLf
            myText = myText + "- Bei 7Jahres Rhythmus das betroffene Haus in der Grafik markieren" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.009.003 " + vbCrLf + vbCrLf
            myText = myText + "- Neue Grafik Konfiguration für Aspekte im Innenkreis" + vbCrLf
            myText = myText + "- BETA-Funktion: Sternzeichenkreise" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.009.002 " + vbCrLf + vbCrLf
            myText = myText + "- Siderischer Tierkreis auswählbar" + vbCrLf
            myText = myText + "- Automatisches Backup der Horoskopdatenbank" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.009.001 " + vbCrLf + vbCrLf
            myText = myText + "- Aktualisieren der geänderten Sommerzeit und Zeitzonenregeln" + vbCrLf
            myText = myText + "- Korrektur der Applikativ-Berechnung bei Transiten" + vbCrLf

            ' The empty source lines between these items only group the code. No vbCrLf is added
            ' there, so the displayed list runs on without gaps.
            myText = myText + "- Ermögliche Interpretationstexte für Synastrie" + vbCrLf
            myText = myText + "- Möglichkeit einer selbstdefinierten ersten und letzten Seite bei Textdruck" + vbCrLf

            myText = myText + "- Verbesserungen bei der Erstellung und Bearbeitung von Texten" + vbCrLf
            myText = myText + "- Bei Synastrie Innen- und Außenhoroskop vertauschbar machen" + vbCrLf

            myText = myText + "- Textverzeichnis mit eignen Texten in Backup inkludiert" + vbCrLf
            myText = myText + "- Verbesserte Zuordnungsfunktion für Horoskopmappen" + vbCrLf
            myText = myText + "- Fehlerkorrekturen" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.010 " + vbCrLf + vbCrLf
            myText = myText + "- Aktualisierung der Zeitzonen und Sommerzeitregelungen" + vbCrLf
            myText = myText + "- Neue Einstellung um Planeten bei der Textinterpretation in das Folgehaus zu schieben" + vbCrLf
            myText = myText + "- Verbesserung der Deinstallation, alle Daten entfernen" + vbCrLf
            myText = myText + "- Fehlerkorrekturen" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.009 " + vbCrLf + vbCrLf
            myText = myText + "- Fehlerkorrektur bei GEO Projektion" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.008 " + vbCrLf + vbCrLf
            myText = myText + "- Erweiterte Protokollierungsmöglichkeit" + vbCrLf
            myText = myText + "- Verbesserung der Speicherung beim Schließen des Programmes" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.007 " + vbCrLf + vbCrLf
            myText = myText + "- Aktualisierung der Zeitzonen und Sommerzeitregelungen" + vbCrLf
            myText = myText + "- Ausdruck der Halbsummen verbessert" + vbCrLf
            myText = myText + "- Wertigkeiten für Elementverteilung ist nun einstellbar" + vbCrLf
            myText = myText + "- Grafik verkleinern wenn Interpretationstexte angezeigt werden" + vbCrLf
            myText = myText + "- Erweitertes Aspektarium verbessert" + vbCrLf
            myText = myText + "- Diverse Fehlerkorrekturen und Layoutverbesserungen" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.006 " + vbCrLf + vbCrLf
            myText = myText + "- Mehreren Horoskopen gleichzeitig am Bildschirm" + vbCrLf
            myText = myText + "- Aszendentberechnung beim Horizontsystem korrigiert" + vbCrLf
            myText = myText + "- Problem mit Sonderzeichen bei Textdruck korrigiert" + vbCrLf


            ' The two empty source lines above add nothing to the output. Only this one vbCrLf
            ' separates the blocks, as everywhere else.
            myText = myText + vbCrLf
            myText = myText + "Version 3.008.005 " + vbCrLf + vbCrLf
            myText = myText + "- Bei Transite, Direktion und Progression kann ein eigener Ort gewählt werden" + vbCrLf
            myText = myText + "- Zwei Varianten der Häuserberechnung bei Komposit" + vbCrLf
            ' Numbered sub-items are nested only by the four spaces at the start of the literal,
            ' so they appear indented under the dash item above.
            myText = myText + "    1) Alle Häuser aus den Winkelsymmetralen aller Basishoroskope" + vbCrLf
            myText = myText + "    2) MC aus der Winkelsymmetrale, die restlichen Häuser über einen Ort" + vbCrLf
            myText = myText + "- Bei der Horoskopsuche kann nun auch nach unaspektierten Planeten gesucht werden" + vbCrLf
            myText = myText + "- Symbole für DC und IC können eingezeichnet werden (bei Planetenauswahl aktivieren)" + vbCrLf
            myText = myText + "- Fehlerkorrekturen bei Datenbank Reset und Restore" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.004 " + vbCrLf + vbCrLf
            myText = myText + "- neue Kleinplaneten Eris, Sedna, Makemake, Haumea, Quaoar" + vbCrLf
            myText = myText + "- Wahrer oder mittlerer Mondknoten auswählbar" + vbCrLf
            myText = myText + "- Absteigender Mondknoten kann angezeigt werden" + vbCrLf
            myText = myText + "- Alterspunkt bzw. beliebige Periode für Rhythmus sind einstellbar" + vbCrLf
            myText = myText + "- Aktualisierung der Zeitzonen und Sommerzeitregelungen" + vbCrLf
            myText = myText + "- Umbenennen von Horoskopordner ist nun möglich" + vbCrLf
            myText = myText + "- Wochentag kann in Grafik beim Datum angezeigt werden" + vbCrLf
            myText = myText + "- Fehlerkorrekturen " + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.003 " + vbCrLf + vbCrLf
            myText = myText + "- Fehlerkorrektur: Gradangaben für Haus 2,3,5,6 bei Ausdruck falsch" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.002 " + vbCrLf + vbCrLf
            myText = myText + "- Neue Horoskopart Harmonisches Horoskop (Harmonics)" + vbCrLf
            myText = myText + "- Neues Haussystem Whole in zwei Varianten" + vbCrLf
            ' The same four-space prefix marks these two lines as variants of the item above.
            ' Unlike the headings, they get a single break, so no blank line appears between them.
            myText = myText + "    1) Aszendent ist 0° des Aszendent-Zeichens" + vbCrLf
            myText = myText + "    2) Aszendent ist 0° des Sonnenzeichens" + vbCrLf
            myText = myText + "- Neues Haussystem Campanus" + vbCrLf
            myText = myText + "- Aktualisierung von Zeitzonen und Sommerzeitregelungen" + vbCrLf
            myText = myText + "- Neues Symbol für Neptun" + vbCrLf
            myText = myText + "- Haussystem wird auf Ausdruck angegeben" + vbCrLf
            myText = myText + "- Genauigkeit von Rückläufigkeit verbessert" + vbCrLf
            myText = myText + "- Fehlerkorrektur: Datum, Zeit, Ort Angabe fehlt manchmal" + vbCrLf
            myText = myText + "- Fehlerkorrektur Zeitzone Lokalzeit wird nicht gespeichert" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.001 " + vbCrLf + vbCrLf
            myText = myText + "- Neues Gesamtaspektarium" + vbCrLf
            myText = myText + "- Neues Haussystem Equal, bei dem der MC immer an der Spitze Haus 10 liegt" + vbCrLf
            myText = myText + "- Bei Partnerhoroskopen ist nun auch das Solar als Basishoroskop möglich" + vbCrLf
            myText = myText + "- Neues Symbol für Uranus" + vbCrLf
            myText = myText + "- Verbesserte Auswahl des Monats bei Lunarhoroskop" + vbCrLf
            myText = myText + "- Gelöschte Horoskope nicht mehr in der Ordner-Ansicht" + vbCrLf
            myText = myText + "- Fehlerkorrektur bei Berechnung von Nonagon" + vbCrLf
            myText = myText + "- Fehlerkorrektur bei Berechnung von Lunar" + vbCrLf
            myText = myText + "- Korrektur eines Fehlers bei den Asteroiden Ephemeriden" + vbCrLf
            myText = myText + "- Bei Datenexport auch Notizen, Ordner und Stichworte inkludieren" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.000 " + vbCrLf + vbCrLf
            myText = myText + "- Aquarius wird mehrsprachig" + vbCrLf
            myText = myText + "- Aquarius läuft jetzt ohne MSSQLCE Datenbank" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.007 " + vbCrLf + vbCrLf
            myText = myText + "- Eigene Text Sets für Textanalyse anlegen" + vbCrLf
            myText = myText + "- Astro Uhr; das ist ein mitlaufendes Live-Horoskop" + vbCrLf
            myText = myText + "- Zeitraumtransite auf Combin sind nun möglich" + vbCrLf
            myText = myText + "- Bei Zeitraumtransiten kann auch auf wiederkehrende Aspekte eingeschränkt werden" + vbCrLf
            myText = myText + "- Fehlerkorrekturen bei Google Maps und Solar Zeitkorrektur" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.006 " + vbCrLf + vbCrLf
            myText = myText + "- Relokationshoroskop" + vbCrLf
            myText = myText + "- Update der Änderungen in den Sommerzeitenregelungen" + vbCrLf
            myText = myText + "- Fehlerkorrektur bei Mondkalender" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.005 " + vbCrLf + vbCrLf
            ' An item too long for one literal ends with a break, and its continuation starts with
            ' two spaces. This lines the continuation up under the text after the "- " bullet.
            myText = myText + "- Update der Änderungen in den Sommerzeitenregelungen und " + vbCrLf
            myText = myText + "  Zeitzonenänderungen " + vbCrLf
            myText = myText + "- Anzeige des Leerlaufmondes VOC (Void Of Course)" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.004 " + vbCrLf + vbCrLf
            ' This item ends with a colon and its sub-points use five spaces and a dash, giving a
            ' second bullet level beneath it.
            myText = myText + "- Verbesserungen der Websynchronisation: " + vbCrLf
            myText = myText + "     - Notizen synchronisieren " + vbCrLf
            myText = myText + "     - Sonderzeichen richtig behandeln" + vbCrLf
            myText = myText + "- Horoskop Exp- und Import verbessert" + vbCrLf
            myText = myText + "- Verschiedene Fehlerkorrekturen" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.003 " + vbCrLf + vbCrLf
            myText = myText + "- Zusätzliche Asteroiden " + vbCrLf
            myText = myText + "- alternative Symbole für Pluto auswählbar " + vbCrLf
            myText = myText + "- Verbesserung der Genauigkeit von Chiron " + vbCrLf
            myText = myText + "- Erweiterungen der Ortedatenbank und Korrekturen bei Ländern und Orten" + vbCrLf
            myText = myText + "- Erweiterung der Funktionen für Web-Synchronisation" + vbCrLf
            myText = myText + "- Löschen von mehreren Horoskopen in einem Schritt - Multi-Delete" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.002 " + vbCrLf + vbCrLf
            ' The same two-space continuation pattern wraps this item onto a second line.
            myText = myText + "- Neue Textanalyse nach den Grundlagen der klassischen " + vbCrLf
            myText = myText + "  Astrologie zur Verfügung gestellt von Jonas Feldmann" + vbCrLf
            myText = myText + "- Partnerschafts-Assistent" + vbCrLf
            myText = myText + "- Zusätzliche Formatierungsmöglichkeiten bei Textdruck" + vbCrLf
            myText = myText + "- Fehlerkorrekturen bei Berechnung des Aszendenten" + vbCrLf
            myText = myText + "- Aktualisierungen der Sommerzeitregelungen" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.007.001 " + vbCrLf + vbCrLf
            ' This item spans three literals; each continuation starts with two spaces.
            myText = myText + "- Synchronisieren der Horoskope mit dem Aquarius Webserver" + vbCrLf
            myText = myText + "  um Horoskope zwischen mehreren PCs oder zwischen PC und " + vbCrLf
            myText = myText + "  Smartphone oder Tablet übertragen zu können" + vbCrLf
            ' The last German item has no trailing vbCrLf, so the German text ends directly after
            ' it, with no empty line.
            myText = myText + "- Anzeigen des Orbis bei den Halbsummen"

        ElseIf mTexts.getLanguage = "EN" Then


            ' The English branch uses the same layout and again starts without a separator. It
            ' covers fewer releases than the German branch and stops at a different oldest entry,
            ' so the two texts differ in length and item order.
            myText = myText + "Version 3.009.006 " + vbCrLf + vbCrLf
            myText = myText + "- New house calculation variant for Secondary Progression (selectable in Settings)" + vbCrLf
            myText = myText + "- New house system Vehlow and Porphyrius" + vbCrLf
            myText = myText + "- Update timezone and daylight saving settings" + vbCrLf
            myText = myText + "- Correction of graphic for different equal house systems" + vbCrLf
            myText = myText + "- Correction of MC calculation for Equal house system" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.009.005 " + vbCrLf + vbCrLf
            myText = myText + "- Updates for timezones and daylight saving regulations" + vbCrLf
            myText = myText + "- Improvements in graphic settings for smaller screens" + vbCrLf
            myText = myText + "- Allow selection of degree position for planets and houses in horoscope search" + vbCrLf
            myText = myText + "- Highlight selected house when using 7years rhythm" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.009.003 " + vbCrLf + vbCrLf
            myText = myText + "- new graphic configuration for aspects in inner circle" + vbCrLf
            myText = myText + "- BETA functionality: Zodiac circle with constellations" + vbCrLf

            myText = myText + vbCrLf
            ' This heading has no space before its break, unlike the others; that makes no visible
            ' difference in the TextBlock.
            myText = myText + "Version 3.009.002" + vbCrLf + vbCrLf
            myText = myText + "- Sideric Zodiac selectable" + vbCrLf
            myText = myText + "- Automatic backup of chart database" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.009.001 " + vbCrLf + vbCrLf
            myText = myText + "- Updates for timezones and daylight saving regulations" + vbCrLf
            myText = myText + "- Correction of applicative calculaten in transites" + vbCrLf

            myText = myText + "- Possibility to write own textblocks for synastry charts" + vbCrLf
            myText = myText + "- Function to create own cover and trailing pages for text print" + vbCrLf

            myText = myText + "- Improvements for text editing" + vbCrLf
            myText = myText + "- Easy change inner and outer planets in synastry charts" + vbCrLf

            myText = myText + "- Include text directories in backup" + vbCrLf
            myText = myText + "- Improved editing of horoscope folder" + vbCrLf
            myText = myText + "- Error corrections" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.010 " + vbCrLf + vbCrLf
            myText = myText + "- Updates for timezones and daylight saving regulations" + vbCrLf
            myText = myText + "- New options to consider planets in the following house for interpretation texts" + vbCrLf
            myText = myText + "- Improved deinstallation, remove all files" + vbCrLf
            myText = myText + "- Error corrections" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.009 " + vbCrLf + vbCrLf
            myText = myText + "- Error correction in GEO Projection" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.008 " + vbCrLf + vbCrLf
            myText = myText + "- Extended logging option" + vbCrLf
            myText = myText + "- Improved saving mechanism during program closing" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.007 " + vbCrLf + vbCrLf
            myText = myText + "- Updates for timezones and daylight saving regulations" + vbCrLf
            myText = myText + "- Improve printout of half sums" + vbCrLf
            myText = myText + "- Add settings for element distribution calculation" + vbCrLf
            myText = myText + "- Resize graphic in case interpretation texts are shown on screen" + vbCrLf
            myText = myText + "- Improve extended Aspectarium" + vbCrLf
            myText = myText + "- Error corrections and layout improvements" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.006 " + vbCrLf + vbCrLf
            myText = myText + "- Show more than one charts on screen at the same time" + vbCrLf
            myText = myText + "- Correct calculation of Ascendant on horizon charts" + vbCrLf
            myText = myText + "- Error correction for special characters in printout" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.005 " + vbCrLf + vbCrLf
            ' Long items are kept as one literal here instead of being wrapped like the German
            ' ones. How they wrap on screen depends on the TextBlock's settings in the XAML.
            myText = myText + "- A new option to select a separate location for Transites, Sun Arc Direction and Progression" + vbCrLf
            myText = myText + "- Two variants to calculate the houses for a composite chart" + vbCrLf
            ' Four-space indentation nests the numbered variants under the item above, as in the
            ' German branch.
            myText = myText + "    1) calculate all houses from the mid arc of all base charts" + vbCrLf
            myText = myText + "    2) calculate the MC from the mid arc and all other houses based on a location" + vbCrLf
            myText = myText + "- New option to search for planets without aspects" + vbCrLf
            myText = myText + "- Symbols for Descendant and Immun Coeli can be selected (activate it in planet configuration)" + vbCrLf
            myText = myText + "- Error corrections in database reset und restore" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.004 " + vbCrLf + vbCrLf
            myText = myText + "- new small planets Eris, Sedna, Makemake, Haumea, Quaoar" + vbCrLf
            myText = myText + "- Selection of true or mean Moonnode" + vbCrLf
            myText = myText + "- Add descending Moonnode" + vbCrLf
            myText = myText + "- Different periods for rhythm (e.g. for Age-Point)" + vbCrLf
            myText = myText + "- Update of timezone and daylight saving regulations" + vbCrLf
            myText = myText + "- Rename chart folder" + vbCrLf
            myText = myText + "- Weekday could be shown additionally to date in charts" + vbCrLf
            myText = myText + "- Error corrections" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.003 " + vbCrLf + vbCrLf
            myText = myText + "- Error Correction: wrong degree display on printout" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.002 " + vbCrLf + vbCrLf
            myText = myText + "- New charttype Harmonics" + vbCrLf
            myText = myText + "- New house system Whole with two variations" + vbCrLf
            ' Single breaks keep these two variant lines together without a blank line between
            ' them.
            myText = myText + "    1) Ascendant is 0° of the Ascendant-Sign" + vbCrLf
            myText = myText + "    2) Ascendant is 0° of the Sun-Sign" + vbCrLf
            myText = myText + "- New house system Campanus" + vbCrLf
            myText = myText + "- New symbol for Neptune" + vbCrLf
            myText = myText + "- Update for timezones and daylight saving regulations" + vbCrLf
            myText = myText + "- House system is now printed on chart printout" + vbCrLf
            myText = myText + "- Improve accuracy of retrograde information" + vbCrLf
            myText = myText + "- Correct display error (date, time, location is missing)" + vbCrLf
            myText = myText + "- Correct error: timezone local time is not saved" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.001 " + vbCrLf + vbCrLf
            myText = myText + "- New complete aspectarium" + vbCrLf
            myText = myText + "- Correct error in calculation of Noune" + vbCrLf
            myText = myText + "- Correct error in calculation of Lunar" + vbCrLf
            myText = myText + "- Don't show deleted charts in folder-view" + vbCrLf
            myText = myText + "- New symbol for Urano" + vbCrLf
            myText = myText + "- Improved selection of month in Lunar chart" + vbCrLf
            myText = myText + "- Correction of an error in asteroid ephemeris" + vbCrLf
            myText = myText + "- New house system Equal where MC is allways on start of house 10" + vbCrLf
            myText = myText + "- Solar return is now possible to use in partner charts" + vbCrLf
            myText = myText + "- Include notes, folders and keywords in data export" + vbCrLf

            myText = myText + vbCrLf
            myText = myText + "Version 3.008.000 " + vbCrLf + vbCrLf
            ' The vbCrLf after this last English item adds a trailing empty line, which the German
            ' branch does not have.
            myText = myText + "- The first version in English" + vbCrLf
            myText = myText + vbCrLf

        End If

        ' This single write after the branch handles both languages and the empty case, and
        ' replaces any text set in the XAML.
        TextBlock1.Text = myText
    End Sub

    ''' <summary>
    ''' The Handles clause connects this to the XAML button comClose. Close ends the window whether
    ''' it was opened with Show or ShowDialog; in the modal case, control returns to the caller of
    ''' ShowDialog.
    ''' </summary>
    Private Sub comClose_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles comClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Called from the constructor after InitializeComponent. It sets only the title and the button
    ''' caption from mTexts.Txt, keyed by eTxt members; the log text itself is chosen separately in
    ''' the constructor.
    ''' </summary>
    Private Sub InitLanguage()
        Title = mTexts.Txt(mTexts.eTxt.Head_Releaseinfo)
        comClose.Content = mTexts.Txt(mTexts.eTxt.DiaClose)
    End Sub

End Class
