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
# The SCCM sites' databases, made from 009's seed script batch by batch (SQLBatchReader) as the tests make them
for db in SMS_PS1 SMS_PS2; do
  csharp -r:System.Data -r:"$webroot/bin/SelraVikMDTModel.dll" -e "using (var c = new System.Data.SqlClient.SqlConnection(\"Data Source=127.0.0.1,${SQLSERVER_PORT:-14330};Initial Catalog=master;User id=sa;password=sa\")) {
    c.Open(); new System.Data.SqlClient.SqlCommand(\"CREATE DATABASE [$db]\", c).ExecuteNonQuery(); c.ChangeDatabase(\"$db\");
    foreach (var batch in new SelraVik.MDT.Model.SQLBatchReader(new System.IO.StreamReader(\"$webroot/assets/sql/SCCMSiteDB.sql\")).ReadAll()) new System.Data.SqlClient.SqlCommand(batch, c).ExecuteNonQuery(); }" < /dev/null || exit 1
done
echo "SCCM site databases SMS_PS1 (site PS1, 4.x: packages) and SMS_PS2 (site PS2, 5.x: applications) on 127.0.0.1,${SQLSERVER_PORT:-14330}:"
echo "  after Discover on Admin/SCCMSite, Edit each site: database server 127.0.0.1,${SQLSERVER_PORT:-14330}, its database, user sa, any password"
export SELRAVIK_WMI_SEED=${SELRAVIK_WMI_SEED:-$PWD/stubs/System.Management/sccm-site.json}
echo "SCCM site (WMI stand-in) from $SELRAVIK_WMI_SEED"
mono "$webroot/bin/WebServer.exe" "$webroot" ${PORT:-}
