' Appends timestamped, level-tagged lines to a text file through a lazily created shared instance.
' Every public method funnels into the private log, which writes nothing until LogFile is set. It
' opens, appends to and closes the file on each call and discards any I/O error. The one-argument
' Warn, Info and Error overloads read the calling method's name from the stack and prefix it with
' a fixed class name. The three-argument overloads take both names from their caller.
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

''' <summary>
''' Member names are written verbatim as the level tag by the enum overload of log.
''' </summary>
Public Enum enumLogType
    INFO
    WARN
    ERRO
End Enum

Public Class Logger
    Public Property LogFile As String = String.Empty  ' Public member
    Private Shared m_logger As Logger = Nothing       ' Singleton class instance
    ''' <summary>
    ''' Prefix placed before the caller's method name by the one-argument overloads.
    ''' </summary>
    Private className As String = "AutoUpdater"

    Public Shared ReadOnly Property Instance As Logger
        Get
            If (m_logger Is Nothing) Then
                m_logger = New Logger()
            End If
            Return m_logger
        End Get
    End Property

    ' Basic logging method

    Private Sub log(ByVal type As String, ByVal content As String)
        If Not String.IsNullOrEmpty(LogFile) Then
            Try
                ' Both parts empty is the signal from newLine to write only a line break, with no
                ' timestamp.
                If String.IsNullOrEmpty(type) AndAlso String.IsNullOrEmpty(content) Then
                    content = vbNewLine
                Else
                    ' E.g. Info("done") called from a method Foo writes the timestamp followed by
                    ' " : INFO : AutoUpdater::Foo: done".
                    content = Date.Now.ToString("yyyy/MM/dd HH:mm:ss.fff") & " : " & type & " : " & content & vbNewLine
                End If
                ' AppendText creates a missing file, and the Using block closes it so no handle
                ' stays open between calls.
                Using sw As StreamWriter = File.AppendText(LogFile)
                    sw.Write(content)
                    sw.Flush()
                End Using
            Catch ex As Exception

            End Try
        End If
    End Sub

    Public Sub newLine()
        log(String.Empty, String.Empty)
    End Sub

    ''' <summary>
    ''' Writes the enum member name as the tag, with no caller prefix.
    ''' </summary>
    Public Sub log(logType As enumLogType, ByVal content As String)
        log(logType.ToString(), content)
    End Sub

    Public Sub Warn(ByVal content As String)
        Dim funcName As String = String.Empty
        Try
            Dim st As New StackTrace()
            ' Frame 0 is this method itself, so frame 1 is the method that called it.
            Dim sf As StackFrame = st.GetFrames()(1)
            ' A constructor caller yields a ConstructorInfo, so TryCast gives Nothing and the
            ' message is logged without the prefix.
            Dim mi As MethodInfo = TryCast(sf.GetMethod(), MethodInfo)
            If (mi IsNot Nothing) Then
                funcName = mi.Name
            End If

        Catch ex As Exception

        End Try

        If (Not String.IsNullOrEmpty(className)) AndAlso (Not String.IsNullOrEmpty(funcName)) Then
            log("WARN", String.Format("{0}::{1}: {2}", className, funcName, content))
        Else
            log("WARN", content)
        End If
    End Sub

    Public Sub Info(ByVal content As String)
        Dim funcName As String = String.Empty
        Try
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrames()(1)
            Dim mi As MethodInfo = TryCast(sf.GetMethod(), MethodInfo)
            If (mi IsNot Nothing) Then
                funcName = mi.Name
            End If

        Catch ex As Exception

        End Try

        If (Not String.IsNullOrEmpty(className)) AndAlso (Not String.IsNullOrEmpty(funcName)) Then
            log("INFO", String.Format("{0}::{1}: {2}", className, funcName, content))
        Else
            log("INFO", content)
        End If
    End Sub

    Public Sub [Error](ByVal content As String)
        Dim funcName As String = String.Empty
        Try
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrames()(1)
            Dim mi As MethodInfo = TryCast(sf.GetMethod(), MethodInfo)
            If (mi IsNot Nothing) Then
                funcName = mi.Name
            End If

        Catch ex As Exception

        End Try

        If (Not String.IsNullOrEmpty(className)) AndAlso (Not String.IsNullOrEmpty(funcName)) Then
            log("ERRO", String.Format("{0}::{1}: {2}", className, funcName, content))
        Else
            log("ERRO", content)
        End If
    End Sub

    ''' <summary>
    ''' ex.ToString() carries the exception type, message and stack trace into one entry.
    ''' </summary>
    Public Sub [Error](ByVal ex As Exception)
        Dim funcName As String = String.Empty
        Try
            Dim st As New StackTrace()
            Dim sf As StackFrame = st.GetFrames()(1)
            Dim mi As MethodInfo = TryCast(sf.GetMethod(), MethodInfo)
            If (mi IsNot Nothing) Then
                funcName = mi.Name
            End If

        Catch exx As Exception

        End Try

        If (Not String.IsNullOrEmpty(className)) AndAlso (Not String.IsNullOrEmpty(funcName)) Then
            log("ERRO", String.Format("{0}::{1}: {2}", className, funcName, ex.ToString()))
        Else
            log("ERRO", ex.ToString())
        End If
    End Sub

    ' include class name and function name

    Public Sub Warn(ByVal className As String, ByVal funcName As String, ByVal content As String)
        ' The className parameter shadows the field, so these overloads use whatever names the
        ' caller passes.
        log("WARN", String.Format("{0}::{1}: {2}", className, funcName, content))
    End Sub

    Public Sub Info(ByVal className As String, ByVal funcName As String, ByVal content As String)
        log("INFO", String.Format("{0}::{1}: {2}", className, funcName, content))
    End Sub

    Public Sub [Error](ByVal className As String, ByVal funcName As String, ByVal content As String)
        log("ERRO", String.Format("{0}::{1}: {2}", className, funcName, content))
    End Sub

End Class
