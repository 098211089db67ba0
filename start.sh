#!/usr/bin/env bash
# Starts the program: the stand-ins (SQL Server over PostgreSQL, slapd for Active Directory, the SCCM
# site's WMI seed), then the web server stand-in serving the web root on 127.0.0.1. Settings:
#   PORT     the web server's port (default: the Port setting in stubs/WebServer/App.config, 8080)
#   WEBROOT  the web root, made from the build; its web.config keeps the saved settings
#            (default 009_SelraVikMDTWeb/bin/webroot; delete its web.config to start afresh)
# Ctrl-C stops the web server and the stand-ins.
set -u
cd "$(dirname "$0")"
webroot=${WEBROOT:-$PWD/009_SelraVikMDTWeb/bin/webroot}
export MONO_IOMAP=all PATH="$PWD/stubs:$PATH"
export LdapServer=${LdapServer:-127.0.0.1:3890}   # the directory stand-in (slapd.sh) for the AD calls, e.g. the OU picker

for project in 009_SelraVikMDTWeb/src stubs/WebServer stubs/EntityResources; do
  out=$(dotnet build "$project" -nologo -v q -clp:ErrorsOnly 2>&1) || { echo "$out"; exit 1; }
done
009_SelraVikMDTWeb/webroot.sh "$webroot" || exit 1

trap 'stubs/slapd.sh stop; stubs/sqlserver.sh stop' EXIT
stubs/sqlserver.sh start || exit 1
stubs/slapd.sh start || exit 1
echo "slapd (Active Directory stand-in) on 127.0.0.1:3890"
export SELRAVIK_WMI_SEED=${SELRAVIK_WMI_SEED:-$PWD/stubs/System.Management/sccm-site.json}
echo "SCCM site (WMI stand-in) from $SELRAVIK_WMI_SEED"
mono "$webroot/bin/WebServer.exe" "$webroot" ${PORT:-}
