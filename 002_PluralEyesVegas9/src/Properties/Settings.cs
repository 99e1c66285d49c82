/*
 * Holds seven per-user integer flags that the options dialog reads and writes, persisted through
 * the .NET application settings system. Each property reads and writes the base indexer under a
 * string key equal to its own name, so renaming a property without also renaming its key string
 * breaks the lookup. Values are stored as int and used as booleans, with 1 meaning on; the form
 * treats any value other than 1 as off. Changes stay in memory until Save is called.
 */
namespace PluralEyesVegas9.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "9.0.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        /// <summary>
        /// Synchronized wraps the instance so that access to the indexer is locked across threads,
        /// and every caller shares this one wrapped object through Default.
        /// </summary>
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        /// <summary>
        /// User scope makes the value writable at run time and saved per user. When no saved value
        /// exists, the default string "0" is converted to int.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int chronological {
            get {
                // The cast unboxes the stored object, so the setting's stored type must stay int
                // for this to succeed.
                return ((int)(this["chronological"]));
            }
            set {
                this["chronological"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int tryreallyhard {
            get {
                return ((int)(this["tryreallyhard"]));
            }
            set {
                this["tryreallyhard"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int usemarkers {
            get {
                return ((int)(this["usemarkers"]));
            }
            set {
                this["usemarkers"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int levelaudio {
            get {
                return ((int)(this["levelaudio"]));
            }
            set {
                this["levelaudio"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int noquantize {
            get {
                return ((int)(this["noquantize"]));
            }
            set {
                this["noquantize"] = value;
            }
        }
        
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("0")]
        public int correctdrift {
            get {
                return ((int)(this["correctdrift"]));
            }
            set {
                this["correctdrift"] = value;
            }
        }
        
        /// <summary>
        /// This is the only flag whose default is 1, so a fresh user starts with it on, which is
        /// also the value the form's reset button sets.
        /// </summary>
        [global::System.Configuration.UserScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public int useMultiprocessing {
            get {
                return ((int)(this["useMultiprocessing"]));
            }
            set {
                this["useMultiprocessing"] = value;
            }
        }
    }
}
