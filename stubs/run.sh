#!/usr/bin/env bash
# Starts getInfo against all the stand-ins: the update server on 127.0.0.1:8080 with the credentials
# in the code, stubs/bin first on PATH, WMI_REPOSITORY at stubs/machine.txt and the UpdateUrl setting
# at the server; then prints the records the server stored.
set -eu
cd "$(dirname "$0")/.."
dotnet build getInfo.slnx -v q -nologo
records=$(mktemp)
dotnet stubs/UpdateServer/bin/Debug/net10.0/UpdateServer.dll http://127.0.0.1:8080/ YOUR_USERNAME YOUR_PASSWORD "$records" &
trap 'kill $!' EXIT
until (exec 3<>/dev/tcp/127.0.0.1/8080) 2>/dev/null; do sleep 0.2; done
sed -i 's#<value>.*</value>#<value>http://127.0.0.1:8080/update_system_info.php</value>#' src/bin/Debug/net10.0/getInfo.dll.config
PATH="$PWD/stubs/bin:$PATH" WMI_REPOSITORY="$PWD/stubs/machine.txt" dotnet src/bin/Debug/net10.0/getInfo.dll
echo "Records stored by the update server stand-in:"
cat "$records"
