' Supplies every user-visible text in German or English from the tab-delimited strings.csv next to
' the executable. Each eTxt member names a text. LoadTexts matches the first column of each file
' line against the member names and stores the row in a DataTable keyed by the member's numeric
' value and an index, so one name holds either a single text (index 0) or a numbered series. Txt
' and STxt load the table on first use through Initialize, which also picks the language from the
' stored program parameter or from a dialog. The remaining functions convert between language
' codes, display names and 1-based language numbers.
Imports System.Windows
Imports System.Windows.Controls

Module mTexts
    ''' <summary>
    ''' Name passed as the source to every Logfile call in this module.
    ''' </summary>
    Private _Module As String = "mTexts"

    ''' <summary>
    ''' LoadTexts stores each member's implicit numeric value in the key column (Unknown = 0, test =
    ''' 1, Err_Test = 2, and so on). strings.csv refers to members only by their exact,
    ''' case-sensitive name. Names are resolved again at every load, so members can be inserted or
    ''' moved without editing the file. However, every name used in the file must exist here, and a
    ''' renamed member needs the same rename in the file.
    ''' </summary>
    Public Enum eTxt
        ''' <summary>
        ''' Value 0. The missing-text check after loading starts at test, so this is the only member
        ''' that needs no German text.
        ''' </summary>
        Unknown

        test

        Err_Test
        Err_SymbPositionNotPossible
        Err_InvalidDateFormat
        Err_InvalidTimeFormat
        Err_InvalidJDFormat
        Err_FamiliennameLeer
        Err_NameLeer
        Err_OrtLeer
        Err_InvalidOrbisGrad
        Err_NoRadix
        Err_OnlyRadix
        Err_InvalidYearFormat
        Err_DuplicateName
        Err_Only2Horoscopes
        Err_Exact2Horoscopes
        Err_Min2Horoscopes
        Err_InvalidNumberField
        Err_EmptyField
        Err_WrongFieldLength
        Err_CountryMismatch
        Err_CountryNotEmpty
        Err_NoHoroskopSelected

        Solar_nobase
        Lunar_nobase
        Head_Test
        Head_DrawHoroscope
        Head_Datainput
        Head_Multiselect
        Jahresvorschau
        Jahresvorschau_noEklipses
        TextMinLength1
        TextMinLength2
        RestoreStandardOrb
        inZodiacGraphic
        LilithMean
        LilithInterpolated
        LilithTrue
        MoonnodeMean
        MoonnodeTrue
        Sternenuhr
        Head_DBBackup
        DiaHeadDatainput
        DiaFirstName
        DiaLastName
        DiaEigenschaften
        DateAndTime
        DiaDay
        DiaMonth
        DiaYear
        DiaYears
        DiaTime
        DiaCalendarMan
        DiaCalendarManshort
        DiaJulianDate
        DiaJulianDateshort
        DiaCountry
        DiaPlace
        DiaTimezone
        DiaDaylightSaving
        DiaDaylightSavingShort
        DiaAutomatically
        DiaHours
        DiaHouses
        DiaHouse
        DiaRulerOf
        DiaAspect
        DiaCancel
        DiaOK
        DiaClose
        DiaNow
        DiaSearchPlace
        DiaBC
        DiaAC
        DiaBCTooltip
        DiaACTooltip
        DiaSelectedTimezone
        DiaManualDelay
        DiaLocalTime
        DiaExtended
        DiaWest
        DiaOst
        DiaNorth
        DiaSouth
        DiaHierUndJetzt
        DiaHeadConfHoroskoptype
        DiaSaveChanges
        DiaHoroskopType
        DiaActivePlanet
        DiaActiveAspect
        DiaMaxOrbisGrad
        DiaMaxOrbisPercent
        DiaSpeichern
        DiaReset
        DiaNotes
        DiaSelection
        DiaOrbis
        DiaTimeCorrection
        DiaSteps
        DiaMoonEclipses
        DiaFullMoon
        DiaNewMoon
        DiaSpecialDates
        DiaSettings
        DiaKeywords
        DiaHeadGrafikConf
        DiaGrafikConfDelete
        DiaHeadCountryDetails
        DiaOverwriteCountry
        DiaDeleteCountry
        DiaCountryDeleted
        DiaHeadOrtDetails
        DiaOverwriteOrt
        DiaOverwriteOrtAlternative
        DiaDeleteOrt
        DiaOrtDeleted
        DiaLaengeZero
        DiaBreiteZero
        DiaSaveAnyway
        DiaSystemNoDelete
        DiaDBPath
        DiaDBs
        DiaBackupPath
        DiaBackupPathChange
        DiaBackupStart
        DiaBackup
        DiaRestore
        DiaRestoreStart
        DiaBackupTexts
        DiaTextsPath

        MsgBackupPathEqual
        MsgBackupTextPath
        MsgSelectDBPath
        MsgBackupOverwrite
        MsgBackupCancelled
        MsgBackupError
        MsgBackupSuccess
        MsgRestoreUncomplete
        MsgRestoreCancelled
        MsgRestorePath
        MsgRestoreStart
        MsgRestoreSuccess
        MsgRestoreError
        MsgRestored
        MsgRestoredNot

        Head_DBReset
        DiaDoReset
        MsgResetWarning
        MsgResetQuestion
        MsgResetDone

        Head_ExportImport
        DiaImport
        DiaExport
        DiaImportStart
        DiaExportStart

        DiaImportFileSelect
        DiaImportFile
        DiaImportOverwrite
        DiaImportSplitV2
        DiaImportSwap
        DiaImportDeleteAll
        DiaExportFolder
        DiaExportFile
        MsgFileNotFound
        MsgDeleteAllQuestion
        MsgImportCancelled
        MsgErrorLine
        MsgNumberImported
        MsgImportSkip
        MsgExportSpecifyFile
        MsgExportFileOpenError
        MsgExportedNumber
        DiaExportPath

        Head_Gmap
        DiaName
        DiaCountryCode
        DiaOrtDetail
        DiaNameAlt
        DiaBreite
        DiaLaenge
        DiaRegion

        MsgNoInternet
        MsgInternetConnection
        MsgGmapAddressNotFound
        MsgOrtAnlegen
        MsgGmapReplaceOrt1
        MsgGmapReplaceOrt2
        MsgGmapReplaceOrt3

        Head_GmapLand
        DiaGmapLandNote1
        DiaGmapLandNote2
        DiaGmapCountryNew

        Head_HorProperties
        DiaAddBirthdaycalendar
        DiaIncludeInSync
        MsgNoChart

        Head_Info
        DiaVersion
        DiaSerialnumber
        DiaLicense
        DiaEnterLicenseNo
        MsgLicenseResetted
        MsgBetaUntil
        DiaResetLicense
        Head_Releaseinfo
        Head_EnterLicensenumber
        DiaLicensenumber
        DiaLicensenumberTexts
        MsgWrongLicensenumber
        MsgLicensenumberAccepted
        MsgLicensenumberAcceptedTexts
        MsgLite1
        MsgLite2
        MsgLite3
        MsgLite4

        MsgLiteText1
        MsgLiteText2

        DiaFolder
        DiaFolderNew_Tooltip
        DiaFolderDelete_Tooltip
        DiaFolderContent
        DiaFolderRemove
        MsgFolderDelete
        MsgFolderAdd
        MsgFolderSelect
        Head_FolderNew
        DiaFolderName
        DiaFolderRename
        MsgFolderName
        MsgFolderDuplicate

        Head_Mooncalendar
        DiaTimeperiod
        DiaStart
        DiaEnd
        DiaMooncalendarPlanets
        DiaMooncalendarPlanets_Tooltip
        DiaMooncalendarPlanetsTo_Tooltip
        DiaMooncalendarAspects_Tooltip
        DiaMooncalendarAspectsMoon_Tooltip
        DiaMooncalendarAspects
        DiaEclipses
        DiaRetrospectiveness
        DiaPeriApo
        DiaSignchange
        DiaAspects
        DiaMoonUpDown
        DiaCalculate
        DiaZodiac
        DiaMooncalendarLocationinfo1
        DiaMooncalendarLocationinfo2
        DiaTropisch
        DiaSiderisch
        DiaFaktisch
        TxDirect
        TxRetrograd
        MsgMoonAscending
        MsgMoonDescending
        MsgMoonApogee
        MsgMoonPerigree
        MsgViertelmond

        Head_LocationDB
        DiaCountryNew_Tooltip
        DiaCountryDelete_Tooltip
        DieCountryEdit_Tooltip
        DiaLocationFind_Tooltip
        DiaLocationFindReset_Tooltip
        DiaLocationDelete_Tooltip
        DiaLocationEdit_Tooltip
        DiaLocationNew_Tooltip
        DiaGoogleMaps_Tooltip

        Head_LocationCountry
        DiaCountryDetails
        DiaNameDE
        DiaNameEN
        DiaDefaultTimezone
        DiaIsRegion
        Head_LocationDetails
        DiaPriority
        MsgNoName

        Head_LocationImport
        MsgLocImportInfo1
        MsgLocImportInfo2
        MsgLocImportFileError
        MsgLocImportElementError
        MsgLocImportLine
        MsgImportHeaderError
        MsgLocImportLatitudeLength
        MsgLocImportLatitudeError
        MsgLocImportForLocation
        MsgLocImportLongitudeLength
        MsgLocImportLongitudeError
        MsgLocImportImportForLocation
        MsgLocImportNumberImported

        Head_Print
        DiaPrint
        DiaPageBorders
        DiaTop
        DiaBottom
        DiaLeft
        DiaRight
        DiaMaingraphic
        DiaGraphicElementdistributionHouse
        DiaGraphicGradeBeschriften
        DiaGraphicAspectsInnerCircle
        DiaGraphEnergyrelations
        DiaHalbsummen
        DiaAllAspects
        Dia7yearRh
        Dia7yearFromPeriod
        Dia7yearToPeriod
        Dia7yearSecondary
        Dia7PeriodeTooltip
        Dia7PeriodeSetAlterspunktTooltip
        Dia7Alterspunkt
        Dia7PeriodeAllAspektsTooltip
        'temporary
        MsgTwoCharts
        VOC
        AC
        MC
        IC
        DC
        Yang
        Yin
        Quadrant
        'end tmp

        TxIncludingSecondary
        AgePeriod
        DiaAgepoint

        System123
        SystemAkron
        Energy

        Head_PrnTxt
        DiaLayout
        DiaTexttype
        DiaAdditionalText
        DiaAdditionalTextSelect
        DiaAdditionalTextSelect_Tooltip
        Centered
        Fontsize
        Frontpage
        Chartgraphic
        Font
        DiaUpdate
        DiaPrnTxtFrontpage_Tooltip
        DiaPrnTxtChartgraphic_Tooltip
        Radixdata
        DiaPrnTxtRadixdata_Tooltip
        DiaPrnTxtFontsize_Tooltip
        Blocksatz
        DiaCoverpage
        DiaCoverpage_Tooltip
        DiaFinalpage
        DiaFinalpage_Tooltip
        MsgNoCoverpage
        MsgNoFinalpage
        DiaPrnTxtBlocksatz_Tooltip
        From
        DiaTo
        DiaPrnTxtDuration6Months
        DiaPrnTxtDuration1Year
        DiaPrnTxtDuration1Year5

        MsgPrnTxtAdditionalLite1
        MsgPrnTxtAdditionalLite2
        'temp until changes in texts.csv available
        MsgPrnTxtInterPsych
        MsgPrnTxtInterClassic
        PossibleWaysToLive
        AspectRepeatActivate
        AspectRepeat
        JahresvorschauCommon
        RelocationChart
        RadixChart
        SolarChart
        AstrologicJahresvorschau
        TxTransitesOnlyClassical
        'end temp

        Textanalysis
        Solaryear
        Transits
        DiaFor
        Chart
        ChartData
        Location
        BirthDate
        BirthTime
        GeoLatitude
        GeoLongitude
        ChartDataSolar
        Solardate
        TransitData
        TransitDate
        Transittime
        Page
        Content
        MsgInvalidYearJahresvorschau
        Sum
        Sign

        Head_RelocationLocation
        NewRelocationLocation
        DiaRadixLocation
        DiaAnrede

        Head_Repair
        BaseCharts
        SelectedCharts
        Finished
        MsgNoMoreBaseCharts
        MsgRemoveBaseChart

        Visitenkarte
        Adresse
        HomeLocation
        ChangeLocation_Tooltip
        MsgSettingsLite

        Head_Solardata
        SolarLocation

        Head_HoroscopeSettings
        Keywords
        KeywordList
        AddNewKeyword_Tooltip
        KeywordsSelected
        IncludeInSync
        MsgKeywordLength
        MsgAddKeyword
        KeywordDelete
        KeywordRemove
        MsgKeywordDelete1
        MsgKeywordDelete2

        Head_Transitdata
        ProgressionDirection
        DirectionDirect
        DirectionReverse

        Head_Update
        ActualVersion
        MsgCheckVersion
        LatestVersion
        MsgOnlineUpdateQuestion
        MsgVersionUpToDate

        '##################################################
        Head_Sync
        Synchronize
        SyncStart
        Username
        Password
        Information
        Useraccount
        AccountRegister
        AccountDelete
        EmailAddress
        SyncEmailInfo
        PasswordRecovery
        PasswordChange
        AccountUpdate
        HoroscopeSelection
        SyncActPCCreated
        SyncActWebCreated
        SyncActPCDeleted
        SyncActWebDeleted
        SyncSynchronized
        SyncNoAction

        MsgEnterAccountInfo
        MsgEnterRegAccountInfo
        MsgEnterUsername
        MsgSyncStart
        MsgSyncInit
        MsgSyncLoginServer
        MsgSyncGetHoroscopes
        MsgSyncConnectionError
        MsgSyncConnection
        MsgSyncAccountCreated
        MsgSyncAccountUpdated
        MsgSyncPasswordSent
        MsgSyncAccountDeleted
        ErrorCap

        MsgSyncAnswerError
        MsgSyncExecuteActions
        MsgSyncDeleteAccountQuestion

        RepeatPassword
        PasswordNoMatch
        PasswordNew

        MsgSyncErrorLogin
        MsgSyncError0201
        MsgSyncError0202

        MsgSyncFormaterror
        MsgSyncRegistrationError
        MsgSyncError03
        MsgSyncError04
        MsgSyncError05
        MsgSyncError06
        MsgSyncError07
        MsgSyncError08
        MsgSyncError09
        MsgSyncError

        '###################################################################

        AspGeneral
        AspMainaspect
        AspHarmonicAspect
        AspDynamicAspect
        DiaNoAspects

        Age
        Younger_tooltip
        Older_tooltip

        DiaRuler
        PhaseRuler

        SignChanges
        Applicative
        DiaIn
        DiaAscShort
        DiaMedcoShort
        DiaDescShort
        DiaImmcoShort
        Symbol

        DiaSelectedBasehoroscopes
        PartnerassistentStart
        ShowChart
        SelectionPartnerchart

        MultiPrint
        MultiPrintLayout2Charts
        MsgMultiPrint2Charts

        MsgRemoveChart
        DiaSaveChart_Tooltip
        DiaDeleteChart_Tooltip
        DiaCloseGraphic_Tooltip
        ClickToChange_Tooltip

        MsgHorizonNotAllowed

        TextMsgNodataUpdate
        TextMsgKeywordsTooLong

        ListView
        DiaSort
        DiaLatestUsed
        DiaType
        DiaSearch
        DiaStartSearch
        DiaCloseSearch
        Keyword
        PlanetInSignAndHouse
        DiaInHouse
        DegreeRangeSign_ToolTip
        HouseRange_ToolTip
        DiaTopEnergyRelations
        DiaFullHouse

        FolderView
        ShowSubchartsInFolder
        MultiSelect
        DeleteSelectedCharts
        SelectAll
        DiaOpen
        DiaDelete
        MsgDeleteChartQuestion
        MsgDeleteChart
        MsgWantYou
        MsgChartsDelete

        ZodiacSignName
        AspectName
        AspectNameShort

        CreatNewConf
        DeleteConf
        ResetSettings
        SaveSettings

        Layout
        ZodiacOut
        ZodiacIn
        AspectCircle
        InnerCircle
        HouseLabel
        Achsen
        LineThickness
        Size
        PlanetSymbol
        ZodiacSign
        RadixPlanetsOut
        Printing

        Aspectarium
        PlanetData
        ElementDistribution
        ShowInZodiac
        Colors
        OuterPlanets
        Globe
        Ocean
        Land
        SymbolPluto
        SymbolUranus
        SymbolNeptun

        Element

        Symbols
        Planets
        ConfigName
        ShowAspectInZodiac_Tooltip

        PartnerAssistent
        DiaSynastrie
        DiaCombinShort
        DiaKomposit
        DiaHoroscopes
        DiaAspectRecurrence
        DiaInnerChart
        DiaSwitchedOff
        Partnervergleich
        AspAny
        AspSame
        AspMainaspects
        PartnerAssStoreQuestion
        PartnerAssClose
        WindowExpand

        TextInterpretationInfo
        TextInterpretationLite
        TextInterpretationLiteAsp
        TextInterpretationNoText

        DiaDistanceMaxShort
        DiaDistanceMinShort

        MsgPeriodTooLong

        NoteHeader_Tooltip
        NoteText_Tooltip

        StepBack_Tooltip
        StepVorward_Tooltip
        Step10Back_Tooltip
        Step10Vorward_Tooltip
        DiaOff

        ProgressionChartMain
        ProgressionPlanetsInner
        ChartProperties
        Objects


        DiaRelatedPlural
        MenDateiHeader
        MenDateiExportImportHeader
        MenDateiUpdateHoroskopDBHeader
        MenDateiDBBackupHeader
        MenDateiDBResetHeader
        MenDateiSyncHeader

        MenAnsichtHeader
        MenAnsichtFullscreenHeader
        MenAnsichtErweiterteSucheHeader

        MenHoroskopeHeader
        MenHoroskopeNeuesRadixHeader
        MenHoroskopeNeuesSolarHeader
        MenHoroskopeNeuesLunarHeader
        MenHoroskopeNeuesTransiteHeader
        MenHoroskopeNeuesProgressionHeader
        MenHoroskopeNeuesDirektionHeader
        MenHoroskopeNeuesSynastrieHeader
        MenHoroskopeNeuesCombinHeader
        MenHoroskopeNeuesKompositHeader
        MenHoroskopeZeitraumHeader
        MenHoroskopeZeitraumTransitHeader
        MenHoroskopeZeitraumProgressionHeader
        MenHoroskopeZeitraumDirektionHeader
        MenHoroskopNeueRelokationHeader
        MenHoroskopPlanetenuhrHeader
        MenHoroskopPlanetenuhrZeitraumHeader
        MenHoroskopHarmonic

        MenSonderberechnungenHeader
        MenSonderberechnungenHorizontsystemHeader
        MenSonderberechnungenGeoHeader
        MenSonderberechnungenMondkalenderHeader

        MenDruckenHeader
        MenDruckenHauptgrafikHeader
        MenDruckenSeriendruckHeader

        MenTexteHeader
        MenTexteScreenHeader
        MenTextePrintHeader
        MenTextePrintJahresvorschauHeader
        MenTexteTypHeader
        MenTexteTypPsychologischHeader
        MenTexteKlassischHeader
        MenTexteSeriennummerHeader

        MenOrtedatenbankHeader
        MenOrteVerwaltenHeader
        MenOrteImportHeader
        MenEinstellungenHeader
        MenEinstellungenHoroskopMappenHeader
        MenEinstellungenStichworteHeader
        MenEinstellungenPlanetenAspekteHeader
        MenEinstellungenElementverteilungHeader
        MenEinstellungenGrafikLayoutHeader
        MenEinstellungenAllgemeineHeader

        MenHelpHeader
        MenHelpInfoHeader
        MenHelpReleaseInfoHeader
        MenHelpCheckUpdateHeader

        Fullscreen

        BPeriodGraphic_Tooltip
        TBPeriodTransiteCont
        TBPeriodProgressionCont
        TBPeriodDirektionCont

        TBDatainput_Tooltip
        TBDataModify_Tooltip
        TBPrint_Tooltip
        TBSubHoroskop_Tooltip

        TBSolarCont
        TBLunarCont
        TBTransitCont
        TBProgressionCont
        TBDirektionCont
        TBRelokationCont
        TBPartner_Tooltip
        TBSynastrieCont
        TBKompositCont
        TBCombinCont

        TBHorizont_Tooltip
        TBGeo_Tooltip
        TBMondkalender_Tooltip
        TBAstroclock_Tooltip
        TBHarmonicCont

        TBTexte_Tooltip

        TBConfPlaneten_Tooltip
        TBConfigGrafik_Tooltip
        TBConfigSettings_Tooltip
        TBOrteDB_Tooltip
        TBMappe_Tooltip
        TBToolsInternCont
        TBSymbolCont
        TBDesignerCont

        TBGMapCont
        TBTextetoolCont
        TBDBtoolCont

        TabCtrlRightAspektarium_Tooltip
        TabCtrlRightDaten_Tooltip
        TabCtrlRightElemente_Tooltip

        CheckBoxElShowHaus_Content
        LabelElTitel1_Tooltip
        LabelElTitel1_Content
        LabelElTitel2_Tooltip
        LabelElTitel2_Content
        LabelElTitel3_Tooltip
        LabelElTitel3_Content
        LabelElFeuer_Content
        LabelElErde_Content
        LabelElLuft_Content
        LabelElWasser_Content
        LabelElKardinal_Content
        LabelElFix_Content
        LabelElVeraenderlich_Content
        LabelElYang_Content
        LabelElYin_Content
        LabelElQ1_Content
        LabelElQ2_Content
        LabelElQ3_Content
        LabelElQ4_Content

        TabCtrlRightEngergieBez_Tooltip
        Label1_Content
        comPrintEnergiebeziehung_Tooltip

        TabCtrlRightHalbsummen_Tooltip
        labOrbis_Content
        LabelOrbis0_Content
        LabelOrbis200_Content
        CheckBoxHSAlleAsp_Content
        comPrintHalbsummen_Tooltip

        TabCtrlRight7Rhythm_Tooltip
        comPrint7er_Tooltip

        StatusBarTitle_Content
        StatusBarItemGeburtstageTitel_Tooltip
        StatusBarItemGeburtstageTitel_Content
        ArrPlanetName
        ArrObjectName

        'Nicht von mTexts verwaltete Texte
        MsgNoGraphConfSelected

        '############################
        'Messageboxtexte wie gehabt:
        MsgDBNotFound
        MsgLicenseKeyInvalid
        MsgLicenseKeyInvalid_Head
        MsgCountrydeleteAll_Question
        MsgCountrydeleteAll_Head
        MsgTimezonedeleteAll_Question
        MsgTimezonedeleteAll_Head
        MsgLocationdeleteAll_Question
        MsgLocationdeleteAll_Head
        MsgDLSdeleteAll_Question
        MsgDLSdeleteAll_Head
        MsgBorderdeleteAll_Question
        MsgBorderdeleteAll_Head

        DiaPlanet

        MsgSelectChart_Head
        MsgRadixCombineTransitNeeded
        MsgRadixCombineProgressionNeeded
        MsgRadixCombineDirectionNeeded
        MsgChartNeeded
        DiaDegree

        MsgRadixsolarTransiteNeeded
        MsgPsychologicalTextsNotForJahresvorschau
        MsgRadixNeeded

        'Housesystems:
        HousePlacidus
        HouseRegiomontanus
        HouseEqual
        HouseKoch
        HouseEqual_MCH10
        HouseWhole_AS
        HouseWhole_SS
        HouseCampanus
        HouseVehlow
        HousePorphyrius
        HouseKompositMittel

        'Licenses
        LiteVersion

        'others
        SaveLocation
        'OpenStreetmap
        MsgLocationNotUnique_UsingFirst

        'TextEditor
        HeadTextEditor
        TextCategoryString
        TextSet
        DiaLoadText
        DiaStartWordpad
        DiaNewTextSet
        DiaDeleteTextSet
        DiaDeleteText
        DiaRadixPlanet
        DiaTransitingPlanet
        MsgDeleteTextSet
        MsgHeadDeleteTextSet
        MsgDeleteTextfile
        MsgTextNotFound
        MsgTextSetNameInvalid
        HeadCreateTextSet
        MsgTextSetNameDuplicate
        MsgTextSetPathDuplicate
        MsgTextSetPathInvalid
        NewTextSetName
        TextSetShortname
        DiaConstellation

        DiaCreateText
        AddPlanetTitle
        AddPlanetTitle_Tooltip

        SizeNormal
        SizeSmall
        SizeVerySmall
        SizeBig
        SizeVeryBig

        MsgTextEditNotAllowed
        MsgTextSetDeleteNotAllowed
        'Reminder
        DiaBirthdayToday
        DiaBirthdayInDays
        DiaDays

        'Language 
        MenEditTexts
        MenLanguage

        MsgRestorePlanetDefaultQuestion
        HeadRestoreDefaults

        'ins Verzeichnis der Aspektsymbole
        ArrSymbArab
        SymbGalacticCenter
        DiaGalacticCenter
        DiaArabPoints
        DiaPlanetoids
        DiaAspektariumKompakt

        MsgImportErrorsFound
        MsgImportError
        DiaImportSection
        DiaSpiegelpunkte
        DiaAspekte
        MenAspektariumExtended
        DiaHarmonicFactor
        Head_Harmonicdata
        DiaDescendingMoonnode
        DiaFolderRename_Tooltip
        DiaErweitertesAspektarium_ToolTip
        DiaChkMirrorpoints_ToolTip
        DiaSameAsRadix
        DiaLocationAscCalc
        DiaDropChartHere
        DiaClickForMain
        DiaMainChart

        TooltipView1
        TooltipView3
        TooltipView4
        MenMehrfachanzeige

        'weights
        DiaValueSign
        DiaValueHouse
        WeightsSignHouse
        DiaRestoreStandardvalues
        ErrInvalidValueWeight

        Horizontal
        Vertikal

        ExtendedLogging
        Logfile

        'export - import
        DiaExchangeInnerOuter
        TooltipExchangeInnerOuter

        DiaNumberLocalBackup

        'zodiac type
        ArrZodiacType
        DiaZodiacTropical
        DiaZodiacSideral
        DiaConstellationCircle
        DiaConstellationCircleInner
        DiaConstellationCircleOuter
        DiaConstellationCircleOffset
        DiaConstellationCircleOffsetTooltip
        DiaConstellationFill
        DiaConstellationCircleDegree

        DiaDatumMitWochentag

        DiaResetGrafikDescription
        DiaResetGrafikBaseHead
        DiaPlanetenImHaus
        PIHDescription
        PIHGrad
        PIHTeil
        PIHOrbis
        PIHNever
        ArrPIHTeil
        ArrHalf

        DiaHousesVariant
        DiaHousesVariantProg1
        DiaHousesVariantProg2

        TxOther
        Vollversion

        Texte
        GregorianCalendar
        JulianCalendar
        Anrede
        HoroskopType
        HoroskopTypeShort
        TimeUnit
        Elemente
        Kreuze
        TextCategory
        WeekDay

        ArrResetGrafikBase
        ''' <summary>
        ''' Sentinel that must stay last. Both the name search and the missing-text check in
        ''' LoadTexts stop before it, so members placed after it would never be loaded or checked,
        ''' and no file line can match it.
        ''' </summary>
        _MaxID
    End Enum

    'Sprache
    Private _Initialized As Boolean = False
    ''' <summary>
    ''' Current language code. It is "DE" or "EN" in normal use and is forced to "DE" during the
    ''' load-time check. It can also hold any other string read from the parameter store, in which
    ''' case getString shows German.
    ''' </summary>
    Private _language As String
    ''' <summary>
    ''' Number of real languages. Slot 0 of langCode and langName is an empty placeholder, so valid
    ''' language numbers run from 1 to this value.
    ''' </summary>
    Public ReadOnly cMaxLanguage As Integer = 2
    ''' <summary>
    ''' Indexed by language number: 1 gives "DE", 2 gives "EN", and 0 gives the empty string that
    ''' getActualLanguageNumber's fallback maps to.
    ''' </summary>
    Private langCode() As String = {"", "DE", "EN"}
    ''' <summary>
    ''' Display names in the same order as langCode. fillLanguageCombo lists entries 1 and 2, so
    ''' combo position p corresponds to language number p + 1.
    ''' </summary>
    Private langName() As String = {"", "Deutsch", "English"}

    ''' <summary>
    ''' Loads the texts and decides the language. When loading fails, it logs and requests
    ''' application shutdown. _Initialized is set afterwards whatever the outcome, so a later Txt or
    ''' STxt call does not repeat the load.
    ''' </summary>
    Public Sub Initialize()
        If Not LoadTexts() Then
            Logfile(_Module, "Shutdown", 0)
            Application.Current.Shutdown()
        End If
        _Initialized = True
    End Sub

    ''' <summary>
    ''' Returns the single text (index 0) for TxtID in the current language, loading the table first
    ''' if needed. An empty result is logged with the member name and replaced by "#tx not found#",
    ''' so a missing text shows up on screen instead of as a blank label.
    ''' </summary>
    Public Property Txt(ByVal TxtID As eTxt) As String
        Get
            ' The first text request triggers the load, so callers do not have to call Initialize
            ' at startup.
            If Not _Initialized Then Initialize()
            Dim value As String
            value = getString(TxtID, 0)
            If value.Length = 0 Then
                Logfile(_Module, "Text not found: " & TxtID.ToString, 0)
                value = "#tx not found#"
            End If
            Return value
        End Get
        Set(ByVal value As String)
            If Not _Initialized Then Initialize()
        End Set
    End Property

    ''' <summary>
    ''' Returns one entry of a numbered text series; Index 0 gives the same result as Txt. A
    ''' negative Index makes getString return "EOF", which is not empty and so is returned as is
    ''' instead of the not-found marker. Missing entries are logged with both the member name and
    ''' the index.
    ''' </summary>
    Public Property STxt(ByVal STxtID As eTxt, ByVal Index As Int32) As String
        Get
            If Not _Initialized Then Initialize()
            Dim value As String
            value = getString(STxtID, Index)
            If value.Length = 0 Then
                Logfile(_Module, "Text not found: " & STxtID.ToString & "; index: " & Index.ToString, 0)
                value = "#tx not found#"
            End If
            Return value
        End Get
        Set(ByVal value As String)
            If Not _Initialized Then Initialize()
        End Set
    End Property

    ''' <summary>
    ''' Builds txTable from strings.csv and returns False when the application should not continue.
    ''' In development builds (isDevelopmentVersion), an unknown name, an unreadable line or a
    ''' missing German text shows a message and returns False. In other builds these are only
    ''' logged, and the affected line is skipped. A malformed CSV line returns False in every build.
    ''' </summary>
    Private Function LoadTexts() As Boolean
        Dim errIndex As Integer

        Dim tx As String
        ' Starts with one empty element so that the general Catch can read fields(0) even when the
        ' very first ReadFields call throws.
        Dim fields() As String = {""}
        Dim found As Boolean = False
        Dim i As Integer

        'definition of table structure
        txTable = New DataTable("Strings")
        ' The columns are key (eTxt value), index, DE, EN and keyString (the member name as
        ' written in the file). Key plus index form the primary key, so a second line with the
        ' same name and index makes Rows.Add throw. The general Catch below handles that
        ' exception.
        txTable.Columns.Add("key", GetType(Integer))
        'Keys for an array with different index are numbered in strings.csv beginning by 1.
        txTable.Columns.Add("index", GetType(Integer))
        ' These column names equal the language codes in langCode; getString reads them by these
        ' literal names.
        txTable.Columns.Add("DE", GetType(String))
        txTable.Columns.Add("EN", GetType(String))
        txTable.Columns.Add("keyString", GetType(String))
        Dim PrimaryKeyColumns(2) As DataColumn
        PrimaryKeyColumns(0) = txTable.Columns("key")
        PrimaryKeyColumns(1) = txTable.Columns("index")
        txTable.PrimaryKey = PrimaryKeyColumns

        ' The file is read from the folder of the running executable, not from the current working
        ' directory.
        tx = My.Application.Info.DirectoryPath & "\strings.csv"
        ' Dir returns an empty string when the file does not exist. This message appears before
        ' any language has been chosen, which is why it is in German.
        If Dir(tx).Length <= 0 Then
            MessageBox.Show("String-datei nicht gefunden: " & tx, "Fehler bei Initialisierung")
            Return False
        End If
        'Die Anzeige der Eingabewerte scheitert am Codepage ohne weitere Maßnahmen wie hier:
        Using MyReader As New FileIO.TextFieldParser(tx, System.Text.Encoding.Default)
            'normalerweise sollte mit UTF8 gearbeitet werden. Das klappt aber nicht, 
            'da der Parser versucht, die Fehlermeldung u.a. auch aus dieser Kodierung heraus zu generieren
            MyReader.TextFieldType = FileIO.FieldType.Delimited
            MyReader.SetDelimiters(vbTab)
            While Not MyReader.EndOfData
                Try
                    fields = MyReader.ReadFields()
                    ' The header row is recognised only by its first cell being exactly "Key". No
                    ' enum member has that name, so without this check the header would be
                    ' reported as an unknown text.
                    If fields(0) = "Key" Then
                        'first line = header of table with titles
                        Continue While
                    End If
                    ' The line is matched by walking the enum values from Unknown upward and
                    ' comparing each member's name with the first column. errIndex stays -1 when
                    ' no member matches.
                    found = False
                    errIndex = -1
                    Dim enumTmp As Integer = eTxt.Unknown
                    While (Not found And enumTmp < eTxt._MaxID)
                        If CType(enumTmp, eTxt).ToString = fields(0) Then
                            errIndex = enumTmp
                            found = True
                        End If
                        enumTmp = enumTmp + 1
                    End While
                    ' In a release build, an unknown name is logged and only that line is dropped;
                    ' loading continues with the next line.
                    If errIndex < 0 Then
                        tx = "Text-Init: unbekannter text in strings.csv: " & fields(0)
                        Logfile(_Module, tx, 0)
                        If isDevelopmentVersion Then
                            MsgBox(tx)
                            Return (False)
                        Else
                            Continue While
                        End If
                    Else
                        ' A text written as "\b" stands for a single blank. Storing a space
                        ' instead of an empty string keeps the text non-empty. Txt and STxt
                        ' therefore do not report it as missing, and getString does not fall back
                        ' from an intentionally blank English text to German.
                        If fields(2) = "\b" Then fields(2) = " "
                        If fields(3) = "\b" Then fields(3) = " "
                        ' CInt throws for a non-numeric index column, and a line with fewer than
                        ' four columns throws on the field access. Both go to the general Catch,
                        ' which in a release build skips the line.
                        txTable.Rows.Add(errIndex, CInt(fields(1)), fields(2), fields(3), fields(0))
                    End If
                Catch ex As Microsoft.VisualBasic.FileIO.MalformedLineException
                    ' ReadFields raises this for a line the parser cannot split into fields, and
                    ' loading stops whatever the build type.
                    MsgBox("Error in Line " & ex.Message)
                    Return False
                Catch e As Exception
                    ' If ReadFields itself threw, fields still holds the values of the previous
                    ' successful read, so the logged name can belong to an earlier line.
                    tx = "String-Init Line: " & fields(0) & "; Exception: " & e.Message
                    Logfile(_Module, tx, 0)
                    If isDevelopmentVersion Then
                        MsgBox(tx)
                        Return False
                    End If
                End Try
                i = i + 1
            End While
            MyReader.Close()
        End Using
        'Warnings for texts not found:
        _language = "DE"
        ' The German column is checked with _language forced to "DE", because getString would
        ' otherwise return English where present. Only index 0 is looked up for each member from
        ' test to the last real member. A member whose file lines all use indices 1 and above is
        ' therefore reported here as well.
        errIndex = eTxt.test
        While errIndex < eTxt._MaxID
            If getString(CType(errIndex, eTxt)).Length <= 0 Then    'no error message possible in case of german text missing
                tx = "Text-Init: kein Text in strings.csv für key: " & CType(errIndex, eTxt).ToString
                Logfile(_Module, tx, 0)
                If isDevelopmentVersion Then
                    MsgBox(tx)
                    Return False
                End If
            End If
            errIndex = errIndex + 1
        End While

        ' The language is read from the program parameters, and an empty result means none has
        ' been stored. Only then is the selection dialog shown, and setLanguage stores the choice
        ' through ParameterHorWrite.
        _language = ParameterHorGetString(eParameterType.Unspecified, 0, 0, eParameterID.PARIDCommon_Language, "")
        If _language.Length = 0 Then
            Dim dia As New DiaLanguageSelection()
            ' The dialog is modal. Whatever dia.selectedLanguage holds afterwards goes to
            ' setLanguage, which logs any code other than DE and EN.
            dia.ShowDialog()
            setLanguage(dia.selectedLanguage)
        End If
        Return True
    End Function

    'tab delimited csv-file has to be written with:
    ' Save as - txt-file tab delimited, set character code to UTF-8 (Latin characters)
    ' Option: Set end of line to LF per option in Settings.
    ' Text-Editor: use Notepad+ 6.43 Kodierung UTF8 (not UTF 8 without BOM). 
    '       Notepad (new) is not working because end of line are filled with more than one end of line codes
    Private txTable As DataTable

    ''' <summary>
    ''' Converts symbolic string name into actual string
    ''' </summary>
    ''' <param name="pKey">String ID</param>
    ''' <param name="pIndex">Index for values of enum eTxts, zero for single texts, index>0 for arrays of texts</param>
    ''' <returns>Requested string</returns>
    Public Function getString(ByVal pKey As eTxt, Optional ByVal pIndex As Integer = 0) As String
        ' Unlike Txt and STxt, this function does not call Initialize, so txTable must already
        ' have been built before it is called directly.
        Dim value As String = ""
        ' A negative index returns the fixed text "EOF" without consulting the table.
        If pIndex < 0 Then Return "EOF"

        ' Concatenating the enum inserts its numeric value, so eTxt.test gives the filter "key=1
        ' AND index=0", matching the integer stored by LoadTexts. When no row matches, the empty
        ' result below is what Txt and STxt turn into the not-found marker.
        Dim criteria As String = "key=" & pKey & " AND index=" & pIndex
        Dim results As DataRow() = txTable.Select(criteria, "")   'second parameter is sort criteria
        If results.Count = 0 Then
            Return ""
        Else
            value = results(0).Item("DE")
            ' The English text replaces the German one only when the language is EN and the
            ' English cell is non-empty. For example, an EN request for a line with an empty
            ' English column returns the German text rather than an empty string.
            If _language = "EN" And results(0).Item("EN").length > 0 Then value = results(0).Item("EN")
        End If
        ' strings.csv writes line breaks as the two characters backslash and n, which become a CR
        ' LF pair here. The replacement happens after the language choice, so both columns follow
        ' the same convention.
        Return value.Replace("\n", vbCrLf)
    End Function

    ''' <summary>
    ''' Accepts only "DE" and "EN". An unknown code is logged. A development build then shows the
    ''' message and keeps the old language. Other builds still set and store the unknown code, after
    ''' which getString shows German and getActualLanguageNumber returns 0. The code is saved under
    ''' PARIDCommon_Language, the same parameter LoadTexts reads at startup.
    ''' </summary>
    Public Sub setLanguage(ByVal pLanguage As String)
        If pLanguage <> "DE" And pLanguage <> "EN" Then
            Dim msg = "mTexts.setLanguage: unknown language: " & pLanguage
            Logfile(_Module, msg, 0)
            If isDevelopmentVersion Then
                MsgBox(msg)
                Exit Sub
            End If
        End If
        _language = pLanguage
        ParameterHorWrite(eParameterType.Unspecified, 0, 0, eParameterID.PARIDCommon_Language, pLanguage, True)
    End Sub

    ''' <summary>
    ''' Returns the code as stored, without checking it; getActualLanguageCode returns the same
    ''' value.
    ''' </summary>
    Public Function getLanguage() As String
        Return _language
    End Function

    ''' <summary>
    ''' Fills the combo with the display names of languages 1 to cMaxLanguage, skipping the empty
    ''' slot 0, and selects the first entry, German. A caller converting the selection back to a
    ''' code must add 1 to SelectedIndex before calling getLanguageByNumber. For example, "English"
    ''' at position 1 gives number 2 and code "EN".
    ''' </summary>
    Friend Sub fillLanguageCombo(ByRef pComboBox As ComboBox)
        pComboBox.Items.Clear()
        For i = 1 To cMaxLanguage
            Dim lItem As String = langName(i)
            pComboBox.Items.Add(lItem)
        Next
        pComboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Maps a language number to its code: 1 to "DE", 2 to "EN", and 0 to the empty string. Numbers
    ''' outside 0 to cMaxLanguage exceed the array bounds and throw.
    ''' </summary>
    Friend Function getLanguageByNumber(ByVal pInt As Integer) As String
        Return langCode(pInt)
    End Function

    Friend Function getActualLanguageCode() As String
        Return _language
    End Function

    ''' <summary>
    ''' Inverse of getLanguageByNumber for the two real languages. Any other value, including
    ''' Nothing before LoadTexts has set a language, is logged (with a message box in development
    ''' builds) and yields 0, whose code is the empty string.
    ''' </summary>
    Friend Function getActualLanguageNumber() As Integer
        If _language = "DE" Then
            Return 1
        ElseIf _language = "EN" Then
            Return 2
        Else
            Logfile(_Module, "getActualLanguageNumber: invalid actual language: " & _language, 0)
            If isDevelopmentVersion Then
                MessageBox.Show("mTexts.getActualLanguageNumber: invalid actual language: " & _language)
            End If
        End If
        Return 0
    End Function

End Module
