''' <summary>
''' Four status values; Unknown is first, so it is the default.
''' </summary>
Public Enum eLoadIniStatus
    Unknown
    Ok
    Backup_Restored
    AllFailed
End Enum
