'------------------------------------------------------------------------------
' The project's resources: blank placeholder images for the plug-in's icons.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("devOutlook.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property FolderSelect16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("FolderSelect16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Outlook16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Outlook16"), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Outlook32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Outlook32"), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
