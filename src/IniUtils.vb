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

    ''' <summary>
    ''' Returns the value of a key of config.ini in the working directory, read as Windows reads an
    ''' INI file: in ANSI, section and key names without regard to case, "" for a missing key.
    ''' </summary>
    Public Function lireINI2(ByVal section As String, ByVal cle As String) As String
        Dim zone As Boolean = False

        For Each l In IO.File.ReadAllLines("config.ini", Encoding.GetEncoding(1252))
            Dim t As String = l.Trim()

            If t.StartsWith("[") Then
                zone = String.Equals(t.Trim("["c, "]"c).Trim(), section, StringComparison.OrdinalIgnoreCase)
            ElseIf zone AndAlso t.Contains("=") Then
                Dim i As Integer = t.IndexOf("="c)
                If String.Equals(t.Substring(0, i).Trim(), cle, StringComparison.OrdinalIgnoreCase) Then Return t.Substring(i + 1).Trim()
            End If
        Next

        Return ""
    End Function
End Module
