#!/usr/bin/env bash
# Stand-in for the Windows service manager and drive C:. Usage: stubs/start.sh DIR (after dotnet build src
# and dotnet build stubs/pcl2pdf32). Lays out DIR/C:/EDI/EMAIL/PDF and the converter stand-in's two names
# (Shell looks for the literal name, Mono's process start for the mapped one), then starts the service
# with mono-service, DIR as working directory. Stop it with: kill $(cat DIR/DrariTix.lock)
set -euo pipefail
root=$(cd "$(dirname "$0")/.." && pwd)
mkdir -p "$1/C:/EDI/EMAIL/PDF"
dir=$(cd "$1" && pwd)
cp "$root/stubs/pcl2pdf32/bin/Debug/net48/pcl2pdf32.exe" "$dir/C:/EDI/pcl2pdf32.exe"
chmod +x "$dir/C:/EDI/pcl2pdf32.exe"
ln -sfn "C:/EDI/pcl2pdf32.exe" "$dir/C:\\EDI\\pcl2pdf32.exe"
cd "$dir"
MONO_IOMAP=all mono-service -d:"$dir" -l:"$dir/DrariTix.lock" "$root/src/bin/Debug/net48/DrariTix.exe"
