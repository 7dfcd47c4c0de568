''' <summary>
''' Log entry severities with explicit values from 1, so 0 matches none.
''' </summary>
Public Enum ELogType
    logtInfo = 1
    logtWarn = 2
    logtErr = 3
End Enum
