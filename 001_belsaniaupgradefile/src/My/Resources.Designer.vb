Namespace My.Resources

    ''' <summary>
    ''' The updater's resources, read from My/Resources.resx.
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("belsania.upgrade.file.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property spinner_16x16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("spinner_16x16"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
