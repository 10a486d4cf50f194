#!/bin/sh
# Uninstalls the service BELVIFENExamService: "sc delete BELVIFENExamService" (stand-in stubs/ServiceProcess, see install.cmd).
d="${SERVICE_MANAGER_DIR:-${XDG_DATA_HOME:-$HOME/.local/share}/ServiceManager}"
rm -f "$d/BELVIFENExamService.service"
