#!/bin/sh
# Builds the stand-ins: libuser32.so, Launcher.exe and DeployService.exe.
set -e
cd "$(dirname "$0")"
gcc -shared -fPIC -o user32/libuser32.so user32/user32.c
mcs -nologo -out:Launcher/Launcher.exe Launcher/Launcher.cs
mcs -nologo -r:System.ServiceModel -out:DeployService/DeployService.exe DeployService/DeployService.cs ../src/Deploy/IService.cs
