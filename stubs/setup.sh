#!/bin/sh
# Prepares this machine for the Windows parts it lacks (run as root):
# - installs the shutdown.exe stand-in as /Windows/System32/shutdown.exe;
# - seeds Mono's registry (HKLM in /etc/mono/registry) with what a Windows machine has and the service's
#   installer reads: two power schemes with the "allow wake timers" setting, and their default values
#   (AC and DC 0). Keys that already hold values are left as they are.
set -e
here=$(cd "$(dirname "$0")" && pwd)
mkdir -p /Windows/System32
install -m 755 "$here/shutdown.exe" /Windows/System32/shutdown.exe

# seed KEY AC DC: writes the two DWORD values of HKLM/KEY, the way Mono's registry stores them.
seed() {
  dir="/etc/mono/registry/LocalMachine/$(printf '%s' "$1" | tr 'A-Z' 'a-z')"
  [ -f "$dir/values.xml" ] && return 0
  mkdir -p "$dir"
  printf '<values>\n<value name="ACSettingIndex" type="int">%s</value>\n<value name="DCSettingIndex" type="int">%s</value>\n</values>\n' "$2" "$3" > "$dir/values.xml"
}
sleep_group=238C9FA8-0AAD-41ED-83F4-97BE242C8F20
wake_timers=BD3B718A-0680-4D9D-8AB2-E1D2B4AC806D
for scheme in 381B4222-F694-41F0-9685-FF5BB260DF2E 8C5E7FDA-E8BF-4A96-9A85-A6E23A8C635C; do
  seed "SYSTEM/CurrentControlSet/Control/Power/User/PowerSchemes/$scheme/$sleep_group/$wake_timers" 1 0
  seed "SYSTEM/CurrentControlSet/Control/Power/PowerSettings/$sleep_group/$wake_timers/DefaultPowerSchemeValues/$scheme" 0 0
done
