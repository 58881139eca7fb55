Option Strict On
Option Explicit On


Namespace App.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources2
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property Manager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim d As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(Global.App.Viewer.Helpers.XXX("V`h""0)z1Hm&5297),;"), GetType(Resources2).Assembly)
                    resourceMan = d
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal Value As Global.System.Globalization.CultureInfo)
                resourceCulture = Value
            End Set
        End Property
        
        Friend ReadOnly Property AppIcon() As System.Drawing.Icon
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("j""ko>>u"), resourceCulture)
                Return CType(d,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property SecondaryIcon() As System.Drawing.Icon
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("j""koA@u"), resourceCulture)
                Return CType(d,System.Drawing.Icon)
            End Get
        End Property
        
        Friend ReadOnly Property ImageR() As System.Drawing.Bitmap
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("fp"), resourceCulture)
                Return CType(d,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ImageS() As System.Drawing.Bitmap
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("rjkk"), resourceCulture)
                Return CType(d,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ImageT() As System.Drawing.Bitmap
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("uwrwlsr"), resourceCulture)
                Return CType(d,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ImageU() As System.Drawing.Bitmap
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("vxsxmts+"), resourceCulture)
                Return CType(d,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ImageV() As System.Drawing.Bitmap
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX(" m!#?EC"), resourceCulture)
                Return CType(d,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property ImageW() As System.Drawing.Bitmap
            Get
                Dim d As Object = Manager.GetObject(Global.App.Viewer.Helpers.XXX("!xvvp"), resourceCulture)
                Return CType(d,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
