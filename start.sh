#!/bin/bash
# Starts the program here: builds what is missing, puts the stand-ins beside the exe, starts the
# stand-in sites on 127.0.0.1, points the program at them and runs it under Mono. It needs a
# display (here: Xvfb, DISPLAY set). SITES_PORT chooses the port (default 8931); SITES_DATA
# the sites' data folder (default stubs/sites/data).
set -e
cd "$(dirname "$0")"
port=${SITES_PORT:-8931}
data=$(realpath "${SITES_DATA:-stubs/sites/data}")
out=src/bin/Debug/net48

for project in src stubs/sites stubs/updater stubs/browser; do
  dotnet build -v q -nologo "$project" >/dev/null
done
[ -f $out/libkernel32.so ] || cc -shared -fPIC -o $out/libkernel32.so stubs/kernel32/profile.c
cp stubs/updater/bin/Debug/net48/DDRSMFW_UPDATE.exe stubs/browser/bin/Debug/net48/{mono-webkit,HtmlAgilityPack}.dll $out/

mono stubs/sites/bin/Debug/net48/Sites.exe "$port" "$data" &
sites=$!
trap 'kill $sites' EXIT
sed -i "s#<value>.*/updates/</value>#<value>http://127.0.0.1:$port/updates/</value>#" $out/DDR_Score_Manager_For_Windows.exe.config

cd $out
export MONO_BROWSER_ENGINE=webkit BROWSER_SITES_URL=http://127.0.0.1:$port
FONTCONFIG_FILE=$(realpath ../../../../stubs/fonts/fonts.conf) MONO_IOMAP=all mono DDR_Score_Manager_For_Windows.exe
