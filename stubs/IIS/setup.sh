#!/bin/sh
# Set-up of the IIS stand-in (stands in for installing IIS on this machine):
# - the registry value HKLM\Software\Microsoft\InetStp\MajorVersion that BISUP's cCom.IsIIS7
#   reads (Mono keeps HKLM in files under /etc/mono/registry; $IIS_MAJOR_VERSION, default 7:
#   7 and above makes BISUP use Microsoft.Web.Administration, below 7 the IISManager metabase);
# - when missing, the configuration file of the stand-in ($IIS_CONFIG, default
#   ~/.local/share/IIS/applicationHost.config) with IIS's "Default Web Site" and DefaultAppPool.
set -e
major="${IIS_MAJOR_VERSION:-7}"
csharp -e "var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(@\"Software\\Microsoft\\InetStp\"); k.SetValue(\"MajorVersion\", $major); k.Close();"

config="${IIS_CONFIG:-$HOME/.local/share/IIS/applicationHost.config}"
if [ ! -f "$config" ]; then
  mkdir -p "$(dirname "$config")"
  cat > "$config" <<'XML'
<configuration>
  <system.applicationHost>
    <applicationPools>
      <add name="DefaultAppPool" managedRuntimeVersion="v2.0" autoStart="true" />
    </applicationPools>
    <sites>
      <site name="Default Web Site" id="1">
        <application path="/" applicationPool="DefaultAppPool">
          <virtualDirectory path="/" physicalPath="/var/www/html" />
        </application>
        <bindings>
          <binding protocol="http" bindingInformation="*:80:" />
        </bindings>
      </site>
    </sites>
  </system.applicationHost>
</configuration>
XML
fi
echo "IIS stand-in: MajorVersion $major, configuration $config"
