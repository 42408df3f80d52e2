#!/usr/bin/env bash
# Starts the web application here: MariaDB and the SQL Server stand-in (services.sh), the build of the web root's
# bin/, the database through the installer's silent database install when it does not exist yet, then
# fastcgi-mono-server4 behind nginx on http://127.0.0.1:$WEBPORT/.
# Settings (environment): WEBPORT (8080), FCGIPORT (9000), WEBROOT (ZalteRexWebGUI), DBNAME (ZalteRex, the
# database of WEBROOT/web.config), NOBUILD=1 skips the web application's build. Run files and logs go to /tmp/zalterex-$WEBPORT.
# No licence is made: without EasyLicense.config in the web root every page shows LicFail.aspx.
set -euo pipefail
cd "$(dirname "$0")/.."
repo=$PWD
webport=${WEBPORT:-8080}; fcgiport=${FCGIPORT:-9000}; db=${DBNAME:-ZalteRex}
root=$(cd "${WEBROOT:-ZalteRexWebGUI}" && pwd)
run=/tmp/zalterex-$webport
open() { (exec 3<>"/dev/tcp/127.0.0.1/$1") 2>/dev/null; }
mkdir -p "$run"

bash scripts/services.sh
build() { dotnet build "$@" > "$run/build.log" 2>&1 || { grep -E " error " "$run/build.log" | sort -u; exit 1; }; }
if [ "${NOBUILD:-}" != 1 ]; then
  build ZalteRexWebGUI/src/ZalteRexWebGUI.vbproj
fi
# The installer packs the web root it installs (ZalteRex.zip) beside its exe.
if [ "${NOBUILD:-}" != 1 ] || [ ! -f /tmp/zalterex-installer/ZalteRex.zip ]; then
  build ZalteRexDWizard/src/ZalteRexDWizard.csproj -o /tmp/zalterex-installer
fi

if [ -z "$(mysql -Nse "select 1 from information_schema.tables where table_schema = lower('$db') and table_name = 'tt_users'")" ]; then
  echo "Creating database $db through the installer's silent database install"
  # The install ends by writing the mail settings through the web application's data provider, which checks the
  # web root's licence: without one it stops there, after the schema and the default data are in place.
  # Run from the run folder: the installer writes its resources (CreateDB.sql, ConfigTransform.xslt) where it runs.
  (cd "$run" && MONO_PATH=/tmp/zalterex-installer MONO_IOMAP=all csharp -r:/tmp/zalterex-installer/ZalteRex.DWizard.exe -e "
    ZalteRex.DWizard.Helpers.SilentHelper.RootDir = \"$root\";
    // The notification settings it writes to TT_Options (a database-only install takes none from its dictionary):
    // the SMTP server of scripts/mail.sh, without authentication.
    ZalteRex.DWizard.Helpers.SilentHelper.NotifServer = \"127.0.0.1\"; ZalteRex.DWizard.Helpers.SilentHelper.NotifUser = \"\";
    ZalteRex.DWizard.Helpers.SilentHelper.NotifFromName = \"Administrator\";
    ZalteRex.DWizard.Helpers.SilentHelper.NotifFromEMail = \"admin@localhost\";
    try { print(ZalteRex.DWizard.App.InstallInSilentModeDatabaseOnly(new System.Collections.Generic.Dictionary<string, object> {
      { \"DBInstallType\", \"Clean\" },
      { \"DBConnectionString\", \"server=127.0.0.1,${SQLSTANDIN_PORT:-14330};Trusted_Connection=false;database=$db;uid=sa;pwd=x;\" } }));
    } catch (System.Exception e) { print(e.GetBaseException().Message); }") > "$run/install.log" 2>&1 || true
  echo "installer: $(tail -1 "$run/install.log")"
  [ -n "$(mysql -Nse "select 1 from $db.TT_Users where UserID = 1")" ] || { echo "database $db was not created"; exit 1; }
fi

# The attachments folder of web.config's Uploading element (folder mode).
mkdir -p "$root/attachments"
if ! open "$fcgiport"; then
  MONO_IOMAP=all nohup fastcgi-mono-server4 /applications=/:"$root" /socket=tcp:127.0.0.1:"$fcgiport" \
    > "$run/fcgi.log" 2>&1 & echo $! > "$run/fcgi.pid"
fi
if ! open "$webport"; then
  sed -e "s|@WEBPORT@|$webport|; s|@FCGIPORT@|$fcgiport|; s|@WEBROOT@|$root|; s|@RUNDIR@|$run|g" scripts/nginx.conf > "$run/nginx.conf"
  "$(command -v nginx || echo /usr/sbin/nginx)" -c "$run/nginx.conf"
fi
for i in $(seq 60); do open "$fcgiport" && open "$webport" && break; sleep 1; done
open "$webport" || { cat "$run"/*.log; exit 1; }
echo "Web application: http://127.0.0.1:$webport/ (web root $root; stop: kill \$(cat $run/fcgi.pid) \$(cat $run/nginx.pid))"
