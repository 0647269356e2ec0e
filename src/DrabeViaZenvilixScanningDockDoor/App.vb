' Defines the application's settings and loads them once, the first time the shared App class is
' used. AppConfig starts each instance from its constructor values and the Default constants, and
' when Initialize is called it gets its provider from OnCreateDefaultProvider. That provider ties
' the settings to ApplicationConfig.json in GlobalFunctions.LocalAppDataPath. App's shared
' constructor builds and initializes the single shared instance. If that fails, it renames the
' existing file with a timestamp, builds and initializes a fresh instance, and logs the original
' exception as critical.
Imports Westwind.Utilities.Configuration
Imports RenleTro.MicroIO
Imports RenleTro.RFID.Impinj
Imports RenleTro.Logger
Imports RenleTro.CabineTrack.Zenvilix
Imports RenleTro.RFID.EPCglobal.GS1.Types
Imports RenleTro.RFID


''' <summary>
''' Holds the station, reader, network and counter settings that are persisted through the Westwind
''' configuration base class; each public property is one stored setting.
''' </summary>
Public Class AppConfig
    Inherits AppConfiguration

    Friend Const AppName = "CabineTrack.Zenvilix.ScanningDockDoors"

    Private Const DefaultVerbose = False
    Private Const DefaultSubnetMaskCIDR As Byte = 24
    Private Const DefaultPortalObservationsPurgeDays = 180
    Private Const DefaultObservationLogPurgeDays = 180
    Private Const DefaultEndPointName = "netTcp_CoreMain"
    Private Const DefaultStationIPAddress As String = "172.16.0.2"

    Private Const DefaultPlantCode As String = "Sumner"
    Private Const DefaultPlantValue As Integer = 1
    Private Const DefaultLineCode As String = "Recode"
    Private Const DefaultLineValue As Integer = 5
    Private Const DefaultSKUCode As String = ""
    Private Const DefaultGTINValue As Long = 0
    Private Const DefaultImpinjReaderAddress As String = "172.16.0.2"
    Private Const DefaultExpectedProduct As String = ""
    Private Const DefaultMessageTimeOut As Integer = 10
    Private Const DefaultSearchMode As String = "Single_Target"
    Private Const DefaultReaderMode As String = "AutoSet"
    Private Const DefaultSession As String = "Session0"
    Private Const DefaultMaxTagsOnScreen As Integer = 10
    ''' <summary>
    ''' A VB date literal with only a time has no date part set, so this default is noon on the
    ''' minimum date.
    ''' </summary>
    Private Const DefaultPreviousTimeInterval As Date = #12:00:00 PM#
    Private Const DefaultTagRemoveFromList As Integer = 300
    Private Const DefaultScanTime_Sec As Integer = 30
    Private Const DefaultTimeResetCount As String = "12:00"
    Private Const DefaultResetTmr As Integer = 0
    Private Const DefaultMsgWarningInterval As Integer = 5
    Private Const DefaultRescanResetTmr As Integer = 300
    Private Const DefaultOverrideProduct As Integer = 300
    Private Const DefaultROSpecTrigger As Integer = 10
    Private Const DefaultOverrideOn As Boolean = False
    Private Const DefaultWriteTimeOut As Integer = 60
    Private Const DefaultPortalIP As String = "172.16.0.10"
    Private Const DefaultIPaddrs As String = "172.16.0.10"
    Private Const DefaultStationGateway As String = "0.0.0.0"
    Private Const DefaultPrinterIP As String = "192.68.10.100"
    Private Const DefaultServerPort As Integer = 14221
    Private Const DefaultScanTimeOut As Integer = 60000
    Private Const DefaultG400ComPort As String = "COM1"
    Private Const DefaultGeneralReaderMode As Boolean = False
    Private Const DefaultG400Address As String = "172.16.0.3"
    Private Const DefaultG400Port As Integer = 14220
    Private Const DefaultUseAudioEnabled As Boolean = True

    Public Property VerboseLoggingEnabled() As Boolean
    Public Property PortalObservationsPurgeDays() As Integer
    Public Property ObservationLogPurgeDays() As Integer

    Public Property CoreEndPointName As String
    Public Property StationName As String


    Public Property G400IPAddress As String
    Public Property G400IPPort As Integer
    Public Property PrinterIPAddress As String
    Public Property MessageTimeOut_Seconds As Integer
    Public Property GTINCompanyPrefix As ULong
    Public Property GRINPartition As Byte
    Public Property GTINFilter As Byte
    Public Property GTINReferecnce As ULong


    Public Property PlantCode As String
    Public Property PlantValue As Integer
    Public Property LineCode As String
    Public Property LineValue As Integer
    Public Property ProductFamily As String
    Public Property ProductFamilyValue As String
    Public Property SKUCode As String
    Public Property ProductDesc As String
    Public Property GTINValue As Long
    Public Property TampDelay As Decimal
    Public Property TagOnBundle As Integer
    Public Property PalletsProducedCnt As Integer
    Public Property TagsOnBundleCnt As Integer
    Public Property CurrentDate As DateTime
    Public Property Impinj_Reader_Address As String
    Public Property RFID_ReaderMode As String
    Public Property RFID_SearchMode As String
    Public Property RFID_Session As String
    Public Property Time_Reset_Count As String
    Public Property Tags_Read_Count As Integer
    Public Property RescanResetTmr As Integer
    Public Property Previous_Time_Interval As DateTime
    Public Property Msg_Warning_Interval As Integer
    Public Property Max_Tags_On_Screen As Integer
    Public Property RFID_ROSpecTriggerDuration As Integer
    Public Property AntPortal As String
    Public Property AntTxPower_dBm As String
    Public Property AntRxSens_dBm As String
    Public Property AntEnabled As String
    Public Property AntUserId As String
    Public Property TagRemoveFromList As Integer
    Public Property DuplicateTagRead As Integer
    Public Property RFID_ScanTime_Sec As Integer
    Public Property WriteTimeOut_sec As Integer
    Public Property OverrideProduct As Boolean
    Public Property AssemblyVersionPublic As String
    Public Property HostServerIPAdrs As String

    Public Property HostServerPort As Integer
    Public Property TransferScanTimeout_sec As Integer

    Public Property StationCIDR As Byte

    Public Property StationGateway As String

    Public Property UserG400 As Boolean

    Public Property DNS_1 As String

    Public Property DNS_2 As String

    Public Property UseAudio As Boolean

    ''' <summary>
    ''' Gives every property in this list its default; the constructor calls it, so each new
    ''' instance starts from these values before Initialize reads anything.
    ''' </summary>
    Public Overloads Sub SetDefaults()

        If True Then

            PortalObservationsPurgeDays = DefaultPortalObservationsPurgeDays
            ObservationLogPurgeDays = DefaultObservationLogPurgeDays

            VerboseLoggingEnabled = DefaultVerbose


            PlantCode = DefaultPlantCode
            PlantValue = DefaultPlantValue
            LineCode = DefaultLineCode
            LineValue = DefaultLineValue
            SKUCode = DefaultSKUCode
            GTINValue = DefaultGTINValue


            CoreEndPointName = DefaultEndPointName
            ' StationName has no Default constant and starts empty.
            StationName = ""

            PrinterIPAddress = DefaultPrinterIP

            MessageTimeOut_Seconds = DefaultMessageTimeOut

            ' CurrentDate is given a fixed calendar date here rather than the current date.
            CurrentDate = New DateTime(2021, 12, 14)
            Impinj_Reader_Address = DefaultImpinjReaderAddress

            RFID_ReaderMode = DefaultReaderMode
            RFID_SearchMode = DefaultSearchMode
            RFID_Session = DefaultSession
            RFID_ROSpecTriggerDuration = DefaultROSpecTrigger

            Time_Reset_Count = DefaultTimeResetCount
            ' The read counter starts at zero on every new instance.
            Tags_Read_Count = 0
            Previous_Time_Interval = DefaultPreviousTimeInterval
            Msg_Warning_Interval = DefaultMsgWarningInterval

            Max_Tags_On_Screen = DefaultMaxTagsOnScreen

            TagRemoveFromList = DefaultTagRemoveFromList
            ' DuplicateTagRead has no named constant; its default is the literal 300.
            DuplicateTagRead = 300
            OverrideProduct = DefaultOverrideOn
            RFID_ScanTime_Sec = DefaultScanTime_Sec
            RescanResetTmr = DefaultRescanResetTmr
            WriteTimeOut_sec = DefaultWriteTimeOut

            StationCIDR = DefaultSubnetMaskCIDR
            StationGateway = DefaultStationGateway
            UserG400 = False
            G400IPAddress = DefaultG400Address
            G400IPPort = DefaultG400Port
            DNS_1 = DefaultStationGateway
            DNS_2 = DefaultStationGateway
            HostServerIPAdrs = DefaultIPaddrs
            HostServerPort = DefaultServerPort
            TransferScanTimeout_sec = DefaultScanTimeOut

            RFID_ReaderMode = DefaultReaderMode
            RFID_SearchMode = DefaultSearchMode
            RFID_Session = DefaultSession

            UseAudio = DefaultUseAudioEnabled

        End If

    End Sub


    ''' <summary>
    ''' The GTIN values are set only here, so calling SetDefaults again later leaves them as they
    ''' are.
    ''' </summary>
    Public Sub New()
        GTINCompanyPrefix = 87928000UL
        GRINPartition = 3
        GTINFilter = 1
        GTINReferecnce = 0UL


        ' SetDefaults runs last, so every value it assigns replaces anything set earlier in this
        ' constructor.
        SetDefaults()
    End Sub

    ''' <summary>
    ''' Initialize calls this override when no provider is supplied; the directory is created first
    ''' so the JSON file has a place to be read from or written to.
    ''' </summary>
    Protected Overrides Function OnCreateDefaultProvider(sectionName As String, configData As Object) As Westwind.Utilities.Configuration.IConfigurationProvider

        'Handle the case when no configuraiton file exists
        'in that case we want to create one from defaults
        If Not IO.Directory.Exists(GlobalFunctions.LocalAppDataPath) Then
            IO.Directory.CreateDirectory(GlobalFunctions.LocalAppDataPath)
        End If


        ' The returned provider is bound to the given section and to a fixed file under
        ' LocalAppDataPath.
        Dim provider = New ConfigurationFileConfigurationProvider(Of AppConfig) With {
            .ConfigurationSection = sectionName,
            .ConfigurationFile = IO.Path.Combine(GlobalFunctions.LocalAppDataPath, "ApplicationConfig.json"),
            .EncryptionKey = "YOUR_ENCRYPTION_KEY",
            .PropertiesToEncrypt = ""
        }


        Return provider
    End Function

