''' <summary>
''' Thin wrappers over the kernel32 Unicode private-profile API for writing and reading single key
''' values in INI files.
''' </summary>
Module modINI
    Private Declare Unicode Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    Private Declare Unicode Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringW" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer

    Public Sub writeIni(ByVal iniFileName As String, ByVal Section As String, ByVal ParamName As String, ByVal ParamVal As String)
        WritePrivateProfileString(Section, ParamName, ParamVal, iniFileName)
    End Sub

    Public Function ReadIni(ByVal IniFileName As String, ByVal Section As String, ByVal ParamName As String, ByVal ParamDefault As String) As String
        Dim RetVal As Long, strBuffer As String
        ' The buffer holds 1024 characters, so longer values come back truncated.
        strBuffer = Space(1024)
        RetVal = GetPrivateProfileString(Section, ParamName, ParamDefault, strBuffer, Len(strBuffer), IniFileName)
        ' GetPrivateProfileString returns the number of characters copied without the terminating
        ' null, so Left keeps exactly the value, or ParamDefault when the key is missing.
        ReadIni = Left(strBuffer, RetVal)
    End Function
End Module
