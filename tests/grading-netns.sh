#!/usr/bin/env bash
# Runs the local grading server tests inside two network namespaces made here (root needed): the
# test host with the server in one, curl as the phone in the other, joined by a veth pair on
# 192.168.77.0/24. No other address is used. Usage: tests/grading-netns.sh TEST_OUTPUT_FOLDER
set -euo pipefail
out="$(cd "${1:?usage: grading-netns.sh TEST_OUTPUT_FOLDER}" && pwd)"
srv="omrsrv$$"; phone="omrphone$$"; srvlink="omrs$$"; phonelink="omrp$$"
cleanup() { ip netns del "$srv" 2>/dev/null || true; ip netns del "$phone" 2>/dev/null || true; }
trap cleanup EXIT

ip netns add "$srv"
ip netns add "$phone"
ip link add "$srvlink" type veth peer name "$phonelink"
ip link set "$srvlink" netns "$srv"
ip link set "$phonelink" netns "$phone"
ip -n "$srv" addr add 192.168.77.1/24 dev "$srvlink"
ip -n "$phone" addr add 192.168.77.2/24 dev "$phonelink"
# A second phone address outside the server's subnet, routed back, for the same-subnet rule.
ip -n "$phone" addr add 192.168.78.2/24 dev "$phonelink"
for link in "$srv:$srvlink" "$phone:$phonelink"; do
  ip -n "${link%%:*}" link set lo up
  ip -n "${link%%:*}" link set "${link#*:}" up
done
ip -n "$srv" route add 192.168.78.0/24 dev "$srvlink"

# tests/run may have pointed HOME at a fresh folder; the NuGet cache stays in the user's own home.
packages="${NUGET_PACKAGES:-$(getent passwd "$(id -u)" | cut -d: -f6)/.nuget/packages}"
mkdir -p "$HOME/.local/share"
OMR_PHONE_NETNS="$phone" ip netns exec "$srv" mono "$packages/xunit.runner.console/2.9.3/tools/net48/xunit.console.exe" \
  "$out/OMRSheetDesigner.Tests.dll" -class OMRSheetDesigner.GradingServerTests -parallel none -noshadow
