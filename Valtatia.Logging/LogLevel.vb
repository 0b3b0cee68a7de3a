''' <summary>
''' Entries are written at the lvFrff* levels. DEBUG and Exception are thresholds only: DEBUG
''' passes everything, Exception passes errors and critical entries.
''' </summary>
Public Enum LogLevel
    DEBUG = 0
    lvFrffDebug = 1
    lvFrffInfo = 2
    lvFrffWarning = 3
    Exception = 4
    lvFrffError = 5
    lvFrffCritical = 6
End Enum
