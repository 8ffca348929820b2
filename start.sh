#!/usr/bin/env bash
# Starts the site: the SQL Server stand-in (stubs/SqlServerStub) on 127.0.0.1:1433, the page under
# Mono's FastCGI server on 127.0.0.1:9000 and nginx on http://127.0.0.1:8080/; Ctrl-C or a kill stops all.
set -e
here=$(cd "$(dirname "$0")" && pwd)
dotnet build "$here/src/UICommWeb.vbproj" -v q -nologo
dotnet build "$here/stubs/SqlServerStub/SqlServerStub.vbproj" -v q -nologo
trap 'kill $(jobs -p) 2>/dev/null' EXIT
trap 'exit 0' INT TERM
dotnet "$here/stubs/SqlServerStub/bin/Debug/net10.0/SqlServerStub.dll" "$here" &
fastcgi-mono-server4 /applications=/:"$here/src" /socket=tcp:127.0.0.1:9000 &
nginx -p "$here" -c conf/nginx.conf &
wait
