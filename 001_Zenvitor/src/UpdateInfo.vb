' Groups the values describing one update into settable properties with no logic of their own.
' Strings default to empty rather than Nothing unless noted, so unset fields can be tested with
' String.IsNullOrEmpty.
Imports System.Security.Cryptography

Public Class UpdateInfo
    Public Property Title As String = String.Empty
    Public Property DownloadURL As String = String.Empty
    Public Property DownloadedTempFile As String = String.Empty
    Public Property DownloadedFile As String = String.Empty
    Public Property ProductIdentify As String = String.Empty
    Public Property ProductID As String = String.Empty
    Public Property ProductName As String = String.Empty
    Public Property ExecutablePath As String = String.Empty
    Public Property MD5 As String = String.Empty
    ''' <summary>
    ''' The only Boolean, defaulting to True.
    ''' </summary>
    Public Property FullUpdate As Boolean = True
    Public Property Changelog As String = String.Empty
    Public Property Advertisement As String = String.Empty
    Public Property AvalibleVersion As String = String.Empty
    Public Property InstalledVersion As String = String.Empty
    Public Property Zip7Path As String = String.Empty
    Public Property DisplayLanguageName As String = String.Empty
    Public Property DisplayLanguageCode As String = String.Empty
    ''' <summary>
    ''' Defaults to "normal" instead of empty.
    ''' </summary>
    Public Property InstallType As String = "normal"
    Public Property LogFile As String = String.Empty
    Public Property OpenUrl As String = String.Empty
    Public Property UpdateURL As String = String.Empty
    ''' <summary>
    ''' Friend limits access to this assembly; defaults to "0".
    ''' </summary>
    Friend Property UrlWithArgs As String = "0"
    ''' <summary>
    ''' Defaults to Nothing, not an empty array, so check for Nothing before iterating.
    ''' </summary>
    Public Property KillAppFullPaths() As String() = Nothing
    Friend Property StartAppFullPath As String = String.Empty
End Class
