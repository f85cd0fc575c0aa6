Namespace My.Resources

    ''' <summary>
    ''' The program's own images, read from Resources.resx.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("JK_ImportVAT_JPK.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Oko_Otwarte_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Oko_Otwarte_16x16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Oko_Zamkniete_16x16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Oko_Zamkniete_16x16"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
