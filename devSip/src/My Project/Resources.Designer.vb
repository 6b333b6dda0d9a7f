Option Strict On
Option Explicit On

Namespace My.Resources

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("devSip.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property telephone16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("telephone16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property telephone_png() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("telephone_png", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property License16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("License16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Tick16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Tick16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Cross16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Cross16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property Unlicense16() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("Unlicense16", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property telephone_ico() As Global.System.Drawing.Icon
            Get
                Return CType(ResourceManager.GetObject("telephone_ico", resourceCulture), Global.System.Drawing.Icon)
            End Get
        End Property

    End Module
End Namespace
