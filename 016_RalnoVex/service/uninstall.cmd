#!/bin/sh
# Uninstalls the service RalnoVexProcessService: "sc delete RalnoVexProcessService" (stand-in stubs/ServiceProcess, see install.cmd).
d="${SERVICE_MANAGER_DIR:-${XDG_DATA_HOME:-$HOME/.local/share}/ServiceManager}"
rm -f "$d/RalnoVexProcessService.service"
