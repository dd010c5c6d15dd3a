Namespace My.Resources

    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Friend Module UnityResource

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("BrataLix.UnityResource", GetType(UnityResource).Assembly)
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

        Friend ReadOnly Property _alarm_manager() As String
            Get
                Return ResourceManager.GetString("_alarm_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _alarm_manager_top() As String
            Get
                Return ResourceManager.GetString("_alarm_manager_top", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _door_control() As String
            Get
                Return ResourceManager.GetString("_door_control", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _email() As String
            Get
                Return ResourceManager.GetString("_email", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _event_manager() As String
            Get
                Return ResourceManager.GetString("_event_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property _vcard_event() As String
            Get
                Return ResourceManager.GetString("_vcard_event", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property about() As String
            Get
                Return ResourceManager.GetString("about", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property access_level_list() As String
            Get
                Return ResourceManager.GetString("access_level_list", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property access_levels() As String
            Get
                Return ResourceManager.GetString("access_levels", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property acrgs() As String
            Get
                Return ResourceManager.GetString("acrgs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property add_controller() As String
            Get
                Return ResourceManager.GetString("add_controller", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property add_driver() As String
            Get
                Return ResourceManager.GetString("add_driver", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property add_sub_controller() As String
            Get
                Return ResourceManager.GetString("add_sub_controller", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarm_ack() As String
            Get
                Return ResourceManager.GetString("alarm_ack", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarm_manager() As String
            Get
                Return ResourceManager.GetString("alarm_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarm_manager_table() As String
            Get
                Return ResourceManager.GetString("alarm_manager_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarm_manager_top() As String
            Get
                Return ResourceManager.GetString("alarm_manager_top", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property alarms_pending() As String
            Get
                Return ResourceManager.GetString("alarms_pending", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property anti_passback() As String
            Get
                Return ResourceManager.GetString("anti_passback", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_check_token() As String
            Get
                Return ResourceManager.GetString("api_check_token", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_controller_commands() As String
            Get
                Return ResourceManager.GetString("api_controller_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_credential_delete() As String
            Get
                Return ResourceManager.GetString("api_credential_delete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_credential_save() As String
            Get
                Return ResourceManager.GetString("api_credential_save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_device_commands() As String
            Get
                Return ResourceManager.GetString("api_device_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_device_save() As String
            Get
                Return ResourceManager.GetString("api_device_save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_download_cancel() As String
            Get
                Return ResourceManager.GetString("api_download_cancel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_downloading() As String
            Get
                Return ResourceManager.GetString("api_downloading", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_driver_commands() As String
            Get
                Return ResourceManager.GetString("api_driver_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_gen_devlist() As String
            Get
                Return ResourceManager.GetString("api_gen_devlist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_gen_readerlist() As String
            Get
                Return ResourceManager.GetString("api_gen_readerlist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_alarms() As String
            Get
                Return ResourceManager.GetString("api_get_alarms", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_credential() As String
            Get
                Return ResourceManager.GetString("api_get_credential", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_device_status() As String
            Get
                Return ResourceManager.GetString("api_get_device_status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_events() As String
            Get
                Return ResourceManager.GetString("api_get_events", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_personnel() As String
            Get
                Return ResourceManager.GetString("api_get_personnel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_personnel_access_levels() As String
            Get
                Return ResourceManager.GetString("api_get_personnel_access_levels", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_personnel_history() As String
            Get
                Return ResourceManager.GetString("api_get_personnel_history", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_personnel_templates() As String
            Get
                Return ResourceManager.GetString("api_get_personnel_templates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_get_token() As String
            Get
                Return ResourceManager.GetString("api_get_token", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_index() As String
            Get
                Return ResourceManager.GetString("api_index", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_navbar() As String
            Get
                Return ResourceManager.GetString("api_navbar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_personnel_acl_save() As String
            Get
                Return ResourceManager.GetString("api_personnel_acl_save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_personnel_delete() As String
            Get
                Return ResourceManager.GetString("api_personnel_delete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_personnel_save() As String
            Get
                Return ResourceManager.GetString("api_personnel_save", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_reader_mode() As String
            Get
                Return ResourceManager.GetString("api_reader_mode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_reset_anti_passback() As String
            Get
                Return ResourceManager.GetString("api_reset_anti_passback", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_sidebar() As String
            Get
                Return ResourceManager.GetString("api_sidebar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property api_user_checkin() As String
            Get
                Return ResourceManager.GetString("api_user_checkin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property attendance_criteria() As String
            Get
                Return ResourceManager.GetString("attendance_criteria", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property attendance_table() As String
            Get
                Return ResourceManager.GetString("attendance_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property badge_designer() As String
            Get
                Return ResourceManager.GetString("badge_designer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property badge_preview() As String
            Get
                Return ResourceManager.GetString("badge_preview", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property card_formats() As String
            Get
                Return ResourceManager.GetString("card_formats", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property card_formats_assa() As String
            Get
                Return ResourceManager.GetString("card_formats_assa", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property chat() As String
            Get
                Return ResourceManager.GetString("chat", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property chat_bubble1() As String
            Get
                Return ResourceManager.GetString("chat_bubble1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property chat_bubble2() As String
            Get
                Return ResourceManager.GetString("chat_bubble2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property chatbot() As String
            Get
                Return ResourceManager.GetString("chatbot", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property checkin() As String
            Get
                Return ResourceManager.GetString("checkin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property companies() As String
            Get
                Return ResourceManager.GetString("companies", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property controller_commands() As String
            Get
                Return ResourceManager.GetString("controller_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property controller_groups() As String
            Get
                Return ResourceManager.GetString("controller_groups", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property cp_commands() As String
            Get
                Return ResourceManager.GetString("cp_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property credential() As String
            Get
                Return ResourceManager.GetString("credential", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property custom_cmds() As String
            Get
                Return ResourceManager.GetString("custom_cmds", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property custom_commands() As String
            Get
                Return ResourceManager.GetString("custom_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property custom_commands_admin() As String
            Get
                Return ResourceManager.GetString("custom_commands_admin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property custom_field() As String
            Get
                Return ResourceManager.GetString("custom_field", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property custom_fields() As String
            Get
                Return ResourceManager.GetString("custom_fields", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property cybersecurity() As String
            Get
                Return ResourceManager.GetString("cybersecurity", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property daily_traffic() As String
            Get
                Return ResourceManager.GetString("daily_traffic", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_chart_agd7() As String
            Get
                Return ResourceManager.GetString("dash_chart_agd7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_cyber() As String
            Get
                Return ResourceManager.GetString("dash_cyber", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_frame() As String
            Get
                Return ResourceManager.GetString("dash_frame", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_framei() As String
            Get
                Return ResourceManager.GetString("dash_framei", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_person() As String
            Get
                Return ResourceManager.GetString("dash_person", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_personnel() As String
            Get
                Return ResourceManager.GetString("dash_personnel", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_server() As String
            Get
                Return ResourceManager.GetString("dash_server", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dash_today() As String
            Get
                Return ResourceManager.GetString("dash_today", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property dashboard() As String
            Get
                Return ResourceManager.GetString("dashboard", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property data_import() As String
            Get
                Return ResourceManager.GetString("data_import", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property day_scheduling() As String
            Get
                Return ResourceManager.GetString("day_scheduling", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property debug() As String
            Get
                Return ResourceManager.GetString("debug", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property departments() As String
            Get
                Return ResourceManager.GetString("departments", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property device_specific_logging() As String
            Get
                Return ResourceManager.GetString("device_specific_logging", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property door_control() As String
            Get
                Return ResourceManager.GetString("door_control", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property door_definitions() As String
            Get
                Return ResourceManager.GetString("door_definitions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property download_manager() As String
            Get
                Return ResourceManager.GetString("download_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property download_status() As String
            Get
                Return ResourceManager.GetString("download_status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property elevator_definitions() As String
            Get
                Return ResourceManager.GetString("elevator_definitions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property email_notify() As String
            Get
                Return ResourceManager.GetString("email_notify", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property email_settings() As String
            Get
                Return ResourceManager.GetString("email_settings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property email_template() As String
            Get
                Return ResourceManager.GetString("email_template", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property event_info() As String
            Get
                Return ResourceManager.GetString("event_info", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property event_manager() As String
            Get
                Return ResourceManager.GetString("event_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property event_manager_photo() As String
            Get
                Return ResourceManager.GetString("event_manager_photo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property event_manager_table() As String
            Get
                Return ResourceManager.GetString("event_manager_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property expired() As String
            Get
                Return ResourceManager.GetString("expired", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property fadein() As String
            Get
                Return ResourceManager.GetString("fadein", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property features_fixes() As String
            Get
                Return ResourceManager.GetString("features_fixes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property floor_groups() As String
            Get
                Return ResourceManager.GetString("floor_groups", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property footer() As String
            Get
                Return ResourceManager.GetString("footer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property game() As String
            Get
                Return ResourceManager.GetString("game", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property graphic_maps() As String
            Get
                Return ResourceManager.GetString("graphic_maps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property graphic_maps_admin() As String
            Get
                Return ResourceManager.GetString("graphic_maps_admin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property guest_pass() As String
            Get
                Return ResourceManager.GetString("guest_pass", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hardware_manager() As String
            Get
                Return ResourceManager.GetString("hardware_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_charts() As String
            Get
                Return ResourceManager.GetString("hdr_charts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_components() As String
            Get
                Return ResourceManager.GetString("hdr_components", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_core_js() As String
            Get
                Return ResourceManager.GetString("hdr_core_js", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_fabric() As String
            Get
                Return ResourceManager.GetString("hdr_fabric", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_global_style_sheet() As String
            Get
                Return ResourceManager.GetString("hdr_global_style_sheet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_notes() As String
            Get
                Return ResourceManager.GetString("hdr_notes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hdr_webcam() As String
            Get
                Return ResourceManager.GetString("hdr_webcam", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property help() As String
            Get
                Return ResourceManager.GetString("help", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property holiday_record() As String
            Get
                Return ResourceManager.GetString("holiday_record", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property holidays() As String
            Get
                Return ResourceManager.GetString("holidays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property hw_tree() As String
            Get
                Return ResourceManager.GetString("hw_tree", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property icons() As String
            Get
                Return ResourceManager.GetString("icons", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property index() As String
            Get
                Return ResourceManager.GetString("index", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property index_() As String
            Get
                Return ResourceManager.GetString("index_", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property index_limitless() As String
            Get
                Return ResourceManager.GetString("index_limitless", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property license_info() As String
            Get
                Return ResourceManager.GetString("license_info", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property lists() As String
            Get
                Return ResourceManager.GetString("lists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property loading() As String
            Get
                Return ResourceManager.GetString("loading", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property loading_blank() As String
            Get
                Return ResourceManager.GetString("loading_blank", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property loading_diu() As String
            Get
                Return ResourceManager.GetString("loading_diu", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property log_manager() As String
            Get
                Return ResourceManager.GetString("log_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property login_password_recover() As String
            Get
                Return ResourceManager.GetString("login_password_recover", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logoff() As String
            Get
                Return ResourceManager.GetString("logoff", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logon() As String
            Get
                Return ResourceManager.GetString("logon", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logon_error() As String
            Get
                Return ResourceManager.GetString("logon_error", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logon_google() As String
            Get
                Return ResourceManager.GetString("logon_google", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logon_sso() As String
            Get
                Return ResourceManager.GetString("logon_sso", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logon_sso2() As String
            Get
                Return ResourceManager.GetString("logon_sso2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logout() As String
            Get
                Return ResourceManager.GetString("logout", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property logs() As String
            Get
                Return ResourceManager.GetString("logs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property m_event_manager() As String
            Get
                Return ResourceManager.GetString("m_event_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property m_event_manager_table() As String
            Get
                Return ResourceManager.GetString("m_event_manager_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property m_logon() As String
            Get
                Return ResourceManager.GetString("m_logon", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property m_start() As String
            Get
                Return ResourceManager.GetString("m_start", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property m_start1() As String
            Get
                Return ResourceManager.GetString("m_start1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property macros() As String
            Get
                Return ResourceManager.GetString("macros", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property message_box() As String
            Get
                Return ResourceManager.GetString("message_box", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property mp_commands() As String
            Get
                Return ResourceManager.GetString("mp_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property navbar() As String
            Get
                Return ResourceManager.GetString("navbar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property oauth() As String
            Get
                Return ResourceManager.GetString("oauth", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property occ_tree() As String
            Get
                Return ResourceManager.GetString("occ_tree", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property occupancy() As String
            Get
                Return ResourceManager.GetString("occupancy", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property occupancy_config() As String
            Get
                Return ResourceManager.GetString("occupancy_config", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property password_change() As String
            Get
                Return ResourceManager.GetString("password_change", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property permissions() As String
            Get
                Return ResourceManager.GetString("permissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_check_in_out() As String
            Get
                Return ResourceManager.GetString("personnel_check_in_out", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_filter_custom() As String
            Get
                Return ResourceManager.GetString("personnel_filter_custom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_filter_standard() As String
            Get
                Return ResourceManager.GetString("personnel_filter_standard", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_list() As String
            Get
                Return ResourceManager.GetString("personnel_list", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_manager() As String
            Get
                Return ResourceManager.GetString("personnel_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_manager_acl() As String
            Get
                Return ResourceManager.GetString("personnel_manager_acl", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_manager_list() As String
            Get
                Return ResourceManager.GetString("personnel_manager_list", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_manager_list_only() As String
            Get
                Return ResourceManager.GetString("personnel_manager_list_only", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_manager_modal() As String
            Get
                Return ResourceManager.GetString("personnel_manager_modal", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_manager2() As String
            Get
                Return ResourceManager.GetString("personnel_manager2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_occ() As String
            Get
                Return ResourceManager.GetString("personnel_occ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_ops() As String
            Get
                Return ResourceManager.GetString("personnel_ops", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_ops2() As String
            Get
                Return ResourceManager.GetString("personnel_ops2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_reader_access() As String
            Get
                Return ResourceManager.GetString("personnel_reader_access", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property personnel_templates() As String
            Get
                Return ResourceManager.GetString("personnel_templates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_acl_edit() As String
            Get
                Return ResourceManager.GetString("pm_acl_edit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_acl_edit2() As String
            Get
                Return ResourceManager.GetString("pm_acl_edit2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_acl_edit3() As String
            Get
                Return ResourceManager.GetString("pm_acl_edit3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_card_type() As String
            Get
                Return ResourceManager.GetString("pm_card_type", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_footer_grid() As String
            Get
                Return ResourceManager.GetString("pm_footer_grid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_footer_table() As String
            Get
                Return ResourceManager.GetString("pm_footer_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_header_grid() As String
            Get
                Return ResourceManager.GetString("pm_header_grid", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_header_table() As String
            Get
                Return ResourceManager.GetString("pm_header_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_photo() As String
            Get
                Return ResourceManager.GetString("pm_photo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_photo_cam() As String
            Get
                Return ResourceManager.GetString("pm_photo_cam", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_photo_edit() As String
            Get
                Return ResourceManager.GetString("pm_photo_edit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property pm_sig_edit() As String
            Get
                Return ResourceManager.GetString("pm_sig_edit", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property point_status_table() As String
            Get
                Return ResourceManager.GetString("point_status_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property preview_data() As String
            Get
                Return ResourceManager.GetString("preview_data", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property profile_editor() As String
            Get
                Return ResourceManager.GetString("profile_editor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property properties() As String
            Get
                Return ResourceManager.GetString("properties", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ptz() As String
            Get
                Return ResourceManager.GetString("ptz", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property reader_functions() As String
            Get
                Return ResourceManager.GetString("reader_functions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property reader_modes() As String
            Get
                Return ResourceManager.GetString("reader_modes", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property region_list() As String
            Get
                Return ResourceManager.GetString("region_list", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_manager_audits() As String
            Get
                Return ResourceManager.GetString("report_manager_audits", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_manager_credentials() As String
            Get
                Return ResourceManager.GetString("report_manager_credentials", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_manager_history() As String
            Get
                Return ResourceManager.GetString("report_manager_history", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_manager_readers() As String
            Get
                Return ResourceManager.GetString("report_manager_readers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_manager_region() As String
            Get
                Return ResourceManager.GetString("report_manager_region", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_preview() As String
            Get
                Return ResourceManager.GetString("report_preview", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property report_table() As String
            Get
                Return ResourceManager.GetString("report_table", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property retrieving() As String
            Get
                Return ResourceManager.GetString("retrieving", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property retrieving_attendance() As String
            Get
                Return ResourceManager.GetString("retrieving_attendance", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property retrieving_pdf() As String
            Get
                Return ResourceManager.GetString("retrieving_pdf", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property retrieving_personnel_list() As String
            Get
                Return ResourceManager.GetString("retrieving_personnel_list", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property retrieving_rep() As String
            Get
                Return ResourceManager.GetString("retrieving_rep", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sa_commands() As String
            Get
                Return ResourceManager.GetString("sa_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property salarms() As String
            Get
                Return ResourceManager.GetString("salarms", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property saving() As String
            Get
                Return ResourceManager.GetString("saving", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property saving_trigger_template() As String
            Get
                Return ResourceManager.GetString("saving_trigger_template", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sdate() As String
            Get
                Return ResourceManager.GetString("sdate", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sdriverinfo() As String
            Get
                Return ResourceManager.GetString("sdriverinfo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property secured_areas() As String
            Get
                Return ResourceManager.GetString("secured_areas", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property secured_areas_admin() As String
            Get
                Return ResourceManager.GetString("secured_areas_admin", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property serverauth() As String
            Get
                Return ResourceManager.GetString("serverauth", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property servercer() As String
            Get
                Return ResourceManager.GetString("servercer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property servercer2() As String
            Get
                Return ResourceManager.GetString("servercer2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property serverhivecer() As String
            Get
                Return ResourceManager.GetString("serverhivecer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property serverhivecer2() As String
            Get
                Return ResourceManager.GetString("serverhivecer2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property serverhivekey() As String
            Get
                Return ResourceManager.GetString("serverhivekey", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property serverkey() As String
            Get
                Return ResourceManager.GetString("serverkey", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sidebar() As String
            Get
                Return ResourceManager.GetString("sidebar", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property sidebar_tutorial() As String
            Get
                Return ResourceManager.GetString("sidebar_tutorial", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property smalarms() As String
            Get
                Return ResourceManager.GetString("smalarms", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_commands() As String
            Get
                Return ResourceManager.GetString("status_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_controller() As String
            Get
                Return ResourceManager.GetString("status_controller", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_driver() As String
            Get
                Return ResourceManager.GetString("status_driver", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_hardware() As String
            Get
                Return ResourceManager.GetString("status_hardware", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property status_properties() As String
            Get
                Return ResourceManager.GetString("status_properties", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property system_configuration() As String
            Get
                Return ResourceManager.GetString("system_configuration", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property table_style() As String
            Get
                Return ResourceManager.GetString("table_style", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property test() As String
            Get
                Return ResourceManager.GetString("test", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property time_schedules() As String
            Get
                Return ResourceManager.GetString("time_schedules", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property time_schedules_status() As String
            Get
                Return ResourceManager.GetString("time_schedules_status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property titles() As String
            Get
                Return ResourceManager.GetString("titles", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property trigger_delete() As String
            Get
                Return ResourceManager.GetString("trigger_delete", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property trigger_templates() As String
            Get
                Return ResourceManager.GetString("trigger_templates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers() As String
            Get
                Return ResourceManager.GetString("triggers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_cmds() As String
            Get
                Return ResourceManager.GetString("triggers_cmds", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_macros() As String
            Get
                Return ResourceManager.GetString("triggers_macros", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_macros1() As String
            Get
                Return ResourceManager.GetString("triggers_macros1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_macros2() As String
            Get
                Return ResourceManager.GetString("triggers_macros2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_macros3() As String
            Get
                Return ResourceManager.GetString("triggers_macros3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_macros4() As String
            Get
                Return ResourceManager.GetString("triggers_macros4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property triggers_macros5() As String
            Get
                Return ResourceManager.GetString("triggers_macros5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ts_index() As String
            Get
                Return ResourceManager.GetString("ts_index", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ts_index1() As String
            Get
                Return ResourceManager.GetString("ts_index1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property tvars_status() As String
            Get
                Return ResourceManager.GetString("tvars_status", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property user() As String
            Get
                Return ResourceManager.GetString("user", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property users() As String
            Get
                Return ResourceManager.GetString("users", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard() As String
            Get
                Return ResourceManager.GetString("vcard", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_cnr() As String
            Get
                Return ResourceManager.GetString("vcard_cnr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_custom_commands() As String
            Get
                Return ResourceManager.GetString("vcard_custom_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_custom_sub_commands() As String
            Get
                Return ResourceManager.GetString("vcard_custom_sub_commands", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_download() As String
            Get
                Return ResourceManager.GetString("vcard_download", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_event() As String
            Get
                Return ResourceManager.GetString("vcard_event", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_holidays() As String
            Get
                Return ResourceManager.GetString("vcard_holidays", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_person() As String
            Get
                Return ResourceManager.GetString("vcard_person", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_simple() As String
            Get
                Return ResourceManager.GetString("vcard_simple", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_sub() As String
            Get
                Return ResourceManager.GetString("vcard_sub", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_sub_assa() As String
            Get
                Return ResourceManager.GetString("vcard_sub_assa", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_sub_elk() As String
            Get
                Return ResourceManager.GetString("vcard_sub_elk", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_tr() As String
            Get
                Return ResourceManager.GetString("vcard_tr", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_trigger() As String
            Get
                Return ResourceManager.GetString("vcard_trigger", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_trigger_vtx() As String
            Get
                Return ResourceManager.GetString("vcard_trigger_vtx", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_ts() As String
            Get
                Return ResourceManager.GetString("vcard_ts", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard_video() As String
            Get
                Return ResourceManager.GetString("vcard_video", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcard2() As String
            Get
                Return ResourceManager.GetString("vcard2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property vcmd() As String
            Get
                Return ResourceManager.GetString("vcmd", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video() As String
            Get
                Return ResourceManager.GetString("video", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_arcules() As String
            Get
                Return ResourceManager.GetString("video_arcules", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_demo() As String
            Get
                Return ResourceManager.GetString("video_demo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_manager() As String
            Get
                Return ResourceManager.GetString("video_manager", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_tutorials() As String
            Get
                Return ResourceManager.GetString("video_tutorials", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_vivotek() As String
            Get
                Return ResourceManager.GetString("video_vivotek", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_vortex() As String
            Get
                Return ResourceManager.GetString("video_vortex", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property video_wisenet() As String
            Get
                Return ResourceManager.GetString("video_wisenet", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property visitor() As String
            Get
                Return ResourceManager.GetString("visitor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property visitor_preview() As String
            Get
                Return ResourceManager.GetString("visitor_preview", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property visitor2() As String
            Get
                Return ResourceManager.GetString("visitor2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property watch_window() As String
            Get
                Return ResourceManager.GetString("watch_window", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
