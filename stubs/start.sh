#!/bin/bash
# Starts the program on this machine: builds the stand-ins and the program if they are not built,
# starts the SQL Server stand-in unless it already runs, then runs the program in the foreground.
# Its home ${MMUPDATEFIX_HOME:-~/.mmupdatefix} holds registry/ (Mono's registry) and data/ (the
# stand-in's data folder). Stop the stand-in with: kill $(cat ~/.mmupdatefix/data/server.pid)
set -euo pipefail
root=$(cd "$(dirname "${BASH_SOURCE[0]}")/.." && pwd)
home=${MMUPDATEFIX_HOME:-$HOME/.mmupdatefix}
server=$root/stubs/SqlServer/bin/Debug/net48/SqlServer.exe
program=$root/src/bin/Debug/net48/BELVONOMMUpdateFix.exe
[[ -f $server ]] || dotnet build "$root/stubs/SqlServer/SqlServer.vbproj"
[[ -f $program ]] || dotnet build "$root/src/BELVONOMMUpdateFix.vbproj"
mkdir -p "$home/registry" "$home/data"
export MONO_REGISTRY_PATH=$home/registry MONO_IOMAP=all PATH=$root/stubs:$PATH
log=$home/data/server.log

# True if the pid names a process that lives (a zombie does not).
alive() { local s; [[ $1 =~ ^[0-9]+$ ]] && s=$(cat "/proc/$1/stat" 2>/dev/null) || return 1; s=${s##*) }; [[ $s != [ZX]* ]]; }

if ! alive "$(cat "$home/data/server.pid" 2>/dev/null || true)"; then
    nohup mono "$server" "$home/data" >"$log" 2>&1 &
    for ((i = 0; ; i++)); do
        grep -qx ready "$log" && break
        if ((i >= 60)) || ! alive $!; then
            echo "The SQL Server stand-in did not get ready; end of $log:" >&2
            tail -n 20 "$log" >&2
            exit 1
        fi
        sleep 1
    done
fi
mono "$program"
