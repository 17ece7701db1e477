''' <summary>
''' Declares enumerations; in each Flags enum the composite members All and Both equal the bitwise
''' Or of its single-bit members.
''' </summary>
Public Enum KeepAdsenseDirectives
    Always
    ForGoogleBot
    Never
End Enum

<Flags>
Public Enum MemberTypes
    Constructor = 1
    Field = 2
    [Property] = 4
    Method = 8
    [Event] = 16
    All = 31
End Enum

<Flags>
Public Enum VisibilityTypes
    [Public] = 1
    [Private] = 2
    Both = [Public] Or [Private]
End Enum

<Flags>
Public Enum ObjectTypes
    Instance = 1
    [Static] = 2
    Both = Instance Or [Static]
End Enum

<Serializable>
Public Enum LogLevel
    ''' <summary>
    ''' Values run 1 through 6 in declared order, so levels can be compared numerically.
    ''' </summary>
    [DEBUG] = 1
    INFO
    WARN
    [ERROR]
    FATAL
    NONE
End Enum
