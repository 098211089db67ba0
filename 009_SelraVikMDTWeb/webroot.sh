#!/usr/bin/env bash
# Makes the program's web root from its build: bin/ (the program, what it uses, the web server and
# EF resources stand-ins), Views/ and Areas/*/Views/, assets/ (sql, scripts, stylesheets), Global.asax and web.config.
# web.config is copied only where the web root has none yet, as the MDT configuration page saves into it.
# Usage: 009_SelraVikMDTWeb/webroot.sh WEBROOT   (after building 009, stubs/WebServer, stubs/EntityResources)
set -eu
here=$(cd "$(dirname "$0")" && pwd)
src=$here/src
root=$1
mkdir -p "$root/bin"
cp -r "$src/bin/Debug/net48/." "$root/bin/"
stubs=$here/../stubs
cp "$stubs/WebServer/bin/Debug/net48/WebServer.exe" "$stubs/WebServer/bin/Debug/net48/WebServer.exe.config" \
  "$stubs/EntityResources/bin/Debug/net48/EntityResources.dll" "$root/bin/"
(cd "$src" && find Views Areas assets -type f \( -name '*.aspx' -o -name '*.ascx' -o -name '*.Master' -o -path 'assets/*' \) \
  -print0 | xargs -0 cp --parents -t "$root")
cp "$src/Global.asax" "$root/"
[ -f "$root/web.config" ] || cp "$src/web.config" "$root/"
