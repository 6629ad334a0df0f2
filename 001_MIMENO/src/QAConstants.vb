' Holds shared constants: a marker double, small enums, the registry path read by GetProfile, and
' the text keys that tag tree nodes. Tree keys come in three tiers: roots prefixed R_, four-letter
' group keys and four-letter item keys.
Imports System.Data.SqlClient

Public Module QAConstants

    ''' <summary>
    ''' A tiny positive double, not zero, so a test against zero never matches it; compare against
    ''' this constant instead.
    ''' </summary>
    Public Const NULLDOUBLE As Double = 2.225074E-308

    Public Enum FitType
        ftNone = 0
        ftLinear = 1
        ftPoly = 2
    End Enum

    ''' <summary>
    ''' ERR_NONE is the only code, so any nonzero value falls outside this enum.
    ''' </summary>
    Public Enum QA_ERROR_CODES
        ERR_NONE = 0
    End Enum

    ''' <summary>
    ''' No explicit values, so EVT_UNKNOWN is 0 and EVT_LOG is 1.
    ''' </summary>
    Public Enum EventType
        EVT_UNKNOWN
        EVT_LOG
    End Enum

    ''' <summary>
    ''' Values are explicit, so they stay stable when stored or compared as integers.
    ''' </summary>
    Public Enum vistaDataSource
        vMSAccess = 0
        vMSSQL = 1
        vMSSQLEXPRESS = 2
    End Enum

    ''' <summary>
    ''' Subkey opened under the current user hive by GetProfile; changing it redirects every profile
    ''' read.
    ''' </summary>
    Public Const SPC_REGISTRY_LOCATION = "SOFTWARE\LanteLin, Inc.\QA-ShopFloor"

    Public Const TREEROOT As String = "R_ROOT"
    Public Const TREEROOT_USER As String = "R_USERS"
    Public Const TREEROOT_WORK As String = "R_WORKS"
    Public Const TREEROOT_PART As String = "R_PARTS"
    Public Const TREEROOT_ALRT As String = "R_ALRT"
    Public Const TREEROOT_ANYS As String = "R_ANYS"
    Public Const TREEROOT_REPO As String = "R_REPO"
    Public Const TREEROOT_DATA As String = "R_DATA"
    Public Const TREEROOT_PRIV As String = "R_PRIV"
    Public Const TREEROOT_GAGE As String = "R_GAGE"
    Public Const TREEROOT_ODBC As String = "R_ODBC"
    Public Const TREEROOT_TRAC As String = "R_TRAC"
    Public Const TREEROOT_DOCS As String = "R_DOCS"

    Public Const TREEGROUP_ANYS As String = "ANYG"
    Public Const TREEGROUP_GAGE As String = "GGEG"
    Public Const TREEGROUP_ODBC As String = "ODBG"
    Public Const TREEGROUP_PART As String = "PRTG"
    Public Const TREEGROUP_PRIV As String = "PRVG"
    Public Const TREEGROUP_REPO As String = "RPTG"
    Public Const TREEGROUP_TRAC As String = "TRCG"
    Public Const TREEGROUP_USER As String = "USRG"
    Public Const TREEGROUP_WORK As String = "WRKG"
    Public Const TREEGROUP_DOCS As String = "DOCG"
    ''' <summary>
    ''' Same text as TREE_QPUL, so a check on the string alone cannot tell this group key from the
    ''' item key.
    ''' </summary>
    Public Const TREEGROUP_QPUL As String = "QPUL"

    Public Const TREE_USER As String = "USER"
    Public Const TREE_WORK As String = "WORK"
    Public Const TREE_WRKC As String = "WRKC"
    Public Const TREE_WRKF As String = "WRKF"
    Public Const TREE_WRKD As String = "WRKD"
    Public Const TREE_PART As String = "PART"
    Public Const TREE_CHAR As String = "CHAR"
    Public Const TREE_ANYS As String = "ANYS"
    Public Const TREE_ANCH As String = "ANCH"
    Public Const TREE_REPO As String = "REPO"
    Public Const TREE_GAGE As String = "GAGE"
    Public Const TREE_PRIV As String = "PRIV"
    Public Const TREE_FORM As String = "FORM"
    Public Const TREE_ODBC As String = "ODBC"
    Public Const TREE_TRAC As String = "TRAC"
    Public Const TREE_DOCS As String = "DOCS"
    Public Const TREE_QPUL As String = "QPUL"

    Public Const TREE_PRTF As String = "PRTF" ' DB folder that contains part-oriented DBs
    Public Const TREE_LOGS As String = "LOGS" ' DB folder that contains logfile-only oriented DBs


End Module
