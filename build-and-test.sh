#!/usr/bin/env bash
# Builds everything and runs all tests. Run as root with iproute2, it also runs the find test:
# the controller stand-in answers the UDP find from a network namespace of its own (the program
# binds UDP port 4545 itself), reached over a veth pair with addresses chosen here. Nothing
# leaves this machine.
set -e
cd "$(dirname "$0")"
dotnet build ZenroRoFensavan.slnx
if [ "$(id -u)" = 0 ] && command -v ip >/dev/null; then
  ns=fensavan-find host=10.254.45.1 standin=10.254.45.2
  ip netns del $ns 2>/dev/null || true
  ip link del fvfind0 2>/dev/null || true
  ip netns add $ns
  ip link add fvfind0 type veth peer name fvfind1
  ip link set fvfind1 netns $ns
  ip addr add $host/30 dev fvfind0
  ip link set fvfind0 up
  ip netns exec $ns ip addr add $standin/30 dev fvfind1
  ip netns exec $ns ip link set fvfind1 up
  ip netns exec $ns ip link set lo up
  log=$(mktemp)
  ip netns exec $ns dotnet stubs/QualifierStandIn/bin/Debug/net10.0/QualifierStandIn.dll --port 4545 --find $standin </dev/null >"$log" 2>&1 &
  pid=$!
  trap 'kill $pid 2>/dev/null; ip netns del '$ns'; ip link del fvfind0 2>/dev/null; rm -f '"$log" EXIT
  for i in $(seq 50); do grep -q "find on udp" "$log" && break; sleep 0.2; done
  export FENSAVAN_FIND_ADDRESS=$standin
fi
dotnet test ZenroRoFensavan.slnx --no-build
