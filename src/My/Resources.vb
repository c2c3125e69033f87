Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' My.Resources: the images are embedded PNG files (My/Resources/*.png), read from the
    ''' assembly's manifest so that they load under Mono as well.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private Function getImage(ByVal Name As String) As Global.System.Drawing.Bitmap
            ' The stream stays open: GDI+ reads from it for the bitmap's lifetime.
            Return New Global.System.Drawing.Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(Name & ".png"))
        End Function

        Friend ReadOnly Property ChkBox_ChkON_16x16() As Global.System.Drawing.Bitmap
            Get
                Return getImage("ChkBox_ChkON_16x16")
            End Get
        End Property

        Friend ReadOnly Property ChkBox_ChkOFF_16x16() As Global.System.Drawing.Bitmap
            Get
                Return getImage("ChkBox_ChkOFF_16x16")
            End Get
        End Property
    End Module
End Namespace
