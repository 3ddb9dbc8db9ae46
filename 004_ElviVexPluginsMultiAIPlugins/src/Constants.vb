' Groups the plugin's shared enumerations as nested types of one class, so code refers to them as
' Constants.LogType, Constants.SortType and so on; the class holds no other members. Several enums
' give a member a value apart from its neighbours or alias one member to another. Code that stores
' or compares these values must therefore go by the number, not by a member's position or name.
#Region "Imports"

#End Region
Public Class Constants
#Region "Enum"
    ''' <summary>
    ''' Values start at 1, so an unassigned LogType variable holds 0, which matches no member.
    ''' </summary>
    Public Enum LogType
        Debug = 1
        Info = 2
        Warning = 3
        ErrorLog = 4
    End Enum


    ''' <summary>
    ''' Values start at 1, so a default of 0 names no camera type.
    ''' </summary>
    Public Enum CameraType
        AICamera = 1
        LPRCamera = 2
        VCACamera = 3
        AccessControl = 4
    End Enum

    Public Enum MessageLayoutType
        OKLayout = 1
        YesNoLayout = 2
    End Enum

    ''' <summary>
    ''' gray is 0, so an uninitialised ColorValue reads as gray rather than Unknown.
    ''' </summary>
    Public Enum ColorValue
        gray = 0
        white = 1
        red = 2
        black = 3
        blue = 4
        green = 5
        brown = 6
        yellow = 7
        purple = 8
        pink = 9
        orange = 10
        aqua = 11
        beige = 12
        limo = 13
        navy = 14
        gold = 15
        golden = 16
        violet = 17
        ''' <summary>
        ''' Unknown sits at 99, apart from the colours 0 to 17, so new colours can take 18 onward
        ''' without meeting it.
        ''' </summary>
        Unknown = 99
    End Enum

    ''' <summary>
    ''' Newest and Oldest are aliases that share 0 and 1 with Descending and Ascending, so they
    ''' compare equal to them, and turning the number back into text cannot tell which name was
    ''' meant.
    ''' </summary>
    Public Enum SortType As Integer
        Descending = 0
        Ascending = 1
        Similarity = 2
        Relevance = 3
        Newest = Descending
        Oldest = Ascending
    End Enum

    Public Enum FeatureCategory
        Gender = 1
        Age = 2
        Hair = 3
        Top = 4
        Bottom = 5
        Sunglasses = 6
        Beard = 7
        FaceMask = 8
        PeopleFeature = 9
        Country = 10
        LPRBrand = 11
        LPRColor = 12
        LPRModel = 13
        LPRType = 14
        OtherType = 15
        Shoes = 16
        State = 17
    End Enum

    ''' <summary>
    ''' Male is 0, so an unset GenderValue reads as Male; Unknown is 2.
    ''' </summary>
    Public Enum GenderValue As Int32
        Male = 0
        Female = 1
        Unknown = 2
        Arbitrary = 3
    End Enum
    Public Enum ConfigSource
        Registry
        XMLConfig
        UserRegistry
    End Enum
    Public Enum PeopleWatchlistProperties
        EnableMatching
        ColorOnlyImage
        Simlarity
        IsExpiredItem
        ExpiredDateValue
        DisableMatching
        DeleteRegistration
        Remarks
        WatchlistName
        CameraSelect
        Category
    End Enum
    ''' <summary>
    ''' Members keep the order of PeopleWatchlistProperties, so the first eleven share the numbers 0
    ''' to 10 with it, and ServerName adds 11 at the end.
    ''' </summary>
    Public Enum VehicleWatchlistProperties
        EnableMatching
        ColorOnlyImage
        Simlarity
        IsExpiredItem
        ExpiredDateValue
        DisableMatching
        DeleteRegistration
        Remarks
        WatchlistName
        CameraSelect
        Category
        ServerName
    End Enum
    ''' <summary>
    ''' Small is 0 and Large is 2 here, the reverse of ItemSizeMaps, where Large is 1 and Small is
    ''' 3, so a number cannot pass between the two enums unchanged.
    ''' </summary>
    Public Enum MapItemSizeCategory
        Small = 0
        Normal = 1
        Large = 2
    End Enum
    Public Enum ServerType
        AIServer = 1
        IPServer = 2
    End Enum
    Public Enum SystemType
        None
        Face
        People
        Vehicle
        LPR
        Gun
        Aivmd
        Sound
        PeopleCount
        Other
        Anomaly
        AccessControl
        Bag
        BarricadePlateRead
        BarricadeReadError
        Gunshot
        ObjectType
        OtherLabel
        VCA
    End Enum
    Public Enum SystemTypeDetect
        None
        Face
        People
        Vehicle
    End Enum
    ''' <summary>
    ''' Values run without gaps from 0 to 20, with the AI server fields first and then the recorder
    ''' fields.
    ''' </summary>
    Public Enum SetupType
        AIServerName = 0
        AIIPAddress = 1
        AIPortHttp = 2
        AIPortHttps = 3
        AIUserName = 4
        AIPassword = 5
        AIStatus = 6
        AIWebAccess = 7
        AIVersion = 8
        AIHttpCheck = 9
        AIHttpsCheck = 10
        AISoftVersion = 11
        RecorderServerIPAddress = 12
        RecorderServerPortHttp = 13
        RecorderServerPortHttps = 14
        RecorderServerUserName = 15
        RecorderServerPassWord = 16
        RecorderServerStatus = 17
        RecorderServerWebAccess = 18
        RecorderHttpCheck = 19
        RecorderHttpsCheck = 20
    End Enum

    Public Enum SimilarityType
        Low
        Middle
        High
    End Enum

    Public Enum PluginWorkspaceType
        EventMonitor
        RecordingSearch
        PeopleWatchlistMenu
        VehicleWatchlistMenu
        FaceWatchlistMenu
        FaceRegistration
        RecordingFaceSearch
        CameraInfo
        CooperatedSearch
        Forensic
        ImageAnalysis
        LPRWatchlistMenu
        Live
        MainView
        PlugIn
    End Enum
    Public Enum ReportType As Integer
        Common
        Html
        PersonDate
        PersonTime
        CameraTime
    End Enum

    ''' <summary>
    ''' None is -1, which keeps it apart from All at 0; a default FaceEventTabSelect therefore means
    ''' All.
    ''' </summary>
    Public Enum FaceEventTabSelect
        None = -1
        All = 0
        Watchlist = 1
        Category = 2
    End Enum

    ''' <summary>
    ''' Add is an alias of AddNew (2), and EditData and ModifiedData are both aliases of Edit (1).
    ''' </summary>
    Public Enum ModifiedType
        None
        Edit
        AddNew
        Add = AddNew
        EditData = Edit
        ModifiedData = Edit
    End Enum
    Public Enum ImageFaceSearchIndex
        FaceImage1 = 1
        FaceImage2 = 2
    End Enum
    Public Enum ItemSizeMaps
        Large = 1
        Normal = 2
        Small = 3
    End Enum
    ''' <summary>
    ''' Camera is an alias of CameraItem; both are 0.
    ''' </summary>
    Public Enum FacilityMapItemTypes
        CameraItem
        LayoutItem
        FacilityMapItem
        DoorAlarm
        Alarm
        Region_Camera
        Region_Layout
        Region_Map
        Region_Alarm
        Button
        Camera = CameraItem

    End Enum

    Public Enum MapItemTypes
        CamSelectPane = 1
        PlaybackPane = 2
        PeopleWatchlistPane = 3
        VehicleWatchlistPane = 4
    End Enum

    Public Enum SliderFormatMode As Integer
        CameraPanel = 1
        RecordingPanel = 2
    End Enum

    Public Enum DaylightSavingTimeType
        Normal = 0
        SummerTime = 1
    End Enum
    Public Enum ModeDisplayType As Integer
        List
        TimeLine
    End Enum

    Public Enum PluginModuleLevel As Integer
        Level0
        Level1
        Level2
        Level3
        Level4
        Level5
    End Enum
    Public Enum CODLableTypeDetect
        Face
        Upshot
        Body
        Bike
        Car
        Pylon
        Only_Bike
        Other
        Animal
        DefaultValue
    End Enum
    ''' <summary>
    ''' Values are set out of order: ServerSearch is 15 even though it is listed before
    ''' AnomalySearch at 10, and _None aliases None at 0. Every number from 0 to 15 is used, and 0
    ''' is used by both None and _None.
    ''' </summary>
    Public Enum FilterSearchItemType As Integer
        None
        FaceSearch = 1
        PeopleSearch = 2
        VehicleSearch = 3
        DirectionSearch = 4
        CameraSearch = 5
        DatetimeSearch = 6
        AIVMDAlarmEvent = 7
        SoundAlarmEvent = 8
        OtherAlarmEvent = 9
        ServerSearch = 15
        AnomalySearch = 10
        _None = None
        AccessControlEvent = 11
        LPREvent = 12
        LPRSearch = 13
        VCAEvent = 14
    End Enum

    Public Enum FilterTypeInEventMonitor As Integer
        Face = 0
        People = 1
        Sound = 2
        Aivmd = 3
        OccupancyDetection = 4
        Other = 5
        Vehicle = 6
        Anomaly = 7
    End Enum


    ''' <summary>
    ''' None is 100, so a default value of 0 selects WatchlistTab rather than None.
    ''' </summary>
    Public Enum FaceFilterTabSelected
        None = 100
        WatchlistTab = 0
        CategoryTab = 1
    End Enum


    ''' <summary>
    ''' EndTime takes the value 2 because it follows StartTime.
    ''' </summary>
    Public Enum PlaybackTimeMode As Integer
        StartTime = 1
        EndTime
    End Enum
    Public Enum ColorImageOnlyParameter
        color = 1
        monochrome = 2
    End Enum


    Public Enum ControlParmeterType As Integer
        RecordingSearch
        PeopleWatchlist
        VehicleWatchlist
        LPRWatchlist
    End Enum
    ''' <summary>
    ''' As in FaceFilterTabSelected, None is 100, so a default of 0 means LiveEventTab.
    ''' </summary>
    Public Enum EventMonitorTabSelected As Integer
        None = 100
        LiveEventTab = 0
        PastEventTab = 1
    End Enum

    Public Enum FilterBorderThicknessStyle As Integer
        None
        Bottom
        Right
        Both
    End Enum

    Public Enum FeatureItemType
        Style
        Color
    End Enum

    Public Enum AccessControlEventType
        AccessAlarm
        AccessEntry
    End Enum

    ''' <summary>
    ''' Which list of the AI server's LPR app data (AIAppResponse) an AIAppDataChanged event carries.
    ''' </summary>
    Public Enum LPRDataType
        Brand
    End Enum

    ''' <summary>
    ''' Which criterion an LPR event search filters plates by.
    ''' </summary>
    Public Enum LPRSearchType
        None
        GroupName
        OwnerName
        LicensePlate
    End Enum

#End Region
End Class
