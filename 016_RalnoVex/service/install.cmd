#!/bin/sh
# Installs RalnoVexProcessService as a service: "sc create RalnoVexProcessService binPath= <this folder>/RalnoVexProcessService.exe".
# The service manager here is the stand-in stubs/ServiceProcess: a service is the file <name>.service in its folder.
d="${SERVICE_MANAGER_DIR:-${XDG_DATA_HOME:-$HOME/.local/share}/ServiceManager}"
mkdir -p "$d" && echo "$(cd "$(dirname "$0")" && pwd)/RalnoVexProcessService.exe" > "$d/RalnoVexProcessService.service"