End Class

''' <summary>
''' Gives the whole program one shared AppConfig through App.Configuration.
''' </summary>
Public Class App

    ''' <summary>
    ''' A public shared field: any code can read it, or replace the instance, without a lock.
    ''' </summary>
    Public Shared Configuration As AppConfig

    ''' <summary>
    ''' The shared constructor runs once, before the first use of App, so a failure here surfaces at
    ''' that first access.
    ''' </summary>
    Shared Sub New()
        Configuration = New AppConfig()
        Try

            ' Reads the stored settings through the provider from OnCreateDefaultProvider; any
            ' exception sends control to the recovery path below.
            Configuration.Initialize()

        Catch ex As Exception

            'Okay recover from serious configuration errors here
            'by creating a new default configuration file

            'Delete the existing config file and try again

            Dim CurrentConfigFile =
                        TryCast(Configuration.Provider,
                        Westwind.Utilities.Configuration.ConfigurationFileConfigurationProvider(Of AppConfig)).ConfigurationFile


            ' The backup goes in the same folder under a name such as ApplicationConfig.json.old.
            ' followed by a 14-digit yyyyMMddHHmmss stamp, so backups taken in different seconds
            ' never share a name.
            Dim BackupFilePath = IO.Path.Combine(IO.Path.GetDirectoryName(CurrentConfigFile), String.Format("{0}.old.{1}", "ApplicationConfig.json", Now.ToString("yyyyMMddHHmmss")))


            ' The bad file is moved rather than deleted, so its contents stay on disk, and the
            ' second Initialize no longer finds it at the configured path.
            IO.File.Move(CurrentConfigFile, BackupFilePath)

            ' A new instance starts again from the constructor and SetDefaults, instead of reusing
            ' the instance whose Initialize threw.
            Configuration = New AppConfig()
            ' This second Initialize has no handler; if it throws, the exception leaves the shared
            ' constructor and the runtime wraps it in a TypeInitializationException, so App can't
            ' be used for the rest of the process.
            Configuration.Initialize()


            ' Logging comes after recovery and passes the first exception, ex, so the log records
            ' why the original file was rejected.
            AppLogger.LogMsgUncond(LogLevel.Critical, "Application configuration file was invalid. File deleted and default configuration data created. Exception: {0}", ex)

        End Try
    End Sub

End Class
