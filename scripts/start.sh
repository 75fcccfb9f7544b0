#!/usr/bin/env bash
# Starts PostgreSQL, the SQL Server stand-in (stubs/SqlServer) and the reporting service
# BWReportsSvc.exe under mono-service. Build first (scripts/test.sh or dotnet build BWReports.slnx).
set -e
cd "$(dirname "$0")/.."
root=$(pwd); run=$root/run; mkdir -p "$run/eventlog"
export MONO_IOMAP=all MONO_EVENTLOG_TYPE=local:$run/eventlog
DB_LOGIN=bwreports DB_PASSWORD=Reports-1 DB_NAME=BWReports
listening() { (exec 3<>/dev/tcp/127.0.0.1/$1) 2>/dev/null; }
wait_port() { for i in $(seq 1 150); do listening $1 && return 0; sleep 0.2; done; echo "nothing listens on port $1" >&2; return 1; }

# PostgreSQL (Debian's cluster) and a role for the stand-in.
ver=$(ls /etc/postgresql | sort -n | tail -1)
pg_ctlcluster "$ver" main start 2>/dev/null || true
wait_port 5432
psql_() { su postgres -c "psql -v ON_ERROR_STOP=1 -tAc \"$1\""; }
[ "$(psql_ "SELECT 1 FROM pg_roles WHERE rolname='$DB_LOGIN'")" = 1 ] || psql_ "CREATE ROLE $DB_LOGIN LOGIN SUPERUSER PASSWORD '$DB_PASSWORD'"
pg="Host=127.0.0.1;Username=$DB_LOGIN;Password=$DB_PASSWORD"
standin="dotnet $root/stubs/SqlServer/bin/Debug/net10.0/SqlServerStandIn.dll"
if [ "$(psql_ "SELECT 1 FROM pg_database WHERE datname='${DB_NAME,,}'")" != 1 ]; then
  psql_ "CREATE DATABASE ${DB_NAME,,}"
  $standin --pg "$pg" --database $DB_NAME --script "$root/BWReportsSvc/src/Database.sql"
fi

# The SQL Server stand-in on 127.0.0.1:1433.
if ! listening 1433; then
  nohup $standin --port 1433 --login "$DB_LOGIN:$DB_PASSWORD" --pg "$pg" > "$run/sqlserver.log" 2>&1 &
  echo $! > "$run/sqlserver.pid"
  wait_port 1433
fi

# The service's settings: the stand-in's database and the SMTP server on 127.0.0.1:2525, unless set.
svcdir=$root/BWReportsSvc/src/bin/Debug
python3 - "$svcdir/BWReportsSvc.exe.config" "$DB_NAME" "$DB_LOGIN" "$DB_PASSWORD" <<'PY'
import sys, xml.etree.ElementTree as ET
path, name, login, password = sys.argv[1:]
tree = ET.parse(path); root = tree.getroot()
app = root.find("appSettings")
if app is None:
    app = ET.SubElement(root, "appSettings")
have = {a.get("key") for a in app.findall("add")}
defaults = [("DbServer", "127.0.0.1"), ("DbPort", "1433"), ("DbName", name), ("DbWindowsAuth", "False"),
            ("DbUsername", login), ("DbPassword", password), ("SmtpServer", "127.0.0.1"), ("SmtpPort", "2525"),
            ("SmtpFrom", "reports@localhost")]
if "DbServer" not in have:
    for k, v in defaults:
        if k not in have:
            ET.SubElement(app, "add", key=k, value=v)
    tree.write(path, encoding="utf-8", xml_declaration=True)
PY

# An SMTP server that prints what it receives (run/smtp.log), for mail jobs.
if ! listening 2525; then
  nohup /usr/bin/python3 -u -m smtpd -n -c DebuggingServer 127.0.0.1:2525 > "$run/smtp.log" 2>&1 &
  echo $! > "$run/smtp.pid"
  wait_port 2525
fi

# The reporting service (remoting on tcp 59123).
if ! listening 59123; then
  (cd "$svcdir" && mono-service -l:"$run/service.lock" -d:"$svcdir" BWReportsSvc.exe)
  wait_port 59123
fi
# The web front: fastcgi-mono-server4 on 127.0.0.1:9000 behind nginx on 127.0.0.1:8080.
web=$root/DravoVel
if ! listening 9000; then
  nohup fastcgi-mono-server4 /applications=/:"$web/src/" /socket=tcp:127.0.0.1:9000 > "$run/web.log" 2>&1 &
  echo $! > "$run/web.pid"
  wait_port 9000
fi
if ! listening 8080; then
  mkdir -p "$run/nginx-tmp"
  sed -e "s|@WEBROOT@|$web/src|g" -e "s|@RUN@|$run|g" "$web/nginx.conf" > "$run/nginx.conf"
  nginx -c "$run/nginx.conf"
  wait_port 8080
fi

echo "Web front: http://127.0.0.1:8080/ (fastcgi-mono-server4 pid in $run/web.pid, nginx pid in $run/nginx.pid)"
echo "Service running (tcp://localhost:59123/BWReportingService). Stop it: kill \$(cat $run/service.lock)"
echo "SQL Server stand-in on 127.0.0.1:1433. Stop it: kill \$(cat $run/sqlserver.pid)"
echo "SMTP server on 127.0.0.1:2525 (mail in $run/smtp.log). Stop it: kill \$(cat $run/smtp.pid)"
echo "Event log entries: $run/eventlog. Stop everything: bash scripts/stop.sh"
