using System.CodeDom.Compiler;
using System.Configuration;
using System.Diagnostics;
using System.Runtime.CompilerServices;

namespace DATACONNECTION.Properties
{
    [CompilerGenerated]
    [GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    internal sealed class Settings : ApplicationSettingsBase
    {
        private static Settings defaultInstance = (Settings)Synchronized(new Settings());
        
        public static Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }
        
        [DebuggerNonUserCode]
        [UserScopedSetting]
        [DefaultSettingValue("True")]
        public bool isEnableStartUpCheck
        {
            get
            {
                return ((bool)(this["isEnableStartUpCheck"]));
            }
            set
            {
                this["isEnableStartUpCheck"] = value;
            }
        }
        
        [DebuggerNonUserCode]
        [DefaultSettingValue("")]
        [UserScopedSetting]
        public string DirectorySetting
        {
            get
            {
                return ((string)(this["DirectorySetting"]));
            }
            set
            {
                this["DirectorySetting"] = value;
            }
        }
        
        [DebuggerNonUserCode]
        [DefaultSettingValue("")]
        [UserScopedSetting]
        public string DirectoryMemory
        {
            get
            {
                return ((string)(this["DirectoryMemory"]));
            }
            set
            {
                this["DirectoryMemory"] = value;
            }
        }
        
        [DebuggerNonUserCode]
        [DefaultSettingValue("")]
        [UserScopedSetting]
        public string DirectoryImage
        {
            get
            {
                return ((string)(this["DirectoryImage"]));
            }
            set
            {
                this["DirectoryImage"] = value;
            }
        }
        
        [DebuggerNonUserCode]
        [DefaultSettingValue("")]
        [UserScopedSetting]
        public string DirectoryFirmware
        {
            get
            {
                return ((string)(this["DirectoryFirmware"]));
            }
            set
            {
                this["DirectoryFirmware"] = value;
            }
        }
    }
}
