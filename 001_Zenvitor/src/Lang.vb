' Loads localized strings from an embedded XML resource into a shared table and looks them up by
' key. GetLang returns its default until Load has run.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml

Public Class Lang
    Public Shared Property LangHashTable As Hashtable = Nothing

    Public Shared Function GetLang(ByVal key As String, Optional ByVal defaultValue As String = "") As String
        Try
            If (LangHashTable IsNot Nothing) AndAlso LangHashTable.ContainsKey(key) Then
                Return CStr(LangHashTable.Item(key))
            End If
        Catch ex As Exception

        End Try
        ' Reached when the table is not loaded or the key is absent.
        Return defaultValue
    End Function

    Public Shared Sub Load(ByVal LangName As String)
        Dim stream As IO.Stream = Zenvitor.Utils.GetResource(LangName & ".xml")
        If (stream Is Nothing) Then
            stream = Zenvitor.Utils.GetResource("English.xml")
        End If

        ' The table is replaced before parsing, so a parse failure leaves it empty and every
        ' lookup falls back to its default.
        LangHashTable = New Hashtable()
        Dim xmlDoc = New XmlDocument()
        xmlDoc.Load(stream)
        For Each xmlItem As XmlNode In xmlDoc.SelectNodes("/Lang/item")
            Dim itemName As String = xmlItem.Attributes("name").InnerText.Trim()
            Dim langValue As String = xmlItem.InnerText.Trim
            ' Duplicate names keep their first value.
            If Not LangHashTable.ContainsKey(itemName) Then
                LangHashTable.Add(itemName, langValue)
            End If
        Next
    End Sub
End Class
