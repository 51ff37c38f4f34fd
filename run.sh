#!/usr/bin/env bash
# Builds, tests and starts the parts with the stand-ins they need (README.md says more).
#   ./run.sh test       build everything, start the stand-ins, run every test
#   ./run.sh services   001's web services at http://127.0.0.1:8080/ (nginx + fastcgi-mono-server4)
#   ./run.sh setup      003's setup form under Xvfb (on $DISPLAY when one is set)
#   ./run.sh standins   only the stand-ins, for trying 004 from the README example
#   ./run.sh auth [con] sets the registry CSKey 001 reads (CR_CSKEY, else the one set, else a new one)
#                       and prints the Auth for connection string con (default: database CRDemo)
# Settings (environment): CR_SQL_PORT (1433), CR_SMTP_PORT (2525), CR_HTTP_PORT (8089),
# CR_WEB_PORT (8080), CR_FCGI_PORT (9000), CR_RUN (./.run: SQLite files, received mail, logs).
set -euo pipefail
root=$(cd "$(dirname "$0")" && pwd)
cd "$root"
export LANG=en_US.UTF-8 MONO_IOMAP=all DOTNET_CLI_TELEMETRY_OPTOUT=1 DOTNET_NOLOGO=1
export CR_SQL_PORT=${CR_SQL_PORT:-1433} CR_SMTP_PORT=${CR_SMTP_PORT:-2525} CR_HTTP_PORT=${CR_HTTP_PORT:-8089}
export CR_WEB_PORT=${CR_WEB_PORT:-8080} CR_FCGI_PORT=${CR_FCGI_PORT:-9000} CR_RUN=${CR_RUN:-$root/.run}
export CR_MAIL_DIR=$CR_RUN/mail
mkdir -p "$CR_RUN/data"
trap 'kill $(jobs -p) 2>/dev/null || true' EXIT

# Starts a background command and waits until its port on 127.0.0.1 takes connections.
start() {
  local name=$1 port=$2; shift 2
  "$@" > "$CR_RUN/$name.log" 2>&1 &
  for _ in $(seq 1 100); do
    (echo > "/dev/tcp/127.0.0.1/$port") 2>/dev/null && return 0
    sleep 0.3
  done
  echo "$name did not start:" >&2; cat "$CR_RUN/$name.log" >&2; exit 1
}

standins() {
  dotnet build -c Release -v q stubs/SqlServerStandIn >/dev/null
  start sqlserver "$CR_SQL_PORT" dotnet stubs/SqlServerStandIn/bin/Release/net10.0/SqlServerStandIn.dll \
    --port "$CR_SQL_PORT" --data "$CR_RUN/data" --schema "$root/database/schema.sql" --create CRDemo
  start smtp "$CR_SMTP_PORT" /usr/bin/python3 -m aiosmtpd -n -l "127.0.0.1:$CR_SMTP_PORT" -c aiosmtpd.handlers.Mailbox "$CR_MAIL_DIR"
  start http "$CR_HTTP_PORT" python3 -u stubs/HttpServices/server.py "$CR_HTTP_PORT"
  echo "SQL Server stand-in 127.0.0.1,$CR_SQL_PORT (database CRDemo; more with CREATE DATABASE; files in $CR_RUN/data); SMTP 127.0.0.1:$CR_SMTP_PORT (mail in $CR_MAIL_DIR); HTTP stand-in 127.0.0.1:$CR_HTTP_PORT"
}

case "${1:-}" in
  test)
    rm -rf "$CR_MAIL_DIR" "$CR_RUN/data"/*
    dotnet build CRSuite.sln
    standins
    xvfb-run -a -s "-screen 0 1280x1024x24" dotnet test CRSuite.sln --no-build -m:1
    ;;
  services)
    dotnet build 001_CRAPI/src/CRAPI.vbproj
    standins
    web=$root/001_CRAPI/src
    sed -e "s#@RUN@#$CR_RUN#g" -e "s#@WEB@#$web#g" -e "s#@PORT@#$CR_WEB_PORT#g" -e "s#@FCGI@#$CR_FCGI_PORT#g" 001_CRAPI/nginx.conf > "$CR_RUN/nginx.conf"
    start fastcgi "$CR_FCGI_PORT" fastcgi-mono-server4 "/applications=/:$web" "/socket=tcp:127.0.0.1:$CR_FCGI_PORT"
    start nginx "$CR_WEB_PORT" nginx -c "$CR_RUN/nginx.conf"
    echo "Web services: http://127.0.0.1:$CR_WEB_PORT/Code.asmx, /CRApplicants.asmx, /CRRequisitions.asmx (Ctrl+C stops)"
    wait
    ;;
  setup)
    dotnet build 003_CRAlertsSetup/src/CRAlertsSetup.vbproj
    standins
    exe=003_CRAlertsSetup/src/bin/Debug/net48/CRAlertsSetup.exe
    if [ -n "${DISPLAY:-}" ]; then mono "$exe"; else xvfb-run -a -s "-screen 0 1280x1024x24" mono "$exe"; fi
    ;;
  standins)
    standins
    echo "(Ctrl+C stops)"
    wait
    ;;
  auth)
    dotnet build -v q 001_CRAPI/src/CRAPI.vbproj >/dev/null
    export CR_CON=${2:-"Server=127.0.0.1,$CR_SQL_PORT;Database=CRDemo;User ID=sa;Password=x"}
    export CR_KEYPATH=$(grep -o 'OpenSubKey("SOFTWARE\\[^"]*"' 001_CRAPI/src/Code.asmx.vb | sed 's/^OpenSubKey(//; s/"//g')
    csharp -r:001_CRAPI/src/bin/BrinoVelTelneLio.dll -e 'var k = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Environment.GetEnvironmentVariable("CR_KEYPATH"));
      var key = Environment.GetEnvironmentVariable("CR_CSKEY") ?? k.GetValue("CSKey") as string;
      if (key == null || key.Trim().Length != 24) key = Guid.NewGuid().ToString("N").Substring(0, 24);
      k.SetValue("CSKey", key); print(BrinoVel.TelneLio.AllCRFunctions.EncryptString(Environment.GetEnvironmentVariable("CR_CON"), key));'
    ;;
  *)
    sed -n '2,10p' "$0"; exit 2
    ;;
esac
