''' <summary>
''' The LLRP and EPC Gen2 field values that the message and parameter classes read and write,
''' with the numbers the standards give them.
''' </summary>
Friend Enum AiSpecStopTriggerType As Byte
    Null = 0
    Duration = 1
    GPI_With_Timeout = 2
    Tag_Observation = 3
End Enum

''' <summary>
''' Gen2 memory banks as LLRP numbers them. ReaderTypes.MemoryBank is offset by one.
''' </summary>
Friend Enum C1G2MemoryBank As Byte
    Reserved = 0
    EPC = 1
    TID = 2
    User = 3
End Enum

Friend Enum ReadResultCode As Byte
    Success = 0
    Nonspecific_Tag_Error = 1
    No_Response_From_Tag = 2
    Nonspecific_Reader_Error = 3
End Enum

Friend Enum KillResultCode As Byte
    Success = 0
    Zero_Kill_Password_Error = 1
    Insufficient_Power = 2
    Nonspecific_Tag_Error = 3
    No_Response_From_Tag = 4
    Nonspecific_Reader_Error = 5
End Enum

Friend Enum LockResultCode As Byte
    Success = 0
    Insufficient_Power = 1
    Nonspecific_Tag_Error = 2
    No_Response_From_Tag = 3
    Nonspecific_Reader_Error = 4
End Enum

Friend Enum LockDataField As Byte
    Kill_Password = 0
    Access_Password = 1
    EPC_Memory = 2
    TID_Memory = 3
    User_Memory = 4
End Enum

Friend Enum IdentificationType As Byte
    MacAddress = 0
    Epc = 1
End Enum

Friend Enum RoSpecState As Byte
    Disabled = 0
    Inactive = 1
    Active = 2
End Enum

Friend Enum RoSpecStartTriggerType As Byte
    Null = 0
    Immediate = 1
    Periodic = 2
    GPI = 3
End Enum

Friend Enum RoReportTriggerType As Byte
    None = 0
    Upon_N_Tags_Or_End_Of_AISpec = 1
    Upon_N_Tags_Or_End_Of_ROSpec = 2
End Enum

Friend Enum TagObservationTriggerType As Byte
    Upon_Seeing_N_Tags_Or_Timeout = 0
    Upon_Seeing_No_More_New_Tags_For_Tms_Or_Timeout = 1
    N_Attempts_To_See_All_Tags_In_FOV_Or_Timeout = 2
End Enum

Friend Enum GpiState As Byte
    Low = 0
    High = 1
    Unknown = 2
End Enum

Friend Enum RegulatoryStandard As UShort
    Unspecified = 0
    US_FCC_Part_15 = 1
    ETSI_302_208 = 2
    ETSI_300_220 = 3
    Australia_LIPD_1W = 4
    Australia_LIPD_4W = 5
    Japan_ARIB_STD_T89 = 6
    Hong_Kong_OFTA_1049 = 7
    Taiwan_DGT_LP0002 = 8
    Korea_MIC_Article_5_2 = 9
End Enum

''' <summary>
''' Log levels from the most verbose up. A target writes a message whose level is at or above
''' its own. ErrorOccured and CriticalErrorOccured are the serial port's names for Error and Fatal.
''' </summary>
Friend Enum LogLevel2 As Integer
    All = 0
    Debug = 1
    Info = 2
    Warn = 3
    [Error] = 4
    Fatal = 5
    ErrorOccured = [Error]
    CriticalErrorOccured = Fatal
End Enum
