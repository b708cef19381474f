#!/usr/bin/env bash
# Builds the whole solution and runs every test (as root). The tests run inside a network namespace of
# their own, joined by a veth pair to a second one where two board stand-ins answer the discovery and
# reset broadcasts, so that no broadcast leaves the machine. Both namespaces are removed at the end.
set -euo pipefail
cd "$(dirname "$0")"
command -v ip >/dev/null || { apt-get update -qq && apt-get install -y -qq iproute2 >/dev/null; }
dotnet build FpgaLibraries.slnx -v q -clp:ErrorsOnly
tests=pmp-tests boards=pmp-boards
cleanup() {
  ip netns pids $boards 2>/dev/null | xargs -r kill 2>/dev/null || true
  ip netns del $tests 2>/dev/null || true
  ip netns del $boards 2>/dev/null || true
}
cleanup
trap cleanup EXIT
ip netns add $tests
ip netns add $boards
ip link add veth-tests netns $tests type veth peer name veth-boards netns $boards
ip -n $tests addr add 192.168.77.1/24 dev veth-tests
ip -n $boards addr add 192.168.77.2/24 dev veth-boards
ip -n $boards addr add 192.168.77.3/24 dev veth-boards
for ns in $tests $boards; do ip -n $ns link set lo up; done
ip -n $tests link set veth-tests up
ip -n $boards link set veth-boards up
ip -n $tests route add default dev veth-tests
# address,tcp-port,udp-port,serial of each board stand-in
stand_ins="192.168.77.2,9762,6234,0102030405060708 192.168.77.3,9800,6300,A1B2C3D4E5F60718"
for b in $stand_ins; do
  ip netns exec $boards dotnet stubs/BoardStandIn/bin/Debug/net10.0/BoardStandIn.dll ${b//,/ } >/dev/null &
done
for _ in $(seq 50); do
  [ "$(ip netns exec $boards ss -Hltn | wc -l)" -ge 2 ] && break
  sleep 0.2
done
log=$(mktemp)
ip netns exec $tests env PMP_TEST_BOARDS="$stand_ins" dotnet test FpgaLibraries.slnx --no-build | tee "$log"
grep -oE 'Failed: +[0-9]+, Passed: +[0-9]+' "$log" | awk '{f += $2; p += $4} END {printf "Tests: %d passed, %d failed\n", p, f}'
rm -f "$log"
