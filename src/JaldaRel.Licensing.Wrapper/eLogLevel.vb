''' <summary>
''' Logging detail levels numbered from loglNone = 0 up to loglFull = 3.
''' </summary>
Public Enum eLogLevel
    loglNone
    loglMin
    loglAverage
    loglFull
End Enum
