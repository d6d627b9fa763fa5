#!/usr/bin/env bash
# Builds every part and runs every test against the stand-in hosts of stubs/hosts.sh, which it
# starts fresh and stops again. Ends with the line "N passed, N failed".
set -uo pipefail
cd "$(dirname "$0")"
dotnet build RALVEDORHubPush.slnx -v quiet -nologo || exit 1
stubs/hosts.sh start || exit 1
trap 'stubs/hosts.sh stop' EXIT
. "${RALVEDOR_RUN:-/tmp/ralvedor-run}/env"
# The runner copied beside the VB tests carries the service's stand-in settings as its config.
# A failing client test may leave a message box open under Xvfb; the time limit ends such a run.
runner=tests/RALVEDORHubPushService.Tests/bin/Debug/net48/xunit.console.exe
log=$(mktemp)
timeout 900 xvfb-run -a mono "$runner" tests/RALVEDORHubPush.Tests/bin/Debug/net48/RALVEDORHubPush.Tests.dll -parallel none 2>&1 | tee "$log"
timeout 900 mono "$runner" tests/RALVEDORHubPushService.Tests/bin/Debug/net48/RALVEDORHubPushService.Tests.dll -parallel none -appdomains denied 2>&1 | tee -a "$log"
total=$(grep -o 'Total: [0-9]*' "$log" | awk '{s += $2} END {print s + 0}')
failed=$(grep -o -E '(Errors|Failed): [0-9]*' "$log" | awk '{s += $2} END {print s + 0}')
runs=$(grep -c 'Total: ' "$log")
rm -f "$log"
echo "$((total - failed)) passed, $failed failed"
[ "$runs" -eq 2 ] && [ "$failed" -eq 0 ] && [ "$total" -gt 0 ]
