'------------------------------------------------------------------------------
' Strongly typed access to the images in Resources.resx.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("AOVPN_Client.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property AOVPN_32() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("AOVPN_32", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Button_Turn_On_icon() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Button_Turn_On_icon", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property GalvoTor() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("GalvoTor", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Green_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Green_16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Grey_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Grey_16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Logo_blå_liten() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Logo_blå_liten", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property off_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("off_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property on_24() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("on_24", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property OverlayBg() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("OverlayBg", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property red_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("red_16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Yellow_16() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Yellow_16", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
