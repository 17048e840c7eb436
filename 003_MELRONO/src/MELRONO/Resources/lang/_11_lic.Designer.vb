Namespace MELRONO.Resources.lang
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Class _11_lic

        Private Shared resourceMan As Global.System.Resources.ResourceManager

        Private Shared resourceCulture As Global.System.Globalization.CultureInfo

        Friend Sub New()
            MyBase.New()
        End Sub

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("MELRONO.11_lic", GetType(_11_lic).Assembly)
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
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend Shared ReadOnly Property activate_license_key_de() As String
            Get
                Return ResourceManager.GetString("activate_license_key_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activate_license_key_en() As String
            Get
                Return ResourceManager.GetString("activate_license_key_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activate_license_key_es() As String
            Get
                Return ResourceManager.GetString("activate_license_key_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activate_license_key_fr() As String
            Get
                Return ResourceManager.GetString("activate_license_key_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activate_license_key_it() As String
            Get
                Return ResourceManager.GetString("activate_license_key_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activate_license_key_pt() As String
            Get
                Return ResourceManager.GetString("activate_license_key_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property activate_license_key_zh() As String
            Get
                Return ResourceManager.GetString("activate_license_key_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_de() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_en() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_es() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_fr() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_it() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_pt() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property ActivateBtn_zh() As String
            Get
                Return ResourceManager.GetString("ActivateBtn_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_de() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_en() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_es() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_fr() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_it() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_pt() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_CHECK_LICENCIA_zh() As String
            Get
                Return ResourceManager.GetString("B_CHECK_LICENCIA_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_de() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_en() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_es() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_fr() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_it() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_pt() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property B_ESTADO_LIC_zh() As String
            Get
                Return ResourceManager.GetString("B_ESTADO_LIC_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_de() As String
            Get
                Return ResourceManager.GetString("Button1_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_en() As String
            Get
                Return ResourceManager.GetString("Button1_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_es() As String
            Get
                Return ResourceManager.GetString("Button1_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_fr() As String
            Get
                Return ResourceManager.GetString("Button1_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_it() As String
            Get
                Return ResourceManager.GetString("Button1_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_pt() As String
            Get
                Return ResourceManager.GetString("Button1_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Button1_zh() As String
            Get
                Return ResourceManager.GetString("Button1_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_de() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_en() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_es() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_fr() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_it() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_pt() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property deactivate_license_key_zh() As String
            Get
                Return ResourceManager.GetString("deactivate_license_key_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_de() As String
            Get
                Return ResourceManager.GetString("details_license_key_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_en() As String
            Get
                Return ResourceManager.GetString("details_license_key_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_es() As String
            Get
                Return ResourceManager.GetString("details_license_key_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_fr() As String
            Get
                Return ResourceManager.GetString("details_license_key_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_it() As String
            Get
                Return ResourceManager.GetString("details_license_key_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_pt() As String
            Get
                Return ResourceManager.GetString("details_license_key_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property details_license_key_zh() As String
            Get
                Return ResourceManager.GetString("details_license_key_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_de() As String
            Get
                Return ResourceManager.GetString("GroupBox1_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_en() As String
            Get
                Return ResourceManager.GetString("GroupBox1_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_es() As String
            Get
                Return ResourceManager.GetString("GroupBox1_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_fr() As String
            Get
                Return ResourceManager.GetString("GroupBox1_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_it() As String
            Get
                Return ResourceManager.GetString("GroupBox1_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_pt() As String
            Get
                Return ResourceManager.GetString("GroupBox1_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox1_zh() As String
            Get
                Return ResourceManager.GetString("GroupBox1_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_de() As String
            Get
                Return ResourceManager.GetString("GroupBox3_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_en() As String
            Get
                Return ResourceManager.GetString("GroupBox3_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_es() As String
            Get
                Return ResourceManager.GetString("GroupBox3_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_fr() As String
            Get
                Return ResourceManager.GetString("GroupBox3_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_it() As String
            Get
                Return ResourceManager.GetString("GroupBox3_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_pt() As String
            Get
                Return ResourceManager.GetString("GroupBox3_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property GroupBox3_zh() As String
            Get
                Return ResourceManager.GetString("GroupBox3_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_de() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_en() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_es() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_fr() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_it() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_pt() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_activacion_app_id_zh() As String
            Get
                Return ResourceManager.GetString("h_activacion_app_id_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_de() As String
            Get
                Return ResourceManager.GetString("h_comprobar_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_en() As String
            Get
                Return ResourceManager.GetString("h_comprobar_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_es() As String
            Get
                Return ResourceManager.GetString("h_comprobar_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_fr() As String
            Get
                Return ResourceManager.GetString("h_comprobar_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_it() As String
            Get
                Return ResourceManager.GetString("h_comprobar_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_pt() As String
            Get
                Return ResourceManager.GetString("h_comprobar_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_comprobar_zh() As String
            Get
                Return ResourceManager.GetString("h_comprobar_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_de() As String
            Get
                Return ResourceManager.GetString("h_info_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_en() As String
            Get
                Return ResourceManager.GetString("h_info_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_es() As String
            Get
                Return ResourceManager.GetString("h_info_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_fr() As String
            Get
                Return ResourceManager.GetString("h_info_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_it() As String
            Get
                Return ResourceManager.GetString("h_info_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_pt() As String
            Get
                Return ResourceManager.GetString("h_info_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property h_info_zh() As String
            Get
                Return ResourceManager.GetString("h_info_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_de() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_en() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_es() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_fr() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_it() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_pt() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_activate_license_key_zh() As String
            Get
                Return ResourceManager.GetString("high_activate_license_key_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_de() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_en() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_es() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_fr() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_it() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_pt() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property high_deactivate_license_key_zh() As String
            Get
                Return ResourceManager.GetString("high_deactivate_license_key_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_de() As String
            Get
                Return ResourceManager.GetString("key_status_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_en() As String
            Get
                Return ResourceManager.GetString("key_status_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_es() As String
            Get
                Return ResourceManager.GetString("key_status_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_fr() As String
            Get
                Return ResourceManager.GetString("key_status_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_it() As String
            Get
                Return ResourceManager.GetString("key_status_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_pt() As String
            Get
                Return ResourceManager.GetString("key_status_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property key_status_zh() As String
            Get
                Return ResourceManager.GetString("key_status_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_de() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_en() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_es() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_fr() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_it() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_pt() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property l_clave_de_licencia_zh() As String
            Get
                Return ResourceManager.GetString("l_clave_de_licencia_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_de() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_en() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_es() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_fr() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_it() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_pt() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_mensaje_deberas_tener_zh() As String
            Get
                Return ResourceManager.GetString("L_mensaje_deberas_tener_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_de() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_en() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_es() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_fr() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_it() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_pt() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property L_tipo_licencia_zh() As String
            Get
                Return ResourceManager.GetString("L_tipo_licencia_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_de() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_en() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_es() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_fr() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_it() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_pt() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label_id_hardware_zh() As String
            Get
                Return ResourceManager.GetString("label_id_hardware_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_de() As String
            Get
                Return ResourceManager.GetString("label1_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_en() As String
            Get
                Return ResourceManager.GetString("label1_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_es() As String
            Get
                Return ResourceManager.GetString("label1_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_fr() As String
            Get
                Return ResourceManager.GetString("label1_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_it() As String
            Get
                Return ResourceManager.GetString("label1_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_pt() As String
            Get
                Return ResourceManager.GetString("label1_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label1_zh() As String
            Get
                Return ResourceManager.GetString("label1_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_de() As String
            Get
                Return ResourceManager.GetString("label4_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_en() As String
            Get
                Return ResourceManager.GetString("label4_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_es() As String
            Get
                Return ResourceManager.GetString("label4_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_fr() As String
            Get
                Return ResourceManager.GetString("label4_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_it() As String
            Get
                Return ResourceManager.GetString("label4_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_pt() As String
            Get
                Return ResourceManager.GetString("label4_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label4_zh() As String
            Get
                Return ResourceManager.GetString("label4_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_de() As String
            Get
                Return ResourceManager.GetString("label5_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_en() As String
            Get
                Return ResourceManager.GetString("label5_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_es() As String
            Get
                Return ResourceManager.GetString("label5_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_fr() As String
            Get
                Return ResourceManager.GetString("label5_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_it() As String
            Get
                Return ResourceManager.GetString("label5_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_pt() As String
            Get
                Return ResourceManager.GetString("label5_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property label5_zh() As String
            Get
                Return ResourceManager.GetString("label5_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_de() As String
            Get
                Return ResourceManager.GetString("Label7_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_en() As String
            Get
                Return ResourceManager.GetString("Label7_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_es() As String
            Get
                Return ResourceManager.GetString("Label7_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_fr() As String
            Get
                Return ResourceManager.GetString("Label7_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_it() As String
            Get
                Return ResourceManager.GetString("Label7_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_pt() As String
            Get
                Return ResourceManager.GetString("Label7_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property Label7_zh() As String
            Get
                Return ResourceManager.GetString("Label7_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_de() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_en() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_es() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_fr() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_it() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_pt() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property LinkLabel_Acuerdo_zh() As String
            Get
                Return ResourceManager.GetString("LinkLabel_Acuerdo_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_de() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_en() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_es() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_fr() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_it() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_pt() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property main_form_licenciamiento_zh() As String
            Get
                Return ResourceManager.GetString("main_form_licenciamiento_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_de() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_en() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_es() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_fr() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_it() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_pt() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property TransferLicenseBtn_zh() As String
            Get
                Return ResourceManager.GetString("TransferLicenseBtn_zh", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_de() As String
            Get
                Return ResourceManager.GetString("verify_license_key_de", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_en() As String
            Get
                Return ResourceManager.GetString("verify_license_key_en", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_es() As String
            Get
                Return ResourceManager.GetString("verify_license_key_es", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_fr() As String
            Get
                Return ResourceManager.GetString("verify_license_key_fr", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_it() As String
            Get
                Return ResourceManager.GetString("verify_license_key_it", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_pt() As String
            Get
                Return ResourceManager.GetString("verify_license_key_pt", resourceCulture)
            End Get
        End Property

        Friend Shared ReadOnly Property verify_license_key_zh() As String
            Get
                Return ResourceManager.GetString("verify_license_key_zh", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
