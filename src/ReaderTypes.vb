''' <summary>
''' Declares the named numeric codes and two delegate signatures used by the reader code: operating
''' and scan modes, antenna, memory-bank and register selectors, result and error codes, bit masks
''' and configuration identifiers. Each enum fixes its underlying type (Byte, UShort, UInteger or
''' Integer), which bounds the values it can hold and sets its storage size. Every member has an
''' explicit value, so reordering members never changes their numbers. Most types are Friend; the
''' Public ones (InventoryMode, ReadMode, ReadTarget, ResetMode, EventMask) all use Integer, and
''' only Public types may appear in Public member signatures.
''' </summary>
Friend Enum EnableState As Byte
    Disabled = 0
    Enabled = 1
End Enum

Friend Enum OperatingMode As Byte
    Idle = 0
    Reading = 1
    Writing = 2
    Locking = 3
End Enum

Friend Enum ScanMode As Byte
    SingleScan = 0
    ContinuousScan = 1
    TimedScan = 2
End Enum

''' <summary>
''' Zero-based: antenna n is stored as n - 1, so Antenna5 is 4 and the eight members fill 0 through
''' 7.
''' </summary>
Friend Enum AntennaNumber As Byte
    Antenna1 = 0
    Antenna2 = 1
    Antenna3 = 2
    Antenna4 = 3
    Antenna5 = 4
    Antenna6 = 5
    Antenna7 = 6
    Antenna8 = 7
End Enum

Public Enum InventoryMode As Integer
    InventoryNone = 0
    InventoryStandard = 1
    InventoryFast = 2
    InventoryDeep = 3
End Enum

Friend Enum AccessResult As Byte
    AccessOk = 0
    AccessDenied = 1
    AccessTimeout = 2
    AccessError = 3
End Enum

''' <summary>
''' Values are offset by one from the session numbers because SessionNone takes 0; for example,
''' Session2 is 3 and Session3 is 4.
''' </summary>
Friend Enum SessionState As Byte
    SessionNone = 0
    Session0 = 1
    Session1 = 2
    Session2 = 3
    Session3 = 4
    SessionShared = 5
    SessionReserved = 6
End Enum

''' <summary>
''' The fired flag is an Integer rather than a Boolean, so callers test it against zero.
''' </summary>
Friend Delegate Sub TimerWaitCallback(ByVal lpParameter As IntPtr, ByVal TimerOrWaitFired As Integer)

Friend Enum MemoryBank As Byte
    BankNone = 0
    BankReserved = 1
    BankEpc = 2
    BankTid = 3
    BankUser = 4
    BankAccess = 5
End Enum

Friend Enum ResultFlag As Byte
    DefaultResult = 0
End Enum

Friend Enum LockAction As Byte
    LockNone = 0
    LockLocked = 1
    LockPermalock = 2
End Enum

Public Enum ReadMode As Integer
    ReadNone = 0
    ReadSingle = 1
    ReadMultiple = 2
End Enum

''' <summary>
''' Has no member for 0 or 1, so an uninitialized RegisterAddress field, which is 0, matches no
''' named member.
''' </summary>
Friend Enum RegisterAddress As Byte
    Register2 = 2
    Register3 = 3
    Register4 = 4
    Register5 = 5
    Register6 = 6
    Register7 = 7
    Register8 = 8
    Register9 = 9
    Register10 = 10
    Register11 = 11
End Enum

''' <summary>
''' Codes are grouped by hundreds: 0 is success, then the M_, P_, A_ and R_ families start at 100,
''' 200, 300 and 400. Integer division by 100 gives the family; for example, 205 \ 100 = 2 selects
''' the P_ group.
''' </summary>
Friend Enum ResultCode As UShort
    M_Success = 0
    M_ParameterError = 100
    M_FieldError = 101
    M_UnexpectedParameter = 102
    M_MissingParameter = 103
    M_DuplicateParameter = 104
    M_OverflowParameter = 105
    M_OverflowField = 106
    M_UnknownParameter = 107
    M_UnknownField = 108
    M_UnsupportedMessage = 109
    M_UnsupportedVersion = 110
    M_UnsupportedParameter = 111
    P_ParameterError = 200
    P_FieldError = 201
    P_UnexpectedParameter = 202
    P_MissingParameter = 203
    P_DuplicateParameter = 204
    P_OverflowParameter = 205
    P_OverflowField = 206
    P_UnknownParameter = 207
    P_UnknownField = 208
    P_UnsupportedParameter = 209
    A_Invalid = 300
    A_OutOfRange = 301
    R_DeviceError = 400
End Enum

Friend Enum ConnectionState As Byte
    Disconnected = 0
    Connecting = 1
    Connected = 2
End Enum

Friend Enum DeviceFlag As Integer
    DeviceNone = 0
End Enum

Friend Enum TagOperation As Byte
    OpNone = 0
    OpRead = 1
    OpWrite = 2
    OpLock = 3
    OpKill = 4
End Enum

Friend Enum InventoryFlag As Byte
    FlagNone = 0
    FlagA = 1
    FlagB = 2
    FlagAll = 3
End Enum

Friend Enum BuzzerMode As Byte
    BuzzerOff = 0
    BuzzerOn = 1
    BuzzerPulse = 2
End Enum

Friend Enum LedState As Byte
    LedOff = 0
    LedGreen = 1
    LedRed = 2
    LedAmber = 3
    LedBlink = 4
End Enum

''' <summary>
''' Starts at 1 with no zero member, so a default PowerLevel of 0 is outside the named range 1
''' through 7.
''' </summary>
Friend Enum PowerLevel As Byte
    Power1 = 1
    Power2 = 2
    Power3 = 3
    Power4 = 4
    Power5 = 5
    Power6 = 6
    Power7 = 7
End Enum

Friend Enum FilterMode As Byte
    FilterNone = 0
    FilterEpc = 1
    FilterTid = 2
    FilterUser = 3
    FilterRssi = 4
    FilterPhase = 5
    FilterCustom = 6
End Enum

Friend Enum ProfileId As UShort
    Profile0 = 0
    Profile1 = 1
    Profile2 = 2
    Profile3 = 3
    Profile4 = 4
    Profile5 = 5
    Profile6 = 6
    Profile7 = 7
    Profile8 = 8
End Enum

Friend Enum ScanSpeed As Integer
    SpeedSlow = 0
    SpeedMedium = 1
    SpeedFast = 2
End Enum

''' <summary>
''' Members are listed out of numeric order, but each value is explicit and matches the number in
''' its name, so declaration order does not matter.
''' </summary>
Friend Enum ConfigParameter As UShort
    Parameter46 = 46
    Parameter56 = 56
    Parameter1 = 1
    Parameter11 = 11
    Parameter20 = 20
    Parameter30 = 30
    Parameter21 = 21
    Parameter31 = 31
    Parameter22 = 22
    Parameter32 = 32
    Parameter23 = 23
    Parameter33 = 33
    Parameter24 = 24
    Parameter34 = 34
    Parameter25 = 25
    Parameter35 = 35
    Parameter26 = 26
    Parameter36 = 36
    Parameter40 = 40
    Parameter50 = 50
    Parameter41 = 41
    Parameter51 = 51
    Parameter42 = 42
    Parameter52 = 52
    Parameter43 = 43
    Parameter53 = 53
    Parameter44 = 44
    Parameter54 = 54
    Parameter45 = 45
    Parameter55 = 55
    Parameter2 = 2
    Parameter12 = 12
    Parameter3 = 3
    Parameter13 = 13
    Parameter14 = 14
    Parameter4 = 4
    Parameter60 = 60
    Parameter61 = 61
    Parameter63 = 63
    Parameter62 = 62
    Parameter72 = 72
    Parameter64 = 64
    Parameter1023 = 1023
    Parameter100 = 100
End Enum

Friend Enum OnOffState As Byte
    Off = 0
    ''' <summary>
    ''' On is a Visual Basic keyword, so it needs brackets to be used as a member name.
    ''' </summary>
    [On] = 1
End Enum

Public Enum ReadTarget As Integer
    TargetA = 0
    TargetB = 1
End Enum

''' <summary>
''' Success is 0, so a field that has never been assigned reads as Success.
''' </summary>
Friend Enum WriteResultCode As Byte
    Success = 0
    Tag_Memory_Overrun_Error = 1
    Tag_Memory_Locked_Error = 2
    Insufficient_Power = 3
    Nonspecific_Tag_Error = 4
    No_Response_From_Tag = 5
    Nonspecific_Reader_Error = 6
End Enum

Friend Enum PollingState As Byte
    PollStopped = 0
    PollRunning = 1
End Enum

Friend Enum SelectMode As Byte
    SelectAll = 0
    SelectNotSl = 1
    SelectSl = 2
    SelectReserved = 3
End Enum

''' <summary>
''' Flags lets combined values print as comma-separated member names and be tested with And or
''' HasFlag.
''' </summary>
<Flags()> _
Friend Enum StatusFlags As UInteger
    StatusNone = 0
    StatusBit0 = 1
    StatusBit1 = 2
    StatusBit2 = 4
    ''' <summary>
    ''' A combined mask: 2 Or 4 = 6, so it is set only when StatusBit1 and StatusBit2 are both
    ''' present.
    ''' </summary>
    StatusBits1And2 = 6
    StatusBit3 = 8
    StatusBit4 = 16
    StatusBit5 = 32
    StatusBit6 = 64
    StatusBit7 = 128
    StatusBit8 = 256
    StatusBit9 = 512
    StatusBit10 = 1024
    StatusBit11 = 2048
    StatusBit12 = 4096
    StatusBit13 = 8192
    StatusBit14 = 16384
    StatusBit15 = 32768
    StatusBit16 = 65536
    StatusBit17 = 131072
    StatusBit18 = 262144
    StatusBit19 = 524288
    StatusBit20 = 1048576
    StatusBit21 = 2097152
    StatusBit22 = 4194304
    StatusBit23 = 8388608
    StatusBit24 = 16777216
    StatusBit25 = 33554432
    StatusBit26 = 67108864
    StatusBit27 = 134217728
    StatusBit28 = 268435456
    StatusBit29 = 536870912
    StatusBit30 = 1073741824
    ''' <summary>
    ''' Needs the UI suffix because 2147483648 is beyond the Integer maximum of 2147483647 and only
    ''' fits in the UInteger base type.
    ''' </summary>
    StatusBit31 = 2147483648UI
    ''' <summary>
    ''' Group values are unions of single bits: 36352 = 32768 + 2048 + 1024 + 512, which is bits 15,
    ''' 11, 10 and 9.
    ''' </summary>
    StatusGroup36352 = 36352
    ''' <summary>
    ''' Equals StatusGroup36352 Or StatusBit18 (36352 + 262144 = 298496).
    ''' </summary>
    StatusGroup298496 = 298496
    StatusGroup302182720 = 302182720
    StatusGroup641728512 = 641728512
    StatusGroup33685760 = 33685760
End Enum

Friend Enum BeepPattern As Byte
    BeepNone = 0
    BeepShort = 1
    BeepLong = 2
    BeepDouble = 3
    BeepTriple = 4
End Enum

Friend Enum ActiveFlag As Byte
    Inactive = 0
    Active = 1
End Enum

Public Enum ResetMode As Integer
    ResetNone = 0
    ResetSoft = 1
    ResetHard = 2
    NoEncryption = 3
End Enum

Friend Enum ChecksumMode As Byte
    ChecksumOff = 0
    ChecksumOn = 1
End Enum

Friend Enum ReaderRegion As UShort
    RegionNone = 0
    RegionNorthAmerica = 1
    RegionEurope = 2
    RegionChina = 3
    RegionJapan = 4
End Enum

Friend Enum TriggerSource As Byte
    TriggerNone = 0
    TriggerButton = 1
    TriggerSensor = 2
    TriggerTimer = 3
    TriggerHost = 4
    TriggerExternal = 5
End Enum

Friend Enum EnabledFlag As Byte
    NotEnabled = 0
    IsEnabled = 1
End Enum

Friend Enum FrameType As Byte
    FrameCommand = 0
    FrameResponse = 1
    FrameNotification = 2
    FrameError = 3
End Enum

Friend Enum IdentifyMode As Byte
    IdentifyNone = 0
    IdentifyEpc = 1
    IdentifyTid = 2
End Enum

''' <summary>
''' Unlike StatusFlags this has no Flags attribute, so combined values still work with Or and And
''' but ToString shows a number. It stops at bit 30 because bit 31 is the sign bit of a signed
''' Integer.
''' </summary>
Public Enum EventMask As Integer
    EventNone = 0
    EventBit0 = 1
    EventBit1 = 2
    EventBit2 = 4
    EventBit3 = 8
    EventBit4 = 16
    EventBit5 = 32
    EventBit6 = 64
    EventBit7 = 128
    EventBit8 = 256
    EventBit9 = 512
    EventBit10 = 1024
    EventBit11 = 2048
    EventBit12 = 4096
    EventBit13 = 8192
    EventBit14 = 16384
    EventBit15 = 32768
    EventBit16 = 65536
    EventBit17 = 131072
    EventBit18 = 262144
    EventBit19 = 524288
    EventBit20 = 1048576
    EventBit21 = 2097152
    EventBit22 = 4194304
    EventBit23 = 8388608
    EventBit24 = 16777216
    EventBit25 = 33554432
    EventBit26 = 67108864
    EventBit27 = 134217728
    EventBit28 = 268435456
    EventBit29 = 536870912
    EventBit30 = 1073741824
End Enum

Friend Enum LogLevel As Byte
    LogOff = 0
    LogOn = 1
End Enum

''' <summary>
''' Follows the (sender, e) pattern, so it can serve as the type of an Event declaration.
''' </summary>
Public Delegate Sub ReaderEventHandler(ByVal sender As Object, ByVal e As ValidationEventArgs)

Friend Enum ReaderSetting As Byte
    SettingNone = 0
    SettingOption1 = 1
    SettingOption2 = 2
    SettingOption3 = 3
    SettingOption4 = 4
    SettingOption5 = 5
    SettingOption6 = 6
    SettingOption7 = 7
    SettingOption8 = 8
    SettingOption9 = 9
    SettingOption10 = 10
    SettingOption11 = 11
End Enum

Friend Enum ScanResultFlag As Byte
    ScanResultNone = 0
    ScanResultValid = 1
End Enum

''' <summary>
''' The values are powers of two but no 0 member is declared, so a default ChannelFlag is unnamed.
''' </summary>
Friend Enum ChannelFlag As Integer
    Channel2 = 2
    Channel4 = 4
    Channel8 = 8
End Enum

Friend Enum SoundState As Byte
    SoundOff = 0
    SoundOn = 1
End Enum

Friend Enum AuthMode As Byte
    AuthNone = 0
    AuthPassword = 1
    AuthKey = 2
End Enum

Friend Enum RelayState As Byte
    RelayOpen = 0
    RelayClosed = 1
End Enum

Friend Enum OutputMode As Byte
    OutputOff = 0
    OutputOn = 1
    OutputPulse = 2
End Enum

Friend Enum LightMode As Byte
    LightOff = 0
    LightOn = 1
End Enum

Friend Enum AccessMode As Byte
    AccessNone = 0
    AccessRead = 1
    AccessWrite = 2
End Enum
