#!/usr/bin/env bash
# Builds the service, starts the servers it talks to and runs ElroRix under mono-service in the
# foreground (Ctrl+C ends it and runs OnStop). Logs/ lies next to ElroRix.exe.
set -e
here=$(cd "$(dirname "$0")/.." && pwd)
bash "$here/scripts/install.sh"
bash "$here/scripts/servers.sh"
dotnet build "$here/ElroRix/src/ElroRix.vbproj" -c Release
bin="$here/ElroRix/src/bin/Release/net48"
mkdir -p "$bin/config/upload"
# mono-service makes the folder of -d the service's BaseDirectory without the trailing slash that
# Windows gives it; the code appends "elrorix.ini" and "Attachments" to it, so those names are linked
# to the ini and to the one Attachments folder that the rest of the code finds with Path.Combine.
ln -sfn net48/elrorix.ini "${bin}elrorix.ini"
mkdir -p "$bin/Attachments"
[ -L "${bin}Attachments" ] || rm -rf "${bin}Attachments"
ln -sfn net48/Attachments "${bin}Attachments"
export MONO_IOMAP=all LANG=de_DE.UTF-8
exec mono-service --no-daemon -l:/var/tmp/elrorix/service.lock -d:"$bin" "$bin/ElroRix.exe"
