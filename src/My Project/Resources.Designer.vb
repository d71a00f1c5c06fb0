Namespace My.Resources

    ''' <summary>
    ''' The strings and art of My Project\Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Poseidon_Tools_install.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property str_version() As String
            Get
                Return ResourceManager.GetString("str_version")
            End Get
        End Property

        Friend ReadOnly Property ico_help() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ico_help"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
