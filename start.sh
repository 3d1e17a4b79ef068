#!/bin/bash
# Builds App.exe into run/ and starts it under Xvfb: `bash start.sh` updates from a sample FM_Path share,
# `bash start.sh web` from the deploy service stand-in, for the client Sample.
set -e
cd "$(dirname "$0")"
dotnet build src/App.vbproj -o run
bash stubs/build.sh
rm -rf run/share run/web && cp -r stubs/framework run/share && cp stubs/Launcher/Launcher.exe run/share/
config=run/App.exe.config
cp src/App.config $config
if [ "$1" = web ]; then
  mkdir -p run/web/Sample && cp -r run/share run/web/Sample/_FrameworkRK
  address=http://127.0.0.1:8731/Service.svc
  sed -i "s|<appSettings>|<appSettings><add key=\"Client\" value=\"Sample\" />|; s|address=\"[^\"]*\"|address=\"$address\"|" $config
  mono stubs/DeployService/DeployService.exe run/web $address &
  trap "kill $!" EXIT
  for i in $(seq 30); do (echo > /dev/tcp/127.0.0.1/8731) 2>/dev/null && break; sleep 1; done
else
  sed -i "s|key=\"FM_Path\" value=\"[^\"]*\"|key=\"FM_Path\" value=\"$PWD/run/share\"|" $config
fi
cd run && MONO_IOMAP=all LD_LIBRARY_PATH=../stubs/user32 xvfb-run -a mono App.exe
