Imports System.IO

Namespace My.Resources
    ''' <summary>
    ''' The images and icon of the update window, embedded from the Resources folder. Each read
    ''' gives a new object.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private Function GetStream(ByVal fileName As String) As Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream("Zenvitor." & fileName)
        End Function

        Friend ReadOnly Property update() As Bitmap
            Get
                Return New Bitmap(GetStream("update.png"))
            End Get
        End Property

        Friend ReadOnly Property update_2x() As Bitmap
            Get
                Return New Bitmap(GetStream("update_2x.png"))
            End Get
        End Property

        Friend ReadOnly Property update_icon() As Icon
            Get
                Return New Icon(GetStream("update_icon.ico"))
            End Get
        End Property
    End Module
End Namespace
