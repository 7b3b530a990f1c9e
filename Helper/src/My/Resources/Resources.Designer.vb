Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  用于查找本地化的字符串的强类型资源类
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        Private resourceDict As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
        
        '''<summary>
        '''  返回此类使用的缓存 ResourceManager 实例。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Helper.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  使用此强类型资源类，为所有资源查找
        '''  重写当前线程的 CurrentUICulture 属性。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property app_progress_background() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("app_progress_background", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property app_progress_value() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("app_progress_value", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property btn_4_blue() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("btn_4_blue", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property btn_4_white() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("btn_4_white", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property btn_close() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("btn_close", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property btn_min() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("btn_min", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property frm_bg_blank() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("frm_bg_blank", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Icon 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property helper() As System.Drawing.Icon
            Get
                If Not resourceDict.ContainsKey("helper") Then
                    resourceDict("helper") = ResourceManager.GetObject("helper", resourceCulture)
                End If
                Return CType(resourceDict("helper"),System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property icon_sina() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("icon_sina", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property icon_tbcode() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("icon_tbcode", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Bitmap 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property icon_upgrade() As System.Drawing.Bitmap
            Get
                Return CType((Global.quameVik.CoreReses.Skin.Instance().GetSkinBitmap("icon_upgrade", Resources.ResourceManager, resourceDict, resourceCulture)),System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Icon 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property quameVik() As System.Drawing.Icon
            Get
                If Not resourceDict.ContainsKey("quameVik") Then
                    resourceDict("quameVik") = ResourceManager.GetObject("quameVik", resourceCulture)
                End If
                Return CType(resourceDict("quameVik"),System.Drawing.Icon)
            End Get
        End Property
        
        '''<summary>
        '''  查找 System.Drawing.Icon 类型的本地化资源。
        '''</summary>
        Friend ReadOnly Property update() As System.Drawing.Icon
            Get
                If Not resourceDict.ContainsKey("update") Then
                    resourceDict("update") = ResourceManager.GetObject("update", resourceCulture)
                End If
                Return CType(resourceDict("update"),System.Drawing.Icon)
            End Get
        End Property
    End Module
End Namespace
