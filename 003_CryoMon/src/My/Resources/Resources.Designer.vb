Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CryoMon.Resources", GetType(Resources).Assembly)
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

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property circ1_h_go() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circ1_h_go", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property circ1_horz() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circ1_horz", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property circ1_v_go() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circ1_v_go", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property circ1_vert() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circ1_vert", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property circ3_bent() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("circ3_bent", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Icon similar to (Icon).
        '''</summary>
        Friend ReadOnly Property CryoMon() As System.Drawing.Icon
            Get
                Dim obj As Object = ResourceManager.GetObject("CryoMon", resourceCulture)
                Return CType(obj, System.Drawing.Icon)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property CryoMonDiagram2_MoreColors() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("CryoMonDiagram2_MoreColors", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property green_circ() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("green_circ", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property pump_go() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pump_go", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property pump_stop() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("pump_stop", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property question_mark() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("question_mark", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized resource of type System.Drawing.Bitmap similar to (Bitmap).
        '''</summary>
        Friend ReadOnly Property red_circ() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("red_circ", resourceCulture)
                Return CType(obj, System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
