' Reads per-user settings from the registry, with a Boolean reader layered on the string reader.
Option Explicit On

Imports System.Reflection
Imports Microsoft.Win32

Friend Module QASupport

#Region "Functions"

    ''' <summary>
    ''' Only the exact text True or False counts; an absent value, other casing such as true, or a
    ''' failed read yields bDefault.
    ''' </summary>
    Friend Function GetProfileBoolean(ByVal s As String, Optional ByVal bDefault As Boolean = False) As Boolean
        Dim bRet As Boolean
        Dim val As String

        val = GetProfile(s, "")
        If val = "True" Then
            bRet = True
        ElseIf val = "False" Then
            bRet = False
        Else
            bRet = bDefault
        End If

        Return bRet
    End Function

    Friend Function GetProfile(ByVal strName As String, Optional ByVal strDefault As String = "") As String
        ' If the key is missing or the read fails, the handler returns an empty string, not
        ' strDefault.
        On Error GoTo L0
        ' always search local keys
        Return CStr(Registry.CurrentUser.OpenSubKey(SPC_REGISTRY_LOCATION).GetValue(strName, strDefault))
L0:
        Return ""
    End Function


#End Region

End Module
