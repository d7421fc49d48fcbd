Namespace My.Resources
    ' The project's resources: the banner picture of the form.
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources
        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SchoolMessenger.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property SchoolMessenger_105() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("SchoolMessenger_105"), Global.System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
