' Gathers shared helpers: quiet file deletion, MD5 hex digests of files and ASCII strings,
' embedded-resource lookup, byte-size formatting, an Accept-Language header line, child-element
' text reads, a machine identifier and UTF-8 Base64 conversion. Most helpers catch every exception
' and return an empty string, Nothing or a fixed value instead of throwing. GetUID builds on MD5
' and on two GetVolumeInformation overloads for the system drive, chosen by argument types.
Imports System.IO
Imports System.Xml
Imports System.Text
Imports System.Runtime.InteropServices

Friend Class Utils
    ''' <summary>
    ''' Overload taking StringBuilder buffers and an Int32 serial; the second call in GetUID binds
    ''' here.
    ''' </summary>
    <DllImport("Kernel32.dll")> _
    Private Shared Function GetVolumeInformation( _
        ByVal strRoot As String, _
        ByVal strVolumeName As StringBuilder, _
        ByVal nSizeName As Int32, _
        ByRef serial As Int32, _
        ByRef maxComponentLength As Int32, _
        ByRef nFSOptions As Int32, _
        ByVal strFileSystemName As StringBuilder, _
        ByVal nFSNameSize As Int32) As Boolean
    End Function
    ''' <summary>
    ''' Overload taking String buffers and a Long serial; the first call in GetUID binds here.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias _
        "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal _
        lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, _
        ByRef lpVolumeSerialNumber As Long, ByVal lpMaximumComponentLength _
        As Integer, ByVal lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer _
        As String, ByVal nFileSystemNameSize As Integer) As Integer

    Public Shared Sub DeleteFile(ByVal fileName As String)
        Try
            If File.Exists(fileName) Then
                File.Delete(fileName)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Returns 32 lowercase hex characters, two per byte via "x2", or an empty string if the file
    ''' cannot be opened or read.
    ''' </summary>
    Public Shared Function GetMD5HashFromFile(ByVal fileName As String) As String
        Try
            Dim file As System.IO.FileStream = New System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read)
            Dim md5Provider As System.Security.Cryptography.MD5CryptoServiceProvider = New System.Security.Cryptography.MD5CryptoServiceProvider()
            Dim retVal As Byte() = md5Provider.ComputeHash(file)
            file.Close()

            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
            For i As Integer = 0 To retVal.Length - 1
                sb.Append(retVal(i).ToString("x2"))
            Next

            Return sb.ToString()
        Catch
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Characters outside ASCII become '?' before hashing. Hex drops leading zeros, so byte 10
    ''' becomes "a" and byte 171 becomes "ab", giving 16 to 32 characters.
    ''' </summary>
    Public Shared Function MD5(ByVal strSource As String, Optional ByVal Code As Short = 32) As String
        Dim hasher As Security.Cryptography.HashAlgorithm
        Dim result As String
        Dim i As Integer
        Dim buffer() As Byte

        Dim temp As Byte() = (New System.Text.ASCIIEncoding).GetBytes(strSource)
        buffer = temp
        hasher = CType(Security.Cryptography.CryptoConfig.CreateFromName("MD5"), Security.Cryptography.HashAlgorithm)
        temp = hasher.ComputeHash(buffer)
        result = ""
        For i = 0 To 15
            result &= Hex(temp(i)).ToLower
        Next i
        Return result
    End Function

    Public Shared Function GetResource(ByVal fileName As String) As Stream
        Try
            ' Manifest names carry the root namespace, e.g. "English.xml" is looked up as
            ' "Zenvitor.English.xml". Returns Nothing when no such resource exists.
            Dim pathAndName As String = String.Format("{0}.{1}", "Zenvitor", fileName)
            Return System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(pathAndName)
        Catch
        End Try
        Return Nothing
    End Function

    Public Shared Function FormatSizeFromByte(ByVal size As Double, Optional ByVal decimals As Integer = 2) As String
        Try
            Dim units() As String = New String() {"B", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB"}
            Dim targetValue As Double = size
            Dim count As Double = 0

            ' E.g. 1536 divides once to 1.5 with count 1, giving "1.5 KB". Values below 1024,
            ' including negatives, stay in B.
            While targetValue >= 1024 And count < units.Length
                targetValue /= 1024
                count += 1
            End While

            ' At 1024^9 or more, count reaches 9, past the last unit, and the caught index error
            ' yields an empty string.
            Return Math.Round(targetValue, decimals).ToString + " " + units(CInt(count))
        Catch
        End Try
        Return String.Empty
    End Function

    Public Shared Function GetHttpAcceptLanguage() As String
        Dim curLanguage, uiLanguage As String
        curLanguage = "en-US"
        uiLanguage = "en-US"
        Try
            curLanguage = Threading.Thread.CurrentThread.CurrentCulture.Name
            uiLanguage = System.Globalization.CultureInfo.InstalledUICulture.Name
        Catch ex As Exception

        End Try

        ' E.g. German settings on an English install give "Accept-Language:
        ' de-DE;q=1.0,en-US;q=0.8". The en-US defaults remain if reading a culture throws.
        Return String.Format("Accept-Language: {0};q=1.0,{1};q=0.8", curLanguage, uiLanguage)
    End Function

    ''' <summary>
    ''' Reads the text of the first child element named key; returns empty when the node, the key or
    ''' the child is missing.
    ''' </summary>
    Public Shared Function GetXmlValue(ByVal xmlnode As XmlNode, ByVal key As String) As String
        Try
            If (xmlnode IsNot Nothing) AndAlso (Not String.IsNullOrEmpty(key)) AndAlso (xmlnode.Item(key) IsNot Nothing) Then
                Return xmlnode.Item(key).InnerText
            End If
        Catch ex As Exception

        End Try

        Return String.Empty
    End Function

    Public Shared Function GetUID() As String
        Try
            Dim LabName As String, SerialNum As Long, VolumeName As String, FileSysName As String, sn As String, md5sn As String, Maxcl As Integer, FSFlags As Integer
            LabName = New String(CType(vbNullChar, Char), 255)
            VolumeName = New String(CType(vbNullChar, Char), 255)

            Dim systemRoot As String = Directory.GetDirectoryRoot(System.Environment.GetFolderPath(Environment.SpecialFolder.System))
            ' windows drive
            GetVolumeInformation(systemRoot, LabName, 256, SerialNum, Maxcl, FSFlags, VolumeName, 256)
            ' Decimal text of the serial from the first call.
            sn = CStr(SerialNum)

            Dim VolNameBuf As New StringBuilder(1024)
            Dim FSNameBuf As New StringBuilder(1024)
            With VolNameBuf
                Dim iCapacity As Integer = .Capacity

                Dim MaxFileNameLen As Integer = 0
                Dim FileSystemFlags As Integer = 0
                Dim iSerialNumber As Integer = 0
                Call GetVolumeInformation(systemRoot, VolNameBuf, iCapacity, iSerialNumber, MaxFileNameLen, FileSystemFlags, FSNameBuf, iCapacity)
                ' Serial as hex text; a negative Int32 gives its eight-digit two's-complement
                ' form.
                Dim iSN As String = Convert.ToString(iSerialNumber, 16)
                Dim SNnum As String = ""
                For i As Integer = 0 To iSN.Length - 1
                    ' Each hex digit becomes its decimal character code, e.g. serial 255 gives
                    ' "ff" and then "102102".
                    SNnum += CType(Asc(iSN.Substring(i, 1)), String)
                Next i

                md5sn = MD5(sn & SNnum, 32)

                Dim md5Ascii As String = ""
                For i As Integer = 0 To md5sn.Length - 1
                    ' Same expansion on the digest: digits map to 48 to 57 and a to f map to 97 to
                    ' 102. Each character adds two or three digits, so 16 or more characters
                    ' always exceed 20 digits.
                    md5Ascii &= CType(Asc(md5sn.Substring(i, 1)), String)
                Next

                Dim finalMd5 As String = md5Ascii.Substring(0, 20)
                If String.IsNullOrEmpty(finalMd5) Then finalMd5 = "88888888888888888888"
                Return finalMd5
            End With
        Catch
            ' Any failure yields this fixed 20-digit value instead of an identifier.
            Return "99999999999999999999"
        End Try
    End Function

    Public Class Base64
        ''' <summary>
        ''' Trim runs outside any Try, so a Nothing argument raises an exception; whitespace-only
        ''' input returns empty.
        ''' </summary>
        Public Shared Function Encoder(ByVal content As String) As String
            content = content.Trim()
            If Not String.IsNullOrEmpty(content) Then
                Dim bytes = System.Text.Encoding.UTF8.GetBytes(content)
                Dim base64 = Convert.ToBase64String(bytes)
                Return Trim(base64)
            End If
            Return String.Empty
        End Function

        ''' <summary>
        ''' Nothing or malformed Base64 yields an empty string instead of an exception.
        ''' </summary>
        Public Shared Function Decoder(ByVal content As String) As String
            Try
                content = content.Trim()
                If Not String.IsNullOrEmpty(content) Then
                    Dim bytes = Convert.FromBase64String(content)
                    Return System.Text.Encoding.UTF8.GetString(bytes)
                End If
            Catch e As Exception
            End Try
            Return String.Empty
        End Function

    End Class

End Class
