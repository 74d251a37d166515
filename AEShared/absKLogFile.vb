''' <summary>
''' Contract for log stores: write one KLogFileEntry or a list of them, and read all entries back,
''' with each call taking the application settings.
''' </summary>
Public MustInherit Class absKLogFile

    Public MustOverride Function WriteLogFile(ByVal pComms As absApplicationSettings, ByVal pLogfileEntry As KLogFileEntry) As Boolean

    Public MustOverride Function WriteLogFile(ByVal pComms As absApplicationSettings, ByVal pLogfileList As List(Of KLogFileEntry)) As Long

    Public MustOverride Function ReadLogFile(ByVal pComms As absApplicationSettings) As List(Of KLogFileEntry)


End Class
