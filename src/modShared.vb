''' <summary>
''' Holds the data folder and settings file path shared across the program.
''' </summary>
Public Module modShared
    Public DataPath As String = ""
    Public SettingsFile As String = ""
End Module
