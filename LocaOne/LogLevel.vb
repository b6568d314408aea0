''' <summary>
''' Niveaux de trace passés à AddLog et EndTransaction par les fichiers qui écrivent LogLevel.X.
''' Plus le nombre est petit, plus le message est important : AddLog n'écrit la ligne que si
''' son niveau est inférieur ou égal au niveau réglé (3 par défaut).
''' </summary>
Public Enum LogLevel
    Erreur = 1
    Minimum = 1
    Important = 2
    Warning = 2
    Notify = 2
    Info = 3
    Normal = 3
    Trace = 4
    Detail = 4
    Debug = 5
    Debugg = 5
    Detailed = 5
    Verbose = 5
    Debug2 = 6
    Data = 6
    FULL = 6
    All = 6
End Enum
