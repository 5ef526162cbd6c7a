Option Strict On
Option Explicit On

Namespace My

    ''' <summary>The command's user-scoped settings (My Project\Settings.settings), saved by My.Settings.Save().</summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property Use_Datasources() As Boolean
            Get
                Return CType(Me("Use_Datasources"), Boolean)
            End Get
            Set
                Me("Use_Datasources") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property Use_ABKontroll() As Boolean
            Get
                Return CType(Me("Use_ABKontroll"), Boolean)
            End Get
            Set
                Me("Use_ABKontroll") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property Use_ABKontrollLayers() As Boolean
            Get
                Return CType(Me("Use_ABKontrollLayers"), Boolean)
            End Get
            Set
                Me("Use_ABKontrollLayers") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property LogAll() As Boolean
            Get
                Return CType(Me("LogAll"), Boolean)
            End Get
            Set
                Me("LogAll") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property Datasource() As Decimal
            Get
                Return CType(Me("Datasource"), Decimal)
            End Get
            Set
                Me("Datasource") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("1")>
        Public Property Heightsource() As Decimal
            Get
                Return CType(Me("Heightsource"), Decimal)
            End Get
            Set
                Me("Heightsource") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("500")>
        Public Property Masschanges() As Decimal
            Get
                Return CType(Me("Masschanges"), Decimal)
            End Get
            Set
                Me("Masschanges") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("public.etak_id_seq")>
        Public Property Sequence() As String
            Get
                Return CType(Me("Sequence"), String)
            End Get
            Set
                Me("Sequence") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("andmeallikad")>
        Public Property Ds_table() As String
            Get
                Return CType(Me("Ds_table"), String)
            End Get
            Set
                Me("Ds_table") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("korgusallikad")>
        Public Property Hs_table() As String
            Get
                Return CType(Me("Hs_table"), String)
            End Get
            Set
                Me("Hs_table") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("nimi")>
        Public Property Ds_Table_Name_Field() As String
            Get
                Return CType(Me("Ds_Table_Name_Field"), String)
            End Get
            Set
                Me("Ds_Table_Name_Field") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("kood")>
        Public Property Ds_Table_Code_Field() As String
            Get
                Return CType(Me("Ds_Table_Code_Field"), String)
            End Get
            Set
                Me("Ds_Table_Code_Field") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Hs_Table_Code_Field() As String
            Get
                Return CType(Me("Hs_Table_Code_Field"), String)
            End Get
            Set
                Me("Hs_Table_Code_Field") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("kustutused")>
        Public Property Del_Table() As String
            Get
                Return CType(Me("Del_Table"), String)
            End Get
            Set
                Me("Del_Table") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ABK_Conffile() As String
            Get
                Return CType(Me("ABK_Conffile"), String)
            End Get
            Set
                Me("ABK_Conffile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("etak_id")>
        Public Property id_Fieldname() As String
            Get
                Return CType(Me("id_Fieldname"), String)
            End Get
            Set
                Me("id_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("korgusallikas")>
        Public Property hs_Fieldname() As String
            Get
                Return CType(Me("hs_Fieldname"), String)
            End Get
            Set
                Me("hs_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("andmeallikas")>
        Public Property ds_Fieldname() As String
            Get
                Return CType(Me("ds_Fieldname"), String)
            End Get
            Set
                Me("ds_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("geom_andmeallikas")>
        Public Property geomds_Fieldname() As String
            Get
                Return CType(Me("geomds_Fieldname"), String)
            End Get
            Set
                Me("geomds_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("looja")>
        Public Property creator_Fieldname() As String
            Get
                Return CType(Me("creator_Fieldname"), String)
            End Get
            Set
                Me("creator_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("loomisaeg")>
        Public Property creationtime_Fieldname() As String
            Get
                Return CType(Me("creationtime_Fieldname"), String)
            End Get
            Set
                Me("creationtime_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("muutja")>
        Public Property updater_Fieldname() As String
            Get
                Return CType(Me("updater_Fieldname"), String)
            End Get
            Set
                Me("updater_Fieldname") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("muutmisaeg")>
        Public Property updatetime_Fieldname() As String
            Get
                Return CType(Me("updatetime_Fieldname"), String)
            End Get
            Set
                Me("updatetime_Fieldname") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
