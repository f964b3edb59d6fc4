Imports System.IO

''' <summary>
''' The tests' installer and app: adds a line with its file name and arguments to the file that
''' TESTAPP_RECORD names.
''' </summary>
Module TestApp
    Sub Main(ByVal args() As String)
        Dim name As String = Path.GetFileName(Reflection.Assembly.GetEntryAssembly().Location)
        File.AppendAllText(Environment.GetEnvironmentVariable("TESTAPP_RECORD"), $"{name} {String.Join(" ", args)}{vbLf}")
    End Sub
End Module
