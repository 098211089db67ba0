#!/usr/bin/env bash
# Stands in for the Active Directory domain controller: starts or stops Debian's slapd with the
# AD-like schema and seed of stubs/slapd/ on 127.0.0.1:3890, its
# database in a temporary folder that each start makes anew.
# Usage: stubs/slapd.sh start|stop
set -u
stub=$(cd "$(dirname "$0")/slapd" && pwd)
dir=${SLAPD_DIR:-$(dirname "$(mktemp -u)")/selravik-slapd}
port=3890
stop() {
  if [ -f "$dir/slapd.pid" ]; then kill "$(cat "$dir/slapd.pid")" 2>/dev/null; else pkill -f "^slapd -h ldap://127.0.0.1:$port/ -f $dir/slapd.conf\$"; fi
  for _ in $(seq 50); do ldapsearch -x -H "ldap://127.0.0.1:$port/" -b "" -s base >/dev/null 2>&1 || break; sleep 0.1; done
  rm -rf "$dir"
}
exec 9>"$dir.lock"; flock -w 20 9   # one start or stop at a time (slapd itself does not keep fd 9)
case "${1:-}" in
  start)
    stop
    mkdir -p "$dir/db"
    sed -e "s|@STUB@|$stub|g" -e "s|@DIR@|$dir|g" "$stub/slapd.conf" > "$dir/slapd.conf"
    slapadd -q -f "$dir/slapd.conf" -l "$stub/seed.ldif" || exit 1
    slapd -h "ldap://127.0.0.1:$port/" -f "$dir/slapd.conf" 9>&- || exit 1
    for _ in $(seq 50); do ldapsearch -x -H "ldap://127.0.0.1:$port/" -b "" -s base >/dev/null 2>&1 && exit 0; sleep 0.1; done
    echo "slapd did not answer on port $port" >&2; exit 1 ;;
  stop) stop ;;
  *) echo "usage: $0 start|stop" >&2; exit 2 ;;
esac
