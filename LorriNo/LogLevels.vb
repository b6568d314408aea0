' Niveaux de journal passés à SBOTools.AddLog et SBOTools.EndTransaction : 1 erreur, 2 avertissement,
' 3 information (étapes principales), 4 à 6 détail.

Public Enum logSeverity
    ''' <summary>
    ''' With the default LogLevel of 3, AddLog writes Info but drops Low (5) and SQLOperation (6),
    ''' because it skips any level above LogLevel.
    ''' </summary>
    Info = 3
    Low = 5
    SQLOperation = 6
End Enum

Public Enum LogType
    Detail = 4
    Debug = 5
    SQLORDER = 6
End Enum

Public Enum Niv_Enum
    AnnulationTrace = 3
    AnnulationSousTrace = 4
    AnnulationDetail = 5
End Enum

Public Enum BoLogType
    Validation = 3
    Validation_info = 4
    Validation_sub = 5
    Validation_sq = 6
End Enum

Public Enum BoLogLevel
    ll_Info = 3
End Enum

Public Enum enLogType
    ''' <summary>
    ''' 1 is the level SetError passes to AddLog, so these messages sit with the recorded errors.
    ''' </summary>
    OtherCodeProbleme = 1
    Information = 3
    InfoTransaction = 4
    InfoTrace = 5
End Enum

Public Enum enIXVINORTracelog
    Deploiement = 3
End Enum

Public Enum enSBO_PriorityMsgType
    enPRTY_LOG_ERR = 1
    enPRTY_LOG_INF = 3
    enPRTY_LOG_DEF = 4
End Enum

Public Class Enumerations
    Public Enum Notifytype
        Warning = 2
        Message = 3
        ''' <summary>
        ''' Message and Info are both 3, so code comparing values cannot tell them apart.
        ''' </summary>
        Info = 3
        Trace = 4
        Debug = 5
    End Enum
End Class

Namespace BasicLib
    Public Class Constants
        Public Enum TRACE
            ''' <summary>
            ''' Values 1 to 5 follow the same scale that AddLog compares with LogLevel.
            ''' </summary>
            LOG_ERR = 1
            LOG_WARNING = 2
            LOG_INFO = 3
            LOG_CLAUSE = 4
            LOG_DETAILS = 5
        End Enum
    End Class
End Namespace

''' <summary>Ancien nom de SBOTools : ses catégories de journal</summary>
Public Class clsSBOTools
    Public Enum csCategories
        csModule = 3
        csFunction = 4
        csDetails = 5
    End Enum
End Class

''' <summary>Enveloppe SBO : ses niveaux de journal</summary>
Public Class clsSBOWrapping
    Public Enum LogLevelEnum
        ''' <summary>
        ''' A level of 0 is never above a LogLevel of 0 or more, so AddLog still writes it.
        ''' </summary>
        NoLog = 0
        TraceDebug = 5
    End Enum
End Class
