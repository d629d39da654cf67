Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Res_7_Segment
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ADP400.Res_7_Segment", GetType(Res_7_Segment).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''    Overrides the current thread's CurrentUICulture property for all
        '''    resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property background() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("background", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbd9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbd9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbdblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbdblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbddot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbddot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbdminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbdminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbm9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbm9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbmblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbmblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbmdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbmdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbmminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbmminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbw9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbw9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbwblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbwblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbwdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbwdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fbwminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fbwminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdd9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdd9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fddblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fddblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdddot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdddot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fddminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fddminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdw9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdw9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdwblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdwblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdwdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdwdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fdwminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fdwminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmm9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmm9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmmblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmmblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmmdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmmdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmmminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmmminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmw9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmw9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmwblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmwblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmwdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmwdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property fmwminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("fmwminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbd9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbd9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbdblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbdblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbddot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbddot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbdminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbdminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbm9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbm9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbmblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbmblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbmdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbmdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbmminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbmminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbw9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbw9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbwblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbwblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbwdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbwdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sbwminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sbwminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdd9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdd9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sddblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sddblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdddot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdddot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sddminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sddminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdw9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdw9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdwblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdwblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdwdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdwdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property sdwminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("sdwminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smm9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smm9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smmblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smmblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smmdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smmdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smmminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smmminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw0", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw1", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw2() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw2", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw3() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw3", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw4() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw4", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw5() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw5", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw6() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw6", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw7() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw7", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw8() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw8", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smw9() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smw9", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smwblank() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smwblank", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smwdot() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smwdot", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized resource of type System.Drawing.Bitmap.
        '''</summary>
        Friend Shared ReadOnly Property smwminus() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("smwminus", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
