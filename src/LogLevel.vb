''' <summary>
''' Orders log severity by value, so lower settings permit more verbose output.
''' </summary>
Public Enum LogLevel
    Debug = 0
    Info = 1
    Warning = 4
    [Error] = 8
End Enum
