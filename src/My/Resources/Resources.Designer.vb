Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ADP400.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property bm_contactinfo0() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_contactinfo0", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_contactinfo1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_contactinfo1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_cross() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_cross", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_defaultheaderlogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_defaultheaderlogo", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_largerwhiteongrey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_largerwhiteongrey", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_loggedinFalse() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_loggedinFalse", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_loggedinTrue() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_loggedinTrue", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_msgboxicons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_msgboxicons", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_networkicons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_networkicons", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_offseticons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_offseticons", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_peltiericon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_peltiericon", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_peltiericons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_peltiericons", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_poweruplogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_poweruplogo", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_progresswg() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_progresswg", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_RFIDsymbols() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_RFIDsymbols", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_RFIDsymbolsSmall() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_RFIDsymbolsSmall", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_serviceauthsymbol() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_serviceauthsymbol", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_signatureindicators() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_signatureindicators", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_smallergreyonwhite() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_smallergreyonwhite", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_smallerwhiteongrey() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_smallerwhiteongrey", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_smallpling() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_smallpling", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_smallpling1() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_smallpling1", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_spinnerblackonwhitewait() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_spinnerblackonwhitewait", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_standbylogo() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_standbylogo", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_tinywhiteonblack() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_tinywhiteonblack", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_usericons() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_usericons", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bm_warningsymbols() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bm_warningsymbols", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bmSplashADP() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bmSplashADP", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property bmSplashADS() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("bmSplashADS", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property cfr_icon() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("cfr_icon", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
