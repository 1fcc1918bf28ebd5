' Defines one Integer-backed enumeration of event codes. It has 77 members with explicit values
' that run from 0 to 76 with no gaps or repeats, so each name maps to exactly one number.
Option Strict On
Option Explicit On
''' <summary>
''' Under Option Strict On, an Integer must be converted to EventType explicitly. A value outside 0
''' to 76 still converts without error but matches no named member.
''' </summary>
Public Enum EventType As Integer
    PulseDetect = 0
    OffHook = 1
    OnHook = 2
    Cid = 3
    CidSave = 4
    StartSave = 5
    StopSave = 6
    Ringing = 7
    RingSave = 8
    Dialling = 9
    Pulse = 10
    SendmodeChanged = 11
    RingTimeout = 12
    ReadWriteMode = 13
    DxsNotFind = 14
    DetachCard = 15
    LEDStateChanged = 16
    AttachCard = 17
    AttachCardFailed = 18
    DownloadStart = 19
    DownloadTMS = 20
    DownloadFirmware = 21
    FpgaLoopbackChanged = 22
    WatchDogTimerStateChanged = 23
    Downloadfpga = 24
    DownloadStop = 25
    ChannelCountChanged = 26
    ConnectionChanged = 27
    CheckLEDs = 28
    CardNumChanged = 29
    CheckTVSServer = 30
    SubscriberDetect = 31
    IgnoreSave = 32
    E1Tone = 33
    ''' <summary>
    ''' Unknown is 34, not 0. So an EventType that is never assigned defaults to PulseDetect, not
    ''' Unknown.
    ''' </summary>
    Unknown = 34
    Hide = 35
    Destroy = 36
    DestroyAll = 37
    Refresh = 38
    RefreshAll = 39
    Modify = 40
    Show = 41
    AlarmSynchro = 42
    StartOnlinePlay = 43
    StopOnlinePlay = 44
    OpacityChanged = 45
    TransparencyChanged = 46
    NoTransparency = 47
    Resize = 48
    ResetTVSConnection = 49
    ResetSQLConnection = 50
    Subscriber = 51
    RetryForPhoneInfo = 52
    FindContact = 53
    PicChanged = 54
    GetMassage = 55
    UpdatePhoneBook = 56
    ForceStopSave = 57
    DisableAll = 58
    GetHookState = 59
    GetSaveState = 60
    StopSaveReceived = 61
    StartCheckSchedul = 62
    StopCheckSchedul = 63
    StartSaveSchedul = 64
    StopSaveSchedul = 65
    OnlineplayStarted = 66
    OnlineplayStoped = 67
    RefreshServerState = 68
    RefreshChannelState = 69
    RefreshCards = 70
    UserDTMF = 71
    RefreshUI = 72
    SaveModechanged = 73
    HookLevelChanged = 74
    DisConnectARecorder = 75
    ''' <summary>
    ''' ConnectRecorder has the highest value, 76. Members added after it leave every existing
    ''' number unchanged.
    ''' </summary>
    ConnectRecorder = 76

End Enum
