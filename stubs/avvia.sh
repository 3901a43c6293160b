#!/usr/bin/env bash
# Starts Spesometro2014 against the stand-in databases: makes, in the folder given (./prova by
# default), Spesometro2014's own database from its schema and the three Abaco stand-ins from the
# SQL files beside this script, then starts the program there, whose settings name those files.
set -e
qui=$(cd "$(dirname "$0")" && pwd)
dati=$(mkdir -p "${1:-prova}" && cd "${1:-prova}" && pwd)
dotnet build "$qui/../Spesometro2014/Spesometro2014.vbproj" -v q -nologo
cd "$dati"
[ -f Spesometro2014.db ] || sqlite3 Spesometro2014.db < "$qui/../Spesometro2014/Spesometro2014.sql"
[ -f AbacoEnterprise.db ] || sqlite3 AbacoEnterprise.db < "$qui/AbacoEnterprise.sql"
[ -f MondoAbacoFatturazione.db ] || cat "$qui/MondoAbaco.sql" "$qui/MondoAbacoFatturazione.sql" | sqlite3 MondoAbacoFatturazione.db
[ -f MondoAbacoParcellazione.db ] || cat "$qui/MondoAbaco.sql" "$qui/MondoAbacoParcellazione.sql" | sqlite3 MondoAbacoParcellazione.db
mkdir -p "$HOME/Desktop"
programma="$qui/../Spesometro2014/bin/Debug/net48/Spesometro2014.exe"
if [ -n "$DISPLAY" ]; then
  MONO_IOMAP=all mono "$programma"
else
  MONO_IOMAP=all xvfb-run -a -s "-screen 0 1024x768x24" mono "$programma"
fi
