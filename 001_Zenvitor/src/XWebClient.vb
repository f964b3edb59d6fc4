' Subclasses WebClient without adding or overriding anything.
Imports System.Net

Public Class XWebClient : Inherits WebClient

End Class
