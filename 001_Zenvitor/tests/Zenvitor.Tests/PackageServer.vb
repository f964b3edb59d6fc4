Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Loopback HTTP server of one package. It answers "Range: bytes=N-" with 206 and the rest of the
''' package, unless IgnoreRange, and keeps the Range header of every request ("" when there is none).
''' </summary>
Friend Class PackageServer
    Implements IDisposable

    Private ReadOnly m_listener As New TcpListener(IPAddress.Loopback, 0)
    Private ReadOnly m_held As New List(Of TcpClient)
    Public ReadOnly Content As Byte()
    Public ReadOnly Ranges As New List(Of String)
    ''' <summary>The first answer sends a third of the package, then closes.</summary>
    Public Property ShortFirst As Boolean
    ''' <summary>Each answer waits 1.5 s after half the package.</summary>
    Public Property PauseAtHalf As Boolean
    ''' <summary>The first connection is closed unanswered.</summary>
    Public Property DropFirst As Boolean
    ''' <summary>Each answer is 200 and the whole package, whatever the Range.</summary>
    Public Property IgnoreRange As Boolean
    ''' <summary>No request is answered.</summary>
    Public Property Hold As Boolean

    Public Sub New(ByVal content As Byte())
        Me.Content = content
        m_listener.Start()
        Dim thread As New Thread(AddressOf Serve) With {.IsBackground = True}
        thread.Start()
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return $"http://127.0.0.1:{CType(m_listener.LocalEndpoint, IPEndPoint).Port}/package"
        End Get
    End Property

    Private Sub Serve()
        Try
            Do
                Dim client As TcpClient = m_listener.AcceptTcpClient()
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream)
                Dim range As String = ""
                Dim line As String = reader.ReadLine()
                While Not String.IsNullOrEmpty(line)
                    If line.StartsWith("Range:", StringComparison.OrdinalIgnoreCase) Then range = line.Substring(6).Trim()
                    line = reader.ReadLine()
                End While
                SyncLock Ranges
                    Ranges.Add(range)
                End SyncLock
                If Hold Then
                    m_held.Add(client)
                    Continue Do
                End If
                If DropFirst AndAlso Ranges.Count = 1 Then
                    client.Close()
                    Continue Do
                End If

                Dim start As Integer = If(range = "" OrElse IgnoreRange, 0, CInt(range.Substring(6).TrimEnd("-"c)))
                Dim header As String = If(start = 0, "HTTP/1.1 200 OK", $"HTTP/1.1 206 Partial Content{vbCrLf}Content-Range: bytes {start}-{Content.Length - 1}/{Content.Length}")
                Dim bytes() As Byte = Text.Encoding.ASCII.GetBytes($"{header}{vbCrLf}Content-Length: {Content.Length - start}{vbCrLf}Connection: close{vbCrLf}{vbCrLf}")
                stream.Write(bytes, 0, bytes.Length)
                Dim part As Integer = start + (Content.Length - start) \ If(ShortFirst, 3, 2)
                stream.Write(Content, start, part - start)
                If PauseAtHalf Then Thread.Sleep(1500)
                If Not (ShortFirst AndAlso Ranges.Count = 1) Then
                    stream.Write(Content, part, Content.Length - part)
                End If
                client.Close()
            Loop
        Catch ex As Exception
            ' The listener was stopped, or the updater went away.
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_listener.Stop()
        m_held.ForEach(Sub(c) c.Close())
    End Sub
End Class
