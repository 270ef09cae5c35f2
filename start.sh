#!/usr/bin/env bash
# Starts the program as its user would, with the stand-ins from stubs/: builds it, serves the
# sample feed on 127.0.0.1:8931, points PushUrl at it and runs WInfoAgent.exe until it ends.
set -e
cd "$(dirname "$0")"
dotnet build src/WInfoAgent.vbproj
python3 -m http.server 8931 --bind 127.0.0.1 --directory stubs/feed &
trap "kill $!" EXIT
csharp -e 'Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\\Sharp\\FeedBase").SetValue("PushUrl", "http://127.0.0.1:8931/rss.xml");'
mono src/bin/Debug/net48/WInfoAgent.exe
