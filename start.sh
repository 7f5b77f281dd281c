#!/usr/bin/env bash
# Starts SelbeNex with its stand-ins from stubs/: the native scapi_ope.dll and AMI32.DLL stand-ins on
# the library path, and the interchange stand-in on the port of the ixrovikrequest setting.
# A line "Q" on standard input stops SelbeNex, and the interchange stand-in with it.
set -e
cd "$(dirname "$0")"
make -s -C stubs
dotnet build -nologo -v q SelbeNex/src/SelbeNex.csproj >/dev/null
port=$(sed -n 's|.*key="ixrovikrequest" value="http://127.0.0.1:\([0-9]*\).*|\1|p' SelbeNex/src/App.config)
python3 stubs/interchange.py "$port" &
trap 'kill $!' EXIT
cd SelbeNex/src/bin/Debug/net48
LD_LIBRARY_PATH="$OLDPWD/stubs/bin:${LD_LIBRARY_PATH:-}" mono SelbeNex.exe
