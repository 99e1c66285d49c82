namespace PluralEyesEdius.Properties {
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0")]
    [global::System.ComponentModel.DesignerAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsDesigner.SettingsDesigner" +
        ", Microsoft.VisualStudio.Editors, Version=10.0.0.0, Culture=neutral, PublicKeyT" +
        "oken=b03f5f7f11d50a3a")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {

        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default {
            get {
                return defaultInstance;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool LevelAudio {
            get {
                return ((bool)(this["LevelAudio"]));
            }
            set {
                this["LevelAudio"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool PreserveOrder {
            get {
                return ((bool)(this["PreserveOrder"]));
            }
            set {
                this["PreserveOrder"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool UseMediaMarkers {
            get {
                return ((bool)(this["UseMediaMarkers"]));
            }
            set {
                this["UseMediaMarkers"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool TryReallyHard {
            get {
                return ((bool)(this["TryReallyHard"]));
            }
            set {
                this["TryReallyHard"] = value;
            }
        }

        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool ReplaceAudio {
            get {
                return ((bool)(this["ReplaceAudio"]));
            }
            set {
                this["ReplaceAudio"] = value;
            }
        }
    }
}
