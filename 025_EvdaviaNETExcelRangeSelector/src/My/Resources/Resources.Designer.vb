Namespace My.Resources

    '''<summary>The project's images (blank placeholders), read from the embedded Resources.resx.</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If resourceMan Is Nothing Then
                    resourceMan = New Global.System.Resources.ResourceManager("Evdavia.NET.ExcelRangeSelector.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property rangeSelector() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("rangeSelector"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property ExcelInsert() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ExcelInsert"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
