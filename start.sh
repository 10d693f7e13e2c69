#!/usr/bin/env bash
# 用替身启动升级程序: ./start.sh [服务器 new.txt 的版本号,缺省用 stubs/server 的]
set -e
cd "$(dirname "$0")"
dotnet build tests -v q -nologo
d=$(mktemp -d)
mkdir -p "$d/WT/升级/temp"
cp src/bin/Debug/net48/*.dll src/bin/Debug/net48/part.exe* "$d/WT/升级/"
cp stubs/WT彩软/bin/Debug/net48/WT彩软.exe "$d/WT/"
cp /usr/bin/mono-sgen "$d/WT/WT彩软"
cp -r stubs/server "$d/server"
[ -z "$1" ] || printf %s "$1" > "$d/server/new.txt"
sed -i "s#http://203.0.113.10/soft/WT/#http://127.0.0.1:8765/#" "$d/WT/升级/part.exe.config"
python3 -m http.server --bind 127.0.0.1 -d "$d/server" 8765 & server=$!
(cd "$d/WT" && exec ./WT彩软 WT彩软.exe) &
[ -n "$DISPLAY" ] || { Xvfb :99 & export DISPLAY=:99; sleep 1; }
(cd "$d/WT/升级" && MONO_IOMAP=all mono part.exe) || true
kill $server
echo "安装目录: $d/WT"
