''' <summary>
''' Five Integer-backed message kinds, 0 to 4. Event is bracketed because it is a keyword.
''' </summary>
Public Enum enmMsgType As Integer
    Comment = 0
    [Event] = 1
    Report = 2
    Command = 3
    Unknown = 4
End Enum
