Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Strongly typed access to the images of My Project/Resources.resx (blank placeholders: the art is missing).
    ''' </summary>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("FenbeTia.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property file_structure_LINKS_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_structure_LINKS_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property file_structure_ZONES_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_structure_ZONES_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property file_structure_PR_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_structure_PR_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property file_structure_matrix_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_structure_matrix_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property vehicles_data_structure_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("vehicles_data_structure_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property file_matrix_name_structure_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("file_matrix_name_structure_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property time_flow_curves_VA1() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("time_flow_curves_VA1", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property folder_icon_2() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("folder_icon_2", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
