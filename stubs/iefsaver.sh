#!/usr/bin/env bash
# Start script for this machine (Linux, Mono): stands in for starting IefSaver.exe on Windows.
# Gives the program what Windows would: backslash paths (MONO_IOMAP), Temp, SystemRoot with the
# reg.exe/regedit.exe stand-ins, and the Favorites folder in the registry: $IEF_FAVORITES if set,
# else $HOME/Favorites (created when missing). Arguments go on to IefSaver.exe, e.g. a .IEF file.
here=$(cd "$(dirname "$0")" && pwd)
export MONO_IOMAP=all
export Temp=${Temp:-$(mktemp -d)}
export SystemRoot=$here/SystemRoot
favorites=${IEF_FAVORITES:-$HOME/Favorites}
mkdir -p "$favorites"
printf 'Windows Registry Editor Version 5.00\r\n\r\n[HKEY_CURRENT_USER\\Software\\Microsoft\\Windows\\CurrentVersion\\Explorer\\User Shell Folders]\r\n"Favorites"="%s"\r\n' \
    "$favorites" > "$Temp/shellfolders.reg"
mono "$SystemRoot/system32/reg.exe" import "$Temp/shellfolders.reg" || exit 1
exec mono "$here/../src/bin/Debug/net48/IefSaver.exe" "$@"
