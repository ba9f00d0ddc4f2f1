Namespace My

    ''' <summary>
    ''' The project's images, embedded from the Resources folder.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        ''' <summary>
        ''' Each property read opens the embedded resource again and builds a new Bitmap, so every
        ''' read gives a separate image owned by the caller. When no resource has that name, the
        ''' stream is null and the Bitmap constructor throws.
        ''' </summary>
        Private Function LoadImage(ByVal name As String) As Bitmap
            Return New Bitmap(GetType(Resources).Assembly.GetManifestResourceStream(name & ".png"))
        End Function

        Friend ReadOnly Property Pass() As Bitmap
            Get
                Return LoadImage("Pass")
            End Get
        End Property

        Friend ReadOnly Property Fail() As Bitmap
            Get
                Return LoadImage("Fail")
            End Get
        End Property

        Friend ReadOnly Property warning() As Bitmap
            Get
                Return LoadImage("warning")
            End Get
        End Property

    End Module

End Namespace
