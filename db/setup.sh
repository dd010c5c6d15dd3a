#!/bin/bash
# Setup of what the programs read: the IS2000 database on MariaDB (db/*.sql: 008 and 034, which create the shared tables, first, then the parts in name order) and the
# IS2000 settings in Mono's registry, written by IS2000_Library's own Init_OEM and WriteSys2
# (db/setup.cs; more values in db/settings/*.txt: Section<TAB>Key<TAB>Value, $IS2000_HOME expanded).
set -e
cd "$(dirname "$0")/.."
export IS2000_HOME=${IS2000_HOME:-/var/lib/is2000} MONO_IOMAP=all
mysql -e "CREATE DATABASE IF NOT EXISTS IS2000;
  CREATE USER IF NOT EXISTS 'is2000'@'localhost' IDENTIFIED BY 'is2000';
  CREATE USER IF NOT EXISTS 'is2000'@'127.0.0.1' IDENTIFIED BY 'is2000';
  GRANT ALL ON IS2000.* TO 'is2000'@'localhost'; GRANT ALL ON IS2000.* TO 'is2000'@'127.0.0.1';"
bash stubs/kernel32/build.sh
for f in db/008_*.sql db/034_*.sql $(ls db/*.sql | grep -v '/008_\|/034_'); do mysql IS2000 < "$f"; done
mkdir -p "$IS2000_HOME"/{Logs,Commands,Drivers,Data/Events,Data/Drivers,Data/downloads,Data/hardware,Data/Graphics/Photos/Thumbnails}
# The web server's status file in the shared data folder (Get_Driver_Status2; services check that the folder is reachable).
[ -f "$IS2000_HOME/Data/WebServer.ini" ] || printf '[OS]\nRunning=0\n' > "$IS2000_HOME/Data/WebServer.ini"
# The language file of IS2000_Library's Resource_Str (LocalPath\english.res, read as UTF-16 and split on CRLF): the event
# texts of the db/*.sql seeds at the ids the services' res_event_desc look up (prefix block + number, PO001 = 23001; BHnnn = nnn).
sed 's/$/\r/' db/english.res | iconv -f UTF-8 -t UTF-16LE > "$IS2000_HOME/english.res"
lib=008_IS2000Library/src/bin/Debug/net48
[ -f $lib/IS2000_Library.dll ] || dotnet build 008_IS2000Library/src/IS2000Library.vbproj -nologo -v q
MONO_PATH=$lib csharp -r:$lib/IS2000_Library.dll db/setup.cs
echo "IS2000 database and settings ready (IS2000_HOME=$IS2000_HOME)"
