Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("RposServis.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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
        
        Friend ReadOnly Property birim() As String
            Get
                Return ResourceManager.GetString("birim", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property birimset() As String
            Get
                Return ResourceManager.GetString("birimset", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property BNFICHE() As String
            Get
                Return ResourceManager.GetString("BNFICHE", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property bnfline() As String
            Get
                Return ResourceManager.GetString("bnfline", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property carifis() As String
            Get
                Return ResourceManager.GetString("carifis", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property carikart() As String
            Get
                Return ResourceManager.GetString("carikart", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property clfline() As String
            Get
                Return ResourceManager.GetString("clfline", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property CLRNUMS() As String
            Get
                Return ResourceManager.GetString("CLRNUMS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property databasetablo() As String
            Get
                Return ResourceManager.GetString("databasetablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property databasetablo2() As String
            Get
                Return ResourceManager.GetString("databasetablo2", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property earsivdet() As String
            Get
                Return ResourceManager.GetString("earsivdet", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property efaturadet() As String
            Get
                Return ResourceManager.GetString("efaturadet", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fatfisexch() As String
            Get
                Return ResourceManager.GetString("fatfisexch", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fatserilotn() As String
            Get
                Return ResourceManager.GetString("fatserilotn", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fatsltrans() As String
            Get
                Return ResourceManager.GetString("fatsltrans", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fatstokfis() As String
            Get
                Return ResourceManager.GetString("fatstokfis", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property fatstokline() As String
            Get
                Return ResourceManager.GetString("fatstokline", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property faturafis() As String
            Get
                Return ResourceManager.GetString("faturafis", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property gunsonutablo() As String
            Get
                Return ResourceManager.GetString("gunsonutablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property history() As String
            Get
                Return ResourceManager.GetString("history", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property itmunita() As String
            Get
                Return ResourceManager.GetString("itmunita", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property kampanya() As String
            Get
                Return ResourceManager.GetString("kampanya", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property kasaline() As String
            Get
                Return ResourceManager.GetString("kasaline", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property logsql() As String
            Get
                Return ResourceManager.GetString("logsql", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property malzemebarkod() As String
            Get
                Return ResourceManager.GetString("malzemebarkod", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property malzemefiyat() As String
            Get
                Return ResourceManager.GetString("malzemefiyat", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property malzemekarti() As String
            Get
                Return ResourceManager.GetString("malzemekarti", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property okctablo() As String
            Get
                Return ResourceManager.GetString("okctablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property paytrans() As String
            Get
                Return ResourceManager.GetString("paytrans", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SERILOTN() As String
            Get
                Return ResourceManager.GetString("SERILOTN", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property shellparam() As String
            Get
                Return ResourceManager.GetString("shellparam", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property SLTRANS() As String
            Get
                Return ResourceManager.GetString("SLTRANS", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property sonfiyattablo() As String
            Get
                Return ResourceManager.GetString("sonfiyattablo", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property stlineex() As String
            Get
                Return ResourceManager.GetString("stlineex", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property stokdetay() As String
            Get
                Return ResourceManager.GetString("stokdetay", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property stokfis() As String
            Get
                Return ResourceManager.GetString("stokfis", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property stokfisexch() As String
            Get
                Return ResourceManager.GetString("stokfisexch", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property tirnak() As String
            Get
                Return ResourceManager.GetString("tirnak", resourceCulture)
            End Get
        End Property
        
        Friend ReadOnly Property vadesql() As String
            Get
                Return ResourceManager.GetString("vadesql", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
