Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' The W entry points with CharSet.Unicode pass UTF-16 strings, so accented paths and values keep
''' their characters.
''' </summary>
Module IniUtils
    ' --- déclarations Win32 partagées ---
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileStringW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function WritePrivateProfileString(
        ByVal lpAppName As String,
        ByVal lpKeyName As String,
        ByVal lpString As String,
        ByVal lpFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' Returns the count of characters copied, or nSize minus 2 when the buffer is too small for
    ''' the section's null-separated key=value pairs.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileSectionW", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Public Function GetPrivateProfileSection(
        ByVal lpAppName As String,
        ByVal lpReturnedString As StringBuilder,
        ByVal nSize As Integer,
        ByVal lpFileName As String) As Integer
    End Function
End Module
