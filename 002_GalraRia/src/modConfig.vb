''' <summary>
''' Reads and writes INI files through the Win32 profile-string functions in kernel32. ReadINI is
''' the single reader, and ReadKeys and ReadSection reuse it with a null key or section to list
''' names. WriteINI and the two delete routines all go through WritePrivateProfileString, where a
''' null value removes a key and a null key removes a whole section.
''' </summary>
Module modConfig
    ''' <summary>
    ''' Ansi marshals all strings through the system code page, so characters outside it are not
    ''' preserved. The names, values and path go in only (LPStr), so Nothing passes as a null.
    ''' </summary>
    Private Declare Ansi Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpApplicationName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpKeyName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpString As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    Private Declare Ansi Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileStringA" (<Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpApplicationName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpKeyName As String, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.LPStr)> ByVal lpFileName As String) As Integer

    Public Function ReadINI(ByVal INIPath As String, ByVal SectionName As String, _
        ByVal KeyName As String, ByVal DefaultValue As String) As String
        Dim i As Integer
        Dim Buffer As String

        ' Results longer than the 1024-character buffer are cut off by the API.
        Buffer = Space(1024)
        i = GetPrivateProfileString(SectionName, _
            KeyName, DefaultValue, Buffer, Buffer.Length, INIPath)
        ' The return value counts the characters copied, so the substring drops the space padding;
        ' a missing key with an empty default gives 0 and so an empty string, while a non-empty
        ' default is returned as if read.
        If i > 0 Then
            ReadINI = Buffer.Substring(0, i)
        Else
            ReadINI = ""
        End If
    End Function

    Public Function ReadKeys(ByVal INIPath As String, ByVal SectionName As String) As String
        ' With a null key the API fills the buffer with every key name in the section, separated
        ' by null characters.
        Return ReadINI(INIPath, SectionName, Nothing, Nothing)
    End Function
    Public Function ReadSection(ByVal INIPath As String) As String
        ' With a null section the API returns every section name in the file, separated by null
        ' characters.
        Return ReadINI(INIPath, Nothing, Nothing, Nothing)
    End Function

    Public Sub WriteINI(ByVal INIPath As String, ByVal SectionName As String, _
            ByVal KeyName As String, ByVal TheValue As String)
        WritePrivateProfileString(SectionName, KeyName, TheValue, INIPath)
    End Sub

    Public Sub DeleteSection(ByVal INIPath As String, ByVal SectionName As String, ByVal KeyName As String)
        ' A null value deletes the given key from the section.
        WritePrivateProfileString(SectionName, KeyName, Nothing, INIPath)
    End Sub
    Public Sub DeleteSetting(ByVal INIPath As String, ByVal SectionName As String)
        ' A null key deletes the whole section with all its keys.
        WritePrivateProfileString(SectionName, Nothing, Nothing, INIPath)
    End Sub

End Module
