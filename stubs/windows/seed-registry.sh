#!/bin/sh
# Stands in for Windows' registry value "Common Startup" (the all-users Startup folder) under
# HKLM\SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\User Shell Folders, which
# TabFormUpgrade reads while it is built: writes it into Mono's machine registry
# ($MONO_REGISTRY_PATH, else /etc/mono/registry). Usage: seed-registry.sh [folder] (default ./Startup)
set -e
dir=$(realpath -m "${1:-Startup}")
key="${MONO_REGISTRY_PATH:-/etc/mono/registry}/LocalMachine/software/microsoft/windows/currentversion/explorer/user shell folders"
mkdir -p "$key" "$dir"
printf '<values>\n<value name="Common Startup"\ntype="string">%s</value>\n</values>\n' "$dir" > "$key/values.xml"
