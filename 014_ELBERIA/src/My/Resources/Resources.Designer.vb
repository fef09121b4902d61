Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Public Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ELBERIA.Resources", GetType(Resources).Assembly)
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
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Cerca una risorsa localizzata di tipo System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property BancheDati_32_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("BancheDati_32_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  Cerca una risorsa localizzata di tipo System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property RalriDex() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("RalriDex", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property create_index_prontuario_sql() As String
            Get
                Return ResourceManager.GetString("create_index_prontuario_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property defaultDbPassword() As String
            Get
                Return ResourceManager.GetString("defaultDbPassword", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Cerca una risorsa localizzata di tipo System.Drawing.Bitmap.
        '''</summary>
        Public ReadOnly Property ServerConnectError_32x32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("ServerConnectError_32x32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        Public ReadOnly Property test() As String
            Get
                Return ResourceManager.GetString("test", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_10_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_10_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_11_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_11_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_12_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_12_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_13_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_13_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_2_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_2_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_3_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_3_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_4_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_4_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_5_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_5_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_6_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_6_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_7_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_7_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_8_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_8_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_table_to_version_9_sql() As String
            Get
                Return ResourceManager.GetString("update_table_to_version_9_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_10_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_10_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_100_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_100_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_101_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_101_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_102_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_102_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_103_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_103_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_104_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_104_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_105_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_105_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_106_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_106_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_107_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_107_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_108_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_108_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_109_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_109_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_11_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_11_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_110_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_110_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_111_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_111_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_112_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_112_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_12_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_12_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_13_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_13_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_15_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_15_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_16_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_16_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_17_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_17_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_18_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_18_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_19_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_19_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_20_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_20_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_21_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_21_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_22_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_22_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_23_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_23_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_24_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_24_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_25_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_25_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_26_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_26_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_27_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_27_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_28_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_28_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_29_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_29_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_30_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_30_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_31_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_31_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_32_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_32_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_33_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_33_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_34_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_34_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_35_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_35_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_36_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_36_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_37_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_37_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_38_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_38_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_39_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_39_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_4_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_4_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_40_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_40_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_41_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_41_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_42_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_42_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_43_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_43_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_45_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_45_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_46_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_46_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_47_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_47_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_48_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_48_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_49_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_49_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_5_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_5_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_50_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_50_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_51_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_51_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_52_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_52_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_53_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_53_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_54_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_54_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_55_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_55_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_56_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_56_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_57_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_57_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_58_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_58_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_59_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_59_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_6_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_6_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_60_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_60_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_61_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_61_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_62_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_62_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_63_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_63_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_64_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_64_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_65_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_65_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_66_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_66_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_67_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_67_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_68_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_68_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_69_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_69_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_7_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_7_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_70_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_70_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_71_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_71_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_72_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_72_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_73_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_73_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_74_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_74_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_75_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_75_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_76_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_76_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_77_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_77_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_78_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_78_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_79_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_79_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_8_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_8_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_80_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_80_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_81_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_81_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_82_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_82_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_83_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_83_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_84_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_84_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_85_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_85_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_86_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_86_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_87_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_87_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_88_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_88_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_89_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_89_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_9_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_9_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_90_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_90_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_91_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_91_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_92_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_92_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_93_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_93_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_94_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_94_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_95_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_95_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_96_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_96_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_97_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_97_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_98_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_98_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property update_to_version_99_sql() As String
            Get
                Return ResourceManager.GetString("update_to_version_99_sql", resourceCulture)
            End Get
        End Property
        
        Public ReadOnly Property URL_GetUrlDownload_BancheDati() As String
            Get
                Return ResourceManager.GetString("URL_GetUrlDownload_BancheDati", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
