#!/usr/bin/env bash
# Builds ZendeTec and starts it as it runs here, all under run/: the SQL Server stand-in on
# run/zendetec.db (made from src/ZendeTec.sql when new), aiosmtpd keeping each e-mail under run/Mail,
# Mono's file event log in run/EventLog, and mono-service on ZendeTec.exe with bounce folder
# run/BadEmail. Ctrl-C stops the service (OnStop runs) and then all that this script started.
set -e
cd "$(dirname "$0")"
dotnet build src/ZendeTec.vbproj -nologo -v q
dotnet build stubs/SqlServer/SqlServer.vbproj -nologo -v q
mkdir -p run/BadEmail run/EventLog
dotnet stubs/SqlServer/bin/Debug/net10.0/SqlServer.dll run/zendetec.db src/ZendeTec.sql & sql=$!
/usr/bin/python3 -m aiosmtpd -n -l 127.0.0.1:8025 -c aiosmtpd.handlers.Mailbox run/Mail & smtp=$!
trap 'kill -TERM $service 2>/dev/null; wait $service; kill $sql $smtp' INT TERM
until (exec 3<>/dev/tcp/127.0.0.1/1433) 2>/dev/null; do sleep 0.2; kill -0 $sql; done
MONO_EVENTLOG_TYPE=local:$PWD/run/EventLog mono-service --no-daemon -l:$PWD/run/zendetec.lock -d:$PWD/run $PWD/src/bin/Debug/net48/ZendeTec.exe & service=$!
wait $service
