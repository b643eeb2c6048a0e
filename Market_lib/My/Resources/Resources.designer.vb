Option Strict On
Option Explicit On


Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "2.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Market_lib.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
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
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend ReadOnly Property Calc_22x22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Calc_22x22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property excel_word27x16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("excel_word27x16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Выход_22х22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Выход_22х22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Дерево_16_red_close() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Дерево_16_red_close", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Дерево_16_red_open() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Дерево_16_red_open", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Дерево_16_yel_close() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Дерево_16_yel_close", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Дерево_16_yel_open() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Дерево_16_yel_open", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Записать24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Записать24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property По_образцу_11_2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("По_образцу_11_2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Принтер_22х22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Принтер_22х22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Принтер_просмотр_22x22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Принтер_просмотр_22x22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Работа_с_фильтром() As String
            Get
                Return ResourceManager.GetString("Работа_с_фильтром", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property Редактировать_табл22х22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Редактировать_табл22х22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Удалить22х22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Удалить22х22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Установить_галки22х22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Установить_галки22х22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Фильтр_16_cyan() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Фильтр_16_cyan", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Friend ReadOnly Property Фильтр22х22() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("Фильтр22х22", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
