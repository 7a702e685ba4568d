#!/bin/sh
# Installs the Microsoft.PointOfService stand-in: sets InstallPath under
# HKEY_LOCAL_MACHINE\Software\POSfor.NET\Setup in Mono's registry, which CCReader asks for.
key=/etc/mono/registry/LocalMachine/software/posfor.net/setup
mkdir -p "$key"
printf '<values>\n<value name="InstallPath" type="string">%s</value>\n</values>\n' "$(cd "$(dirname "$0")" && pwd)" > "$key/values.xml"
