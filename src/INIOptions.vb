''' <summary>
''' Options of this workplace: the acoustic player's headphone numbers (1-based).
''' </summary>
Module INIOptions

    Public glPlayerHPLeft As Integer = 1
    Public glPlayerHPRight As Integer = 2

End Module
