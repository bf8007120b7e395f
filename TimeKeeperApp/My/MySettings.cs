using System.Configuration;

namespace TimeKeeperApp.My {
    
    // Mono gives a user-scoped setting its default value unless a user.config holds it, and does not
    // read the exe.config's userSettings section, where the installer writes Rep_ConnectionString
    // (BISUP/cCom.vb CorrectETLConfig): the values of that section are taken here.
    internal sealed partial class MySettings {
        
        protected override void OnSettingsLoaded(object sender, SettingsLoadedEventArgs e) {
            base.OnSettingsLoaded(sender, e);
            ClientSettingsSection section = ConfigurationManager.GetSection("userSettings/TimeKeeperApp.My.MySettings") as ClientSettingsSection;
            if (section == null) return;
            foreach (SettingElement setting in section.Settings) {
                SettingsProperty property = Properties[setting.Name];
                if (property != null && object.Equals(this[setting.Name], property.DefaultValue) && setting.Value.ValueXml != null)
                    this[setting.Name] = setting.Value.ValueXml.InnerText;
            }
        }
    }
}
